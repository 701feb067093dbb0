Imports System.Windows.Controls
Imports ZenroRo.WellaVan.Transfer.Core

''' <summary>
''' Shows the status of a target test. The client's test window subscribes the control to the
''' test, so each status arrives through OnNext on the dispatcher.
''' </summary>
Public MustInherit Class TestStatusControl
	Inherits UserControl
	Implements IObserver(Of TestStatusEventArgs)

	Public MustOverride Sub OnNext(value As TestStatusEventArgs) Implements IObserver(Of TestStatusEventArgs).OnNext

	Public Overridable Sub OnError([error] As Exception) Implements IObserver(Of TestStatusEventArgs).OnError
	End Sub

	Public Overridable Sub OnCompleted() Implements IObserver(Of TestStatusEventArgs).OnCompleted
	End Sub
End Class

''' <summary>
''' A test status control for one kind of status; statuses of other kinds are ignored.
''' </summary>
Public MustInherit Class TestStatusControl(Of T As TestStatusEventArgs)
	Inherits TestStatusControl

	Public NotOverridable Overrides Sub OnNext(value As TestStatusEventArgs)
		Dim status = TryCast(value, T)
		If status IsNot Nothing Then OnNextSpecific(status)
	End Sub

	Public MustOverride Sub OnNextSpecific(value As T)
End Class
