Imports System.Windows
Imports System.Windows.Data

Namespace Converters
   ''' <summary>
   ''' Shows an element only when there is an exception: Nothing gives Collapsed, anything else
   ''' Visible. Instance serves every binding.
   ''' </summary>
   <ValueConversion(GetType(Exception), GetType(Visibility))>
   Public NotInheritable Class ExceptionVisibilityConverter
      Implements IValueConverter

      Public Shared ReadOnly Instance As New ExceptionVisibilityConverter()

      Public Function Convert(value As Object, targetType As Type, _
                              parameter As Object, culture As System.Globalization.CultureInfo) As Object _
         Implements IValueConverter.Convert
         Return If(TypeOf value Is Exception, Visibility.Visible, Visibility.Collapsed)
      End Function

      Public Function ConvertBack(value As Object, targetType As Type, _
                                  parameter As Object, culture As System.Globalization.CultureInfo) As Object _
         Implements IValueConverter.ConvertBack
         Throw New NotSupportedException()
      End Function
   End Class
End Namespace
