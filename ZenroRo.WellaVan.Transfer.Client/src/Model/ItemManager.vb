' Keeps a client-side cache of transfer items keyed by Id, in step with a server reached through
' the base class's TryClientOperation. Server-pushed notifications arrive through IItemEventSink:
' adds, replacements and removals update the cache and raise the matching events, and property
' changes are written into cached items by reflection along a dotted property path. Single-item
' reads use the cache first and fall back to the server, while GetItems rebuilds the whole cache.
' Derived classes supply the TraceSource used for logging and may override OnAdd.
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services
Imports System.Diagnostics
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Model
    Partial Friend MustInherit Class ItemManager(Of T As TransferItem, TManager As IItemManager(Of T))
        Inherits ClientBase(Of TManager)
        Implements IItemEventSink
        Implements IItemManager(Of T)

        ''' <summary>
        ''' Matches a path segment such as "Targets[2]": group 1 is the property name and group 2
        ''' the decimal list index.
        ''' </summary>
        Private Shared ReadOnly _indexerPattern As Regex = New Regex("([^\[]+)\[(\d+)\]")
        Private ReadOnly _items As Dictionary(Of Guid, T)

        Protected Sub New(uri As String)
            MyBase.New(uri)
            _items = New Dictionary(Of Guid, T)
        End Sub

        ''' <summary>
        ''' Throws KeyNotFoundException for an Id that is not cached, so callers check ItemExists
        ''' first.
        ''' </summary>
        Default Protected ReadOnly Property Item(id As Guid) As T
            Get
                Return _items(id)
            End Get
        End Property

        Protected Function ItemExists(id As Guid) As Boolean
            Return _items.ContainsKey(id)
        End Function

        Protected MustOverride ReadOnly Property TraceSource As TraceSource

        Public Event ItemAdded As EventHandler(Of TransferItemEventArgs(Of T))
        Public Event ItemRemoved As EventHandler(Of TransferItemEventArgs(Of T))
        Public Event ItemReplaced As EventHandler(Of TransferItemEventArgs(Of T))

        ''' <summary>
        ''' Called from AddItem for both new and overwritten entries, so ItemAdded also fires when
        ''' an existing Id is replaced that way.
        ''' </summary>
        Protected Overridable Sub OnAdd(item As T)
            RaiseEvent ItemAdded(Me, New TransferItemEventArgs(Of T)(item))
        End Sub

        ''' <summary>
        ''' Case-insensitive match against cached items only. Passes when no item has the name, or
        ''' when the first match is the item being edited. With cached "Alpha" under Id A, ("alpha",
        ''' A) gives True and ("alpha", B) gives False.
        ''' </summary>
        Public Function CheckUniqueName(name As String, currentId As Guid) As Boolean
            Dim i = _items.Values.FirstOrDefault(Function(j) String.Equals(j.Name, name, StringComparison.OrdinalIgnoreCase))
            If i Is Nothing Then
                Return True
            Else
                Return i.Id = currentId
            End If
        End Function

        Private Sub OnItemAdded(id As Guid) Implements IItemEventSink.OnAdded
            TraceSource.TraceEvent(TraceEventType.Information, 0, "Item {0} added", id)
            ' A fresh copy is always fetched from the server, even for an Id already in the cache.
            Dim item = TryClientOperation(Function(client) client.GetItem(id))
            ' A known Id raises ItemReplaced; a new one, or a Nothing reply, goes through AddItem,
            ' which raises ItemAdded only for a real item.
            If item IsNot Nothing AndAlso _items.ContainsKey(id) Then
                _items(id) = item
                RaiseEvent ItemReplaced(Me, New TransferItemEventArgs(Of T)(item))
            Else
                AddItem(item)
            End If
        End Sub

        Private Sub OnItemRemoved(id As Guid) Implements IItemEventSink.OnRemoved
            Dim item As T = Nothing
            If _items.TryGetValue(id, item) Then
                _items.Remove(id)
                TraceSource.TraceEvent(TraceEventType.Information, 0, "Item {0} removed", id)
                RaiseEvent ItemRemoved(Me, New TransferItemEventArgs(Of T)(item))
            End If
        End Sub

        Private Sub OnInfoPropertyChanged(itemId As Guid, propertyName As String, newValue As Object) Implements IItemEventSink.OnInfoPropertyChanged
            TraceSource.TraceEvent(TraceEventType.Information, 0, "Info property {1} of item {0} changed to {2}", itemId, propertyName, newValue)
            Dim item As T = Nothing
            If _items.TryGetValue(itemId, item) Then
                ' The dotted path is resolved relative to the item's Info object, not the item
                ' itself.
                SetPropertyValue(item.Info, newValue, propertyName.Split("."c))
            End If
        End Sub

        Private Sub OnItemPropertyChanged(id As Guid, propertyName As String, newValue As Object) Implements IItemEventSink.OnItemPropertyChanged
            TraceSource.TraceEvent(TraceEventType.Information, 0, "Item {0} property {1} changed to {2}", id, propertyName, newValue)
            Dim item As T = Nothing
            If _items.TryGetValue(id, item) Then
                SetPropertyValue(item, newValue, propertyName.Split("."c))
            End If
        End Sub

        ''' <summary>
        ''' Walks the path one segment at a time. For "Targets[1].Name" the chain is ["Targets[1]",
        ''' "Name"]: the first segment reads property Targets, casts it to IList and takes element
        ''' 1, then the call recurses with ["Name"] and sets Name on that element. Index syntax is
        ''' only handled before the last segment; the last one is always a plain property set.
        ''' </summary>
        Private Sub SetPropertyValue(item As Object, newValue As Object, propertyChain() As String)
            If propertyChain.Length = 1 Then
                item.GetType().GetProperty(propertyChain(0)).SetValue(item, newValue, Nothing)
            Else
                Dim propertyValue As Object
                Dim m = _indexerPattern.Match(propertyChain(0))
                If m.Success Then
                    Dim propName = m.Groups(1).Value
                    Dim idx = Integer.Parse(m.Groups(2).Value, CultureInfo.InvariantCulture)
                    propertyValue = item.GetType().GetProperty(propName).GetValue(item, Nothing)
                    propertyValue = DirectCast(propertyValue, IList)(idx)
                Else
                    propertyValue = item.GetType().GetProperty(propertyChain(0)).GetValue(item, Nothing)
                End If

                ' The upper bound is Length - 2, so the array has Length - 1 slots: the chain
                ' without its first segment.
                Dim chain(propertyChain.Length - 1 - 1) As String
                Array.Copy(propertyChain, 1, chain, 0, chain.Length)
                SetPropertyValue(propertyValue, newValue, chain)
            End If
        End Sub

        ''' <summary>
        ''' Nothing is ignored. An existing Id is overwritten rather than added, and OnAdd runs in
        ''' both cases.
        ''' </summary>
        Protected Sub AddItem(item As T)
            If Not item Is Nothing Then
                If _items.ContainsKey(item.Id) Then
                    _items(item.Id) = item
                Else
                    _items.Add(item.Id, item)
                End If
                OnAdd(item)
            End If
        End Sub

        Private Sub AddItemFromServer(item As T) Implements IItemManager(Of T).AddItem
            AddItem(item)
        End Sub

        Private Sub IItemManager_Delete(id As Guid) Implements IItemManager(Of T).Delete
            TryClientOperation(Sub(c) c.Delete(id))
        End Sub

        Public Function GetItem(id As Guid) As T Implements IItemManager(Of T).GetItem
            If _items.ContainsKey(id) Then
                Return _items(id)
            Else
                ' On a cache miss the server copy is cached. A Nothing reply is not cached and is
                ' returned as is.
                Dim item = TryClientOperation(Function(c) c.GetItem(id))
                AddItem(item)
                Return item
            End If
        End Function

        Public Function GetItems() As IEnumerable(Of T) Implements IItemManager(Of T).GetItems
            Dim items = TryClientOperation(Function(client) client.GetItems())
            ' The cache is cleared only after the server reply is in hand, then refilled, so items
            ' the server no longer lists are dropped.
            _items.Clear()
            For Each i In items
                AddItem(i)
            Next
            ' Returns the dictionary's live value collection, so later cache changes show through
            ' it.
            Return _items.Values
        End Function

        Public Function GetItemTypes() As IEnumerable(Of String) Implements IItemManager(Of T).GetItemTypes
            Return TryClientOperation(Function(client) client.GetItemTypes())
        End Function

        Public Sub Rename(id As Guid, name As String) Implements IItemManager(Of T).Rename
            Dim item As T = Nothing
            If _items.TryGetValue(id, item) Then
                ' The cached name changes before the server call, whatever that call's outcome.
                item.Name = name
            End If
            TryClientOperation(Sub(c) c.Rename(id, name))
        End Sub

        Public Sub UpdateInfo(id As Guid, info As Object) Implements IItemManager(Of T).UpdateInfo
            ' The cache is left unchanged here; cached Info only changes through
            ' OnInfoPropertyChanged.
            TryClientOperation(Sub(client) client.UpdateInfo(id, info))
        End Sub
    End Class
End Namespace
