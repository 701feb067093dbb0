' Declares a WCF service contract whose one operation tests a source address string and returns
' the outcome.
Imports ZenroRo.WellaVan.Transfer.LiveData.Plugins
Imports System.ServiceModel

<ServiceContract()>
Public Interface ILiveDataTaskHost

    <OperationContract>
    Function TestSource(address As String) As SourceTestResult

End Interface
