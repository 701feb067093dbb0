Imports System.IO
Imports System.Reflection
Imports System.Windows.Media
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services
Imports Xunit

Public Class ServiceTests

    <Fact>
    Public Sub StartAndStopLoadTheSavedStateAndSaveOnChangeAndOnExit()
        Dim appData As String
        Dim id As Guid
        Using svc As New ComposedService(SerializationOptions.All)
            appData = svc.AppData
            id = svc.Part(Of TargetManager)().Create("Fake", "Display", New FakeInfo With {.Value = "a"}).Id
            Assert.Contains(id.ToString(), File.ReadAllText(Path.Combine(Program.UserDirectory, "targets.xml")))
            svc.Part(Of ExecutionManager)().TransferRetryCount = 5
        End Using
        Using svc As New ComposedService(SerializationOptions.All, appData)
            Assert.Equal("Display", svc.Part(Of TargetManager)().GetItem(id).Name)
            Assert.Equal(5, svc.Part(Of ExecutionManager)().TransferRetryCount)
        End Using
    End Sub

    <Fact>
    Public Sub PersistenceFallsBackToTheBackupAndThenRunsWithoutData()
        Dim appData As String
        Dim id As Guid
        Using svc As New ComposedService(SerializationOptions.All)
            appData = svc.AppData
            id = svc.Part(Of TargetManager)().Create("Fake", "Display", New FakeInfo With {.Value = "a"}).Id
            svc.Part(Of TaskManager)().Create("Fake", "Job")
        End Using
        Dim dir = Path.Combine(appData, "Example Devices", "WellaVan Transfer")
        File.WriteAllText(Path.Combine(dir, "targets.xml"), "<Targets>")
        Using svc As New ComposedService(SerializationOptions.All, appData)
            Assert.NotNull(svc.Part(Of TargetManager)().GetItem(id))
            Assert.Single(svc.Part(Of TaskManager)().GetItems())
        End Using
        File.WriteAllText(Path.Combine(dir, "targets.xml"), "<Targets>")
        File.WriteAllText(Path.Combine(dir, "targets.backup.xml"), "<Targets>")
        Using svc As New ComposedService(SerializationOptions.Load, appData)
            Assert.Empty(svc.Part(Of TargetManager)().GetItems())
            Assert.Empty(svc.Part(Of TaskManager)().GetItems())
            Assert.Single(Directory.GetDirectories(Path.Combine(dir, "BadData")))
        End Using
    End Sub

    <Fact>
    Public Sub TargetsAreManagedDiscoveredAndReported()
        Using svc As New ComposedService(SerializationOptions.None)
            Dim targets = svc.Part(Of TargetManager)()
            Dim events As New Recorder
            targets.EventSource.Subscribe(events)
            Assert.Equal({"Ethernet", "Fake", "Serial"}, targets.GetItemTypes().OrderBy(Function(t) t))
            Assert.Null(targets.Create("Fake", "Invalid", New FakeInfo))
            Dim a = targets.Create("Fake", "A", New FakeInfo With {.Value = "a"})
            targets.Rename(a.Id, "A2")
            targets.UpdateInfo(a.Id, New FakeInfo With {.Value = "b"})
            Dim g = targets.CreateGroup("G", {a.Id})
            targets.UpdateChildren(g.Id, {})
            targets.Delete(a.Id)
            Assert.Equal({"Added " & a.Id.ToString(), "Item Name=A2", "Info Value=b", "Added " & g.Id.ToString(),
                          "ChildRemoved " & a.Id.ToString(), "Removed " & a.Id.ToString()}, events.Events)

            ' Under Mono a plug-in's info (Object) does not cross the wire, so the remote calls carry none.
            Dim address As Uri = Nothing
            Dim wired = targets.Create("Fake", "Wired", New FakeInfo With {.Value = "w"})
            Using Listen(Of ITargetManager)(targets, address)
                Dim client = Connect(Of ITargetManager)(address)
                Assert.Equal({"Ethernet", "Fake", "Serial"}, client.GetItemTypes().OrderBy(Function(t) t))
                client.Rename(wired.Id, "Renamed")
                Assert.Equal("Renamed", wired.Name)
            End Using
            ' Mono's callback proxy knows only the callback contract's own operations, not those it
            ' inherits from IItemEventSink, so the group events are the ones sent here.
            Dim group = targets.CreateGroup("Remote", {})
            Using Listen(Of ITargetEventSource)(targets.EventSource, address)
                Dim remote As New Recorder
                Connect(Of ITargetEventSource)(address, remote).Subscribe()
                Dim n = 0
                Assert.True(WaitFor(Function()
                                        n += 1
                                        targets.UpdateChildren(group.Id, If(n Mod 2 = 1, {wired.Id}, {}))
                                        Threading.Thread.Sleep(100)
                                        Return remote.Has("ChildAdded " & wired.Id.ToString())
                                    End Function), remote.ToString())
            End Using
            Using Listen(Of ITargetDiscovery)(targets, address)
                Dim remote As New Recorder
                Connect(Of ITargetDiscovery)(address, remote).Discover(New TargetDiscoveryParameters() {})
                Assert.True(WaitFor(Function() remote.Has("Completed")), remote.ToString())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TargetTestReportsThroughItsCallback()
        Using svc As New ComposedService(SerializationOptions.None)
            Dim target = svc.Part(Of TargetManager)().Create("Fake", "T", New FakeInfo With {.Value = "t"})
            Dim address As Uri = Nothing
            Using Listen(Of ITargetTest)(svc.Part(Of ExecutionManager)(), address)
                Dim remote As New Recorder
                Dim client = Connect(Of ITargetTest)(address, remote)
                client.StartTest(target.Id)
                Assert.True(WaitFor(Function() remote.Has("Status answered t")), remote.ToString())
                ' A test runs until it is stopped; then the target can be tested again.
                client.StopTest(target.Id)
                client.StartTest(target.Id)
                Assert.True(WaitFor(Function() remote.Events.Count = 2), remote.ToString())
                client.StopTest(target.Id)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TasksAreConfiguredScheduledAndReported()
        Using svc As New ComposedService(SerializationOptions.None)
            Dim tasks = svc.Part(Of TaskManager)()
            Dim targets = svc.Part(Of TargetManager)()
            Dim events As New Recorder
            tasks.EventSource.Subscribe(events)
            Dim target = targets.Create("Fake", "T", New FakeInfo With {.Value = "t"})
            Dim task = tasks.Create("Fake", "Job")
            Assert.IsType(Of BurstTask)(task)
            Assert.IsType(Of SustainedTask)(tasks.Create("Fake Sustained", "Sustained"))
            Assert.IsType(Of SustainedSchedule)(tasks.CreateSchedule("Fake Sustained"))
            tasks.UpdateConfiguration(task.Id, New TaskConfig With {.Name = "Job2", .UIBackgroundColor = Color.FromArgb(255, 1, 2, 3)})
            Dim schedule = DirectCast(tasks.CreateSchedule("Fake"), BurstSchedule)
            schedule.SendTime = Date.Now.AddHours(1)
            tasks.UpdateSchedule(task.Id, schedule)
            tasks.AddTarget(task.Id, target.Id)
            tasks.UpdateInfo(task.Id, New FakeInfo With {.Value = "v"})
            targets.Delete(target.Id)
            tasks.Delete(task.Id)
            For Each e In {"Item Name=Job2", "Item UIBackgroundColor", "Schedule BurstSchedule", "TargetAdded " & target.Id.ToString(),
                           "Info Value=v", "TargetRemoved " & target.Id.ToString(), "Removed " & task.Id.ToString()}
                Assert.True(events.Has(e), e)
            Next
            Assert.Equal(Color.FromArgb(255, 1, 2, 3), task.UIBackgroundColor)

            Dim address As Uri = Nothing
            Dim wired = tasks.Create("Fake", "Wired")
            Using Listen(Of ITaskManager)(tasks, address)
                Dim client = Connect(Of ITaskManager)(address)
                Assert.Equal({"Code Update", "Collection Update", "Fake", "Fake Sustained", "Live Data", "Scheduled Message"}, client.GetItemTypes().OrderBy(Function(t) t))
                client.Rename(wired.Id, "Renamed")
                Assert.Equal("Renamed", wired.Name)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TaskFilesAreCheckedAndUpdated()
        Using svc As New ComposedService(SerializationOptions.None)
            Dim files = svc.Part(Of TaskFileManager)()
            Dim id = Guid.NewGuid()
            Dim source = Path.Combine(svc.AppData, "show.txt")
            File.WriteAllText(source, "hello")
            File.SetLastWriteTimeUtc(source, New Date(2020, 1, 1, 0, 0, 0, DateTimeKind.Utc))
            Dim original = TaskFile.FromOriginalFile(source)
            Assert.Single(files.CheckTaskFiles(id, {original}))
            Dim address As Uri = Nothing
            Using Listen(Of ITaskFileManager)(files, address)
                Dim client = Connect(Of ITaskFileManager)(address)
                client.UpdateTaskFiles(TaskFileData.Create(id, {source}))
                Assert.Empty(client.CheckTaskFiles(id, {original}))
            End Using
            Assert.Equal("hello", File.ReadAllText(Path.Combine(Program.UserDirectory, "Tasks", id.ToString(), "show.txt")))
            original.Crc += 1
            Assert.Single(files.CheckTaskFiles(id, {original}))
        End Using
    End Sub

    <Fact>
    Public Sub ExecutionRunsStopsSkipsAndForcesTransfers()
        Using svc As New ComposedService(SerializationOptions.None)
            Dim tasks = svc.Part(Of TaskManager)()
            Dim target = svc.Part(Of TargetManager)().Create("Fake", "T", New FakeInfo With {.Value = "t"})
            Dim task = tasks.Create("Fake", "Job")
            tasks.UpdateInfo(task.Id, New FakeInfo With {.Value = "job"})
            tasks.AddTarget(task.Id, target.Id)
            Dim execution = svc.Part(Of ExecutionManager)()
            Dim events As New Recorder
            DirectCast(execution.EventSource, ExecutionEventSource).Subscribe(events)

            execution.RunImmediately(task.Id)
            Assert.True(WaitFor(Function() events.Has("Transfer Complete")), events.ToString())
            Assert.True(events.Has("Transfer sent job to t"), events.ToString())
            Assert.True(events.Has("Transfer Transfer completed at"), events.ToString())
            Assert.Contains(execution.GetCurrentTransferStatus(), Function(s) s.Target = target.Id)

            Dim schedule = DirectCast(tasks.CreateSchedule("Fake"), BurstSchedule)
            schedule.SendTime = Date.Now.AddHours(1)
            tasks.UpdateSchedule(task.Id, schedule)
            events.Events.Clear()
            execution.Run(task.Id)
            Assert.True(WaitFor(Function() events.Has("Transfer Next run at")), events.ToString())
            execution.ForceTransfer(task.Id)
            Assert.True(WaitFor(Function() events.Has("Transfer sent job to t")), events.ToString())
            execution.SkipRun(task.Id)
            Assert.True(events.Has("Transfer Run skipped by user"), events.ToString())
            ' Run immediately sends at once, although the next run is an hour away.
            events.Events.Clear()
            execution.RunImmediately(task.Id)
            Assert.True(WaitFor(Function() events.Has("Transfer sent job to t")), events.ToString())
            execution.Stop(task.Id)
            Assert.True(events.Has("Transfer Stopped by user"), events.ToString())
            Assert.Contains(execution.GetCurrentTaskStatus(), Function(s) s.Task = task.Id AndAlso Not s.Running)

            Dim address As Uri = Nothing
            Using Listen(Of IExecutionManager)(execution, address)
                Dim client = Connect(Of IExecutionManager)(address)
                client.SetTransferRetryCount(4)
                Assert.True(WaitFor(Function() client.GetTransferRetryCount() = 4), "retry count")
                Assert.Contains(client.GetCurrentTaskStatus(), Function(s) s.Task = task.Id)
            End Using
            Using Listen(Of IExecutionEventSource)(execution.EventSource, address)
                Dim remote As New Recorder
                Connect(Of IExecutionEventSource)(address, remote).Subscribe()
                Assert.True(WaitFor(Function()
                                        execution.RunTarget(task.Id, target.Id)
                                        Threading.Thread.Sleep(200)
                                        Return remote.Has("Transfer Next run at")
                                    End Function), remote.ToString())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub NotificationsAreConfiguredTestedAndSentByMonitors()
        Using svc As New ComposedService(SerializationOptions.None)
            Dim notifications = svc.Part(Of NotificationManager)()
            Assert.Equal("nobody", notifications.GetConfiguration(Nothing).Element("FakeNotifier").@address)
            notifications.UpdateConfiguration(<NotificationConfiguration><FakeNotifier address="ops"/></NotificationConfiguration>)
            Assert.Equal("no route to ops", notifications.SendTestMessage("Fake").Message)

            Dim target = svc.Part(Of TargetManager)().Create("Fake", "Watched", New FakeInfo With {.Value = "t"})
            Dim task = svc.Part(Of TaskManager)().Create("Fake", "Job")
            svc.Part(Of TaskManager)().AddTarget(task.Id, target.Id)
            svc.Part(Of ExecutionManager)().RunImmediately(task.Id)
            Assert.True(WaitFor(Function()
                                    SyncLock FakeNotifier.Sent
                                        Return FakeNotifier.Sent.Contains("ops <- Watched: sent  to t")
                                    End SyncLock
                                End Function))

            Dim address As Uri = Nothing
            Using Listen(Of INotificationManager)(notifications, address)
                Dim client = Connect(Of INotificationManager)(address)
                client.UpdateConfiguration(<NotificationConfiguration><FakeNotifier address="desk"/></NotificationConfiguration>)
                Assert.Equal("desk", client.GetConfiguration(Nothing).Element("FakeNotifier").@address)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LogsAreListedReadDeletedExportedAndImported()
        Dim exported As New MemoryStream()
        Dim targetId, taskId As Guid
        Using svc As New ComposedService(SerializationOptions.None)
            Dim logs = GetLogManager(svc)
            For i = 1 To 3
                Dim log = Path.Combine(Program.UserDirectory, "day" & i & ".log")
                File.WriteAllText(log, "line " & i)
                File.SetLastWriteTime(log, Date.Now.AddDays(-i))
            Next
            Assert.Equal(3, logs.GetLogNames().Length)
            Using reader As New StreamReader(logs.GetLogData("day1"))
                Assert.Equal("line 1", reader.ReadToEnd())
            End Using
            logs.DeleteLogs()
            Assert.Equal({"day1", "day2"}, logs.GetLogNames().OrderBy(Function(n) n))

            targetId = svc.Part(Of TargetManager)().Create("Fake", "Display", New FakeInfo With {.Value = "a"}).Id
            taskId = svc.Part(Of TaskManager)().Create("Fake", "Job").Id
            svc.Part(Of TaskManager)().AddTarget(taskId, targetId)
            Assert.Contains("Display", New StreamReader(logs.GetTargetData()).ReadToEnd())
            Assert.Contains("Job", New StreamReader(logs.GetTaskData()).ReadToEnd())
            logs.ExportData().CopyTo(exported)
        End Using

        Dim appData As String
        Using svc As New ComposedService(SerializationOptions.None)
            appData = svc.AppData
            Dim address As Uri = Nothing
            Using Listen(Of IServiceLogManager)(GetLogManager(svc), address)
                Dim client = Connect(Of IServiceLogManager)(address)
                client.ImportData(New MemoryStream(exported.ToArray()))
            End Using
        End Using
        Using svc As New ComposedService(SerializationOptions.Load, appData)
            Assert.Equal({targetId}, svc.Part(Of TaskManager)().GetItem(taskId).Targets)
            Dim events As New Recorder
            DirectCast(svc.Part(Of ExecutionManager)().EventSource, ExecutionEventSource).Subscribe(events)
            GetLogManager(svc).RestartService()
            Assert.True(WaitFor(Function() events.Has("Transfer sent")), events.ToString())
        End Using
    End Sub

    Friend Shared Function GetLogManager(svc As ComposedService) As LogManager
        Return DirectCast(GetType(TransferService).GetField("_logManager", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(svc.Host.Service), LogManager)
    End Function
End Class
