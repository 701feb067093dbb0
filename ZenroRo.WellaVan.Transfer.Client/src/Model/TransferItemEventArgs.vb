' Carries one TransferItem-derived item, fixed at construction and read through Item, as an event
' payload.
Imports ZenroRo.WellaVan.Transfer.Core

Namespace Model
Friend NotInheritable Class TransferItemEventArgs(Of T As TransferItem)
  Inherits EventArgs

  Public Sub New(item As T)
    _item = item
  End Sub

  Public ReadOnly Property Item As T
    Get
      Return _item
    End Get
  End Property
  Private ReadOnly _item As T

End Class
End Namespace
