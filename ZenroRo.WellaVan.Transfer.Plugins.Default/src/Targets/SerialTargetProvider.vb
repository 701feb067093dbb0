' Hosts serial-connected display targets. It keeps a registry of serial networks keyed by Guid,
' checks and updates target info against that registry, and builds one queue port per serial port
' name. Discovery asks for a transmission on each port and searches each granted SerialPort for
' displays. For each target found, it reuses a matching network or registers the new one, then
' names the target. Network changes go through AddNetwork, ResetNetworks, UpdateNetwork and
' DeleteNetwork, which keep _networks and the nested event source in step so subscribed sinks see
' additions, removals and property edits. UpdateNetwork and a successful DeleteNetwork raise
' SaveDataChanged, and the cached port-name list is refreshed by the constructor,
' default-parameter discovery and both port queries.
#Region "Imports Statements"

Imports System.ComponentModel
Imports System.ComponentModel.Composition
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO.Ports
Imports System.Linq
Imports System.Reactive.Linq
Imports System.Threading
Imports System.Threading.Tasks
Imports ZenroRo.WellaVan.Transfer.Core
Imports System.ServiceModel

#End Region

Namespace Targets
    ''' <summary>
    ''' Exported through MEF both as itself and as INotifySaveDataChanged, and hosted as a
    ''' single-instance service, so every caller shares one network registry and one set of event
    ''' subscriptions.
    ''' </summary>
    <Export>
    <Export(GetType(Service.Plugins.INotifySaveDataChanged))>
    <Service.Plugins.TargetInfoProvider("Serial",
                                        ServiceType:=GetType(ISerialTargetHost),
                                        ServiceRelativeAddress:="/Targets/Serial"),
    ServiceBehavior(
        InstanceContextMode:=InstanceContextMode.Single,
        IncludeExceptionDetailInFaults:=True)>
    Public NotInheritable Class SerialTargetProvider
        Inherits Service.Plugins.HostTargetInfoProvider(Of SerialTargetInfo)
        Implements ISerialTargetHost
        Implements Service.Plugins.INotifySaveDataChanged

#Region "Class Variables"

        ''' <summary>
        ''' Shared, and also returned by the nested NetworkEventSource as its trace source, so both
        ''' classes log under one name.
        ''' </summary>
        Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Target.Serial")

        ''' <summary>
        ''' Port names from the most recent query. IsValidSpecific checks against this snapshot, so
        ''' a port that appears later counts as invalid until a refresh.
        ''' </summary>
        Private _ports As String()

#End Region

#Region "Fields"

        Private ReadOnly _manager As Core.Services.ITargetManager
        ''' <summary>
        ''' Keyed by network Id. Each entry must be added through AddNetwork and removed together
        ''' with _eventSource.OnRemoved so the property-change handlers and sinks stay in step with
        ''' the dictionary.
        ''' </summary>
        Private ReadOnly _networks As New Dictionary(Of Guid, SerialNetwork)
        Private ReadOnly _eventSource As New NetworkEventSource
        Private ReadOnly _queuePorts As New Dictionary(Of String, SerialPort)

#End Region

#Region "Constructor"

        <ImportingConstructor>
        Public Sub New(manager As Core.Services.ITargetManager)
            If manager Is Nothing Then Throw New ArgumentNullException("manager")
            ' Taken here so validation works before any discovery or port query has run.
            _ports = SerialPort.GetPortNames
            _manager = manager
        End Sub

#End Region

#Region "Internal Members"

#Region "Properties"

        Friend Default ReadOnly Property Network(id As Guid) As SerialNetwork
            Get
                ' Dictionary indexer, so an unknown id throws KeyNotFoundException rather than
                ' returning Nothing.
                Return _networks(id)
            End Get
        End Property

        Friend ReadOnly Property Networks As IEnumerable(Of SerialNetwork)
            Get
                ' Live view of the dictionary values, so later adds or removes show through to
                ' enumerations that have not finished.
                Return _networks.Values
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Replaces the whole registry. Each old network is announced as removed first, which also
        ''' detaches its handler, then each new one goes through AddNetwork so sinks see the
        ''' additions. A duplicate Id in the input makes Dictionary.Add throw after the earlier
        ''' items were added.
        ''' </summary>
        Friend Sub ResetNetworks(networks As IEnumerable(Of SerialNetwork))
            For Each kvp In _networks
                _eventSource.OnRemoved(kvp.Value)
            Next
            _networks.Clear()
            For Each n In networks
                AddNetwork(n)
            Next
        End Sub

#End Region

#End Region

#Region "Overridable Members"

        Protected Overrides Function IsValidSpecific(info As SerialTargetInfo) As Boolean
            ' Contains is an exact, case-sensitive match against the cached names; a target
            ' without a network is invalid.
            Return info.Network IsNot Nothing AndAlso _ports.Contains(info.Network.Port)
        End Function

        ''' <summary>
        ''' Writes the incoming network into the registry first, adding it if the Id is new, then
        ''' points currentInfo at the registry instance so targets share that object rather than the
        ''' incoming copy.
        ''' </summary>
        Protected Overrides Sub UpdateSpecific(currentInfo As SerialTargetInfo, newInfo As SerialTargetInfo)
            'We need to update ourself, then update the target
            Dim newNetwork = newInfo.Network
            UpdateNetwork(newNetwork.Id, newNetwork.Port, newNetwork.Name, newNetwork.BaudRate, newNetwork.IsHub)
            ' UpdateNetwork has just ensured this Id exists, so the indexer cannot miss here.
            currentInfo.Network = Me.Network(newNetwork.Id)
            currentInfo.Bank = newInfo.Bank
            currentInfo.Address = newInfo.Address
            currentInfo.Channel = newInfo.Channel
        End Sub

        Protected Overrides Function GetQueueNameSpecific(info As SerialTargetInfo) As String
            ' Queue name is the port name, so all targets on one port share a queue regardless of
            ' which network record they reference.
            Return info.Network.Port
        End Function

        Public Overrides Function CreateQueuePort(queueName As String) As Service.Plugins.ConfiguredPort
            ' Port lookup is case-insensitive. An unknown name falls back to a throwaway 9600-baud
            ' network that is logged but never registered.
            Dim queueNetwork = Networks.FirstOrDefault(Function(n) String.Equals(n.Port, queueName, StringComparison.OrdinalIgnoreCase))
            If queueNetwork Is Nothing Then
                _trace.TraceEvent(TraceEventType.Warning, 0, "A transfer queue port was requested for a non-existent network {0}.", queueName)
                queueNetwork = New SerialNetwork(queueName, 9600)
            End If
            Return New Service.Plugins.ConfiguredPort(New SerialPort(queueNetwork.Port, queueNetwork.BaudRate),
                                                      Function(portObj)
                                                          Dim port = DirectCast(portObj, SerialPort)
                                                          Dim n = Networks.FirstOrDefault(Function(cur) String.Equals(cur.Port, port.PortName, StringComparison.OrdinalIgnoreCase))
                                                          If n IsNot Nothing AndAlso (n.BaudRate <> port.BaudRate) Then
                                                              port.Close()
                                                              port.BaudRate = n.BaudRate
                                                              Thread.Sleep(1000)
                                                              port.Open()
                                                              Return True
                                                          Else
                                                              Return False
                                                          End If
                                                      End Function)
        End Function

        Public Overrides Function Discover(parameters As Core.TargetDiscoveryParameters,
                                           requestTransmission As Func(Of String, Service.Plugins.ITargetInfoProvider, IObservable(Of Object)),
                                           transmissionCompleted As Action(Of IObservable(Of Object))) As Service.Plugins.IProgressObservable(Of String, Core.Target)
            ' Parameters of any other type, or none, mean every port is scanned, and the cached
            ' port list is refreshed for that purpose.
            Dim newParameters As SerialDiscoveryParameters = TryCast(parameters, SerialDiscoveryParameters)
            If newParameters Is Nothing Then
                _ports = SerialPort.GetPortNames()
                newParameters = New SerialDiscoveryParameters(_ports)
            End If

            Return Service.Plugins.ProgressObservable.DoResult(Service.Plugins.ProgressObservable.AsProgress(
                Observable.Merge(
                    newParameters.Ports _
                    .Select(Function(port) New With {.port = port, .handle = requestTransmission.Invoke(port, Me)}) _
                    .Select(Function(arg)
                                ' For each item the transmission handle emits, a SerialDiscovery
                                ' is created and the displays it finds are flattened into one
                                ' stream; the result selector passes each target through
                                ' unchanged.
                                Return arg.handle _
                                    .SelectMany(Function(r)
                                                    ' Items from the handle must be SerialPort
                                                    ' instances, or DirectCast throws. Using disposes
                                                    ' the SerialDiscovery when its search ends.
                                                    Return Observable.Using(Function() New SerialDiscovery(DirectCast(r, SerialPort)),
                                                                            Function(sd)
                                                                                Return sd.FindDisplays(newParameters.FastSearch)
                                                                            End Function) _
                                                        .Finally(Sub()
                                                                     ' Runs when the search completes, fails or is
                                                                     ' unsubscribed, handing the handle back for each
                                                                     ' item.
                                                                     transmissionCompleted.Invoke(arg.handle)
                                                                 End Sub)
                                                End Function,
                                                Function(r, target) target)
                            End Function))),
                Sub(target)
                    ' Runs once per discovered target, after the merged port streams are wrapped
                    ' as progress.
                    Dim info = DirectCast(target.Info, SerialTargetInfo)
                    'Check to see if the network exists
                    Dim existing = _networks.FirstOrDefault(Function(en) en.Value.Port = info.Network.Port AndAlso
                                                                en.Value.BaudRate = info.Network.BaudRate AndAlso
                                                                en.Value.IsHub = info.Network.IsHub)
                    ' FirstOrDefault over a dictionary yields a default KeyValuePair with Value
                    ' Nothing when nothing matches, hence the Value test instead of a test on
                    ' existing itself.
                    If existing.Value IsNot Nothing Then
                        info.Network = existing.Value
                    Else
                        'We use the AddNetwork since it creates the eventsource item.
                        AddNetwork(info.Network)
                    End If
                    ' Example: network "North", bank 1, channel 2, address 5 gives "North_1_2_5".
                    target.Name = String.Format(CultureInfo.InvariantCulture,
                                                "{0}_{1}_{2}_{3}",
                                                info.Network.Name, info.Bank, info.Channel, info.Address)
                End Sub)
        End Function

        Protected Overrides Function InfoMatchesSpecific(existingInfo As SerialTargetInfo, newInfo As SerialTargetInfo) As Boolean
            ' Identity ignores network Id, name and hub flag. Port is compared ordinally, so it is
            ' case-sensitive, unlike the lookup in CreateQueuePort.
            Return String.Equals(existingInfo.Network.Port, newInfo.Network.Port, StringComparison.Ordinal) AndAlso existingInfo.Network.BaudRate = newInfo.Network.BaudRate AndAlso
                        existingInfo.Bank = newInfo.Bank AndAlso existingInfo.Address = newInfo.Address AndAlso
                        existingInfo.Channel = newInfo.Channel
        End Function

#End Region

#Region "Private Members"

#Region "Methods"

        ''' <summary>
        ''' Dictionary.Add throws on a duplicate Id before any event is sent. This path does not
        ''' raise SaveDataChanged.
        ''' </summary>
        Private Sub AddNetwork(network As SerialNetwork)
            _networks.Add(network.Id, network)
            _eventSource.OnAdded(network)
        End Sub

        ''' <summary>
        ''' Lists current ports without opening them, so each status becomes "Unknown" and the catch
        ''' branches map failures only as GetSerialPortsDetails does.
        ''' </summary>
        Public Function GetSerialPorts() As IEnumerable(Of SerialPortInfo) Implements ISerialTargetHost.GetSerialPorts
            _ports = SerialPort.GetPortNames()
            Dim ports = _ports.Select(Function(p) New SerialPortInfo(p)).ToList()
            Dim result = Parallel.ForEach(ports,
                             Sub(p)
                                 Try
                                     p.Status = "Unknown"
                                 Catch ex As UnauthorizedAccessException
                                     p.Status = "In use"
                                 Catch ex As InvalidOperationException
                                     p.Status = "In use"
                                 Catch ex As IO.IOException
                                     p.Status = ex.Message.Trim()
                                 Catch ex As Exception
                                     p.Status = "Port unavailable"
                                     _trace.TraceEvent(TraceEventType.Warning, 0, "Unknown error with port {0}:{1}{2}", p.Port, Environment.NewLine, ex.ToString())
                                 End Try
                             End Sub)
            ' Waits until the parallel result reports completion before returning the list.
            While Not result.IsCompleted
                Thread.Sleep(10)
            End While
            Return ports
        End Function

        ''' <summary>
        ''' Probes every port in parallel by opening and closing it. Access-denied and
        ''' invalid-operation errors mean "In use", I/O errors report their own message, and
        ''' anything else is traced and shown as "Port unavailable".
        ''' </summary>
        Public Function GetSerialPortsDetails() As IEnumerable(Of SerialPortInfo) Implements ISerialTargetHost.GetSerialPortsDetails
            _ports = SerialPort.GetPortNames()
            Dim ports = _ports.Select(Function(p) New SerialPortInfo(p)).ToList()
            Dim result = Parallel.ForEach(ports,
                             Sub(p)
                                 Try
                                     ' Using disposes the port even when Open throws.
                                     Using port = New SerialPort(p.Port)
                                         port.Open()
                                         port.Close()
                                         p.Status = "Available"
                                     End Using
                                 Catch ex As UnauthorizedAccessException
                                     p.Status = "In use"
                                 Catch ex As InvalidOperationException
                                     p.Status = "In use"
                                 Catch ex As IO.IOException
                                     p.Status = ex.Message.Trim()
                                 Catch ex As Exception
                                     p.Status = "Port unavailable"
                                     _trace.TraceEvent(TraceEventType.Warning, 0, "Unknown error with port {0}:{1}{2}", p.Port, Environment.NewLine, ex.ToString())
                                 End Try
                             End Sub)
            While Not result.IsCompleted
                Thread.Sleep(10)
            End While
            Return ports
        End Function

#End Region

#End Region

#Region "ISerialTargetHost"

        ''' <summary>
        ''' Upsert: an unknown id creates and registers a network; a known one gets its fields
        ''' overwritten, and sinks are notified through the property-change forwarding.
        ''' SaveDataChanged is raised in both cases.
        ''' </summary>
        Public Sub UpdateNetwork(id As Guid, port As String, name As String, baudRate As Integer, isHub As Boolean) Implements ISerialTargetHost.UpdateNetwork
            Dim existing As SerialNetwork = Nothing
            If Not _networks.TryGetValue(id, existing) Then
                AddNetwork(New SerialNetwork(id, name, port, baudRate) With {.IsHub = isHub})
            Else
                existing.Name = name
                existing.Port = port
                existing.BaudRate = baudRate
                existing.IsHub = isHub
            End If
            OnSaveDataChanged()
        End Sub

        Public Function GetNetworks() As IEnumerable(Of SerialNetwork) Implements ISerialTargetHost.GetNetworks
            Return _networks.Values
        End Function

        ''' <summary>
        ''' Unknown ids are ignored. Otherwise the network's targets are deleted through the manager
        ''' first, then the network is removed, sinks are told, and SaveDataChanged is raised.
        ''' </summary>
        Public Sub DeleteNetwork(id As Guid) Implements ISerialTargetHost.DeleteNetwork
            Dim existing As SerialNetwork = Nothing
            If _networks.TryGetValue(id, existing) Then
                'Find the networks targets and remove them first
                Dim targets = _manager.GetItems().Select(Function(t) New With {.t = t,
                                                                               .sti = TryCast(t.Info, SerialTargetInfo)}) _
                               .Where(Function(s) s.sti IsNot Nothing AndAlso s.sti.Network.Id = id) _
                               .Select(Function(s) s.t) _
                               .ToList()

                For Each t In targets
                    _manager.Delete(t.Id)
                Next
                _networks.Remove(id)
                _eventSource.OnRemoved(existing)
                OnSaveDataChanged()
            End If
        End Sub

        ''' <summary>
        ''' Implemented privately, so it can be reached only through ISerialTargetHost; it registers
        ''' the calling context's sink.
        ''' </summary>
        Private Sub Subscribe() Implements ISerialTargetHost.Subscribe
            _eventSource.Subscribe()
        End Sub

        Private Sub Unsubscribe() Implements ISerialTargetHost.Unsubscribe
            _eventSource.Unsubscribe()
        End Sub

        ''' <summary>
        ''' Forwards network additions, removals and per-property changes to ISerialTargetEventSink
        ''' subscribers.
        ''' </summary>
        Private NotInheritable Class NetworkEventSource
            Inherits Service.Plugins.EventSource(Of ISerialTargetEventSink)

            Protected Overrides ReadOnly Property TraceSource As TraceSource
                Get
                    Return _trace
                End Get
            End Property

            Public Sub Subscribe()
                Me.AddContextSubscription()
            End Sub

            Public Sub Unsubscribe()
                Me.RemoveContextSubscription()
            End Sub

            Public Sub OnAdded([network] As SerialNetwork)
                ' Attached here and detached in OnRemoved, so each network must pass through both
                ' exactly once or handlers double up or stay attached.
                AddHandler [network].PropertyChanged, AddressOf Me.HandleNetworkPropertyChanged
                Me.ExecuteCallback(Sub(s) s.OnAdded([network]))
            End Sub

            Public Sub OnRemoved([network] As SerialNetwork)
                RemoveHandler [network].PropertyChanged, AddressOf Me.HandleNetworkPropertyChanged
                Me.ExecuteCallback(Sub(s) s.OnRemoved([network].Id))
            End Sub

            Private Sub HandleNetworkPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
                Dim changedNetwork = DirectCast(sender, SerialNetwork)
                ' Reads the changed property's current value by reflection from the reported name,
                ' so sinks receive id, name and new value. A blank or unknown name makes
                ' GetProperty return Nothing and this line throw.
                Dim value = GetType(SerialNetwork).GetProperty(e.PropertyName).GetValue(changedNetwork, Nothing)
                Me.ExecuteCallback(Sub(s) s.OnNetworkPropertyChanged(changedNetwork.Id, e.PropertyName, value))
            End Sub
        End Class

#End Region


#Region "INotifySaveDataChanged"

        Public Event SaveDataChanged As EventHandler Implements Service.Plugins.INotifySaveDataChanged.SaveDataChanged

        ''' <summary>
        ''' Called only after UpdateNetwork and a successful DeleteNetwork, not from discovery or
        ''' ResetNetworks.
        ''' </summary>
        Private Sub OnSaveDataChanged()
            RaiseEvent SaveDataChanged(Me, EventArgs.Empty)
        End Sub

#End Region

    End Class
End Namespace
