' Logs serial traffic through FileLogger.WriteLine, one line per chunk: RX or TX, the byte count,
' a timestamp, then the bytes. WriteAscii chooses how the bytes are rendered. With it set, bytes
' 41 0D appear as "A[0D]": printable ASCII as characters, everything else as bracketed hex.
' Without it they appear as space-separated hex, "41 0D".
Imports System.Globalization
Imports System.Text

Namespace Logging.File
    Public Class SerialDataLogger
        Inherits FileLogger
        Implements ISerialDataLogger

        Public Sub New(ByVal fileName As String)
            MyBase.New(fileName)
        End Sub

        Private Function ConvertByte(input As Byte) As String
            If input >= &H20 AndAlso input <= &H7E Then ' Is this a printable ASCII char?
                Return Convert.ToChar(input)
            End If

            Return String.Format(CultureInfo.InvariantCulture, "[{0:X2}]", input)
        End Function

        Public Property WriteAscii As Boolean Implements ISerialDataLogger.WriteAscii

        Public Sub WriteData(data() As Byte, received As Boolean) Implements ISerialDataLogger.WriteData
            ' Null or empty data writes no line at all.
            If data Is Nothing OrElse data.Length = 0 Then Return


            Dim sb As New StringBuilder()
            sb.Append(If(received, "RX", "TX"))
            sb.AppendFormat(" {0} bytes at {1}: ", data.Length, GetTimeString())

            Dim separator As String
            Dim converter As Converter(Of Byte, String)

            If WriteAscii Then
                separator = ""
                converter = AddressOf ConvertByte
            Else
                separator = " "
                converter = Function(b) b.ToString("X2", CultureInfo.InvariantCulture)
            End If

            sb.Append(String.Join(separator, Array.ConvertAll(Of Byte, String)(data, converter)))
            WriteLine(sb.ToString())
        End Sub

    End Class
End Namespace
