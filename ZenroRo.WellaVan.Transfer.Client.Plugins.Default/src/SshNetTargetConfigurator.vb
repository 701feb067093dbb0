' Configures Ethernet targets whose settings point at a network kept by a remote service, reached
' through a duplex WCF client. A single observable network list is loaded lazily from the service.
' That list is shown in the target view, copied into discovery filters and edited through a
' network window. Service callbacks that the event sink applies keep that same list current.
' Window edits are merged into the list by Id and sent to the service, and targets added through
' the item monitor are made to reference the list's instance of their network. A failed load
' replaces the client, and the new client subscribes for callbacks again.
Imports System.ComponentModel
Imports System.ComponentModel.Composition
Imports System.Collections.ObjectModel
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports ZenroRo.WellaVan.Transfer.Client.Plugins
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Serialization
Imports System.Globalization

''' <summary>
''' Provides an implementation of <see cref="TargetInfoConfigurator"/> for Ethernet target types.
''' </summary>
<TargetInfoConfigurator("Ethernet")>
Public NotInheritable Class SshNetTargetConfigurator
    Inherits TargetInfoConfigurator(Of SshNetTargetInfo, SshNetDiscoveryFilter, SshNetDiscoveryParameters)
    Implements IItemMonitor(Of Target)

#Region "Fields"

    ''' <summary>
    ''' Errors from loading or updating networks are written to this trace source as well as shown
    ''' to the user.
    ''' </summary>
    Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Client.Target")

    Private ReadOnly _serviceAddress As String

    ''' <summary>
    ''' When True, EnsurePortsLoaded does nothing. It is set only after an edit leaves no networks,
    ''' so an intentionally empty list is not fetched again. EditNetworks, ResetClient and ItemAdded
    ''' clear it.
    ''' </summary>
    Private _skipPortLoadingCheck As Boolean = False

    ''' <summary>
    ''' The view, the event sink and target infos all refer to this instance or its items, so it is
    ''' cleared and refilled rather than replaced.
    ''' </summary>
    Private ReadOnly _networks As New ObservableCollection(Of SshNetwork)

    ''' <summary>
    ''' Replaced by ResetClient; each instance is subscribed for callbacks that land in the shared
    ''' list.
    ''' </summary>
    Private _client As SshTargetHostClient

    Private Const UnknownPortType As String = "{Unknown port type}"

#End Region

#Region "Exported Constructors"

    ''' <summary>
    ''' The base address comes through the composition import named ServiceBaseAddress; null and
    ''' blank values are rejected before the endpoint is built.
    ''' </summary>
    <ImportingConstructor()>
    Public Sub New(<Import("ServiceBaseAddress")> serviceAddress As String)
        If (serviceAddress Is Nothing) Then
            Throw New ArgumentNullException("serviceAddress")
        End If

        If (String.IsNullOrWhiteSpace(serviceAddress)) Then
            Throw New ArgumentException("Service address cannot be blank.", "serviceAddress")
        End If

        ' A base address X becomes X/Targets/SshNet, and every client built by ResetClient
        ' connects to this endpoint.
        _serviceAddress = serviceAddress & "/Targets/SshNet"

        ' Creates the first client and subscribes it, so callbacks can arrive before any networks
        ' are loaded.
        ResetClient()
    End Sub

#End Region

#Region "Target Configurator Overrides"

    Protected Overrides ReadOnly Property TargetType As String
        Get
            Return "Ethernet"
        End Get
    End Property

    Protected Overrides Function CreateInfo() As Object
        ' A new info defaults to the first known network, or to Nothing while the list is empty.
        Return New SshNetTargetInfo With {
            .SshNetwork = _networks.FirstOrDefault()
        }
    End Function

    Public Overrides Function CreateControl() As System.Windows.Controls.ItemsControl
        ' Loads first so the view is bound to a populated list.
        EnsurePortsLoaded()

        Return New SshNetTargetInfoView With {
            .Networks = _networks
        }
    End Function

    Public Overrides Function CanSaveChanges(targets As IEnumerable(Of Target)) As String
        ' Each target's Info must be an SshNetTargetInfo, or the cast throws.
        Dim infos = targets.Select(Function(t) t.Info).Cast(Of SshNetTargetInfo)()

        ' Only infos with a non-empty Error contribute. With errors "A" and "B" the result is "A;
        ' B", and with none it is an empty string.
        Dim errors = infos.Where(Function(i) Not String.IsNullOrEmpty(i.Error)).[Select](Function(i) i.Error)

        Return String.Join("; ", errors)
    End Function

    Public Overrides Function AdditionalActions() As TargetConfigurationAction()
        Return {
            New TargetConfigurationAction("Edit Networks", AddressOf EditNetworks)
        }
    End Function

    Protected Overrides Function CreateDiscoveryFilterSpecific() As SshNetDiscoveryFilter
        EnsurePortsLoaded()

        ' The filter gets copies, so discovery works on a snapshot that later edits or callbacks
        ' do not change.
        Dim networks = New List(Of SshNetwork)()

        For Each network In _networks
            networks.Add(New SshNetwork(network.Id, network.Name, network.IpAddr, network.StartPort, network.EndPort, network.IsRouter))
        Next

        Return New SshNetDiscoveryFilter(networks)
    End Function

    Protected Overrides Function GetDiscoveryParametersSpecific(filter As SshNetDiscoveryFilter) As SshNetDiscoveryParameters
        Return filter.GetParameters()
    End Function

    Protected Overrides Function CreateTestDisplaySpecific(targetInfo As SshNetTargetInfo) As TestStatusControl
        Return New SshNetTestStatusDisplay(targetInfo)
    End Function

#End Region

#Region "Event Handlers"

    Private Sub EditNetworks()
        ' Clearing the flag lets an empty list be fetched again before editing.
        _skipPortLoadingCheck = False

        EnsurePortsLoaded()

        Dim networks As List(Of SshNetwork) = New List(Of SshNetwork)()

        ' The window edits copies, so cancelling the dialog leaves the shared list untouched.
        For Each network As SshNetwork In _networks
            networks.Add(New SshNetwork(network.Id, network.Name, network.IpAddr, network.StartPort, network.EndPort, network.PortsPerChannel, network.IsRouter))
        Next

        Dim networkWindow As SshNetworkWindow = New SshNetworkWindow With {
            .Networks = networks
        }

        If Not networkWindow.ShowDialog() Then
            Return
        End If

        Try
            For Each net As SshNetwork In networkWindow.Networks
                ' Matching by Id and updating in place keeps the objects that target infos already
                ' reference; only unknown Ids are added.
                Dim existing As SshNetwork = _networks.FirstOrDefault(Function(n) n.Id = net.Id)

                If existing IsNot Nothing Then
                    existing.Name = net.Name
                    existing.IpAddr = net.IpAddr
                    existing.StartPort = net.StartPort
                    existing.EndPort = net.EndPort
                    existing.PortsPerChannel = net.PortsPerChannel
                    existing.IsRouter = net.IsRouter
                Else
                    _networks.Add(net)
                End If

                ' Every network returned by the window is sent to the service, whether it is new,
                ' changed or unchanged.
                _client.UpdateNetwork(net.Id, net.Name, net.IpAddr, net.StartPort, net.EndPort, net.PortsPerChannel, net.IsRouter)
            Next

            ' Each deleted network is removed from the service before it is removed from the local
            ' list.
            For Each net As SshNetwork In networkWindow.DeletedNetworks
                _client.DeleteNetwork(net.Id)
                _networks.Remove(net)
            Next

            ' An edit that leaves no networks marks the empty list as intended, so
            ' EnsurePortsLoaded stops fetching it.
            If _networks.Count = 0 Then
                _skipPortLoadingCheck = True
            End If
        Catch ex As CommunicationException
            ' A communication failure part way through leaves the merges already done in place;
            ' the user sees the message and it is traced.
            Dim message As String = "An error occurred while attempting to update the Ssh networks.{0}{1}"
            MessageBox.Show(String.Format(CultureInfo.CurrentCulture, message, Environment.NewLine, ex.Message), "Ssh Network Update Failed", MessageBoxButton.OK, MessageBoxImage.Error)
            _trace.TraceEvent(TraceEventType.[Error], 0, message, Environment.NewLine, ex)
        End Try
    End Sub

#End Region

#Region "Private Methods"

    Private Sub EnsurePortsLoaded()
        ' Loading runs only when the list is empty and has not been marked as intentionally empty.
        If _skipPortLoadingCheck Then
            Return
        End If

        If _networks.Count <> 0 Then
            Return
        End If

        Try
            _networks.Clear()

            For Each item As SshNetwork In _client.GetNetworks()
                _networks.Add(item)
            Next
        Catch ex As CommunicationException
            Dim message As String = "An error occurred while attempting to load the Ethernet networks.{0}{1}"
            MessageBox.Show(String.Format(CultureInfo.CurrentCulture, message, Environment.NewLine, ex.Message), "Ssh Network Load Failed", MessageBoxButton.OK, MessageBoxImage.Error)
            _trace.TraceEvent(TraceEventType.[Error], 0, message, Environment.NewLine, ex)

            Try
                ' A failed call may leave the channel faulted, so the client is rebuilt; a failure
                ' while rebuilding is only traced.
                ResetClient()
            Catch resetEx As CommunicationException
                _trace.TraceEvent(TraceEventType.[Error], 0, message, Environment.NewLine, resetEx)
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Tears down the current client and builds a subscribed replacement on the same endpoint and
    ''' the same shared list.
    ''' </summary>
    Private Sub ResetClient()
        ' Clears the empty-list mark so the next EnsurePortsLoaded asks the new client.
        _skipPortLoadingCheck = False

        If _client IsNot Nothing Then
            ' A faulted channel can only be aborted. Otherwise the client unsubscribes and closes,
            ' and it falls back to Abort if that fails.
            If _client.State = CommunicationState.Faulted Then
                _client.Abort()
            Else
                Try
                    _client.Unsubscribe()
                    _client.Close()
                Catch ex As CommunicationException
                    _client.Abort()
                End Try
            End If
        End If

        ' The new sink wraps the same collection, so callbacks keep updating the list already
        ' bound to the view.
        _client = New SshTargetHostClient(_serviceAddress, New NetworkEventSink(_networks))
        _client.Subscribe()
    End Sub

    ''' <summary>
    ''' Duplex WCF client whose members forward each call to the service channel; callbacks go to
    ''' the sink given to the constructor.
    ''' </summary>
    Private NotInheritable Class SshTargetHostClient
        Inherits DuplexClientBase(Of ISshNetTargetHost)
        Implements ISshNetTargetHost

#Region "Exported Constructors"

        Public Sub New(address As String, sink As ISshNetTargetEventSink)
            MyBase.New(sink, WcfBindingHelper.CreateDefaultBinding(), WcfBindingHelper.CreateEndpoint(New Uri(address)))
        End Sub

#End Region

#Region "ISshNetTargetHost Methods"

        Public Function GetNetworks() As IEnumerable(Of SshNetwork) Implements ISshNetTargetHost.GetNetworks
            Return Channel.GetNetworks()
        End Function

        Public Sub UpdateNetwork(id As Guid, name As String, ipAddr As String, startPort As Integer, endPort As Integer, portsPerChannel As Integer, isRouter As Boolean) Implements ISshNetTargetHost.UpdateNetwork
            Channel.UpdateNetwork(id, name, ipAddr, startPort, endPort, portsPerChannel, isRouter)
        End Sub

        Public Sub DeleteNetwork(id As Guid) Implements ISshNetTargetHost.DeleteNetwork
            Channel.DeleteNetwork(id)
        End Sub

        Public Sub Subscribe() Implements ISshNetTargetHost.Subscribe
            Channel.Subscribe()
        End Sub

        Public Sub Unsubscribe() Implements ISshNetTargetHost.Unsubscribe
            Channel.Unsubscribe()
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Applies service callbacks to the shared list. Callbacks for Ids not in the list change
    ''' nothing, except OnAdded, which adds them.
    ''' </summary>
    Private NotInheritable Class NetworkEventSink
        Implements ISshNetTargetEventSink

#Region "Fields"

        Private ReadOnly _networks As IList(Of SshNetwork)

#End Region

#Region "Exported Constructors"

        Public Sub New(networks As IList(Of SshNetwork))
            _networks = networks
        End Sub

#End Region

#Region "ISshNetTargetEventSink Methods"

        Public Sub OnAdded(network As SshNetwork) Implements ISshNetTargetEventSink.OnAdded
            ' For an Id already present the object is kept and only its Name is updated; other
            ' fields of the incoming network are not copied.
            Dim existing As SshNetwork = _networks.FirstOrDefault(Function(n) n.Id = network.Id)

            If existing Is Nothing Then
                _networks.Add(network)
                Return
            End If

            existing.Name = network.Name
        End Sub

        Public Sub OnNetworkPropertyChanged(id As Guid, propertyName As String, newValue As Object) Implements ISshNetTargetEventSink.OnNetworkPropertyChanged
            Dim existing As SshNetwork = _networks.FirstOrDefault(Function(n) n.Id = id)

            If existing Is Nothing Then
                Return
            End If

            ' propertyName must name a public writable property of SshNetwork, and newValue must
            ' be assignable to it; GetProperty returns Nothing for any other name.
            GetType(SshNetwork).GetProperty(propertyName).SetValue(existing, newValue, Nothing)
        End Sub

        Public Sub OnRemoved(id As Guid) Implements ISshNetTargetEventSink.OnRemoved
            Dim existing As SshNetwork = _networks.FirstOrDefault(Function(n) n.Id = id)

            If existing IsNot Nothing Then
                _networks.Remove(existing)
            End If
        End Sub

#End Region

    End Class

#End Region

#Region "Item Monitor Implementation"

    Public Sub ItemAdded(item As Target) Implements IItemMonitor(Of Target).ItemAdded
        ' Items whose Info is not an SshNetTargetInfo are ignored.
        Dim info As SshNetTargetInfo = TryCast(item.Info, SshNetTargetInfo)

        If info IsNot Nothing Then
            ' A newly added target forces a load attempt even if the list was marked empty, so its
            ' network can be matched.
            _skipPortLoadingCheck = False
            EnsurePortsLoaded()

            ' An info without a network has nothing to match.
            If info.SshNetwork Is Nothing Then
                Return
            End If

            ' Matching by Id makes every target on the same network share the list's instance; an
            ' unknown network is added to the list as it is.
            Dim existing As SshNetwork = _networks.FirstOrDefault(Function(n) n.Id = info.SshNetwork.Id)

            If existing Is Nothing Then
                _networks.Add(info.SshNetwork)
            Else
                info.SshNetwork = existing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removing a target leaves its network in the list.
    ''' </summary>
    Public Sub ItemRemoved(item As Target) Implements IItemMonitor(Of Target).ItemRemoved
    End Sub

    Public Sub ItemReplaced(oldItem As Target, newItem As Target) Implements IItemMonitor(Of Target).ItemReplaced
        ' A replacement is handled as an addition of the new item; as in ItemRemoved, the old item
        ' needs nothing.
        ItemAdded(newItem)
    End Sub

#End Region

End Class
