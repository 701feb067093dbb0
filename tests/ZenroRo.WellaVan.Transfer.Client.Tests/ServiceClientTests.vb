Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports Xunit
Imports ZenroRo.WellaVan.Transfer.Client.Model
Imports ZenroRo.WellaVan.Transfer.Client.ServiceClients
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services

''' <summary>The client's service clients against stand-ins of the service on a loopback port.</summary>
Public Class ServiceClientTests

    <Fact>
    Public Sub TargetManagerLoadsTargetsAndFollowsGroupChangesFromTheService()
        Dim service As New FakeTargetService()
        Dim lobby As New Target("Serial", "COM1", Guid.NewGuid()) With {.Name = "Lobby"}
        Dim floor As New TargetGroup(Guid.NewGuid()) With {.Name = "Floor"}
        service.Targets.AddRange({lobby, floor})
        Dim address As String = Nothing
        Listen(service, address, Contract(Of ITargetManager)("/Targets"), Contract(Of ITargetEventSource)("/Targets/Events"))
        ' The clients with duplex subscriptions are left open: Mono does not finish closing a
        ' duplex session, so disposing them would wait out the close timeout.
        Dim manager As New TargetManager(address & "/Targets")
        Assert.Equal({"Lobby", "Floor"}, manager.GetItems().Select(Function(t) t.Name))

        ' Names clash ignoring case, except with the item being edited.
        Assert.False(manager.CheckUniqueName("LOBBY", Guid.Empty))
        Assert.True(manager.CheckUniqueName("LOBBY", lobby.Id))

        Assert.True(WaitFor(Function() service.Sink IsNot Nothing))
        service.Sink.GroupChildAdded(floor.Id, lobby.Id)
        Dim group = DirectCast(manager.GetItem(floor.Id), TargetGroup)
        Assert.True(WaitFor(Function() group.Children.Any(Function(c) c.Id = lobby.Id)))
    End Sub

    <Fact>
    Public Sub ExecutionManagerRunsTasksAndPassesOnProgress()
        Dim service As New FakeExecutionService()
        Dim address As String = Nothing
        Listen(service, address, Contract(Of IExecutionManager)("/Execute"), Contract(Of IExecutionEventSource)("/Execute/Events"))
        Dim targets As New TargetManager(address & "/Targets"), tasks As New TaskManager(address & "/Tasks", targets)
        Dim execution As New ExecutionManager(address & "/Execute", tasks, targets)
            Dim task = Guid.NewGuid()
            execution.RunImmediately(task)
            execution.Stop(task)
            Assert.True(WaitFor(Function() service.Calls.Count = 2))
            Assert.Equal({"RunImmediately " & task.ToString(), "Stop " & task.ToString()}, service.Calls)
            execution.SetTransferRetryCount(5)
            Assert.Equal(5, execution.GetTransferRetryCount())

            Dim progress As TransferProgressEventArgs = Nothing
            execution.TransferProgress.Subscribe(Sub(p) progress = p)
            Assert.True(WaitFor(Function() service.Sink IsNot Nothing))
            service.OnTransferProgressUpdated(New TransferProgressEventArgs(task, Guid.Empty, "Sending", TransferStatus.Sending))
            Assert.True(WaitFor(Function() progress IsNot Nothing))
            Assert.Equal("Sending", progress.Message)
    End Sub

    <Fact>
    Public Sub TaskManagerCreatesTheWizardsTaskOnTheService()
        Dim service As New FakeTaskService()
        Dim address As String = Nothing
        Listen(service, address, Contract(Of ITaskManager)("/Tasks"))
        Dim tasks As New TaskManager(address & "/Tasks", New TargetManager(address & "/Targets"))
        ' As the wizard's save: create, then configuration and displays.
        Dim task = tasks.Create("Fake", "Job")
        tasks.UpdateConfiguration(task.Id, New TaskConfig() With {.Name = "Job"})
        Dim target = Guid.NewGuid()
        tasks.AddTarget(task.Id, target)
        Assert.Equal("Job", task.Name)
        Assert.Equal({"Create Fake Job", "UpdateConfiguration Job", "AddTarget " & target.ToString()}, service.Calls)
    End Sub

    <Fact>
    Public Sub TaskFileManagerSendsTheFilesTheServiceAsksFor()
        Dim service As New FakeFileService()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName() & ".txt")
        File.WriteAllText(path, "collection")
        Dim stored As New TaskFile() With {.Name = IO.Path.GetFileName(path), .OriginalName = path, .OriginalComputer = Environment.MachineName}
        Dim task = Guid.NewGuid()
        Dim address As String = Nothing
        Try
            Using host = Listen(service, address, Contract(Of ITaskFileManager)("/Tasks/Files"))
                Using manager As New TaskFileManager(address & "/Tasks/Files")
                    manager.UpdateFiles(task, {stored, New TaskFile()})
                End Using
            End Using

            ' Only the file of this computer is checked, read afresh from the disk.
            Assert.Equal(TaskFile.FromOriginalFile(path).Crc, Assert.Single(service.Checked).Crc)
            Assert.Equal(service.Checked(0).Crc, stored.Crc)
            Assert.Equal(task, service.Uploaded.Id)
            Using zip As New ZipInputStream(New MemoryStream(service.Uploaded.Data))
                Assert.Equal(IO.Path.GetFileName(path), zip.GetNextEntry().Name)
                Assert.Null(zip.GetNextEntry())
            End Using
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub LogAndNotificationManagersPassDataBothWays()
        Dim service As New FakeLogService()
        Dim address As String = Nothing
        Using host = Listen(service, address, Contract(Of IServiceLogManager)("/Logs"), Contract(Of INotificationManager)("/Notifications"))
            Using logs As New ServiceLogManager(address & "/Logs"), notifications As New NotificationManager(address & "/Notifications")
                Assert.Equal("exported", New StreamReader(logs.ExportData()).ReadToEnd())
                logs.ImportTasks(New MemoryStream(Text.Encoding.UTF8.GetBytes("tasks")))
                Assert.Equal("tasks", service.Imported)

                Dim configuration = notifications.GetConfiguration(Nothing)
                Assert.Equal("Job", configuration.<WebEmail>.<JobName>.Value)
                notifications.UpdateConfiguration(configuration)
                Assert.Equal("Job", service.Configuration.<WebEmail>.<JobName>.Value)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TargetTesterStreamsStatusAndStopsTheTestWhenDisposed()
        Dim service As New FakeTestService()
        Dim target = Guid.NewGuid()
        Dim statuses As New List(Of String)
        Dim address As String = Nothing
        Listen(service, address, Contract(Of ITargetTest)("/Targets/Test"))
        Dim subscription = New TargetTester(address & "/Targets/Test").Test(target).Subscribe(Sub(s) statuses.Add(s.Message))
        Assert.True(WaitFor(Function() service.Callback IsNot Nothing))
        service.Callback.StatusChanged(New TestStatusEventArgs("replied"))
        Assert.True(WaitFor(Function() statuses.Count = 1))
        Assert.Equal({"replied"}, statuses)

        ' Disposing stops the test; the close of the session that follows never ends on Mono.
        Threading.Tasks.Task.Run(AddressOf subscription.Dispose)
        Assert.True(WaitFor(Function() service.Stopped = target))
    End Sub
End Class
