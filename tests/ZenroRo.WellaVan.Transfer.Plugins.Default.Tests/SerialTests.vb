Imports System.IO
Imports System.IO.Ports
Imports ICSharpCode.SharpZipLib.Zip
Imports Xunit
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Plugins.Default
Imports ZenroRo.WellaVan.Transfer.Plugins.Default.Executors
Imports ZenroRo.WellaVan.Transfer.Plugins.Default.Targets
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

Public Class SerialTests

    <Fact>
    Public Sub NetworksAndTargetsAreKeptAndSaved()
        Dim manager As New TargetList()
        Dim provider As New SerialTargetProvider(manager)
        Dim listed = provider.GetSerialPorts().Select(Function(p) p.Port).ToList()
        Assert.Equal(SerialPort.GetPortNames(), listed)

        Dim id = Guid.NewGuid()
        provider.UpdateNetwork(id, "/tmp/no-such-port", "Line", 9600, False)
        provider.UpdateNetwork(id, "/tmp/no-such-port", "Line 1", 19200, False)
        Dim network = provider.GetNetworks().Single()
        Assert.Equal("Line 1", network.Name)
        Dim info As New SerialTargetInfo With {.Network = network, .Bank = 2, .Channel = 3, .Address = 4}
        Assert.False(provider.IsValid(info))
        provider.UpdateNetwork(id, If(listed.FirstOrDefault(), "/tmp/no-such-port"), "Line 1", 19200, False)
        Assert.Equal(listed.Count > 0, provider.IsValid(info))

        ' A target's new info brings its network along.
        Dim other As New SerialNetwork("Line 2", "/tmp/other", 9600)
        provider.Update(info, New SerialTargetInfo With {.Network = other, .Bank = 1, .Channel = 5, .Address = 6})
        Assert.Same(provider.GetNetworks().Single(Function(n) n.Id = other.Id), info.Network)
        Assert.Equal({1, 5, 6}, {info.Bank, info.Channel, info.Address})

        Dim serializer As IXmlDataSerializer = New SerialTargetSerializer(provider)
        Dim savedNetworks = serializer.Serialize()
        Dim savedTarget = DirectCast(serializer, IXmlItemSerializer(Of Target)).Serialize(info)
        Dim loaded As New SerialTargetProvider(New TargetList())
        Dim loader As IXmlDataSerializer = New SerialTargetSerializer(loaded)
        loader.Deserialize(savedNetworks)
        Dim loadedInfo = DirectCast(DirectCast(loader, IXmlItemSerializer(Of Target)).Deserialize(savedTarget), SerialTargetInfo)
        Assert.Equal({"Line 1", "Line 2"}, loaded.GetNetworks().Select(Function(n) n.Name).OrderBy(Function(n) n))
        Assert.Equal({other.Id.ToString(), "/tmp/other", "1", "5", "6"},
                     {loadedInfo.Network.Id.ToString(), loadedInfo.Network.Port, loadedInfo.Bank.ToString(), loadedInfo.Channel.ToString(), loadedInfo.Address.ToString()})

        ' Deleting a network deletes its targets.
        manager.AddItem(New Target("Serial", info))
        provider.DeleteNetwork(other.Id)
        Assert.Empty(manager.GetItems())
        Assert.Equal(id, provider.GetNetworks().Single().Id)
    End Sub

    <Fact>
    Public Sub DiscoveryFindsTheStandInDisplays()
        ' Eight bank boards with a display on each channel, and sixteen displays off the banks.
        Dim displays = (From b In Enumerable.Range(1, 8) From c In Enumerable.Range(1, 9) Select String.Format("{0},{1},1", b, c)).
            Concat(Enumerable.Range(1, 16).Select(Function(a) "0,0," & a))
        Using line = StandIn.Serial(displays.ToArray())
            Dim provider As New SerialTargetProvider(New TargetList())
            Dim fast = Discover(provider, line.Link, True)
            Assert.Equal(Enumerable.Range(1, 9).Select(Function(c) String.Format("{0}_1_{1}_1", line.Link, c)), fast.Select(Function(t) t.Name).OrderBy(Function(n) n))

            Dim full = Discover(provider, line.Link, False)
            Assert.Equal(88, full.Count)
            Assert.Equal(16, full.Where(Function(t) DirectCast(t.Info, SerialTargetInfo).Bank = 0).Count())
            Assert.Equal(line.Link, provider.GetNetworks().Single().Port)
        End Using
    End Sub

    Private Shared Function Discover(provider As SerialTargetProvider, link As String, fastSearch As Boolean) As List(Of Target)
        Using port As New SerialPort(link, 9600)
            Dim parameters As New SerialDiscoveryParameters({link}) With {.FastSearch = fastSearch}
            Return Results(provider.Discover(parameters, Function(name, p) Observable.Return(CObj(port)), Sub(handle)
                                                                                                       End Sub), 120)
        End Using
    End Function

    <Fact>
    Public Sub CollectionUpdateReachesABankDisplayByZModem()
        Using line = StandIn.Serial("1,2,3"), port As New SerialPort(line.Link, 9600)
            Dim target As New SerialTargetInfo With {.Network = New SerialNetwork(line.Link, 9600), .Bank = 1, .Channel = 2, .Address = 3}
            Dim executor As New CollectionSerialExecutor()
            Transfer(executor.Execute(TaskFor("collectionA.zip"), target, port, AddressOf Resolve))
            ' The display holds two of the three files: its found list comes back, and only the
            ' third file is sent.
            Transfer(executor.Execute(TaskFor("collectionB.zip"), target, port, AddressOf Resolve))
            Using sent As New ZipFile(line.File("1-2-3", "newCollection.zip"))
                Assert.Equal({"b.txt"}, sent.Cast(Of ZipEntry)().Select(Function(e) e.Name))
            End Using

            Dim run = Transfer(executor.Run(TaskFor("collectionB.zip"), target, port, AddressOf Resolve))
            Assert.Contains("Is Running /display/current2/design.clt", run.Select(Function(p) p.Message))
            Assert.Equal({"a.txt", "b.txt", "design.clt"}, Directory.GetFiles(line.File("1-2-3", "current2")).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
        End Using
    End Sub

    <Fact>
    Public Sub CodeUpdateSendsTheSignedPackageAndRunsIt()
        Using line = StandIn.Serial("0,0,1"), port As New SerialPort(line.Link, 9600)
            Dim target As New SerialTargetInfo With {.Network = New SerialNetwork(line.Link, 9600), .Address = 1}
            Dim executor As New CodeUpdateSerialExecutor()
            Transfer(executor.Execute(TaskFor("update.zip"), target, port, AddressOf Resolve))
            Assert.Equal("stand-in display update" & vbLf, File.ReadAllText(line.File("0-0-1", "temp", "setup.exe")))
            Transfer(executor.Run(TaskFor("update.zip"), target, port, AddressOf Resolve))
            Assert.Equal("""temp/setup.exe"" ", File.ReadAllLines(line.File("0-0-1", "programs.log")).Single())
        End Using
    End Sub

    <Fact>
    Public Sub TargetTestCountsThePacketsOfEachLink()
        Using line = StandIn.Serial("1,4,2"), port As New SerialPort(line.Link, 9600)
            Dim target As New SerialTargetInfo With {.Network = New SerialNetwork(line.Link, 9600), .Bank = 1, .Channel = 4, .Address = 2}
            Dim status = DirectCast(New SerialTargetTester().Execute(target, port).Take(1).Timeout(TimeSpan.FromSeconds(60)).Wait(), SerialTestStatusEventArgs)
            Assert.Equal({0, 1, 1, 2, 2, 0}, {status.Hub.Sent, status.Bank.Sent, status.Bank.Good, status.Display.Sent, status.Display.Good, status.Display.Missed})
            Assert.Equal({"/display/player.exe", "/display/current1/start.clt"}, {status.Executable, status.Collection})
        End Using
    End Sub
End Class
