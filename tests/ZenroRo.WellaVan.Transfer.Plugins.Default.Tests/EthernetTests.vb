Imports System.IO
Imports System.IO.Ports
Imports System.Threading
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
        ' A current directory without a Keys folder loads no key; the transceivers stay usable.
        Dim noKeys = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Environment.CurrentDirectory = noKeys
        Try
            Assert.True(EthernetSshTransceiver.LoadKeys())
        Finally
            Environment.CurrentDirectory = _ssh.Displays.Root
            Directory.Delete(noKeys)
            EthernetSshTransceiver.LoadKeys()
        End Try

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

    ''' <summary>
    ''' A Stop disposes a transfer's subscription, and with it the transceiver, while the worker it
    ''' queued may not have run yet. The test host passes over an exception that a pool thread leaves
    ''' unhandled, as the service's mono does not, so StopProbe runs the transfers under mono.
    ''' </summary>
    <Fact>
    Public Sub AStopAsATransferStartsLeavesTheProcessRunning()
        Dim start As New ProcessStartInfo("mono", """" & GetType(StopProbe).Assembly.Location & """") With {.UseShellExecute = False, .RedirectStandardError = True}
        Using probe = Process.Start(start)
            Dim output = probe.StandardError.ReadToEnd()
            Assert.True(probe.WaitForExit(60000))
            Assert.True(probe.ExitCode = 0, output)
        End Using
    End Sub
End Class

Module StopProbe
    ''' <summary>
    ''' Stops a serial and an Ethernet transfer before the workers they queued run (the thread pool
    ''' is held until then), then gives the workers time to run.
    ''' </summary>
    Sub Main()
        Dim port = StandIn.FreePorts(1)(0)
        Dim ethernet As New SshNetTargetInfo With {.SshNetwork = New SshNetwork(Guid.NewGuid(), "Net", "127.0.0.1", port, port, 1, False), .IpAddr = "127.0.0.1", .Port = port, .Address = 1}
        Dim serial As New SerialTargetInfo With {.Network = New SerialNetwork("/tmp/no-such-port", 9600), .Address = 1}
        Dim workers, completions As Integer
        ThreadPool.GetMaxThreads(workers, completions)
        ThreadPool.SetMaxThreads(Environment.ProcessorCount, completions)
        Using line As New SerialPort(serial.Network.Port, 9600), held As New ManualResetEvent(False)
            For i = 1 To Environment.ProcessorCount
                ThreadPool.QueueUserWorkItem(Sub(state) held.WaitOne())
            Next
            Call New CollectionSerialExecutor().Execute(TaskFor("collectionA.zip"), serial, line, AddressOf Resolve).Subscribe().Dispose()
            Call New CollectionEthernetSshExecutor().Execute(TaskFor("collectionA.zip"), ethernet, ethernet.SshNetwork, AddressOf Resolve).Subscribe().Dispose()
            held.Set()
            ThreadPool.SetMaxThreads(workers, completions)
            Thread.Sleep(2000)
        End Using
    End Sub
End Module
