Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO
Imports System.IO.Ports
Imports System.Reactive.Disposables
Imports System.Reactive.Linq
Imports System.Text
Imports System.Threading
Imports ZenroRo.Serial
Imports ZenroRo.WellaVan.Transfer.Plugins.Default.Executors
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

Namespace ZModem
    ''' <summary>
    ''' A serial display transceiver that also moves files by ZModem: SendFiles takes the sender's
    ''' part, ReceiveFiles the receiver's. During a session the bytes from the port go through a
    ''' ZModemSerialReceiver, and each header or data subpacket it completes arrives here through
    ''' ProcessIncoming.
    ''' </summary>
    Friend MustInherit Class ZModemTransceiver
        Inherits Targets.SerialDisplayTransceiver

        Private Const ZPAD As Byte = &H2A
        Private Const ZDLE As Byte = ZdleStream.ZDLE
        Private Const XON As Byte = &H11
        ' Receiver capabilities, sent in ZF0 of ZRINIT.
        Private Const CANFDX As Byte = &H1
        Private Const CANOVIO As Byte = &H2
        Private Const CANFC32 As Byte = &H20
        Private Const ESCCTL As Byte = &H40
        ' Conversion option of ZFILE: binary.
        Private Const ZCBIN As Byte = 1
        Private Const SubpacketSize As Integer = 1024
        Private Const FrameTimeout As Integer = 10000
        Private Const MaxRetries As Integer = 10

        Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Target.ZModem")
        Private Shared ReadOnly _cancelSequence As Byte() = {24, 24, 24, 24, 24, 24, 24, 24, 24, 24, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8}
        Private Shared ReadOnly _epoch As New Date(1970, 1, 1)

        Private ReadOnly _frames As New BlockingCollection(Of Frame)()
        Private _zmodemReceiver As ZModemSerialReceiver
        Private _displayReceiver As ISerialReceiver
        Private _useCrc32 As Boolean
        Private _encoding As ZdleEncoding

        Protected Sub New(port As SerialPort)
            MyBase.New(port)
            ProgressBlockSize = SubpacketSize
            UseUtcFileTime = True
        End Sub

        ''' <summary>
        ''' Aborts a session: ten CAN (ZDLE) bytes, then ten backspaces.
        ''' </summary>
        Public Shared ReadOnly Property CancelSequence As Byte()
            Get
                Return _cancelSequence
            End Get
        End Property

        ''' <summary>
        ''' Opens the next session actively: as sender by typing "rz" before ZRQINIT, as receiver by
        ''' sending ZRINIT without waiting for the sender's ZRQINIT.
        ''' </summary>
        Public Property SendRz As Boolean

        ''' <summary>
        ''' Bytes moved between two progress reports.
        ''' </summary>
        Public Property ProgressBlockSize As Integer

        ''' <summary>
        ''' True to send and set file times in UTC; False to pass the local time as the file time.
        ''' </summary>
        Public Property UseUtcFileTime As Boolean

        ''' <summary>
        ''' Sends the files; each status reports how far the current file has gone.
        ''' </summary>
        Public Function SendFiles(files As IEnumerable(Of String), management As FileManagement) As IObservable(Of FileTransferStatus)
            If files Is Nothing Then Throw New ArgumentNullException("files")
            Dim fileList = files.ToList()
            Return Observable.Create(Of FileTransferStatus)(
                Function(observer As IObserver(Of FileTransferStatus))
                    Dim cancel As New CancellationDisposable()
                    Global.System.Threading.Tasks.Task.Factory.StartNew(Sub() RunSession(Sub(token) Send(fileList, management, observer, token), cancel.Token, AddressOf observer.OnError, AddressOf observer.OnCompleted),
                                                Global.System.Threading.Tasks.TaskCreationOptions.LongRunning)
                    Return cancel
                End Function)
        End Function

        ''' <summary>
        ''' Receives files into the directory; the result is the name of each file received.
        ''' </summary>
        Public Function ReceiveFiles(directory As String) As IProgressObservable(Of FileTransferStatus, String)
            If directory Is Nothing Then Throw New ArgumentNullException("directory")
            Return ProgressObservable.Create(Of FileTransferStatus, String)(
                Function(observer As IProgressObserver(Of FileTransferStatus, String))
                    Dim cancel As New CancellationDisposable()
                    Global.System.Threading.Tasks.Task.Factory.StartNew(Sub() RunSession(Sub(token) Receive(directory, observer, token), cancel.Token, AddressOf observer.OnError, AddressOf observer.OnCompleted),
                                                Global.System.Threading.Tasks.TaskCreationOptions.LongRunning)
                    Return cancel
                End Function)
        End Function

        Protected Overrides Sub ProcessIncoming(response As Byte())
            Dim receiver = _zmodemReceiver
            If receiver Is Nothing Then
                MyBase.ProcessIncoming(response)
                Return
            End If

            If response Is _cancelSequence Then
                _frames.Add(Frame.Cancel)
            ElseIf receiver.IsBlockMode Then
                ' Data, the continuation byte, then its CRC.
                Dim crc32 = receiver.IsBlockCrc32
                Dim length = response.Length - If(crc32, 4, 2) - 1
                Dim crc = If(crc32, CrcCalculator.Crc32(), CrcCalculator.Crc16())
                For i = 0 To length
                    crc.Accumulate(response(i))
                Next
                Dim expected = If(crc32, BitConverter.ToUInt32(response, length + 1), (CUInt(response(length + 1)) << 8) Or response(length + 2))
                Dim continuation = CType(response(length), BlockContinuation)
                Dim valid = crc.CurrentValue = expected
                ' A header follows the last subpacket of a frame, and the search for one starts
                ' again after a bad subpacket.
                If Not valid OrElse continuation = BlockContinuation.EndOfFrame OrElse continuation = BlockContinuation.WaitAck Then
                    receiver.IsBlockMode = False
                End If
                Dim data(length - 1) As Byte
                Array.Copy(response, data, length)
                _frames.Add(New Frame(data, continuation, valid))
            Else
                Dim command = CType(response(0), Command)
                ' These headers are followed by a data subpacket.
                If command = Command.FileHeader OrElse command = Command.FileData OrElse command = Command.SendInitialization Then
                    receiver.IsBlockMode = True
                End If
                _trace.TraceEvent(TraceEventType.Verbose, 0, "Received {0}", command)
                _frames.Add(New Frame(command, response.Skip(1).ToArray()))
            End If
        End Sub

#Region "Session"

        Private Sub RunSession(body As Action(Of CancellationToken), cancel As CancellationToken, onError As Action(Of Exception), onCompleted As Action)
            Try
                BeginSession()
                Try
                    body(cancel)
                Catch ex As Exception
                    ' A session broken off on this side is broken off at the peer too.
                    If Not TypeOf ex Is ZModemCancelException Then WriteData(_cancelSequence)
                    Throw
                Finally
                    EndSession()
                End Try
            Catch ex As Exception
                _trace.TraceEvent(TraceEventType.Warning, 0, "ZModem session failed: {0}", ex.Message)
                onError(ex)
                Return
            End Try
            onCompleted()
        End Sub

        Private Sub BeginSession()
            Dim stale As Frame = Nothing
            While _frames.TryTake(stale)
            End While
            _displayReceiver = Receiver
            _zmodemReceiver = New ZModemSerialReceiver()
            Receiver = _zmodemReceiver
        End Sub

        Private Sub EndSession()
            _zmodemReceiver = Nothing
            Receiver = _displayReceiver
            If Receiver IsNot Nothing Then Receiver.Reset()
        End Sub

        Private Sub Send(files As IList(Of String), management As FileManagement, observer As IObserver(Of FileTransferStatus), cancel As CancellationToken)
            If SendRz Then Write(Encoding.ASCII.GetBytes("rz" & vbCr))
            Dim init = Exchange(Sub() SendHexHeader(Command.RequestInitialization, Flags(0)), cancel, Command.ReceiveInitialization)
            Dim capabilities = init.Data(3)
            _useCrc32 = (capabilities And CANFC32) <> 0
            _encoding = If((capabilities And ESCCTL) <> 0, ZdleEncoding.AllControlCharacters, ZdleEncoding.Standard)

            For Each fileName In files
                SendFile(fileName, management, (capabilities And CANOVIO) <> 0, observer, cancel)
            Next

            Exchange(Sub() SendHexHeader(Command.FinishSession, Flags(0)), cancel, Command.FinishSession)
            ' "Over and out".
            Write(Encoding.ASCII.GetBytes("OO"))
        End Sub

        Private Sub SendFile(fileName As String, management As FileManagement, streaming As Boolean, observer As IObserver(Of FileTransferStatus), cancel As CancellationToken)
            Dim info As New FileInfo(fileName)
            Dim modified = If(UseUtcFileTime, info.LastWriteTimeUtc, info.LastWriteTime)
            ' Name, NUL, then length, modification time and mode (both octal), NUL.
            Dim description = Encoding.ASCII.GetBytes(String.Format(CultureInfo.InvariantCulture, "{0}{1}{2} {3} 100644 0{1}",
                                                                    info.Name, ChrW(0), info.Length, Convert.ToString(CLng((modified - _epoch).TotalSeconds), 8)))
            Dim response = Exchange(Sub()
                                        SendBinaryHeader(Command.FileHeader, Flags(ZCBIN, management))
                                        SendSubpacket(description, description.Length, BlockContinuation.WaitAck)
                                    End Sub, cancel, Command.FilePosition, Command.SkipFile, Command.FileCrc)
            While response.Command = Command.FileCrc
                ' The receiver compares CRCs before it takes the file.
                Dim crc As UInteger
                Using stream = File.OpenRead(fileName)
                    crc = ChecksumHelper.CalculateCrc(stream)
                End Using
                response = Exchange(Sub() SendHexHeader(Command.FileCrc, BitConverter.GetBytes(crc)), cancel, Command.FilePosition, Command.SkipFile, Command.FileCrc)
            End While
            If response.Command = Command.SkipFile Then Return

            Dim start = Date.Now
            Dim position As Long = response.Position
            Dim buffer(SubpacketSize - 1) As Byte
            Using stream As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                Do
                    stream.Position = position
                    SendBinaryHeader(Command.FileData, Flags(position))
                    Dim reportAt = position + ProgressBlockSize
                    Dim restartAt As Long = -1
                    Dim atEnd As Boolean
                    Do
                        cancel.ThrowIfCancellationRequested()
                        Dim count = stream.Read(buffer, 0, buffer.Length)
                        position += count
                        atEnd = position >= stream.Length
                        SendSubpacket(buffer, count, If(atEnd, BlockContinuation.EndOfFrame, If(streaming, BlockContinuation.[Continue], BlockContinuation.WaitAck)))
                        If stream.Length > 0 AndAlso (atEnd OrElse position >= reportAt) Then
                            observer.OnNext(New FileTransferStatus(fileName, position, stream.Length, start))
                            reportAt = position + ProgressBlockSize
                        End If
                        ' A receiver that cannot overlap I/O acknowledges every subpacket; any
                        ' receiver may ask to go back with ZRPOS.
                        Dim reply As Frame = Nothing
                        If Not streaming AndAlso Not atEnd Then
                            Do
                                reply = ReadFrame(cancel)
                            Loop Until Not reply.IsBlock AndAlso (reply.Command = Command.Acknowledge OrElse reply.Command = Command.FilePosition)
                        ElseIf _frames.TryTake(reply) AndAlso reply.IsCancel Then
                            Throw New ZModemCancelException()
                        End If
                        If reply IsNot Nothing AndAlso Not reply.IsBlock AndAlso reply.Command = Command.FilePosition Then
                            restartAt = reply.Position
                            Exit Do
                        End If
                    Loop Until atEnd

                    If restartAt >= 0 Then
                        position = restartAt
                    Else
                        ' ZEOF is answered by ZRINIT, or by ZRPOS to send again from there.
                        response = Exchange(Sub() SendBinaryHeader(Command.EndOfFile, Flags(position)), cancel, Command.ReceiveInitialization, Command.FilePosition)
                        If response.Command = Command.ReceiveInitialization Then Exit Do
                        position = response.Position
                    End If
                Loop
            End Using
        End Sub

        Private Sub Receive(directory As String, observer As IProgressObserver(Of FileTransferStatus, String), cancel As CancellationToken)
            Dim init = Flags(CANFDX Or CANOVIO Or CANFC32)
            If SendRz Then SendHexHeader(Command.ReceiveInitialization, init)

            Dim output As FileStream = Nothing
            Dim fileName As String = Nothing
            Dim length As Long
            Dim modified As Long = -1
            Dim start As Date
            Dim position As Long
            Dim accepting As Boolean
            Dim retries = 0
            Try
                Do
                    Dim frame As Frame
                    Try
                        frame = ReadFrame(cancel)
                        retries = 0
                    Catch ex As TimeoutException When retries < MaxRetries
                        retries += 1
                        ' Ask again for the session, or for the data from where the file stands.
                        If output Is Nothing Then
                            SendHexHeader(Command.ReceiveInitialization, init)
                        Else
                            SendHexHeader(Command.FilePosition, Flags(position))
                        End If
                        Continue Do
                    End Try

                    If frame.IsBlock Then
                        If output Is Nothing OrElse Not accepting Then Continue Do
                        If Not frame.IsValid Then
                            accepting = False
                            SendHexHeader(Command.FilePosition, Flags(position))
                            Continue Do
                        End If
                        output.Write(frame.Data, 0, frame.Data.Length)
                        position += frame.Data.Length
                        If length > 0 Then observer.OnProgress(New FileTransferStatus(fileName, position, length, start))
                        If frame.Continuation = BlockContinuation.ContinueAck OrElse frame.Continuation = BlockContinuation.WaitAck Then
                            SendHexHeader(Command.Acknowledge, Flags(position))
                        End If
                        Continue Do
                    End If

                    Select Case frame.Command
                        Case Command.RequestInitialization
                            SendHexHeader(Command.ReceiveInitialization, init)
                        Case Command.SendInitialization
                            ' The attention string that follows is not used.
                            ReadFrame(cancel)
                            SendHexHeader(Command.Acknowledge, Flags(0))
                        Case Command.FileHeader
                            Dim block = ReadFrame(cancel)
                            If Not block.IsBlock OrElse Not block.IsValid Then
                                SendHexHeader(Command.BadPacket, Flags(0))
                                Continue Do
                            End If
                            Dim parts = Encoding.ASCII.GetString(block.Data).Split(ChrW(0))
                            Dim fields = If(parts.Length > 1, parts(1), String.Empty).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                            length = If(fields.Length > 0, Long.Parse(fields(0), CultureInfo.InvariantCulture), 0)
                            modified = If(fields.Length > 1, Convert.ToInt64(fields(1), 8), -1)
                            If output IsNot Nothing Then output.Dispose()
                            fileName = Path.Combine(directory, Path.GetFileName(parts(0)))
                            output = New FileStream(fileName, FileMode.Create, FileAccess.Write)
                            position = 0
                            start = Date.Now
                            SendHexHeader(Command.FilePosition, Flags(0))
                        Case Command.FileData
                            accepting = output IsNot Nothing AndAlso frame.Position = position
                            ' Data from elsewhere in the file is asked for again from here.
                            If output IsNot Nothing AndAlso Not accepting Then SendHexHeader(Command.FilePosition, Flags(position))
                        Case Command.EndOfFile
                            If output IsNot Nothing AndAlso frame.Position = position Then
                                output.Dispose()
                                output = Nothing
                                If modified >= 0 Then
                                    If UseUtcFileTime Then
                                        File.SetLastWriteTimeUtc(fileName, _epoch.AddSeconds(modified))
                                    Else
                                        File.SetLastWriteTime(fileName, _epoch.AddSeconds(modified))
                                    End If
                                End If
                                observer.OnResult(Path.GetFileName(fileName))
                                SendHexHeader(Command.ReceiveInitialization, init)
                            End If
                        Case Command.FinishSession
                            SendHexHeader(Command.FinishSession, Flags(0))
                            Exit Do
                        Case Command.Abort, Command.Cancel
                            Throw New ZModemCancelException()
                    End Select
                Loop
            Finally
                If output IsNot Nothing Then output.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Sends until one of the expected headers comes back; after each time-out the sending is
        ''' repeated.
        ''' </summary>
        Private Function Exchange(send As Action, cancel As CancellationToken, ParamArray expected As Command()) As Frame
            For attempt = 1 To MaxRetries
                send()
                Try
                    Do
                        Dim reply = ReadFrame(cancel)
                        If Not reply.IsBlock AndAlso expected.Contains(reply.Command) Then Return reply
                    Loop
                Catch ex As TimeoutException
                End Try
            Next
            Throw New TimeoutException("The ZModem peer did not answer.")
        End Function

        Private Function ReadFrame(cancel As CancellationToken) As Frame
            Dim result As Frame = Nothing
            If Not _frames.TryTake(result, FrameTimeout, cancel) Then Throw New TimeoutException("The ZModem peer did not answer.")
            If result.IsCancel Then Throw New ZModemCancelException()
            Return result
        End Function

#End Region

#Region "Output"

        Private Sub Write(data As Byte())
            If Not WriteData(data) Then Throw New IOException("The serial port is closed.")
        End Sub

        ''' <summary>
        ''' Header data for a position, least significant byte first.
        ''' </summary>
        Private Shared Function Flags(position As Long) As Byte()
            Return BitConverter.GetBytes(CInt(position))
        End Function

        ''' <summary>
        ''' Header data for flags: ZF0 is the last of the four bytes, ZF1 the one before.
        ''' </summary>
        Private Shared Function Flags(zf0 As Byte, Optional zf1 As Byte = 0) As Byte()
            Return {0, 0, zf1, zf0}
        End Function

        Private Sub SendHexHeader(command As Command, data As Byte())
            Dim crc = CrcCalculator.Crc16()
            crc.Accumulate(CByte(command))
            crc.Accumulate(data, 0, 4)
            Dim value = crc.CurrentValue
            Dim text As New StringBuilder()
            For Each b In New Byte() {CByte(command), data(0), data(1), data(2), data(3), CByte(value >> 8), CByte(value And &HFFUI)}
                text.Append(b.ToString("x2", CultureInfo.InvariantCulture))
            Next
            Dim packet As New List(Of Byte) From {ZPAD, ZPAD, ZDLE, CByte(AscW("B"c))}
            packet.AddRange(Encoding.ASCII.GetBytes(text.ToString()))
            packet.Add(&HD)
            packet.Add(&H8A)
            ' Only ZACK and ZFIN go without the closing XON.
            If command <> Command.Acknowledge AndAlso command <> Command.FinishSession Then packet.Add(XON)
            Write(packet.ToArray())
        End Sub

        Private Sub SendBinaryHeader(command As Command, data As Byte())
            Dim content As New List(Of Byte) From {CByte(command)}
            content.AddRange(data)
            Dim crc = If(_useCrc32, CrcCalculator.Crc32(), CrcCalculator.Crc16())
            crc.Accumulate(content.ToArray(), 0, content.Count)
            content.AddRange(CrcBytes(crc))
            Using buffer As New MemoryStream()
                buffer.Write({ZPAD, ZDLE, If(_useCrc32, CByte(AscW("C"c)), CByte(AscW("A"c)))}, 0, 3)
                Using encoder As New ZdleEncodingStream(buffer, _encoding, False)
                    encoder.Write(content.ToArray(), 0, content.Count)
                End Using
                Write(buffer.ToArray())
            End Using
        End Sub

        Private Sub SendSubpacket(data As Byte(), count As Integer, continuation As BlockContinuation)
            Dim crc = If(_useCrc32, CrcCalculator.Crc32(), CrcCalculator.Crc16())
            For i = 0 To count - 1
                crc.Accumulate(data(i))
            Next
            crc.Accumulate(CByte(continuation))
            Using buffer As New MemoryStream()
                Using encoder As New ZdleEncodingStream(buffer, _encoding, False)
                    If count > 0 Then encoder.Write(data, 0, count)
                    buffer.WriteByte(ZDLE)
                    buffer.WriteByte(continuation)
                    Dim crcBytes = Me.CrcBytes(crc)
                    encoder.Write(crcBytes, 0, crcBytes.Length)
                End Using
                Write(buffer.ToArray())
            End Using
        End Sub

        ''' <summary>
        ''' CRC-32 goes least significant byte first, CRC-16 most significant first.
        ''' </summary>
        Private Function CrcBytes(crc As CrcCalculator) As Byte()
            Dim value = crc.CurrentValue
            If _useCrc32 Then Return BitConverter.GetBytes(value)
            Return {CByte(value >> 8), CByte(value And &HFFUI)}
        End Function

#End Region

        ''' <summary>
        ''' A header, a data subpacket or the peer's cancel, as the receiver completed it.
        ''' </summary>
        Private NotInheritable Class Frame
            Public Shared ReadOnly Cancel As New Frame()

            Public ReadOnly IsCancel As Boolean
            Public ReadOnly IsBlock As Boolean
            Public ReadOnly Command As Command
            Public ReadOnly Data As Byte()
            Public ReadOnly Continuation As BlockContinuation
            Public ReadOnly IsValid As Boolean

            Private Sub New()
                IsCancel = True
            End Sub

            Public Sub New(command As Command, data As Byte())
                Me.Command = command
                Me.Data = data
            End Sub

            Public Sub New(data As Byte(), continuation As BlockContinuation, valid As Boolean)
                IsBlock = True
                Me.Data = data
                Me.Continuation = continuation
                IsValid = valid
            End Sub

            Public ReadOnly Property Position As Long
                Get
                    Return BitConverter.ToUInt32(Data, 0)
                End Get
            End Property
        End Class
    End Class
End Namespace
