Imports System.ComponentModel.Composition
Imports System.Collections.ObjectModel
Imports System.ServiceModel
Imports System.Windows
Imports ZenroRo.WellaVan.Transfer.Client.Plugins
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Serialization
Imports System.Globalization

''' <summary>
''' Provides an implementation of <see cref="TargetInfoConfigurator"/> for serial target types.
''' Networks come from the service (discovery adds them); they are not edited here.
''' </summary>
<TargetInfoConfigurator(SerialTargetInfo.TargetTypeName)>
Public NotInheritable Class SerialTargetConfigurator
    Inherits TargetInfoConfigurator(Of SerialTargetInfo, SerialDiscoveryFilter, SerialDiscoveryParameters)
    Implements IItemMonitor(Of Target)

#Region "Fields"

    Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Client.Target")

    Private ReadOnly _serviceAddress As String

    ''' <summary>
    ''' Shared by the event sink, the view and every target info matched in ItemAdded.
    ''' </summary>
    Private ReadOnly _networks As New ObservableCollection(Of SerialNetwork)

    Private _client As SerialTargetHostClient

#End Region

#Region "Exported Constructors"

    <ImportingConstructor()>
    Public Sub New(<Import("ServiceBaseAddress")> serviceAddress As String)
        If (serviceAddress Is Nothing) Then
            Throw New ArgumentNullException("serviceAddress")
        End If

        If (String.IsNullOrWhiteSpace(serviceAddress)) Then
            Throw New ArgumentException("Service address cannot be blank.", "serviceAddress")
        End If

        _serviceAddress = serviceAddress & SerialTargetInfo.ServiceAddress

        ResetClient()
    End Sub

#End Region

#Region "Target Configurator Overrides"

    Protected Overrides ReadOnly Property TargetType As String
        Get
            Return SerialTargetInfo.TargetTypeName
        End Get
    End Property

    Protected Overrides Function CreateInfo() As Object
        Return New SerialTargetInfo With {
            .Network = _networks.FirstOrDefault()
        }
    End Function

    Public Overrides Function CreateControl() As System.Windows.Controls.ItemsControl
        EnsureNetworksLoaded()

        Return New SerialTargetInfoView With {
            .Networks = _networks
        }
    End Function

    Protected Overrides Function CreateDiscoveryFilterSpecific() As SerialDiscoveryFilter
        Dim ports As IEnumerable(Of SerialPortInfo) = Enumerable.Empty(Of SerialPortInfo)()

        Try
            ports = _client.GetSerialPorts().ToList()
        Catch ex As CommunicationException
            ShowError("An error occurred while attempting to load the serial ports.{0}{1}", "Serial Port Load Failed", ex)
            TryResetClient()
        End Try

        Return New SerialDiscoveryFilter(ports)
    End Function

    Protected Overrides Function GetDiscoveryParametersSpecific(filter As SerialDiscoveryFilter) As SerialDiscoveryParameters
        Return filter.GetParameters()
    End Function

    Protected Overrides Function CreateTestDisplaySpecific(targetInfo As SerialTargetInfo) As TestStatusControl
        Return New SerialTestStatusDisplay(targetInfo)
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Fetches only when the list is empty; afterwards it changes through service callbacks.
    ''' </summary>
    Private Sub EnsureNetworksLoaded()
        If _networks.Count <> 0 Then
            Return
        End If

        Try
            For Each item As SerialNetwork In _client.GetNetworks()
                _networks.Add(item)
            Next
        Catch ex As CommunicationException
            ShowError("An error occurred while attempting to load the serial networks.{0}{1}", "Serial Network Load Failed", ex)
            TryResetClient()
        End Try
    End Sub

    Private Shared Sub ShowError(message As String, caption As String, ex As CommunicationException)
        MessageBox.Show(String.Format(CultureInfo.CurrentCulture, message, Environment.NewLine, ex.Message), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        _trace.TraceEvent(TraceEventType.[Error], 0, message, Environment.NewLine, ex)
    End Sub

    ''' <summary>
    ''' Called after a failed call: a service that is still unreachable is only traced.
    ''' </summary>
    Private Sub TryResetClient()
        Try
            ResetClient()
        Catch ex As CommunicationException
            _trace.TraceEvent(TraceEventType.[Error], 0, "The service could not be reached again.{0}{1}", Environment.NewLine, ex)
        End Try
    End Sub

    Private Sub ResetClient()
        If _client IsNot Nothing Then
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

        _client = New SerialTargetHostClient(_serviceAddress, New NetworkEventSink(_networks))
        _client.Subscribe()
    End Sub

    ''' <summary>
    ''' Duplex proxy; each member passes its call to the channel unchanged.
    ''' </summary>
    Private NotInheritable Class SerialTargetHostClient
        Inherits DuplexClientBase(Of ISerialTargetHost)
        Implements ISerialTargetHost

        Public Sub New(address As String, sink As ISerialTargetEventSink)
            MyBase.New(sink, WcfBindingHelper.CreateDefaultBinding(), WcfBindingHelper.CreateEndpoint(New Uri(address)))
        End Sub

        Public Function GetSerialPorts() As IEnumerable(Of SerialPortInfo) Implements ISerialTargetHost.GetSerialPorts
            Return Channel.GetSerialPorts()
        End Function

        Public Function GetSerialPortsDetails() As IEnumerable(Of SerialPortInfo) Implements ISerialTargetHost.GetSerialPortsDetails
            Return Channel.GetSerialPortsDetails()
        End Function

        Public Function GetNetworks() As IEnumerable(Of SerialNetwork) Implements ISerialTargetHost.GetNetworks
            Return Channel.GetNetworks()
        End Function

        Public Sub UpdateNetwork(id As Guid, port As String, name As String, baudRate As Integer, isHub As Boolean) Implements ISerialTargetHost.UpdateNetwork
            Channel.UpdateNetwork(id, port, name, baudRate, isHub)
        End Sub

        Public Sub DeleteNetwork(id As Guid) Implements ISerialTargetHost.DeleteNetwork
            Channel.DeleteNetwork(id)
        End Sub

        Public Sub Subscribe() Implements ISerialTargetHost.Subscribe
            Channel.Subscribe()
        End Sub

        Public Sub Unsubscribe() Implements ISerialTargetHost.Unsubscribe
            Channel.Unsubscribe()
        End Sub

    End Class

    ''' <summary>
    ''' Applies service notifications to the collection it was given, matching networks by Id.
    ''' </summary>
    Private NotInheritable Class NetworkEventSink
        Implements ISerialTargetEventSink

        Private ReadOnly _networks As IList(Of SerialNetwork)

        Public Sub New(networks As IList(Of SerialNetwork))
            _networks = networks
        End Sub

        Public Sub OnAdded(network As SerialNetwork) Implements ISerialTargetEventSink.OnAdded
            If Not _networks.Contains(network) Then
                _networks.Add(network)
            End If
        End Sub

        Public Sub OnNetworkPropertyChanged(id As Guid, propertyName As String, newValue As Object) Implements ISerialTargetEventSink.OnNetworkPropertyChanged
            Dim existing As SerialNetwork = _networks.FirstOrDefault(Function(n) n.Id = id)

            If existing IsNot Nothing Then
                GetType(SerialNetwork).GetProperty(propertyName).SetValue(existing, newValue, Nothing)
            End If
        End Sub

        Public Sub OnRemoved(id As Guid) Implements ISerialTargetEventSink.OnRemoved
            Dim existing As SerialNetwork = _networks.FirstOrDefault(Function(n) n.Id = id)

            If existing IsNot Nothing Then
                _networks.Remove(existing)
            End If
        End Sub

    End Class

#End Region

#Region "Item Monitor Implementation"

    Public Sub ItemAdded(item As Target) Implements IItemMonitor(Of Target).ItemAdded
        Dim info As SerialTargetInfo = TryCast(item.Info, SerialTargetInfo)

        If info IsNot Nothing Then
            EnsureNetworksLoaded()
            ' An info without a network has nothing to match.
            If info.Network Is Nothing Then
                Return
            End If

            ' A known Id replaces the info's object, so all targets of a network share one instance.
            Dim existing As SerialNetwork = _networks.FirstOrDefault(Function(n) n.Id = info.Network.Id)

            If existing Is Nothing Then
                _networks.Add(info.Network)
            Else
                info.Network = existing
            End If
        End If
    End Sub

    Public Sub ItemRemoved(item As Target) Implements IItemMonitor(Of Target).ItemRemoved
    End Sub

    Public Sub ItemReplaced(oldItem As Target, newItem As Target) Implements IItemMonitor(Of Target).ItemReplaced
        ItemAdded(newItem)
    End Sub

#End Region

End Class
