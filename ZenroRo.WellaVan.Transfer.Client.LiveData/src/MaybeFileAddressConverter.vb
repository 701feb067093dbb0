Imports System.IO
Imports System.Windows.Data
Imports ZenroRo.WellaVan.Transfer.Core

''' <summary>
''' Shows a source address as text: a task file as the path it was taken from. Text that is the
''' full path of a file on this computer becomes a task file, blank text no address, any other
''' text an address as it is.
''' </summary>
Public NotInheritable Class MaybeFileAddressConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim fileAddress = TryCast(value, MaybeFileAddress.FileAddress)
        If fileAddress IsNot Nothing AndAlso Not String.IsNullOrEmpty(fileAddress.File.OriginalName) Then
            Return fileAddress.File.OriginalName
        End If
        Return If(value Is Nothing, String.Empty, value.ToString())
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim text = TryCast(value, String)
        If String.IsNullOrWhiteSpace(text) Then Return Nothing
        If Path.IsPathRooted(text) AndAlso File.Exists(text) Then
            Return MaybeFileAddress.FromFile(TaskFile.FromOriginalFile(text))
        End If
        Return MaybeFileAddress.FromAddress(text)
    End Function

End Class
