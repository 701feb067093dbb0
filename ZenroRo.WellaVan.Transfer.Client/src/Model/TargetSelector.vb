' Wraps transfer targets in checkable selectors for a tree-shaped selection list. Group targets
' get a TargetGroupSelector, whose child selectors are built recursively through Create. Each
' Selected setter raises PropertyChanged and then OnSelectedChanged. A group pushes a definite
' value down to its children, and it recomputes its own three-state value whenever a child's
' Selected changes, so checks stay consistent in both directions. GetSelected and Flatten walk the
' tree depth-first, parent before children, through a lazy enumerator that keeps a stack of child
' enumerators.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Imports ZenroRo.WellaVan.Transfer.Core


Namespace Model
    Friend Class TargetSelector
        Implements INotifyPropertyChanged

        Private _target As Target
        ''' <summary>
        ''' Holds one of three states: True, False, or Nothing for a group whose children disagree.
        ''' A new selector starts unchecked.
        ''' </summary>
        Private _selected As Boolean? = False

        Public Sub New(target As Target)
            If target Is Nothing Then Throw New ArgumentNullException(NameOf(target))
            _target = target
        End Sub

        Public ReadOnly Property Id As Guid
            Get
                Return _target.Id
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _target.Name
            End Get
        End Property

        Public Property Selected As Boolean?
            Get
                Return _selected
            End Get
            Set(value As Boolean?)
                If value = _selected Then Exit Property

                _selected = value
                ' PropertyChanged is raised first, so a parent group recomputes its value before
                ' this selector cascades the change to its own children.
                OnPropertyChanged(NameOf(Selected))
                OnSelectedChanged()
            End Set
        End Property

        ''' <summary>
        ''' A hook for subclasses that does nothing for a plain target.
        ''' </summary>
        Protected Overridable Sub OnSelectedChanged()
        End Sub

        ''' <summary>
        ''' Picks the selector type from the target's runtime type, so a TargetGroup gets a selector
        ''' that builds and tracks its children.
        ''' </summary>
        Public Shared Function Create(target As Target) As TargetSelector
            If target Is Nothing Then Throw New ArgumentNullException(NameOf(target))

            Dim tg = TryCast(target, TargetGroup)
            If tg IsNot Nothing Then Return New TargetGroupSelector(tg)
            Return New TargetSelector(target)
        End Function

        ''' <summary>
        ''' Nothing is coalesced to True, so an indeterminate group is returned along with its
        ''' checked children. For example, group G with children a=True and b=False yields G and a.
        ''' The filter and the projection are both lazy and rerun on each enumeration.
        ''' </summary>
        Public Shared Function GetSelected(targets As IEnumerable(Of TargetSelector)) As IEnumerable(Of Target)
            Dim flatTargets = FlattenTree(targets, AddressOf MaybeGetChildren).
                Where(Function(t) If(t.Selected, True))

            Return flatTargets.Select(Function(t) t._target)
        End Function

        Public Shared Function Flatten(targets As IEnumerable(Of TargetSelector)) As IEnumerable(Of TargetSelector)
            Return FlattenTree(targets, AddressOf MaybeGetChildren)
        End Function

        ''' <summary>
        ''' Supplies the children for the tree walk. Nothing marks an item with no children to
        ''' descend into.
        ''' </summary>
        Private Shared Function MaybeGetChildren(target As TargetSelector) As IEnumerable(Of TargetSelector)
            Dim tg = TryCast(target, TargetGroupSelector)
            If tg IsNot Nothing Then Return tg.Children
            Return Nothing
        End Function

        Protected Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


        ''' <summary>
        ''' The arguments are checked here, right away, while the walk itself waits until
        ''' enumeration.
        ''' </summary>
        Private Shared Function FlattenTree(Of T)(source As IEnumerable(Of T), selector As Func(Of T, IEnumerable(Of T))) As IEnumerable(Of T)
            If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
            If selector Is Nothing Then Throw New ArgumentNullException(NameOf(selector))

            Return New FlattenTreeEnumerable(Of T)(source, selector)
        End Function

        Private NotInheritable Class FlattenTreeEnumerable(Of T)
            Implements IEnumerable(Of T)

            Private ReadOnly _base As IEnumerable(Of T)
            Private ReadOnly _selector As Func(Of T, IEnumerable(Of T))

            Public Sub New(base As IEnumerable(Of T), selector As Func(Of T, IEnumerable(Of T)))
                _base = base
                _selector = selector
            End Sub

            Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
                Return New FlattenTreeEnumerator(Me)
            End Function

            Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
                Return GetEnumerator()
            End Function

            Private NotInheritable Class FlattenTreeEnumerator
                Implements IEnumerator(Of T)

                Private ReadOnly _owner As FlattenTreeEnumerable(Of T)
                ''' <summary>
                ''' The top of the stack is the level currently being read, and the root sequence's
                ''' enumerator sits at the bottom.
                ''' </summary>
                Private ReadOnly _nested As New Stack(Of IEnumerator(Of T))
                Private _current As T

                Public Sub New(owner As FlattenTreeEnumerable(Of T))
                    _owner = owner
                    _nested.Push(owner._base.GetEnumerator())
                End Sub

                ''' <summary>
                ''' Disposes every enumerator still on the stack, so stopping a walk early releases
                ''' the levels that are still open.
                ''' </summary>
                Public Sub Dispose() Implements IEnumerator(Of T).Dispose
                    If _nested Is Nothing Then Exit Sub

                    Do While _nested.Count > 0
                        _nested.Pop().Dispose()
                    Loop
                End Sub

                Public ReadOnly Property Current As T Implements IEnumerator(Of T).Current
                    Get
                        Return _current
                    End Get
                End Property

                Private ReadOnly Property Current_Object As Object Implements IEnumerator.Current
                    Get
                        Return Current
                    End Get
                End Property

                ''' <summary>
                ''' Pops exhausted levels until one yields an item, then pushes that item's children
                ''' so the next call descends into them. For roots [G, x], where G has children a
                ''' and b, the order is G, a, b, x. After b the child level is exhausted and popped,
                ''' and the root level moves on to x.
                ''' </summary>
                Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                    Do While _nested.Count > 0 AndAlso Not _nested.Peek().MoveNext()
                        _nested.Pop()
                    Loop
                    If _nested.Count > 0 Then
                        _current = _nested.Peek().Current
                        Dim ch = _owner._selector(_current)
                        If ch IsNot Nothing Then
                            _nested.Push(ch.GetEnumerator())
                        End If
                        Return True
                    End If

                    Return False
                End Function

                ''' <summary>
                ''' A new walk needs a fresh GetEnumerator call.
                ''' </summary>
                Public Sub Reset() Implements IEnumerator.Reset
                    Throw New NotSupportedException()
                End Sub
            End Class
        End Class

    End Class

    ''' <summary>
    ''' A group selector whose state is derived from its children and pushed down to them.
    ''' </summary>
    Friend NotInheritable Class TargetGroupSelector
        Inherits TargetSelector

        Private _children As IEnumerable(Of TargetSelector)
        ''' <summary>
        ''' Guards against re-entry: while it is set, both the push to children and the
        ''' recomputation from children are skipped, so a cascade going down does not bounce back
        ''' up.
        ''' </summary>
        Private _updatingSelected As Boolean

        Public Sub New(target As TargetGroup)
            MyBase.New(target)
            ' The child selectors are built once, from a copied list of the group's children at
            ' construction time.
            _children = New ReadOnlyCollection(Of TargetSelector)(target.Children.Select(Function(c) TargetSelector.Create(c)).ToList())
            For Each t In _children
                AddHandler t.PropertyChanged, AddressOf OnChildPropertyChanged
            Next t
            ' Derives the starting value from the children. A group with no children ends up with
            ' Nothing, because no child ever sets sel.
            UpdateSelected()
        End Sub

        Public ReadOnly Property Children As IEnumerable(Of TargetSelector)
            Get
                Return _children
            End Get
        End Property

        Protected Overrides Sub OnSelectedChanged()
            If _updatingSelected Then Exit Sub

            Try
                _updatingSelected = True
                Dim sel = Selected
                ' An indeterminate value is not pushed down, so the children keep their mixed
                ' values when the group itself becomes Nothing.
                If Not sel.HasValue Then Exit Sub

                For Each c In _children
                    c.Selected = Selected
                Next c
            Finally
                _updatingSelected = False
            End Try
        End Sub

        Private Sub UpdateSelected()
            If _updatingSelected Then Exit Sub

            Try
                _updatingSelected = True
                Dim sel As Boolean?

                ' Checks each child. If all children agree, the group takes that value, so True
                ' and True give True. True and False set Nothing and stop the scan. An
                ' indeterminate child ends the scan without changing this group's value.
                For Each t In _children
                    Dim tsel = t.Selected
                    If Not tsel.HasValue Then Exit Sub
                    If Not sel.HasValue Then
                        sel = t.Selected
                    ElseIf sel.Value <> t.Selected.Value Then
                        Selected = Nothing
                        Exit Sub
                    End If
                Next t

                Selected = sel
            Finally
                _updatingSelected = False
            End Try
        End Sub

        Private Sub OnChildPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Only Selected changes trigger a recompute; other property names are ignored.
            If String.Equals(e.PropertyName, NameOf(Selected), StringComparison.Ordinal) Then
                UpdateSelected()
            End If
        End Sub
    End Class
End Namespace
