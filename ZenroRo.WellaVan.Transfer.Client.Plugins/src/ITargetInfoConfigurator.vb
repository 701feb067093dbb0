' Plugin contract for a kind of target: it creates a local Target, supplies WPF controls for
' editing, discovery filtering and test status, and builds discovery parameters from a filter
' control.
Imports System.Collections.Generic
Imports ZenroRo.WellaVan.Transfer.Core
Imports System.Windows.Controls

Public Interface ITargetInfoConfigurator
	Function CreateLocal() As Target
	Function CreateControl() As ItemsControl
	Function AdditionalActions() As TargetConfigurationAction()
	Function CanSaveChanges(targets As IEnumerable(Of Target)) As String
	Function CreateDiscoveryFilter() As Control
	Function GetDiscoveryParameters(filter As Control) As TargetDiscoveryParameters
	Function CreateTestDisplay(targetInfo As Object) As TestStatusControl
End Interface
