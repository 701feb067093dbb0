' Builds the dialog's parameter grid from the view model's Controls each time the window loads,
' with one instantiated template per control placed in its own equal-height row. Save and Close
' commands end the dialog with DialogResult True or False.
Imports ZenroRo.WellaVan.Transfer.Client.ViewModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Data

Partial Class DiscoveryFilterWindow
	Inherits Window

	Sub New()
		InitializeComponent()
	End Sub

	Private Sub DiscoveryFilterWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		UpdateFilters()
	End Sub

	Private Sub OnExecuteSave(sender As Object, e As ExecutedRoutedEventArgs)
		DialogResult = True
		Me.Close()
	End Sub

	Private Sub OnExecuteClose(sender As Object, e As ExecutedRoutedEventArgs)
		DialogResult = False
		Me.Close()
	End Sub

	Private Sub UpdateFilters()
		' DataContext must already be a DiscoverFilterViewModel when Loaded fires, or the cast
		' fails.
		Dim viewModel As DiscoverFilterViewModel = DirectCast(Me.DataContext, DiscoverFilterViewModel)

		grdParamControls.Children.Clear()
		grdParamControls.RowDefinitions.Clear()

		Dim ctlItems = viewModel.Controls.ToList

		Dim dt As DataTemplate
		' With zero or one control the ungrouped template is used, and the grid's height is bound
		' to the enclosing ScrollContentPresenter's ActualHeight so a single item fills the
		' visible area instead of sizing to its content.
		If viewModel.Controls.Count <= 1 Then
			dt = DirectCast(Me.FindResource("UngroupedItemTemplate"), DataTemplate)

			Dim b As New Binding("ActualHeight")
			b.RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(ScrollContentPresenter), 1)

			grdParamControls.SetBinding(FrameworkElement.HeightProperty, b)
		Else
			dt = DirectCast(Me.FindResource("GroupedItemTemplate"), DataTemplate)
		End If

		Dim iRow As Integer
		For Each d In ctlItems
			'Add a new row definition for each parameter.
			grdParamControls.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})

			' LoadContent creates a fresh element tree on every call, so each control gets its own
			' visual rather than a shared one.
			Dim fe As FrameworkElement = DirectCast(dt.LoadContent, FrameworkElement)
			fe.DataContext = d

			fe.SetValue(Grid.RowProperty, iRow)
			iRow += 1

			grdParamControls.Children.Add(fe)
		Next
	End Sub

End Class
