' Declares the data types, exceptions and WCF contracts that pass between the transfer service and
' its UI for serial and SSH/Ethernet targets. SerialTargetInfo and SshNetTargetInfo hold a
' target's settings, check each value in its setter, and pass their network's PropertyChanged
' events on under a prefixed name so a bound grid sees nested changes. The UI calls
' ISerialTargetHost, and the service pushes network additions, removals and property changes back
' through the one-way event-sink callbacks. The status event args carry packet counts to the UI.
' The exceptions keep their extra fields across serialization through matching GetObjectData keys
' and deserialization constructors.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.Text
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Plugins.Default.ZModem

#Region "Serial Target Hosts and Classes"

' A type captured serialized as part of a target invocation.
Public NotInheritable Class SerialTargetInfo
    Implements INotifyPropertyChanged

    ' Member naming on the remote target. CAREFULLY EDIT THESE AND SERVICE ADDRESS.
    Public Const TargetTypeName As String = "Serial"
    Public Const ServiceAddress As String = "/Targets/Serial"

    ''' <summary>
    ''' The target subscribes to this network's PropertyChanged; the Network setter keeps exactly
    ''' one subscription, on whichever instance is currently assigned.
    ''' </summary>
    Private _network As SerialNetwork

    Private _bank As Int32
    Private _channel As Int32
    ''' <summary>
    ''' Starts at 1 because the Address setter rejects anything below 1. Bank and channel start at
    ''' 0, which fits the Channel rule that bank 0 requires channel 0.
    ''' </summary>
    Private _address As Int32 = 1

    Public Property Network() As SerialNetwork
        Get
            Return _network
        End Get
        Set(ByVal value As SerialNetwork)
            ' This is a reference comparison, so assigning a different instance always rewires the
            ' handlers and raises "Network", even if that instance holds the same data.
            If value Is _network Then
                Return
            End If

            If _network IsNot Nothing Then
                ' Unhooking the old network stops it from keeping this target alive and from
                ' raising "Network.*" notifications for a network that is no longer assigned.
                RemoveHandler _network.PropertyChanged, AddressOf OnNetworkPropertyChanged
            End If

            _network = value

            If _network IsNot Nothing Then
                AddHandler _network.PropertyChanged, AddressOf OnNetworkPropertyChanged
            End If

            ' Raised after the handlers are swapped, so a listener that reads Network sees the new
            ' instance, already wired.
            OnPropertyChanged("Network")
        End Set
    End Property

    Public Property Bank() As Int32
        Get
            Return _bank
        End Get
        Set(ByVal value As Int32)
            ' Ensure a non-zero bank for hub networks and a 0-9 range for everything else
            If _network IsNot Nothing AndAlso _network.IsHub Then
                ' With a hub network, 0 gets its own message and 1 to 9 is allowed. For example, 0
                ' gives "Bank cannot be 0..." and 10 gives "Bank must be from 1 to 9." With no
                ' network, or a non-hub network, 0 to 9 is allowed. The check is made only when
                ' Bank is set.
                If value = 0 Then
                    Throw New ArgumentOutOfRangeException("value", "Bank cannot be 0 for hub networks.")
                ElseIf value < 1 OrElse value > 9 Then
                    Throw New ArgumentOutOfRangeException("value", "Bank must be from 1 to 9.")
                End If
            ElseIf value < 0 OrElse value > 9 Then
                Throw New ArgumentOutOfRangeException("value", "Bank must be from 0 to 9.")
            End If

            ' An unchanged value returns before the channel adjustment, so neither Channel nor
            ' Bank raises a notification.
            If value = _bank Then
                Return
            End If

            ' The field must be written before Channel is adjusted, because the Channel setter
            ' validates against _bank. Going from bank 0 to 3, Channel = 1 passes only because
            ' _bank is already 3; going to bank 0, Channel = 0 passes only because _bank is
            ' already 0.
            _bank = value

            ' Changes to bank can also change the channel.
            If _bank = 0 Then
                ' Worked cases: bank 0 forces channel 0; bank 5 with channel 0 moves the channel
                ' to 1; bank 5 with channel 7 keeps 7. Any Channel notification fires before the
                ' Bank notification.
                Channel = 0
            ElseIf Channel = 0 Then
                Channel = 1
            End If

            OnPropertyChanged("Bank")
        End Set
    End Property

    Public Property Channel() As Int32
        Get
            Return _channel
        End Get
        Set(ByVal value As Int32)
            ' Ensure prerequisites on change
            If _bank = 0 Then
                ' With bank 0 the only legal channel is 0. Otherwise the range is 1 to 9, so
                ' channel 0 is rejected once a bank is chosen.
                If value <> 0 Then
                    Throw New ArgumentException("Channel must be 0 if bank is 0.", "value")
                End If
            ElseIf value < 1 OrElse value > 9 Then
                Throw New ArgumentOutOfRangeException("value", "Channel must be from 1 to 9.")
            End If

            If value = _channel Then
                Return
            End If

            _channel = value

            OnPropertyChanged("Channel")
        End Set
    End Property

    Public Property Address() As Int32
        Get
            Return _address
        End Get
        Set(ByVal value As Int32)
            ' Addresses are limited to 1 to 16; anything outside throws before the field changes.
            If value < 1 OrElse value > 16 Then
                Throw New ArgumentOutOfRangeException("value", "Address must be from 1 to 16.")
            End If

            If value = _address Then
                Return
            End If

            _address = value

            OnPropertyChanged("Address")
        End Set
    End Property

    Private Sub OnNetworkPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Passes nested changes on under a prefix; for example, a change to the network's IsHub is
        ' raised here as "Network.IsHub".
        OnPropertyChanged("Network." & e.PropertyName)
    End Sub

    ' Helper to raise property change.
    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ' INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class

' This is called back from the service channel created by the UI. It is 
' instantiated fresh for each client and is thereby allowed to keep local
' state about each client.
' Use full InstanceContextMode = InstanceContextMode.PerSession and 
' ConcurrencyMode = ConcurrencyMode.Single
' Sessions necessary for event handling to work correctly.
' ConcurrencyMode = Reentrant causes deadlocks on GetSerialPorts call.
<ServiceContract(CallbackContract:=GetType(ISerialTargetEventSink))>
Public Interface ISerialTargetHost

#Region "Methods Callable by UI Client"

    ' Retrieve a list of available COM ports.
    <OperationContract()>
    Function GetSerialPorts() As IEnumerable(Of SerialPortInfo)

    ' Retrieve a list of available COM ports with details.
    <OperationContract()>
    Function GetSerialPortsDetails() As IEnumerable(Of SerialPortInfo)

    ' Retrieves a list of serial networks.
    <OperationContract()>
    Function GetNetworks() As IEnumerable(Of SerialNetwork)

    ' If the network is new with this ID, create it.
    ' If an existing network, update it.
    <OperationContract(IsOneWay:=True)>
    Sub UpdateNetwork(ByVal id As Guid,
                      ByVal port As String, ByVal name As String,
                      ByVal baudRate As Int32, ByVal isHub As Boolean)

    ' Delete existing network with id.
    <OperationContract(IsOneWay:=True)>
    Sub DeleteNetwork(ByVal id As Guid)

    ' Subscribe to receive updates for targets.
    ' Allows call back to client (UI), without an error on every call.
    <OperationContract(IsOneWay:=True)>
    Sub Subscribe()

    ' Unsubscribe from updates for targets
    ' Called when UI closes.
    <OperationContract(IsOneWay:=True)>
    Sub Unsubscribe()

#End Region

End Interface

' Event sink instantiated in the UI that can receive events from the service
' via push events.
Public Interface ISerialTargetEventSink

    ''' <summary>
    ''' The callbacks are one-way, so the service does not wait for the UI to process them.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub OnAdded(ByVal network As SerialNetwork)

    <OperationContract(IsOneWay:=True)>
    Sub OnRemoved(ByVal id As Guid)

    ''' <summary>
    ''' Carries the network id, the property name and the boxed new value, so the UI can update its
    ''' own copy without fetching the whole network again.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub OnNetworkPropertyChanged(ByVal id As Guid, ByVal propertyName As String, ByVal newValue As Object)

End Interface

#End Region

#Region "Custom Serial Port Transfer Classes"

' Extend base serial port transfer classes with classes that handle updating the
' number of packets sent and received.


<DataContract()>
Public NotInheritable Class SerialTestStatusEventArgs
    Inherits TestStatusEventArgs

    ''' <summary>
    ''' Stores each argument as given, with no null or range checks.
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal hub As PacketCounts, ByVal bank As PacketCounts, _
                   ByVal display As PacketCounts, ByVal executable As String, ByVal collection As String)
        MyBase.New(message)
        _hub = hub
        _bank = bank
        _display = display
        _executable = executable
        _collection = collection
    End Sub

    ''' <summary>
    ''' DataMember on properties with private setters lets the data contract serializer fill them on
    ''' the receiving side, while other code can only read them.
    ''' </summary>
    <DataMember()>
    Public Property Hub() As PacketCounts
        Get
            Return _hub
        End Get
        Private Set(value As PacketCounts)
            _hub = value
        End Set
    End Property
    Private _hub As PacketCounts

    <DataMember()>
    Public Property Bank() As PacketCounts
        Get
            Return _bank
        End Get
        Private Set(value As PacketCounts)
            _bank = value
        End Set
    End Property
    Private _bank As PacketCounts

    <DataMember()>
    Public Property Display() As PacketCounts
        Get
            Return _display
        End Get
        Private Set(value As PacketCounts)
            _display = value
        End Set
    End Property
    Private _display As PacketCounts

    <DataMember()>
    Public Property Executable() As String
        Get
            Return _executable
        End Get
        Private Set(value As String)
            _executable = value
        End Set
    End Property
    Private _executable As String

    <DataMember()>
    Public Property Collection() As String
        Get
            Return _collection
        End Get
        Private Set(value As String)
            _collection = value
        End Set
    End Property
    Private _collection As String

End Class

' Thrown when the Serial Transfer should execute no retries. Should be an exclusive error in the serial transfer.
<Serializable()>
Public NotInheritable Class SerialTransferNoRetryException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    ''' <summary>
    ''' Deserialization constructor; the exception adds no fields, so the base state is all that is
    ''' restored.
    ''' </summary>
    Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Only calls the base, because this exception has no extra state to write.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub
End Class

' This explicitly identifies a session end that is a failed receive.
<Serializable()>
Public NotInheritable Class ReceiveFailedException
    Inherits Exception

    ''' <summary>
    ''' Set only by the (message, fileName) constructor; the other public constructors leave it
    ''' Nothing.
    ''' </summary>
    Private ReadOnly _fileName As String

    Public Sub New()
        MyBase.New("The ZModem receive failed.")
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Public Sub New(ByVal message As String, ByVal fileName As String)
        MyBase.New(message)

        ' Checked after the base constructor has run: null throws ArgumentNullException, and an
        ' empty or whitespace name throws ArgumentException.
        If fileName Is Nothing Then Throw New ArgumentNullException("fileName")
        If String.IsNullOrWhiteSpace(fileName) Then Throw New ArgumentException("File name is not blank.", "fileName")

        _fileName = fileName
    End Sub

    Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        ' The "FileName" key must match the key written in GetObjectData; renaming one side alone
        ' breaks the round trip.
        _fileName = info.GetString("FileName")
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("FileName", _fileName)
    End Sub

    Public ReadOnly Property FileName As String
        Get
            Return _fileName
        End Get
    End Property
End Class

#Region "SshNet Target Hosts and Classes"

' A type captured serialized as part of a target invocation.
Public NotInheritable Class SshNetTargetInfo
    Implements INotifyPropertyChanged, IDataErrorInfo

    ' Member naming on the remote target. CAREFULLY EDIT THESE AND SERVICE ADDRESS.
    Public Const TargetTypeName As String = "Ethernet"
    Public Const ServiceAddress As String = "/Targets/SshNet"

    ' Propety variables.
    Private _sshNetwork As SshNetwork
    ''' <summary>
    ''' Defaults to an address that passes the IpAddr setter's own checks: it parses, and it splits
    ''' into four dot-separated parts.
    ''' </summary>
    <DataMemberAttribute()>
    Private _ipAddr As String = "1.2.3.4"
    ''' <summary>
    ''' Port and address start at 1, the lowest value their setters accept.
    ''' </summary>
    Private _macAddr As String = "00-00-00-00-00-00"
    Private _port As Int32 = 1
    Private _address As Int32 = 1

    ' Stores the validation errors for this class.
    ' Key=Property Name, Value=Error message.
    Private ReadOnly _validationErrors As New Dictionary(Of String, String)(StringComparer.Ordinal)

    Public Property SshNetwork() As SshNetwork
        Get
            Return _sshNetwork
        End Get
        Set(ByVal value As SshNetwork)
            ' Same reference-swap pattern as the serial target: unhook the old network, hook the
            ' new one, then notify "SshNetwork".
            If value Is _sshNetwork Then
                Return
            End If

            If _sshNetwork IsNot Nothing Then
                RemoveHandler _sshNetwork.PropertyChanged, AddressOf OnNetworkPropertyChanged
            End If

            _sshNetwork = value

            If _sshNetwork IsNot Nothing Then
                AddHandler _sshNetwork.PropertyChanged, AddressOf OnNetworkPropertyChanged
            End If

            OnPropertyChanged("SshNetwork")
        End Set
    End Property

    Public Property IpAddr() As String
        Get
            Return _ipAddr
        End Get
        Set(ByVal value As String)
            ' Each failure records its message through UpdateValidation and then throws, so the
            ' bound control can show the error text from Item and the field keeps its old value.
            If String.IsNullOrWhiteSpace(value) Then
                UpdateValidation("IpAddr", _
                                 "IP Address can not be blank.", False)
                Throw New ArgumentOutOfRangeException("value",
                                                      "IP Address can not be blank.")
            ElseIf Not System.Net.IPAddress.TryParse(value, Nothing) OrElse value.Split("."c).Count <> 4 Then
                UpdateValidation("IpAddr", _
                                 "IP Address is invalid.", False)
                Throw New ArgumentOutOfRangeException("value",
                                                      "IP Address is invalid.")
            Else
                ' A valid value clears any earlier error before the equality check, so re-entering
                ' the current value still removes the red outline.
                UpdateValidation("IpAddr", String.Empty, False)
            End If

            If String.Equals(value, _ipAddr, StringComparison.Ordinal) Then
                Return
            End If

            _ipAddr = value

            OnPropertyChanged("IpAddr")
        End Set
    End Property

    ''' <summary>
    ''' Writes the field directly: no validation, no PropertyChanged, and _validationErrors is left
    ''' as it is.
    ''' </summary>
    Public Sub SetIPAddrNoChange(ByVal value As String)
        _ipAddr = value
    End Sub

    Public Property MacAddr() As String
        Get
            Return _macAddr
        End Get
        Set(ByVal value As String)
            ' MacAddr has no format check; only an ordinal, case-sensitive comparison decides
            ' whether to notify.
            If String.Equals(value, _macAddr, StringComparison.Ordinal) Then
                Return
            End If

            _macAddr = value

            OnPropertyChanged("MacAddr")
        End Set
    End Property

    Public Sub SetMacAddrNoChange(ByVal value As String)
        _macAddr = value
    End Sub

    Public Property Port() As Int32
        Get
            Return _port
        End Get
        Set(ByVal value As Int32)
            ' Accepts 1 to 65535, the full TCP/UDP port range. The failure path records the error
            ' and throws, as IpAddr does.
            If value < 1 OrElse value > 65535 Then
                UpdateValidation("Port", _
                                 "Port must be from 1 to 65535.", False)
                Throw New ArgumentOutOfRangeException("value",
                                                      "Port must be from 1 to 65535.")
            Else
                UpdateValidation("Port", String.Empty, False)
            End If

            If value = _port Then
                Return
            End If

            _port = value

            OnPropertyChanged("Port")
        End Set
    End Property

    ''' <summary>
    ''' Like SetIPAddrNoChange, this skips the range check, notification and validation bookkeeping.
    ''' </summary>
    Public Sub SetPortNoChange(ByVal value As Int32)
        _port = value
    End Sub

    Public Property Address() As Int32
        Get
            Return _address
        End Get
        Set(ByVal value As Int32)
            ' Same 1 to 16 range as the serial target's Address, with the error recorded for
            ' binding before the exception.
            If value < 1 OrElse value > 16 Then
                UpdateValidation("Address", _
                                 "Address must be from 1 to 16.", False)
                Throw New ArgumentOutOfRangeException("value",
                                                      "Address must be from 1 to 16.")
            Else
                UpdateValidation("Address", String.Empty, False)
            End If

            If value = _address Then
                Return
            End If

            _address = value

            OnPropertyChanged("Address")
        End Set
    End Property

    Private Sub OnNetworkPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' A nested change such as the network's StartPort is raised as "SshNetwork.StartPort".
        OnPropertyChanged("SshNetwork." & e.PropertyName)
    End Sub

    ' Helper to raise property change.
    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ' INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region "Implement IDataErrorInfo for quick validation"

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error  ' For Window
        Get
            ' Returns one fixed message whenever any property holds an error, whichever properties
            ' they are.
            If _validationErrors.Count > 0 Then
                ' Return simple string. Bindings should not use the DataGrid so they
                ' should not bind on this currently.
                Return "Fix invalid values outlined in RED before Saving."
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item  ' For each control on Window
        Get
            Dim result As String = Nothing
            ' TryGetValue leaves result as Nothing when the column has no entry, and WPF treats a
            ' null message as valid.
            _validationErrors.TryGetValue(columnName, result)

            Return result
        End Get
    End Property

    ''' <summary>
    ''' An empty or null message removes the entry; otherwise the entry is added or replaced.
    ''' changed is true only if something actually changed: removing a missing key, or storing the
    ''' same text again, leaves it false.
    ''' </summary>
    Protected Sub UpdateValidation(ByVal propertyName As String, message As String, raiseNotification As Boolean)
        Dim changed = False

        If String.IsNullOrEmpty(message) Then
            changed = _validationErrors.Remove(propertyName)
        Else
            Dim currentMessage As String = Nothing
            If Not _validationErrors.TryGetValue(propertyName, currentMessage) OrElse Not String.Equals(currentMessage, message, StringComparison.Ordinal) Then
                _validationErrors(propertyName) = message
                changed = True
            End If
        End If

        ' Every setter here passes False, so validation updates never raise PropertyChanged
        ' themselves; the setter's own notification covers the change.
        If changed AndAlso raiseNotification Then
            OnPropertyChanged(propertyName)
        End If
    End Sub

#End Region

End Class

' Status of an SSH network test, with packet counts and extra information.
<DataContract()>
Public NotInheritable Class SshNetTestStatusEventArgs
    Inherits TestStatusEventArgs

    ''' <summary>
    ''' Same fields as the serial status args plus extrainfo, stored as given with no checks.
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal hub As PacketCounts, ByVal bank As PacketCounts, _
                   ByVal display As PacketCounts, ByVal executable As String, ByVal collection As String, _
                   ByVal extrainfo As String)
        MyBase.New(message)
        _hub = hub
        _bank = bank
        _display = display
        _executable = executable
        _collection = collection
        _extrainfo = extrainfo
    End Sub

    <DataMember()>
    Public Property Hub() As PacketCounts
        Get
            Return _hub
        End Get
        Private Set(value As PacketCounts)
            _hub = value
        End Set
    End Property
    Private _hub As PacketCounts

    <DataMember()>
    Public Property Bank() As PacketCounts
        Get
            Return _bank
        End Get
        Private Set(value As PacketCounts)
            _bank = value
        End Set
    End Property
    Private _bank As PacketCounts

    <DataMember()>
    Public Property Display() As PacketCounts
        Get
            Return _display
        End Get
        Private Set(value As PacketCounts)
            _display = value
        End Set
    End Property
    Private _display As PacketCounts

    <DataMember()>
    Public Property Executable() As String
        Get
            Return _executable
        End Get
        Private Set(value As String)
            _executable = value
        End Set
    End Property
    Private _executable As String

    <DataMember()>
    Public Property Collection() As String
        Get
            Return _collection
        End Get
        Private Set(value As String)
            _collection = value
        End Set
    End Property
    Private _collection As String

    ''' <summary>
    ''' The extra text field is the only member this type has that the serial status args lack.
    ''' </summary>
    <DataMember()>
    Public Property ExtraInfo() As String
        Get
            Return _extrainfo
        End Get
        Private Set(value As String)
            _extrainfo = value
        End Set
    End Property
    Private _extrainfo As String

End Class


<DataContract()>
Public Class SshNetDiscoveryParameters
    Inherits TargetDiscoveryParameters

    ' both net names and fast search are serialized for use on remote target.
    Public Sub New(ByVal netNames As IEnumerable(Of String))
        ' "Ethernet" matches SshNetTargetInfo.TargetTypeName; changing one without the other would
        ' leave discovery and targets naming different types.
        MyBase.New("Ethernet")
        If netNames Is Nothing Then Throw New ArgumentNullException("netNames")
        ' ToList enumerates the input once into a new list, so later changes to the caller's
        ' collection do not reach these parameters. Null throws, but an empty sequence is
        ' accepted.
        _netNames = netNames.ToList().AsReadOnly()
    End Sub

    ''' <summary>
    ''' An auto-property, so it is False unless the caller sets it.
    ''' </summary>
    <DataMember()>
    Public Property FastSearch As Boolean

    <DataMember()>
    Public Property NetNames() As ReadOnlyCollection(Of String)
        Get
            Return _netNames
        End Get
        Private Set(value As ReadOnlyCollection(Of String))
            ' Private, so outside code can only read it; it exists for the serializer to fill
            ' NetNames when the parameters are deserialized.
            _netNames = value
        End Set
    End Property
    Private _netNames As ReadOnlyCollection(Of String)

End Class

#End Region

#End Region

#Region "Service Contracts"

' Event sink instantiated in the UI that can receive events from the service
' via push events.
Public Interface ISshNetTargetEventSink

    ''' <summary>
    ''' One-way pushes matching the serial sink, but typed to SshNetwork.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub OnAdded(ByVal network As SshNetwork)

    <OperationContract(IsOneWay:=True)>
    Sub OnRemoved(ByVal id As Guid)

    <OperationContract(IsOneWay:=True)>
    Sub OnNetworkPropertyChanged(ByVal id As Guid, ByVal propertyName As String, ByVal newValue As Object)

End Interface

' Retrieves the tasks that can be executed.
<ServiceContract()>
Public Interface IExecutableTaskHost

    ''' <summary>
    ''' Not one-way, because the caller waits for the returned list.
    ''' </summary>
    <OperationContract()>
    Function GetTaskList() As IEnumerable(Of String)

End Interface

#End Region

Namespace ZModem

#Region "Custom ZModem Exceptions"

    <Serializable()>
    Public NotInheritable Class ZModemCancelException
        Inherits Exception

        Public Sub New()
            ' Default message used when the protocol itself signals a cancel, with no further
            ' detail.
            MyBase.New("ZModem protocol requested cancel.")
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

        ''' <summary>
        ''' Deserialization constructor; there are no extra fields to restore.
        ''' </summary>
        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

    End Class

    <Serializable()>
    Public NotInheritable Class InvalidResponseException
        Inherits Exception

        ''' <summary>
        ''' The placeholders take the expected and actual Command values. Both are formatted through
        ''' String.Format, so enum names appear when the values are defined.
        ''' </summary>
        Private Const DefaultMessage As String = "Expected a {0} command but received a {1}."

        Private ReadOnly _expected As Command
        Private ReadOnly _actual As Command

        Public Sub New(ByVal expected As Command, ByVal actual As Command)
            ' InvariantCulture keeps the message text the same whatever the culture of the
            ' machine.
            MyBase.New(String.Format(CultureInfo.InvariantCulture, DefaultMessage, expected, actual))
            _expected = expected
            _actual = actual
        End Sub

        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
            ' Each Command is stored as a single byte. CByte in GetObjectData throws
            ' OverflowException for any value outside 0 to 255, and these reads must use the same
            ' "Expected" and "Actual" keys.
            _expected = CType(info.GetByte("Expected"), Command)
            _actual = CType(info.GetByte("Actual"), Command)
        End Sub

        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.GetObjectData(info, context)
            info.AddValue("Expected", CByte(_expected))
            info.AddValue("Actual", CByte(_actual))
        End Sub

        Public ReadOnly Property Expected As Command
            Get
                Return _expected
            End Get
        End Property

        Public ReadOnly Property Actual As Command
            Get
                Return _actual
            End Get
        End Property
    End Class

    <Serializable()>
    Public NotInheritable Class InvalidZdleException
        Inherits Exception

        Private Const DefaultMessage As String = "An unescaped value was found after a ZDLE escape."

        Private ReadOnly _escapedValue As Byte

        ''' <summary>
        ''' escapedValue is the byte that followed the ZDLE escape and was not a legal escaped
        ''' value; it is kept for diagnosis.
        ''' </summary>
        Public Sub New(ByVal escapedValue As Byte)
            MyBase.New(DefaultMessage)
            _escapedValue = escapedValue
        End Sub

        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
            ' The key must match the "EscapedValue" name written in GetObjectData.
            _escapedValue = info.GetByte("EscapedValue")
        End Sub

        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.GetObjectData(info, context)
            info.AddValue("EscapedValue", _escapedValue)
        End Sub

        Public ReadOnly Property EscapedValue As Byte
            Get
                Return _escapedValue
            End Get
        End Property
    End Class

#End Region

End Namespace
