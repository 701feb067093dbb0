Imports System.IO
Imports Xunit

Public Class ImportTests

    ''' <summary>The v1 converter's export of the sample v1 folder, made with mono as the README does.</summary>
    Private Shared Function ConvertV1() As Byte()
        Dim root = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not Directory.Exists(Path.Combine(root.FullName, "ZenroRo.WellaVan.Transfer.Converter"))
            root = root.Parent
        End While
        Dim zip = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".zip")
        Dim info As New ProcessStartInfo("mono", "ZenroRo.WellaVan.Transfer.Converter/src/bin/Debug/net48/V1DatabaseConverter.exe -destination " &
                                         zip & " -source tests/ZenroRo.WellaVan.Transfer.Converter.Tests/data/v1 -tasks") With {
            .WorkingDirectory = root.FullName, .UseShellExecute = False, .RedirectStandardOutput = True}
        Using p = Process.Start(info)
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
        End Using
        Return File.ReadAllBytes(zip)
    End Function

    Private Shared Function Names(Of T As Core.TransferItem)(manager As Core.Services.IItemManager(Of T)) As String()
        Return manager.GetItems().Select(Function(i) i.Name).OrderBy(Function(n) n).ToArray()
    End Function

    <Fact>
    Public Sub ImportsAreLoadedAtOnceRunAndSurviveARestart()
        Dim zip = ConvertV1(), appData As String
        Using svc As New ComposedService(SerializationOptions.All)
            appData = svc.AppData
            Dim logs = ServiceTests.GetLogManager(svc)
            logs.ImportTargets(New MemoryStream(zip))
            Assert.Equal({"Gate", "Lobby"}, Names(svc.Part(Of TargetManager)()))
            logs.ImportTasks(New MemoryStream(zip))
            ' The service has no plug-in for the Maintenance Task Clock.
            Assert.Equal({"News", "Update", "Weather"}, Names(svc.Part(Of TaskManager)()))
        End Using
        Using svc As New ComposedService(SerializationOptions.All, appData)
            Assert.Equal({"Gate", "Lobby"}, Names(svc.Part(Of TargetManager)()))
            ' Imported tasks come without targets.
            Assert.All(svc.Part(Of TaskManager)().GetItems(), Sub(t) Assert.Empty(t.Targets))
            ServiceTests.GetLogManager(svc).ImportData(New MemoryStream(zip))
            Dim update = svc.Part(Of TaskManager)().GetItems().Single(Function(t) t.Name = "Update")
            Assert.Equal(2, update.Targets.Count)
            Assert.Contains(svc.Part(Of ExecutionManager)().GetCurrentTaskStatus(), Function(s) s.Task = update.Id AndAlso s.Running)
        End Using
        Using svc As New ComposedService(SerializationOptions.All, appData)
            Dim update = svc.Part(Of TaskManager)().GetItems().Single(Function(t) t.Name = "Update")
            Assert.Equal(2, update.Targets.Count)
            Assert.True(File.Exists(Path.Combine(Program.UserDirectory, "Tasks", update.Id.ToString(), "Update.zip")))
        End Using
    End Sub
End Class
