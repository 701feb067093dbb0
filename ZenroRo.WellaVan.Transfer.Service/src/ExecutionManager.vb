' Schedules and runs transfers of tasks to their targets. Each task's schedule, force requests and
' sustained-executor updates become Rx streams that queue per-target sends and runs through
' TransferQueueManager and report progress through an ExecutionEventSource. Run, RunImmediately,
' RunTarget, SkipRun and Stop keep one RunStatus per task id in _runningTasks, guarded by
' _runLock. Its SerialDisposable holds the live subscriptions, so stopping a task means replacing
' them with Disposable.Empty. Progress events flow back through StatusEventSink, which records
' each target's last status in that RunStatus for later queries and stop reports. Task and target
' change events restart running tasks through a throttled subject, and target tests run separately
' through the same queue.
Imports System.ComponentModel.Composition
Imports System.Globalization
Imports System.Reactive.Disposables
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Extensions
Imports ZenroRo.WellaVan.Transfer.Core.Plugins
Imports ZenroRo.WellaVan.Transfer.Core.Services
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports Essential.Diagnostics
Imports System.Reactive.Linq
Imports System.Reactive.Subjects
Imports System.Reactive
Imports System.ServiceModel
Imports System.Xml.Linq

''' <summary>
''' Exported to MEF under its own type and three contracts, and hosted by WCF as a single instance,
''' so every client shares the same running-task state and test bookkeeping.
''' </summary>
<Export>
<Export(GetType(IExecutionManager))>
<Export(GetType(INotifySaveDataChanged))>
<Export(GetType(ITargetTest))>
<XmlConfigurable>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, IncludeExceptionDetailInFaults:=True)>
Friend NotInheritable Class ExecutionManager
    Implements IExecutionManager, IDisposable, INotifySaveDataChanged, ITargetTest, IXmlConfigurable

    Private _disposed As Boolean

    ''' <summary>
    ''' Task lifecycle events (run, stop, executors) go to the first trace source, per-transfer
    ''' progress and errors to the second.
    ''' </summary>
    Private Shared ReadOnly _taskTrace As New System.Diagnostics.TraceSource("ZenroRo.WellaVan.Transfer.Service.Execution")
    Private Shared ReadOnly _transferTrace As New System.Diagnostics.TraceSource("ZenroRo.WellaVan.Transfer.Service.Transfer")

    Private ReadOnly _taskManager As ITaskManager
    Private ReadOnly _targetManager As ITargetManager
    Private ReadOnly _eventSubscriptions As IDisposable

    Private ReadOnly _runQueue As TransferQueueManager
    ''' <summary>
    ''' Keyed by the (task type, target type) pair. QueueNonRunnable, QueueRunnable and QueueTargets
    ''' index it with that pair and throw KeyNotFoundException when no executor was exported for it.
    ''' </summary>
    Private ReadOnly _transferExecutors As IDictionary(Of Tuple(Of String, String), ITransferExecutor)
    Private ReadOnly _transferUntargetedExecutors As IDictionary(Of String, IUntargetedTransferExecutor)
    ''' <summary>
    ''' Priority per (task type, target type) pair, built from the same exports as
    ''' _transferExecutors and passed to RequestTransmission for every queued send or run.
    ''' </summary>
    Private ReadOnly _transferPriorities As IDictionary(Of Tuple(Of String, String), Integer)
    Private ReadOnly _targetTesters As IDictionary(Of String, ITargetTester)
    ''' <summary>
    ''' Factories that build an ITaskExecutor from a SustainedTask and a file resolver;
    ''' StartTaskExecution picks one by the task's Type.
    ''' </summary>
    Private ReadOnly _taskExecutorFactories As IDictionary(Of String, Func(Of SustainedTask, Func(Of TaskFile, String), ITaskExecutor))

    Private ReadOnly _fileManager As TaskFileManager

    ''' <summary>
    ''' One RunStatus per task id, added by Run or RunTarget and removed by OnTaskRemoved or cleared
    ''' by Dispose, so a stopped task keeps its entry and its last target statuses.
    ''' </summary>
    Private ReadOnly _runningTasks As New Dictionary(Of Guid, RunStatus)
    ''' <summary>
    ''' Executors per task id; StartTaskExecution creates each once and reuses it on later runs,
    ''' only stopping it in between.
    ''' </summary>
    Private ReadOnly _taskExecutors As New Dictionary(Of Guid, ITaskExecutor)
    ''' <summary>
    ''' Guards _runningTasks and _taskExecutors. Monitor locks are reentrant, which the code relies
    ''' on: SkipRun and RunTarget hold it while calling Run or StartSingleTargetTransfer, which take
    ''' it again.
    ''' </summary>
    Private ReadOnly _runLock As Object = New Object

    ''' <summary>
    ''' Restart requests from task and target change events; the constructor routes them through
    ''' IgnoreRepetition with a five-second window into SkipRun.
    ''' </summary>
    Private ReadOnly _propertyChangeRestarts As New Subject(Of Guid)
    ''' <summary>
    ''' Task ids pushed by ForceTransfer; scheduled and executor-driven transfers filter this stream
    ''' for their own task to trigger an extra run.
    ''' </summary>
    Private ReadOnly _forceUpdate As New Subject(Of Guid)

    Private ReadOnly _eventSource As New ExecutionEventSource

    ''' <summary>
    ''' Number of retries QueueTargets allows per target after an error; 2 unless configuration sets
    ''' another value.
    ''' </summary>
    Private _transferRetryCount As Integer = 2

    ''' <summary>
    ''' Every import is required. ToDictionary throws ArgumentException when two exports share a
    ''' key, and reading each Lazy's Value creates all executors, testers and factories here rather
    ''' than on first use.
    ''' </summary>
    <ImportingConstructor>
    Public Sub New(
                   <Import> taskManager As TaskManager,
                   <Import> targetManager As TargetManager,
                   <Import> runQueue As TransferQueueManager,
                   <ImportMany> transferExecutors As IEnumerable(Of Lazy(Of ITransferExecutor, ITransferExecutorMetadata)),
                   <ImportMany> untargetedExecutors As IEnumerable(Of Lazy(Of IUntargetedTransferExecutor, ITransferItemMetadata)),
                   <ImportMany> taskExecutors As IEnumerable(Of Lazy(Of Func(Of SustainedTask, Func(Of TaskFile, String), ITaskExecutor), ITransferItemMetadata)),
                   <ImportMany> targetTesters As IEnumerable(Of Lazy(Of ITargetTester, ITransferItemMetadata)),
                   <Import> fileManager As TaskFileManager)
        If taskManager Is Nothing Then
            Throw New ArgumentNullException("taskManager")
        End If
        If targetManager Is Nothing Then
            Throw New ArgumentNullException("targetManager")
        End If
        If runQueue Is Nothing Then
            Throw New ArgumentNullException("runQueue")
        End If
        If transferExecutors Is Nothing Then
            Throw New ArgumentNullException("transferExecutors")
        End If
        If untargetedExecutors Is Nothing Then
            Throw New ArgumentNullException("untargetedExecutors")
        End If
        If taskExecutors Is Nothing Then
            Throw New ArgumentNullException("taskExecutors")
        End If
        If targetTesters Is Nothing Then
            Throw New ArgumentNullException("targetTesters")
        End If
        If fileManager Is Nothing Then
            Throw New ArgumentNullException("fileManager")
        End If

        _taskManager = taskManager
        _targetManager = targetManager
        _runQueue = runQueue
        _transferExecutors = transferExecutors.ToDictionary(Function(l) Tuple.Create(l.Metadata.TaskType, l.Metadata.TargetType), Function(l) l.Value)
        _transferPriorities = transferExecutors.ToDictionary(Function(l) Tuple.Create(l.Metadata.TaskType, l.Metadata.TargetType), Function(l) l.Metadata.TransferPriority)
        _transferUntargetedExecutors = untargetedExecutors.ToDictionary(Function(l) l.Metadata.Type, Function(l) l.Value)
        _taskExecutorFactories = taskExecutors.ToDictionary(Function(l) l.Metadata.Type, Function(l) l.Value)
        _targetTesters = targetTesters.ToDictionary(Function(l) l.Metadata.Type, Function(l) l.Value)
        _fileManager = fileManager

        ' These subscriptions last for the manager's lifetime and are released together in
        ' Dispose. The sinks call back into this instance, so events can arrive as soon as each
        ' Subscribe returns.
        _eventSubscriptions = New CompositeDisposable({
            _eventSource.Subscribe(New StatusEventSink(Me)),
            taskManager.EventSource.Subscribe(New TaskEventSink(Me)),
            targetManager.EventSource.Subscribe(New TargetEventSink(Me)),
            _propertyChangeRestarts.IgnoreRepetition(TimeSpan.FromSeconds(5)).Subscribe(AddressOf SkipRun)
        })

        ' Sets RunsWithoutTargets on tasks that already exist, since TaskEventSink.OnAdded only
        ' covers tasks added later.
        For Each task In _taskManager.GetItems()
            SetRunWithoutTargets(task)
        Next
    End Sub

    ''' <summary>
    ''' Releases the event subscriptions first so no further task, target or restart events arrive.
    ''' Then every RunStatus is disposed, which ends its executor-stop and transfer subscriptions,
    ''' and every cached executor is stopped, including those of tasks with no live run.
    ''' </summary>
    Private Sub Dispose(ByVal disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                If _eventSubscriptions IsNot Nothing Then
                    _eventSubscriptions.Dispose()
                End If
                _eventSource.ClearSubscriptions()

                SyncLock _runLock
                    For Each rs In _runningTasks
                        rs.Value.Dispose()
                    Next
                    _runningTasks.Clear()
                    For Each task In _taskExecutors
                        task.Value.Stop()
                    Next
                    _taskExecutors.Clear()
                End SyncLock

                If _propertyChangeRestarts IsNot Nothing Then
                    _propertyChangeRestarts.Dispose()
                End If

                If _forceUpdate IsNot Nothing Then
                    _forceUpdate.Dispose()
                End If
            End If
        End If
        ' Set outside the check, so a second call does nothing.
        _disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Friend ReadOnly Property EventSource As IExecutionEventSource
        Get
            Return _eventSource
        End Get
    End Property

    ''' <summary>
    ''' Raises SaveDataChanged only when the value actually changes, so setting the same count does
    ''' not trigger a save.
    ''' </summary>
    Public Property TransferRetryCount As Integer
        Get
            Return _transferRetryCount
        End Get
        Set(ByVal value As Integer)
            If value <> _transferRetryCount Then
                _transferRetryCount = value
                OnSaveDataChanged()
            End If
        End Set
    End Property

    Private Function GetTransferRetryCount() As Integer Implements IExecutionManager.GetTransferRetryCount
        Return TransferRetryCount
    End Function

    Private Sub SetTransferRetryCount(value As Integer) Implements IExecutionManager.SetTransferRetryCount
        TransferRetryCount = value
    End Sub

    ''' <summary>
    ''' Non-immediate: a task whose RunStatus is already running is left as it is.
    ''' </summary>
    Public Sub Run(ByVal task As Guid) Implements IExecutionManager.Run
        Run(task, False)
    End Sub

    ''' <summary>
    ''' Restarts a running task and adds a run about one second from now, unless the schedule
    ''' already has one due within three seconds.
    ''' </summary>
    Public Sub RunImmediately(ByVal task As Guid) Implements IExecutionManager.RunImmediately
        Run(task, True)
    End Sub

    ''' <summary>
    ''' Stops the current run and starts again from the schedule, then reports per-target and
    ''' task-level results. Stamping LastRunCompletion with now first makes StartScheduledTransfer
    ''' drop run times already past, which it would otherwise move to one second ahead; for example,
    ''' a 10:00 run stopped at 10:02 is not repeated at 10:02:01.
    ''' </summary>
    Public Sub SkipRun(ByVal task As Guid) Implements IExecutionManager.SkipRun
        Dim runState As RunStatus = Nothing
        SyncLock _runLock
            ' Tasks without a RunStatus are ignored, so restart requests for tasks that never ran
            ' do nothing.
            If Not _runningTasks.TryGetValue(task, runState) Then Return
            runState.Stop()
            ' TaskEventSink ignores the LastRunCompletion property name, so this write does not
            ' feed back into another restart.
            _taskManager.GetItem(task).LastRunCompletion = DateTime.Now
            Run(task)
        End SyncLock

        ' The first run time at or after now decides the report: a pending time means the schedule
        ' goes on (Warning), none means the task is finished (Complete).
        Dim runtime = (From rt In _taskManager.GetItem(task).Schedule.RunTimes()
                       Where rt >= Date.Now Take 1).ToList()
        Dim args As TransferProgressEventArgs
        Dim message As String
        Dim status As TransferStatus
        If runtime.Count > 0 Then
            args = New TransferProgressEventArgs(task, runtime(0))
            message = "Run skipped by user"
            status = TransferStatus.Warning
        Else
            args = New TransferProgressEventArgs(task, Guid.Empty, "Stopped by user", TransferStatus.Complete)
            message = "Stopped by user"
            status = TransferStatus.Complete
        End If

        ' Only targets whose last recorded status exists and holds no error are marked; failed
        ' targets keep their error.
        For Each target In (From t In runState.Targets
                            Where runState(t) IsNot Nothing AndAlso
                                       runState(t).Error Is Nothing).ToList()
            _eventSource.OnTransferProgressUpdated(New TransferProgressEventArgs(task, target, message, status))
        Next
        _eventSource.OnTransferProgressUpdated(args)

        ' Only the finished case reports the task as not running; after a skipped run the
        ' restarted schedule reports its own status.
        If status = TransferStatus.Complete Then
            _eventSource.OnTaskStatusUpdated(New TaskStatusEventArgs(task, False))
        End If
    End Sub

    Public Sub [Stop](ByVal task As Guid) Implements IExecutionManager.[Stop]
        [Stop](task, False)
    End Sub

    ''' <summary>
    ''' Runs one target of a task now, on top of whatever the task is already doing. Without a
    ''' RunStatus the task gets a new one listing only this target and its executor is started;
    ''' otherwise the target's transfer joins the current subscriptions, and AddTarget makes a
    ''' stopped RunStatus running again.
    ''' </summary>
    Public Sub RunTarget(task As Guid, target As Guid) Implements IExecutionManager.RunTarget
        SyncLock _runLock
            Dim taskRunStatus As RunStatus = Nothing
            If Not _runningTasks.TryGetValue(task, taskRunStatus) Then
                Dim comp As New CompositeDisposable()
                comp.Add(StartTaskExecution(task))
                taskRunStatus = New RunStatus(comp, {target})
                _runningTasks(task) = taskRunStatus
            End If

            _taskTrace.TraceEvent(TraceEventType.Start, 0, "Starting transfer of task {0} to target {1}", task, target)
            taskRunStatus.AddTarget(StartSingleTargetTransfer(_taskManager.GetItem(task), _targetManager.GetItem(target)))
        End SyncLock
    End Sub

    ''' <summary>
    ''' ToArray runs inside the lock; returning the deferred query would enumerate _runningTasks
    ''' after the lock is released. Targets whose status is still Nothing, because no event has
    ''' arrived yet, are left out.
    ''' </summary>
    Public Function GetCurrentTransferStatus() As IEnumerable(Of TransferProgressEventArgs) Implements IExecutionManager.GetCurrentTransferStatus
        SyncLock _runLock
            Return _runningTasks.SelectMany(
                Function(taskKv)
                    Return From targetKv In taskKv.Value.CurrentStatuses
                           Where targetKv.Value IsNot Nothing Select New TransferProgressEventArgs(taskKv.Key, targetKv.Key, targetKv.Value)
                End Function).ToArray()
        End SyncLock
    End Function

    ''' <summary>
    ''' Executor statuses come first, followed by one running or not-running entry per task that has
    ''' a RunStatus.
    ''' </summary>
    Public Function GetCurrentTaskStatus() As IEnumerable(Of TaskStatusEventArgs) Implements IExecutionManager.GetCurrentTaskStatus
        Dim runStatuses As IEnumerable(Of TaskStatusEventArgs) = (From taskKv In _runningTasks Select New TaskStatusEventArgs(taskKv.Key, taskKv.Value.IsRunning)).ToArray()
        Dim executorStatuses = _taskExecutors.Values.SelectMany(Function(e) e.LastStatuses).ToArray()
        Return executorStatuses.Concat(runStatuses).ToList()
    End Function

    ''' <summary>
    ''' Only tasks with a live scheduled or executor-driven transfer are subscribed to _forceUpdate;
    ''' for any other task id the value has no effect.
    ''' </summary>
    Public Sub ForceTransfer(task As Guid) Implements IExecutionManager.ForceTransfer
        _forceUpdate.OnNext(task)
    End Sub

    Private Sub OnSaveDataChanged()
        RaiseEvent SaveDataChanged(Me, EventArgs.Empty)
    End Sub

    Public Event SaveDataChanged As EventHandler Implements INotifySaveDataChanged.SaveDataChanged

    ''' <summary>
    ''' Allows one test per target; a request for a target already in _runningTests returns at once.
    ''' Must be called inside a WCF operation, since the callback channel comes from
    ''' OperationContext.Current. The test waits for a queue slot under the fixed test task id and
    ''' priority, then streams the tester's status events to the caller's callback.
    ''' </summary>
    Public Sub StartTest(ByVal target As Guid) Implements ITargetTest.StartTest
        SyncLock _runningTests
            If _runningTests.ContainsKey(target) Then Return

            Dim test As ITargetTestCallback = OperationContext.Current.GetCallbackChannel(Of ITargetTestCallback)()
            Dim tg = _targetManager.GetItem(target)
            ' Errors go to the callback instead of being thrown, and nothing is added to
            ' _runningTests, so the caller can try again.
            If tg Is Nothing Then
                test.OnError(New ArgumentException("No target with the specified id exists."))
                Return
            End If

            Dim tester As ITargetTester = Nothing
            If Not _targetTesters.TryGetValue(tg.Type, tester) OrElse tester Is Nothing Then
                test.OnError(New InvalidOperationException(String.Format(CultureInfo.InvariantCulture, "{0} type targets cannot be tested.", tg.Type)))
                Return
            End If

            ' Nothing happens until Subscribe on the next statement: the queue request is made
            ' then, and the tester starts once the queue grants transmission.
            Dim testStatusObservable As IObservable(Of TestStatusEventArgs) = (From r In _runQueue.RequestTransmission(_testTaskId, tg, TransferKind.Run, _testPriority)
                                                                               From e In tester.Execute(tg.Info, r)
                                                                               Select e)

            _runningTests.Add(target, testStatusObservable.Subscribe(AddressOf test.StatusChanged, AddressOf test.OnError, AddressOf test.OnCompleted))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes the entry before disposing, so a test for the same target can be started again;
    ''' disposing unsubscribes from the tester and the queue request. Unknown targets are ignored.
    ''' </summary>
    Public Sub StopTest(target As Guid) Implements ITargetTest.StopTest
        SyncLock _runningTests
            Dim runningTest As IDisposable = Nothing
            If Not _runningTests.TryGetValue(target, runningTest) Then Return
            _runningTests.Remove(target)
            If runningTest IsNot Nothing Then
                runningTest.Dispose()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Name of the configuration element; matches the root element Serialize writes.
    ''' </summary>
    Public ReadOnly Property ElementName As String Implements IXmlConfigurable.ElementName
        Get
            Return "Execution"
        End Get
    End Property

    ''' <summary>
    ''' Writes the field directly, so loading configuration raises no SaveDataChanged.
    ''' ParseOrDefault is given 2 as its default.
    ''' </summary>
    Public Sub Deserialize(data As XElement, session As XElement) Implements IXmlConfigurable.Deserialize
        _transferRetryCount = data.Elements("TransferRetryCount").ParseOrDefault(Function(s As String) Integer.Parse(s, CultureInfo.InvariantCulture), 2)
    End Sub

    ''' <summary>
    ''' Produces an Execution element with one TransferRetryCount child holding the count in
    ''' invariant culture, the shape Deserialize reads back.
    ''' </summary>
    Public Function Serialize(session As XElement) As XElement Implements IXmlConfigurable.Serialize
        Dim config As New XElement("Execution")
        With config
            Dim retryCount As New XElement("TransferRetryCount")
            retryCount.Add(_transferRetryCount.ToString(CultureInfo.InvariantCulture))
            .Add(retryCount)
        End With
        Return config
    End Function

#Region "Run methods"
    ''' <summary>
    ''' Starts or restarts a task. A running task is left alone unless immediate; otherwise its
    ''' subscriptions are stopped, and a new composite with the executor start and the transfer
    ''' stream goes into the same RunStatus, or into a new one seeded with the task's target ids.
    ''' </summary>
    Private Sub Run(ByVal task As Guid, ByVal immediate As Boolean)
        SyncLock _runLock
            Dim taskRunStatus As RunStatus = Nothing
            If _runningTasks.TryGetValue(task, taskRunStatus) Then
                If Not immediate AndAlso taskRunStatus.IsRunning Then Exit Sub
                _taskTrace.TraceEvent(TraceEventType.Stop, 0, "Restarting task {0}", task)
                taskRunStatus.Stop()
            End If

            _taskTrace.TraceEvent(TraceEventType.Information, 0, "Running task {0} {1}", task, If(immediate, "immediately", ""))

            Dim thisTask = _taskManager.GetItem(task)
            Dim subscriptions As New CompositeDisposable
            subscriptions.Add(StartTaskExecution(task))
            _taskTrace.TraceEvent(TraceEventType.Start, 0, "Starting task {0}", task)

            ' Reusing the RunStatus keeps the target statuses recorded during the previous run.
            If taskRunStatus Is Nothing Then
                _runningTasks(task) = New RunStatus(subscriptions, thisTask.Targets)
            Else
                taskRunStatus.Start(subscriptions)
            End If

            ' If StartTransfer stops the task synchronously, the SerialDisposable has already
            ' disposed subscriptions. CompositeDisposable.Add on a disposed composite disposes the new
            ' item at once, so the returned subscription cannot outlive that stop.
            subscriptions.Add(StartTransfer(thisTask, immediate))
            ' Looked up again because taskRunStatus is Nothing on a first run; IsRunning is
            ' already False here if StartTransfer found no targets and stopped the task.
            Dim rs As RunStatus = Nothing
            If _runningTasks.TryGetValue(task, rs) Then
                _eventSource.OnTaskStatusUpdated(New TaskStatusEventArgs(task, rs.IsRunning))
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Must be called under _runLock, as Run and RunTarget do, because it reads and adds to
    ''' _taskExecutors. Only a SustainedTask whose Type has a registered factory gets an executor;
    ''' every other task gets Disposable.Empty and is driven by its schedule. The returned
    ''' disposable stops the executor but leaves it cached, so the next run restarts the same
    ''' instance.
    ''' </summary>
    Private Function StartTaskExecution(ByVal task As Guid) As IDisposable
        Dim executor As ITaskExecutor = Nothing
        If _taskExecutors.ContainsKey(task) Then
            _taskTrace.TraceEvent(TraceEventType.Information, 0, "Loading existing task executor for {0}", task)
            executor = _taskExecutors(task)
        Else
            Dim sustained = TryCast(_taskManager.GetItem(task), SustainedTask)
            If sustained IsNot Nothing AndAlso _taskExecutorFactories.ContainsKey(sustained.Type) Then
                _taskTrace.TraceEvent(TraceEventType.Information, 0, "Creating task executor for {0}", task)
                executor = _taskExecutorFactories(sustained.Type).Invoke(sustained, GetResolver(sustained))
                ' Errors and completion of the executor's status stream are both reported as the
                ' task no longer running.
                executor.Status.Subscribe(
                    Sub(e) _eventSource.OnTaskStatusUpdated(e),
                    Sub(ex) _eventSource.OnTaskStatusUpdated(New TaskStatusEventArgs(task, False)),
                    Sub() _eventSource.OnTaskStatusUpdated(New TaskStatusEventArgs(task, False)))
                _taskExecutors.Add(task, executor)
            End If
        End If

        If executor IsNot Nothing Then
            _taskTrace.TraceEvent(TraceEventType.Information, 0, "Starting task executor for {0}", task)
            executor.Start()
            Return Disposable.Create(
                Sub()
                    _taskTrace.TraceEvent(TraceEventType.Information, 0, "Stopping task executor for {0}", task)
                    executor.Stop()
                    _eventSource.OnTaskStatusUpdated(New TaskStatusEventArgs(task, False))
                End Sub)
        Else
            Return Disposable.Empty
        End If
    End Function

    ''' <summary>
    ''' Used by RunTarget. An executor-driven task transfers to the one target on its executor's
    ''' triggers; otherwise a scheduled transfer starts immediately. Completion calls Stop(task,
    ''' True), which stops the task's whole RunStatus and reports its next run time.
    ''' </summary>
    Private Function StartSingleTargetTransfer(task As Task, target As Target) As IDisposable
        Dim executor As ITaskExecutor = Nothing
        ' Takes _runLock again, reentrant when called from RunTarget, since _taskExecutors is
        ' shared.
        SyncLock _runLock
            _taskExecutors.TryGetValue(task.Id, executor)
        End SyncLock

        Dim runner As IObservable(Of TransferProgressEventArgs)
        If executor IsNot Nothing Then
            runner = StartExecutedTransfer(task, {target}, executor)
        Else
            runner = StartScheduledTransfer(task, {target}, True, False)
        End If
        Return runner.Subscribe(Sub(e) _eventSource.OnTransferProgressUpdated(e), Sub() [Stop](task.Id, True))
    End Function

    ''' <summary>
    ''' Chooses the targets and the trigger for a task's run; ids that resolve to a TargetGroup are
    ''' skipped.
    ''' </summary>
    Private Function StartTransfer(ByVal task As Task, ByVal immediate As Boolean) As IDisposable
        Dim taskTargets = From tid In task.Targets
                  Select New With {tid, .target = _targetManager.GetItem(tid)}

        Dim targets = (From t In taskTargets
                       Where TypeOf t.target IsNot TargetGroup Select t.target).ToList()
        Dim runner As IObservable(Of TransferProgressEventArgs)

        Dim untargeted = False
        ' With no concrete targets the task runs untargeted, on targets its untargeted executor
        ' supplies; if there are none either, the task is stopped as complete and nothing is
        ' subscribed. Example: a task whose only target id is a group takes this path.
        If targets.Count = 0 Then
            untargeted = True
            targets = GetUntargetedTransferTargets(task).ToList()
            If targets.Count = 0 Then
                _transferTrace.TraceEvent(TraceEventType.Warning, 0, "No targets found for task {0}", task.Id)
                [Stop](task.Id, True)
                Return Disposable.Empty
            End If
        End If

        Dim executor As ITaskExecutor = Nothing
        SyncLock _runLock
            _taskExecutors.TryGetValue(task.Id, executor)
        End SyncLock

        If executor IsNot Nothing Then
            runner = StartExecutedTransfer(task, targets, executor)
        Else
            runner = StartScheduledTransfer(task, targets, immediate, untargeted)
        End If

        ' When the whole stream completes, the task is stopped as complete, which reports its next
        ' run time or Complete.
        Return runner.Subscribe(Sub(e) _eventSource.OnTransferProgressUpdated(e), Sub() [Stop](task.Id, True))
    End Function

    ''' <summary>
    ''' Returns no targets when no untargeted executor is registered for the task's Type.
    ''' </summary>
    Private Function GetUntargetedTransferTargets(task As Task) As IEnumerable(Of Target)
        Dim untargetedExecutor As IUntargetedTransferExecutor = Nothing
        If Not _transferUntargetedExecutors.TryGetValue(task.Type, untargetedExecutor) Then
            Return Enumerable.Empty(Of Target)
        End If
        Return untargetedExecutor.GetTargets(task.Info)
    End Function

    ''' <summary>
    ''' Turns the schedule into a series of timed runs. Each run time at or after LastRunCompletion
    ''' gets a timer; past ones move to one second from now, so a missed run fires at once. Example:
    ''' at 10:02 with times 10:00 and 10:05 and LastRunCompletion 09:59, runs come at 10:02:01 and
    ''' 10:05. Concat subscribes to each time's stream only after the previous one completes.
    ''' </summary>
    Private Function StartScheduledTransfer(task As Task, targets As IEnumerable(Of Target), immediate As Boolean, isUntargeted As Boolean) As IObservable(Of TransferProgressEventArgs)
        If immediate Then
            ' An empty schedule yields Date.MinValue here, which never passes the comparison,
            ' so immediate stays set. A run already due within three seconds needs no extra one.
            Dim firstRun = task.Schedule.RunTimes().FirstOrDefault()
            If firstRun >= Date.Now AndAlso firstRun < Date.Now.AddSeconds(3) Then
                immediate = False
            End If
        End If

        Dim times = From st In If(immediate, task.Schedule.RunTimes().StartWith(Date.Now.AddSeconds(1)),
                                   task.Schedule.RunTimes())
                    Where st >= task.LastRunCompletion
                    Select st, rt = If(st >= DateTime.Now, st, Date.Now.AddSeconds(1))
        ' The timer is published and ref-counted so Merge and TakeUntil share one timer; a force
        ' request for this task triggers a run only until that timer fires. StartWith first emits
        ' an event carrying the planned time.
        Dim runs = From c In times
                   Let timer = c.rt.LongTimer().Publish().RefCount()
                   Select (From ro In Observable.Merge(timer, _forceUpdate.Where(Function(id) id = task.Id).Select(Function(x) 0L).TakeUntil(timer))
                           From dse In QueueRunsNow(task, targets, isUntargeted)
                           Select dse).StartWith(New TransferProgressEventArgs(task.Id, c.rt))

        ' Finally reports the task as not running whenever the sequence ends or is unsubscribed.
        Return Observable.Concat(runs).Finally(Sub() _eventSource.OnTaskStatusUpdated(New TaskStatusEventArgs(task.Id, False)))
    End Function

    Private Function QueueRunsNowAndNotify(task As Task, targets As IEnumerable(Of Target), isUntargeted As Boolean) As IObservable(Of TransferProgressEventArgs)
        _eventSource.OnTaskStatusUpdated(New TaskStatusEventArgs(task.Id, True))
        Return QueueRunsNow(task, targets, isUntargeted)
    End Function

    ''' <summary>
    ''' Runs transfers whenever the executor signals an update or a force request arrives for this
    ''' task; a force request first calls PrepareForForcedTransfer and publishes the statuses it
    ''' returns.
    ''' </summary>
    Private Function StartExecutedTransfer(task As Task, targets As IEnumerable(Of Target), executor As ITaskExecutor) As IObservable(Of TransferProgressEventArgs)
        Dim everyXSeconds As IObservable(Of Reactive.Unit) = Observable.Merge(
            executor.UpdateAvailable.Do(Sub(v) Return),
            _forceUpdate.Where(Function(id) id = task.Id).Select(Function(x)
                                                                     Dim status As IEnumerable(Of TaskStatusEventArgs) = executor.PrepareForForcedTransfer()
                                                                     For Each tse In status
                                                                         _eventSource.OnTaskStatusUpdated(tse)
                                                                     Next
                                                                     Return Reactive.Unit.Default
                                                                 End Function))

        Dim sustained = TryCast(task.Schedule, SustainedSchedule)

        ' For a sustained schedule that honours its update frequency, AtLeastEvery is given
        ' DisplayUpdateFrequency to add ticks when the executor is quiet, and ticks are dropped
        ' while IsActive is False; IsActive is read on each tick, not once.
        If sustained IsNot Nothing AndAlso
           Not sustained.IgnoreUpdateFrequency Then
            everyXSeconds = everyXSeconds.AtLeastEvery(sustained.DisplayUpdateFrequency, Reactive.Unit.Default) _
                .Where(Function(u) sustained.IsActive)
        End If

        ' Each tick queues a full run to all targets, preceded by a task-level Warning event with
        ' an empty message.
        Return From u In everyXSeconds
               From dse In QueueRunsNow(task, targets, False).StartWith(New TransferProgressEventArgs(task.Id, Guid.Empty, String.Empty, TransferStatus.Warning))
               Select dse
    End Function

    ''' <summary>
    ''' Queues one run of the task to all targets and merges the per-target streams, so they proceed
    ''' in parallel as far as the queue allows. Untargeted runs and tasks whose Info is not
    ''' IRunnableTaskInfo are only sent; runnable ones also get run commands. The timestamp serves
    ''' only the completion trace.
    ''' </summary>
    Private Function QueueRunsNow(task As Task, targets As IEnumerable(Of Target), isUntargeted As Boolean) As IObservable(Of TransferProgressEventArgs)
        Dim timestamp = DateTime.UtcNow

        Dim ops = If(isUntargeted OrElse
                     Not TypeOf task.Info Is IRunnableTaskInfo,
                     QueueNonRunnable(task, targets, isUntargeted),
                     QueueRunnable(task, targets))

        ' OnCompleteIfAny gets the completion action, which stamps LastRunCompletion in local
        ' time, the same clock StartScheduledTransfer compares run times against.
        Return Observable.Merge(ops).OnCompleteIfAny(Sub()
                                                         _transferTrace.TraceEvent(TraceEventType.Stop, 0, "Run for task {0} started at {1} completed at {2}.", task.Id, timestamp, DateTime.UtcNow)
                                                         task.LastRunCompletion = DateTime.Now
                                                     End Sub)
    End Function

    ''' <summary>
    ''' Sends the task to each target. On untargeted runs the executor registered for the task type
    ''' must also implement ITransferExecutor, or CType throws InvalidCastException; targeted runs
    ''' use the executor for the task and target type pair.
    ''' </summary>
    Private Function QueueNonRunnable(task As Task, targets As IEnumerable(Of Target), isUntargeted As Boolean) As IEnumerable(Of IObservable(Of TransferProgressEventArgs))
        Dim resolve = GetResolver(task)

        Return QueueTargets(task, targets, TransferKind.Send,
            Function(taskPer, target, port)
                Dim progress As IObservable(Of TargetProgressEventArgs)
                If isUntargeted Then
                    progress = CType(_transferUntargetedExecutors(taskPer.Type), ITransferExecutor).Execute(task.Info, target.Info, port, resolve)
                Else
                    progress = _transferExecutors(Tuple.Create(task.Type, target.Type)).Execute(task.Info, target.Info, port, resolve)
                End If
                ' EndWithIfAll is given a no-error predicate and a Complete end status stamped
                ' with the current time.
                Return progress.EndWithIfAll(Function(tpea) tpea.Error Is Nothing,
                                         EndStatus("Transfer completed at {0}.", TransferStatus.Complete))
            End Function)
    End Function

    ''' <summary>
    ''' Sends and runs the task on each target, keeping each target's last send status in
    ''' runStatuses. That dictionary is created per queued run and captured by the per-target
    ''' functions, so when QueueTargets retries a target it can tell whether the send already
    ''' succeeded.
    ''' </summary>
    Private Function QueueRunnable(task As Task, targets As IEnumerable(Of Target)) As IEnumerable(Of IObservable(Of TransferProgressEventArgs))
        Dim runnableInfo As IRunnableTaskInfo = DirectCast(task.Info, IRunnableTaskInfo)
        Dim runStatuses As New Dictionary(Of Guid, TargetProgressEventArgs)
        For Each target In targets
            runStatuses.Add(target.Id, Nothing)
        Next
        Dim resolve = GetResolver(task)

        ' Immediate mode sends and runs within one SendAndRun transmission per target. Example: if
        ' the send ends with its Start status and the run then fails, the retry finds that
        ' error-free status and only runs again.
        If runnableInfo.RunMode = RunMode.Immediate Then
            Return QueueTargets(
                task, targets, TransferKind.SendAndRun,
                Function(taskPer, target, port)
                    Dim runner = DirectCast(_transferExecutors(Tuple.Create(task.Type, target.Type)), IRunnableTransferExecutor)
                    Dim sendStatus = runStatuses(target.Id)
                    If sendStatus IsNot Nothing AndAlso sendStatus.Error Is Nothing Then
                        Return runner.Run(task.Info, target.Info, port, resolve).EndWithIfAll(Function(tpea) tpea.Error Is Nothing,
                                                                               EndStatus("Transfer completed at {0}.", TransferStatus.Complete))
                    Else
                        Return Observable.Concat(
                            runner.Execute(task.Info, target.Info, port, resolve).EndWithIfAll(Function(tpea) tpea.Error Is Nothing,
                                                                                            EndStatus("Send completed at {0}.", TransferStatus.Start)).Do(Sub(tpea) runStatuses(target.Id) = tpea),
                            Observable.Defer(Function()
                                                 ' Deferred so runStatuses is read after the send
                                                 ' stream completes; a send that ended in error skips
                                                 ' the run.
                                                 Dim lastStatus = runStatuses(target.Id)
                                                 If lastStatus IsNot Nothing AndAlso lastStatus.Error IsNot Nothing Then Return Observable.Empty(Of TargetProgressEventArgs)()
                                                 Return runner.Run(task.Info, target.Info, port, resolve).EndWithIfAll(Function(tpea) tpea.Error Is Nothing,
                                                                                                        EndStatus("Transfer completed at {0}.", TransferStatus.Complete))
                                             End Function))
                    End If
                End Function)
        Else
            ' Otherwise every target is sent first and left Waiting, then a second set of Run
            ' transmissions follows. QueueRunsNow merges both sets, so each run function reads
            ' runStatuses only when the queue grants its transmission.
            Return QueueTargets(
                task, targets, TransferKind.Send,
                Function(taskPer, target, port)
                    Return _transferExecutors(Tuple.Create(taskPer.Type, target.Type)).Execute(taskPer.Info, target.Info, port, resolve) _
                        .EndWithIfAll(Function(tpea) tpea.Error Is Nothing,
                                      EndStatus("Send completed at {0}.  Waiting to send run commands.", TransferStatus.Waiting)) _
                        .Do(Sub(tpea) runStatuses(target.Id) = tpea)
                End Function).Concat(QueueTargets(
                task, targets, TransferKind.Run,
                Function(taskPer, target, port)
                    ' A send that ended in error is emitted again instead of running, so this
                    ' target's run phase also counts as failed and is retried.
                    Dim sendStatus = runStatuses(target.Id)
                    If sendStatus IsNot Nothing AndAlso sendStatus.Error IsNot Nothing Then Return Observable.Return(sendStatus)
                    Return CType(_transferExecutors(Tuple.Create(taskPer.Type, target.Type)), IRunnableTransferExecutor).Run(taskPer.Info, target.Info, port, resolve) _
                        .EndWithIfAll(Function(tpea) tpea.Error Is Nothing,
                                      EndStatus("Transfer completed at {0}.", TransferStatus.Complete))
                End Function))
        End If
    End Function

    ''' <summary>
    ''' Wraps each target's work in a queue slot, retries and a timeout. Defer makes every
    ''' subscription, including each retry, request a fresh transmission at the pair's priority; a
    ''' Nothing transmission yields an empty stream. Generated targets are reported with Guid.Empty
    ''' as target.
    ''' </summary>
    Private Function QueueTargets(task As Task, targets As IEnumerable(Of Target), kind As TransferKind, perTarget As Func(Of Task, Target, Object, IObservable(Of TargetProgressEventArgs))) As IEnumerable(Of IObservable(Of TransferProgressEventArgs))
        Return targets.Select(
            Function(target)
                ' Last error seen for this target, reset on each attempt so only the final
                ' attempt's error is appended at the end. Example: attempt one fails and attempt
                ' two succeeds, so nothing extra is emitted.
                Dim latestError As TransferProgressEventArgs = Nothing
                Return Observable.Defer(Of TransferProgressEventArgs)(
                    Function()
                        latestError = Nothing
                        Dim priority = _transferPriorities(Tuple.Create(task.Type, target.Type))
                        Dim transmission As IObservable(Of Object) = _runQueue.RequestTransmission(task.Id, target, kind, priority)
                        If transmission Is Nothing Then
                            Return Observable.Empty(Of TransferProgressEventArgs)()
                        Else
                            ' Finally returns the slot to the queue on completion, error or
                            ' unsubscribe. Timeout swaps in a TimeoutException event when five
                            ' minutes pass without a new event from the target. Sends show Waiting
                            ' in queue first; Run transmissions do not.
                            Return (From r In transmission
                                    From e In perTarget(task, target, r).Do(Sub(tpea) Return,
                                                                           Sub() _transferTrace.TraceEvent(TraceEventType.Stop, 0, "Completed from target {0}", target.Name)).Finally(
                                                                           Sub() _runQueue.TransmissionComplete(transmission)).Timeout(
                                                                           TimeSpan.FromMinutes(5),
                                                                           Observable.Return(New TargetProgressEventArgs(New TimeoutException("Connection to display was lost."))))
                                    Select New TransferProgressEventArgs(task.Id, If(target.IsGenerated, Guid.Empty, target.Id), e)
                                    ).StartWith(If(kind <> TransferKind.Run,
                                                   {New TransferProgressEventArgs(task.Id, If(target.IsGenerated, Guid.Empty, target.Id), "Waiting in queue", TransferStatus.Waiting)},
                                                   New TransferProgressEventArgs() {}))
                        End If
                    End Function).RetryIfAny(
                    Function(tpea) tpea.Error IsNot Nothing,
                    TransferRetryCount,
                    Function(tpea As TransferProgressEventArgs, tryNumber As Integer)
                        ' Events after the first try that are not Complete get the try number
                        ' appended; a message M on try 1 becomes M - Retry 1.
                        If tryNumber > 0 AndAlso tpea.Status <> TransferStatus.Complete Then
                            Return New TransferProgressEventArgs(tpea.Task, tpea.Target, tpea.Message & " - Retry " & tryNumber.ToString(CultureInfo.InvariantCulture), tpea.Status)
                        Else
                            Return tpea
                        End If
                    End Function).Do(Sub(tpea) If tpea.Error IsNot Nothing Then latestError = tpea).EndWith(
                    Function() If(latestError Is Nothing, New TransferProgressEventArgs() {}, {latestError}))
            End Function).Where(Function(o) o IsNot Nothing)
    End Function

    ''' <summary>
    ''' Puts the current local time into placeholder {0} of the format, using invariant culture.
    ''' </summary>
    Private Shared Function EndStatus(ByVal format As String, ByVal status As TransferStatus) As TargetProgressEventArgs
        If format Is Nothing Then
            Throw New ArgumentNullException("format")
        End If
        If String.IsNullOrWhiteSpace(format) Then
            Throw New ArgumentException("End status message format cannot be empty.", "format")
        End If
        Return New TargetProgressEventArgs(String.Format(CultureInfo.InvariantCulture, format, DateTime.Now), status)
    End Function
#End Region

#Region "Stop methods"
    ''' <summary>
    ''' Stops a task's RunStatus and reports. complete is True when a transfer stream finished: the
    ''' next run time at or after now is reported, or Complete if the schedule has none. Otherwise
    ''' it is a user or removal stop: error-free targets and the task itself are marked Stopped by
    ''' user, without reading the task from the task manager, so it also works for removed tasks.
    ''' </summary>
    Private Sub [Stop](ByVal task As Guid, ByVal complete As Boolean)
        _taskTrace.TraceEvent(TraceEventType.Stop, 0, "Stopping task {0}", task)
        Dim rs As RunStatus = Nothing
        SyncLock _runLock
            If Not _runningTasks.TryGetValue(task, rs) Then Return
            rs.Stop()
        End SyncLock

        If complete Then
            Dim runtime = (From rt In _taskManager.GetItem(task).Schedule.RunTimes()
                           Where rt >= Date.Now Take 1).ToList()
            If runtime.Count > 0 Then
                _eventSource.OnTransferProgressUpdated(New TransferProgressEventArgs(task, runtime(0)))
            Else
                _eventSource.OnTransferProgressUpdated(New TransferProgressEventArgs(task, Guid.Empty, "Complete", TransferStatus.Complete))
            End If
        Else
            For Each target In (From t In rs.Targets
                                Where rs(t) IsNot Nothing AndAlso
                                           rs(t).Error Is Nothing).ToList()
                _eventSource.OnTransferProgressUpdated(New TransferProgressEventArgs(task, target, "Stopped by user", TransferStatus.Complete))
            Next
            _eventSource.OnTransferProgressUpdated(New TransferProgressEventArgs(task, Guid.Empty, "Stopped by user", TransferStatus.Complete))
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Recomputes RunsWithoutTargets, then asks a running task to restart; the request passes the
    ''' five-second IgnoreRepetition filter before SkipRun restarts the task with its new settings.
    ''' Stopped tasks pick up changes on their next Run.
    ''' </summary>
    Private Sub OnTaskChanged(id As Guid)
        SetRunWithoutTargets(_taskManager.GetItem(id))
        Dim runState As RunStatus = Nothing
        SyncLock _runLock
            If _runningTasks.TryGetValue(id, runState) AndAlso runState.IsRunning Then
                _propertyChangeRestarts.OnNext(id)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stops with user-stop reporting, which does not read the removed task, then drops its run
    ''' state and cached executor. If the task was running, its executor was already stopped when
    ''' rs.Stop disposed the run's subscriptions.
    ''' </summary>
    Private Sub OnTaskRemoved(id As Guid)
        [Stop](id, False)
        SyncLock _runLock
            _runningTasks.Remove(id)
            _taskExecutors.Remove(id)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Restarts running tasks that list the target id directly in Targets; tasks that reach it only
    ''' through a group are not matched here.
    ''' </summary>
    Private Sub OnTargetChanged(id As Guid)
        Dim tasks = From t In _taskManager.GetItems()
                    Where t.Targets.Any(Function(target) target = id)
        For Each task In tasks
            Dim runState As RunStatus = Nothing
            SyncLock _runLock
                If _runningTasks.TryGetValue(task.Id, runState) AndAlso runState.IsRunning Then
                    _propertyChangeRestarts.OnNext(task.Id)
                End If
            End SyncLock
        Next
    End Sub

    ''' <summary>
    ''' RunsWithoutTargets is True only when an untargeted executor exists for the task's Type and
    ''' reports it can run the task's Info. Null tasks are ignored.
    ''' </summary>
    Private Sub SetRunWithoutTargets(task As Task)
        If task Is Nothing Then Return
        Dim untargeted As IUntargetedTransferExecutor = Nothing
        If _transferUntargetedExecutors.TryGetValue(task.Type, untargeted) Then
            task.RunsWithoutTargets = untargeted.CanRunUntargeted(task.Info)
        Else
            task.RunsWithoutTargets = False
        End If
    End Sub

    ''' <summary>
    ''' The resolver captures the task and asks the file manager each time it is called.
    ''' </summary>
    Private Function GetResolver(task As Task) As Func(Of TaskFile, String)
        Return Function(tf) _fileManager.Resolve(task, tf)
    End Function

#Region "Test methods"
    ''' <summary>
    ''' Active tests by target id; the dictionary is also the lock object for StartTest and
    ''' StopTest.
    ''' </summary>
    Private ReadOnly _runningTests As New Dictionary(Of Guid, IDisposable)
    ''' <summary>
    ''' Fixed task id that tests pass to RequestTransmission, with _testPriority as their priority.
    ''' </summary>
    Private Shared ReadOnly _testTaskId As New Guid("941644d4-734d-4ea9-873d-1f3cf708bdf5")
    Private Const _testPriority As Integer = 100
#End Region

#Region "RunStatus class"
    ''' <summary>
    ''' Per-task run state. The SerialDisposable holds the current subscriptions, and a
    ''' ConcurrentDictionary holds each target's last status so the sink can write from transfer
    ''' threads. Assigning a new disposable to the SerialDisposable disposes the previous one, which
    ''' is how Start and Stop end a run.
    ''' </summary>
    Private NotInheritable Class RunStatus
        Implements IDisposable

        Private disposedValue As Boolean
        Private ReadOnly _subscription As New SerialDisposable
        Private ReadOnly _startTime As DateTime = DateTime.Now
        ''' <summary>
        ''' Seeded with the task's target ids mapped to Nothing; the setter also adds keys that were
        ''' not seeded, such as Guid.Empty when the sink records task-level events.
        ''' </summary>
        Private ReadOnly _targetStatus As New System.Collections.Concurrent.ConcurrentDictionary(Of Guid, TargetProgressEventArgs)

        Public Sub New(ByVal subscription As CompositeDisposable, ByVal targets As IEnumerable(Of Guid))
            _subscription.Disposable = subscription
            For Each target In targets
                _targetStatus.TryAdd(target, Nothing)
            Next
        End Sub

        Private Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If Me._subscription IsNot Nothing Then
                        Me._subscription.Dispose()
                    End If
                End If
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Public ReadOnly Property StartTime As DateTime
            Get
                Return _startTime
            End Get
        End Property

        ''' <summary>
        ''' The getter throws KeyNotFoundException for an id not in the dictionary; the setter adds
        ''' or overwrites.
        ''' </summary>
        Default Public Property TargetStatus(ByVal index As Guid) As TargetProgressEventArgs
            Get
                Return _targetStatus(index)
            End Get
            Set(ByVal value As TargetProgressEventArgs)
                _targetStatus(index) = value
            End Set
        End Property

        Public ReadOnly Property Targets As IEnumerable(Of Guid)
            Get
                ' A copy of the keys: the transfers set their statuses from other threads while
                ' SkipRun and Stop report.
                Return _targetStatus.Keys
            End Get
        End Property

        ''' <summary>
        ''' Returns the live dictionary; enumerating it while other threads write does not throw,
        ''' but it is not a snapshot.
        ''' </summary>
        Public ReadOnly Property CurrentStatuses As IEnumerable(Of KeyValuePair(Of Guid, TargetProgressEventArgs))
            Get
                Return _targetStatus
            End Get
        End Property

        Public Sub RemoveTargetStatus(ByVal id As Guid)
            _targetStatus.TryRemove(id, Nothing)
        End Sub

        Public Sub Start(ByVal subscription As CompositeDisposable)
            _subscription.Disposable = subscription
        End Sub

        ''' <summary>
        ''' Disposes the current subscriptions and leaves Disposable.Empty, which IsRunning treats
        ''' as stopped.
        ''' </summary>
        Public Sub [Stop]()
            _subscription.Disposable = Disposable.Empty
        End Sub

        ''' <summary>
        ''' Adds a target's subscription to the current composite; after Stop there is none, so a
        ''' new composite is installed, which also makes IsRunning True again.
        ''' </summary>
        Public Sub AddTarget(targetSubscription As IDisposable)
            Dim cd = TryCast(_subscription.Disposable, CompositeDisposable)
            If cd Is Nothing Then
                cd = New CompositeDisposable()
                _subscription.Disposable = cd
            End If
            cd.Add(targetSubscription)
        End Sub

        ''' <summary>
        ''' Reference comparison with Disposable.Empty, the value Stop assigns; any composite, even
        ''' one whose work has ended, counts as running.
        ''' </summary>
        Public ReadOnly Property IsRunning As Boolean
            Get
                Return _subscription.Disposable IsNot Disposable.Empty
            End Get
        End Property
    End Class
#End Region

    ''' <summary>
    ''' Traces every status and progress event and copies each transfer event into the task's
    ''' RunStatus, so queries and stop reports see each target's latest state.
    ''' </summary>
    Private NotInheritable Class StatusEventSink
        Implements IExecutionEventSink

        Private ReadOnly _owner As ExecutionManager
        Public Sub New(ByVal owner As ExecutionManager)
            _owner = owner
        End Sub

        Sub TaskStatusUpdated(e As TaskStatusEventArgs) Implements IExecutionEventSink.TaskStatusUpdated
            _taskTrace.TraceEvent(TraceEventType.Information, 0, "Task Status [{0}]: {1}", e.Task.ToString().Substring(0, 8), e.ToString)
        End Sub

        Sub TransferProgressUpdated(e As TransferProgressEventArgs) Implements IExecutionEventSink.TransferProgressUpdated
            Dim format As String
            If e.Target = Guid.Empty Then
                format = "Task {0} {3}: {2}"
            Else
                format = "Task {0} to {1} {3}: {2}"
            End If
            If e.Error Is Nothing Then
                ' Task and target ids are cut to their first eight characters; the format
                ' arguments are task, target, message or exception, and a kind word.
                _transferTrace.TraceEvent(TraceEventType.Information, 0, format, e.Task.ToString().Substring(0, 8), e.Target.ToString().Substring(0, 8), e.Message, "progress")
            Else
                Dim ex As Exception
                Dim ag = TryCast(e.Error, AggregateException)
                ' AggregateException is flattened so nested exceptions are traced as one level.
                If ag IsNot Nothing Then
                    ex = ag.Flatten()
                Else
                    ex = e.Error
                End If
                _transferTrace.TraceEvent(TraceEventType.Error, 0, format, e.Task.ToString().Substring(0, 8), e.Target.ToString().Substring(0, 8), ex, "error")
            End If

            Dim rs As RunStatus = Nothing
            ' Events for tasks without a RunStatus are traced but not stored. An error event
            ' stores only the exception, so it replaces any earlier message for that target.
            If _owner._runningTasks.TryGetValue(e.Task, rs) Then
                rs(e.Target) = If(e.Error Is Nothing, New TargetProgressEventArgs(e.Message, e.Status), New TargetProgressEventArgs(e.Error))
            End If
        End Sub
    End Class
    Private NotInheritable Class TaskEventSink
        Implements ITaskEventSink
        Private ReadOnly _owner As ExecutionManager
        Public Sub New(ByVal owner As ExecutionManager)
            _owner = owner
        End Sub

        ''' <summary>
        ''' New tasks only get RunsWithoutTargets set; nothing starts until Run is called.
        ''' </summary>
        Sub OnAdded(id As Guid) Implements ITaskEventSink.OnAdded
            _owner.SetRunWithoutTargets(_owner._taskManager.GetItem(id))
        End Sub

        Sub OnInfoPropertyChanged(itemId As Guid, propertyName As String, newValue As Object) Implements ITaskEventSink.OnInfoPropertyChanged
            _owner.OnTaskChanged(itemId)
        End Sub

        ''' <summary>
        ''' LastRunCompletion and RunsWithoutTargets are written by this class itself in
        ''' QueueRunsNow, SkipRun and SetRunWithoutTargets, so changes to them are ignored rather
        ''' than restarting a task because of its own run.
        ''' </summary>
        Sub OnItemPropertyChanged(id As Guid, propertyName As String, newValue As Object) Implements ITaskEventSink.OnItemPropertyChanged
            If Not String.Equals(propertyName, "LastRunCompletion", StringComparison.Ordinal) AndAlso
               Not String.Equals(propertyName, "RunsWithoutTargets", StringComparison.Ordinal) Then
                _owner.OnTaskChanged(id)
            End If
        End Sub

        Sub OnRemoved(id As Guid) Implements ITaskEventSink.OnRemoved
            _owner.OnTaskRemoved(id)
        End Sub

        Sub OnScheduleChanged(id As Guid, schedule As Schedule) Implements ITaskEventSink.OnScheduleChanged
            _owner.OnTaskChanged(id)
        End Sub

        Sub TargetAdded(taskId As Guid, targetId As Guid) Implements ITaskEventSink.TargetAdded
            _owner.OnTaskChanged(taskId)
        End Sub

        ''' <summary>
        ''' The removed target's status is dropped first so later reports and queries no longer list
        ''' it.
        ''' </summary>
        Sub TargetRemoved(taskId As Guid, targetId As Guid) Implements ITaskEventSink.TargetRemoved
            Dim rs As RunStatus = Nothing
            SyncLock _owner._runLock
                If _owner._runningTasks.TryGetValue(taskId, rs) Then
                    rs.RemoveTargetStatus(targetId)
                End If
            End SyncLock
            _owner.OnTaskChanged(taskId)
        End Sub
    End Class
    ''' <summary>
    ''' Only property changes of a target restart tasks; additions, removals and group changes lead
    ''' to no action here.
    ''' </summary>
    Private NotInheritable Class TargetEventSink
        Implements ITargetEventSink
        Private ReadOnly _owner As ExecutionManager
        Public Sub New(ByVal owner As ExecutionManager)
            _owner = owner
        End Sub

        Sub OnAdded(id As Guid) Implements ITargetEventSink.OnAdded

        End Sub

        Sub OnInfoPropertyChanged(itemId As Guid, propertyName As String, newValue As Object) Implements ITargetEventSink.OnInfoPropertyChanged
            _owner.OnTargetChanged(itemId)
        End Sub

        Sub OnItemPropertyChanged(id As Guid, propertyName As String, newValue As Object) Implements ITargetEventSink.OnItemPropertyChanged
            _owner.OnTargetChanged(id)
        End Sub

        Sub OnRemoved(id As Guid) Implements ITargetEventSink.OnRemoved

        End Sub

        Sub GroupChildAdded(groupId As Guid, childId As Guid) Implements ITargetEventSink.GroupChildAdded

        End Sub

        Sub GroupChildRemoved(groupId As Guid, childId As Guid) Implements ITargetEventSink.GroupChildRemoved

        End Sub
    End Class
End Class
