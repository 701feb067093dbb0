Imports System.IO
Imports Xunit
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Plugins.Default
Imports ZenroRo.WellaVan.Transfer.Plugins.Default.Executors
Imports ZenroRo.WellaVan.Transfer.Plugins.Default.Targets
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

''' <summary>
''' Two SSH displays on 127.0.0.1 (rotary switches 3 and 4), shared by the tests: the transceivers
''' read the display key from Keys\*.pub in the current directory once.
''' </summary>
Public NotInheritable Class SshDisplays
    Implements IDisposable

    Private ReadOnly _directory As String = Environment.CurrentDirectory
    Friend ReadOnly Ports As Integer() = StandIn.FreePorts(2)
    Friend ReadOnly Displays As New StandIn("ssh", "--display", Ports(0) & ",3", "--display", Ports(1) & ",4")

    Public Sub New()
        Environment.CurrentDirectory = Displays.Root
    End Sub

    Friend Function Network() As SshNetwork
        Return New SshNetwork(Guid.NewGuid(), "Net", "127.0.0.1", Ports(0), Ports(1), 2, True)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = _directory
        Displays.Dispose()
    End Sub
End Class

Public Class EthernetTests
    Implements IClassFixture(Of SshDisplays)

    Private ReadOnly _ssh As SshDisplays

    Public Sub New(ssh As SshDisplays)
        _ssh = ssh
    End Sub

    <Fact>
    Public Sub NetworksTargetsAndDiscovery()
        Dim provider As New SshNetTargetProvider(New TargetList())
        Dim network = _ssh.Network()
        provider.UpdateNetwork(network.Id, "Net", "127.0.0.1", network.StartPort, network.EndPort, 2, True)
        Dim found = Results(provider.Discover(New SshNetDiscoveryParameters({"Net"}) With {.FastSearch = True}, Nothing, Nothing), 120)
        Assert.Equal({"Net_0_1_3", "Net_0_1_4"}, found.Select(Function(t) t.Name).OrderBy(Function(n) n))
        Dim info = DirectCast(found.Single(Function(t) t.Name = "Net_0_1_4").Info, SshNetTargetInfo)
        Assert.Equal({_ssh.Ports(1).ToString(), "00-11-22-33-44-04"}, {info.Port.ToString(), info.MacAddr})

        Dim serializer As IXmlDataSerializer = New SshNetTargetSerializer(provider)
        Dim savedNetworks = serializer.Serialize()
        Dim savedTarget = DirectCast(serializer, IXmlItemSerializer(Of Target)).Serialize(info)
        Dim loaded As New SshNetTargetProvider(New TargetList())
        Dim loader As IXmlDataSerializer = New SshNetTargetSerializer(loaded)
        loader.Deserialize(savedNetworks)
        Dim loadedInfo = DirectCast(DirectCast(loader, IXmlItemSerializer(Of Target)).Deserialize(savedTarget), SshNetTargetInfo)
        Assert.Equal(network.Id, loadedInfo.SshNetwork.Id)
        Assert.Equal({_ssh.Ports(1), 4}, {loadedInfo.Port, loadedInfo.Address})
        Assert.Equal(network.EndPort, loaded.GetNetworks().Single().EndPort)
    End Sub
End Class
