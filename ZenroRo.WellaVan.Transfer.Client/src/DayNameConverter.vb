Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>Translation from day number to day name.</summary>
<ValueConversion(GetType(Integer), GetType(String))> _
Public NotInheritable Class DayNameConverter
   Implements IValueConverter

   ''' <summary>Initializes a new instance of the <see cref="DayNameConverter"/> class.</summary>
   Public Sub New()
   End Sub

#Region "IValueConverter Members"

   ''' <summary>Converts a value.</summary>
   ''' <param name="value">The value produced by the binding source.</param>
   ''' <param name="targetType">The type of the binding target property.</param>
   ''' <param name="parameter">The converter parameter to use.</param>
   ''' <param name="culture">The culture to use in the converter.</param>
   ''' <returns>A converted value. If the method returns null, the valid null value is used.</returns>
   Public Function Convert(ByVal value As Object, _
                           ByVal targetType As Type, _
                           ByVal parameter As Object, _
                           ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
      Dim day As DayOfWeek
      Try
         ' A value that cannot be cast to DayOfWeek gives UnsetValue instead of throwing.
         day = CType(value, DayOfWeek)
      Catch ex As InvalidCastException
         Return DependencyProperty.UnsetValue
      End Try

      ' This uses the binding's culture. DayNames is indexed like DayOfWeek, with Sunday at 0, so
      ' Monday (1) gives "Monday" in en-US.
      Dim dayNames() As String = culture.DateTimeFormat.DayNames

      ' Guards against integers outside DayOfWeek, for example 7 or -1, which would index past the
      ' array.
      If day < 0 OrElse day >= dayNames.Length Then
         Return DependencyProperty.UnsetValue
      Else
         Return dayNames(day)
      End If
   End Function

   ''' <summary>
   ''' Converts a value.
   ''' </summary>
   ''' <param name="value">The value that is produced by the binding target.</param>
   ''' <param name="targetType">The type to convert to.</param>
   ''' <param name="parameter">The converter parameter to use.</param>
   ''' <param name="culture">The culture to use in the converter.</param>
   ''' <returns>A converted value. If the method returns null, the valid null value is used.</returns>
   Public Function ConvertBack(ByVal value As Object, _
                               ByVal targetType As Type, _
                               ByVal parameter As Object, _
                               ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Dim dayName As String
      Try
         ' CStr also turns non-string values into text; Nothing gives Nothing, which IndexOf then
         ' fails to find.
         dayName = CStr(value)
      Catch ex As InvalidCastException
         Return DependencyProperty.UnsetValue
      End Try

      ' The name must match exactly (case-sensitive) in the binding's culture; a name that is not
      ' found gives -1, which is not a DayOfWeek, so the result is UnsetValue.
      Dim day As Integer = Array.IndexOf(culture.DateTimeFormat.DayNames, dayName)
      If [Enum].IsDefined(GetType(DayOfWeek), day) Then
         Return CType(day, DayOfWeek)
      Else
         Return DependencyProperty.UnsetValue
      End If
   End Function

#End Region
End Class
