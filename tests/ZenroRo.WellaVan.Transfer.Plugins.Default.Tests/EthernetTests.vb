Imports System.IO
Imports Xunit
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Plugins.Default
Imports ZenroRo.WellaVan.Transfer.Plugins.Default.Executors
Imports ZenroRo.WellaVan.Transfer.Plugins.Default.Targets
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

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
