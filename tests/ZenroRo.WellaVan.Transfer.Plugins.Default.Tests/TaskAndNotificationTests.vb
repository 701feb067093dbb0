Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.Reactive.Subjects
Imports Xunit
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Plugins
Imports ZenroRo.WellaVan.Transfer.Plugins.Default
Imports ZenroRo.WellaVan.Transfer.Plugins.Default.Monitors
Imports ZenroRo.WellaVan.Transfer.Plugins.Default.Notification
Imports ZenroRo.WellaVan.Transfer.Plugins.Default.Tasks
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

Public Class TaskAndNotificationTests

    <Fact>
    Public Sub TheServiceFindsThePlugIns()
        Dim container As New CompositionContainer(New AssemblyCatalog(GetType(FileTaskInfo).Assembly))
        container.ComposeExportedValue(Of Core.Services.ITargetManager)(New TargetList())
        Assert.Equal({"Ethernet", "Serial"}, container.GetExports(Of ITargetTester, ITransferItemMetadata)().Select(Function(e) e.Metadata.Type).OrderBy(Function(t) t))
        Assert.Equal({"Ethernet", "Serial"}, container.GetExports(Of ITargetInfoProvider, ITargetInfoProviderMetadata)().Select(Function(e) e.Metadata.Type).OrderBy(Function(t) t))
        Assert.Equal(4, container.GetExports(Of ITransferExecutor, ITransferExecutorMetadata)().Count())
        Assert.Equal({"Code Update", "Collection Update"}, container.GetExports(Of ITaskInfoProvider, ITaskInfoProviderMetadata)().Select(Function(e) e.Metadata.Type).OrderBy(Function(t) t))
        Assert.IsType(Of WebEmailNotifier)(container.GetExportedValue(Of INotifier)())
        Assert.IsType(Of WebEmailSerialTargetMonitor)(container.GetExportedValue(Of ITargetMonitor)())
    End Sub

    <Fact>
    Public Sub FileTasksAreCreatedUpdatedAndSaved()
        Dim provider As ITaskInfoProvider = New CollectionProvider()
        Dim info = DirectCast(provider.Create(), FileTaskInfo)
        provider.Update(info, New FileTaskInfo With {.File = New TaskFile With {.Name = "design.zip", .Crc = 42, .OriginalName = "C:\designs\design.zip"}})
        Assert.Equal({"design.zip", "42"}, {info.File.Name, info.File.Crc.ToString()})

        Dim serializer As IXmlItemSerializer(Of Task) = New CodeUpdateSerializer()
        Dim saved = serializer.Serialize(info)
        Assert.Equal("2.0", saved.@version)
        Dim loaded = DirectCast(serializer.Deserialize(saved), FileTaskInfo)
        Assert.Equal({"design.zip", "42", "C:\designs\design.zip"}, {loaded.File.Name, loaded.File.Crc.ToString(), loaded.File.OriginalName})
        ' Version 1 kept only the file's name.
        Dim old = DirectCast(serializer.Deserialize(<FileTaskInfo><FileName>/nowhere/old.zip</FileName></FileTaskInfo>), FileTaskInfo)
        Assert.Equal({"old.zip", "/nowhere/old.zip"}, {old.File.Name, old.File.OriginalName})
    End Sub

    <Fact>
    Public Sub MonitorReportsLossAndRecoveryAndTheNotifierPostsThem()
        Dim monitor As New WebEmailSerialTargetMonitor()
        monitor.Deserialize(<WebEmailSerialTarget><Threshold>2</Threshold></WebEmailSerialTarget>, Nothing)
        Dim target As New Target("Serial", New SerialTargetInfo With {.Network = New SerialNetwork("COM3", 9600), .Bank = 1, .Channel = 2, .Address = 3}) With {.Name = "Lobby"}
        Dim events As New Subject(Of TransferProgressEventArgs)
        Dim messages As New List(Of String)
        Using monitor.Monitor(target, events).Subscribe(AddressOf messages.Add)
            ' A run spans the events from a Finished to the next Started.
            For Each failed In {True, True, True, False, False}
                events.OnNext(New TransferProgressEventArgs(Guid.Empty, target.Id, "Transfer completed", TransferStatus.Finished))
                If failed Then events.OnNext(New TransferProgressEventArgs(Guid.Empty, target.Id, New TimeoutException("No reply.")))
                events.OnNext(New TransferProgressEventArgs(Guid.Empty, target.Id, "Send completed", TransferStatus.Started))
            Next
        End Using
        Assert.Equal({"lost communication", "reestablished communication"}, messages.Select(Function(m) XElement.Parse(m).<evt>.Value))

        Using endpoint As New HttpStandIn()
            Global.ZenroRo.WellaVan.Transfer.Plugins.Default.My.MySettings.Default("NotificationUrl") = endpoint.Url
            Dim notifier As New WebEmailNotifier()
            Assert.IsType(Of InvalidOperationException)(notifier.SendTestMessage())
            notifier.Deserialize(<WebEmail><ToAddress>ops@example.com</ToAddress><PhoneNumber/><JobName>Line 1</JobName></WebEmail>, Nothing)
            notifier.Send(messages(0))
            Assert.Null(notifier.SendTestMessage())
            ' Each post is kept before its reply goes back, so both are there by now.
            Dim posts = endpoint.Posts.ToArray()
            Assert.Equal("dis=Lobby&com=COM3&bnk=1&chn=2&adr=3&evt=lost%20communication&eml=ops%40example.com&cst=Line%201", posts(0))
            Assert.Equal("evt=test&eml=ops%40example.com&cst=Line%201", posts(1))
        End Using
    End Sub
End Class
