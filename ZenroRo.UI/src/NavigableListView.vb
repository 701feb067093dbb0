' Moves keyboard focus between rows of a grid-style list when Up or Down is pressed, landing on
' the control with the same Name in the next row that has one. The PreviewKeyDown handler finds
' the row holding the focused control, steps the row index, and searches that row's cell templates
' by name. The public helpers reuse the same row lookup so callers can move between rows
' themselves.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class NavigableListView
	Inherits ListView
	Public Sub New()
		AddHandler PreviewKeyDown, AddressOf NavigateItems
	End Sub

	Private Sub NavigateItems(ByVal sender As Object, ByVal e As KeyEventArgs)
		Dim direction As Integer

		If e.Key <> Key.Up AndAlso e.Key <> Key.Down Then
			Return
		End If

		Dim current As Control = TryCast(e.OriginalSource, Control)

		If current IsNot Nothing Then

			' Only focusable controls start navigation; otherwise the key is left for the
			' ListView's default handling.
			If current.Focusable = False Then
				Return
			End If

			Select Case e.Key
				Case Key.Up
					direction = -1
				Case Key.Down
					direction = 1
			End Select

			Dim previous As Control
			' A found control that can't take focus becomes the new start point. At the first or
			' last row, clamping returns the same control, so the loop ends there.
			Do
				previous = current
				current = FindChildInNextRow(current, direction)

				If current IsNot Nothing AndAlso current.Focusable = True Then
					current.Focus()
					' Handled is set only when focus actually moves.
					e.Handled = True
					Return
				End If

			Loop While current IsNot Nothing AndAlso current IsNot previous

		End If
	End Sub

	Private Function FindChildInNextRow(ByVal original As Control, ByVal direction As Integer) As Control
		Dim parent As DependencyObject = VisualTreeHelper.GetParent(original)
		'find ancestor list view item
		While parent IsNot Nothing AndAlso (parent.[GetType]() IsNot GetType(ListViewItem))
			parent = VisualTreeHelper.GetParent(parent)
		End While

		If parent Is Nothing Then
			Return Nothing
		End If

		Dim index As Integer
		Dim name As String = original.Name

		index = Me.ItemContainerGenerator.IndexFromContainer(parent)

		' Rows without a matching child are skipped in the same direction. With 5 items, going
		' down from index 4 gives 5, which is clamped to 4; the loop then stops because 4 is not
		' less than 4.
		Do
			index = index + direction
			If index < 0 Then
				index = 0
			ElseIf index >= Me.Items.Count Then
				index = Me.Items.Count - 1
			End If

			original = FindChildInRow(index, name)

			If original IsNot Nothing Then
				Return original
			End If

		Loop While index < Me.Items.Count - 1 AndAlso index > 0

		Return Nothing
	End Function

	Private Function FindChildInRow(ByVal index As Integer, ByVal name As String) As Control
		Dim child As Control

		Dim presenter As GridViewRowPresenter = LocalVisualTreeHelper.FindVisualChild(Of GridViewRowPresenter)(Me.ItemContainerGenerator.ContainerFromIndex(index))

		If presenter IsNot Nothing Then
			Dim contentPresenter As ContentPresenter
			Dim dt As DataTemplate

			' Children of the row presenter that are not a ContentPresenter are skipped.
			For x As Integer = 0 To VisualTreeHelper.GetChildrenCount(presenter) - 1
				contentPresenter = TryCast(VisualTreeHelper.GetChild(presenter, x), ContentPresenter)
				If contentPresenter Is Nothing Then
					Continue For
				End If
				' The selector's template is used first, because FindName must look in the
				' template that built this cell.
				If contentPresenter.ContentTemplateSelector IsNot Nothing Then
					dt = contentPresenter.ContentTemplateSelector.SelectTemplate(contentPresenter.Content, presenter)
				Else
					dt = contentPresenter.ContentTemplate
				End If

				' A cell without a template is skipped and the search goes on to the next
				' cell.
				If dt Is Nothing Then
					Continue For
				End If
				' Any element found under that name must be a Control, or the cast throws.
				child = DirectCast(dt.FindName(name, contentPresenter), Control)

				If child IsNot Nothing Then
					Return child
				End If
			Next
		End If
		Return Nothing
	End Function

	Public Function FindInNextRow(ByVal current As Control) As Control
		Return FindChildInNextRow(current, 1)
	End Function

	Public Function FindInPreviousRow(ByVal current As Control) As Control
		Return FindChildInNextRow(current, -1)
	End Function

	Public Function GetRowIndex(ByVal child As Control) As Integer
		Dim parent As DependencyObject = VisualTreeHelper.GetParent(child)

		While parent IsNot Nothing AndAlso (parent.[GetType]() IsNot GetType(ListViewItem))
			parent = VisualTreeHelper.GetParent(parent)
		End While

		' A control outside any row gives 0, the same result as the first row.
		If parent Is Nothing Then
			Return 0
		End If

		Return Me.ItemContainerGenerator.IndexFromContainer(parent)
	End Function
End Class
