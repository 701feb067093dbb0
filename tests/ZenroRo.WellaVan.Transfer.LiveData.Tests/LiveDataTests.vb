Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.IO
Imports System.Reactive.Linq
Imports System.ServiceModel
Imports System.Threading
Imports System.Xml.Linq
Imports Xunit
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Plugins
Imports ZenroRo.WellaVan.Transfer.Core.Serialization
Imports ZenroRo.WellaVan.Transfer.Plugins.Default
Imports ZenroRo.WellaVan.Transfer.Plugins.Default.Targets
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

''' <summary>
''' The Live Data plug-in as the service composes it from its assembly.
''' </summary>
Public Class LiveDataTests
    Implements IDisposable

    Private Const TaskType = "Live Data"
    Private Const DoNothing = "resource://Transforms/DoNothing.xsl"
    Private Const Upper = "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform""><xsl:template match=""/*""><xsl:copy>" &
        "<xsl:for-each select=""*""><xsl:copy><xsl:value-of select=""translate(., 'web', 'WEB')""/></xsl:copy></xsl:for-each></xsl:copy></xsl:template></xsl:stylesheet>"
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "ldtest-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _container As CompositionContainer
    Private ReadOnly _web As New StandInHttpServer()

    Public Sub New()
        Directory.CreateDirectory(_dir)
        _container = New CompositionContainer(New AssemblyCatalog(GetType(TaskProvider).Assembly))
        _container.ComposeExportedValue("TaskFileBaseDirectory", _dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _container.Dispose()
        _web.Dispose()
        Directory.Delete(_dir, True)
    End Sub

    Private Function Provider() As ITaskInfoProvider
        Return _container.GetExports(Of ITaskInfoProvider, ITaskInfoProviderMetadata)().Single(Function(e) e.Metadata.Type = TaskType).Value
    End Function

    Private Shared Function Generic(input As MaybeFileAddress, transform As String) As GenericSource
        Return New GenericSource() With {.Input = input, .Transform = MaybeFileAddress.FromAddress(transform)}
    End Function

    <Fact>
    Public Sub TaskInfoIsCreatedUpdatedSavedAndLoadedInBothVersions()
        Dim serializer = _container.GetExports(Of IXmlItemSerializer(Of Task), ITaskInfoSerializerMetadata)().Single(Function(e) e.Metadata.Type = TaskType).Value
        Dim info = DirectCast(Provider().Create(), LiveDataTaskInfo)
        info.Collection.Name = "design.zip"
        info.CustomerId = "C1"
        Dim dataFile As New TaskFile() With {.Name = "data.xml", .OriginalName = "/home/data.xml", .OriginalComputer = "PC", .Crc = &H1234, .LastWriteTimeUtc = New Date(2020, 1, 2, 3, 4, 5, DateTimeKind.Utc)}
        info.Sources.Add(Generic(MaybeFileAddress.FromFile(dataFile), DoNothing))
        info.Sources(0).UpdateFrequency = TimeSpan.FromSeconds(30)

        Dim data = serializer.Serialize(info)
        Assert.Equal("2.0", data.@version)
        Dim loaded = DirectCast(serializer.Deserialize(data), LiveDataTaskInfo)
        Assert.Equal({"design.zip", "C1"}, {loaded.Collection.Name, loaded.CustomerId})
        Dim source = DirectCast(loaded.Sources.Single(), GenericSource)
        Assert.Equal(TimeSpan.FromSeconds(30), source.UpdateFrequency)
        Dim file = DirectCast(source.Input, MaybeFileAddress.FileAddress).File
        Assert.Equal({"data.xml", "/home/data.xml", "PC"}, {file.Name, file.OriginalName, file.OriginalComputer})
        Assert.Equal(dataFile.LastWriteTimeUtc, file.LastWriteTimeUtc)
        Assert.Equal(&H1234, file.Crc)
        Assert.Equal({DoNothing}, source.Transforms)

        ' Version 1, as the database converter writes it: the collection as a path, unknown
        ' source kinds dropped.
        Dim v1 = DirectCast(serializer.Deserialize(
            <LiveData>
                <Collection>/old/design.zip</Collection>
                <Sources>
                    <Generic input="http://feed/a" transform="/old/a.xsl" updateFrequency="00:01:00"/>
                    <Unknown/>
                </Sources>
            </LiveData>), LiveDataTaskInfo)
        Assert.Equal({"design.zip", "/old/design.zip"}, {v1.Collection.Name, v1.Collection.OriginalName})
        source = DirectCast(v1.Sources.Single(), GenericSource)
        Assert.Equal({"http://feed/a"}, source.Inputs)
        Assert.Equal({"/old/a.xsl"}, source.Transforms)
        Assert.False(source.Input.IsFile)
        Assert.Equal(TimeSpan.FromMinutes(1), source.UpdateFrequency)

        ' An update keeps a source of the same kind and takes on the new settings and sources.
        Dim kept = info.Sources(0)
        Provider().Update(info, v1)
        Assert.Same(kept, info.Sources.Single())
        Assert.Equal({"http://feed/a"}, kept.Inputs)
        Assert.Equal(TimeSpan.FromMinutes(1), kept.UpdateFrequency)
        Assert.Equal("design.zip", info.Collection.Name)
    End Sub

    <Fact>
    Public Sub TestSourceAnswersForEachKindOfAddressAtTheServiceAddress()
        Dim otherTask = Guid.NewGuid()
        Directory.CreateDirectory(Path.Combine(_dir, otherTask.ToString()))
        System.IO.File.WriteAllText(Path.Combine(_dir, otherTask.ToString(), "shared.xml"), "<a/>")
        _web.Pages("/data") = "<LiveData/>"
        _web.Pages("/empty") = ""

        ' Hosted as the service hosts a provider's contract, at its relative address.
        Dim export = _container.GetExports(Of ITaskInfoProvider, ITaskInfoProviderMetadata)().Single(Function(e) e.Metadata.Type = TaskType)
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim uri As New Uri(String.Format("net.tcp://127.0.0.1:{0}{1}", CType(probe.LocalEndpoint, Net.IPEndPoint).Port, export.Metadata.ServiceRelativeAddress))
        probe.Stop()
        Using service As New ServiceHost(export.Value, uri)
            service.AddServiceEndpoint(export.Metadata.ServiceType, WcfBindingHelper.CreateDefaultBinding(), "").Address = WcfBindingHelper.CreateEndpoint(uri)
            service.Open()
            Dim factory As New ChannelFactory(Of ILiveDataTaskHost)(WcfBindingHelper.CreateDefaultBinding(), WcfBindingHelper.CreateEndpoint(uri))
            Dim host = factory.CreateChannel()

            Assert.Equal(SourceTestStatus.Empty, host.TestSource(" ").Result)
            Assert.Equal(SourceTestStatus.LocalFile, host.TestSource(Path.Combine(_dir, "any.xml")).Result)
            Assert.Equal(SourceTestStatus.LocalFile, host.TestSource("nowhere.xml").Result)
            Assert.Equal({otherTask}, host.TestSource("shared.xml").ContainingTasks)
            Assert.Equal(SourceTestStatus.Success, host.TestSource(_web.Prefix & "data").Result)
            Assert.Equal(SourceTestStatus.Success, host.TestSource(DoNothing).Result)
            Assert.Equal(SourceTestStatus.Empty, host.TestSource(_web.Prefix & "empty").Result)
            Dim failed = host.TestSource(_web.Prefix & "missing")
            Assert.Equal(SourceTestStatus.Failed, failed.Result)
            Assert.Contains("404", failed.ErrorMessage)
            factory.Close()
        End Using
    End Sub

    <Fact>
    Public Sub AnHttpRequestGivenUpLeavesNoConnectionOpen()
        ' A stopped task gives up its requests; the few connections a host allows must stay free.
        _web.Pages("/data") = "<LiveData/>"
        Dim provider As New Providers.HttpDataProvider()
        For i = 1 To 3
            provider.GetDataAsync(_web.Prefix & "data").Subscribe(Sub(d) Return).Dispose()
        Next
        Assert.Equal("<LiveData/>", provider.GetDataAsync(_web.Prefix & "data").Timeout(TimeSpan.FromSeconds(10)).Wait().Data)
    End Sub

    <Fact>
    Public Sub RunningTaskPollsTheSourcesMergesThemAndReportsStatus()
        ' The Stock feed's main address (app.config) fails, so its backup is read.
        Dim feeds As New StandInHttpServer(47611)
        feeds.Pages("/main") = Nothing
        feeds.Pages("/backup") = "<LiveData><Line3>stock</Line3></LiveData>"
        _web.Pages("/lines2") = "<LiveData><Line2>web</Line2></LiveData>"
        System.IO.File.WriteAllText(Path.Combine(_dir, "lines1.xml"), "<LiveData><Line1>file</Line1></LiveData>")
        System.IO.File.WriteAllText(Path.Combine(_dir, "upper.xsl"), Upper)

        Dim info As New LiveDataTaskInfo()
        info.Sources.Add(Generic(MaybeFileAddress.FromFile(New TaskFile() With {.Name = "lines1.xml"}), DoNothing))
        info.Sources(0).UpdateFrequency = TimeSpan.FromMilliseconds(300)
        info.Sources.Add(New GenericSource() With {.Input = MaybeFileAddress.FromAddress(_web.Prefix & "lines2"), .Transform = MaybeFileAddress.FromFile(New TaskFile() With {.Name = "upper.xsl"})})
        info.Sources.Add(New StockSource() With {.CustomerId = "C1"})

        Dim factory = _container.GetExports(Of Func(Of SustainedTask, Func(Of TaskFile, String), ITaskExecutor), ITransferItemMetadata)().Single(Function(e) e.Metadata.Type = TaskType).Value
        Dim executor = factory(New SustainedTask(TaskType, info, False), Function(tf) Path.Combine(_dir, tf.Name))
        Dim statuses As New List(Of LiveDataEventArgs)
        Dim onStatus = Sub(s As TaskStatusEventArgs)
                           SyncLock statuses
                               statuses.Add(DirectCast(s, LiveDataEventArgs))
                           End SyncLock
                       End Sub
        Dim updates As Integer
        Using statusSubscription = executor.Status.Subscribe(onStatus), updateSubscription = executor.UpdateAvailable.Subscribe(Sub(u) Interlocked.Increment(updates))
            executor.Start()
            Assert.True(WaitFor(Function() Line(info, "Line1") = "file" AndAlso Line(info, "Line2") = "WEB" AndAlso Line(info, "Line3") = "stock"), info.DisplayData)

            ' The file source is read again at its own frequency.
            System.IO.File.WriteAllText(Path.Combine(_dir, "lines1.xml"), "<LiveData><Line1>changed</Line1></LiveData>")
            Assert.True(WaitFor(Function() Line(info, "Line1") = "changed"), info.DisplayData)
            executor.Stop()
        End Using
        DirectCast(executor, IDisposable).Dispose()
        feeds.Dispose()

        ' The merged lines go to an Ethernet display (line 9 always, last).
        Dim sender = _container.GetExports(Of ITransferExecutor, ITransferExecutorMetadata)().Single(Function(e) e.Metadata.TaskType = TaskType AndAlso e.Metadata.TargetType = "Ethernet").Value
        Using display As New StandInDisplay(3)
            Dim target As New SshNetTargetInfo() With {.SshNetwork = New SshNetwork(Guid.NewGuid(), "Net", "127.0.0.1", display.Port, display.Port, 2, True), .IpAddr = "127.0.0.1", .Port = display.Port, .Address = 3}
            Dim progress = sender.Execute(info, target, target.SshNetwork, Function(tf) Path.Combine(_dir, tf.Name)).Timeout(TimeSpan.FromSeconds(60)).ToList().Wait()
            Assert.All(progress, Sub(p) Assert.Null(p.Error))
            Assert.Equal({"Sending line 1 packet 1 of 1.", "Sending line 2 packet 1 of 1.", "Sending line 3 packet 1 of 1.", "Sending line 9 packet 1 of 1."},
                         progress.Select(Function(p) p.Message).Where(Function(m) m IsNot Nothing AndAlso m.StartsWith("Sending line")).Distinct())
        End Using
        ' A long line that deflates into one packet goes as the end packet that says it is compressed.
        Dim longLine = New String("a"c, 500)
        Assert.Equal({1 Or &HA0, 1 Or &HA0}, {CInt(New SshNetDisplayCommandBuilder(3).LiveData(1, longLine).Single()(8)), CInt(New SerialDisplayCommandBuilder(3).LiveData(1, longLine).Single()(5))})

        Assert.True(updates > 0)
        SyncLock statuses
            Assert.Contains(statuses, Function(s) s.Component = SourceComponent.Input AndAlso s.Status = SourceComponentStatus.Failed AndAlso s.Address = feeds.Prefix & "main?qk=C1&fd=s1")
            Assert.Contains(statuses, Function(s) s.Component = SourceComponent.Input AndAlso s.Status = SourceComponentStatus.Success AndAlso s.Address = feeds.Prefix & "backup?qk=C1&fd=s1")
            Assert.Contains(statuses, Function(s) s.Component = SourceComponent.Transform AndAlso s.Status = SourceComponentStatus.Success AndAlso s.Data = Upper)
            Assert.Contains(statuses, Function(s) s.Component = SourceComponent.Display AndAlso s.Status = SourceComponentStatus.Success AndAlso s.Address Is Nothing)
        End SyncLock
    End Sub

    Private Shared Function Line(info As LiveDataTaskInfo, name As String) As String
        If String.IsNullOrEmpty(info.DisplayData) Then Return Nothing
        Return XElement.Parse(info.DisplayData).Element(name)?.Value
    End Function

    Private Shared Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Dim deadline = Date.Now.AddSeconds(15)
        While Not condition() AndAlso Date.Now < deadline
            Thread.Sleep(50)
        End While
        Return condition()
    End Function

End Class
