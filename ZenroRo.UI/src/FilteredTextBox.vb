Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Acts as a regular text box, but only allows input of selected characters.
''' </summary>
Public Class FilteredTextBox
   Inherits TextBox

   ''' <summary>
   ''' Allows letters to be entered.
   ''' </summary>
   Public Shared ReadOnly AllowLettersProperty As DependencyProperty = _
      DependencyProperty.Register("AllowLetters", GetType(Boolean), GetType(FilteredTextBox), New FrameworkPropertyMetadata(True))

   ''' <summary>
   ''' Allows numbers to be entered
   ''' </summary>
   Public Shared ReadOnly AllowNumbersProperty As DependencyProperty = _
      DependencyProperty.Register("AllowNumbers", GetType(Boolean), GetType(FilteredTextBox), New FrameworkPropertyMetadata(True))

   ''' <summary>
   ''' Allows the entry of any characters in a string.
   ''' </summary>
   Public Shared ReadOnly AllowedCharsProperty As DependencyProperty = _
      DependencyProperty.Register("AllowedChars", GetType(String), GetType(FilteredTextBox), New FrameworkPropertyMetadata(String.Empty))

   Sub New()
      MyBase.New()

      ' PreviewTextInput tunnels before the TextBox inserts text, so marking it handled drops
      ' the input. Pasted text arrives through the pasting event instead.
      Me.AddHandler(UIElement.PreviewTextInputEvent, New TextCompositionEventHandler(AddressOf Me.ProcessTextInput))
      Me.AddHandler(DataObject.PastingEvent, New DataObjectPastingEventHandler(AddressOf Me.ProcessTextPaste))
      ' A typed space raises no PreviewTextInput, so it is checked on key down.
      Me.AddHandler(UIElement.PreviewKeyDownEvent, New KeyEventHandler(AddressOf Me.ProcessKeyDown))
   End Sub

   ''' <summary>
   ''' The control will accept letters.
   ''' </summary>
   Public Property AllowLetters As Boolean
      Get
         Return CType(Me.GetValue(AllowLettersProperty), Boolean)
      End Get
      Set(value As Boolean)
         Me.SetValue(AllowLettersProperty, value)
      End Set
   End Property

   ''' <summary>
   ''' The control will accept numbers.
   ''' </summary>
   Public Property AllowNumbers As Boolean
      Get
         Return CType(Me.GetValue(AllowNumbersProperty), Boolean)
      End Get
      Set(value As Boolean)
         Me.SetValue(AllowNumbersProperty, value)
      End Set
   End Property

   ''' <summary>
   ''' Any characters that should be excepted from filtering.
   ''' </summary>
   Public Property AllowedChars As String
      Get
         Return CType(Me.GetValue(AllowedCharsProperty), String)
      End Get
      Set(value As String)
         Me.SetValue(AllowedCharsProperty, value)
      End Set
   End Property

   Private Sub ProcessTextInput(sender As Object, e As TextCompositionEventArgs)
      ' One disallowed character rejects the whole composition.
      e.Handled = Not Me.TextAllowed(e.Text)
   End Sub

   Private Sub ProcessKeyDown(sender As Object, e As KeyEventArgs)
      If e.Key = Key.Space AndAlso Not Me.TextAllowed(" ") Then
         e.Handled = True
      End If
   End Sub

   Private Sub ProcessTextPaste(sender As Object, e As DataObjectPastingEventArgs)
      Dim text = TryCast(e.DataObject.GetData(GetType(String)), String)
      ' Unlike typed input, an empty paste or one with no string data is cancelled. A paste is
      ' accepted or rejected as a whole and is never trimmed.
      If String.IsNullOrEmpty(text) OrElse Not Me.TextAllowed(text) Then
         e.CancelCommand()
      End If
   End Sub

   Private Function TextAllowed(s As String) As Boolean
      If String.IsNullOrEmpty(s) Then Return True

      Dim c As Char
      For i = 0 To s.Length - 1
         c = s.Chars(i)
         ' A character passes if any rule accepts it. For example, with AllowLetters False,
         ' AllowNumbers True and AllowedChars ".-", "-12.5" is accepted and "1e5" is rejected.
         ' Only the inserted characters are checked, so "1.2.3" is also accepted.
         If Me.AllowLetters AndAlso Char.IsLetter(c) Then Continue For
         If Me.AllowNumbers AndAlso Char.IsDigit(c) Then Continue For
         If Not String.IsNullOrEmpty(Me.AllowedChars) AndAlso Me.AllowedChars.Contains(c) Then Continue For
         ' Control characters always pass, so a pasted tab or line break is accepted even when
         ' every other rule is off.
         If Char.IsControl(c) Then Continue For

         ' none of the exceptions handled the character
         Return False
      Next

      ' made it through the loop without falling out - all characters allowed
      Return True
   End Function
End Class
