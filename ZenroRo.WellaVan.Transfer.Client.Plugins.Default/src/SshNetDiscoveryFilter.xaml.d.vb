Imports System.Windows.Controls

Partial Public Class SshNetDiscoveryFilter
    Inherits UserControl
End Class
