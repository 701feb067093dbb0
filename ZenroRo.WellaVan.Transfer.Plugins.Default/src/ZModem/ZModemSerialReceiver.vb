' Decodes a ZModem response stream one byte at a time with two state machines: one for headers
' (hex with CRC-16, or binary with CRC-16 or CRC-32) and one for data blocks. The caller feeds
' each byte to ProcessResponseByte until it returns true, then calls GetResponseData to get the
' result. That result is the command plus four data bytes for a header, the raw block bytes in
' block mode, or the transceiver's cancel sequence after five consecutive ZDLE bytes. IsBlockMode
' switches between the two machines and clears the state of the one it enters. ZDLE unescaping,
' the escape flag and the byte index are shared by both modes.
Imports System.IO
Imports ZenroRo.Serial

Namespace ZModem
    ''' <summary>
    ''' Receives response packets from a ZModem target.
    ''' </summary>
    Friend Class ZModemSerialReceiver
        Implements ISerialReceiver


        ''' <summary>
        ''' 42 is the ASCII '*' that opens a ZModem header. One or two of them are accepted before
        ''' the format byte.
        ''' </summary>
        Private Const ZPAD As Byte = 42

        ''' <summary>
        ''' Counts consecutive ZDLE bytes across both modes; any other byte sets it back to zero.
        ''' </summary>
        Private _zdleCount As Integer
        Private Const CancelZdleCount As Integer = 5
        ''' <summary>
        ''' Set by a lone ZDLE so that the next byte is unescaped. It is cleared once that byte is
        ''' used.
        ''' </summary>
        Private _zdleActive As Boolean

        ''' <summary>
        ''' True only while reading a Hex16 header after its format byte. Two ASCII digits then make
        ''' one value, with _upperNibble telling which digit is expected and _hexAccum holding the
        ''' high nibble.
        ''' </summary>
        Private _readHex As Boolean
        Private _upperNibble As Boolean
        Private _hexAccum As Byte

        Private _headerState As HeaderState
        Private _blockState As BlockState

        Private _format As HeaderFormat
        Private _command As Command

        ''' <summary>
        ''' Shared position counter for header data, header checksum and block CRC bytes. Each state
        ''' sets it back to zero on entry.
        ''' </summary>
        Private _index As Integer
        Private _data As Byte() = New Byte(3) {}
        ''' <summary>
        ''' Sized for a CRC-32 checksum. CRC-16 headers fill only the first two bytes.
        ''' </summary>
        Private _checksum As Byte() = New Byte(3) {}

        Private _blockCrcType As BlockContinuation
        ''' <summary>
        ''' Holds the unescaped block bytes, followed by the continuation byte and the CRC bytes,
        ''' until GetResponseData takes them.
        ''' </summary>
        Private _blockData As New MemoryStream()

        Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Target.ZModem")

        Public Property IsBlockMode As Boolean
            Get
                Return Me._isBlockMode
            End Get
            Set(value As Boolean)
                ' Setting the current value again does nothing, so an unfinished block isn't lost.
                ' Entering block mode empties the buffer, and leaving it restarts header parsing.
                If value = Me._isBlockMode Then Return
                Me._isBlockMode = value

                If Me._isBlockMode Then
                    _trace.TraceEvent(TraceEventType.Verbose, 0, "Entering block mode.")
                    Me._blockData.SetLength(0)
                    Me._blockState = BlockState.Data
                Else
                    _trace.TraceEvent(TraceEventType.Verbose, 0, "Entering header mode.")
                    Me.Reset()
                End If
            End Set
        End Property
        Private _isBlockMode As Boolean

        ''' <summary>
        ''' Block CRC width follows the format of the most recent header: four CRC bytes after a
        ''' Binary32 header, two otherwise.
        ''' </summary>
        Public ReadOnly Property IsBlockCrc32 As Boolean
            Get
                Return Me._format = HeaderFormat.Binary32
            End Get
        End Property

#Region "Implementation of ISerialReceiver"
        Public Function GetResponseData() As Byte() Implements ISerialReceiver.GetResponseData
            ' After a cancel, both machines are cleared and the buffer is emptied, so the next
            ' byte starts fresh in either mode.
            If Me._zdleCount >= CancelZdleCount Then
                Me.Reset()
                Me._blockState = BlockState.Data
                Me._blockData.SetLength(0)

                Return ZModemTransceiver.CancelSequence
            End If

            If Me.IsBlockMode Then
                ' The returned bytes include the continuation byte and the CRC bytes. The buffer
                ' is then emptied for the next block.
                Dim data = Me._blockData.ToArray()
                Me._blockState = BlockState.Data
                Me._blockData.SetLength(0)

                Return data
            End If

            ' Five bytes: the command first, then the four data bytes of the most recent header.
            Dim ret = New Byte(4) {}
            ret(0) = CType(Me._command, Byte)
            Array.Copy(Me._data, 0, ret, 1, Me._data.Length)

            Return ret
        End Function

        Public Function ProcessResponseByte(input As Byte) As Boolean Implements ISerialReceiver.ProcessResponseByte
            ' The first ZDLE is passed on to start an escape. A second one clears the escape and
            ' is dropped, so the byte after ZDLE ZDLE is taken literally. The fifth in a row
            ' returns true to signal a cancel.
            If input = ZdleStream.ZDLE Then
                Me._zdleCount += 1

                If Me._zdleCount >= CancelZdleCount Then Return True
                If Me._zdleCount > 1 Then
                    Me._zdleActive = False
                    Return False
                End If
            Else
                Me._zdleCount = 0
            End If

            If Me.IsBlockMode Then Return Me.ProcessBlockByte(input)
            Return Me.ProcessHeaderByte(input)
        End Function

        ''' <summary>
        ''' Restarts header parsing only. The ZDLE counter, block state and block buffer are left
        ''' untouched, which is why the cancel path clears them itself.
        ''' </summary>
        Public Sub Reset() Implements ISerialReceiver.Reset
            Me._headerState = HeaderState.Zpad
            Me._readHex = False
            Me._zdleActive = False
        End Sub
#End Region

        ''' <summary>
        ''' Processes the specified input character. Returns true if a complete header has been received.
        ''' </summary>
        ''' <param name="input">The input value.</param>
        Private Function ProcessHeaderByte(input As Byte) As Boolean
            ' An escaped byte must have bit 0x40 set, and that bit is cleared here. For example,
            ' ZDLE followed by 0x58 yields 0x18.
            If Me._zdleActive Then
                If (input And &H40) = 0 Then
                    _trace.TraceEvent(TraceEventType.Verbose, 0, "Invalid Zdle {0}", input)
                    Me.Reset()
                    Return False
                End If

                input = input And &HBF
                Me._zdleActive = False
            ElseIf input = ZdleStream.ZDLE Then
                Me._zdleActive = True
                Return False
            End If

            If Me._readHex Then
                ' Only lowercase hex digits are accepted. Any other byte drops the header and
                ' waits for a new ZPAD.
                If Not IsHexAscii(input) Then
                    Me._headerState = HeaderState.Zpad
                    Me._readHex = False
                    Return False
                End If

                ' Digits map to 0 to 9 and 'a' to 'f' map to 10 to 15. For example, "4b" gives
                ' 0x40 Or 0x0B = 0x4B.
                If input <= 57 Then
                    input = CType(input - 48, Byte) '0
                Else
                    input = CType(CType(input - 97, Byte) + 10, Byte) 'a
                End If

                ' The high digit is kept and nothing is returned yet. The low digit completes the
                ' byte, which then goes through the state machine below.
                If Me._upperNibble Then
                    Me._hexAccum = input << 4
                    Me._upperNibble = False
                    Return False
                Else
                    input = Me._hexAccum Or input
                    Me._upperNibble = True
                End If
            End If

            Select Case Me._headerState
                Case HeaderState.Zpad
                    If input = ZPAD Then Me._headerState = HeaderState.MaybeZpad
                ' A second ZPAD moves to Format. A valid format byte right after one ZPAD is also
                ' accepted. The format byte itself is read raw, since _readHex is set only once it
                ' is known.
                Case HeaderState.MaybeZpad
                    If input = ZPAD Then
                        Me._headerState = HeaderState.Format
                    ElseIf Not [Enum].IsDefined(GetType(HeaderFormat), input) Then
                        Me.Reset()
                    Else
                        Me._headerState = HeaderState.Command
                        Me._upperNibble = True
                        Me._format = CType(input, HeaderFormat)
                        Me._readHex = Me._format = HeaderFormat.Hex16
                    End If
                Case HeaderState.Format
                    If Not [Enum].IsDefined(GetType(HeaderFormat), input) Then
                        Me.Reset()
                    Else
                        Me._headerState = HeaderState.Command
                        Me._upperNibble = True
                        Me._format = CType(input, HeaderFormat)
                        Me._readHex = Me._format = HeaderFormat.Hex16
                    End If
                Case HeaderState.Command
                    If Not [Enum].IsDefined(GetType(Command), input) Then
                        Me.Reset()
                    Else
                        Me._command = CType(input, Command)
                        _trace.TraceEvent(TraceEventType.Verbose, 0, "Building response {0}", Me._command)
                        Me._index = 0
                        Me._headerState = HeaderState.Data
                    End If
                ' Collects exactly four data bytes, then moves on to the checksum.
                Case HeaderState.Data
                    Me._data(Me._index) = input
                    Me._index += 1

                    If Me._index >= Me._data.Length Then
                        Me._index = 0
                        Me._headerState = HeaderState.Checksum
                    End If
                Case HeaderState.Checksum
                    Me._checksum(Me._index) = input
                    Me._index += 1

                    Dim isCrc32 = Me._format = HeaderFormat.Binary32
                    If Me._index >= If(isCrc32, 4, 2) Then
                        ' The header state returns to Zpad and hex reading stops before the check,
                        ' so a failed check needs no extra cleanup. The CRC covers the command
                        ' byte followed by the four data bytes.
                        Me.Reset()
                        Dim crc = If(isCrc32, CrcCalculator.Crc32(), CrcCalculator.Crc16())
                        crc.Accumulate(CType(Me._command, Byte))
                        crc.Accumulate(Me._data, 0, 4)

                        If isCrc32 Then
                            ' The received CRC-32 is read with BitConverter, in host byte order.
                            If crc.CurrentValue <> BitConverter.ToUInt32(Me._checksum, 0) Then
                                _trace.TraceEvent(TraceEventType.Verbose, 0, "CRC32 failed")
                            End If
                            Return crc.CurrentValue = BitConverter.ToUInt32(Me._checksum, 0)
                        Else
                            Dim crcBytes = BitConverter.GetBytes(crc.CurrentValue)
                            ' The CRC-16 is compared high byte first. On little-endian hosts
                            ' crcBytes(1) is the high byte and is matched against checksum(0).
                            If crcBytes(1) = Me._checksum(0) AndAlso crcBytes(0) = Me._checksum(1) Then
                                ' Binary CRC-16 headers are complete here. Hex headers still need
                                ' their line ending, which is read as raw bytes since hex reading
                                ' has stopped.
                                If Me._format = HeaderFormat.Hex16 Then
                                    Me._headerState = HeaderState.Cr
                                Else
                                    Return True
                                End If
                            Else
                                _trace.TraceEvent(TraceEventType.Verbose, 0, "CRC16 failed.")
                                Me.Reset()
                            End If
                        End If
                    End If
                Case HeaderState.Cr
                    If input = CByte(&HD) Then
                        Me._headerState = HeaderState.Lf
                    Else
                        Me.Reset()
                    End If
                Case HeaderState.Lf
                    ' LF is accepted with or without its high bit, as 0x0A or 0x8A.
                    If input = &H8A OrElse input = &HA Then
                        ' Acknowledge and FinishSession headers end at the LF. Any other command
                        ' needs one more byte, and the header counts only if that byte is 0x11.
                        If Me._command = Command.Acknowledge OrElse Me._command = Command.FinishSession Then
                            Me.Reset()
                            Return True
                        Else
                            Me._headerState = HeaderState.Xon
                        End If
                    Else
                        Me.Reset()
                    End If
                Case HeaderState.Xon
                    Me.Reset()
                    Return input = &H11
            End Select

            Return False
        End Function

        ''' <summary>
        ''' Processes the specified input character for a block continuation. Returns true if a complete block has been
        ''' read.
        ''' </summary>
        ''' <param name="input">The input value.</param>
        Private Function ProcessBlockByte(input As Byte) As Boolean
            ' Block data goes into the buffer unescaped. An escaped byte that is a
            ' BlockContinuation value marks the end of the data; it is stored unchanged and CRC
            ' collection starts.
            Select Case Me._blockState
                Case BlockState.Data
                    If Me._zdleActive Then
                        Me._zdleActive = False

                        If [Enum].IsDefined(GetType(BlockContinuation), input) Then
                            Me._blockData.WriteByte(input)
                            Me._blockCrcType = CType(input, BlockContinuation)

                            Me._index = 0
                            Me._blockState = BlockState.Crc
                            _trace.TraceEvent(TraceEventType.Verbose, 0, "Block continuation found: " + Me._blockCrcType.ToString())
                        Else
                            Me._blockData.WriteByte(input And &HBF)
                        End If
                    ElseIf input = ZdleStream.ZDLE Then
                        Me._zdleActive = True
                    Else
                        Me._blockData.WriteByte(input)
                    End If
                ' CRC bytes are unescaped and added to the buffer. They are only collected here,
                ' and the caller gets them with the block. A ZDLE does not count toward the CRC
                ' length.
                Case BlockState.Crc
                    If Me._zdleActive Then
                        Me._zdleActive = False
                        Me._blockData.WriteByte(input And &HBF)
                    Else
                        If input = ZdleStream.ZDLE Then
                            Me._zdleActive = True
                            Return False
                        End If

                        Me._blockData.WriteByte(input)
                    End If

                    Me._index += 1
                    ' After two or four CRC bytes the block is complete. The state returns to Data
                    ' so that the next block can follow without leaving block mode.
                    If Me._index >= If(Me.IsBlockCrc32, 4, 2) Then
                        Me._blockState = BlockState.Data
                        Return True
                    End If
            End Select

            Return False
        End Function

        ''' <summary>
        ''' Indicates whether the specified value is an ASCII hex character.
        ''' </summary>
        ''' <param name="value">The value to check.</param>
        Private Shared Function IsHexAscii(value As Integer) As Boolean
            ' Accepts 48 to 57 ('0' to '9') and 97 to 102 ('a' to 'f') only, so uppercase digits
            ' are rejected.
            Return value >= AscW("0"c) AndAlso value <= AscW("9"c) OrElse
                   value >= AscW("a"c) AndAlso value <= AscW("f"c)
        End Function

        ''' <summary>
        ''' Header states in the order a valid header passes through them. Cr, Lf and Xon are
        ''' reached only by Hex16 headers.
        ''' </summary>
        Private Enum HeaderState
            ''' <summary>
            ''' Expecting the start of a header.
            ''' </summary>
            Zpad

            ''' <summary>
            ''' Expecting the format, or a second ZPAD.
            ''' </summary>
            MaybeZpad

            ''' <summary>
            ''' Expecting the data format.
            ''' </summary>
            Format

            ''' <summary>
            ''' Expecting the command value.
            ''' </summary>
            Command

            ''' <summary>
            ''' Expecting data.
            ''' </summary>
            Data

            ''' <summary>
            ''' Expecting part of the checksum.
            ''' </summary>
            Checksum

            ''' <summary>
            ''' Expecting Cr.
            ''' </summary>
            Cr

            ''' <summary>
            ''' Expecting Lf.
            ''' </summary>
            Lf

            ''' <summary>
            ''' Expecting Xon.
            ''' </summary>
            Xon
        End Enum

        ''' <summary>
        ''' A block alternates between Data and Crc: data until an escaped continuation byte, then
        ''' the fixed count of CRC bytes.
        ''' </summary>
        Private Enum BlockState
            ''' <summary>
            ''' Expecting block data.
            ''' </summary>
            Data

            ''' <summary>
            ''' Expecting block Crc data.
            ''' </summary>
            Crc
        End Enum
    End Class
End Namespace
