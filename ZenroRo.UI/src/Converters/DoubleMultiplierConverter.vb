' Scales numbers for bindings. Convert multiplies the source by Multiplier and ConvertBack divides
' by it, and both directions accept either a String or a Double through one shared parser.
' Unparseable or non-numeric input is read as 0 instead of failing. Convert returns a Double
' whatever the target type, while ConvertBack formats the result as a string when the target is
' String.
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
   ''' <summary>
   ''' Provides a simple multiplier for converting between a <c>Double</c> and
   ''' either a <c>Double</c> or a <c>String</c>.
   ''' </summary>
   <ValueConversion(GetType(Double), GetType(String))>
   <ValueConversion(GetType(Double), GetType(Double))>
   <ValueConversion(GetType(String), GetType(Double))>
   Public Class DoubleMultiplierConverter
      Implements IValueConverter

      ''' <summary>
      ''' Multiplier applied to the converted value.  Defaults to 1.
      ''' </summary>
      Public Property Multiplier As Double
         Get
            Return Me._mult
         End Get
         Set(value As Double)
            Me._mult = value
         End Set
      End Property

      Public Function Convert(value As Object, targetType As Type, _
                              parameter As Object, culture As System.Globalization.CultureInfo) As Object _
         Implements IValueConverter.Convert

         ' For example, with Multiplier 100, a source of "0.25" becomes 25.
         Return ConvertFromStringOrDouble(value) * Me.Multiplier
      End Function

      Public Function ConvertBack(value As Object, targetType As Type, _
                                  parameter As Object, culture As System.Globalization.CultureInfo) As Object _
         Implements IValueConverter.ConvertBack

         ' Dividing by a zero multiplier would give infinity or NaN, so the value is left unset
         ' instead.
         If Me.Multiplier = 0 Then Return DependencyProperty.UnsetValue

         Dim valRet = ConvertFromStringOrDouble(value)

         valRet /= Me.Multiplier

         If targetType Is GetType(String) Then
            ' Formats with the binding's culture, while the parser reads strings with the thread's
            ' current culture.
            Return valRet.ToString(culture)
         Else
            Return valRet
         End If
      End Function

      Private Shared Function ConvertFromStringOrDouble(value As Object) As Double
         Dim s = TryCast(value, String)
         Dim valRet As Double
         If s IsNot Nothing Then
            ' A failed parse falls back to 0, so the text "abc" scales to 0.
            If Not Double.TryParse(s, valRet) Then valRet = 0
         Else
            Try
               valRet = CType(value, Double)
            Catch ex As InvalidCastException
               valRet = 0
            End Try
         End If

         Return valRet
      End Function

      ''' <summary>
      ''' The default of 1 leaves values unchanged until a multiplier is set.
      ''' </summary>
      Private _mult As Double = 1
   End Class
End Namespace
