Imports System.IO
Imports Essential.Diagnostics
Imports Xunit

''' <summary>The built Transfer.exe.config, as the client's trace source reads it.</summary>
Public Class LogTests

    <Fact>
    Public Sub ClientTraceGoesToARollingFileInTheUserDirectory()
        Dim base = AppDomain.CurrentDomain.BaseDirectory
        Dim domain = AppDomain.CreateDomain("Transfer", Nothing, New AppDomainSetup With {.ApplicationBase = base, .ConfigurationFile = Path.Combine(base, "Transfer.exe.config")})
        Try
            domain.DoCallBack(AddressOf ReadTemplate)
            ' Application_Startup cleans up the logs in the template's expanded directory, which must
            ' be Application.UserDirectory (spelled out: its class needs PresentationFramework).
            Dim appData = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            Environment.SetEnvironmentVariable("APPDATA", appData)
            Assert.Equal(Path.GetFullPath(Path.Combine(appData, "Fabrikam Controls, Inc\WellaVan\Transfer\Client")), Path.GetFullPath(Environment.ExpandEnvironmentVariables(Path.GetDirectoryName(CStr(domain.GetData("template"))))))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

    Private Shared Sub ReadTemplate()
        AppDomain.CurrentDomain.SetData("template", New TraceSource("ZenroRo.WellaVan.Transfer.Client").Listeners.OfType(Of RollingFileTraceListener)().Single().FilePathTemplate)
    End Sub
End Class
