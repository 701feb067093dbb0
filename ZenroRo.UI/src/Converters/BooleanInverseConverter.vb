' Negates a Boolean in both directions, so a binding can drive a property with the opposite of its
' source. A value that cannot be cast to Boolean becomes UnsetValue.
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
   <ValueConversion(GetType(Boolean), GetType(Boolean))>
   Public Class BooleanInverseConverter
      Implements IValueConverter

      Public Function Convert(value As Object, targetType As Type, _
                              parameter As Object, culture As System.Globalization.CultureInfo) As Object _
         Implements IValueConverter.Convert

         ' CType of Nothing gives False, so a null source converts to True. Only a cast that fails
         ' reaches the catch.
         Try
            Return Not CType(value, Boolean)
         Catch ex As InvalidCastException
            Return DependencyProperty.UnsetValue
         End Try
      End Function

      Public Function ConvertBack(value As Object, targetType As Type, _
                                  parameter As Object, culture As System.Globalization.CultureInfo) As Object _
         Implements IValueConverter.ConvertBack

         ' Converting back is the same negation, because inverting twice restores the original
         ' value.
         Try
            Return Not CType(value, Boolean)
         Catch ex As InvalidCastException
            Return DependencyProperty.UnsetValue
         End Try
      End Function
   End Class
End Namespace
