Imports System.ComponentModel.Composition.Hosting
Imports System.Drawing.Imaging
Imports System.IO
Imports System.ServiceModel
Imports System.Threading
Imports System.Windows
Imports Xunit
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Plugins
Imports ZenroRo.WellaVan.Transfer.Core.Serialization
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

''' <summary>
''' The Scheduled Message plug-in as the service composes it from its assembly.
''' </summary>
Public Class ScheduledMessageTests
    Implements IDisposable

    Private Const TaskType = "Scheduled Message"
    Private ReadOnly _container As New CompositionContainer(New AssemblyCatalog(GetType(Service.ScheduledMessage.TaskProvider).Assembly))
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "smtest-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _container.Dispose()
        Directory.Delete(_dir, True)
    End Sub

    Private Function Provider() As Lazy(Of ITaskInfoProvider, ITaskInfoProviderMetadata)
        Return _container.GetExports(Of ITaskInfoProvider, ITaskInfoProviderMetadata)().Single(Function(e) e.Metadata.Type = TaskType)
    End Function

    <Fact>
    Public Sub TaskInfoIsCreatedUpdatedSavedAndLoaded()
        Dim serializer = _container.GetExports(Of IXmlItemSerializer(Of Task), ITaskInfoSerializerMetadata)().Single(Function(e) e.Metadata.Type = TaskType)
        Dim info = DirectCast(Provider().Value.Create(), ScheduledMessageTaskInfo)
        info.Collection.Name = "design.zip"
        info.Polled = True
        info.PollRate = TimeSpan.FromMinutes(5)
        info.Controls.Add(New ScheduledMessageControl() With {.Name = "Msg1", .Directory = _dir, .Duration = 15, .Bounds = New Rect(10, 20, 320, 240), .PreserveExistingMessages = True})

        Dim loaded = DirectCast(serializer.Value.Deserialize(serializer.Value.Serialize(info)), ScheduledMessageTaskInfo)
        Assert.Equal("design.zip", loaded.Collection.Name)
        Assert.True(loaded.Polled)
        Assert.Equal(TimeSpan.FromMinutes(5), loaded.PollRate)
        Dim c = loaded.Controls.Single()
        Assert.Equal({"Msg1", _dir}, {c.Name, c.Directory})
        Assert.Equal(15, c.Duration)
        Assert.Equal(New Rect(10, 20, 320, 240), c.Bounds)
        Assert.True(c.PreserveExistingMessages)
        ' Fractional bounds load back as they were saved.
        c.Bounds = New Rect(10.5, 20, 320.25, 240)
        Assert.Equal(c.Bounds, DirectCast(serializer.Value.Deserialize(serializer.Value.Serialize(loaded)), ScheduledMessageTaskInfo).Controls.Single().Bounds)

        ' A zero poll rate is saved for an unpolled task and loads as unpolled.
        info.Polled = False
        Assert.False(DirectCast(serializer.Value.Deserialize(serializer.Value.Serialize(info)), ScheduledMessageTaskInfo).Polled)

        ' Updating copies the controls rather than sharing them.
        Provider().Value.Update(loaded, info)
        Assert.False(loaded.Polled)
        Assert.NotSame(info.Controls(0), loaded.Controls.Single())
    End Sub

    <Fact>
    Public Sub TestDirectoryTellsWhetherTheFolderExistsAtTheServiceAddress()
        ' Hosted as the service hosts a provider's contract, at its relative address.
        Dim export = Provider()
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim uri As New Uri(String.Format("net.tcp://127.0.0.1:{0}{1}", CType(probe.LocalEndpoint, Net.IPEndPoint).Port, export.Metadata.ServiceRelativeAddress))
        probe.Stop()
        Using service As New ServiceHost(export.Value, uri)
            service.AddServiceEndpoint(export.Metadata.ServiceType, WcfBindingHelper.CreateDefaultBinding(), "").Address = WcfBindingHelper.CreateEndpoint(uri)
            service.Open()
            Dim factory As New ChannelFactory(Of IScheduledMessageTaskHost)(WcfBindingHelper.CreateDefaultBinding(), WcfBindingHelper.CreateEndpoint(uri))
            Dim host = factory.CreateChannel()
            Assert.True(host.TestDirectory(_dir))
            Assert.False(host.TestDirectory(Path.Combine(_dir, "missing")))
            Assert.False(host.TestDirectory(Nothing))
            factory.Close()
        End Using
    End Sub

    <Fact>
    Public Sub RunningTheTaskReportsEachPictureFolderAndSignalsChanges()
        SavePicture("a.png", 10)
        SavePicture("b.png", 50)
        File.WriteAllText(Path.Combine(_dir, "c.jpg"), "not a picture")
        File.WriteAllText(Path.Combine(_dir, "notes.txt"), "not counted")
        Dim info As New ScheduledMessageTaskInfo() With {.Polled = True, .PollRate = TimeSpan.FromMilliseconds(200)}
        info.Collection.Name = "design.zip"
        info.Controls.Add(New ScheduledMessageControl() With {.Name = "Msg1", .Directory = _dir, .Bounds = New Rect(0, 0, 20, 20)})
        info.Controls.Add(New ScheduledMessageControl() With {.Name = "Msg2", .Directory = Path.Combine(_dir, "missing")})

        Dim factory = _container.GetExports(Of Func(Of SustainedTask, Func(Of TaskFile, String), ITaskExecutor), ITransferItemMetadata)().Single(Function(e) e.Metadata.Type = TaskType).Value
        Dim executor = factory(New SustainedTask(TaskType, info, True), Function(tf) Path.Combine(_dir, tf.Name))
        Dim statuses As New List(Of ScheduledMessageEventArgs)
        Dim updates As Integer
        Dim onStatus = Sub(s As TaskStatusEventArgs)
                           SyncLock statuses
                               statuses.Add(DirectCast(s, ScheduledMessageEventArgs))
                           End SyncLock
                       End Sub
        Using statusSubscription = executor.Status.Subscribe(onStatus), updateSubscription = executor.UpdateAvailable.Subscribe(Sub(u) Interlocked.Increment(updates))
            executor.Start()

            ' The first reading happens as the task starts.
            Assert.Equal(1, updates)
            Dim found = statuses.Last(Function(s) s.Directory = _dir)
            Assert.Equal(DirectoryStatus.TooLargePictures, found.Status)
            Assert.Equal(3, found.Count)
            Assert.Equal({"b.png"}, found.TooLarge)
            Assert.Equal({"c.jpg"}, found.BadFiles)
            Assert.Equal(DirectoryStatus.Failed, statuses.Last(Function(s) s.Directory.EndsWith("missing")).Status)
            ' The missing collection is a task-level message for the client.
            Assert.Contains(statuses, Function(s) s.Directory.StartsWith("Fake_Message"))

            ' A new picture is seen at the next poll.
            SavePicture("d.png", 5)
            Dim waited = 0
            While Volatile.Read(updates) < 2 AndAlso waited < 5000
                Thread.Sleep(50)
                waited += 50
            End While
            executor.Stop()
            Assert.Equal(2, updates)
            Assert.Equal(4, DirectCast(executor.LastStatuses.Single(Function(s) DirectCast(s, ScheduledMessageEventArgs).Directory = _dir), ScheduledMessageEventArgs).Count)
        End Using
    End Sub

    Private Sub SavePicture(name As String, size As Integer)
        Using picture As New System.Drawing.Bitmap(size, size)
            picture.Save(Path.Combine(_dir, name), ImageFormat.Png)
        End Using
    End Sub

End Class
