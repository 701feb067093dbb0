Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>Cast value to target type.</summary>
Public NotInheritable Class CastConverter
   Implements IValueConverter

   ''' <summary>Initializes a new instance of the <see cref="CastConverter"/> class.</summary>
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
      ' Nothing gives UnsetValue, so the binding falls back to its FallbackValue or the default
      ' value.
      If value Is Nothing Then
         Return DependencyProperty.UnsetValue
      ElseIf targetType.IsAssignableFrom(value.GetType()) Then
         ' Only reached when the value already is, or derives from, the target type, so it is
         ' returned as is.
         Return value
      Else
         ' Unrelated types are not converted, for example an Integer bound to a String target
         ' gives UnsetValue.
         Return DependencyProperty.UnsetValue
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
      ' The value is passed back unchanged, with no type check.
      Return value
   End Function

#End Region
End Class
