' String helpers for enum parsing, ASCII encoding and fixed-width padding or truncation.
Namespace Extensions
    Public Module StringExtensions
        <Runtime.CompilerServices.Extension> _
        Public Function ToEnum(Of T)(this As String) As T
            ' Parsing ignores case, so red and RED resolve to the same member.
            Return CType([Enum].Parse(GetType(T), this, True), T)
        End Function

        <Runtime.CompilerServices.Extension> _
        Public Function GetAsciiBytes(this As String) As Byte()
            Return System.Text.Encoding.ASCII.GetBytes(this)
        End Function

        <Runtime.CompilerServices.Extension> Public Sub FillAsciiBytes(this As String, target As Byte(), targetIndex As Integer)
            Dim bytes As Byte() = GetAsciiBytes(this)
            ' Copies only what fits between targetIndex and the end of target, and leaves later
            ' bytes untouched.
            Array.Copy(bytes, 0, target, targetIndex, Math.Min(bytes.Length, target.Length - targetIndex))
        End Sub

        ''' <summary>
        ''' Pads on the left but truncates from the right: with width 5 and 0, abc gives 00abc and
        ''' abcdefg gives abcde. EnsureLengthRight keeps the leading characters in the same way.
        ''' </summary>
        <Runtime.CompilerServices.Extension> Public Function EnsureLengthLeft(this As String, totalWidth As Integer, paddingChar As Char) As String
            Return this.PadLeft(totalWidth, paddingChar).Substring(0, totalWidth)
        End Function

        <Runtime.CompilerServices.Extension> Public Function EnsureLengthRight(this As String, totalWidth As Integer, paddingChar As Char) As String
            Return this.PadRight(totalWidth, paddingChar).Substring(0, totalWidth)
        End Function

    End Module
End Namespace
