' Keeps client-side, observable status for remote task execution. Run, stop and settings calls are
' forwarded to the service through the base client. Task-status and transfer-progress events
' arrive both from the service's event source and from polling in UpdateStatus. Each task gets a
' one-item replay subject of its latest status, and each task/target pair gets one for its latest
' progress; a larger replay subject announces every new pair, so a TaskStatus built later still
' learns of all target streams. Task status is kept only for tasks registered by GetTaskStatus or
' Run, and Dispose completes every stream.
Imports System.ComponentModel.Composition
Imports System.Reactive.Disposables
Imports System.Reactive.Linq
Imports System.Reactive.Subjects
Imports ZenroRo.WellaVan.Transfer.Client.ServiceClients
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services

Namespace Model
NotInheritable Class ExecutionManager
    Inherits ClientBase(Of IExecutionManager)
    Implements IExecutionManager, IExecutionEventSink, ITaskEventSink

#Region "Fields"
    Private disposedValue As Boolean ' To detect redundant calls
    Private ReadOnly _eventSubscription As IDisposable
    Private ReadOnly _taskManager As ITaskManager
    Private ReadOnly _targetManager As ITargetManager
    ''' <summary>
    ''' Keyed by task id; a buffer of one gives a new subscriber the latest status at once.
    ''' </summary>
    Private ReadOnly _taskStatuses As New Dictionary(Of Guid, ReplaySubject(Of TaskStatusEventArgs))
    ''' <summary>
    ''' Keyed by (task id, target id); a target id of Guid.Empty holds progress reported for the
    ''' task as a whole.
    ''' </summary>
    Private ReadOnly _targetStatuses As New Dictionary(Of Tuple(Of Guid, Guid), ReplaySubject(Of TransferProgressEventArgs))
    ''' <summary>
    ''' Announces each newly created per-target stream as (task, target, stream). The buffer of
    ''' 20000 lets a late subscriber replay up to that many past announcements; older ones are lost.
    ''' It is not ReadOnly because ClearStatus replaces it.
    ''' </summary>
    Private _targetStatusAdditions As New ReplaySubject(Of Tuple(Of Guid, Guid, IObservable(Of TransferProgressEventArgs)))(20000)
    ''' <summary>
    ''' Hot stream without replay, so subscribers see only events published after they subscribe,
    ''' including events filtered out of the per-target streams.
    ''' </summary>
    Private ReadOnly _transferProgress As _
        New Subject(Of TransferProgressEventArgs)
    Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Client.Execution")

#End Region 'Fields

#Region "Constructors"
    Public Sub New(uri As String, taskManager As ITaskManager, targetManager As ITargetManager)
        MyBase.New(uri)
        If taskManager Is Nothing Then
            Throw New ArgumentNullException("taskManager")
        End If

        If targetManager Is Nothing Then
            Throw New ArgumentNullException("targetManager")
        End If

        ' Opens the event source at the service address plus "/Events" with this instance as the
        ' sink; the callbacks subscribe and unsubscribe on the source, and the returned handle is
        ' released in Dispose.
        _eventSubscription = EventSourceFactory.Create(Of IExecutionEventSource)(
            Me, uri & "/Events",
            Sub(s)
                s.Subscribe()
            End Sub,
            Sub(s)
                s.Unsubscribe()
            End Sub)
        _taskManager = taskManager
        _targetManager = targetManager
        ' The task manager must be the concrete TaskManager or this cast throws; registering
        ' routes target removals to TargetRemoved.
        DirectCast(_taskManager, TaskManager).RegisterITaskEventSink(Me)
    End Sub
#End Region 'Constructors

#Region "Methods"

    Protected Overrides Sub Dispose(disposing As Boolean)
        Try

            If Not Me.disposedValue Then
                If disposing Then
                    If _eventSubscription IsNot Nothing Then _eventSubscription.Dispose()
                    ' Completing each subject before disposing lets subscribers end their
                    ' pipelines normally.
                    For Each status In _taskStatuses.Values
                        status.OnCompleted()
                    Next
                    For Each status In _targetStatuses.Values
                        status.OnCompleted()
                    Next
                    _targetStatusAdditions.OnCompleted()
                    _transferProgress.OnCompleted()
                    If _targetStatusAdditions IsNot Nothing Then _targetStatusAdditions.Dispose()
                    If _transferProgress IsNot Nothing Then _transferProgress.Dispose()
                    ' Unregisters so the task manager no longer calls back into a disposed
                    ' instance.
                    DirectCast(_taskManager, TaskManager).RegisterITaskEventSink(Nothing)
                End If

            End If
            Me.disposedValue = True

        Finally
            ' In Finally so base cleanup runs even if a subscriber's completion handler throws.
            MyBase.Dispose(disposing)
        End Try

    End Sub

    Public ReadOnly Property TransferProgress As System.IObservable(Of ZenroRo.WellaVan.Transfer.Core.TransferProgressEventArgs)
        Get
            Return _transferProgress
        End Get
    End Property

    Public Function GetTaskStatus(task As Task) As TaskStatus


        ' Registering the task here is what lets UpdateTaskStatus deliver status events for it;
        ' repeated calls reuse the same subject.
        If Not _taskStatuses.ContainsKey(task.Id) Then
            _taskStatuses.Add(task.Id, New ReplaySubject(Of TaskStatusEventArgs)(1))
        End If
        ' Targets are resolved through the target manager and grouped, and each group keeps only
        ' children whose ids are in the task's targets. Per-target streams come from the additions
        ' replay, filtered to this task and reduced to (target id, stream).
        Return New TaskStatus(
            task,
            TargetGroup.GroupTargets(task.Targets.Select(Function(t) _
                                    _targetManager.GetItem(t))) _
            .Select(Function(g) _
                        New TargetGroupStatus(task.Id,
                                              g,
                                              g.Children.Where(Function(c) _
                                                                   task.Targets.Any(Function(t) _
                                                                                        t = c.Id)))),
            _taskStatuses(task.Id),
            Observable.Where(_targetStatusAdditions, Function(t) _
                                                         t.Item1 = task.Id) _
            .Select(Function(t) Tuple.Create(t.Item2, t.Item3)),
            _targetManager)
    End Function


    Public Sub ClearStatus()
        _taskStatuses.Clear()
        _targetStatuses.Clear()
        ' Replaced with a fresh buffer so later GetTaskStatus calls do not replay announcements of
        ' the cleared streams.
        _targetStatusAdditions.Dispose()
        _targetStatusAdditions = New ReplaySubject(Of Tuple(Of Guid, Guid, IObservable(Of TransferProgressEventArgs)))(20000)
    End Sub

    Public Sub UpdateStatus()
        ' First resets each known target stream whose target still belongs to its task to Unknown
        ' with an empty message, so stale values do not survive; pairs for removed tasks or
        ' targets are left unchanged.
        For Each status In _targetStatuses

            Dim task = _taskManager.GetItem(status.Key.Item1)


            If task IsNot Nothing AndAlso task.Targets.Contains(status.Key.Item2) Then
                status.Value.OnNext(New TransferProgressEventArgs(status.Key.Item1, status.Key.Item2, String.Empty, TransferStatus.Unknown))
            End If
        Next
        ' Then applies the service's current snapshot, skipping null entries, tasks the task
        ' manager does not know, and targets no longer in their task; Guid.Empty targets
        ' (task-level progress) pass.
        For Each status In (GetCurrentTransferStatus() _
            .Where(Function(tpea)
                       If tpea Is Nothing Then
                           Return False
                       End If
                       Dim tpeaTask = _taskManager.GetItem(tpea.Task)
                       If tpeaTask Is Nothing Then
                           Return False
                       End If
                       Return tpeaTask.Targets.Contains(tpea.Target) Or tpea.Target = Guid.Empty
                   End Function))

            UpdateTransferProgress(status)
        Next

        ' Task statuses last, so each task stream ends on the service's current running state.
        For Each taskStatus In GetCurrentTaskStatus()
            UpdateTaskStatus(taskStatus)
        Next
    End Sub

    Public Sub UpdateTransferProgress(e As TransferProgressEventArgs)
        ' Every event reaches TransferProgress before any filtering.
        _transferProgress.OnNext(e)

        Dim key = Tuple.Create(e.Task, e.Target)
        Dim task = _taskManager.GetItem(e.Task)

        ' Kept when the task is unknown locally, the event is task-level, or the target still
        ' belongs to the task; events for a target removed from a known task are only broadcast.
        If task Is Nothing OrElse
            e.Target = Guid.Empty OrElse
            task.Targets.Contains(e.Target) Then

            ' The first event for a pair creates its stream and announces it, so any TaskStatus
            ' watching the additions starts tracking that target.
            If Not _targetStatuses.ContainsKey(key) Then
                Dim targetStat As New ReplaySubject(Of TransferProgressEventArgs)(1)
                _targetStatuses.Add(key, targetStat)
                _targetStatusAdditions.OnNext(Tuple.Create(e.Task, e.Target, CType(targetStat, IObservable(Of TransferProgressEventArgs))))
            End If

            _targetStatuses(key).OnNext(e)
            ' Shows the first eight characters of the task and target ids; the output order is
            ' task, target, status, message.
            _trace.TraceEvent(TraceEventType.Information, 0, "Transfer progress: [{0} {2}] ({3}) {1}", e.Task.ToString.Substring(0, 8), e.Message, e.Target.ToString.Substring(0, 8), e.Status)

        End If
    End Sub

    Private Sub UpdateTaskStatus(e As TaskStatusEventArgs)

        Dim sme As ScheduledMessage.ScheduledMessageEventArgs = TryCast(e, ScheduledMessage.ScheduledMessageEventArgs)

        If sme IsNot Nothing Then
            _trace.TraceEvent(TraceEventType.Warning, 0, "Scheduled Message event found for task {0}..", e.Task)

            ' A scheduled-message event whose directory starts with the marker becomes task-level
            ' progress whose message is the directory with each occurrence of the marker removed,
            ' e.g. "Fake_MessageBackup done" gives "Backup done". The status is still processed
            ' below.
            If sme.Directory.StartsWith("Fake_Message") Then
                UpdateTransferProgress(New TransferProgressEventArgs(sme.Task, Guid.Empty, sme.Directory.Replace("Fake_Message", ""), TransferStatus.Unknown))
            End If


        End If


        ' Events for tasks never registered by GetTaskStatus or Run are dropped, not buffered.
        If Not _taskStatuses.ContainsKey(e.Task) Then
            _trace.TraceEvent(TraceEventType.Warning, 0, "Task id {0} not found for status update.", e.Task)
            Return
        End If
        _taskStatuses(e.Task).OnNext(e)

        _trace.TraceEvent(TraceEventType.Information, 0, "Task Status: [{0}] {1}", e.Task.ToString.Substring(0, 8), If(e.Running, "Running", "Stopped"))
    End Sub

    Private Sub Run(task As Guid, immediate As Boolean)
        ' Registers the task before asking the service to run it, so status events sent back for
        ' the run are not dropped by UpdateTaskStatus.
        If Not _taskStatuses.ContainsKey(task) Then
            _taskStatuses.Add(task, New ReplaySubject(Of TaskStatusEventArgs)(1))
        End If
        If immediate Then
            TryClientOperation(Sub(client)
                                   client.RunImmediately(task)
                               End Sub)
        Else
            TryClientOperation(Sub(client)
                                   client.Run(task)
                               End Sub)
        End If
    End Sub
#End Region 'Methods

    ''' <summary>
    ''' The retry count lives on the service; both accessors only forward through
    ''' TryClientOperation.
    ''' </summary>
    Public Function GetTransferRetryCount() As Integer Implements IExecutionManager.GetTransferRetryCount
        Return TryClientOperation(Function(client) client.GetTransferRetryCount())
    End Function

    Public Sub SetTransferRetryCount(value As Integer) Implements IExecutionManager.SetTransferRetryCount
        TryClientOperation(Sub(client) client.SetTransferRetryCount(value))
    End Sub

#Region "IExecutionManager  Members"


    Public Sub Run(task As System.Guid) Implements ZenroRo.WellaVan.Transfer.Core.Services.IExecutionManager.Run
        Run(task, False)
    End Sub

    Public Sub RunImmediately(task As System.Guid) Implements ZenroRo.WellaVan.Transfer.Core.Services.IExecutionManager.RunImmediately
        Run(task, True)
    End Sub

    ''' <summary>
    ''' Unlike Run, this and the following service calls do not register the task, so status events
    ''' for a task touched only here are dropped.
    ''' </summary>
    Public Sub SkipRun(task As Guid) Implements ZenroRo.WellaVan.Transfer.Core.Services.IExecutionManager.SkipRun
        TryClientOperation(Sub(client) client.SkipRun(task))
    End Sub

    Public Sub [Stop](task As System.Guid) Implements ZenroRo.WellaVan.Transfer.Core.Services.IExecutionManager.Stop
        TryClientOperation(Sub(client) client.Stop(task))
    End Sub

    Public Sub RunTarget(task As System.Guid, target As System.Guid) Implements ZenroRo.WellaVan.Transfer.Core.Services.IExecutionManager.RunTarget
        TryClientOperation(Sub(client) client.RunTarget(task, target))
    End Sub

    Public Function GetCurrentTransferStatus() As System.Collections.Generic.IEnumerable(Of TransferProgressEventArgs) Implements ZenroRo.WellaVan.Transfer.Core.Services.IExecutionManager.GetCurrentTransferStatus
        Return TryClientOperation(Function(client) client.GetCurrentTransferStatus())
    End Function

    Public Function GetCurrentTaskStatus() As System.Collections.Generic.IEnumerable(Of TaskStatusEventArgs) Implements ZenroRo.WellaVan.Transfer.Core.Services.IExecutionManager.GetCurrentTaskStatus
        Return TryClientOperation(Function(client) client.GetCurrentTaskStatus())
    End Function

    Public Sub ForceTransfer(task As Guid) Implements IExecutionManager.ForceTransfer
        TryClientOperation(Sub(client) client.ForceTransfer(task))
    End Sub

    ''' <summary>
    ''' Pushed service events take the same paths as values polled by UpdateStatus.
    ''' </summary>
    Private Sub IExecutionEventSink_TaskStatusUpdated(e As TaskStatusEventArgs) Implements IExecutionEventSink.TaskStatusUpdated
        UpdateTaskStatus(e)
    End Sub

    Private Sub IExecutionEventSink_TransferProgressUpdated(e As TransferProgressEventArgs) Implements IExecutionEventSink.TransferProgressUpdated
        UpdateTransferProgress(e)
    End Sub


#End Region

#Region "ITaskEventSink Members"

    Public Sub TargetAdded(taskId As Guid, targetId As Guid) Implements ITaskEventSink.TargetAdded
        'do nothing
    End Sub

    ''' <summary>
    ''' Dropping the pair stops UpdateStatus from resetting it; a later event for the same pair
    ''' would create and announce a new stream.
    ''' </summary>
    Public Sub TargetRemoved(taskId As Guid, targetId As Guid) Implements ITaskEventSink.TargetRemoved
        Dim key = Tuple.Create(taskId, targetId)
        If _targetStatuses.ContainsKey(key) Then
            _targetStatuses.Remove(key)
        End If
    End Sub

    Public Sub OnScheduleChanged(id As Guid, schedule As Schedule) Implements ITaskEventSink.OnScheduleChanged
    End Sub

    Public Sub OnAdded(id As Guid) Implements ITaskEventSink.OnAdded
    End Sub

    Public Sub OnRemoved(id As Guid) Implements ITaskEventSink.OnRemoved
    End Sub

    Public Sub OnItemPropertyChanged(id As Guid, propertyName As String, newValue As Object) Implements _
        ITaskEventSink.OnItemPropertyChanged
    End Sub

    Public Sub OnInfoPropertyChanged(itemId As Guid, propertyName As String, newValue As Object) Implements _
        ITaskEventSink.OnInfoPropertyChanged
    End Sub

#End Region
End Class
End Namespace
