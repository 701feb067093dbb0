' Holds a checked description of one editable property's UI: the property name, its label, the
' control type to create, and the dependency property on that control that carries the value. The
' constructor tests all four inputs and throws before storing anything, so these four are set on
' every instance and stay read-only afterwards. OtherSetup and ToolTip are optional settable
' extras. OtherSetup receives a Control for setup beyond the value itself, as
' ListSelectUIDefinition uses it.
Imports System.Windows
Imports System.Windows.Controls
Imports ZenroRo.Extensions

Namespace Configuration
   Public Class PropertyUIDefinition
      Sub New(propertyName As String, label As String, controlType As Type, controlProperty As DependencyProperty)
         ' An empty string is rejected here as well as Nothing, and both cases raise
         ' ArgumentNullException.
         If String.IsNullOrEmpty(propertyName) Then _
            Throw New ArgumentNullException("propertyName")

         If String.IsNullOrEmpty(label) Then _
            Throw New ArgumentNullException("label")

         If controlType Is Nothing Then _
            Throw New ArgumentNullException("controlType")

         If Not controlType.CanAssignToClass(GetType(Control)) Then _
            Throw New ArgumentOutOfRangeException("controlType", My.Resources.PropUIInvalidType)

         ' This null test has to come before the owner-type check below, which reads
         ' controlProperty.OwnerType.
         If controlProperty Is Nothing Then _
            Throw New ArgumentNullException("controlProperty")

         ' The property's OwnerType is tested against the control type with the same extension. A
         ' mismatch raises ArgumentException, not ArgumentOutOfRangeException.
         If Not controlType.CanAssignToClass(controlProperty.OwnerType) Then _
            Throw New ArgumentException(My.Resources.PropUIInvalidProperty)

         Me._propertyName = propertyName
         Me._label = label
         Me._controlType = controlType
         Me._controlProperty = controlProperty
      End Sub

      Public ReadOnly Property PropertyName As String
         Get
            Return Me._propertyName
         End Get
      End Property

      Public ReadOnly Property Label As String
         Get
            Return Me._label
         End Get
      End Property

      Public ReadOnly Property ControlType As Type
         Get
            Return Me._controlType
         End Get
      End Property

      Public ReadOnly Property ControlProperty As DependencyProperty
         Get
            Return Me._controlProperty
         End Get
      End Property

      Public Property OtherSetup As Action(Of Control)
         Get
            Return Me._otherSetup
         End Get
         Set(value As Action(Of Control))
            Me._otherSetup = value
         End Set
      End Property

      Public Property ToolTip As String
         Get
            Return Me._toolTip
         End Get
         Set(value As String)
            Me._toolTip = value
         End Set
      End Property

      Private _propertyName As String
      Private _label As String
      Private _controlType As Type
      Private _controlProperty As DependencyProperty
      Private _otherSetup As Action(Of Control)
      Private _toolTip As String
   End Class
End Namespace
