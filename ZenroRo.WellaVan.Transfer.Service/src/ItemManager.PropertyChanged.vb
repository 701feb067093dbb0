Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services
Imports System.ComponentModel

Partial Friend MustInherit Class ItemManager(Of TItem As TransferItem, TSource, TSink As IItemEventSink, TEvents As {TransferItemEventSource(Of TItem, TSink), TSource, New})

    ''' <summary>
    ''' A change to a managed item goes to the clients and is saved.
    ''' </summary>
    Private Sub ItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Me._eventSource.OnItemPropertyChanged(DirectCast(sender, TItem), e)
        Me.OnSaveDataChanged()
    End Sub

    ''' <summary>
    ''' A change inside an item's info goes to the clients and is saved.
    ''' </summary>
    Private Sub InfoPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Me._eventSource.OnInfoPropertyChanged(DirectCast(sender, TItem), e)
        Me.OnSaveDataChanged()
    End Sub
End Class
