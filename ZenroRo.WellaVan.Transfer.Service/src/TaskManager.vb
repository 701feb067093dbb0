' Keeps the set of transfer tasks, building each one from a plugin provider chosen by exact type
' name and tracking its targets and schedule. Create picks the provider, wraps its info in a burst
' or sustained task and registers it through AddItem. OnAdded then hooks the task's
' ScheduleChanged event, which raises a schedule event and marks save data as changed. The
' constructor subscribes two sinks. One strips a removed target from every task, and the other
' deletes a removed task's folder under the base directory. TransferItemEventSource turns a
' dotted, optionally indexed, property path into a value by reflection before it notifies
' watchers.
Imports System.ComponentModel
Imports System.ComponentModel.Composition
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Plugins
Imports ZenroRo.WellaVan.Transfer.Core.Services
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports System.Reactive.Disposables
Imports System.ServiceModel
Imports Essential.Diagnostics


''' <summary>
''' WCF keeps one instance for all calls and sends exception details to clients in faults; MEF
''' exports the class as itself and under two interfaces.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.[Single], IncludeExceptionDetailInFaults:=True), Export, Export(GetType(INotifySaveDataChanged)),
    Export(GetType(ITaskManager))>
Friend NotInheritable Class TaskManager
    Inherits ItemManager(Of Task, ITaskEventSource, ITaskEventSink, TaskEventSource)
    Implements ITaskManager, IDisposable

    ''' <summary>
    ''' Set after the first Dispose so that later calls do nothing.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary> Handles trace for debug/diagnostics. </summary>
    Private Shared ReadOnly _trace As TraceSource =
            New TraceSource("ZenroRo.WellaVan.Transfer.Service.Task")

    ''' <summary>
    ''' Collection of task info providers which create task info objects of a particular task type.
    ''' </summary>
    Private ReadOnly _providers As IEnumerable(Of Lazy(Of ITaskInfoProvider, ITaskInfoProviderMetadata))

    ''' <summary>
    ''' A reference to the target manager.
    ''' </summary>
    Private ReadOnly _targets As ITargetManager

    ''' <summary> Event source subscriptions. </summary>
    Private ReadOnly _eventSubscription As IDisposable

    ''' <summary>
    ''' The targets parameter is the concrete TargetManager so its EventSource can be subscribed
    ''' here.
    ''' </summary>
    <ImportingConstructor>
    Public Sub New(<ImportMany> providers As IEnumerable(Of Lazy(Of ITaskInfoProvider, ITaskInfoProviderMetadata)),
                   targets As TargetManager, <Import("TaskFileBaseDirectory")> baseDirectory As String)
        If providers Is Nothing Then Throw New ArgumentNullException("providers")
        If targets Is Nothing Then Throw New ArgumentNullException("targets")
        If baseDirectory Is Nothing Then Throw New ArgumentNullException("baseDirectory")
        ' Runs after the null check, so a null argument gets ArgumentNullException and a blank one
        ' gets ArgumentException.
        If String.IsNullOrWhiteSpace(baseDirectory) Then _
            Throw New ArgumentException("Base directory cannot be blank.", "baseDirectory")

        _providers = providers
        _targets = targets

        ' Both subscriptions go into one composite, so a single Dispose in Dispose(Boolean) ends
        ' them together.
        Dim subscription = New CompositeDisposable()

        ' The sink keeps a reference back to this manager so that it can remove deleted targets
        ' from its tasks.
        subscription.Add(targets.EventSource.Subscribe(New TargetEventSink(Me)))
        subscription.Add(EventSource.Subscribe(New TaskEventSink(baseDirectory)))

        _eventSubscription = subscription
    End Sub

    Private Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            If disposing AndAlso _eventSubscription IsNot Nothing Then _eventSubscription.Dispose()
        End If
        ' Set even when disposing is False, so the subscriptions are released only by a
        ' Dispose(True) that comes first.
        _disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overrides ReadOnly Property TraceSource() As TraceSource
        Get
            Return _trace
        End Get
    End Property

    ''' <summary>
    ''' Matching is ordinal and case-sensitive. If several providers share a type, the first one
    ''' wins, and if none match the result is Nothing.
    ''' </summary>
    Private Function GetProvider(type As String) As Lazy(Of ITaskInfoProvider, ITaskInfoProviderMetadata)
        Return _providers.FirstOrDefault(Function(p) String.Equals(p.Metadata.Type,
                                                                    type, StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' Only providers whose metadata names a service type are returned.
    ''' </summary>
    Friend Function GetHostProviders() As IEnumerable(Of Lazy(Of ITaskInfoProvider, ITaskInfoProviderMetadata))
        Return _providers.Where(Function(p) p.Metadata.ServiceType IsNot Nothing)
    End Function

    ''' <summary>
    ''' Each added task reports its own schedule changes to this manager from now on.
    ''' </summary>
    Protected Overrides Sub OnAdded(item As Task)
        AddHandler item.ScheduleChanged, AddressOf ScheduleChanged
    End Sub

    ''' <summary>
    ''' A sender that is not a Task is ignored. Otherwise, watchers get the task's current schedule
    ''' before save data is flagged.
    ''' </summary>
    Private Sub ScheduleChanged(sender As Object, e As EventArgs)
        Dim changedTask = TryCast(sender, Task)

        If changedTask IsNot Nothing Then
            EventSource.OnScheduleChanged(changedTask.Id, changedTask.Schedule)

            OnSaveDataChanged()
        End If
    End Sub

    Public Overrides Function GetItemTypes() As IEnumerable(Of String)
        _trace.TraceEvent(TraceEventType.Verbose, 0, "Getting task types")
        ' Evaluated lazily over the provider list, so duplicate type names appear more than once.
        Return _providers.Select(Function(p) p.Metadata.Type)
    End Function

    ''' <summary>
    ''' For example, a provider whose metadata Schedule is Burst yields a BurstTask. Any other
    ''' schedule value yields a SustainedTask, which also takes the provider's IgnoreUpdateFrequency
    ''' flag.
    ''' </summary>
    Public Function Create(type As String, name As String) As Task Implements ITaskManager.Create
        Dim provider = (From lt In _providers Where String.Equals(lt.Metadata.Type, type, StringComparison.Ordinal) _
                          Select lt).FirstOrDefault()

        If provider Is Nothing Then Throw New ArgumentException(My.Resources.Resources.ProviderNotFound, "type")

        ' Reading Value creates the lazy provider the first time it is used.
        Dim info = provider.Value.Create()

        Dim newTask As Task
        If provider.Metadata.Schedule = ScheduleType.Burst Then
            newTask = New BurstTask(type, info)
        Else
            newTask = New SustainedTask(type, info, provider.Metadata.IgnoreUpdateFrequency)
        End If

        ' Set the name.
        newTask.Name = name

        ' The name is set before AddItem, so the task is complete when it is registered.
        AddItem(newTask)

        _trace.TraceEvent(TraceEventType.Information, 0, "Created task {0} [{1}] of type {2}", _
                          newTask.Name, newTask.Id, newTask.Type)

        Return newTask
    End Function

    ''' <summary>
    ''' Only the name and the UI background colour are copied from the configuration.
    ''' </summary>
    Public Sub UpdateConfiguration(id As Guid, configuration As TaskConfig) _
        Implements ITaskManager.UpdateConfiguration

        ' The null check runs before the ID lookup, so a null configuration fails even for an
        ' unknown ID.
        If configuration Is Nothing Then Throw New ArgumentNullException("configuration")

        _trace.TraceEvent(TraceEventType.Information, 0, "Updating task {0} configuration", id)
        Dim existingTask = ValidateId(id, "update configuration of")

        ' The Try/Finally makes sure every BeginSaveDataUpdate gets its EndSaveDataUpdate, even
        ' when a property setter throws.
        Try
            BeginSaveDataUpdate()

            existingTask.Name = configuration.Name
            existingTask.UIBackgroundColor = configuration.UIBackgroundColor

        Finally
            EndSaveDataUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' The provider for the task's own type merges the new info into the existing Info object; the
    ''' task keeps the same info instance.
    ''' </summary>
    Public Overrides Sub UpdateInfo(id As Guid, info As Object)
        _trace.TraceEvent(TraceEventType.Information, 0, "Updating task {0} info", id)
        Dim existingTask = ValidateId(id, "update information of")

        Try
            Me.BeginSaveDataUpdate()
            GetProvider(existingTask.Type).Value.Update(existingTask.Info, info)
        Finally
            Me.EndSaveDataUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' An unknown target ID is logged as a warning and ignored rather than thrown. On success, the
    ''' target is added, the TargetAdded event is raised and save data is marked, in that order.
    ''' </summary>
    Public Sub AddTarget(taskId As Guid, targetId As Guid) Implements ITaskManager.AddTarget
        Dim existingTask = ValidateId(taskId, "add a target to")

        ' Ignore this request if the given target ID is not valid.
        If _targets.GetItem(targetId) Is Nothing Then
            _trace.TraceEvent(TraceEventType.Warning, 0, "Attempted to add non-existant target {0}.", _
                              targetId)
            Return
        End If

        ' Add the target.
        _trace.TraceEvent(TraceEventType.Information, 0, "Added target {0} to task {1}.", _
                          targetId, taskId)
        existingTask.Targets.Add(targetId)
        EventSource.OnTargetAdded(taskId, targetId)
        OnSaveDataChanged()
    End Sub

    Public Sub RemoveTarget(taskId As Guid, targetId As Guid) Implements ITaskManager.RemoveTarget
        Dim existingTask = ValidateId(taskId, "remove a target from")

        ' Remove reports whether the ID was present, so the event and the save-data change happen
        ' only when something was actually removed.
        If existingTask.Targets.Remove(targetId) Then
            _trace.TraceEvent(TraceEventType.Information, 0, "Removed target {0} from task {1}.", _
                              targetId, taskId)
            EventSource.OnTargetRemoved(taskId, targetId)
            OnSaveDataChanged()
        Else
            _trace.TraceEvent(TraceEventType.Warning, 0, "Attempted to remove a non-existant target {0}.", _
                              targetId)
        End If
    End Sub

    ''' <summary>
    ''' Builds a task that is never registered, with a placeholder info object, only to return the
    ''' default schedule for that provider's schedule kind. No events or save-data changes result.
    ''' </summary>
    Public Function CreateSchedule(type As String) As Schedule Implements ITaskManager.CreateSchedule
        Dim provider = (From lt In _providers Where String.Equals(lt.Metadata.Type, type, StringComparison.Ordinal) _
                          Select lt).FirstOrDefault()
        If provider Is Nothing Then Throw New ArgumentException(My.Resources.Resources.ProviderNotFound, "type")

        Dim scheduleTask As Task
        If provider.Metadata.Schedule = ScheduleType.Burst Then
            ' Use empty task info just to obtain schedule.
            scheduleTask = New BurstTask(type, New Object())
        Else
            scheduleTask = New SustainedTask(type, New Object(), provider.Metadata.IgnoreUpdateFrequency)
        End If

        _trace.TraceEvent(TraceEventType.Verbose, 0, "Created {0} schedule", _
                          provider.Metadata.Schedule)

        Return scheduleTask.Schedule
    End Function

    ''' <summary>
    ''' Wrapped like UpdateConfiguration so that EndSaveDataUpdate runs even if the schedule update
    ''' throws.
    ''' </summary>
    Public Sub UpdateSchedule(id As Guid, schedule As Schedule) Implements ITaskManager.UpdateSchedule
        _trace.TraceEvent(TraceEventType.Information, 0, "Updating task {0} schedule", id)
        Dim existingTask = ValidateId(id, "update schedule of")

        Try
            BeginSaveDataUpdate()
            existingTask.UpdateSchedule(schedule)
        Finally
            EndSaveDataUpdate()
        End Try
    End Sub

    ''' <summary> Target event sink implementation. </summary>
    Private NotInheritable Class TargetEventSink
        Implements ITargetEventSink

        ''' <summary>
        ''' The owning manager, used to reach its tasks and its RemoveTarget method.
        ''' </summary>
        Private ReadOnly _owner As TaskManager

        Public Sub New(owner As TaskManager)
            _owner = owner
        End Sub

        ''' <summary>
        ''' Target additions and property changes need no task-side action.
        ''' </summary>
        Public Sub OnAdded(id As Guid) Implements ITargetEventSink.OnAdded
        End Sub

        Public Sub OnInfoPropertyChanged(itemId As Guid, propertyName As String,
                                         newValue As Object) Implements ITargetEventSink.OnInfoPropertyChanged
        End Sub

        Public Sub OnItemPropertyChanged(id As Guid, propertyName As String,
                                         newValue As Object) Implements ITargetEventSink.OnItemPropertyChanged
        End Sub

        ''' <summary>
        ''' Calls RemoveTarget for each task that references the deleted target. Each such task
        ''' therefore raises its own TargetRemoved event and save-data change.
        ''' </summary>
        Public Sub OnRemoved(id As Guid) Implements ITargetEventSink.OnRemoved
            For Each ownedTask In _owner.Items.Values
                If ownedTask.Targets.Contains(id) Then _owner.RemoveTarget(ownedTask.Id, id)
            Next
        End Sub

        Public Sub GroupChildAdded(groupId As Guid, childId As Guid) Implements ITargetEventSink.GroupChildAdded
        End Sub

        Public Sub GroupChildRemoved(groupId As Guid,
                                     childId As Guid) Implements ITargetEventSink.GroupChildRemoved
        End Sub
    End Class

    ''' <summary> Task event sink implementation. </summary>
    Private NotInheritable Class TaskEventSink
        Implements ITaskEventSink

        ''' <summary>
        ''' The root folder that holds one subfolder per task, named by the task's GUID.
        ''' </summary>
        Private ReadOnly _baseDirectory As String

        Public Sub New(baseDirectory As String)
            _baseDirectory = baseDirectory
        End Sub

        Public Sub OnAdded(id As Guid) Implements ITaskEventSink.OnAdded
        End Sub

        Public Sub OnInfoPropertyChanged(itemId As Guid, propertyName As String,
                                         newValue As Object) Implements ITaskEventSink.OnInfoPropertyChanged
        End Sub

        Public Sub OnItemPropertyChanged(id As Guid, propertyName As String,
                                         newValue As Object) Implements ITaskEventSink.OnItemPropertyChanged
        End Sub

        ''' <summary>
        ''' For base directory D and task ID G, the folder Path.Combine(D, G) is deleted along with
        ''' everything in it. Nothing happens if that folder does not exist.
        ''' </summary>
        Public Sub OnRemoved(id As Guid) Implements ITaskEventSink.OnRemoved
            Dim taskDirectory = Path.Combine(_baseDirectory, id.ToString())
            If Directory.Exists(taskDirectory) Then Directory.Delete(taskDirectory, True)
        End Sub

        Public Sub OnScheduleChanged(id As Guid, schedule As Schedule) Implements ITaskEventSink.OnScheduleChanged
        End Sub

        Public Sub TargetAdded(taskId As Guid, targetId As Guid) Implements ITaskEventSink.TargetAdded
        End Sub

        Public Sub TargetRemoved(taskId As Guid, targetId As Guid) Implements ITaskEventSink.TargetRemoved
        End Sub
    End Class
End Class

''' <summary>
''' Base class for event sources on key transfer objects. i.e. <see cref="Target"/> and 
''' <see cref="Task"/>.
''' </summary>
''' <typeparam name="TItem">The transfer object type</typeparam>
''' <typeparam name="TSink">The event sink type</typeparam>
Friend MustInherit Class TransferItemEventSource(Of TItem As TransferItem, _
TSink As IItemEventSink)
    Inherits EventSource(Of TSink)

    ''' <summary>
    ''' Matches a name followed by a bracketed decimal index. For example, "Files[2]" gives group 1
    ''' "Files" and group 2 "2".
    ''' </summary>
    Private Shared ReadOnly _indexerPattern As Regex = New Regex("([^\[]+)\[(\d+)\]")

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Every subscribed watcher receives the same callback through ExecuteCallback.
    ''' </summary>
    Public Sub OnAdded(id As Guid)
        ExecuteCallback(Sub(watcher) _
            watcher.OnAdded(id))
    End Sub

    Public Sub OnRemoved(id As Guid)
        ExecuteCallback(Sub(watcher) _
            watcher.OnRemoved(id))
    End Sub

    ''' <summary>
    ''' The value is resolved once, before any callback runs, so all watchers receive the same
    ''' object.
    ''' </summary>
    Public Sub OnItemPropertyChanged(item As TItem, e As PropertyChangedEventArgs)
        Dim newValue = GetPropertyValue(item, e.PropertyName.Split(New Char() {"."c}))

        ExecuteCallback(Sub(watcher) _
            watcher.OnItemPropertyChanged(item.Id, e.PropertyName, newValue))
    End Sub

    ''' <summary>
    ''' Same as OnItemPropertyChanged, but the path is resolved against the item's Info object
    ''' instead of the item.
    ''' </summary>
    Public Sub OnInfoPropertyChanged(item As TItem, e As PropertyChangedEventArgs)
        Dim newValue = GetPropertyValue(item.Info, e.PropertyName.Split(New Char() {"."c}))

        ExecuteCallback(Sub(watcher) _
            watcher.OnInfoPropertyChanged(item.Id, e.PropertyName, newValue))
    End Sub

    ''' <summary>
    ''' Resolves one path segment and then recurses on the rest. For example, "Info.Files[1].Name"
    ''' reads Info, then element 1 of its Files list, then Name. Each segment must name a public
    ''' property on the runtime type of the current object, or the lookup throws.
    ''' </summary>
    Private Function GetPropertyValue(item As Object, propertyChain As String()) As _
        Object
        ' Check for indexed value.
        Dim value As Object
        Dim match = _indexerPattern.Match(propertyChain(0))
        If match.Success Then
            Dim name = match.Groups(1).Value
            ' The regex only admits digits, so the index has no sign, and the invariant culture
            ' keeps parsing the same on every machine.
            Dim index = Integer.Parse(match.Groups(2).Value, CultureInfo.InvariantCulture)

            ' The indexed property's value must implement IList. The element is then taken by
            ' position.
            value = item.GetType().GetProperty(name).GetValue(item, Nothing)

            ' Indexer
            value = CType(value, IList)(index)
        Else
            ' Standard property
            value = item.GetType().GetProperty(propertyChain(0)).GetValue(item, Nothing)
        End If

        ' A single remaining segment ends the recursion.
        If propertyChain.Length = 1 Then
            Return value
        Else
            ' The new chain is one element shorter and is copied from index 1. For example, three
            ' segments become the last two.
            Dim nextChain(0 To propertyChain.Length - 1 - 1) As String
            Array.Copy(propertyChain, 1, nextChain, 0, nextChain.Length)

            Return GetPropertyValue(value, nextChain)
        End If
    End Function
End Class
