' Window for editing targets through a TargetsViewModel. On load it subscribes to the view model's
' PropertyChanged and rebuilds the type-group tabs whenever TargetTypeGroups changes. New adds a
' named target, Delete removes one or several EditingTarget entries through the view model's
' Manager, Save shows any validation message or saves and closes, and Close cancels the changes.
' DialogResult is set only when the window runs modally, because WPF rejects DialogResult on a
' window not shown as a dialog.
Imports ZenroRo.WellaVan.Transfer.Client.Model
Imports ZenroRo.WellaVan.Transfer.Core
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports ZenroRo.WellaVan.Transfer.Client.ViewModel

Partial Class TargetsWindow
	Inherits Window

	Sub New()
		InitializeComponent()
	End Sub

	Private Sub TargetsWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		' DataContext must already be a TargetsViewModel at load time for this subscription to
		' succeed.
		AddHandler TryCast(Me.DataContext, TargetsViewModel).PropertyChanged, AddressOf ViewModelPropertyChanged
		UpdateTargetGroups()
	End Sub

	Private Sub ViewModelPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
		If String.Equals(e.PropertyName, "TargetTypeGroups", StringComparison.Ordinal) Then
			UpdateTargetGroups()
		End If
	End Sub

	Private Sub UpdateTargetGroups()
		Dim viewModel = DirectCast(Me.DataContext, TargetsViewModel)

		' With no type groups, the empty-group path runs instead and the tab control is left
		' untouched.
		If viewModel.TargetTypeGroupCount = 0 Then
			UpdateEmptyTargetGroups()

			Exit Sub
		End If

		' Keeps the current tab index across the rebuild; when nothing is selected (-1) it falls
		' back to the first tab.
		Dim selectedTab As Integer = If(tabTypeGroups.SelectedIndex >= 0, tabTypeGroups.SelectedIndex, 0)

		'Changing the itemssource does not raise the "selectionChanged"
		' event.  Because of this, the source is cleared and set
		' again in order for the selectionchanged event to be raised.
		tabTypeGroups.ItemsSource = Nothing
		tabTypeGroups.ItemsSource = viewModel.TargetTypeGroups
		tabTypeGroups.SelectedIndex = selectedTab

	End Sub

	Private Sub UpdateEmptyTargetGroups()
		Dim viewModel = DirectCast(Me.DataContext, TargetsViewModel)

		Dim dt As DataTemplate
		' Exactly one empty group uses the ungrouped template; any other count uses the grouped
		' one. Each created element gets one group as DataContext and the next Grid.Row.
		If viewModel.EmptyTypeGroupCount = 1 Then
			dt = DirectCast(Me.FindResource("UngroupedItemTemplate"), DataTemplate)
		Else
			dt = DirectCast(Me.FindResource("GroupedItemTemplate"), DataTemplate)
		End If

		Dim iRow As Integer
		For Each d In viewModel.EmptyTypeGroups
			Dim fe As FrameworkElement = DirectCast(dt.LoadContent, FrameworkElement)
			fe.DataContext = d

			fe.SetValue(Grid.RowProperty, iRow)
			iRow += 1
		Next
	End Sub

	Private Sub OnCanExecuteNew(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
		' New is enabled only when the parameter is a string that is not null, empty or
		' whitespace.
		e.CanExecute = Not String.IsNullOrWhiteSpace(TryCast(e.Parameter, String))
	End Sub

	Private Sub OnExecuteNew(sender As Object, e As ExecutedRoutedEventArgs)
		Dim name As String = TryCast(e.Parameter, String)
		If String.IsNullOrWhiteSpace(name) Then
			Exit Sub
		End If

		Dim viewModel = DirectCast(Me.DataContext, TargetsViewModel)
		viewModel.AddTarget(name)
	End Sub

	Private Sub OnCanExecuteDelete(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
		' The parameter can be a collection, such as several selected items, or a single object; a
		' collection enables Delete when it contains at least one EditingTarget.
		Dim items = TryCast(e.Parameter, System.Collections.IEnumerable)
		If items IsNot Nothing Then
			e.CanExecute = Linq.Enumerable.Any(Linq.Enumerable.OfType(Of EditingTarget)(items))
		Else
			e.CanExecute = TypeOf e.Parameter Is EditingTarget
		End If
	End Sub

	Private Sub OnExecuteDelete(sender As Object, e As ExecutedRoutedEventArgs)
		Dim items = TryCast(e.Parameter, System.Collections.IEnumerable)
		Dim viewModel = DirectCast(Me.DataContext, TargetsViewModel)

		If items IsNot Nothing Then
			' Only entries with a Target whose Id is not Guid.Empty are passed to Manager.Delete.
			Dim targets = items.OfType(Of EditingTarget)().Where(Function(t) t IsNot Nothing AndAlso t.Target IsNot Nothing AndAlso t.Target.Id <> Guid.Empty)

			For Each frame In targets
				viewModel.Manager.Delete(frame.Target.Id)
			Next
		Else
			Dim frame = TryCast(e.Parameter, EditingTarget)
			If frame Is Nothing OrElse frame.Target Is Nothing OrElse frame.Target.Id = Guid.Empty Then
				Exit Sub
			End If

			viewModel.Manager.Delete(frame.Target.Id)
		End If
	End Sub

	Private Sub OnExecuteSave(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
		' Moving focus away and back commits the focused editor's pending value before validation.
		Dim focus = DirectCast(FocusManager.GetFocusedElement(Me), Control)
		tabTypeGroups.Focus()

		If focus IsNot Nothing Then
			focus.Focus()
		End If

		Dim vm = DirectCast(Me.DataContext, TargetsViewModel)
		' CanSaveChanges returns a message; null or empty means saving may proceed, otherwise the
		' message is shown and the window stays open.
		Dim message = vm.CanSaveChanges

		If Not String.IsNullOrEmpty(message) Then
			MessageBox.Show(message, PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
			e.Handled = True
		Else
			vm.SaveChanges()
			If ComponentDispatcher.IsThreadModal Then DialogResult = True
			Me.Close()
		End If
	End Sub

	Private Sub OnExecuteClose(sender As Object, e As ExecutedRoutedEventArgs)
		If ComponentDispatcher.IsThreadModal Then DialogResult = False

		' Runs after DialogResult is set but before closing, so pending edits are discarded on
		' every Close command.
		DirectCast(Me.DataContext, TargetsViewModel).CancelChanges()
		Me.Close()
	End Sub

	''' <summary>
	''' Defaults to False; EnterManualMode switches it on, and nothing in this window switches it
	''' back off.
	''' </summary>
	Public Shared ReadOnly EnterManualProperty As DependencyProperty = DependencyProperty.Register("EnterManual", GetType(Boolean), GetType(TargetsWindow), New FrameworkPropertyMetadata(False))
	Public Property EnterManual() As Boolean
		Get
			Return CBool(Me.GetValue(EnterManualProperty))
		End Get
		Set(ByVal value As Boolean)
			Me.SetValue(EnterManualProperty, value)
		End Set
	End Property

	Private Sub EnterManualMode(sender As Object, e As RoutedEventArgs)
		EnterManual = True
	End Sub

End Class
