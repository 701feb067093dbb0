' A text display control that switches into an editing state on double-click, using a PART_Edit
' TextBox wired up in OnApplyTemplate. IsInEditMode is coerced to False while IsEditable is off,
' and turning edit mode on snapshots Text so Escape can restore it. Return, Escape, or losing
' focus after the box actually received it end editing. FormattedText is a read-only value
' recomputed from Text and TextFormat whenever either changes.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

<TemplatePart(Name:="PART_Edit", Type:=GetType(TextBox))>
<TemplatePart(Name:="PART_Display", Type:=GetType(TextBlock))>
Public Class EditableTextBlock
	Inherits Control

	#Region "Dependency Properties"

	''' <summary>
	''' Defaults to True; switching it to False also forces IsInEditMode off through
	''' OnEditableChanged.
	''' </summary>
	Public Shared ReadOnly IsEditableProperty As DependencyProperty = DependencyProperty.Register("IsEditable", GetType(Boolean),
		GetType(EditableTextBlock), New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.None, AddressOf OnEditableChanged))

	''' <summary>
	''' CoerceEditMode runs on every set, so requesting True on a non-editable block still yields
	''' False.
	''' </summary>
	Public Shared ReadOnly IsInEditModeProperty As DependencyProperty = DependencyProperty.Register("IsInEditMode", GetType(Boolean),
		GetType(EditableTextBlock), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.AffectsRender,
		AddressOf OnEditModeChanged, AddressOf CoerceEditMode))

	Public Shared ReadOnly TextProperty As DependencyProperty = DependencyProperty.Register("Text", GetType(String),
		GetType(EditableTextBlock), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.None, AddressOf UpdateFormattedText))

	Public Shared ReadOnly TextFormatProperty As DependencyProperty = DependencyProperty.Register("TextFormat", GetType(String),
		GetType(EditableTextBlock), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None, AddressOf UpdateFormattedText))

	''' <summary>
	''' The key stays private so only UpdateFormattedText can write FormattedText; callers see the
	''' public read-only property.
	''' </summary>
	Private Shared ReadOnly FormattedTextPropertyKey As DependencyPropertyKey =
		DependencyProperty.RegisterReadOnly("FormattedText", GetType(String), GetType(EditableTextBlock), New FrameworkPropertyMetadata(""))

	Public Shared ReadOnly FormattedTextProperty As DependencyProperty = FormattedTextPropertyKey.DependencyProperty

	#End Region

	#Region "Property Accessor Implementation"

	Public Property IsEditable As Boolean
		Get
			Return CBool(GetValue(IsEditableProperty))
		End Get
		Set(value As Boolean)
			SetValue(IsEditableProperty, value)
		End Set
	End Property

	Public Property IsInEditMode As Boolean
		Get
			Return CBool(GetValue(IsInEditModeProperty))
		End Get
		Set(value As Boolean)
			SetValue(IsInEditModeProperty, value)
		End Set
	End Property

	Public Property Text As String
		Get
			Return DirectCast(GetValue(TextProperty), String)
		End Get
		Set(value As String)
			SetValue(TextProperty, value)
		End Set
	End Property

	Public Property TextFormat As String
		Get
			Return CStr(GetValue(TextFormatProperty))
		End Get
		Set(value As String)
			SetValue(TextFormatProperty, value)
		End Set
	End Property

	Public ReadOnly Property FormattedText As String
		Get
			Return CStr(GetValue(FormattedTextProperty))
		End Get
	End Property

	#End Region

	''' <summary>
	''' Text captured at the moment edit mode turns on; Escape writes it back.
	''' </summary>
	Private _oldText As String
	''' <summary>
	''' Set once the edit box gets focus while editing, so a LostFocus that arrives before the box
	''' was ever focused does not end the edit.
	''' </summary>
	Private _editReceivedFocus As Boolean

	''' <summary>
	''' Makes WPF look up the default style keyed by this type, which must supply the template
	''' holding PART_Edit and PART_Display.
	''' </summary>
	Shared Sub New()
		DefaultStyleKeyProperty.OverrideMetadata(GetType(EditableTextBlock), New FrameworkPropertyMetadata(GetType(EditableTextBlock)))
	End Sub

	Private Shared Sub OnEditableChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
		If Not CBool(e.NewValue) Then
			Dim block As EditableTextBlock = TryCast(d, EditableTextBlock)
			If block IsNot Nothing Then
				block.IsInEditMode = False
			End If
		End If
	End Sub

	Private Shared Sub OnEditModeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim block As EditableTextBlock = TryCast(d, EditableTextBlock)
		If block Is Nothing Then
			Exit Sub
		End If

		If CBool(e.NewValue) Then
			block._oldText = block.Text
		End If
	End Sub

	''' <summary>
	''' Example: IsEditable False and a request for True returns False; with IsEditable True the
	''' requested value passes through unchanged.
	''' </summary>
	Private Shared Function CoerceEditMode(d As DependencyObject, baseValue As Object) As Object
		Dim block As EditableTextBlock = TryCast(d, EditableTextBlock)
		If block Is Nothing Then
			Return baseValue
		End If

		If block.IsEditable Then
			Return baseValue
		End If

		Return False
	End Function

	''' <summary>
	''' Shared by the Text and TextFormat change callbacks. With an empty or null TextFormat,
	''' FormattedText equals Text; with TextFormat "{0} items" and Text "5" it becomes "5 items",
	''' formatted with the current culture.
	''' </summary>
	Private Shared Sub UpdateFormattedText(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim block As EditableTextBlock = TryCast(d, EditableTextBlock)
		If block Is Nothing Then
			Exit Sub
		End If

		Dim formattedText As String

		If String.IsNullOrEmpty(block.TextFormat) Then
			formattedText = block.Text
		Else
			formattedText = String.Format(CultureInfo.CurrentCulture, block.TextFormat, block.Text)
		End If

		block.SetValue(FormattedTextPropertyKey, formattedText)
	End Sub

	Public Overrides Sub OnApplyTemplate()
		MyBase.OnApplyTemplate()

		' If the template has no PART_Edit TextBox, no handlers are attached and the keyboard and
		' focus handling below never runs.
		Dim editBox As TextBox = TryCast(MyBase.GetTemplateChild("PART_Edit"), TextBox)
		If editBox IsNot Nothing Then
			AddHandler editBox.IsVisibleChanged, AddressOf PART_EditVisiblityChanged
			AddHandler editBox.KeyDown, AddressOf PART_EditKeyDown
			AddHandler editBox.LostFocus, AddressOf PART_EditLostFocus
			AddHandler editBox.GotFocus, AddressOf PART_EditGotFocus
		End If
	End Sub

	''' <summary>
	''' Each time the edit box becomes visible it takes focus and selects its whole content, so
	''' typing replaces the old value.
	''' </summary>
	Private Sub PART_EditVisiblityChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
		Dim editBox As TextBox = DirectCast(sender, TextBox)
		If editBox.IsVisible Then
			editBox.Focus()
			editBox.SelectAll()
		End If
	End Sub

	''' <summary>
	''' Return leaves edit mode with the typed Text kept; Escape leaves it and restores _oldText.
	''' Both mark the key handled so it does not route further.
	''' </summary>
	Private Sub PART_EditKeyDown(sender As Object, e As KeyEventArgs)
		If e.Key = Key.Return Then
			IsInEditMode = False
			e.Handled = True

			Exit Sub
		End If

		If e.Key = Key.Escape Then
			IsInEditMode = False
			Text = _oldText
			e.Handled = True
		End If
	End Sub

	Private Sub PART_EditGotFocus(sender As Object, e As RoutedEventArgs)
		If IsInEditMode Then
			_editReceivedFocus = True

			Dim editBox As TextBox = DirectCast(sender, TextBox)
			editBox.SelectAll()
		End If
	End Sub

	Private Sub PART_EditLostFocus(sender As Object, e As RoutedEventArgs)
		If _editReceivedFocus Then
			IsInEditMode = False
		End If
	End Sub

	''' <summary>
	''' The focus flag is reset only on a fresh entry, so a double-click during an edit does not
	''' forget that the box already had focus.
	''' </summary>
	Private Sub EnterEditMode(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseDoubleClick
		If Not IsInEditMode Then
			_editReceivedFocus = False
		End If
		IsInEditMode = True
	End Sub
End Class
