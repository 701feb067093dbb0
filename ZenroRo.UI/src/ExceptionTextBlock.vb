Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Shows the type name of an exception; its tool tip holds the whole exception text with the
''' stack trace. Empty while Exception is Nothing.
''' </summary>
Public Class ExceptionTextBlock
	Inherits TextBlock

	Public Shared ReadOnly ExceptionProperty As DependencyProperty = DependencyProperty.Register("Exception", GetType(Exception), GetType(ExceptionTextBlock), New FrameworkPropertyMetadata(Nothing, AddressOf OnExceptionChanged))

	Public Property Exception As Exception
		Get
			Return DirectCast(GetValue(ExceptionProperty), Exception)
		End Get
		Set(value As Exception)
			SetValue(ExceptionProperty, value)
		End Set
	End Property

	Private Shared Sub OnExceptionChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim block = DirectCast(d, ExceptionTextBlock)
		Dim ex = TryCast(e.NewValue, Exception)
		block.Text = If(ex Is Nothing, String.Empty, ex.GetType().Name)
		block.ToolTip = If(ex Is Nothing, Nothing, ex.ToString())
	End Sub
End Class
