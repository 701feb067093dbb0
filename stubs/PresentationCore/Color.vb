' Stand-in for WPF's System.Windows.Media.Color and Colors (PresentationCore), which Mono does
' not have: an sRGB colour with the members the transfer system calls. Its public A, R, G and B
' properties are what the data contract serializer writes for the real Color as well.
Namespace System.Windows.Media
    Public Structure Color
        Implements IEquatable(Of Color)

        Public Property A As Byte
        Public Property R As Byte
        Public Property G As Byte
        Public Property B As Byte

        Public Shared Function FromArgb(a As Byte, r As Byte, g As Byte, b As Byte) As Color
            Return New Color() With {.A = a, .R = r, .G = g, .B = b}
        End Function

        Public Overloads Function Equals(other As Color) As Boolean Implements IEquatable(Of Color).Equals
            Return A = other.A AndAlso R = other.R AndAlso G = other.G AndAlso B = other.B
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Color AndAlso Equals(DirectCast(obj, Color))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return (CInt(A) << 24) Or (CInt(R) << 16) Or (CInt(G) << 8) Or B
        End Function

        Public Shared Operator =(left As Color, right As Color) As Boolean
            Return left.Equals(right)
        End Operator

        Public Shared Operator <>(left As Color, right As Color) As Boolean
            Return Not left.Equals(right)
        End Operator
    End Structure

    Public NotInheritable Class Colors
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Transparent As Color
            Get
                Return Color.FromArgb(0, 255, 255, 255)
            End Get
        End Property
    End Class
End Namespace
