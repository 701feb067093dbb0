Namespace Targets

''' <summary>
''' Parses bank board replies byte by byte: 0x91, command address, length, data, checksum. The
''' length byte is the data count plus one, except that 5 may mean a single data byte.
''' </summary>
Friend NotInheritable Class BankBoardReceiver
    Implements ZenroRo.Serial.ISerialReceiver

    Private Enum ReceiveState As Integer
        Header
        CommandAddress
        Length
        Data
        MaybeChecksum
        Checksum
    End Enum

    Private Shared ReadOnly _trace As TraceSource = New TraceSource("ZenroRo.WellaVan.Transfer.Service.Target")

    Private _state As ReceiveState
    Private _commandAddress As Byte
    Private _dataIndex As Integer
    Private _data() As Byte
    Private _checksum As Byte

    Private Sub OnBadDataReceived(count As Integer)
        RaiseEvent BadDataReceived(Me, New DataReceivedEventArgs(count))
    End Sub

    Public Event BadDataReceived As EventHandler(Of DataReceivedEventArgs)

    Public Function GetResponseData() As Byte() Implements Serial.ISerialReceiver.GetResponseData
        If _data Is Nothing Then
            Throw New InvalidOperationException("No packet has been received.")
        End If
        ' Header, address and length precede the data and the checksum follows, so one data byte
        ' gives a 5-byte buffer.
        Dim buffer(0 To _data.Length + 3) As Byte
        buffer(0) = &H91
        buffer(1) = _commandAddress
        ' Writes 5 back for one-byte packets so the buffer matches the bytes as received.
        If _data.Length = 1 Then
            buffer(2) = &H5
        Else
            buffer(2) = _data.Length + 1
        End If
        Array.Copy(_data, 0, buffer, 3, _data.Length)
        buffer(buffer.Length - 1) = _checksum
        Return buffer
    End Function

    Public Function ProcessResponseByte(input As Byte) As Boolean Implements Serial.ISerialReceiver.ProcessResponseByte
        Select Case _state
            Case ReceiveState.Header
                ' Bytes before a 0x91 are dropped without raising BadDataReceived.
                If input = &H91 Then
                    _state = ReceiveState.CommandAddress
                End If
            Case ReceiveState.CommandAddress
                _commandAddress = input
                _state = ReceiveState.Length
            Case ReceiveState.Length
                _dataIndex = 0
                _state = ReceiveState.Data
                If input = &H5 Then
                    '' Hack to accept short responses, even though the protocol says one-byte responses have a length of 5. This causes problems for the
                    '' nearly-identical specifications.
                    ReDim _data(0 To 0)
                ElseIf input >= &H3 Then
                    ' Example: length 4 allocates 3 data bytes.
                    ReDim _data(0 To input - 1 - 1)
                Else
                    _trace.TraceEvent(TraceEventType.Information, 0, "Invalid bank board length: {0}", input)
                    _state = ReceiveState.Header
                    ' Header, address and length byte are the three discarded.
                    OnBadDataReceived(3)
                End If
            Case ReceiveState.Data
                '' ACK(0x70) appearing as a data byte is technically illegal, but it appears in the checksum of response packets often.
                '' Some interpreters allow it (they always interpret the checksum as a data byte)
                _data(_dataIndex) = input
                _dataIndex += 1
                If _dataIndex >= _data.Length Then
                    If _data.Length = 1 Then
                        '' Special case because the response length is supposed to be 5 (1 byte response *is* ACK)
                        _state = ReceiveState.MaybeChecksum
                    Else
                        _state = ReceiveState.Checksum
                    End If
                End If
            Case ReceiveState.MaybeChecksum
                ' Accepted as a checksum only if it equals the one-byte sum modulo 256; otherwise
                ' the packet is reread as four data bytes, with length 5 counting the usual way.
                If (ChecksumHelper.MakeChecksum(_data, ChecksumMode.Additive) + (&H91 + _commandAddress + &H5)) Mod (&HFF + 1) = input Then
                    _checksum = input
                    _state = ReceiveState.Header
                    Return True
                Else
                    '' Maybe the checksum is ACK and it is being interpreted as a data byte... this is the bank board's worst feature.
                    Dim data = _data(0)
                    ' The rebuilt packet finishes in Checksum with 4 data bytes, so the same
                    ' header sum of 0x91 + address + 5 applies.
                    ReDim _data(0 To 3)
                    _data(0) = data
                    _data(1) = input
                    _dataIndex = 2
                    _state = ReceiveState.Data

                    Exit Select
                End If
            Case ReceiveState.Checksum
                _state = ReceiveState.Header
                Dim checksum = ChecksumHelper.MakeChecksum(_data, ChecksumMode.Additive)
                If _data.Length = 1 Then
                    '' Again, special case, since the response length is lying to us. One byte responses have checksums that do NOT add the length.
                    checksum += &H91 + _commandAddress + &H5
                    checksum = checksum Mod (&HFF + 1)
                Else
                    checksum += &H91 + _commandAddress + (_data.Length + 1)
                    checksum = ChecksumHelper.MakeChecksum(checksum, ChecksumMode.Standard)
                End If
                _checksum = checksum
                ' 4 + data length covers header, address, length and checksum.
                If checksum <> input Then
                    '' Bad checksum, error
                    OnBadDataReceived(4 + _data.Length)
                End If
                Return checksum = input
        End Select
        Return False
    End Function

    Public Sub Reset() Implements Serial.ISerialReceiver.Reset
        _state = ReceiveState.Header
        _data = Nothing
        _dataIndex = 0
    End Sub

End Class

End Namespace
