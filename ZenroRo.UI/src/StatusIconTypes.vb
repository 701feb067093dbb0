Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Shapes

''' <summary>
''' Styles for status lights (ellipses) bound to an item with a Status property.
''' </summary>
Public NotInheritable Class StatusIconTypes

	Private Sub New()
	End Sub

	Private Shared ReadOnly _loadToResult As Style = CreateLoadToResult()

	''' <summary>
	''' Grey until something happens, yellow while Loading, green while Running and red when
	''' Failed. The names are matched against the Status enum of the bound item.
	''' </summary>
	Public Shared ReadOnly Property LoadToResultStatusIcon As Style
		Get
			Return _loadToResult
		End Get
	End Property

	Private Shared Function CreateLoadToResult() As Style
		Dim style As New Style(GetType(Shape))
		style.Setters.Add(New Setter(Shape.FillProperty, Brushes.LightGray))
		style.Setters.Add(New Setter(Shape.StrokeProperty, Brushes.DimGray))
		For Each state In {Tuple.Create("Loading", Brushes.Gold), Tuple.Create("Running", Brushes.LimeGreen), Tuple.Create("Failed", Brushes.Red)}
			Dim trigger As New DataTrigger With {.Binding = New Data.Binding("Status"), .Value = state.Item1}
			trigger.Setters.Add(New Setter(Shape.FillProperty, state.Item2))
			style.Triggers.Add(trigger)
		Next
		Return style
	End Function
End Class
