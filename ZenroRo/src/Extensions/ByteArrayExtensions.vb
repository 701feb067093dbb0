' Converts between byte arrays and text: space-separated hex strings in both directions, ASCII
' decoding, and writing strings into fixed-width ASCII fields that are zero-filled first. It also
' compares two arrays element by element.
Namespace Extensions
    Public Module ByteArrayExtensions
        <Runtime.CompilerServices.Extension> Public Function ToHexString(this As Byte()) As String
            Return ToHexString(this, " ")
        End Function

        ''' <summary>
        ''' Each byte becomes two upper-case hex digits, so {10, 255} gives 0A FF with the default
        ''' space separator.
        ''' </summary>
        <Runtime.CompilerServices.Extension> Public Function ToHexString(this As Byte(), separator As String) As String
            If this Is Nothing Then Throw New ArgumentNullException("this")
            Return String.Join(separator, Array.ConvertAll(Of Byte, String)(this, AddressOf BytesString))
        End Function

        Private Function BytesString(b As Byte) As String
            Return b.ToString("X2", Globalization.CultureInfo.InvariantCulture)
        End Function

        <Global.System.Runtime.CompilerServices.Extension> _
        Public Function GetHexBytes(this As String) As Byte()
            Return GetHexBytes(this, " "c)
        End Function

        ''' <summary>
        ''' Each token between separators is parsed as hex, so 0a FF gives {10, 255}. An empty
        ''' string or a doubled separator yields an empty token, which Byte.Parse rejects.
        ''' </summary>
        <Global.System.Runtime.CompilerServices.Extension> _
        Public Function GetHexBytes(this As String, separator As Char) As Byte()
            If this Is Nothing Then Throw New ArgumentNullException("this")
            Return Array.ConvertAll(Of String, Byte)(this.Split(separator), AddressOf GetBytes)
        End Function

        Private Function GetBytes(s As String) As Byte
            Return Byte.Parse(s, Globalization.NumberStyles.AllowHexSpecifier, Globalization.CultureInfo.InvariantCulture)
        End Function

        <Runtime.CompilerServices.Extension> Public Function ArrayEquals(left As Byte(), right As Byte()) As Boolean
            ' Two null arrays count as equal, while one null and one non-null array are unequal.
            If left Is Nothing Then Return right Is Nothing
            If right Is Nothing Then Return False

            If left.Length <> right.Length Then Return False

            For i As Integer = 0 To left.Length - 1
                If left(i) <> right(i) Then Return False
            Next i

            Return True
        End Function

        <Runtime.CompilerServices.Extension> Public Function GetString(this As Byte()) As String
            Return Text.Encoding.ASCII.GetString(this)
        End Function

        <Runtime.CompilerServices.Extension> Public Function GetString(this As Byte(), index As Integer, count As Integer) As String
            Return Text.Encoding.ASCII.GetString(this, index, count)
        End Function

        ''' <summary>
        ''' Writes s left-aligned into a field of count bytes at index, clipped to the end of the
        ''' array. The field is zeroed first, so a short string leaves trailing zero bytes and a
        ''' long one is cut from the right.
        ''' </summary>
        <Runtime.CompilerServices.Extension> Public Sub SetString(this As Byte(), index As Integer, count As Integer, s As String)
            Dim len As Integer = Math.Min(this.Length - index, count)
            Array.Clear(this, index, len)

            If String.IsNullOrEmpty(s) Then Return

            Text.Encoding.ASCII.GetBytes(s, 0, Math.Min(s.Length, len), this, index)
        End Sub

        ''' <summary>
        ''' The right-aligned counterpart of SetString: with count 5, abc gives 0 0 a b c, and
        ''' abcdefg keeps its last five bytes, cdefg.
        ''' </summary>
        <Runtime.CompilerServices.Extension> Public Sub SetStringRight(this As Byte(), index As Integer, count As Integer, s As String)
            Dim len As Integer = Math.Min(this.Length - index, count)
            Array.Clear(this, index, len)

            If String.IsNullOrEmpty(s) Then Return

            Dim bytes = System.Text.Encoding.ASCII.GetBytes(s)

            If bytes.Length = len Then
                Array.Copy(bytes, 0, this, index, len)
            ElseIf (bytes.Length > len) Then
                Array.Copy(bytes, bytes.Length - len, this, index, len)
            Else
                Array.Clear(this, index, len)
                Array.Copy(bytes, 0, this, index + len - bytes.Length, bytes.Length)
            End If
        End Sub
    End Module
End Namespace
