Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace View
' Drag and drop of a task in the list moves it, through ReorderTask, to where it is dropped.
Partial Class MainWindow
    Private _dragStart As Point
    Private _dragItem As Object

    Private Sub Tasks_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim container = ItemsControl.ContainerFromElement(DirectCast(sender, ItemsControl), TryCast(e.OriginalSource, DependencyObject))
        _dragItem = If(container Is Nothing, Nothing, DirectCast(sender, ItemsControl).ItemContainerGenerator.ItemFromContainer(container))
        _dragStart = e.GetPosition(DirectCast(sender, IInputElement))
    End Sub

    Private Sub Tasks_PreviewMouseMove(sender As Object, e As MouseEventArgs)
        If _dragItem Is Nothing OrElse e.LeftButton <> MouseButtonState.Pressed Then Return
        If Not IsMovementBigEnough(_dragStart, e.GetPosition(DirectCast(sender, IInputElement))) Then Return
        Dim item = _dragItem
        _dragItem = Nothing
        DragDrop.DoDragDrop(DirectCast(sender, DependencyObject), New DataObject(GetType(Model.TaskStatus), item), DragDropEffects.Move)
    End Sub

    Private Sub Tasks_Drop(sender As Object, e As DragEventArgs)
        Dim itemsControl = DirectCast(sender, ItemsControl)
        Dim item = e.Data.GetData(GetType(Model.TaskStatus))
        Dim container = TryCast(ItemsControl.ContainerFromElement(itemsControl, TryCast(e.OriginalSource, DependencyObject)), FrameworkElement)
        If item Is Nothing OrElse container Is Nothing Then Return

        Dim list = DirectCast(itemsControl.ItemsSource, IList)
        ' The drop point gives the gap between two items; Move wants the final index.
        Dim index = itemsControl.ItemContainerGenerator.IndexFromContainer(container)
        If Not IsInFirstHalf(container, e.GetPosition(container), HasVerticalOrientation(container)) Then index += 1
        If list.IndexOf(item) < index Then index -= 1
        ReorderTask(list, item, index)
    End Sub
End Class
End Namespace
