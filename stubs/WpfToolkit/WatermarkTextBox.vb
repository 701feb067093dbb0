' Stand-in for the Extended WPF Toolkit's WatermarkTextBox (the toolkit is not to be had here):
' a TextBox that shows its Watermark while it is empty and has no keyboard focus.
Imports System.Windows
Imports System.Windows.Controls

Public Class WatermarkTextBox
    Inherits TextBox

    Public Shared ReadOnly WatermarkProperty As DependencyProperty =
        DependencyProperty.Register("Watermark", GetType(Object), GetType(WatermarkTextBox), New PropertyMetadata(Nothing))

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(WatermarkTextBox), New FrameworkPropertyMetadata(GetType(WatermarkTextBox)))
    End Sub

    Public Property Watermark As Object
        Get
            Return GetValue(WatermarkProperty)
        End Get
        Set(value As Object)
            SetValue(WatermarkProperty, value)
        End Set
    End Property
End Class
