' Wraps a TargetGroup for one task, pairing it with a status entry per displayed target and a
' name-sorted view of those entries for display. It re-raises the group's Name changes as its own
' PropertyChanged and relays each child's PropertyChanged through TargetPropertyChanged. Child
' subscriptions follow the children collection as entries are added or removed. Dispose disposes
' the child statuses and detaches from the group.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports ZenroRo.WellaVan.Transfer.Core
Imports System.Windows.Data

Namespace Model
    Friend NotInheritable Class TargetGroupStatus
        Implements IDisposable
        Implements INotifyPropertyChanged

        Private disposedValue As Boolean
        Private ReadOnly _group As TargetGroup
        Private ReadOnly _children As ObservableCollection(Of TargetStatus)
        Private ReadOnly _childrenView As CollectionView

        Public Sub New(task As Guid, group As TargetGroup)
            ' By default every child of the group is displayed.
            Me.New(task, group, group.Children)
        End Sub

        Public Sub New(task As Guid, group As TargetGroup, displayChildren As IEnumerable(Of Target))
            If group Is Nothing Then Throw New ArgumentNullException(NameOf(group))
            If displayChildren Is Nothing Then Throw New ArgumentNullException(NameOf(displayChildren))
            _group = group
            AddHandler _group.PropertyChanged, AddressOf OnGroupPropertyChanged
            ' Every status starts as TaskStatus.InitialTargetStatus for the given task.
            _children = New ObservableCollection(Of TargetStatus)(displayChildren.Select(Function(t) New TargetStatus(task, t, TaskStatus.InitialTargetStatus)))
            AddHandler _children.CollectionChanged, AddressOf ChildCollectionChanged
            ' CollectionChanged only reports later changes, so the initial children are hooked up
            ' here.
            For Each target In _children
                AddHandler target.PropertyChanged, AddressOf OnTargetPropertyChanged
            Next

            Dim view = New ListCollectionView(_children)
            ' Sorts by Name using EmptyLastStringComparer over ordinal ignore-case comparison. The
            ' view wraps the same collection, so later adds and removes appear in it.
            view.CustomSort = New PropertyComparer(Of TargetStatus, String)(Function(t) t.Name, New EmptyLastStringComparer(StringComparer.OrdinalIgnoreCase))
            _childrenView = view
        End Sub

        ''' <summary>
        ''' The work runs only on the first call made with disposing set; disposedValue is set on
        ''' every call.
        ''' </summary>
        Private Sub Dispose(disposing As Boolean)
            If Not disposedValue Then
                If disposing Then
                    For Each target In _children
                        target?.Dispose()
                    Next
                    RemoveHandler _group.PropertyChanged, AddressOf OnGroupPropertyChanged
                End If
            End If

            disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _group.Name
            End Get
        End Property

        Friend ReadOnly Property Id As Guid
            Get
                Return _group.Id
            End Get
        End Property

        Public ReadOnly Property Children As ObservableCollection(Of TargetStatus)
            Get
                Return _children
            End Get
        End Property

        Public ReadOnly Property ChildrenView As CollectionView
            Get
                Return _childrenView
            End Get
        End Property

        Public Function ContainsTarget(id As Guid) As Boolean
            ' Checks both the group's current children and the displayed statuses, so a target
            ' counts when it appears in either, for example when displayChildren differs from
            ' group.Children.
            Return _group.Children.Any(Function(t) t.Id = id) OrElse _children.Any(Function(ts) ts.Id = id)
        End Function

        Private Sub OnGroupPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Only Name changes are forwarded, because Name is the only group-derived property
            ' that reports changes here.
            If String.Equals(e.PropertyName, NameOf(Name), StringComparison.Ordinal) Then
                OnPropertyChanged(NameOf(Name))
            End If
        End Sub

        ''' <summary>
        ''' Keeps subscriptions matched to the collection: removed entries are unhooked and added
        ''' ones hooked.
        ''' </summary>
        Private Sub ChildCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
            If e.OldItems IsNot Nothing Then
                For Each target In e.OldItems.OfType(Of TargetStatus)
                    RemoveHandler target.PropertyChanged, AddressOf OnTargetPropertyChanged
                Next
            End If
            If e.NewItems IsNot Nothing Then
                For Each target In e.NewItems.OfType(Of TargetStatus)
                    AddHandler target.PropertyChanged, AddressOf OnTargetPropertyChanged
                Next
            End If
        End Sub

        Private Sub OnTargetPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Sender becomes this group status rather than the child, while the child's property
            ' name is passed on unchanged.
            RaiseEvent TargetPropertyChanged(Me, e)
        End Sub

        Public Event TargetPropertyChanged As PropertyChangedEventHandler

        Private Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    End Class
End Namespace
