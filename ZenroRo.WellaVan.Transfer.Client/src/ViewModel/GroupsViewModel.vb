' Lets the user edit how targets are divided into named groups, then writes the differences back
' through an ITargetManager. The constructor works on copies of the current groups. The list
' always ends with a final group, which AddGroup, RemoveGroup and SaveChanges find by its
' position. GroupsView sorts by name while _groups keeps its own order, so that position is kept.
Imports System.Collections.ObjectModel
Imports System.Windows.Data
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services

Namespace ViewModel
    Friend NotInheritable Class GroupsViewModel
        Inherits ViewModelBase

        Private ReadOnly _targets As IEnumerable(Of Target)
        Private ReadOnly _groups As ObservableCollection(Of TargetGroup)
        Private ReadOnly _groupsView As CollectionView

        Public Sub New(targets As IEnumerable(Of Target))
            MyBase.New(Nothing)
            If (targets Is Nothing) Then Throw New ArgumentNullException("targets")
            _targets = targets
            Dim allGroup As TargetGroup = Nothing
            ' GroupTargets hands back the all group through allGroup. The branches below make the
            ' list end with it, or with a new TargetGroup when none came back.
            Dim groupList = TargetGroup.GroupTargets(targets, allGroup).ToList()
            If (allGroup Is Nothing) Then
                groupList.Add(New TargetGroup())
            ElseIf (groupList(groupList.Count - 1) IsNot allGroup) Then
                groupList.Add(allGroup)
            End If
            ' Groups are rebuilt by CloneGroup, so edits change these instances rather than the
            ' ones GroupTargets returned.
            _groups = New ObservableCollection(Of TargetGroup)(groupList.Select(AddressOf CloneGroup))
            Dim view As New ListCollectionView(_groups)
            ' Sorting applies only to the view: Name is compared case-insensitively through
            ' EmptyLastStringComparer.
            view.CustomSort = New PropertyComparer(Of TargetGroup, String)(Function(g As TargetGroup) g.Name, New EmptyLastStringComparer(StringComparer.OrdinalIgnoreCase))
            _groupsView = view
        End Sub

        Public ReadOnly Property Groups As IEnumerable(Of TargetGroup)
            Get
                Return _groups
            End Get
        End Property

        Public ReadOnly Property GroupsView As CollectionView
            Get
                Return _groupsView
            End Get
        End Property

        Public Sub AddGroup()
            ' Inserting at Count - 1 keeps the final group last. With three groups the new one
            ' takes index 2 and the final group moves to 3; an empty list takes index 0.
            Dim index As Integer = If(_groups.Count > 0, _groups.Count - 1, 0)
            ' Guid.Empty marks the group as unsaved, and SaveChanges turns it into a CreateGroup
            ' call.
            _groups.Insert(index, New TargetGroup(Guid.Empty) With {.Name = "New Group"})
        End Sub

        Public Function RemoveGroup(group As TargetGroup) As Boolean
            ' The final group cannot be removed. A removed group's targets move to whichever group
            ' is still last.
            If (_groups.Count > 0 AndAlso group IsNot _groups(_groups.Count - 1) AndAlso _groups.Remove(group)) Then
                Dim newAllGroup = _groups(_groups.Count - 1)
                For Each target In group.Children
                    newAllGroup.Children.Add(target)
                Next

                Return True
            End If

            Return False
        End Function

        Public Function CanSaveChanges() As Boolean
            Return CheckNames(_groups)
        End Function

        Public Sub SaveChanges(manager As ITargetManager)
            If (manager Is Nothing) Then Throw New ArgumentNullException("manager")

            ' Old groups are regrouped from the original targets because _groups holds edited
            ' copies. Each list's last entry is the final group, which is dropped so it is never
            ' deleted, created or renamed.
            Dim oldGroups = TargetGroup.GroupTargets(_targets).ToList()
            Dim newGroups = _groups.ToList()

            ' Remove All group
            oldGroups.RemoveAt(oldGroups.Count - 1)
            newGroups.RemoveAt(newGroups.Count - 1)

            If Not CheckNames(newGroups) Then Throw New InvalidOperationException("Group names all must be unique.")

            ' A saved group counts as deleted when no remaining group shares its Id, and all
            ' deletes are sent before any create or update.
            Dim deleteGroups = oldGroups.Where(Function(g) Not newGroups.Any(Function(ng) ng.Id = g.Id)).ToList()

            For Each group In deleteGroups
                manager.Delete(group.Id)
            Next

            For Each group In newGroups
                If (group.Id = Guid.Empty) Then
                    manager.CreateGroup(group.Name, group.Children.Select(Function(t) t.Id).ToArray())
                Else
                    manager.Rename(group.Id, group.Name)
                    manager.UpdateChildren(group.Id, group.Children.Select(Function(t) t.Id).ToArray())
                End If
            Next
        End Sub

        Private Shared Function CloneGroup(group As TargetGroup) As TargetGroup
            If (group Is Nothing) Then Return Nothing
            Dim clone As New TargetGroup(group.Id) With {.Name = group.Name}
            For Each target In group.Children
                clone.Children.Add(target)
            Next

            Return clone
        End Function

        Private Shared Function CheckNames(groups As IEnumerable(Of TargetGroup)) As Boolean
            Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' HashSet.Add returns False for a name already seen, ignoring case, and All stops
            ' there. Names A, b, a fail at the third; an empty sequence passes.
            Return groups.All(Function(g) names.Add(g.Name))
        End Function
    End Class
End Namespace
