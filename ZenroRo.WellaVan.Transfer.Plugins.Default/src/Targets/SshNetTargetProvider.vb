' Keeps a set of SSH networks keyed by id and turns them into transfer targets, queue names and
' discovery searches for a plugin host. Networks come in through UpdateNetwork, ResetNetworks or
' target updates and leave through DeleteNetwork or ResetNetworks. Every add or remove goes
' through the nested event source, which also relays each network's property changes to subscribed
' client sinks. UpdateNetwork and DeleteNetwork raise SaveDataChanged so listeners can persist the
' set. Discovery expands each requested network into one observable probe per router port or per
' host address and merges them into a single progress stream.
Imports System.ComponentModel
Imports System.ComponentModel.Composition
Imports System.Globalization
Imports System.Reactive.Linq
Imports System.Reactive.Concurrency
Imports System.Collections.ObjectModel
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services
Imports ZenroRo.Reactive
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports System.Net
Imports System.ServiceModel
Imports System.Net.Sockets

Namespace Targets

    ''' <summary>
    ''' Exported through MEF both as itself and as INotifySaveDataChanged, and hosted as a single
    ''' service instance, so every client shares this object's network dictionary and event source.
    ''' </summary>
    <Export>
    <Export(GetType(INotifySaveDataChanged))>
    <TargetInfoProvider("Ethernet", ServiceType:=GetType(ISshNetTargetHost), ServiceRelativeAddress:="/Targets/SshNet")>
    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, IncludeExceptionDetailInFaults:=True)>
    Public NotInheritable Class SshNetTargetProvider
        Inherits HostTargetInfoProvider(Of SshNetTargetInfo)
        Implements ISshNetTargetHost
        Implements INotifySaveDataChanged

        ''' <summary>
        ''' Shared so that the nested NetworkEventSource writes to the same trace source as the
        ''' provider.
        ''' </summary>
        Private Shared ReadOnly _trace As TraceSource = New TraceSource("ZenroRo.WellaVan.Transfer.Service.Target.SshNet")

        ''' <summary>
        ''' Used only by DeleteNetwork, to find and delete targets that belong to a removed network.
        ''' </summary>
        ReadOnly _manager As ITargetManager


        ''' <summary>
        ''' Keyed by SshNetwork.Id; AddNetwork uses Dictionary.Add, so a second network with the
        ''' same id throws ArgumentException.
        ''' </summary>
        ReadOnly _networks As New Dictionary(Of Guid, SshNetwork)

        ''' <summary>
        ''' Every network added or removed must pass through this, so that its PropertyChanged
        ''' handler is attached or detached together with the client notification.
        ''' </summary>
        ReadOnly _eventSource As New NetworkEventSource()


        <ImportingConstructor()>
        Public Sub New(manager As ITargetManager)
            If manager Is Nothing Then
                Throw New ArgumentNullException("manager")
            End If

            _manager = manager
        End Sub

        ' Finds the network with the id provided or throws a KeyNotFoundEx
        Default Friend Overloads ReadOnly Property Network(id As Guid) As SshNetwork
            Get
                Return _networks(id)
            End Get
        End Property

        ''' <summary>
        ''' Dictionary.Values is a live view, so callers see later adds and removes.
        ''' </summary>
        Friend ReadOnly Property Networks() As IEnumerable(Of SshNetwork)
            Get
                ' Do not expose the dictionary or list to callers so they cannot
                ' be modified directly

                Return _networks.Values
            End Get
        End Property


        ' Clears and re-initializes a existing network from an extrenal source.
        Friend Sub ResetNetworks(networks As IEnumerable(Of SshNetwork))

            ' Raising OnRemoved before Clear detaches each network's PropertyChanged handler and
            ' tells sinks about the removal; clearing first would leave those handlers attached.
            ' SaveDataChanged is not raised on this path.
            For Each net As KeyValuePair(Of Guid, SshNetwork) In _networks
                _eventSource.OnRemoved(net.Value)
            Next

            ' The incoming sequence is then added one by one; a duplicate id in it throws partway
            ' through, leaving only the networks added so far.
            _networks.Clear()

            ' add the nets
            For Each nw As SshNetwork In networks
                AddNetwork(nw)
            Next

        End Sub


        ''' <summary>
        ''' A target info is accepted only when it carries a network; the other members read
        ''' info.SshNetwork without checking for Nothing.
        ''' </summary>
        Protected Overrides Function IsValidSpecific(info As SshNetTargetInfo) As Boolean
            Return info.SshNetwork IsNot Nothing
        End Function

        ''' <summary>
        ''' UpdateNetwork runs first so the network id is surely in the dictionary; the indexer then
        ''' gives back the stored instance, so currentInfo points at the shared network object
        ''' rather than newInfo's copy. It also raises SaveDataChanged.
        ''' </summary>
        Protected Overrides Sub UpdateSpecific(currentInfo As SshNetTargetInfo, newInfo As SshNetTargetInfo)
            ' update the network information
            Dim nw As SshNetwork = newInfo.SshNetwork
            UpdateNetwork(nw.Id, nw.Name, nw.IpAddr, nw.StartPort, nw.EndPort, nw.PortsPerChannel, nw.IsRouter)

            ' update the currentInfo with values from the new info

            currentInfo.SshNetwork = Me.Network(nw.Id)
            currentInfo.MacAddr = newInfo.MacAddr
            currentInfo.IpAddr = newInfo.IpAddr
            currentInfo.Port = newInfo.Port
            currentInfo.Address = newInfo.Address
        End Sub

        ' Get a channel name from an info
        Protected Overrides Function GetQueueNameSpecific(info As SshNetTargetInfo) As String
            ' "<network>;<channel>;<address>", e.g "Net1;3;68"
            Dim queueName As String
            If info.SshNetwork.IsRouter Then
                queueName = info.SshNetwork.Name & ";" & info.SshNetwork.ChannelFromPort(info.Port).ToString() & ";" & info.Address.ToString()
            Else
                queueName = info.SshNetwork.Name & ";" & info.IpAddr
            End If

            Return queueName

        End Function


        ''' <summary>
        ''' Only the first ';'-separated part is used. It is matched against network names after
        ''' trimming and ignoring case, so " net1;3;68" finds "Net1".
        ''' </summary>
        Public Overrides Function CreateQueuePort(queueName As String) As ConfiguredPort

            ' queueName = "network;channel" for Router, "networkName;ipAddr" for Nonrouter
            Dim parts As String() = queueName.Split(";")

            Dim network = Networks.FirstOrDefault(Function(n) String.Equals(n.Name, parts(0).Trim(), StringComparison.OrdinalIgnoreCase))

            ' create a new network if there is no network found
            If network Is Nothing Then
                _trace.TraceEvent(TraceEventType.Warning, 0, "A transfer queue port was requested for a non-existent network {0}.", queueName)
                ' When no name matches, a warning is traced and a network named after the whole
                ' queue name is built, so a port is still returned. That network is not added to
                ' the dictionary.
                network = New SshNetwork(queueName, 5120)
            End If

            ' NOTE: Network ports do not need to be disposed at this time.
            Return New ConfiguredPort(network, Function(portObj As Object) False)
        End Function

        ''' <summary>
        ''' Returns one cold observable per probe; nothing connects until Discover merges and
        ''' subscribes them.
        ''' </summary>
        Private Function SearchNetwork(network As SshNetwork, sdp As SshNetDiscoveryParameters) As IEnumerable(Of IObservable(Of Either(Of String, Target)))
            ' Router: one probe per port from StartPort to EndPort inclusive against the network
            ' IP, e.g. 5000..5003 gives four probes.
            If network.IsRouter = True Then
                Return Enumerable.Range(network.StartPort, network.EndPort - network.StartPort + 1).Select(Function(port As Integer)
                                                                                                                ' Observable.Using creates the SshNetDiscovery on
                                                                                                                ' subscription and disposes it when its sequence
                                                                                                                ' ends or the subscription is disposed.
                                                                                                                Return From result In Observable.Using(Of Either(Of String, Target), SshNetDiscovery)(Function() New SshNetDiscovery(network, network.IpAddr, port), Function(sd) sd.FindDisplays(sdp.FastSearch)) Select result
                                                                                                            End Function)
            Else
                ' Non-router: the network IP is taken as the first host, and the fourth
                ' dot-separated part must parse as an integer.
                Dim ipAddr As String() = network.IpAddr.Split(".")
                Dim ipAddrLastOctet As Integer

                ' if user puts a non-integer value as the end of an ipv4 e.g. 192.168.1.="""
                If Integer.TryParse(ipAddr(3), ipAddrLastOctet) = True Then

                    Dim rangeMax As Integer

                    ' Hosts are limited to addresses up to .253, and then capped by
                    ' PortsPerChannel. Example: last octet 10 with PortsPerChannel 16 gives 244,
                    ' capped to 16, so .10 through .25 are probed. Last octet 250 gives 4, so .250
                    ' through .253.
                    rangeMax = 254 - ipAddrLastOctet

                    ' if the subnet extends beyond delta of 254,(farthest possiblty subnet to search)
                    ' limit subnet to begining ip adress + buffer for router offset.
                    If (rangeMax > network.PortsPerChannel) Then
                        rangeMax = network.PortsPerChannel
                    End If

                    ' Enumerable.Range takes a start and a count, so rangeMax is the number of
                    ' hosts, beginning at the network's own last octet.
                    Return Enumerable.Range(ipAddrLastOctet, rangeMax).Select(Function(lastOctet As Integer)
                                                                                  Return From result In Observable.Using(Of Either(Of String, Target), SshNetDiscovery)(Function()
                                                                                                                                                                          ' lastOctet is the host's last octet.
                                                                                                                                                                          ' Every host is probed at network.StartPort.
                                                                                                                                                                          Dim hostAddress = ipAddr(0) & "." & ipAddr(1) & "." & ipAddr(2) & "." & lastOctet.ToString
                                                                                                                                                                          Return New SshNetDiscovery(network, hostAddress, network.StartPort)
                                                                                                                                                                      End Function, Function(sd) sd.FindDisplays(sdp.FastSearch)) Select result
                                                                              End Function)
                Else
                    ' Nonexistent address, throw an exception
                    Throw New NotImplementedException("IPaddress invalid.")
                End If
            End If
        End Function

        ''' <summary>
        ''' Only names in NetNames that exactly match (case-sensitive) an existing network are
        ''' searched; unknown names are dropped silently. The two transmission delegates are not
        ''' used here.
        ''' </summary>
        Public Overrides Function Discover(parameters As TargetDiscoveryParameters, requestTransmission As Func(Of String, ITargetInfoProvider, IObservable(Of Object)), transmissionCompleted As Action(Of IObservable(Of Object))) As IProgressObservable(Of String, Target)

            Dim sshParams As SshNetDiscoveryParameters = TryCast(parameters, SshNetDiscoveryParameters)

            ' select all valid networks we can search
            Dim networksToSearch = From nName In sshParams.NetNames
                                   Let network = Networks.FirstOrDefault(Function(n) n.Name = nName)
                                   Where network IsNot Nothing
                                   Select nName, network

            ' search through networks to search and return merged observables for that network
            Dim displayDiscoveryObs = (From nName_Nw In networksToSearch
                                       From obs In SearchNetwork(nName_Nw.network, sshParams)
                                       Select obs).Merge()

            Return displayDiscoveryObs.AsProgress().DoResult(
                Sub(t As Target)
                    Dim targetInfo = DirectCast(t.Info, SshNetTargetInfo)
                    Dim ipAddr As String() = targetInfo.IpAddr.Split(".")
                    t.Name = String.Format(CultureInfo.InvariantCulture, "{0}_{1}_{2}_{3}", targetInfo.SshNetwork.Name, ipAddr(2), ipAddr(3), targetInfo.Address)

                End Sub)
        End Function


        ''' <summary>
        ''' Targets on router and non-router networks never match. Router networks compare the
        ''' network IP, since the targets share it. Non-router networks compare each target's own
        ''' IP. All comparisons are ordinal.
        ''' </summary>
        Protected Function ValidateIpAddrCheck(existingInfo As SshNetTargetInfo, newInfo As SshNetTargetInfo) As Boolean

            If newInfo.SshNetwork.IsRouter = existingInfo.SshNetwork.IsRouter Then

                If newInfo.SshNetwork.IsRouter = True Then

                    Return String.Equals(existingInfo.SshNetwork.IpAddr, newInfo.SshNetwork.IpAddr, StringComparison.Ordinal)

                ElseIf String.Equals(existingInfo.IpAddr, newInfo.IpAddr, StringComparison.Ordinal) Then

                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Along with the IP check, port range and the network's MAC, channel and address checks
        ''' must all pass. On a match the existing info takes the new port, IP, MAC and address, so
        ''' a match also updates it in place.
        ''' </summary>
        Protected Overrides Function InfoMatchesSpecific(existingInfo As SshNetTargetInfo, newInfo As SshNetTargetInfo) As Boolean
            If ValidateIpAddrCheck(existingInfo, newInfo) AndAlso
                existingInfo.SshNetwork.StartPort = newInfo.SshNetwork.StartPort AndAlso
                existingInfo.SshNetwork.EndPort = newInfo.SshNetwork.EndPort AndAlso
                existingInfo.SshNetwork.ValidateMacCheck(existingInfo.MacAddr, newInfo.MacAddr) AndAlso
                existingInfo.SshNetwork.PortsInChannelCheck(existingInfo.Port, newInfo.Port) AndAlso
                existingInfo.SshNetwork.ValidateSwAddrCheck(existingInfo.Address, newInfo.Address) Then

                existingInfo.Port = newInfo.Port
                existingInfo.IpAddr = newInfo.IpAddr
                existingInfo.MacAddr = newInfo.MacAddr
                existingInfo.Address = newInfo.Address
                Return True
            End If
            Return False
        End Function

        ' The ISshNetTargetHost interface

        Private Sub AddNetwork(network As SshNetwork)
            ' Add throws on a duplicate id before OnAdded runs, so no handler is attached and no
            ' sink is told about a network that was not stored.
            _networks.Add(network.Id, network)
            _eventSource.OnAdded(network)
        End Sub

        ''' <summary>
        ''' An unknown id creates and adds a network. A known id is updated in place, which raises
        ''' the network's own property-change notifications that the event source relays. Either way
        ''' SaveDataChanged follows.
        ''' </summary>
        Public Sub UpdateNetwork(id As Guid, name As String, ipAddr As String, startPort As Integer, endPort As Integer, portsPerChannel As Integer, isRouter As Boolean) Implements ISshNetTargetHost.UpdateNetwork
            Dim network As SshNetwork = Nothing
            If Not _networks.TryGetValue(id, network) Then
                AddNetwork(New SshNetwork(id, name, ipAddr, startPort, endPort, portsPerChannel, isRouter))
            Else
                ' update the network info

                network.Name = name
                network.IpAddr = ipAddr
                network.StartPort = startPort
                network.EndPort = endPort
                network.PortsPerChannel = portsPerChannel
                network.IsRouter = isRouter
            End If

            OnSaveDataChanged()
        End Sub

        Public Function GetNetworks() As IEnumerable(Of SshNetwork) Implements ISshNetTargetHost.GetNetworks
            ' Do not expose the dictionary or list to callers so they cannot
            ' be modified directly

            Return _networks.Values
        End Function

        ''' <summary>
        ''' An unknown id does nothing and raises no event.
        ''' </summary>
        Public Sub DeleteNetwork(id As Guid) Implements ISshNetTargetHost.DeleteNetwork
            Dim network As SshNetwork = Nothing
            If _networks.TryGetValue(id, network) Then

                ' find any targets associated with the network and delete them from the target collection
                Dim targetsToRemove As List(Of Target) = (From t In _manager.GetItems()
                                                          Let sti = TryCast(t.Info, SshNetTargetInfo)
                                                          Where sti IsNot Nothing AndAlso sti.SshNetwork.Id = id
                                                          Select t).ToList()

                ' ToList runs the query completely before any Delete, so targets are not deleted
                ' while _manager.GetItems() is still being enumerated. Targets go first, then the
                ' network, then the sink and save notifications.
                For Each t In targetsToRemove
                    _manager.Delete(t.Id)
                Next

                _networks.Remove(id)
                _eventSource.OnRemoved(network)
                OnSaveDataChanged()
            End If
        End Sub

        ''' <summary>
        ''' Registers the calling client with the event source so it receives added, removed and
        ''' property-change callbacks.
        ''' </summary>
        Private Sub ISshNetTargetHost_Subscribe() Implements ISshNetTargetHost.Subscribe
            _eventSource.Subscribe()
        End Sub

        ''' <summary>
        ''' Removes the calling client's registration made by Subscribe.
        ''' </summary>
        Private Sub ISshNetTargetHost_Unsubscribe() Implements ISshNetTargetHost.Unsubscribe
            _eventSource.Unsubscribe()
        End Sub

        Private Sub OnSaveDataChanged()
            RaiseEvent SaveDataChanged(Me, EventArgs.Empty)
        End Sub

        Public Event SaveDataChanged As EventHandler Implements INotifySaveDataChanged.SaveDataChanged

        ' A class for relaying network change notifications to the client.
        Private NotInheritable Class NetworkEventSource
            Inherits EventSource(Of ISshNetTargetEventSink)

            Protected Overrides ReadOnly Property TraceSource As TraceSource
                Get
                    Return SshNetTargetProvider._trace
                End Get
            End Property

            Public Sub Subscribe()
                AddContextSubscription()
            End Sub

            Public Sub Unsubscribe()
                RemoveContextSubscription()
            End Sub

            ''' <summary>
            ''' The handler stays attached until OnRemoved, so every property change between the two
            ''' reaches the sinks.
            ''' </summary>
            Public Sub OnAdded(network As SshNetwork)
                AddHandler network.PropertyChanged, AddressOf HandleNetworkPropertyChanged
                ExecuteCallback(Sub(sink) sink.OnAdded(network))
            End Sub

            Public Sub OnRemoved(network As SshNetwork)
                ' Detaches the same method on the same instance that OnAdded attached; a removed
                ' network that is still referenced no longer notifies.
                RemoveHandler network.PropertyChanged, AddressOf HandleNetworkPropertyChanged
                ExecuteCallback(Sub(sink) sink.OnRemoved(network.Id))


            End Sub

            ''' <summary>
            ''' Reads the changed property's current value by reflection, so PropertyName must name
            ''' a public property of SshNetwork. Sinks receive the network id, the property name and
            ''' the value rather than the network object.
            ''' </summary>
            Private Sub HandleNetworkPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
                Dim network As SshNetwork = DirectCast(sender, SshNetwork)
                Dim value = GetType(SshNetwork).GetProperty(e.PropertyName).GetValue(network, Nothing)
                ExecuteCallback(Sub(sink) sink.OnNetworkPropertyChanged(network.Id, e.PropertyName, value))
            End Sub
        End Class

    End Class
End Namespace
