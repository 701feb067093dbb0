' Finds packet boundaries in a byte stream where each packet starts with a byte accepted by a
' header test and has a fixed length. IsPacketStart applies that test to a candidate first byte.
' PacketState reports a buffer as open until it reaches that length, then as closed or aborted.
Namespace Communication
Public NotInheritable Class HeaderFixedLengthPacketizer
    Implements IPacketizer

    Private ReadOnly _headerValidator As Func(Of Byte, Boolean)
    Private ReadOnly _length As Byte
    Private ReadOnly _lastIsChecksum As Boolean
    Private _checksumMode As ChecksumMode

    Public Sub New(header As Byte, length As Byte)
        Me.New(Function(v) v = header, length, False)
    End Sub

    Public Sub New(headerValidator As Func(Of Byte, Boolean), length As Byte)
        Me.New(headerValidator, length, False)
    End Sub

    Public Sub New(headerValidator As Func(Of Byte, Boolean), length As Byte, lastIsChecksum As Boolean)
        If headerValidator Is Nothing Then
            Throw New ArgumentNullException("headerValidator")
        End If

        If length < 2 Then
            Throw New ArgumentException("Length must be at least 2.", "length")
        End If

        _headerValidator = headerValidator
        _length = length
        _lastIsChecksum = lastIsChecksum
    End Sub

    Public Property ChecksumMode As ChecksumMode
        Get
            Return _checksumMode
        End Get
        Set(value As ChecksumMode)
            _checksumMode = value
        End Set
    End Property

    Public Function IsPacketStart(value As Byte) As Boolean Implements IPacketizer.IsPacketStart
        Return _headerValidator(value)
    End Function

    Public Function PacketState(buffer As IList(Of Byte)) As WindowState Implements IPacketizer.PacketState
        ' Any other count keeps the window Opened, for example 3 bytes when the length is 5.
        If buffer.Count <> _length Then
            Return WindowState.Opened
        End If

        ' The inner If gives 0 only when a checksum byte is expected and the helper rejects it
        ' under ChecksumMode. 0 converts to False and gives Aborted, and 1 gives Closed, so a full
        ' buffer without a checksum is always Closed.
        If If(_lastIsChecksum AndAlso Not ChecksumHelper.ValidateChecksum(buffer, Me._checksumMode), 0, 1) Then
            Return WindowState.Closed
        Else
            Return WindowState.Aborted
        End If
    End Function
End Class
End Namespace
