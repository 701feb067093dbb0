''' <summary>
''' A queue that hands out the item of the lowest priority number first, and items of equal
''' priority in the order they came. Enumerating lists the waiting items in that order.
''' </summary>
Friend Class PriorityQueue(Of T)
    Implements IEnumerable(Of T)

    Private ReadOnly _items As New List(Of KeyValuePair(Of Integer, T))

    Public ReadOnly Property Count As Integer
        Get
            Return _items.Count
        End Get
    End Property

    Public Sub Enqueue(item As T, priority As Integer)
        ' Inserted after every item of the same or a lower number.
        Dim index = _items.FindIndex(Function(i) i.Key > priority)
        If index < 0 Then index = _items.Count
        _items.Insert(index, New KeyValuePair(Of Integer, T)(priority, item))
    End Sub

    Public Function Dequeue() As T
        If _items.Count = 0 Then Throw New InvalidOperationException("The queue is empty.")
        Dim item = _items(0).Value
        _items.RemoveAt(0)
        Return item
    End Function

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return _items.Select(Function(i) i.Value).GetEnumerator()
    End Function

    Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class
