' Describes a combo box whose selected item carries the named property, and fills the combo box's
' item list with the supplied source through the OtherSetup hook.
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Namespace Configuration
   Public Class ListSelectUIDefinition
      Inherits PropertyUIDefinition

      Sub New(propertyName As String, label As String, selectionSource As IEnumerable)
         MyBase.New(propertyName, label, GetType(ComboBox), Selector.SelectedItemProperty)

         Me._source = selectionSource
         Me.OtherSetup = AddressOf Me.SetItemsSource
      End Sub

      ''' <summary>
      ''' Runs through OtherSetup on the created control. The cast relies on that control being the
      ''' ComboBox type passed to the base.
      ''' </summary>
      Private Sub SetItemsSource(ctl As Control)
         Dim combo = CType(ctl, ComboBox)
         combo.ItemsSource = Me._source
      End Sub

      Private _source As IEnumerable
   End Class
End Namespace
