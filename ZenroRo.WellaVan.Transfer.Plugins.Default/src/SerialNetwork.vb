Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.Serialization

'' <summary>Serial network: the port and baud rate of a line of bank boards and displays, or of a hub.</summary>
<DataContract()>
Public NotInheritable Class SerialNetwork
    Implements INotifyPropertyChanged
    Implements IEquatable(Of SerialNetwork)

    ' Discovery tries these in order.
    Private Shared ReadOnly _allowedBaudRates As New ReadOnlyCollection(Of Int32)({9600, 19200, 38400, 57600, 115200})

    Private _id As Guid
    Private _name As String
    Private _port As String
    Private _baudRate As Int32
    Private _isHub As Boolean

    '' <summary>A new network named after its port.</summary>
    Public Sub New(ByVal port As String, ByVal baudRate As Int32)
        MyClass.New(port, port, baudRate)
    End Sub

    Public Sub New(ByVal name As String, ByVal port As String, ByVal baudRate As Int32)
        MyClass.New(Guid.NewGuid(), name, port, baudRate)
    End Sub

    Public Sub New(ByVal id As Guid, ByVal name As String, ByVal port As String, ByVal baudRate As Int32)
        If name Is Nothing Then Throw New ArgumentNullException("name")
        If port Is Nothing Then Throw New ArgumentNullException("port")

        _id = id
        _name = name
        _port = port
        _baudRate = baudRate
    End Sub

    Public Shared ReadOnly Property AllowedBaudRates As ReadOnlyCollection(Of Int32)
        Get
            Return _allowedBaudRates
        End Get
    End Property

    <DataMember()>
    Public Property Id() As Guid
        Get
            Return _id
        End Get
        Private Set(ByVal value As Guid)
            _id = value
        End Set
    End Property

    <DataMember()>
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            If String.Equals(value, _name, StringComparison.Ordinal) Then Return
            _name = value
            OnPropertyChanged("Name")
        End Set
    End Property

    '' <summary>Name of the serial port, e.g. COM1.</summary>
    <DataMember()>
    Public Property Port() As String
        Get
            Return _port
        End Get
        Set(ByVal value As String)
            If String.Equals(value, _port, StringComparison.Ordinal) Then Return
            _port = value
            OnPropertyChanged("Port")
        End Set
    End Property

    <DataMember()>
    Public Property BaudRate() As Int32
        Get
            Return _baudRate
        End Get
        Set(ByVal value As Int32)
            If value = _baudRate Then Return
            _baudRate = value
            OnPropertyChanged("BaudRate")
        End Set
    End Property

    '' <summary>True when the displays are reached through a hub board.</summary>
    <DataMember()>
    Public Property IsHub() As Boolean
        Get
            Return _isHub
        End Get
        Set(ByVal value As Boolean)
            If value = _isHub Then Return
            _isHub = value
            OnPropertyChanged("IsHub")
        End Set
    End Property

    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Overrides Function GetHashCode() As Int32
        Return _id.GetHashCode()
    End Function

    Public Overloads Function Equals(ByVal other As SerialNetwork) As Boolean Implements IEquatable(Of SerialNetwork).Equals
        Return other IsNot Nothing AndAlso _id = other._id
    End Function

    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
        Return Equals(TryCast(obj, SerialNetwork))
    End Function
End Class

'' <summary>A serial port of the service's machine and what was found when it was tried.</summary>
<DataContract()>
Public NotInheritable Class SerialPortInfo

    Public Sub New(ByVal port As String)
        Me.Port = port
    End Sub

    <DataMember()>
    Public Property Port As String

    <DataMember()>
    Public Property Status As String
End Class

'' <summary>Packets of one link counted during a target test.</summary>
<DataContract()>
Public Structure PacketCounts
    <DataMember()>
    Public Property Sent As Int32
    <DataMember()>
    Public Property Good As Int32
    <DataMember()>
    Public Property Bad As Int32
    <DataMember()>
    Public Property Missed As Int32
End Structure

Public Enum LinkStatus
    Good
    Bad
    Broken
End Enum
