Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Collections.Generic

Namespace Collections
''' <summary>
''' Implementation of an <see cref="ObservableCollection(Of TItem)"/> that mirrors another
''' list-like collection.
''' </summary>
''' <typeparam name="TSource">Type of the source collection</typeparam>
''' <typeparam name="TItem">Type of this collection</typeparam>
''' <remarks>New instances of this class should be created using the method <see cref="MirrorObservableCollection.Create"/>.</remarks>
Public Class MirrorObservableCollection(Of TSource, TItem)
    Inherits ObservableCollection(Of TItem)

#Region "Private Fields"
    ''' <summary>
    ''' Collection that is being mirrored by this one
    ''' </summary>
    Private _base As IList(Of TSource)

    ''' <summary>
    ''' Function used to mirror items.
    ''' </summary>
    Private _mirror As Func(Of TSource, TItem)

    ''' <summary>
    ''' Comparer used to test equality.
    ''' </summary>
    Private _comparer As IEqualityComparer(Of TItem)

    ''' <summary>
    ''' Set of indices of this collection corresponding to non-mirrored items.
    ''' </summary>
    ''' <remarks>
    ''' The existence of non-mirrored items in the collection can occur through several
    ''' mechanisms, such as:
    ''' * Calling of the <see cref="SetItem"/> override to replace a mirrored item with
    ''' a different item.
    ''' * Calling of the mirroring function for an item reports a new item rather than
    ''' the current one (which generally shouldn't happen, but could be possible through
    ''' bad programming on the part of a developer)
    ''' </remarks>
    Private _newItemsIndices As New HashSet(Of Integer)

    ''' <summary>
    ''' Flag that indicates whether this collection is currently performing
    ''' mirroring.
    ''' </summary>
    Private _performingMirroring As Boolean
#End Region

    ''' <summary>
    ''' Creates a new instance of the <see cref="MirrorObservableCollection(Of TSource, TItem)"/> class.
    ''' </summary>
    ''' <param name="base">Base collection that will be mirrored by the new collection</param>
    ''' <param name="mirror">Function used to perform mirroring.</param>
    ''' <param name="comparer">Comparer used to test equality of items after the
    ''' mirroring function is called.</param>
    ''' <exception cref="ArgumentNullException">
    ''' * <paramref name="base"/> or <paramref name="mirror"/> are <c>Nothing</c>.
    ''' </exception>
    ''' <exception cref="ArgumentException">
    ''' * <paramref name="base"/> does not implement the <see cref="INotifyCollectionChanged"/> interface.
    ''' </exception>
    ''' <remarks>New instances of this class should be created using the method <see cref="MirrorObservableCollection.Create"/>.</remarks>
    Friend Sub New(base As IList(Of TSource), mirror As Func(Of TSource, TItem), comparer As IEqualityComparer(Of TItem))
        ' The null check runs before the TryCast so that a missing base collection reports
        ' ArgumentNullException rather than the ArgumentException for a missing interface.
        If base Is Nothing Then Throw New ArgumentNullException("base")
        Dim notifyBase = TryCast(base, INotifyCollectionChanged)
        If notifyBase Is Nothing Then Throw New ArgumentException(
            "Base collection must implement INotifyCollection changed.", "base")
        If mirror Is Nothing Then Throw New ArgumentNullException("mirror")

        Me._base = base
        Me._mirror = mirror
        ' The initial fill goes through Add and InsertItem, which never read the comparer, so the
        ' comparer can be assigned after this call. The fill also runs before the handler is
        ' attached, so base changes are seen only from here on.
        MirrorItems()
        AddHandler notifyBase.CollectionChanged, AddressOf BaseCollectionChanged

        If comparer Is Nothing Then
            Me._comparer = EqualityComparer(Of TItem).Default
        Else
            Me._comparer = comparer
        End If
    End Sub

#Region "Public Methods"
    ''' <summary>
    ''' Remirrors all items from the base collection into this collection.
    ''' </summary>
    Public Sub RemirrorItems()
        RemirrorItems(False)
    End Sub

    ''' <summary>
    ''' Remirrors items from the base collection into this collection.
    ''' </summary>
    ''' <param name="includeReplaced">If <c>True</c>, all items including those which 
    ''' have been replaced using <see cref="SetItem"/> will be re-mirrored; otherwise
    ''' replaced items are excluded.</param>
    Public Sub RemirrorItems(includeReplaced As Boolean)
        ' While the flag is set, SetItem does not record indices as replaced, so re-mirrored
        ' positions stay mirrored.
        Try
            _performingMirroring = True

            For i As Integer = 0 To _base.Count - 1
                ' Positions replaced through SetItem keep their local item unless includeReplaced
                ' is True.
                If includeReplaced OrElse Not _newItemsIndices.Contains(i) Then
                    Me.SetItem(i, _mirror.Invoke(_base(i)))
                End If
            Next

            ' After a full remirror every position matches the base again, so no index is left
            ' marked as replaced.
            If includeReplaced Then _newItemsIndices.Clear()
        Finally
            ' The flag is reset even if the mirror function throws. Otherwise InsertItem, MoveItem
            ' and RemoveItem would keep accepting edits from outside.
            _performingMirroring = False
        End Try
    End Sub
#End Region

#Region "Private Methods"
    Private Sub BaseCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        Try
            ' The flag lets InsertItem, MoveItem and RemoveItem run. Outside mirroring they throw.
            _performingMirroring = True
            Select Case e.Action
                Case NotifyCollectionChangedAction.Add
                    ' A negative starting index means the position is unknown, and the add is then
                    ' ignored entirely.
                    If e.NewStartingIndex >= 0 Then
                        For i As Integer = 0 To e.NewItems.Count - 1
                            InsertItem(e.NewStartingIndex + i, _mirror.Invoke(e.NewItems(i)))
                        Next
                        ' Replaced indices at or after the insertion point shift up by the number
                        ' of added items. For example, {1, 4} with 2 items inserted at 3 becomes
                        ' {1, 6}.
                        _newItemsIndices = New HashSet(Of Integer)(
                            From index In _newItemsIndices
                            Select If(index >= e.NewStartingIndex, index + e.NewItems.Count, index))
                    End If
                Case NotifyCollectionChangedAction.Move
                    ' Only single-item moves are mirrored. A move of several items throws.
                    If e.NewItems.Count > 1 Then Throw New InvalidOperationException(
                        My.Resources.MirrorSingleMove)
                    Me.Move(e.OldStartingIndex, e.NewStartingIndex)
                    ' Recalculate change indices
                    Dim selector As Func(Of Integer, Integer)
                    ' For a forward move, indices after the old position up to the new one shift
                    ' down by one. For example, with old 1 and new 4, indices 2..4 become 1..3,
                    ' while 0 and 5 stay.
                    If e.NewStartingIndex > e.OldStartingIndex Then
                        selector = Function(index) If(index < e.OldStartingIndex OrElse
                                         index > e.NewStartingIndex, index, index - 1)
                    Else
                        ' For a backward move, indices from the new position up to just before the
                        ' old one shift up by one. For example, with old 4 and new 1, indices 1..3
                        ' become 2..4.
                        selector = Function(index) If(index > e.OldStartingIndex OrElse
                                         index < e.NewStartingIndex, index, index + 1)
                    End If
                    ' The moved index is taken out before remapping, so the selector never shifts
                    ' it. It is then re-added at its new position only if it was marked.
                    Dim oldChanged = _newItemsIndices.Remove(e.OldStartingIndex)
                    _newItemsIndices = New HashSet(Of Integer)(
                        From index In _newItemsIndices Select selector(index))
                    If oldChanged Then _newItemsIndices.Add(e.NewStartingIndex)
                Case NotifyCollectionChangedAction.Remove
                    ' A remove with an unknown index or no old items is ignored.
                    If e.OldStartingIndex >= 0 AndAlso e.OldItems IsNot Nothing Then
                        For i As Integer = 0 To e.OldItems.Count - 1
                            ' Removing at the same index repeatedly works because each removal
                            ' shifts the following items down. Removing 3 items at 2 removes index
                            ' 2 three times.
                            Me.RemoveItem(e.OldStartingIndex)
                        Next
                        ' Marks inside the removed range are dropped, then later marks shift down
                        ' by the count. For example, {1, 3, 6} with 2 items removed at 2 becomes
                        ' {1, 4}.
                        _newItemsIndices.RemoveWhere(Function(index) index >= e.OldStartingIndex AndAlso
                                                                     index < e.OldStartingIndex + e.OldItems.Count)
                        _newItemsIndices = New HashSet(Of Integer)(
                            From index In _newItemsIndices
                            Select If(index >= e.OldStartingIndex, index - e.OldItems.Count, index))
                    End If
                Case NotifyCollectionChangedAction.Replace
                    ' An unknown starting index or missing new items makes the replace a no-op.
                    If e.NewStartingIndex >= 0 AndAlso e.NewItems IsNot Nothing Then
                        For i As Integer = 0 To e.NewItems.Count - 1
                            Dim realIndex = i + e.NewStartingIndex
                            ' If item was previously replaced, don't force replacement to comply to mirroring
                            If Not _newItemsIndices.Contains(realIndex) Then
                                Me.SetItem(realIndex, _mirror.Invoke(e.NewItems(i)))
                            End If
                        Next
                    End If
                ' A reset rebuilds from the base. ClearItems also empties the replaced set, so
                ' every local replacement is lost.
                Case NotifyCollectionChangedAction.Reset
                    Me.ClearItems()
                    MirrorItems()
            End Select
        Finally
            _performingMirroring = False
        End Try
    End Sub

    Private Sub MirrorItems()
        Try
            _performingMirroring = True
            ' Each item goes through Add and therefore InsertItem, which needs the mirroring flag
            ' set by the caller or here.
            For Each item As TSource In _base
                Me.Add(_mirror.Invoke(item))
            Next
        Finally
            _performingMirroring = False
        End Try
    End Sub
#End Region

#Region "Overrides"
    ''' <summary>
    ''' Clearing forgets every replaced index, since none of those positions exist afterwards.
    ''' </summary>
    Protected Overrides Sub ClearItems()
        If Not _performingMirroring Then _
            Throw New InvalidOperationException(
           String.Format(Globalization.CultureInfo.InvariantCulture, My.Resources.MirrorOnlyOperation,
                             "clear"))
        MyBase.ClearItems()
        _newItemsIndices.Clear()
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As TItem)
        ' Add and Insert from callers reach here and throw unless mirroring is in progress.
        If Not _performingMirroring Then _
            Throw New InvalidOperationException(
           String.Format(Globalization.CultureInfo.InvariantCulture, My.Resources.MirrorOnlyOperation,
                             "insert"))
        MyBase.InsertItem(index, item)
    End Sub

    Protected Overrides Sub MoveItem(oldIndex As Integer, newIndex As Integer)
        If Not _performingMirroring Then _
            Throw New InvalidOperationException(
           String.Format(Globalization.CultureInfo.InvariantCulture, My.Resources.MirrorOnlyOperation,
                             "move"))
        MyBase.MoveItem(oldIndex, newIndex)
    End Sub

    Protected Overrides Sub RemoveItem(index As Integer)
        If Not _performingMirroring Then _
            Throw New InvalidOperationException(
           String.Format(Globalization.CultureInfo.InvariantCulture, My.Resources.MirrorOnlyOperation,
                             "remove"))
        MyBase.RemoveItem(index)
    End Sub

    Protected Overrides Sub SetItem(index As Integer, item As TItem)
        ' SetItem has no mirroring guard, so index assignment from outside is allowed. The old
        ' item is read first so it can be compared with the new one.
        Dim oldItem = Me.Items(index)
        MyBase.SetItem(index, item)
        ' Setting an item the comparer calls equal adds no mark, and an existing mark for the
        ' index is kept either way.
        If Not _performingMirroring AndAlso Not _comparer.Equals(oldItem, item) Then
            _newItemsIndices.Add(index)
        End If
    End Sub
#End Region
End Class

''' <summary>
''' The generic constraint requires INotifyCollectionChanged at compile time, so the constructor's
''' ArgumentException cannot arise through these factories.
''' </summary>
Public Module MirrorObservableCollection
    Public Function Create(Of TSource, TItem, TList As {IList(Of TSource), 
                                                        INotifyCollectionChanged})(
            base As TList, mirror As Func(Of TSource, TItem)) As MirrorObservableCollection(Of TSource, TItem)
        If base Is Nothing Then Throw New ArgumentNullException("base")
        If mirror Is Nothing Then Throw New ArgumentNullException("mirror")

        ' Passing Nothing makes the constructor fall back to EqualityComparer(Of TItem).Default.
        Return New MirrorObservableCollection(Of TSource, TItem)(base, mirror, Nothing)
    End Function

    Public Function Create(Of TSource, TItem, TList As {IList(Of TSource), 
                                                        INotifyCollectionChanged})(
            base As TList, mirror As Func(Of TSource, TItem),
            comparer As IEqualityComparer(Of TItem)) As MirrorObservableCollection(Of TSource, TItem)
        If base Is Nothing Then Throw New ArgumentNullException("base")
        If mirror Is Nothing Then Throw New ArgumentNullException("mirror")

        Return New MirrorObservableCollection(Of TSource, TItem)(base, mirror, comparer)
    End Function
End Module
End Namespace
