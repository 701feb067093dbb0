Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>Translation from connection status to visibility.</summary>
<ValueConversion(GetType(ConnectionStatus), GetType(Visibility))> _
Public NotInheritable Class ConnectionStatusVisibilityConverter
   Implements IValueConverter

   ''' <summary>Initializes a new instance of the <see cref="ConnectionStatusVisibilityConverter"/> class.</summary>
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
      Try
         ' A value that cannot be cast throws InvalidCastException, which is caught below and
         ' gives UnsetValue.
         Dim sourceStatus As ConnectionStatus = CType(value, ConnectionStatus)
         Dim parameterStatus As ConnectionStatus
         ' A parameter set in XAML arrives as a string. Enum.TryParse takes a member name
         ' (case-sensitive) or a numeric string.
         Dim parameterString As String = TryCast(parameter, String)

         If parameterString IsNot Nothing Then
            If Not [Enum].TryParse(parameterString, parameterStatus) Then
               Return DependencyProperty.UnsetValue
            End If
         Else
            ' A parameter that is neither a string nor castable to ConnectionStatus is also caught
            ' as InvalidCastException.
            parameterStatus = CType(parameter, ConnectionStatus)
         End If

         If sourceStatus = parameterStatus Then
            Return Visibility.Visible
         Else
            ' Hidden rather than Collapsed, so the element keeps its layout space while not shown.
            Return Visibility.Hidden
         End If
      Catch ex As InvalidCastException
         Return DependencyProperty.UnsetValue
      End Try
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
      ' One-way binding only.
      Throw New NotSupportedException("Cannot convert back")
   End Function

#End Region
End Class
