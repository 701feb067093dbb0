Imports ZenroRo.WellaVan.Transfer.Core

Namespace Model
    ''' <summary>
    ''' The target ids to add to and remove from a task so that its stored targets become the ones
    ''' ticked now (a partly ticked group counts as ticked, as in TargetSelector.GetSelected).
    ''' </summary>
    Friend NotInheritable Class TargetChanges
        Private ReadOnly _added As List(Of Guid)
        Private ReadOnly _removed As List(Of Guid)

        Public Sub New(current As IEnumerable(Of Guid), selection As IEnumerable(Of TargetSelector))
            If current Is Nothing Then Throw New ArgumentNullException(NameOf(current))
            If selection Is Nothing Then Throw New ArgumentNullException(NameOf(selection))

            Dim stored = New HashSet(Of Guid)(current)
            Dim selected = New HashSet(Of Guid)(TargetSelector.GetSelected(selection).Select(Function(t) t.Id))
            _added = selected.Where(Function(id) Not stored.Contains(id)).ToList()
            _removed = stored.Where(Function(id) Not selected.Contains(id)).ToList()
        End Sub

        Public ReadOnly Property Added As IEnumerable(Of Guid)
            Get
                Return _added
            End Get
        End Property

        Public ReadOnly Property Removed As IEnumerable(Of Guid)
            Get
                Return _removed
            End Get
        End Property
    End Class
End Namespace
