Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Shows one of its items at a time: the current item of its items' view, with ItemTemplate or
''' ItemTemplateSelector. A list above it (DisplayMemberPath names what it shows) picks the
''' current item; MoveCurrentToFirst and MoveCurrentToLast pick it from code.
''' </summary>
Public Class CurrentItemControl
	Inherits ItemsControl

	Shared Sub New()
		DefaultStyleKeyProperty.OverrideMetadata(GetType(CurrentItemControl), New FrameworkPropertyMetadata(GetType(CurrentItemControl)))
	End Sub

	Public Function MoveCurrentToFirst() As Boolean
		Return Items.MoveCurrentToFirst()
	End Function

	Public Function MoveCurrentToLast() As Boolean
		Return Items.MoveCurrentToLast()
	End Function
End Class
