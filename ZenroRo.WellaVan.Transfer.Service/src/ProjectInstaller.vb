Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

<RunInstaller(True)>
Public NotInheritable Class ProjectInstaller
    Inherits Installer

#Region "Fields"
    Private ReadOnly _processInstaller As ServiceProcessInstaller
    Private ReadOnly _installer As ServiceInstaller
#End Region

    ''' <summary>
    ''' Creates a new instance of the <see cref="ProjectInstaller"/> class.
    ''' </summary>
    Public Sub New()
        _processInstaller = New ServiceProcessInstaller()
        ' NetworkService is a built-in account, so no user name or password is stored.
        _processInstaller.Account = ServiceAccount.NetworkService
        _processInstaller.Password = Nothing
        _processInstaller.Username = Nothing

        _installer = New ServiceInstaller()
        ' Must equal WinServiceHost's ServiceName, "WellaVan Transfer", or the installed
        ' service won't match the running one.
        _installer.ServiceName = My.Resources.ServiceName
        _installer.DisplayName = "WellaVan Transfer"
        _installer.Description = My.Resources.ServiceDescription
        ' Starts at boot without a manual start.
        _installer.StartType = ServiceStartMode.Automatic

        ' The process installer sets the account the service installer's service runs under.
        Installers.AddRange(New Installer() {_processInstaller, _installer})
    End Sub

#Region "Dispose Implementation"

    ''' <summary>
    ''' Releases any unmanaged resources used by the class and disposes any instances
    ''' it is managing.
    ''' </summary>
    ''' <param name="disposing">If <c>true</c> then manual code is running and
    ''' both managed and unmanaged resources should be cleaned up.</param>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class
