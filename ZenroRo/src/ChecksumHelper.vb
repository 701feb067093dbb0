''' <summary>
''' Checksums of the serial and display protocols, and the CRC-32 of task files. A checksum covers
''' every byte before the last; the last byte holds it.
''' </summary>
Public Module ChecksumHelper

    Private ReadOnly _crcTable As UInteger() = MakeCrcTable()

    Public Function MakeChecksum(ByVal data As IList(Of Byte), ByVal mode As ChecksumMode) As Integer
        Return MakeChecksum(Sum(data, data.Count), mode)
    End Function

    ''' <summary>Turns a sum of bytes into the checksum byte of the given mode.</summary>
    Public Function MakeChecksum(ByVal sum As Integer, ByVal mode As ChecksumMode) As Integer
        If mode = ChecksumMode.TwosComplement Then
            Return (-sum) And &HFF
        End If
        Return sum And &HFF
    End Function

    Public Sub FillChecksum(ByVal data As IList(Of Byte), ByVal mode As ChecksumMode)
        data(data.Count - 1) = CByte(MakeChecksum(Sum(data, data.Count - 1), mode))
    End Sub

    Public Function ValidateChecksum(ByVal data As IList(Of Byte), Optional ByVal mode As ChecksumMode = ChecksumMode.TwosComplement) As Boolean
        Return data.Count > 0 AndAlso MakeChecksum(Sum(data, data.Count - 1), mode) = data(data.Count - 1)
    End Function

    ''' <summary>The CRC-32 (IEEE 802.3) of the rest of the stream.</summary>
    Public Function CalculateCrc(ByVal stream As IO.Stream) As UInteger
        Dim crc = &HFFFFFFFFUI
        Dim buffer(4095) As Byte
        Dim read = stream.Read(buffer, 0, buffer.Length)
        Do While read > 0
            For i = 0 To read - 1
                crc = _crcTable(CInt((crc Xor buffer(i)) And &HFFUI)) Xor (crc >> 8)
            Next
            read = stream.Read(buffer, 0, buffer.Length)
        Loop
        Return crc Xor &HFFFFFFFFUI
    End Function

    Private Function Sum(ByVal data As IList(Of Byte), ByVal count As Integer) As Integer
        Dim result = 0
        For i = 0 To count - 1
            result += data(i)
        Next
        Return result
    End Function

    Private Function MakeCrcTable() As UInteger()
        Dim table(255) As UInteger
        For n = 0UI To 255UI
            Dim c = n
            For k = 0 To 7
                c = If((c And 1UI) <> 0, &HEDB88320UI Xor (c >> 1), c >> 1)
            Next
            table(CInt(n)) = c
        Next
        Return table
    End Function
End Module
