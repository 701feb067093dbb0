Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip.Compression.Streams

Namespace Targets
    ''' <summary>
    ''' Builds Display Commands for SshNet Displays
    ''' </summary>
    Public NotInheritable Class SshNetDisplayCommandBuilder

        ''' <summary>
        ''' First Header byte
        ''' </summary>
        Friend Const Header1 As Byte = &HDE
        ''' <summary>
        ''' Second Header byte
        ''' </summary>
        Friend Const Header2 As Byte = &HAD
        ''' <summary>
        ''' Third Header byte
        ''' </summary>
        Friend Const Header3 As Byte = &HBE
        ''' <summary>
        ''' Fourth Header byte
        ''' </summary>
        Friend Const Header4 As Byte = &HEF

        ''' <summary>
        ''' This is the maximum number of payload bytes per live data packet, and each packet adds
        ''' one flag byte in front of them.
        ''' </summary>
        Private Const ChunkSize As Integer = 200

        'Live data constants
        Private Const StartLine As Byte = &H20
        ''' <summary>
        ''' These flags and StartLine are OR'd with line numbers 1 to 18. Those numbers stay below
        ''' &amp;H20, so the flag and the line number share one byte without overlapping.
        ''' </summary>
        Private Const MidLine As Byte = &H40
        Private Const EndLine As Byte = &H60
        Private Const EndLineCompressed As Byte = &HA0

        Private Enum Command As Byte
            SendFile = &H2
            ReceiveFile = &H3
            GetCurrentParams = &H4
            GetIPInfo = &HA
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

        Private ReadOnly _address As Byte

        ''' <summary>
        ''' Initializes a new instance of the <see cref="SshNetDisplayCommandBuilder"/> class.
        ''' </summary>
        ''' <param name="address">The address.</param>
        ''' <exception cref="System.ArgumentOutOfRangeException">address;Address must be from 1 to 16.</exception>
        Public Sub New(address As Byte)
            If (address < 1) OrElse (address > 16) Then
                Throw New ArgumentOutOfRangeException("address", "Address must be from 1 to 16.")
            End If
            _address = address
        End Sub

        ''' <summary>
        ''' The next sequence number to be used with a packet.
        ''' </summary>
        ''' <remarks>The purpose of the sequence number is to allow the software to ignore
        ''' duplicate packets by comparing the current sequence number to the previous number
        ''' received.  This value is incremented with each send.</remarks>
        Private Shared _nextSequenceNumber As Integer

        Private Shared Function GetNextSequenceNumber() As Byte
            ' The counter is shared by every builder, so sequence numbers run across all
            ' instances. Only the low byte is sent, so 255 is followed by 0. Interlocked keeps
            ' concurrent sends from reading the same counter value.
            Return CByte(Threading.Interlocked.Increment(_nextSequenceNumber) And &HFF)
        End Function

        ''' <summary>
        ''' Gets a byte array containing a complete command
        ''' </summary>
        ''' <param name="cmd">The value of the command field</param>
        ''' <returns>Byte array to send to the display</returns>
        ''' <remarks></remarks>
        Private Function GetBytes(cmd As Command) As Byte()
            ' A command without data produces a 9-byte packet.
            Return GetBytes(cmd, CType(Nothing, Byte()))
        End Function

        ''' <summary>
        ''' Gets a byte array containing a complete command
        ''' </summary>
        ''' <param name="cmd">The value of the command field</param>
        ''' <param name="data">The data associate with the command</param>
        ''' <returns>Byte array to send to the display</returns>
        ''' <remarks></remarks>
        Private Function GetBytes(cmd As Command, data As String) As Byte()
            ' ASCII gives one byte per character, so strings over 550 characters are rejected, and
            ' non-ASCII characters are sent as '?'.
            Return GetBytes(cmd, System.Text.Encoding.ASCII.GetBytes(data))
        End Function

        ''' <summary>
        ''' Gets a byte array containing a complete command
        ''' </summary>
        ''' <param name="cmd">The value of the command field</param>
        ''' <param name="data">The data associate with the command</param>
        ''' <returns>Byte array to send to the display</returns>
        ''' <remarks></remarks>
        Private Function GetBytes(cmd As Command, data As Byte()) As Byte()
            ' The limit applies only to the payload, so the longest packet is 559 bytes.
            If (data IsNot Nothing) AndAlso (data.Length > 550) Then
                Throw New ArgumentException("Data is too long.", "data")
            End If

            ' The layout is 4 header bytes, 2 length bytes, sequence, command and data, followed
            ' by one final byte that this method does not set directly.
            Dim buffer As Byte() = New Byte(If(data IsNot Nothing, data.Length, 0) + 9 - 1) {}
            buffer(0) = Header1
            buffer(1) = Header2
            buffer(2) = Header3
            buffer(3) = Header4
            ' The length is little-endian and counts everything after the length field. With 10
            ' data bytes the buffer is 19 bytes long and the length is 13 (&H0D, &H00).
            buffer(4) = CByte((buffer.Length - 6) And &HFF) 'Number of bytes past the length field
            buffer(5) = CByte((buffer.Length - 6) >> 8)
            buffer(6) = GetNextSequenceNumber()
            buffer(7) = CByte(cmd)
            If data IsNot Nothing Then
                Array.Copy(data, 0, buffer, 8, data.Length)
            End If
            ' This must be called last, after every other byte is in place.
            ChecksumHelper.FillChecksum(buffer, ChecksumMode.Simple)
            Return buffer
        End Function

        Private Shared Sub FillBytes(value As Integer, buffer As Byte(), index As Integer)
            Array.Copy(BitConverter.GetBytes(value), 0, buffer, index, 4)
        End Sub

        ''' <summary>
        ''' Creates a SendFile command
        ''' </summary>
        ''' <returns></returns>
        Public Function SendFile(fileName As String) As CommandData
            Return New CommandData(GetBytes(Command.SendFile, fileName), 2200)
        End Function

        Public Function ReceiveFile(fileName As String) As CommandData
            Return New CommandData(GetBytes(Command.ReceiveFile, fileName), 2200)
        End Function

        Public Function GetCurrentParams() As Byte()
            Return GetBytes(Command.GetCurrentParams)
        End Function

        Public Function GetIPInfo() As Byte()
            Return GetBytes(Command.GetIPInfo)
        End Function

        Public Function GetIPInfoCmd() As CommandData
            Return New CommandData(GetBytes(Command.GetIPInfo), 1100)
        End Function

        Public Function RunProgram(fileName As String, args As String) As CommandData
            'The quotes are required in case the name contains spaces.
            Return New CommandData(GetBytes(Command.RunProgram, """" & fileName & """ " & args), 2200)
        End Function

        Public Function RequestStatus() As Byte()
            Return GetBytes(Command.RequestStatus)
        End Function

        Public Function FindFiles(sourceFileName As String, resultFileName As String, folders As IEnumerable(Of String)) As Byte()
            Dim contents As List(Of String) = New List(Of String)
            contents.Add(sourceFileName)
            contents.Add(resultFileName)
            ' Fields are separated by ';'. The order is source, result, then each folder with
            ' "*.*" appended.
            contents.AddRange(folders.Select(Function(f) System.IO.Path.Combine(f, "*.*")))
            Return GetBytes(Command.FindFiles, String.Join(";", contents))
        End Function

        Public Function CopyFiles(fileListFileName As String, destinationDirectory As String) As Byte()
            Return GetBytes(Command.CopyFileList, String.Join(";", fileListFileName, Path.Combine(destinationDirectory, "*.*")))
        End Function

        Public Function UnzipFile(fileName As String, destinationDirectory As String, restoreDirectories As Boolean) As Byte()
            Return GetBytes(Command.UnzipFile, String.Join(";", fileName, Path.Combine(destinationDirectory, "*.*"), If(restoreDirectories, "T", "F")))
        End Function

        Public Function DeleteDirectory(directory As String) As Byte()
            Return GetBytes(Command.DeleteDirectory, directory)
        End Function

        Public Function MoveDirectory(source As String, destination As String) As Byte()
            Return GetBytes(Command.MoveDirectory, String.Join(";", source, destination))
        End Function

        ''' <summary>
        ''' Creates a ResetStatus command
        ''' </summary>
        ''' <returns></returns>
        Public Function ResetStatus() As CommandData
            Return New CommandData(GetBytes(Command.ResetStatus), 1100)
        End Function

        ''' <summary>
        ''' Creates commands for writing to the live data portion of the display.
        ''' </summary>
        ''' <param name="lineNumber">Which line to write to.</param>
        ''' <param name="data">The data containing the new text to be displayed</param>
        ''' <returns>A list of commands needed to send all the data</returns>
        Public Function LiveData(lineNumber As Byte, data As String) As IEnumerable(Of Byte())
            If (lineNumber < 1) OrElse (lineNumber > 18) Then
                Throw New ArgumentOutOfRangeException("lineNumber", "Line number must be from 1 to 18.")
            End If

            If data Is Nothing Then
                Throw New ArgumentNullException("data")
            End If

            ' Below 205 characters, the whole line fits in one packet made of the line number byte
            ' followed by the text, at most 205 bytes in total.
            If data.Length < 205 Then
                ' If we can send this all as a single line, the format is different.
                Dim dataPacket(data.Length) As Byte
                dataPacket(0) = lineNumber
                ' Code page 1252 writes one byte per character, so the encoded text exactly fills
                ' the bytes after the line number.
                Array.Copy(System.Text.Encoding.GetEncoding(1252).GetBytes(data), 0, dataPacket, 1, dataPacket.Length - 1)
                'Compression is possible but requires an extra byte for each line in order to be beneficial.
                Return New Byte()() {GetBytes(Command.LiveData, dataPacket)}
            End If

            Dim buffer As Byte() = System.Text.Encoding.ASCII.GetBytes(data)
            ' From 500 characters on, the text is deflated. The last chunk's flag tells the
            ' display which form it received.
            If data.Length >= 500 Then
                Using ms As New MemoryStream()
                    Using defStream As New DeflaterOutputStream(ms)
                        defStream.Write(buffer, 0, buffer.Length)
                    End Using
                    ' This is read only after the deflater has been disposed, which writes out the
                    ' remaining compressed data. ToArray still returns the contents of a closed
                    ' MemoryStream.
                    buffer = ms.ToArray()
                End Using
            End If

            Dim result As New List(Of Byte())(buffer.Length \ ChunkSize + 1)
            Dim i As Integer
            Do While i < buffer.Length
                ' Each packet holds one flag byte plus up to 200 data bytes. A 450-byte buffer
                ' gives chunks of 200, 200 and 50 bytes, flagged StartLine, MidLine and EndLine.
                Dim packetData As Byte() = New Byte(Math.Min(buffer.Length - i, ChunkSize) + 1 - 1) {}
                If i = 0 AndAlso (i + ChunkSize) < buffer.Length Then
                    packetData(0) = lineNumber Or StartLine
                ElseIf (i + ChunkSize) >= buffer.Length Then
                    ' The end flag uses the same data.Length test that decided on compression.
                    packetData(0) = lineNumber Or If(data.Length < 500, EndLine, EndLineCompressed)
                Else
                    packetData(0) = lineNumber Or MidLine
                End If
                Array.Copy(buffer, i, packetData, 1, packetData.Length - 1)
                i += (packetData.Length - 1)
                result.Add(GetBytes(Command.LiveData, packetData))
            Loop
            Return result
        End Function
    End Class
End Namespace
