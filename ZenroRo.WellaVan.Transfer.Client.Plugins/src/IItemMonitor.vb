' Callback contract notified as items of type T are added, removed or replaced.
Imports ZenroRo.WellaVan.Transfer.Core

Public Interface IItemMonitor(Of T As TransferItem)
	Sub ItemAdded(item As T)
	Sub ItemRemoved(item As T)
	Sub ItemReplaced(oldItem As T, newItem As T)
End Interface
