Imports System.Runtime.Serialization
Imports System.Collections.ObjectModel

<DataContract()> _
Public NotInheritable Class TargetGroup
    Inherits Target

    ''' <summary>
    ''' Info and _children are the same collection, so changes made through Children are also
    ''' changes to Info.
    ''' </summary>
    Public Sub New()
        MyBase.New("Group", New ObservableCollection(Of Target))
        Me._children = DirectCast(MyBase.Info, ObservableCollection(Of Target))
        MyBase.IgnoreInfoPropertyChanged()
    End Sub
    ''' <summary>
    ''' A Nothing sequence throws NullReferenceException from the For Each.
    ''' </summary>
    Public Sub New(children As IEnumerable(Of Target))
        Me.New()
        For Each c In children
            Me._children.Add(c)
        Next
    End Sub
    Public Sub New(id As Guid)
        MyBase.New("Group", New ObservableCollection(Of Target), id)
        Me._children = DirectCast(MyBase.Info, ObservableCollection(Of Target))
        MyBase.IgnoreInfoPropertyChanged()
    End Sub

    Private _children As ObservableCollection(Of Target)
    <DataMember()> _
    Public Property Children() As ObservableCollection(Of Target)
        Get
            Return Me._children
        End Get
        Private Set(ByVal value As ObservableCollection(Of Target))
            Me._children = value
        End Set
    End Property

    ''' <summary>
    ''' Sorts so child groups precede parent groups.
    ''' </summary>
    ''' <param name="groups">Sequence of TargetGroup.</param>
    ''' <returns>An ordered enumerable of <see cref="TargetGroup"/></returns>
    ''' <exception cref="ArgumentNullException">groups is Nothing</exception>
    ''' <exception cref="ArgumentException">The collection contains groups which cannot be sorted.</exception>
    Public Shared Function ContainSort(groups As IEnumerable(Of TargetGroup)) As IEnumerable(Of TargetGroup)
        ' Layered sort by containment: each pass takes the groups whose child groups have all
        ' been placed already. Example: A holds B and B holds C, giving the order C, B, A.
        ' Membership is checked by Id.
        If groups Is Nothing Then Throw New ArgumentNullException("groups")

        ' Copy the collection
        Dim unsortedGroups = groups.ToList
        Dim result As New List(Of TargetGroup)

        ' Ids of the groups already sorted.
        Dim sortedGroups = New HashSet(Of Guid)

        ' Find all groups with no child group.
        Dim currentPass = New List(Of TargetGroup)
        currentPass.AddRange(From g In unsortedGroups Where Not g.Children.OfType(Of TargetGroup).Any)
        result.AddRange(currentPass)

        For Each g In currentPass
            unsortedGroups.Remove(g)
            sortedGroups.Add(g.Id)
        Next

        ' Find all groups with no unsorted child group ...
        While unsortedGroups.Count > 0
            currentPass.Clear()
            ' A child group missing from the input is never placed, so its parent can never be
            ' selected. Both this case and a containment cycle end in the exception below.
            currentPass.AddRange(From g In unsortedGroups Where Not g.Children.OfType(Of TargetGroup)().Any(Function(sg) Not sortedGroups.Contains(sg.Id)) Select g)
            If currentPass.Count = 0 Then
                ' If no group can be selected then the collection contains unsortable data.
                Throw New ArgumentException("Sequence contains unsortable groups.", "groups")
            End If
            result.AddRange(currentPass)
            ' ... and remove them from the collection.
            For Each s In currentPass
                unsortedGroups.Remove(s)
                sortedGroups.Add(s.Id)
            Next
        End While

        Return result
    End Function

    ''' <summary>
    ''' Groups <see cref="Target"/>s by their actual parent and adds an anonymous group with children not belonging to any group.
    ''' </summary>
    ''' <param name="targets">Sequence of Target to group.</param>
    ''' <returns>An <see cref="IEnumerable(Of TargetGroup)"/> containing child-groups.</returns>
    ''' <exception cref="ArgumentNullException">targets is Nothing</exception>
    Public Shared Function GroupTargets(targets As IEnumerable(Of Target)) As IEnumerable(Of TargetGroup)
        ' Same as the overload below, with the anonymous group discarded.
        Dim g As TargetGroup = Nothing
        Return GroupTargets(targets, g)
    End Function
    ''' <summary>
    ''' Groups <see cref="Target"/>s by their actual parent and adds an anonymous group with children not belonging to any group.
    ''' </summary>
    ''' <param name="targets">Sequence of Target to group.</param>
    ''' <param name="anonymousGroup">Output parameter for the virtual group.</param>
    ''' <returns>An <see cref="IEnumerable(Of TargetGroup)"/> containing child-groups.</returns>
    ''' <exception cref="ArgumentNullException">targets is Nothing</exception>
    Public Shared Function GroupTargets(targets As IEnumerable(Of Target), ByRef anonymousGroup As TargetGroup) As IEnumerable(Of TargetGroup)
        If targets Is Nothing Then Throw New ArgumentNullException("targets")

        Dim result As New List(Of TargetGroup)

        Dim childIds = New HashSet(Of Guid)
        Dim anonymousTargets As New List(Of Target)
        For Each item In targets
            Dim itemGroup = TryCast(item, TargetGroup)
            ' Nothing items are skipped.
            If item IsNot Nothing Then
                If itemGroup Is Nothing Then
                    anonymousTargets.Add(item) ' Not a group.
                Else
                    result.Add(itemGroup)
                    ' Add the children of the group to a HashSet to prevent duplicate membership in the anonymous group.
                    For Each childTarget In itemGroup.Children
                        ' Only direct children are recorded. A target inside a nested group is
                        ' excluded from the anonymous group only when that nested group is
                        ' also in the input.
                        childIds.Add(childTarget.Id)
                    Next
                End If
            End If
        Next

        ' anonymousGroup is always assigned, even when empty, but it joins the result only if
        ' it has children. In that case it is the last element, after the groups in input
        ' order.
        anonymousGroup = New TargetGroup(From t In anonymousTargets Where Not childIds.Contains(t.Id))
        If anonymousGroup.Children.Count > 0 Then result.Add(anonymousGroup)

        Return result
    End Function
End Class
