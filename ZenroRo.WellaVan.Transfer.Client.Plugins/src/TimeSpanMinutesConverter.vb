' WPF binding converter that shows a TimeSpan as a number of minutes and turns a number back into
' a TimeSpan.
Imports System.Globalization
Imports System.Windows.Data

Public NotInheritable Class TimeSpanMinutesConverter
	Implements IValueConverter

	Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		' Nothing becomes TimeSpan.Zero and yields 0; 1 h 30 min yields 90.0, which is then
		' changed to the target type.
		Return System.Convert.ChangeType(If(value Is Nothing, Nothing, DirectCast(value, TimeSpan)).TotalMinutes, targetType, culture)
	End Function

	Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		' Text is parsed with the binding culture, so "2.5" under an English culture gives 2 min
		' 30 s.
		Return TimeSpan.FromMinutes(CDbl(System.Convert.ChangeType(value, GetType(Double), culture)))
	End Function
End Class
