' Parses display response packets one byte at a time. A packet is a 0xDEADBEEF header, a
' little-endian 16-bit length, a command byte, length minus 2 data bytes and a checksum.
' ProcessResponseByte returns True only when the checksum byte matches, and GetResponseData then
' rebuilds the whole packet from the stored fields. A bad length or checksum raises
' BadDataReceived and returns to hunting for a header.
Namespace Targets

Friend NotInheritable Class EpiDisplayReceiver
    Implements IEthernetSshReceiver

    Private Enum ReceiveState As Integer
        Header
        Length
        Length2
        Command
        Data
        Checksum
    End Enum

    Private Shared ReadOnly _trace As TraceSource = New TraceSource("ZenroRo.WellaVan.Transfer.Service.Target")

    Private _state As ReceiveState
    Private _command As Byte
    Private _pakLength As Integer
    Private _pakHeader As Integer
    Private _dataIndex As Integer
    Private _data() As Byte
    Private _checksum As Byte

    Private Sub OnBadDataReceived(count As Integer)
        RaiseEvent BadDataReceived(Me, New DataReceivedEventArgs(count))
    End Sub

    Public Event BadDataReceived As EventHandler(Of DataReceivedEventArgs) Implements IEthernetSshReceiver.BadDataReceived

    Public Function GetResponseData() As Byte() Implements IEthernetSshReceiver.GetResponseData
        If _data Is Nothing Then
            Throw New InvalidOperationException("No packet has been received.")
        End If
        ' The buffer holds 4 header bytes, 2 length bytes, the command, the data and the checksum,
        ' which is data length + 8 bytes.
        Dim buffer(0 To _data.Length + 7) As Byte
        buffer(0) = SshNetDisplayCommandBuilder.Header1
        buffer(1) = SshNetDisplayCommandBuilder.Header2
        buffer(2) = SshNetDisplayCommandBuilder.Header3
        buffer(3) = SshNetDisplayCommandBuilder.Header4
        buffer(4) = CByte(_pakLength And &HFF)
        buffer(5) = _pakLength >> 8
        buffer(6) = _command
        Array.Copy(_data, 0, buffer, 7, _data.Length)
        buffer(buffer.Length - 1) = _checksum
        Return buffer
    End Function

    ''' <summary>
    ''' Although Private, this method is reachable through IEthernetSshReceiver.
    ''' </summary>
    Private Function ProcessResponseByte(input As Byte) As Boolean Implements IEthernetSshReceiver.ProcessResponseByte
        Select Case _state
            Case ReceiveState.Header
                ' This keeps a sliding window of the last four bytes, since the shift drops the
                ' oldest byte and leaves the low byte zero, so adding input cannot overflow. It
                ' matches the byte sequence DE AD BE EF.
                _pakHeader = (_pakHeader << 8) + (input)
                If _pakHeader = &HDEADBEEF Then
                    _state = ReceiveState.Length
                End If
            Case ReceiveState.Length
                _pakLength = input
                _state = ReceiveState.Length2
            Case ReceiveState.Length2
                ' Low byte comes first, so 0x0A followed by 0x00 gives 10.
                _pakLength += CInt(input) << 8
                _state = ReceiveState.Command
                ' Lengths from 3 to 1000 are accepted. Anything else reports 3 bad bytes and
                ' restarts header matching.
                If _pakLength < 3 OrElse _pakLength > 1000 Then
                    OnBadDataReceived(3)
                    _state = ReceiveState.Header
                End If
            Case ReceiveState.Command
                _dataIndex = 0
                _state = ReceiveState.Data
                _command = input
                ' The length counts the command, the data and the checksum, so there are pakLength
                ' - 2 data bytes. For example, 10 gives 8 data bytes and 3 gives 1.
                ReDim _data(0 To _pakLength - 1 - 1 - 1)
            Case ReceiveState.Data
                _data(_dataIndex) = input
                _dataIndex += 1
                If _dataIndex >= _data.Length Then
                    _state = ReceiveState.Checksum
                End If
            Case ReceiveState.Checksum
                _state = ReceiveState.Header
                Dim checksum = ChecksumHelper.MakeChecksum(_data, ChecksumMode.Additive)
                ' The sum covers the data, the four bytes of the header integer, the four bytes of
                ' the length integer (the upper two are zero) and the command. Byte order does not
                ' change an additive sum.
                checksum += ChecksumHelper.MakeChecksum(BitConverter.GetBytes(_pakHeader), ChecksumMode.Additive)
                checksum += ChecksumHelper.MakeChecksum(BitConverter.GetBytes(_pakLength), ChecksumMode.Additive)
                checksum += _command
                checksum = ChecksumHelper.MakeChecksum(checksum, ChecksumMode.Standard)
                _checksum = checksum
                ' A mismatch reports the header bytes plus the data as discarded. The state has
                ' already returned to Header either way.
                If _checksum <> input Then
                    '' Bad checksum, error
                    OnBadDataReceived(4 + _data.Length)
                End If
                Return _checksum = input
        End Select
        Return False
    End Function

    Public Sub Reset() Implements IEthernetSshReceiver.Reset
        _state = ReceiveState.Header
        _data = Nothing
        _dataIndex = 0
    End Sub

End Class

End Namespace
