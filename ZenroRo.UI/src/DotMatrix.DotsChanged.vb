Imports System.Windows

Partial Public Class DotMatrix

    Private Sub OnDotsChanged(e As DependencyPropertyChangedEventArgs)
        ' Before the template is applied OnApplyTemplate sizes the current Dots and attaches
        ' to it.
        If container Is Nothing Then Return

        Dim oldDots = TryCast(e.OldValue, Dots)
        If oldDots IsNot Nothing Then RemoveHandler oldDots.DotChanged, AddressOf DotChanged

        Dim newDots = TryCast(e.NewValue, Dots)
        If newDots Is Nothing Then Return
        ' As in OnApplyTemplate, the pattern takes the control's size, then the buttons show it.
        newDots.Rows = Rows
        newDots.Columns = Columns
        AddHandler newDots.DotChanged, AddressOf DotChanged
        DotsReset(Me, EventArgs.Empty)
    End Sub
End Class
