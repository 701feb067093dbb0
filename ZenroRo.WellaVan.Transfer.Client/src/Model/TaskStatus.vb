' Presents one transfer task's live status to a WPF UI: whether it is running, the task-level
' status and message, per-target progress grouped under target groups, an aggregate target status
' and a flag for modified source files. The constructor wires three inputs. A status stream drives
' Running. A stream of (target id, progress stream) pairs is turned into TargetGroupStatus and
' TargetStatus entries by TargetProgressUpdated. The task's Targets collection has its additions
' and removals mirrored into those groups. Collection updates are marshalled to the dispatcher of
' the constructing thread, and Dispose unhooks the task handlers and releases subscriptions,
' groups and file watchers.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Reactive.Disposables
Imports System.Reactive.Linq
Imports System.Threading
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services

Namespace Model
    Friend NotInheritable Class TaskStatus
        Implements INotifyPropertyChanged, IDisposable

        ''' <summary>
        ''' Shared by all instances; warnings and information about targets added to a task status
        ''' are written here.
        ''' </summary>
        Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Client.Execution")
        Private disposedValue As Boolean
        ''' <summary>
        ''' Every long-lived subscription lands here so Dispose can release it in one loop;
        ''' TargetProgressUpdated also appends one per task-level progress stream it receives.
        ''' </summary>
        Private ReadOnly _subscriptions As New List(Of IDisposable)()
        Private ReadOnly _manager As ITargetManager
        Private ReadOnly _taskStatus As IObservable(Of TaskStatusEventArgs)
        Private ReadOnly _dispatcher As Windows.Threading.Dispatcher
        Private ReadOnly _task As Task
        Private _statusDisplay As System.Windows.Controls.Control
        Private _statusSubscription As IDisposable
        Private _showInfo As Boolean
        ''' <summary>
        ''' Starts true, unlike the other display flags.
        ''' </summary>
        Private _showFull As Boolean = True
        Private _hasModifiedFile As Boolean
        Private _running As Boolean
        Private _status As TransferStatus
        Private _message As String
        ''' <summary>
        ''' Replaced in the constructor by a collection seeded with the supplied groups; the sorted
        ''' view and the change handler are attached to that replacement.
        ''' </summary>
        Private ReadOnly _targets As New ObjectModel.ObservableCollection(Of TargetGroupStatus)()
        Private ReadOnly _targetsView As System.Windows.Data.CollectionView
        Private _fileSelector As Func(Of Object, IEnumerable(Of TaskFile))
        ''' <summary>
        ''' A single Info event with empty ids, used as the placeholder progress for targets added
        ''' to the task before any real progress arrives.
        ''' </summary>
        Private Shared ReadOnly _initialTargetStatus As IObservable(Of TransferProgressEventArgs) = Observable.Return(New TransferProgressEventArgs(Guid.Empty, Guid.Empty, "No status received", TransferStatus.Info))
        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Null groups are not checked here; the other four arguments throw ArgumentNullException.
        ''' Initial groups get their TargetPropertyChanged handler here because
        ''' TargetsCollectionChanged only sees later changes.
        ''' </summary>
        Public Sub New(task As Task, groups As IEnumerable(Of TargetGroupStatus), status As IObservable(Of TaskStatusEventArgs), targets As IObservable(Of Tuple(Of Guid, IObservable(Of TransferProgressEventArgs))), manager As ITargetManager)
            If task Is Nothing Then
                Throw New ArgumentNullException(NameOf(task))
            End If
            If status Is Nothing Then
                Throw New ArgumentNullException(NameOf(status))
            End If
            If targets Is Nothing Then
                Throw New ArgumentNullException(NameOf(targets))
            End If
            If manager Is Nothing Then
                Throw New ArgumentNullException(NameOf(manager))
            End If

            _task = task
            AddHandler task.InfoPropertyChanged, AddressOf TaskInfoPropertyChanged
            AddHandler task.Targets.CollectionChanged, AddressOf TaskTargetsCollectionChanged
            _manager = manager

            _taskStatus = status
            _targets = New ObjectModel.ObservableCollection(Of TargetGroupStatus)(groups)
            AddHandler _targets.CollectionChanged, AddressOf TargetsCollectionChanged
            For Each t In _targets
                AddHandler t.TargetPropertyChanged, AddressOf TargetPropertyChanged
            Next

            ' Handle task status updates.
            _subscriptions.Add(
                status.Subscribe(
                    Sub(ts As TaskStatusEventArgs)
                        ' Only a real change of state raises PropertyChanged. This subscription is
                        ' not marshalled, so the event fires on whichever thread the status stream
                        ' publishes on.
                        If ts.Running <> _running Then
                            _running = ts.Running
                            OnPropertyChanged(NameOf(Running))
                        End If
                    End Sub))

            ' Handle updates to the targets/groups added to the task.
            _subscriptions.Add(
                targets.ObserveOnDispatcher().Subscribe(AddressOf TargetProgressUpdated))

            ' Store the current/UI dispatcher for later use when updating task status.
            _dispatcher = Windows.Threading.Dispatcher.CurrentDispatcher

            ' The view sorts groups by Name with an ordinal, case-insensitive comparer wrapped in
            ' EmptyLastStringComparer, leaving the underlying collection in insertion order.
            Dim targetsView As New System.Windows.Data.ListCollectionView(_targets)
            targetsView.CustomSort = New PropertyComparer(Of TargetGroupStatus, String)(Function(t) t.Name, New EmptyLastStringComparer(StringComparer.OrdinalIgnoreCase))
            _targetsView = targetsView
        End Sub

        ''' <summary>
        ''' Guarded by disposedValue so repeated calls do nothing. Groups are disposed here as well
        ''' as subscriptions, because each group owns its child target statuses.
        ''' </summary>
        Private Sub Dispose(disposing As Boolean)
            If Not disposedValue Then
                If disposing Then
                    RemoveHandler _task.InfoPropertyChanged, AddressOf TaskInfoPropertyChanged
                    RemoveHandler _task.Targets.CollectionChanged, AddressOf TaskTargetsCollectionChanged

                    For Each d In _subscriptions
                        d.Dispose()
                    Next

                    For Each t In _targets
                        t.Dispose()
                    Next

                    If _statusSubscription IsNot Nothing Then
                        _statusSubscription.Dispose()
                    End If
                    If _fileWatchers IsNot Nothing Then
                        _fileWatchers.Dispose()
                    End If
                End If

                disposedValue = True
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code. Put cleanup code in 'Dispose(disposing As Boolean)' method
            Dispose(disposing:=True)
            GC.SuppressFinalize(Me)
        End Sub

        Public ReadOnly Property Task() As Task
            Get
                Return _task
            End Get
        End Property

        ''' <summary>
        ''' Null is rejected and assigning the same control again is a no-op. The old subscription
        ''' is always dropped, but a new one is made only if the control implements IObserver(Of
        ''' TaskStatusEventArgs); then it receives task status events on the dispatcher.
        ''' </summary>
        Public Property StatusDisplay As System.Windows.Controls.Control
            Get
                Return _statusDisplay
            End Get
            Set(value As System.Windows.Controls.Control)
                If value Is Nothing Then
                    Throw New ArgumentNullException(NameOf(value))
                End If

                If Object.ReferenceEquals(value, _statusDisplay) Then
                    Return
                End If

                If _statusSubscription IsNot Nothing Then
                    _statusSubscription.Dispose()
                End If
                _statusDisplay = value
                Dim observer = TryCast(_statusDisplay, IObserver(Of TaskStatusEventArgs))
                If observer IsNot Nothing Then
                    _statusSubscription = _taskStatus.ObserveOnDispatcher().Subscribe(observer)
                End If
                OnPropertyChanged(NameOf(StatusDisplay))
            End Set
        End Property

        ''' <summary>
        ''' This and the next two flags raise PropertyChanged only when the value actually changes.
        ''' </summary>
        Public Property ShowInfo() As Boolean
            Get
                Return _showInfo
            End Get
            Set(value As Boolean)
                If value = _showInfo Then
                    Return
                End If
                _showInfo = value
                OnPropertyChanged(NameOf(ShowInfo))
            End Set
        End Property

        Public Property ShowFull() As Boolean
            Get
                Return _showFull
            End Get
            Set(value As Boolean)
                If value = _showFull Then
                    Return
                End If
                _showFull = value
                OnPropertyChanged(NameOf(ShowFull))
            End Set
        End Property

        Public Property HasModifiedFile() As Boolean
            Get
                Return _hasModifiedFile
            End Get
            Set(value As Boolean)
                If value = _hasModifiedFile Then
                    Return
                End If
                _hasModifiedFile = value
                OnPropertyChanged(NameOf(HasModifiedFile))
            End Set
        End Property

        Public ReadOnly Property Running As Boolean
            Get
                Return _running
            End Get
        End Property

        ''' <summary>
        ''' Status and Message are written only by TaskProgressUpdated.
        ''' </summary>
        Public ReadOnly Property Status() As TransferStatus
            Get
                Return _status
            End Get
        End Property

        Public ReadOnly Property Message() As String
            Get
                Return _message
            End Get
        End Property

        ''' <summary>
        ''' Exposes the sorted view rather than the collection, so bindings see groups ordered by
        ''' name.
        ''' </summary>
        Public ReadOnly Property Targets() As System.Windows.Data.CollectionView
            Get
                Return _targetsView
            End Get
        End Property

        ''' <summary>
        ''' Flattens the children of all groups and picks the worst status in the order Error,
        ''' Warning, Info, Success. For children Success, Info and Warning the result is Warning;
        ''' with no children at all it is Success.
        ''' </summary>
        Public ReadOnly Property TargetStatus As TransferStatus
            Get
                Dim children = _targets.SelectMany(Function(t) t.Children, Function(t, c) c)
                If children.Any(Function(t) t.Status = TransferStatus.Error) Then
                    Return TransferStatus.Error
                End If
                If children.Any(Function(t) t.Status = TransferStatus.Warning) Then
                    Return TransferStatus.Warning
                End If
                If children.Any(Function(t) t.Status = TransferStatus.Info) Then
                    Return TransferStatus.Info
                End If
                Return TransferStatus.Success
            End Get
        End Property

        ''' <summary>
        ''' Every assignment rebuilds the file watchers, even if the same delegate or Nothing is set
        ''' again.
        ''' </summary>
        Public Property FileSelector As Func(Of Object, IEnumerable(Of TaskFile))
            Get
                Return _fileSelector
            End Get
            Set(value As Func(Of Object, IEnumerable(Of TaskFile)))
                _fileSelector = value
                ResetFileWatchers()
            End Set
        End Property

        Private Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' Re-posts itself through BeginInvoke when called off the dispatcher thread, because it
        ''' mutates collections bound to the UI. An empty id marks the task's own progress stream;
        ''' any other id is resolved through the manager.
        ''' </summary>
        Private Sub TargetProgressUpdated(value As Tuple(Of Guid, IObservable(Of TransferProgressEventArgs)))
            If Not _dispatcher.CheckAccess Then
                _dispatcher.BeginInvoke(New Action(Of Tuple(Of Guid, IObservable(Of TransferProgressEventArgs)))(AddressOf TargetProgressUpdated), New Object() {value})
                Return
            End If

            If value.Item1 = Guid.Empty Then
                ' The ID is empty, listen for the task status events.
                _subscriptions.Add(value.Item2.Subscribe(AddressOf TaskProgressUpdated))
            Else
                ' Get the current target path for the target ID.
                Dim target = _manager.GetItem(value.Item1)

                Dim targetGroup = TryCast(target, TargetGroup)
                Dim groupStatus As TargetGroupStatus
                If targetGroup IsNot Nothing Then
                    ' The item is a group,
                    If Not _targets.Any(Function(tg) tg.Id = target.Id) Then
                        ' Add the group.
                        Dim newGroupStatus = New TargetGroupStatus(_task.Id, targetGroup, New Target() {})
                        ' Inserts before the current last group, so with 3 groups the new one goes
                        ' to index 2. With none, index 0 is used and the new group is also the
                        ' last.
                        _targets.Insert(Math.Max(_targets.Count - 1, 0), newGroupStatus)
                        ' After the insert, Last() is the group that was previously last, not the
                        ' new one, unless the collection was empty.
                        groupStatus = _targets.Last()
                        ' An unnamed last group holds targets that had no group. Those belonging
                        ' to the new group are copied into a list first so they can be moved
                        ' without changing the collection being enumerated.
                        If String.IsNullOrEmpty(groupStatus.Name) Then
                            ' This may be the unnamed group, migrate its matching children.
                            Dim children = (From c In groupStatus.Children Where targetGroup.Children.Any(Function(t) t.Id = c.Id)).ToList()
                            For Each c In children
                                newGroupStatus.Children.Add(c)
                                groupStatus.Children.Remove(c)
                            Next
                        End If
                    End If
                Else
                    ' Lookup the group and update its status
                    groupStatus = _targets.FirstOrDefault(Function(t) t.ContainsTarget(value.Item1))
                    ' A target that no group claims goes into a trailing unnamed group, reused if
                    ' the last group already has an empty name, otherwise created and appended.
                    If groupStatus Is Nothing Then
                        If _targets.Count > 0 AndAlso String.IsNullOrEmpty(_targets(_targets.Count - 1).Name) Then
                            ' No group found, see if the last group is an empty group.
                            groupStatus = _targets(_targets.Count - 1)
                        Else
                            ' Add an empty group to group children.
                            groupStatus = New TargetGroupStatus(_task.Id, New TargetGroup())
                            _targets.Add(groupStatus)
                        End If

                        groupStatus.Children.Add(New TargetStatus(_task.Id, target, value.Item2))

                        _trace.TraceEvent(TraceEventType.Warning, 0, "Added unknown target {0} to task status {1}", New Object() {value.Item1, _task.Id})
                        Return
                    End If

                    ' Lookup the target and update the status.
                    For targetStatusIndex = 0 To groupStatus.Children.Count - 1
                        If groupStatus.Children(targetStatusIndex).Id = value.Item1 Then
                            groupStatus.Children(targetStatusIndex).Dispose()
                            groupStatus.Children(targetStatusIndex) = New TargetStatus(_task.Id, target, value.Item2)
                            _trace.TraceEvent(TraceEventType.Information, 0, "Added target {0} to task status {1}", New Object() {value.Item1, _task.Id})
                            Return
                        End If
                    Next

                    ' The group claims the target but has no child entry for it yet, so one is
                    ' appended.
                    groupStatus.Children.Add(New TargetStatus(_task.Id, target, value.Item2))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Called from the task-level progress subscription without marshalling, so both
        ''' notifications fire on the stream's thread. Both properties are raised on every event,
        ''' even if unchanged.
        ''' </summary>
        Private Sub TaskProgressUpdated(e As TransferProgressEventArgs)
            _status = e.Status
            _message = e.Message
            OnPropertyChanged(NameOf(Status))
            OnPropertyChanged(NameOf(Message))
        End Sub

        ''' <summary>
        ''' Any change to the task's info may change which files the selector returns, so watchers
        ''' are rebuilt.
        ''' </summary>
        Private Sub TaskInfoPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ResetFileWatchers()
        End Sub

        Private ReadOnly _watcherLock As New Object()
        Private ReadOnly _fileWatchers As New SerialDisposable()
        ''' <summary>
        ''' The lock serialises rebuilds, which can come from the FileSelector setter and from task
        ''' info changes. Assigning to the SerialDisposable disposes the previous watcher
        ''' subscription.
        ''' </summary>
        Private Sub ResetFileWatchers()
            SyncLock _watcherLock
                If _fileSelector Is Nothing Then
                    _fileWatchers.Disposable = Disposable.Empty
                    Return
                End If

                ' Only files with a non-blank original name that exist at rebuild time are
                ' watched; ToList below fixes that selection at this point.
                Dim selection = _fileSelector(_task.Info).Where(Function(tf) Not String.IsNullOrWhiteSpace(tf.OriginalName) AndAlso IO.File.Exists(tf.OriginalName))

                ' Add file watchers to the selected files if this is a useful type.
                Dim fileObservables = selection.Select(Function(tf) Observable.Timer(TimeSpan.FromSeconds(2), TimeSpan.FromSeconds(5)).Throttle(TimeSpan.FromSeconds(2)).Select(Function(u) IsFileModified(tf))).ToList()
                If fileObservables.Count > 0 Then
                    ' Combine all file observables to indicate whether at least one file has been modified.
                    _fileWatchers.Disposable = fileObservables.Aggregate(Function(l, r) l.CombineLatest(r, Function(lb, rb) lb Or rb)).Subscribe(CType(Sub(b) HasModifiedFile = b, Action(Of Boolean)))
                Else
                    ' Cancel any remaining file watchers.
                    _fileWatchers.Disposable = Disposable.Empty
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' A file counts as modified only when it still exists and its current write time, read
        ''' through TaskFile, differs from the stored LastWriteTimeUtc. An IOException counts as
        ''' unmodified; other exceptions propagate into the polling stream.
        ''' </summary>
        Private Shared Function IsFileModified(file As TaskFile) As Boolean
            ' Terminate if the original does not exist.
            If Not IO.File.Exists(file.OriginalName) Then
                Return False
            End If

            Try
                Dim writeTime = TaskFile.FromOriginalFileGetLastWriteTime(file.OriginalName)
                If file.LastWriteTimeUtc = writeTime Then
                    Return False
                End If

                Return True
            Catch ex As IO.IOException
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The task's Targets collection holds ids. Removed ids drop matching groups or child
        ''' entries, and added ids are fed to TargetProgressUpdated with the placeholder status.
        ''' </summary>
        Private Sub TaskTargetsCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
            If Not _dispatcher.CheckAccess Then
                _dispatcher.BeginInvoke(New EventHandler(Of Specialized.NotifyCollectionChangedEventArgs)(AddressOf TaskTargetsCollectionChanged), New Object() {sender, e})
                Return
            End If

            If e.OldItems IsNot Nothing Then
                ' Find any groups that completely match
                Dim oldGroups = New List(Of TargetGroupStatus)()
                ' Group removals are collected and applied after the loops because removing from
                ' _targets while enumerating it would throw. Child entries are removed at once and
                ' the inner loop exits immediately, so index shifting cannot skip an entry.
                For Each id In e.OldItems.OfType(Of Guid)()
                    For Each tg In _targets
                        If tg.Id = id Then
                            oldGroups.Add(tg)
                            ' A group matched by id stops the scan of groups for that id; a child
                            ' match only ends the search within its own group.
                            Exit For
                        End If

                        For targetIndex = 0 To tg.Children.Count - 1
                            If tg.Children(targetIndex).Id = id Then
                                tg.Children(targetIndex).Dispose()
                                tg.Children.RemoveAt(targetIndex)
                                Exit For
                            End If
                        Next
                    Next
                Next

                ' Remove the groups and dispose them, which disposes their child entries too
                For Each tg In oldGroups
                    ' Removing from _targets triggers TargetsCollectionChanged, which unhooks the
                    ' group's handler before it is disposed.
                    _targets.Remove(tg)
                    tg.Dispose()
                Next
            End If

            If e.NewItems IsNot Nothing Then
                For Each id In e.NewItems.OfType(Of Guid)()
                    TargetProgressUpdated(Tuple.Create(id, InitialTargetStatus))
                Next
            End If
        End Sub

        ''' <summary>
        ''' Keeps TargetPropertyChanged subscriptions in step with the groups present in _targets,
        ''' marshalling to the dispatcher first like the other collection handlers.
        ''' </summary>
        Private Sub TargetsCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
            ' Ensure that we've got the dispatcher for the messages.
            If Not _dispatcher.CheckAccess Then
                _dispatcher.BeginInvoke(New EventHandler(Of Specialized.NotifyCollectionChangedEventArgs)(AddressOf TargetsCollectionChanged), New Object() {sender, e})
                Return
            End If

            ' Remove watches for removed items.
            If e.OldItems IsNot Nothing Then
                For Each oldGroup In e.OldItems.OfType(Of TargetGroupStatus)()
                    RemoveHandler oldGroup.TargetPropertyChanged, AddressOf TargetPropertyChanged
                Next
            End If

            ' Watch any added items.
            If e.NewItems IsNot Nothing Then
                For Each newGroup In e.NewItems.OfType(Of TargetGroupStatus)()
                    AddHandler newGroup.TargetPropertyChanged, AddressOf TargetPropertyChanged
                Next
            End If
        End Sub

        ''' <summary>
        ''' Only a child's Status change can alter the aggregate, so only that is forwarded as a
        ''' TargetStatus change for bindings to re-read.
        ''' </summary>
        Private Sub TargetPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If String.Equals(e.PropertyName, "Status", StringComparison.Ordinal) Then
                OnPropertyChanged(NameOf(TargetStatus))
            End If
        End Sub

        ''' <summary>
        ''' Exposes the shared placeholder stream used for newly added targets.
        ''' </summary>
        Friend Shared ReadOnly Property InitialTargetStatus() As IObservable(Of TransferProgressEventArgs)
            Get
                Return _initialTargetStatus
            End Get
        End Property
    End Class
End Namespace
