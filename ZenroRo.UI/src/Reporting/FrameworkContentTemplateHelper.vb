Imports System
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents

Namespace Reporting
	''' <summary>
	''' Provides helper methods that help using the templates generating FrameworkContentElement in a reporting scenario.
	''' </summary>
	Module FrameworkContentTemplateHelper
		''' <summary>
		''' Loads a <see cref="DataTemplate"/> and returns the FrameworkContentElement contained in it.
		''' </summary>
		''' <param name="dataTemplate">The data template used to load the content.</param>
		''' <returns>Loaded <see cref="FrameworkContentElement"/>.</returns>
		Public Function LoadTemplate(dataTemplate As DataTemplate) As FrameworkContentElement
			If dataTemplate Is Nothing Then
				Throw New ArgumentNullException("dataTemplate")
			End If

			' LoadContent builds a new element tree on every call, so the returned elements are
			' not shared between callers.
			Dim content As Object = dataTemplate.LoadContent()
			Dim fragment = TryCast(content, Fragment)

			If fragment IsNot Nothing Then
				' The root of the template is a document fragment. A document fragment is used because otherwise 
				' the containing panel loses the binding information when the template is being loaded. Hence the
				' DataContext doesn't propagete down to the leaf elements. Using the renderer as the data context
				' instantiator and holding on to it, would pose a complicated solution.
				Return fragment.Content
			End If

			' Supports also templates without the Fragment element in case of a single TextBlock. This is used
			' because users often create such templates.
			Dim textBlock = TryCast(content, TextBlock)
			If textBlock IsNot Nothing Then
				Dim inlines = textBlock.Inlines
				' A single inline is returned as it is, and ToBlock wraps it in a paragraph later.
				' A TextBlock with no inlines gives an empty paragraph.
				If inlines.Count = 1 Then
					Return inlines.FirstInline
				End If

				' Wrap longer texts into a paragraph.
				Dim paragraph As New Paragraph()
				' The loop relies on Add moving each inline out of the TextBlock, so that
				' FirstInline advances.
				While inlines.FirstInline IsNot Nothing
					paragraph.Inlines.Add(inlines.FirstInline)
				End While

				Return paragraph
			End If

			' The content of the template has to be an FrameworkContentElement.
			Throw New ArgumentException("DataTemplate must have a Fragment or TextBlock as its root element.")
		End Function

		''' <summary>
		''' Fixes the binding of the DataContext for the element so that it is inherited from the parent panel and
		''' therefore this element will receive the same data context as it's siblings.
		''' </summary>
		''' <param name="element">Element to be fixed up.</param>
		Public Sub FixupDataContext(element As FrameworkContentElement)
			Dim binding As New Binding(FrameworkContentElement.DataContextProperty.Name)
			' IsFixedupBinding matches exactly this path, mode, ancestor type and level; a change
			' here must be made there too.
			binding.RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(FrameworkElement), 1)
			element.SetBinding(FrameworkContentElement.DataContextProperty, binding)
		End Sub

		''' <summary>
		''' Removes the fixup bindings from mentioned element.
		''' </summary>
		''' <param name="element">Element whose fixup bindings are to be removed.</param>
		Public Sub UnfixupDataContext(element As DependencyObject)
			' Each pass clears one binding and starts again from the root, so a tree with n fixups
			' is walked n + 1 times.
			While InternalUnfixupDataContext(element)
				' Until all bindings are removed.
			End While
		End Sub

		Private Function InternalUnfixupDataContext(element As DependencyObject) As Boolean
			' Only elements declared in this namespace are checked. The children of a cleared
			' element are reached in a later pass.
			If element.[GetType]().Namespace = GetType(FrameworkContentTemplateHelper).Namespace AndAlso IsFixedupBinding(BindingOperations.GetBinding(element, FrameworkContentElement.DataContextProperty)) Then
				BindingOperations.ClearBinding(element, FrameworkContentElement.DataContextProperty)
				Return True
			Else
				' Only logical children are visited.
				For Each child In LogicalTreeHelper.GetChildren(element).OfType(Of DependencyObject)()
					If InternalUnfixupDataContext(child) Then
						Return True
					End If
				Next
			End If

			Return False
		End Function

		' Determines whether the element is bound to a FrameworkElement's DataContext.
		Private Function IsFixedupBinding(binding As Binding) As Boolean
			If binding Is Nothing OrElse binding.Path Is Nothing OrElse binding.Path.Path <> FrameworkContentElement.DataContextProperty.Name OrElse binding.RelativeSource Is Nothing OrElse binding.RelativeSource.Mode <> RelativeSourceMode.FindAncestor OrElse binding.RelativeSource.AncestorType IsNot GetType(FrameworkElement) OrElse binding.RelativeSource.AncestorLevel <> 1 Then
				Return False
			End If

			Return True
		End Function

		''' <summary>
		''' Converts a FrameworkContentElement to a Block.
		''' </summary>
		''' <param name="element">FrameworkContentElement to convert.</param>
		''' <returns>Resulting block.</returns>
		Public Function ToBlock(element As FrameworkContentElement) As Block
			If element Is Nothing Then
				' A Nothing element still yields a block, so callers always get one.
				Return New Paragraph(New Run(String.Empty))
			End If

			Dim block = TryCast(element, Block)

			If block IsNot Nothing Then
				Return block
			End If

			Dim inline = TryCast(element, Inline)

			If inline IsNot Nothing Then
				Return New Paragraph(inline)
			End If

			' Any other element appears only as its ToString text.
			Return New Paragraph(New Run(element.ToString()))
		End Function
	End Module
End Namespace
