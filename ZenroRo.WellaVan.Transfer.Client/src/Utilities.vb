' Helpers for reordering items in WPF ItemsControls. Orientation and half-of-item tests choose a
' drop position, a drag-distance test decides when a drag has started, and the insert and remove
' helpers change the control's contents. When the control is data-bound, changes go to its live
' ItemsSource through a chain of list manipulators tried in a fixed order: non-generic IList, then
' IList(Of T) through reflection, then a CollectionView whose source collection is handled by the
' first two. The file also holds a comparer that sorts blank strings last, and three shared routed
' commands.
Imports System.Collections.ObjectModel
Imports System.Diagnostics.CodeAnalysis
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media

Friend Module Utilities

    ''' <summary>
    ''' Order matters. A collection that implements both IList and IList(Of T) is handled by the
    ''' non-generic manipulator first. The CollectionView manipulator has its own inner chain of the
    ''' two list manipulators, which it applies to the view's source collection.
    ''' </summary>
    Private ReadOnly _manipulators As New ReadOnlyCollection(Of IListManipulator)(New IListManipulator() {
            New NonGenericListManipulator(),
            New GenericListManipulator(),
            New CollectionViewManipulator(New IListManipulator() {
                New NonGenericListManipulator(),
                New GenericListManipulator()
        })})

    Public Function HasVerticalOrientation(itemContainer As FrameworkElement) As Boolean

        ' We'll just assume a vertical orientation by default.
        Dim isVertical As Boolean = True

        ' The vertical default is kept when the container is Nothing or its parent is neither a
        ' StackPanel nor a WrapPanel, for example a Grid.
        If itemContainer IsNot Nothing Then

            ' We can only reorder items if the ItemsControl uses a StackPanel.
            Dim parent As Panel = TryCast(VisualTreeHelper.GetParent(itemContainer), Panel)

            ' Check for the two common Panels.
            Dim stackPanel As StackPanel = Nothing
            Dim wrapPanel As WrapPanel = Nothing
            If InlineAssignHelper(stackPanel, TryCast(parent, StackPanel)) IsNot Nothing Then
                isVertical = stackPanel.Orientation = System.Windows.Controls.Orientation.Vertical
            Else
                If InlineAssignHelper(wrapPanel, TryCast(parent, WrapPanel)) IsNot Nothing Then
                    isVertical = wrapPanel.Orientation = System.Windows.Controls.Orientation.Vertical
                End If
            End If
        End If

        Return isVertical

    End Function

    ''' <summary>
    ''' An unbound control accepts any non-null item, and a bound one accepts it when at least one
    ''' manipulator does. Example: a List(Of String) source rejects an Integer, because both list
    ''' manipulators find IList`1 with argument String, and String is not assignable from Integer.
    ''' </summary>
    Public Function CanInsertItemInItemsControl(itemsControl As ItemsControl, itemToInsert As Object) As Boolean

        If itemToInsert Is Nothing Then Return False

        Dim liveItemsSource As System.Collections.IEnumerable = itemsControl.ItemsSource
        If liveItemsSource Is Nothing Then Return True
        Return _manipulators.Any(Function(m) m.CanInsertItem(liveItemsSource, itemToInsert))
    End Function

    ''' <summary>
    ''' An unbound control inserts straight into Items. A bound one inserts into the underlying
    ''' collection through the first manipulator that reports success. A Nothing item does nothing.
    ''' </summary>
    Public Sub InsertItemInItemsControl(itemsControl As ItemsControl, itemToInsert As Object, insertionIndex As Integer)
        If itemToInsert IsNot Nothing Then

            ' Find which collection to insert into.
            Dim liveItemsSource = itemsControl.ItemsSource

            ' See if the ItemsControl is just showing a raw collection of UI.
            If liveItemsSource Is Nothing Then
                itemsControl.Items.Insert(insertionIndex, itemToInsert)

                ' Otherwise we are databound and need to insert a piece of data into
                ' the live collection underneath it.
            Else
                For Each manipulator In _manipulators
                    ' Returning on the first success means the item is inserted only once, even
                    ' when more than one manipulator could handle the source.
                    If manipulator.TryInsertItem(liveItemsSource, insertionIndex, itemToInsert) Then Return
                Next
            End If

        End If
    End Sub

    ''' <summary>
    ''' Returns the item's former index, or -1 when the item is Nothing or is not in Items. The
    ''' index comes from the control's Items. The plain list manipulators remove at that same index
    ''' in the source, while the CollectionView manipulator looks the index up again in its source
    ''' collection.
    ''' </summary>
    Public Function RemoveItemFromItemsControl(itemsControl As ItemsControl, itemToRemove As Object) As Integer

        Dim removedIndex As Integer = -1

        If itemToRemove IsNot Nothing Then

            ' Find which collection to remove from.

            ' Check to see of the ItemsControl is just showing a raw collection of UI.
            removedIndex = itemsControl.Items.IndexOf(itemToRemove)
            If removedIndex <> -1 Then

                ' Otherwise we are databound and need to remove a piece of data from
                ' the live collection underneath it.
                Dim liveItemsSource = itemsControl.ItemsSource

                If liveItemsSource Is Nothing Then
                    itemsControl.Items.RemoveAt(removedIndex)
                Else
                    ' removedIndex is passed ByRef, so a manipulator can overwrite the returned
                    ' index. The CollectionView manipulator writes -1 when the item is absent
                    ' from its source.
                    For Each manipulator In _manipulators
                        If manipulator.TryRemoveItem(liveItemsSource, itemToRemove, removedIndex) Then Exit For
                    Next
                End If

            End If

        End If

        Return removedIndex

    End Function

    ''' <summary>
    ''' Tests whether a point falls in the leading half of the container along the list's axis. The
    ''' point is compared with the container's own size, so it is meaningful only in the container's
    ''' coordinates. Example: vertical, ActualHeight 40, Y 15 gives 15 &lt; 20, so True.
    ''' </summary>
    Public Function IsInFirstHalf(container As FrameworkElement, clickedPoint As Point, hasVerticalOrientation As Boolean) As Boolean
        If hasVerticalOrientation Then
            Return clickedPoint.Y < container.ActualHeight / 2
        Else
            Return clickedPoint.X < container.ActualWidth / 2
        End If
    End Function

    ''' <summary>
    ''' A drag counts as started once movement on either axis reaches the system minimum drag
    ''' distance for that axis. Example: with a horizontal minimum of 4, moving 5 across and 0 down
    ''' returns True.
    ''' </summary>
    Public Function IsMovementBigEnough(initialMousePosition As Point, currentPosition As Point) As Boolean
        Return _
               (Math.Abs(currentPosition.X - initialMousePosition.X) >= SystemParameters.MinimumHorizontalDragDistance) OrElse _
               (Math.Abs(currentPosition.Y - initialMousePosition.Y) >= SystemParameters.MinimumVerticalDragDistance)
    End Function

    ''' <summary>
    ''' Assigns the value and also returns it, so a TryCast result can be stored and tested in one
    ''' If condition.
    ''' </summary>
    Private Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
        target = value
        Return value
    End Function

    ''' <summary>
    ''' Each implementation either handles the given items source or returns False, so that the next
    ''' one in the chain is tried.
    ''' </summary>
    Private Interface IListManipulator

        Function CanInsertItem(itemsSource As Object, itemToInsert As Object) As Boolean

        Function TryInsertItem(itemsSource As Object, insertionIndex As Integer, itemToInsert As Object) As Boolean

        Function TryRemoveItem(itemsSource As Object, itemToRemove As Object, ByRef removalIndex As Integer) As Boolean

    End Interface

    Private NotInheritable Class NonGenericListManipulator : Implements IListManipulator

        Public Function CanInsertItem(itemsSource As Object, itemToInsert As Object) As Boolean Implements IListManipulator.CanInsertItem
            If Not TypeOf itemsSource Is System.Collections.IList Then Return False
            ' A list that is also IList(Of T) only accepts items assignable to T.
            Dim listInterface As Type = itemsSource.[GetType]().[GetInterface]("IList`1")
            ' GetType is called on itemToInsert, so the item must not be Nothing here;
            ' CanInsertItemInItemsControl filters Nothing out first. Plain IList sources such as
            ' ArrayList accept any item.
            Return listInterface Is Nothing OrElse listInterface.GetGenericArguments()(0).IsAssignableFrom(itemToInsert.[GetType]())
        End Function

        Public Function TryInsertItem(itemsSource As Object, insertionIndex As Integer, itemToInsert As Object) As Boolean Implements IListManipulator.TryInsertItem
            Dim list = TryCast(itemsSource, System.Collections.IList)
            If list Is Nothing Then Return False
            ' Insertion uses the non-generic IList interface, and any exception it raises, such as
            ' for an out-of-range index, reaches the caller.
            list.Insert(insertionIndex, itemToInsert)
            Return True
        End Function

        Public Function TryRemoveItem(itemsSource As Object, itemToRemove As Object, ByRef removalIndex As Integer) As Boolean Implements IListManipulator.TryRemoveItem
            Dim list = TryCast(itemsSource, System.Collections.IList)
            If list Is Nothing Then Return False
            ' Removal uses the caller's index; itemToRemove is not used.
            list.RemoveAt(removalIndex)
            Return True
        End Function

    End Class

    Private NotInheritable Class GenericListManipulator : Implements IListManipulator

        Public Function CanInsertItem(itemsSource As Object, itemToInsert As Object) As Boolean Implements IListManipulator.CanInsertItem

            ' The interface is found by its metadata name, so any closed IList(Of T) matches
            ' whatever T is.
            Dim listInterface As Type = itemsSource.[GetType]().[GetInterface]("IList`1")
            If listInterface Is Nothing Then Return False
            Return listInterface.GetGenericArguments()(0).IsAssignableFrom(itemToInsert.[GetType]())
        End Function

        Public Function TryInsertItem(itemsSource As Object, insertionIndex As Integer, itemToInsert As Object) As Boolean Implements IListManipulator.TryInsertItem

            Dim iListType As Type = itemsSource.[GetType]()

            Dim listInterface As Type = iListType.[GetInterface]("IList`1")
            If listInterface Is Nothing Then Return False

            ' Insert is looked up by name on the concrete type and called through reflection, with
            ' the arguments in the order index, item.
            iListType.[GetMethod]("Insert").Invoke(itemsSource, New Object() {insertionIndex, itemToInsert})
            Return True

        End Function

        Public Function TryRemoveItem(itemsSource As Object, itemToRemove As Object, ByRef removalIndex As Integer) As Boolean Implements IListManipulator.TryRemoveItem

            Dim iListType As Type = itemsSource.[GetType]()

            Dim listInterface As Type = iListType.[GetInterface]("IList`1")
            If listInterface Is Nothing Then Return False

            iListType.[GetMethod]("RemoveAt").Invoke(itemsSource, New Object() {removalIndex})
            Return True
        End Function

    End Class

    Private NotInheritable Class CollectionViewManipulator : Implements IListManipulator

        ''' <summary>
        ''' This inner chain is applied to the view's SourceCollection, not to the view itself.
        ''' </summary>
        Private ReadOnly _manipulators As IEnumerable(Of IListManipulator)

        Public Sub New(manipulators As IEnumerable(Of IListManipulator))
            Me._manipulators = manipulators
        End Sub

        Public Function CanInsertItem(itemsSource As Object, itemToInsert As Object) As Boolean Implements IListManipulator.CanInsertItem
            Dim view = TryCast(itemsSource, CollectionView)
            If view Is Nothing Then Return False

            Return Me._manipulators.Any(Function(m) m.CanInsertItem(view.SourceCollection, itemToInsert))
        End Function

        Public Function TryInsertItem(itemsSource As Object, insertionIndex As Integer, itemToInsert As Object) As Boolean Implements IListManipulator.TryInsertItem
            Dim view = TryCast(itemsSource, CollectionView)
            If view Is Nothing Then Return False

            ' Puts the item into the source of the CollectionView
            For Each manipulator In Me._manipulators
                If manipulator.TryInsertItem(view.SourceCollection, insertionIndex, itemToInsert) Then Exit For
            Next

            ' True is returned once the source is known to be a CollectionView, whether or not an
            ' inner manipulator accepted the insert, and this stops the outer chain.
            Return True
        End Function

        Public Function TryRemoveItem(itemsSource As Object, itemToRemove As Object, ByRef removalIndex As Integer) As Boolean Implements IListManipulator.TryRemoveItem
            Dim view = TryCast(itemsSource, CollectionView)
            If view Is Nothing Then Return False

            ' The index passed in was taken from the control's Items. It is replaced here with the
            ' item's position in the source collection, so the inner manipulators remove at the
            ' source position.
            removalIndex = IndexOf(view.SourceCollection, itemToRemove)
            If removalIndex < 0 Then
                Return True
            End If

            ' Removes the item from the source of the CollectionView
            For Each manipulator In Me._manipulators
                If manipulator.TryRemoveItem(view.SourceCollection, itemToRemove, removalIndex) Then Exit For
            Next

            Return True
        End Function

        ''' <summary>
        ''' Searches in order using Equals on the sought item, counting from zero. Example: items
        ''' {a, b, c} and item b give 1. A Nothing item gives -1 without enumerating.
        ''' </summary>
        Private Shared Function IndexOf(items As System.Collections.IEnumerable, item As Object) As Integer
            If item Is Nothing Then Return -1
            Dim index As Integer

            For Each current In items
                If item.Equals(current) Then Return index

                index += 1
            Next
            Return -1
        End Function

    End Class

End Module

''' <summary>
''' Sorts null and empty strings after all others and uses the wrapped comparer for everything else.
''' Null and empty compare equal to each other. Example: with an ordinal base, {"", "b", "a"} sorts
''' to a, b, "".
''' </summary>
Friend NotInheritable Class EmptyLastStringComparer : Implements IComparer(Of String)

    Private ReadOnly _base As IComparer(Of String)

    Public Sub New(base As IComparer(Of String))
        If base Is Nothing Then Throw New ArgumentNullException("base")
        _base = base
    End Sub

    Public Function Compare(x As String, y As String) As Integer _
       Implements IComparer(Of String).Compare

        If String.IsNullOrEmpty(x) Then
            If String.IsNullOrEmpty(y) Then
                Return 0
            End If
            Return 1
        End If

        ' Reached only when x is non-empty, so an empty y sorts after it.
        If String.IsNullOrEmpty(y) Then
            Return -1
        End If

        Return _base.Compare(x, y)
    End Function

End Class

''' <summary>
''' Shared routed commands for running to a display, updating files on the server and reconnecting.
''' Each is created once, so every binding and handler refers to the same instance.
''' </summary>
Public Module ExecutionCommands
    Private ReadOnly _runToTarget As RoutedUICommand = New RoutedUICommand("Run to display", "RunToTarget", GetType(ExecutionCommands))
    Private ReadOnly _updateFiles As RoutedUICommand = New RoutedUICommand("Update files on server", "UpdateFiles", GetType(ExecutionCommands))
    Private ReadOnly _refreshToServer As RoutedUICommand = New RoutedUICommand("Reconnect to server", "ReconToServer", GetType(ExecutionCommands))

    Public ReadOnly Property RunToTarget As RoutedUICommand
        Get
            Return _runToTarget
        End Get
    End Property

    Public ReadOnly Property UpdateFiles As RoutedUICommand
        Get
            Return _updateFiles
        End Get
    End Property

    Public ReadOnly Property RefreshToServer As RoutedUICommand
        Get
            Return _refreshToServer
        End Get
    End Property

End Module
