' Converts between an enum source and a Boolean target. Convert reports whether the value's name
' matches the parameter text, and ConvertBack turns True back into the member named by that
' parameter.
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
   ''' <summary>
   ''' Converts a Boolean value to a specific Enum value.
   ''' </summary>
   Public Class EnumToBooleanConverter
      Implements IValueConverter

      Public Function Convert(value As Object, targetType As Type, _
                              parameter As Object, culture As System.Globalization.CultureInfo) As Object _
         Implements IValueConverter.Convert

         If value Is Nothing OrElse parameter Is Nothing Then Return False

         Dim strEnum = value.ToString()
         Dim strCmp = parameter.ToString()

         ' The comparison ignores case, so a parameter of "red" matches a value whose ToString is
         ' "Red".
         Return strEnum.Equals(strCmp, StringComparison.OrdinalIgnoreCase)
      End Function

      Public Function ConvertBack(value As Object, targetType As Type, _
                                  parameter As Object, culture As System.Globalization.CultureInfo) As Object _
         Implements IValueConverter.ConvertBack

         If value Is Nothing OrElse parameter Is Nothing Then Return DependencyProperty.UnsetValue

         Dim memberName As String
         Dim selected = CType(value, Boolean)

         memberName = parameter.ToString()

         ' Only True produces a value. False returns UnsetValue, so the source stays as it was.
         ' Enum.Parse throws if the name is not a member of targetType.
         Return If(selected, [Enum].Parse(targetType, memberName), DependencyProperty.UnsetValue)
      End Function
   End Class
End Namespace
