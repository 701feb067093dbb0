Imports System
Imports System.Windows
Imports System.Windows.Documents

Namespace Reporting
	''' <summary>
	''' Bindable section that generates its content based on a <see cref="DataTemplate"/>.
	''' </summary>
	Public Class BindableSection
		Inherits Documents.Section
		''' <summary>
		''' Creates a new instance of <see cref="BindableSection"/>.
		''' </summary>
		Public Sub New()
			' The context comes from the nearest FrameworkElement ancestor until the binding is
			' cleared by UnfixupDataContext.
			FrameworkContentTemplateHelper.FixupDataContext(Me)
		End Sub

		''' <summary>
		''' Gets or sets a data template that creates the content of the section.
		''' </summary>
		Public Property Template() As DataTemplate
			Get
				Return DirectCast(GetValue(TemplateProperty), DataTemplate)
			End Get
			Set(value As DataTemplate)
				SetValue(TemplateProperty, value)
			End Set
		End Property

		''' <summary>
		''' Provides a bindable dependency property to the <see cref="Template"/> property.
		''' </summary>
		Public Shared ReadOnly TemplateProperty As DependencyProperty = _
			DependencyProperty.Register("Template", GetType(DataTemplate), GetType(BindableSection), New FrameworkPropertyMetadata(CType(Nothing, DataTemplate), AddressOf OnTemplateChanged))

		''' <summary>
		''' Occurs when the template property is changed.
		''' </summary>
		''' <param name="d">The DependencyObject being changed.</param>
		''' <param name="e">Parameters related to the change.</param>
		Private Shared Sub OnTemplateChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
			CType(d, BindableSection).GenerateContent()
		End Sub

		''' <summary>
		''' Generates the content based on the current template.
		''' </summary>
		Private Sub GenerateContent()
			' Clearing first means a Nothing template leaves the section empty, and each change
			' discards the previous blocks.
			Blocks.Clear()
			If Template Is Nothing Then
				Return
			End If

			' LoadTemplate throws ArgumentException unless the template root is a Fragment or a
			' TextBlock.
			Dim block As Block = FrameworkContentTemplateHelper.ToBlock(FrameworkContentTemplateHelper.LoadTemplate(Template))
			If block IsNot Nothing Then
				' This is a local copy taken at generation time, so a later change to the
				' section's DataContext does not reach the block. It also means DataContext must
				' be set before Template.
				block.DataContext = DataContext
				' Clears the ancestor bindings of the generated elements so they inherit the
				' context just set.
				FrameworkContentTemplateHelper.UnfixupDataContext(block)

				Blocks.Add(block)
			End If
		End Sub
	End Class
End Namespace
