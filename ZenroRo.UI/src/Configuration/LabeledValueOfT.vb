Namespace Configuration
   ''' <summary>
   ''' A value with the label a list shows for it.
   ''' </summary>
   Public Class LabeledValue(Of T)
      Public Sub New(label As String, value As T)
         Me._label = label
         Me._value = value
      End Sub

      Public ReadOnly Property Label As String
         Get
            Return Me._label
         End Get
      End Property

      Public ReadOnly Property Value As T
         Get
            Return Me._value
         End Get
      End Property

      ''' <summary>
      ''' A combo box without a template shows the label.
      ''' </summary>
      Public Overrides Function ToString() As String
         Return Me._label
      End Function

      Private _label As String
      Private _value As T
   End Class
End Namespace
