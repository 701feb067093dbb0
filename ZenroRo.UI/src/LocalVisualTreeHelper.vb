Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' Visual tree searches the controls of this library share.
''' </summary>
Public NotInheritable Class LocalVisualTreeHelper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the first descendant of type T, depth first, or Nothing when there is none or
    ''' parent is Nothing.
    ''' </summary>
    Public Shared Function FindVisualChild(Of T As DependencyObject)(ByVal parent As DependencyObject) As T
        If parent Is Nothing Then Return Nothing

        For i = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = VisualTreeHelper.GetChild(parent, i)
            Dim found = TryCast(child, T)
            If found Is Nothing Then found = FindVisualChild(Of T)(child)
            If found IsNot Nothing Then Return found
        Next

        Return Nothing
    End Function
End Class
