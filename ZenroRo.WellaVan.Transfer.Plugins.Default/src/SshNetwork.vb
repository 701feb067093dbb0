Imports System.ComponentModel
Imports System.Runtime.Serialization

' This defines the contract that the service uses to communicate with the UI.
' The UI is acting as a pseudo test host in this regards as configuration may
' be requested that needs to be sent to the target. This class offers
' serialization functionality to allow these networks to support an
' application domain segregation layer in future.


'' <summary>SSH network include settings for the target bank and channel controllers.</summary>
<DataContract()>
Public NotInheritable Class SshNetwork
    Implements INotifyPropertyChanged ' to support WPF grid binding
    Implements IEquatable(Of SshNetwork)

    Private _id As Guid
    Private _name As String
    Private _ipAddr As String
    Private _startPort As Int32
    Private _endPort As Int32
    Private _portsPerChannel As Int32
    Private _isRouter As Boolean


    ''' <summary>
    ''' Shorthand for a router network with a new id, a fixed default address and 16 ports. For
    ''' example, startPort 100 gives ports 100 to 115.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal startPort As Int32)
        MyClass.New(Guid.NewGuid(), name, "192.168.88.1", startPort, startPort + 15, True)
    End Sub

    Public Sub New(ByVal id As Guid, ByVal name As String, ByVal ipAddr As String, _
                   ByVal startPort As Int32, ByVal endPort As Int32, ByVal isRouter As Boolean)

        If name Is Nothing Then Throw New ArgumentNullException("name")
        If String.IsNullOrWhiteSpace(name) Then Throw New ArgumentException("Name cannot be blank.", "name")

        If ipAddr Is Nothing Then Throw New ArgumentNullException("ipAddr")
        If String.IsNullOrWhiteSpace(ipAddr) Then Throw New ArgumentException("IpAddress cannot be blank.", "ipAddr")

        ' Only 0 is rejected here. The 1 to 65530 limits apply only when the properties are
        ' set.
        If startPort = 0 Then Throw New ArgumentException("Starting port can not be 0.", "startPort")
        If endPort = 0 Then Throw New ArgumentException("Ending port can not be 0.", "endPort")
        ' The order check applies only to routers, so a hub may be built with endPort below
        ' startPort. Equal ports pass here, while the EndPort setter needs at least startPort
        ' + 1.
        If isRouter And startPort > endPort Then Throw New ArgumentException("Ending port must be greater than or equal to start port 0.", "endPort")

        _id = id
        _name = name
        _ipAddr = ipAddr
        _startPort = startPort
        _endPort = endPort
        _isRouter = isRouter
        ' Two ports per channel unless the seven-argument constructor is used.
        _portsPerChannel = 2 ' Default until there is a proper way to store this
    End Sub


    Public Sub New(ByVal id As Guid, ByVal name As String, ByVal ipAddr As String, _
                   ByVal startPort As Int32, ByVal endPort As Int32, ByVal portsPerChannel As Int32, ByVal isRouter As Boolean)

        If name Is Nothing Then Throw New ArgumentNullException("name")
        If String.IsNullOrWhiteSpace(name) Then Throw New ArgumentException("Name cannot be blank.", "name")

        If ipAddr Is Nothing Then Throw New ArgumentNullException("ipAddr")
        If String.IsNullOrWhiteSpace(ipAddr) Then Throw New ArgumentException("IpAddress cannot be blank.", "ipAddr")

        If startPort = 0 Then Throw New ArgumentException("Starting port can not be 0.", "startPort")
        If endPort = 0 Then Throw New ArgumentException("Ending port can not be 0.", "endPort")
        If isRouter And startPort > endPort Then Throw New ArgumentException("Ending port must be greater than or equal to start port 0.", "endPort")

        _id = id
        _name = name
        _ipAddr = ipAddr
        _startPort = startPort
        _endPort = endPort
        _isRouter = isRouter
        ' Stored without a range check. The 1 to 32 limit applies only through
        ' PortsPerChannel.
        _portsPerChannel = portsPerChannel
    End Sub

    ' This is not shared between other services, no matter the application domain
    ' boundary of federation.
    <DataMember()>
    Public Property Id() As Guid
        Get
            Return _id
        End Get
        Private Set(ByVal value As Guid)
            _id = value
        End Set
    End Property

    '' <summary>Name of the network, which may indicate what is connected.</summary>
    <DataMember()>
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            ' The VB string "=" treats Nothing and "" as equal. The name is not re-validated,
            ' so a blank name can be set after construction.
            If value = _name Then
                Return
            End If

            _name = value

            OnPropertyChanged("Name")
        End Set
    End Property

    ' IpAddress Property to get and set IpAddress
    <DataMember()>
    Public Property IpAddr() As String
        Get
            Return _ipAddr
        End Get
        Set(ByVal value As String)
            If String.Equals(value, _ipAddr, StringComparison.Ordinal) Then
                Return
            End If

            _ipAddr = value
            OnPropertyChanged("IpAddr")
        End Set
    End Property

    '' <summary>Starting Port of the network to indicate what ports are avalible for the network.</summary>
    <DataMember()>
    Public Property StartPort() As Int32
        Get
            Return _startPort
        End Get
        Set(ByVal value As Int32)
            ' This is not checked against EndPort, so StartPort can move past it.
            If value < 1 OrElse value > 65530 Then
                Throw New ArgumentOutOfRangeException("value",
                                                      "Start Ports must be from 1 to 65530.")
            End If

            If value = _startPort Then
                Return
            End If

            _startPort = value

            OnPropertyChanged("StartPort")
        End Set
    End Property

    '' <summary>End Port of the network to indicate range of ports that are avalible for the network.</summary>
    <DataMember()>
    Public Property EndPort() As Int32
        Get
            Return _endPort
        End Get
        Set(ByVal value As Int32)
            If value < 1 OrElse value > 65530 Then
                Throw New ArgumentOutOfRangeException("value",
                                                      "End Ports must be from 1 to 65530.")
            End If

            ' EndPort must be at least StartPort + 1; for example, StartPort 100 needs EndPort
            ' 101 or more. Set StartPort before EndPort when moving the range, since only this
            ' setter checks their order.
            If value < _startPort + 1 Then
                Throw New ArgumentOutOfRangeException("value",
                                                      "End Port must be greater then Start Port.")
            End If

            If value = _endPort Then
                Return
            End If

            _endPort = value

            OnPropertyChanged("EndPort")
        End Set
    End Property

    '' <summary>Number of ports in each ethernet switch, max 32, default 2</summary>
    <DataMember()>
    Public Property PortsPerChannel() As Int32
        Get
            Return _portsPerChannel
        End Get
        Set(ByVal value As Int32)
            If value < 1 OrElse value > 32 Then
                Throw New ArgumentOutOfRangeException("value",
                                                      "Ports Per Channel must be from 1 to 32.")
            End If

            If value = _portsPerChannel Then
                Return
            End If

            _portsPerChannel = value

            OnPropertyChanged("PortsPerChannel")
        End Set
    End Property

    '' <summary>Network is router if true, hub if false</summary>
    <DataMember()>
    Public Property IsRouter() As Boolean
        Get
            Return _isRouter
        End Get
        Set(ByVal value As Boolean)
            If value = _isRouter Then
                Return
            End If
            _isRouter = value

            OnPropertyChanged("IsRouter")
        End Set
    End Property

    '' <summary>Checks if two ports are in same channel, takes two ints, returns true if in same channel else false</summary>
    Public Function PortsInChannelCheck(ByVal orgPort As Int32, ByVal newPort As Int32) As Boolean
        ' Channels are blocks of PortsPerChannel ports counted from StartPort. For example,
        ' StartPort 100 with 2 per channel puts 100 and 101 in one channel and 102 and 103 in
        ' the next.
        If (orgPort = newPort) Then
            Return True
        ElseIf _portsPerChannel < 2 Or _isRouter = False Then
            Return False
        ElseIf ((orgPort - _startPort) \ _portsPerChannel = (newPort - _startPort) \ _portsPerChannel) Then
            Return True
        Else
            Return False
        End If
    End Function

    '' <summary>Takes a port and returns what channel it is in</summary>
    Public Function ChannelFromPort(ByVal orgPort As Int32) As Int32
        ' For a hub the port itself is returned as the channel. Router channels are numbered
        ' from 1: with StartPort 100 and 2 per channel, port 100 gives 1 and port 103 gives 2.
        If _isRouter = False Then
            Return orgPort
        ElseIf _portsPerChannel < 1 Then
            ' A value below 1 can come only from a constructor. This branch maps every port to
            ' channel 1 and avoids dividing by zero.
            Return 1
        Else
            Return (((orgPort - _startPort) \ _portsPerChannel) + 1)
        End If
    End Function

    '' <summary>Takes original port (orgPort), start (startTestPort) and end(endTestPort) and edits the start and end
    ''           of a test to what the ports in the channel were</summary>
    Public Function AutoPortsInChannel(ByVal orgPort As Int32, ByRef startTestPort As Int32, ByRef endTestPort As Int32) As Boolean
        ' The outputs start as the whole network range, which is what hubs keep. For a router
        ' with StartPort 100 and 2 per channel, port 103 gives 102 to 103.
        startTestPort = _startPort
        endTestPort = _endPort
        If _portsPerChannel > 0 AndAlso _isRouter = True Then
            Dim channelIndex = (orgPort - _startPort) \ _portsPerChannel
            startTestPort = _startPort + channelIndex * _portsPerChannel
            endTestPort = startTestPort + _portsPerChannel - 1
            Return True
        ElseIf _portsPerChannel < 1 Then
            ' False whenever PortsPerChannel is below 1. The outputs then still hold the full
            ' range.
            Return False
        Else
            Return True
        End If
    End Function
    '' <summary>No checks yet; any MAC address change is accepted.</summary>
    Public Function ValidateMacCheck(ByVal orgMacAddr As String, ByVal newMacAddr As String) As Boolean
        Return True
    End Function

    '' <summary>Check to see if SwAddr can be edited (must only be edited in Hub mode).</summary>
    Public Function ValidateSwAddrCheck(ByVal orgSwAddr As Int32, ByVal newSwAddr As Int32) As Boolean
        ' An unchanged value always passes. A changed one passes only when IsRouter is False.
        If (orgSwAddr = newSwAddr) Then
            Return True
        ElseIf _isRouter = False Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ' Observable (for UI)
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ' IEquatable(Of SshNetwork)
    Public Overrides Function GetHashCode() As Int32
        ' Identity is the Id alone, so editing any other property leaves the hash and equality
        ' unchanged.
        Return _id.GetHashCode()
    End Function
    Public Overloads Function Equals(ByVal other As SshNetwork) As Boolean Implements IEquatable(Of SshNetwork).Equals
        If other Is Nothing Then
            Return False
        End If

        Return _id = other._id
    End Function

    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
        ' TryCast gives Nothing for other types, and the typed Equals returns False for
        ' Nothing.
        Return Equals(TryCast(obj, SshNetwork))
    End Function
    Public Shared Operator =(ByVal left As SshNetwork, ByVal right As SshNetwork) As Boolean
        ' EqualityComparer handles Nothing on either side (Nothing = Nothing is True) without
        ' calling this operator again.
        Return EqualityComparer(Of SshNetwork).Default.Equals(left, right)
    End Operator
    Public Shared Operator <>(ByVal left As SshNetwork, ByVal right As SshNetwork) As Boolean
        Return Not EqualityComparer(Of SshNetwork).Default.Equals(left, right)
    End Operator
End Class
