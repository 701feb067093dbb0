' Builds and checks framed serial commands for addressed display boards.
' SerialDisplayCommandBuilder packs each command as header, address, length, sequence number,
' command code and payload, then passes the frame to ChecksumHelper. Its methods return the frame
' bytes, and some wrap them in CommandData with an extra number. SerialDisplayTransceiver is a
' base for concrete transceivers and decides whether a received frame answers the frame that was
' sent. It routes five-byte bank frames and all other frames to separate checks, and both checks
' require byte 3 of the sent frame to come back unchanged.
Imports System.IO
Imports ZenroRo.Extensions.ByteArrayExtensions
Imports System.IO.Compression

Namespace Targets

Public MustInherit Class SerialDisplayTransceiver
    Inherits StayOpenTransceiver

    Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Target")
    Private _allowInvalidChannel As Boolean

    ''' <summary>
    ''' Hands the port to the base with True and installs a BankBoardReceiver. Each command gets ten
    ''' tries unless OperationMaxTries changes it.
    ''' </summary>
    Protected Sub New(port As IO.Ports.SerialPort)
        MyBase.New(port, True)
        Receiver = New BankBoardReceiver()
        MaxTries = 10
    End Sub

    ''' <summary>
    ''' When True, a bank's invalid-channel answer counts as a match and InvalidChannelException is
    ''' not raised.
    ''' </summary>
    Public Property AllowInvalidChannel() As Boolean
        Get
            Return _allowInvalidChannel
        End Get
        Set(ByVal value As Boolean)
            _allowInvalidChannel = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the base Timeout and MaxTries so callers can tune them without subclassing.
    ''' </summary>
    Public Property OperationTimeout As Integer
        Get
            Return Timeout
        End Get
        Set(ByVal value As Integer)
            Timeout = value
        End Set
    End Property

    Public Property OperationMaxTries As Integer
        Get
            Return MaxTries
        End Get
        Set(ByVal value As Integer)
            MaxTries = value
        End Set
    End Property

    ''' <summary>
    ''' A pair goes to the bank check only when command and response are both five bytes long with 5
    ''' in their third byte. Every other pair is judged by the overridable display check.
    ''' </summary>
    Protected Overrides Function CheckResponse(command As Byte(), response As Byte()) As Boolean
        If command(2) = 5 AndAlso command.Length = 5 AndAlso response(2) = 5 AndAlso response.Length = 5 Then
            Return CheckBankResponse(command, response)
        End If
        Return CheckDisplayResponse(command, response)
    End Function

    ''' <summary>
    ''' Frames that match no pending command arrive here and are only logged as a hex warning.
    ''' </summary>
    Protected Overrides Sub ProcessIncoming(response() As Byte)
        _trace.TraceEvent(TraceEventType.Warning, 0, "Unexpected SerialDisplayTransceiver data received: " & response.ToHexString())
    End Sub

    Private Function CheckBankResponse(command As Byte(), response As Byte()) As Boolean
        ' Byte 3 must be echoed unchanged, otherwise the reply belongs to a different command.
        If command(3) <> response(3) Then
            Return False
        End If
        ' Command &H10 answered by &HF1 marks a rejected channel. Byte 3 packs two zero-based
        ' numbers, the bits from 3 upward and the low three bits. &H0B gives 1+1 and 3+1, which is
        ' 2 and 4.
        If command(1) = &H10 AndAlso response(1) = &HF1 Then
            If AllowInvalidChannel Then Return True
            Throw New InvalidChannelException((command(3) >> 3) + 1, (command(3) And &H7) + 1)
        End If
        'strange hack but checksum of command headers and responses are not compatible (?)
        Return command(1) + 1 = response(1)
    End Function

    ''' <summary>
    ''' A display reply matches when byte 1 is zero, byte 3 is echoed, byte 4 is &amp;H12 and byte 5
    ''' repeats the command code sent in byte 4.
    ''' </summary>
    Protected Overridable Function CheckDisplayResponse(command As Byte(), response As Byte()) As Boolean
        If response(1) <> 0 OrElse command(3) <> response(3) Then
            Return False
        End If
        If response(4) <> &H12 OrElse response(5) <> command(4) Then
            Return False
        End If
        ' A status byte of 4 marks failure. The ASCII message runs from byte 7 up to but not
        ' including the last byte, so a 12-byte reply yields 4 characters.
        If response(6) = &H4 Then
            Throw New SerialCommandFailedException(response(5), Text.Encoding.ASCII.GetString(response, 7, response.Length - 8))
        End If
        Return True
    End Function
End Class

Public NotInheritable Class SerialDisplayCommandBuilder
    Friend Const Header As Byte = &H91
    Private Const ChunkSize As Integer = 200
    Private Const StartLine As Byte = 32
    Private Const MidLine As Byte = 64
    Private Const EndLine As Byte = 96
    Private Const EndLineCompressed As Byte = 160
    ''' <summary>
    ''' Shared by every builder, so the counter advances across all addresses in the process. Only
    ''' its low byte is sent.
    ''' </summary>
    Private Shared _nextSequenceNumber As Integer
    Private ReadOnly _address As Byte

    Public Sub New(address As Byte)
        If address < 1 OrElse address > 16 Then
            Throw New ArgumentOutOfRangeException("address", "Address must be from 1 to 16.")
        End If
        _address = address
    End Sub

    Private Shared Function GetNextSequenceNumber() As Byte
        ' Interlocked keeps concurrent callers from getting the same value. The &HFF mask still
        ' yields the low byte after the counter wraps past Integer.MaxValue into negatives.
        Return CByte(Threading.Interlocked.Increment(_nextSequenceNumber) And &HFF)
    End Function

    Private Enum Command As Byte
        SendFile = &H2
        ReceiveFile = &H3
        GetCurrentParams = &H4
        RunProgram = &H5
        RequestStatus = &H11
        FindFiles = &H15
        CopyFileList = &H16
        UnzipFile = &H17
        DeleteDirectory = &H18
        MoveDirectory = &H19
        ResetStatus = &H1A
        LiveData = &H1B
    End Enum

    Private Function GetBytes(commandCode As Command) As Byte()
        Return GetBytes(commandCode, CType(Nothing, Byte()))
    End Function

    Private Function GetBytes(commandCode As Command, data As String) As Byte()
        Return GetBytes(commandCode, Text.Encoding.ASCII.GetBytes(data))
    End Function

    Private Function GetBytes(commandCode As Command, data As Byte()) As Byte()
        ' A 250-byte payload gives the largest frame, 256 bytes, and its length byte of 253 still
        ' fits in a Byte.
        If Not data Is Nothing AndAlso data.Length > 250 Then
            Throw New ArgumentException("Data is too long.", "data")
        End If
        ' Six framing bytes surround the payload: header, address, length, sequence and command
        ' before it, and one byte after it. A 10-byte payload gives a 16-byte frame with length
        ' byte 13.
        Dim result As Byte() = New Byte((If(data IsNot Nothing, data.Length, 0) + 6) - 1) {}
        result(0) = Header
        result(1) = _address
        result(2) = CByte(result.Length - 3)
        result(3) = GetNextSequenceNumber()
        ' &H7C is never sent as a sequence number. One further increment replaces it.
        If result(3) = &H7C Then
            result(3) = GetNextSequenceNumber()
        End If
        result(4) = commandCode
        If data IsNot Nothing Then
            Array.Copy(data, 0, result, 5, data.Length)
        End If
        ChecksumHelper.FillChecksum(result, ChecksumMode.Standard)
        Return result
    End Function

    Public Function SendFile(fileName As String) As CommandData
        Return New CommandData(GetBytes(Command.SendFile, fileName), 2200)
    End Function

    Public Function ReceiveFile(fileName As String) As CommandData
        Return New CommandData(GetBytes(Command.ReceiveFile, fileName), 2200)
    End Function

    Public Function GetCurrentParams() As Byte()
        Return GetBytes(Command.GetCurrentParams)
    End Function

    Public Function RunProgram(fileName As String, args As String) As CommandData
        ' The file name is wrapped in double quotes so a path with spaces stays one argument, and
        ' args follow after a single space.
        Return New CommandData(GetBytes(Command.RunProgram, """" & fileName & """ " & args), 2200)
    End Function

    Public Function RequestStatus() As Byte()
        Return GetBytes(Command.RequestStatus)
    End Function

    Public Function FindFiles(sourceFileName As String, resultFileName As String, folders As IEnumerable(Of String)) As Byte()
        Dim files As New List(Of String)()
        files.Add(sourceFileName)
        files.Add(resultFileName)
        ' The payload becomes source;result;folder\*.* for each folder, joined with semicolons.
        files.AddRange(folders.Select(Function(f) Path.Combine(f, "*.*")))
        Return GetBytes(Command.FindFiles, String.Join(";", files))
    End Function

    Public Function CopyFiles(fileListFileName As String, destinationDirectory As String) As Byte()
        Return GetBytes(Command.CopyFileList, String.Join(";", fileListFileName, Path.Combine(destinationDirectory, "*.*")))
    End Function

    Public Function UnzipFile(fileName As String, destinationDirectory As String, restoreDirectories As Boolean) As Byte()
        ' The trailing T or F carries restoreDirectories to the board.
        Return GetBytes(Command.UnzipFile, String.Join(";", fileName, Path.Combine(destinationDirectory, "*.*"), If(restoreDirectories, "T", "F")))
    End Function

    Public Function DeleteDirectory(directory As String) As Byte()
        Return GetBytes(Command.DeleteDirectory, directory)
    End Function

    Public Function MoveDirectory(source As String, destination As String) As Byte()
        Return GetBytes(Command.MoveDirectory, String.Join(";", source, destination))
    End Function

    Public Function ResetStatus() As CommandData
        Return New CommandData(GetBytes(Command.ResetStatus), 1100)
    End Function

    Public Function LiveData(lineNumber As Byte, data As String) As IEnumerable(Of Byte())
        Dim writeData As Byte()
        If lineNumber < 1 OrElse lineNumber > 18 Then
            Throw New ArgumentOutOfRangeException("lineNumber", "Line number must be from 1 to 18.")
        End If
        If data Is Nothing Then
            Throw New ArgumentNullException("data")
        End If
        ' Texts under 205 characters go as one uncompressed frame of one line byte plus the text,
        ' at most 205 bytes. Code page 1252 encodes one byte per character, so the array length
        ' matches the encoded bytes.
        If data.Length < 205 Then
            writeData = New Byte(data.Length) {}
            writeData(0) = lineNumber
            Array.Copy(Text.Encoding.GetEncoding(1252).GetBytes(data), 0, writeData, 1, writeData.Length - 1)
            Return {GetBytes(Command.LiveData, writeData)}
        Else
            ' Longer texts use ASCII, so characters outside it are sent as question marks. Texts
            ' of 500 characters or more are deflated first.
            writeData = Text.Encoding.ASCII.GetBytes(data)
            'compress data if text is 500 chars or longer
            'normally you want to compress small amounts of data but this seems to be most stable ...
            If data.Length >= 500 Then
                Using stream = New MemoryStream()
                    Using deflate = New ICSharpCode.SharpZipLib.Zip.Compression.Streams.DeflaterOutputStream(stream)
                        deflate.Write(writeData, 0, writeData.Length)
                    End Using
                    ' ToArray is read after the deflater is disposed so its final output is in the
                    ' stream. A MemoryStream still returns its bytes once closed.
                    writeData = stream.ToArray()
                End Using
            End If
            Dim packets As New List(Of Byte())(writeData.Length \ ChunkSize + 1)
            Dim pos As Integer = 0
            While pos < writeData.Length
                ' Each packet holds one flag byte plus up to 200 payload bytes. A 450-byte payload
                ' gives 200 bytes with the start flag, 200 with the middle flag and 50 with the
                ' end flag, because 400 + 200 reaches 450.
                Dim packetData As Byte() = New Byte(Math.Min((writeData.Length - pos), ChunkSize)) {}
                If pos = 0 AndAlso pos + ChunkSize < writeData.Length Then
                    ' Line numbers 1 to 18 fit in the low five bits, so the start, middle and end
                    ' flags can be Or-ed in. A payload of 200 bytes or fewer goes as a single
                    ' end packet, which tells the board whether to inflate.
                    packetData(0) = lineNumber Or StartLine
                ElseIf pos + ChunkSize >= writeData.Length Then
                    ' Reuses the 500-character test from the compression step, so the end flag
                    ' always agrees with whether writeData was deflated.
                    packetData(0) = lineNumber Or (If(data.Length < 500, EndLine, EndLineCompressed))
                Else
                    packetData(0) = lineNumber Or MidLine
                End If
                Array.Copy(writeData, pos, packetData, 1, (packetData.Length - 1))
                pos = pos + (packetData.Length - 1)
                ' Each packet gets its own sequence number through GetBytes.
                packets.Add(GetBytes(Command.LiveData, packetData))
            End While
            Return packets
        End If
    End Function
End Class

End Namespace
