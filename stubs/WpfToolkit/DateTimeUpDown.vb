' Stand-in for the Extended WPF Toolkit's DateTimeUpDown (the toolkit is not to be had here):
' Value is shown in the WatermarkTextBox PART_TextBox of its template. Typed text becomes Value
' on Enter or when the box loses focus.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

<TemplatePart(Name:="PART_TextBox", Type:=GetType(TextBox))>
Public Class DateTimeUpDown
    Inherits Control

    Public Shared ReadOnly ValueProperty As DependencyProperty =
        DependencyProperty.Register("Value", GetType(DateTime?), GetType(DateTimeUpDown),
                                    New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnDisplayChanged))

    Private _textBox As TextBox

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(DateTimeUpDown), New FrameworkPropertyMetadata(GetType(DateTimeUpDown)))
    End Sub

    Public Property Value As DateTime?
        Get
            Return CType(GetValue(ValueProperty), DateTime?)
        End Get
        Set(value As DateTime?)
            SetValue(ValueProperty, value)
        End Set
    End Property

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        If _textBox IsNot Nothing Then
            RemoveHandler _textBox.LostFocus, AddressOf TextBoxLostFocus
            RemoveHandler _textBox.PreviewKeyDown, AddressOf TextBoxKeyDown
        End If
        _textBox = TryCast(GetTemplateChild("PART_TextBox"), TextBox)
        If _textBox IsNot Nothing Then
            AddHandler _textBox.LostFocus, AddressOf TextBoxLostFocus
            AddHandler _textBox.PreviewKeyDown, AddressOf TextBoxKeyDown
        End If
        UpdateText()
    End Sub

    Private Shared Sub OnDisplayChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, DateTimeUpDown).UpdateText()
    End Sub

    Private Sub UpdateText()
        If _textBox Is Nothing Then Return
        _textBox.Text = If(Value.HasValue, Value.Value.ToString("g", CultureInfo.CurrentCulture), String.Empty)
    End Sub

    Private Sub CommitText()
        Dim parsed As DateTime
        If String.IsNullOrWhiteSpace(_textBox.Text) Then
            Value = Nothing
        ElseIf DateTime.TryParse(_textBox.Text, CultureInfo.CurrentCulture, DateTimeStyles.None, parsed) Then
            Value = parsed
        End If
        ' Text that does not parse goes back to the current value.
        UpdateText()
    End Sub

    Private Sub TextBoxLostFocus(sender As Object, e As RoutedEventArgs)
        CommitText()
    End Sub

    Private Sub TextBoxKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then CommitText()
    End Sub
End Class
