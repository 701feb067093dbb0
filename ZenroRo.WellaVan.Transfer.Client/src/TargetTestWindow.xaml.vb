Imports System.Windows

''' <summary>
''' Shows a live target test. Disposing the window disposes its TargetTestViewModel, which stops
''' the test on the service.
''' </summary>
Partial Friend Class TargetTestWindow
	Inherits Window
	Implements IDisposable

	Public Sub New()
		InitializeComponent()
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Dim model = TryCast(DataContext, IDisposable)
		If model IsNot Nothing Then model.Dispose()
	End Sub
End Class
