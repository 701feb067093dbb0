Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Linq
Imports System.Threading
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

''' <summary>
''' Base class for managing individual bits of custom data to be transferred in the same manner as
''' historical datasets, by applying user customized formats by associated formatter plugins.
''' </summary>
''' <typeparam name="TItem">Type of custom data item being managed.</typeparam>
''' <typeparam name="TSource">Interface used to forward raised events and data.</typeparam>
''' <typeparam name="TSink">Interface used to receive raised events and data.</typeparam>
''' <typeparam name="TEvents">Class which implements <typeparamref name="TSource"/> and <typeparamref name="TSink"/>.</typeparam>
Partial Friend MustInherit Class ItemManager(Of TItem As TransferItem, TSource, TSink As IItemEventSink, TEvents As {TransferItemEventSource(Of TItem, TSink), TSource, New})
    Implements IItemManager(Of TItem), INotifySaveDataChanged

#Region "Private Types"
    Private ReadOnly _items As New Dictionary(Of Guid, TItem)
    ''' <summary>
    ''' A new TEvents is built once per manager through the New constraint, so every item added here
    ''' reports through this one event source.
    ''' </summary>
    Private _eventSource As TEvents = Activator.CreateInstance(Of TEvents)()
#End Region

#Region "Protected Properties"
    Protected MustOverride ReadOnly Property TraceSource As TraceSource
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Gets the available types of items managed by the service.
    ''' </summary>
    ''' <returns>List of available items.</returns>
    Public MustOverride Function GetItemTypes() As IEnumerable(Of String) Implements IItemManager(Of TItem).GetItemTypes

    ''' <summary>
    ''' Sets the item's configuration data.
    ''' </summary>
    ''' <param name="id">Id of item to set.</param>
    ''' <param name="info">Configuration for item to set.</param>
    Public MustOverride Sub UpdateInfo(id As Guid, info As Object) Implements IItemManager(Of TItem).UpdateInfo
#End Region

#Region "Protected Properties"
    ''' <summary>
    ''' Gets the collection of items currently managed by the service.
    ''' </summary>
    Protected ReadOnly Property Items As IDictionary(Of Guid, TItem)
        Get
            Return Me._items
        End Get
    End Property
#End Region

#Region "Protected Methods"
    ''' <summary>
    ''' Registers a newly created item with the collection of managed items.
    ''' </summary>
    ''' <param name="item">Item to register with the collection.</param>
    Protected Overridable Sub AddItem(item As TItem)
        ' Handlers are attached before the item is stored, so a change raised by the Add
        ' notifications below already reaches this manager.
        AddHandler item.PropertyChanged, AddressOf Me.ItemPropertyChanged
        AddHandler item.InfoPropertyChanged, AddressOf Me.InfoPropertyChanged
        ' An Id already present makes Add throw ArgumentException, so none of the added
        ' notifications that follow are raised for it.
        Me._items.Add(item.Id, item)
        ' Clients hear of the new item before the OnAdded hook runs, and the save notification
        ' comes last, once derived state is in place.
        Me._eventSource.OnAdded(item.Id)
        Me.OnAdded(item)
        Me.OnSaveDataChanged()
    End Sub

    Private Sub IItemManager_AddItem(item As TItem) Implements IItemManager(Of TItem).AddItem
        Me.AddItem(item)
    End Sub

    ''' <summary>
    ''' Provides a hook for derived classes to perform any additional processing needed when
    ''' an item is added to the manager.
    ''' </summary>
    ''' <param name="item">Item being added to the manager.</param>
    ''' <remarks>
    ''' Derived classes which need to perform additional processing should implement this
    ''' method, as well as calling the overload to perform base class initialization.
    ''' </remarks>
    Protected Overridable Sub OnAdded(item As TItem)
    End Sub

    ''' <summary>
    ''' Provides a hook for derived classes to perform any additional processing needed when
    ''' an item is to be removed from the manager.
    ''' </summary>
    ''' <param name="item">Item being removed.</param>
    ''' <remarks>
    ''' Derived classes which need to perform additional processing other than complete removal
    ''' from the collection prior to deletion  should implement this method, as well as calling
    ''' the overload to perform base class initialization.
    ''' </remarks>
    Protected Overridable Sub OnRemoved(item As TItem)
    End Sub

    ''' <summary>
    ''' Verifies provided item Id is valid (ie. present in collection) before proceeding
    ''' with any operations taken against the item.
    ''' </summary>
    ''' <param name="id">Id of item to verify.</param>
    ''' <param name="operation">Name of operation which will be applied to the item if the
    ''' specified Id is valid.</param>
    ''' <returns>Target of <paramref name="id"/> if one exists.</returns>
    ''' <exception cref="KeyNotFoundException">Thrown if <paramref name="id"/> is invalid.</exception>
    Protected Function ValidateId(id As Guid, operation As String) As TItem
        Dim item As TItem
        ' A missing id is traced and thrown rather than returned as Nothing, unlike GetItem.
        If Not Me._items.TryGetValue(id, item) Then
            Me.TraceSource.TraceEvent(TraceEventType.Warning, 0, "Attempted to {1} non-existant item {0}.", id, operation)
            Throw New KeyNotFoundException(My.Resources.ItemIdNotFound)
        End If
        Return item
    End Function
#End Region

#Region "Internal Methods"
    ''' <summary>
    ''' Removes all items from the managed collection.
    ''' </summary>
    Friend Sub Clear()
        Me.TraceSource.TraceEvent(TraceEventType.Information, 0, "Clearing all items.")
        ' The keys are copied first because Delete removes entries, and enumerating the live Keys
        ' collection while it changes throws InvalidOperationException.
        For Each id In Me._items.Keys.ToList()
            ' Each deletion raises SaveDataChanged on its own unless the caller wraps Clear in
            ' BeginSaveDataUpdate and EndSaveDataUpdate.
            Me.Delete(id)
        Next
    End Sub
#End Region

#Region "Protected Properties"
    ''' <summary>
    ''' Gets the event source used to raise events back to clients.
    ''' </summary>
    Protected Friend ReadOnly Property EventSource As TEvents
        Get
            Return Me._eventSource
        End Get
    End Property
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Deletes an item from the manager.
    ''' </summary>
    ''' <param name="id">Id of item to delete.</param>
    Public Sub Delete(id As Guid) Implements IItemManager(Of TItem).Delete
        Dim item As TItem
        If Me._items.TryGetValue(id, item) Then
            ' The item leaves the collection before the OnRemoved hook runs, so the hook no longer
            ' finds it in Items. Clients are told only after the hook finishes.
            Me._items.Remove(id)
            Me.TraceSource.TraceEvent(TraceEventType.Information, 0, "Removing {0} {1}", GetType(TItem).Name, id)
            Me.OnRemoved(item)
            Me._eventSource.OnRemoved(id)
            Me.OnSaveDataChanged()
        Else
            ' An unknown id is only traced; no exception is thrown and no save notification is
            ' raised.
            Me.TraceSource.TraceEvent(TraceEventType.Warning, 0, "Remove requested for non-existant item {0}.", id)
        End If
    End Sub

    ''' <summary>
    ''' Gets information for a specific item.
    ''' </summary>
    ''' <param name="id">Id of item to get.</param>
    ''' <returns>Item with specified id, or <b>null</b> if it could not be found.</returns>
    Public Function GetItem(id As Guid) As TItem Implements IItemManager(Of TItem).GetItem
        Dim item As TItem
        If Me._items.TryGetValue(id, item) Then
            Me.TraceSource.TraceEvent(TraceEventType.Verbose, 0, "Getting {0} {1}", GetType(TItem).Name, id)
        Else
            Me.TraceSource.TraceEvent(TraceEventType.Warning, 0, "Invalid item id {0} requested.", id)
        End If
        ' For an unknown id this is the default value, Nothing for the reference type TItem.
        Return item
    End Function

    ''' <summary>
    ''' Gets all items.
    ''' </summary>
    ''' <returns>Items which are currently being managed.</returns>
    Public Function GetItems() As IEnumerable(Of TItem) Implements IItemManager(Of TItem).GetItems
        Me.TraceSource.TraceEvent(TraceEventType.Verbose, 0, "Getting {0} list", GetType(TItem).Name)
        ' This is the live dictionary view, not a copy. Later adds and deletes show through it,
        ' and changing the collection while a caller enumerates it throws.
        Return Me._items.Values
    End Function

    ''' <summary>
    ''' Attempts to rename an item, as long as the new name does not conflict with any other item
    ''' of that type.
    ''' </summary>
    ''' <param name="id">Id of item to rename.</param>
    ''' <param name="name">New name for item.</param>
    Public Sub Rename(id As Guid, name As String) Implements IItemManager(Of TItem).Rename
        ' An unknown id throws KeyNotFoundException from ValidateId before any name is set.
        Me.ValidateId(id, "rename").Name = name
    End Sub
#End Region

#Region "Save Data Update Methods"
    ''' <summary>
    ''' Nesting depth of save data updates; notifications are held back while it is above zero.
    ''' </summary>
    Private _inUpdateCount As Integer
    Private _updateOccurred As Boolean

    ''' <summary>
    ''' Begins an update on save data, suppressing notifications until the update is complete.
    ''' </summary>
    ''' <remarks>
    ''' Clients must call <see cref="EndSaveDataUpdate"/> when the update completes to resume
    ''' notifications of changes in the manager.
    ''' </remarks>
    Protected Sub BeginSaveDataUpdate()
        ' Calls may nest. Each one must be paired with an EndSaveDataUpdate, or notifications stay
        ' suppressed.
        Interlocked.Increment(Me._inUpdateCount)
    End Sub

    ''' <summary>
    ''' Completes an update initiated by a call to <see cref="BeginSaveDataUpdate"/>.
    ''' </summary>
    Protected Sub EndSaveDataUpdate()
        ' Only the outermost end raises, and only if a change was recorded meanwhile. Begin,
        ' Begin, change, End leaves the count at 1 and raises nothing; the last End brings it to 0
        ' and raises once.
        If Interlocked.Decrement(Me._inUpdateCount) = 0 AndAlso Me._updateOccurred Then
            Me.OnSaveDataChanged()
        End If
    End Sub

    ''' <summary>
    ''' Signals that the save data set has changed, so it can be saved if needed.
    ''' </summary>
    ''' <remarks>
    ''' Derived classes must call this method as necessary to ensure the manager data is
    ''' saved when changes are made.
    ''' </remarks>
    Protected Overridable Sub OnSaveDataChanged()
        If Me._inUpdateCount = 0 Then
            ' The flag is reset so a later update with no changes does not raise again.
            Me._updateOccurred = False
            RaiseEvent SaveDataChanged(Me, EventArgs.Empty)
        Else
            ' The change is recorded so the outermost EndSaveDataUpdate raises it.
            Me._updateOccurred = True
        End If
    End Sub

    ''' <summary>
    ''' This event should be raised whenever the save data set which represents this manager changes.
    ''' </summary>
    ''' <remarks>
    ''' Failing to notify of changes to the save data set will result in those changes being lost
    ''' when they cannot be saved.
    ''' </remarks>
    Public Event SaveDataChanged As EventHandler Implements INotifySaveDataChanged.SaveDataChanged
#End Region

End Class
