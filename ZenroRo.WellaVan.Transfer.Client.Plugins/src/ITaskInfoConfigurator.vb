' Plugin contract for task settings passed around as an untyped Object: it creates, copies and
' checks them, lists their task files, and supplies WPF editing and status controls.
Imports System.Collections.Generic
Imports ZenroRo.WellaVan.Transfer.Core
Imports System.Windows.Controls
Imports System.Windows.Media

Public Interface ITaskInfoConfigurator
	ReadOnly Property DefaultBackgroundColor As Color

	Function CheckInfo(info As Object) As CheckResult
	Function Copy(info As Object) As Object
	Function CreateLocalInfo() As Object
	Function CreateConfigurator() As Control
	Function CreateStatusDisplay() As Control
	Function GetTaskFiles(info As Object) As IEnumerable(Of TaskFile)
End Interface
