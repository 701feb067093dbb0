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
    Public Sub TargetManagerLoadsTargetsAndFollowsAdditionsFromTheService()
        Dim service As New FakeTargetService()
        service.Targets.Add(New Target("Serial", "COM1", Guid.NewGuid()) With {.Name = "Lobby"})
        Dim address As String = Nothing
        Dim host = Listen(service, address, Contract(Of ITargetManager)("/Targets"), Contract(Of ITargetEventSource)("/Targets/Events"))
        Dim manager As New TargetManager(address & "/Targets")
        Try
            Assert.Equal({"Lobby"}, manager.GetItems().Select(Function(t) t.Name))

            Dim added As Target = Nothing
            AddHandler manager.ItemAdded, Sub(sender, e) added = e.Item
            Assert.True(WaitFor(Function() service.Sink IsNot Nothing))
            Dim hall = service.Create("Serial", "Hall", "COM2")
            service.Sink.OnAdded(hall.Id)
            Assert.True(WaitFor(Function() added IsNot Nothing))
            Assert.Equal("Hall", added.Name)

            ' Names clash ignoring case, except with the item being edited.
            Assert.False(manager.CheckUniqueName("HALL", Guid.Empty))
            Assert.True(manager.CheckUniqueName("HALL", hall.Id))
        Finally
            ' Mono does not finish closing a duplex session, so the service goes first.
            host.Abort()
            manager.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ExecutionManagerRunsTasksAndPassesOnProgress()
        Dim service As New FakeExecutionService()
        Dim address As String = Nothing
        Dim host = Listen(service, address, Contract(Of IExecutionManager)("/Execute"), Contract(Of IExecutionEventSource)("/Execute/Events"))
        Dim targets As New TargetManager(address & "/Targets"), tasks As New TaskManager(address & "/Tasks", targets)
        Dim execution As New ExecutionManager(address & "/Execute", tasks, targets)
        Try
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
        Finally
            host.Abort()
            execution.Dispose()
            tasks.Dispose()
            targets.Dispose()
        End Try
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
        Dim host = Listen(service, address, Contract(Of ITargetTest)("/Targets/Test"))
        Dim subscription = New TargetTester(address & "/Targets/Test").Test(target).Subscribe(Sub(s) statuses.Add(s.Message))
        Dim ending As Threading.Tasks.Task = Nothing
        Try
            Assert.True(WaitFor(Function() service.Callback IsNot Nothing))
            service.Callback.StatusChanged(New TestStatusEventArgs("replied"))
            Assert.True(WaitFor(Function() statuses.Count = 1))
            ending = Threading.Tasks.Task.Run(AddressOf subscription.Dispose)
            Assert.True(WaitFor(Function() service.Stopped = target))
        Finally
            host.Abort()
            If ending Is Nothing Then subscription.Dispose() Else ending.Wait()
        End Try
        Assert.Equal({"replied"}, statuses)
    End Sub
End Class
