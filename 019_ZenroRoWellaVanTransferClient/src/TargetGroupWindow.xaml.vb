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

	Private Sub OnCanExecuteDelete(sender As Object, e As CanExecuteRoutedEventArgs)
		Dim grp As TargetGroup = TryCast(e.Parameter, TargetGroup)

		e.CanExecute = (grp IsNot Nothing)
	End Sub

	Private Sub OnExecuteSave(sender As Object, e As ExecutedRoutedEventArgs)
		' Moving focus away and back commits any pending edit in the focused control before
		' uniqueness is checked.
		Dim focus = DirectCast(FocusManager.GetFocusedElement(Me), Control)
		lstGroups.Focus()

		If focus IsNot Nothing Then
			focus.Focus()
		End If

		Dim dc As GroupsViewModel = DirectCast(Me.DataContext, GroupsViewModel)
		' Duplicate group names block closing, and the edits stay in place for correction.
		If Not dc.CanSaveChanges Then
			MessageBox.Show("Group names must all be unique.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
			e.Handled = True
		Else
			' Nothing is written here; the outcome reaches the caller only through
			' DialogResult.
			DialogResult = True
			Me.Close()
		End If
	End Sub

	Private Sub OnExecuteClose(sender As Object, e As ExecutedRoutedEventArgs)
		DialogResult = False
		Me.Close()
	End Sub
End Class
