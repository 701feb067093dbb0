''' <summary>
''' Compares items by one of their properties, as a collection view's CustomSort needs.
''' </summary>
Friend NotInheritable Class PropertyComparer(Of T, TKey)
   Implements IComparer, IComparer(Of T)

   Private ReadOnly _selector As Func(Of T, TKey)
   Private ReadOnly _comparer As IComparer(Of TKey)

   Public Sub New(selector As Func(Of T, TKey), comparer As IComparer(Of TKey))
      If selector Is Nothing Then Throw New ArgumentNullException("selector")
      If comparer Is Nothing Then Throw New ArgumentNullException("comparer")
      _selector = selector
      _comparer = comparer
   End Sub

   Public Function Compare(x As T, y As T) As Integer Implements IComparer(Of T).Compare
      Return _comparer.Compare(_selector(x), _selector(y))
   End Function

   Private Function CompareObjects(x As Object, y As Object) As Integer Implements IComparer.Compare
      Return Compare(DirectCast(x, T), DirectCast(y, T))
   End Function
End Class
