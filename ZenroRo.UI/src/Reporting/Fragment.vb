Imports System.Windows
Imports System.Windows.Markup

Namespace Reporting
	''' <summary>
	'''  Represents a document fragment. It has to be the root element of every template which doesn't return a Block or
	'''  Inline as the root element.
	''' </summary>
	<ContentProperty("Content")> _
	Public Class Fragment
		Inherits FrameworkElement
		''' <summary>
		''' Gets or sets the FrameworkContentElement contained in this fragment.
		''' </summary>
		Public Property Content() As FrameworkContentElement
			Get
				Return CType(GetValue(ContentProperty), FrameworkContentElement)
			End Get
			Set(value As FrameworkContentElement)
				SetValue(ContentProperty, value)
			End Set
		End Property

		''' <summary>
		''' Provides a bindable dependency property to the <see cref="Content"/> property.
		''' </summary>
		Public Shared ReadOnly ContentProperty As DependencyProperty = DependencyProperty.Register("Content", GetType(FrameworkContentElement), GetType(Fragment), New FrameworkPropertyMetadata(CType(Nothing, PropertyChangedCallback)))
	End Class
End Namespace
