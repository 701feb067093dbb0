Imports System.Windows
Imports System.Windows.Controls

Namespace Reporting
	''' <summary>
	''' Represents a run that can be bound to a text value. It also fixes up its DataContext when a part
	''' of a FlowDocumentReport.
	''' </summary>
	Public Class BindableRun
		Inherits Documents.Run
		''' <summary>
		''' Creates a new instance of <see cref="BindableRun"/>.
		''' </summary>
		Public Sub New()
			' Takes the DataContext of the nearest FrameworkElement ancestor until
			' UnfixupDataContext clears this binding.
			FrameworkContentTemplateHelper.FixupDataContext(Me)
		End Sub

		''' <summary>
		''' Gets or sets the text that can be bound to.
		''' </summary>
		Public Property BoundText() As String
			Get
				' Forwarding is one way: later changes to Text are not written back here.
				Return CStr(GetValue(BoundTextProperty))
			End Get
			Set(value As String)
				SetValue(BoundTextProperty, value)
			End Set
		End Property

		''' <summary>
		''' Provides a bindable dependency property to the <see cref="BoundText"/> property.
		''' </summary>
		Public Shared ReadOnly BoundTextProperty As DependencyProperty = DependencyProperty.Register("BoundText", GetType(String), GetType(BindableRun), New FrameworkPropertyMetadata(CType(Nothing, String), AddressOf OnBoundTextChanged))

		''' <summary>
		''' Occurs when the bound property is changed.
		''' </summary>
		''' <param name="d">The DependencyObject being changed.</param>
		''' <param name="e">Parameters related to the change.</param>
		Private Shared Sub OnBoundTextChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
			' Each new bound value replaces the run's Text.
			CType(d, Documents.Run).Text = CStr(e.NewValue)
		End Sub
	End Class
End Namespace
