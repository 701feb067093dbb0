' Dialog for editing the groups held by a GroupsViewModel: New and Delete commands add or remove
' groups, and Save commits pending edits, checks that group names are unique and closes with
' DialogResult True. Displays can also be dragged between groups: the preview mouse handlers pick
' up the pressed item and start a move drag, Groups_Drop adds it to the group under the pointer,
' and the source list drops its copy only when the drop reports Move.
Imports ZenroRo.WellaVan.Transfer.Client.ViewModel
Imports ZenroRo.WellaVan.Transfer.Core
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Class TargetGroupWindow
	Inherits Window

	Public Sub New()
		InitializeComponent()
	End Sub

	Private Sub OnExecuteNew(sender As Object, e As ExecutedRoutedEventArgs)
		Dim dc As GroupsViewModel = DirectCast(Me.DataContext, GroupsViewModel)
		dc.AddGroup()
	End Sub

	Private Sub OnExecuteDelete(sender As Object, e As ExecutedRoutedEventArgs)
		Dim grp As TargetGroup = TryCast(e.Parameter, TargetGroup)

		If grp Is Nothing Then
			Exit Sub
		End If

		Dim dc As GroupsViewModel = DirectCast(Me.DataContext, GroupsViewModel)
		dc.RemoveGroup(grp)
	End Sub

	''' <summary>
	''' Delete is enabled only when the command parameter is a TargetGroup.
	''' </summary>
	Private Sub OnCanExecuteDelete(sender As Object, e As CanExecuteRoutedEventArgs)
		Dim grp As TargetGroup = TryCast(e.Parameter, TargetGroup)

		e.CanExecute = (grp IsNot Nothing)
	End Sub

	Private Sub OnExecuteSave(sender As Object, e As ExecutedRoutedEventArgs)
		' Moving focus to lstGroups and back makes the focused editor lose focus, which commits a
		' pending edit before CanSaveChanges is read.
		Dim focus = DirectCast(FocusManager.GetFocusedElement(Me), Control)
		lstGroups.Focus()

		If focus IsNot Nothing Then
			focus.Focus()
		End If

		Dim dc As GroupsViewModel = DirectCast(Me.DataContext, GroupsViewModel)
		' When validation fails the window stays open and the command is marked handled.
		If Not dc.CanSaveChanges Then
			MessageBox.Show("Group names must all be unique.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
			e.Handled = True
		Else
			DialogResult = True
			Me.Close()
		End If
	End Sub

	Private Sub OnExecuteClose(sender As Object, e As ExecutedRoutedEventArgs)
		DialogResult = False
		Me.Close()
	End Sub

	' A display dragged from one group's list and dropped on another group moves from the first
	' clone's Children to the second's; OK saves both through SaveChanges.
	Private _dragStart As Point
	Private _dragItem As Object

	''' <summary>
	''' A press on empty space leaves _dragItem Nothing, so the following mouse moves start no drag.
	''' </summary>
	Private Sub Children_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
		Dim container = ItemsControl.ContainerFromElement(DirectCast(sender, ItemsControl), TryCast(e.OriginalSource, DependencyObject))
		_dragItem = If(container Is Nothing, Nothing, DirectCast(sender, ItemsControl).ItemContainerGenerator.ItemFromContainer(container))
		_dragStart = e.GetPosition(DirectCast(sender, IInputElement))
	End Sub

	Private Sub Children_PreviewMouseMove(sender As Object, e As MouseEventArgs)
		' The drag starts only while the left button is held and once IsMovementBigEnough accepts
		' the distance from the press point.
		If _dragItem Is Nothing OrElse e.LeftButton <> MouseButtonState.Pressed Then Return
		If Not IsMovementBigEnough(_dragStart, e.GetPosition(DirectCast(sender, IInputElement))) Then Return
		Dim item = _dragItem
		' Clearing the item first means one press starts at most one drag.
		_dragItem = Nothing
		' Move comes back only when another group took the display.
		If DragDrop.DoDragDrop(DirectCast(sender, DependencyObject), New DataObject(GetType(Target), item), DragDropEffects.Move) = DragDropEffects.Move Then
			RemoveItemFromItemsControl(DirectCast(sender, ItemsControl), item)
		End If
	End Sub

	Private Sub Groups_Drop(sender As Object, e As DragEventArgs)
		Dim container = ItemsControl.ContainerFromElement(lstGroups, TryCast(e.OriginalSource, DependencyObject))
		Dim group = If(container Is Nothing, Nothing, TryCast(lstGroups.ItemContainerGenerator.ItemFromContainer(container), TargetGroup))
		Dim item = TryCast(e.Data.GetData(GetType(Target)), Target)
		' A drop outside a group, with non-Target data, or onto a group that already holds the
		' item reports None, so the source keeps its copy.
		If group Is Nothing OrElse item Is Nothing OrElse group.Children.Contains(item) Then
			e.Effects = DragDropEffects.None
		Else
			group.Children.Add(item)
			e.Effects = DragDropEffects.Move
		End If
	End Sub
End Class
