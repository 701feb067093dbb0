' Converts a 1-based month number to the culture's month name for WPF bindings, and converts a
' name back to its number. In both directions, input that cannot be converted or is out of range
' yields DependencyProperty.UnsetValue instead of an exception.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Gets the month name of an integer.
'''   month="{2}" month="{2, Converter={StaticResource MonthNameConverter}}"
''' </summary>
<ValueConversion(GetType(Integer), GetType(String))>
Public NotInheritable Class MonthNameConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim month As Integer
        Try
            ' Nothing converts to 0, which the range check then rejects. A non-numeric string
            ' throws InvalidCastException and returns UnsetValue.
            month = CInt(value)
        Catch e As InvalidCastException
            Return DependencyProperty.UnsetValue
        End Try
        ' MonthNames has a thirteenth slot that is empty for 12-month calendars. Filtering it out
        ' makes 13 fall outside the range, while 12 still maps to index 11.
        Dim monthNames = culture.DateTimeFormat.MonthNames.Where(Function(n) Not String.IsNullOrEmpty(n)).ToArray
        If month < 1 OrElse month > monthNames.Length Then
            Return DependencyProperty.UnsetValue
        End If
        Return monthNames(month - 1)
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Dim monthName As String
        Try
            monthName = CStr(value)
        Catch e As InvalidCastException
            Return DependencyProperty.UnsetValue
        End Try
        If String.IsNullOrEmpty(monthName) Then
            Return DependencyProperty.UnsetValue
        End If
        ' The lookup is an exact, case-sensitive match on the unfiltered array. For example,
        ' "March" under en-US is index 2 and converts back to 3.
        Dim index = Array.IndexOf(culture.DateTimeFormat.MonthNames, monthName)
        If index >= 0 Then
            Return index + 1
        End If
        Return DependencyProperty.UnsetValue
    End Function

End Class
