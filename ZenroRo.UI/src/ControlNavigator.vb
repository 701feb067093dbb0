Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' Allows for spatial focus navigation between controls in applications where
''' such navigation should exist (for example, devices with a keypad).
''' </summary>
Public Class ControlNavigator
   Inherits DependencyObject

   ''' <summary>
   ''' Control used for horizontal navigation to the left.
   ''' </summary>
   Public Shared ReadOnly LeftProperty As DependencyProperty = _
      DependencyProperty.RegisterAttached("Left", GetType(UIElement), GetType(ControlNavigator), New FrameworkPropertyMetadata(Nothing, AddressOf ControlNavigator.LeftChanged))

   ''' <summary>
   ''' Control used for horizontal navigation to the right.
   ''' </summary>
   Public Shared ReadOnly RightProperty As DependencyProperty = _
      DependencyProperty.RegisterAttached("Right", GetType(UIElement), GetType(ControlNavigator), New FrameworkPropertyMetadata(Nothing, AddressOf ControlNavigator.RightChanged))

   ''' <summary>
   ''' Control used for vertical navigation above.
   ''' </summary>
   Public Shared ReadOnly UpProperty As DependencyProperty = _
      DependencyProperty.RegisterAttached("Up", GetType(UIElement), GetType(ControlNavigator), New FrameworkPropertyMetadata(Nothing, AddressOf ControlNavigator.UpChanged))

   ''' <summary>
   ''' Control used for vertical navigation below.
   ''' </summary>
   Public Shared ReadOnly DownProperty As DependencyProperty = _
      DependencyProperty.RegisterAttached("Down", GetType(UIElement), GetType(ControlNavigator), New FrameworkPropertyMetadata(Nothing, AddressOf ControlNavigator.DownChanged))

   ''' <summary>
   ''' Action when the "enter" key is pressed on the current control.
   ''' </summary>
   Public Shared ReadOnly EnterKeyProperty As DependencyProperty =
      DependencyProperty.RegisterAttached("EnterKey", GetType(Key), GetType(ControlNavigator),
                                  New FrameworkPropertyMetadata(Key.None, FrameworkPropertyMetadataOptions.Inherits))

   ''' <summary>
   ''' Attaches a condition, which must return True for navigation to move from the control.
   ''' </summary>
   Public Shared ReadOnly CanMoveProperty As DependencyProperty =
      DependencyProperty.RegisterAttached("CanMove", GetType(Func(Of UIElement, Key, Boolean)), GetType(ControlNavigator),
                                  New FrameworkPropertyMetadata(CType(Nothing, PropertyChangedCallback)))

   ''' <summary>
   ''' Gets the control for left navigation.
   ''' </summary>
   Public Shared Function GetLeft(element As UIElement) As UIElement
      If element Is Nothing Then Throw New ArgumentNullException("element")
      Return CType(element.GetValue(LeftProperty), UIElement)
   End Function

   ''' <summary>
   ''' Sets the control for left navigation.
   ''' </summary>
   Public Shared Sub SetLeft(element As UIElement, value As UIElement)
      If element Is Nothing Then Throw New ArgumentNullException("element")
      element.SetValue(LeftProperty, value)
   End Sub

   ''' <summary>
   ''' Gets the control for right navigation.
   ''' </summary>
   Public Shared Function GetRight(element As UIElement) As UIElement
      If element Is Nothing Then Throw New ArgumentNullException("element")
      Return CType(element.GetValue(RightProperty), UIElement)
   End Function

   ''' <summary>
   ''' Sets the control for right navigation.
   ''' </summary>
   Public Shared Sub SetRight(element As UIElement, value As UIElement)
      If element Is Nothing Then Throw New ArgumentNullException("element")
      element.SetValue(RightProperty, value)
   End Sub

   ''' <summary>
   ''' Gets the control for upward navigation.
   ''' </summary>
   Public Shared Function GetUp(element As UIElement) As UIElement
      If element Is Nothing Then Throw New ArgumentNullException("element")
      Return CType(element.GetValue(UpProperty), UIElement)
   End Function

   ''' <summary>
   ''' Sets the control for upward navigation.
   ''' </summary>
   Public Shared Sub SetUp(element As UIElement, value As UIElement)
      If element Is Nothing Then Throw New ArgumentNullException("element")
      element.SetValue(UpProperty, value)
   End Sub

   ''' <summary>
   ''' Gets the control for downward navigation.
   ''' </summary>
   Public Shared Function GetDown(element As UIElement) As UIElement
      If element Is Nothing Then Throw New ArgumentNullException("element")
      Return CType(element.GetValue(DownProperty), UIElement)
   End Function

   ''' <summary>
   ''' Sets the control for downward navigation.
   ''' </summary>
   Public Shared Sub SetDown(element As UIElement, value As UIElement)
      If element Is Nothing Then Throw New ArgumentNullException("element")
      element.SetValue(DownProperty, value)
   End Sub

   ''' <summary>
   ''' Gets the key used in place of the Enter key for spatial navigation.
   ''' </summary>
   Public Shared Function GetEnterKey(element As UIElement) As Key
      If element Is Nothing Then Throw New ArgumentNullException("element")
      Return CType(element.GetValue(ControlNavigator.EnterKeyProperty), Key)
   End Function

   ''' <summary>
   ''' Sets the key used in place of the Enter key for spatial navigation.
   ''' </summary>
   Public Shared Sub SetEnterKey(element As UIElement, value As Key)
      If element Is Nothing Then Throw New ArgumentNullException("element")
      element.SetValue(ControlNavigator.EnterKeyProperty, value)
   End Sub

   ''' <summary>
   ''' Gets the condition for spatial navigation.
   ''' </summary>
   Public Shared Function GetCanMove(element As UIElement) As Func(Of UIElement, Key, Boolean)
      If element Is Nothing Then Throw New ArgumentNullException("element")
      Return CType(element.GetValue(ControlNavigator.CanMoveProperty), Func(Of UIElement, Key, Boolean))
   End Function

   ''' <summary>
   ''' Sets the condition for spatial navigation.
   ''' </summary>
   Public Shared Sub SetCanMove(element As UIElement, value As Func(Of UIElement, Key, Boolean))
      If element Is Nothing Then Throw New ArgumentNullException("element")
      element.SetValue(ControlNavigator.CanMoveProperty, value)
   End Sub

   ''' <summary>
   ''' Each direction's callback passes its own property, so UpdateHandler checks only the other
   ''' three directions.
   ''' </summary>
   Private Shared Sub LeftChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
      ControlNavigator.UpdateHandler(d, e, LeftProperty)
   End Sub

   Private Shared Sub RightChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
      ControlNavigator.UpdateHandler(d, e, RightProperty)
   End Sub

   Private Shared Sub UpChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
      ControlNavigator.UpdateHandler(d, e, UpProperty)
   End Sub

   Private Shared Sub DownChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
      ControlNavigator.UpdateHandler(d, e, DownProperty)
   End Sub

   ''' <summary>
   ''' True if any direction other than ignore has a target, which means the key handler is
   ''' already attached.
   ''' </summary>
   Private Shared Function HasControls(element As UIElement, ignore As DependencyProperty) As Boolean
      Dim retVal As Boolean
      If Not ignore Is LeftProperty Then retVal = retVal Or element.GetValue(LeftProperty) IsNot Nothing
      If Not ignore Is RightProperty Then retVal = retVal Or element.GetValue(RightProperty) IsNot Nothing
      If Not ignore Is UpProperty Then retVal = retVal Or element.GetValue(UpProperty) IsNot Nothing
      If Not ignore Is DownProperty Then retVal = retVal Or element.GetValue(DownProperty) IsNot Nothing
      Return retVal
   End Function

   ''' <summary>
   ''' Keeps exactly one PreviewKeyDown handler per element. It is added when the first direction
   ''' gets a target and removed when the last one is cleared. While another direction is still
   ''' set, the handler already exists and stays. Replacing one target with another changes
   ''' nothing, since only a change from Nothing to a target, or back, is acted on.
   ''' </summary>
   Private Shared Sub UpdateHandler(d As DependencyObject, e As DependencyPropertyChangedEventArgs, ignore As DependencyProperty)
      ' These properties can be set on any DependencyObject, but only UIElements raise key
      ' events, so other objects get no handler.
      Dim el = TryCast(d, UIElement)
      If el Is Nothing Then Return
      If HasControls(el, ignore) Then Return

      If e.NewValue Is Nothing Then
         ' A new delegate to the same shared method compares equal, so this removes the handler
         ' added below.
         If e.OldValue IsNot Nothing Then RemoveHandler el.PreviewKeyDown, AddressOf NavigateControl
      Else
         If e.OldValue Is Nothing Then AddHandler el.PreviewKeyDown, AddressOf NavigateControl
      End If
   End Sub

   ''' <summary>
   ''' Runs on the tunnelling PreviewKeyDown, before the focused control handles the key itself.
   ''' </summary>
   Private Shared Sub NavigateControl(sender As Object, e As KeyEventArgs)
      Dim src = TryCast(sender, UIElement)
      If src Is Nothing Then Return

      Dim pressedKey = e.Key
      ' EnterKey is an inherited property, so a value set on an ancestor applies here. For
      ' example, EnterKey = Key.Down on a window makes Enter act as the Down arrow. The
      ' default, Key.None, matches no direction, which leaves Enter to the control.
      If pressedKey = Key.Enter Then
         pressedKey = CType(src.GetValue(EnterKeyProperty), Key)
      End If

      Dim nextControl As UIElement
      Select Case pressedKey
         Case Key.Left
            nextControl = TryCast(src.GetValue(LeftProperty), UIElement)

         Case Key.Right
            nextControl = TryCast(src.GetValue(RightProperty), UIElement)

         Case Key.Up
            nextControl = TryCast(src.GetValue(UpProperty), UIElement)

         Case Key.Down
            nextControl = TryCast(src.GetValue(DownProperty), UIElement)

         Case Else
            nextControl = Nothing
      End Select

      ' Keys with no target in their direction are left unhandled and reach the control as
      ' usual.
      If nextControl IsNot Nothing Then
         ' CanMove receives the key after Enter substitution, for example Key.Down rather than
         ' Key.Enter. If it returns False, the key is left unhandled.
         Dim canMove = CType(src.GetValue(CanMoveProperty), Func(Of UIElement, Key, Boolean))
         If canMove IsNot Nothing AndAlso Not canMove(src, pressedKey) Then Return

         nextControl.Focus()
         ' Marking the key handled stops the arrow from also acting inside the source control,
         ' such as moving a text box caret. Handled is set whatever Focus returns.
         e.Handled = True
      End If
   End Sub
End Class
