' Exposes a settable WCF ServiceHost and is disposed like any IDisposable.
Imports System.ServiceModel

Public Interface IHostProvider
    Inherits IDisposable

    Property Host As ServiceHost
End Interface
