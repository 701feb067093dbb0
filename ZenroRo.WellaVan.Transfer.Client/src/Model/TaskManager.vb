' Client-side manager for tasks: it inherits cached item handling and service calls from
' ItemManager, sends create and update requests through TryClientOperation, and receives server
' events from "{uri}/Events" as ITaskEventSink calls. An event handler updates the cached Task
' only when the task is cached and, for target changes, when the ITargetManager given at
' construction returns the target; it then passes the same event on to the optional sink set with
' RegisterITaskEventSink. After disposal each service operation and event handler throws
' ObjectDisposedException.
Imports ZenroRo.WellaVan.Transfer.Client.ServiceClients
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services
Imports System.Diagnostics

Namespace Model
Friend NotInheritable Class TaskManager
    Inherits ItemManager(Of Task, ITaskManager)
    Implements ITaskManager, ITaskEventSink

    Public Sub New(uri As String, targets As ITargetManager)
        MyBase.New(uri)

        ' Checked after MyBase.New because VB requires the base constructor call first; the event
        ' handlers rely on this manager to look up targets.
        If targets Is Nothing Then
            Throw New ArgumentNullException("targets")
        End If

        _targets = targets
        _eventSubscription = EventSourceFactory.Create(Of ITaskEventSource)(Me, $"{uri}/Events", Sub(s) s.Subscribe(), Sub(s) s.Unsubscribe())
        ' Forwarding stays off until RegisterITaskEventSink is called.
        _itaskEventSink = Nothing
    End Sub

#Region " IDisposable "
    ''' <summary>
    ''' Sets _disposed only when disposing is True, then disposes the event subscription.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                _disposed = True
                If Not _eventSubscription Is Nothing Then
                    _eventSubscription.Dispose()
                End If
            End If
        End If
    End Sub

    Private _disposed As Boolean
    Private ReadOnly _eventSubscription As IDisposable
#End Region

#Region " ItemManager "
    Protected Overrides ReadOnly Property TraceSource() As System.Diagnostics.TraceSource
        Get
            Return _trace
        End Get
    End Property

    Private Shared ReadOnly _trace As New Diagnostics.TraceSource("ZenroRo.WellaVan.Transfer.Client.Task")
#End Region

#Region " ITaskManager "

    Function Create(type As String, name As String) As Task Implements ITaskManager.Create
        If _disposed Then
            Throw New ObjectDisposedException("TaskManager")
        End If
        ' Delegates to the base TryClientOperation with a lambda that calls the service client.
        Return TryClientOperation(Of Task)(Function(client) client.Create(type, name))
    End Function

    Public Sub UpdateConfiguration(id As Guid, configuration As TaskConfig) Implements ITaskManager.UpdateConfiguration
        If _disposed Then
            Throw New ObjectDisposedException("TaskManager")
        End If
        TryClientOperation(Sub(client) client.UpdateConfiguration(id, configuration))
    End Sub

    Public Sub AddTarget(taskId As Guid, targetId As Guid) Implements ITaskManager.AddTarget
        If _disposed Then
            Throw New ObjectDisposedException("TaskManager")
        End If
        TryClientOperation(Sub(client) client.AddTarget(taskId, targetId))
    End Sub

    Public Sub RemoveTarget(taskId As Guid, targetId As Guid) Implements ITaskManager.RemoveTarget
        If _disposed Then
            Throw New ObjectDisposedException("TaskManager")
        End If
        TryClientOperation(Sub(client) client.RemoveTarget(taskId, targetId))
    End Sub

    Public Function CreateSchedule(ByVal type As String) As Schedule Implements ITaskManager.CreateSchedule
        If _disposed Then
            Throw New ObjectDisposedException("TaskManager")
        End If
        Return TryClientOperation(Of Schedule)(Function(client) client.CreateSchedule(type))
    End Function
    Public Sub UpdateSchedule(ByVal id As System.Guid, ByVal schedule As Schedule) Implements ITaskManager.UpdateSchedule

        If _disposed Then
            Throw New ObjectDisposedException("TaskManager")
        End If
        TryClientOperation(Sub(client) client.UpdateSchedule(id, schedule))
    End Sub

#End Region


    Private ReadOnly _targets As ITargetManager
    ''' <summary>
    ''' Single downstream sink; Nothing means events update the cache but are not forwarded.
    ''' </summary>
    Private _itaskEventSink As ITaskEventSink

    ''' <summary>
    ''' Replaces any previously registered sink, and passing Nothing turns forwarding off; no
    ''' disposed check is made here.
    ''' </summary>
    Public Sub RegisterITaskEventSink(taskEventSink As ITaskEventSink)
        _itaskEventSink = taskEventSink
    End Sub

#Region " ITaskEventSink "

    'New sub when target added to task
    Private Sub ITaskEventSink_TargetAdded(taskId As System.Guid, targetId As System.Guid) Implements ITaskEventSink.TargetAdded
        If _disposed Then
            Throw New ObjectDisposedException("TaskManager")
        End If
        ' Traced before the checks, so ignored events are logged too; the numbered placeholders
        ' print the target id first.
        _trace.TraceEvent(TraceEventType.Information, 0, "Adding target {1} to task {0}", taskId, targetId)
        'Add target to TaskManager in client      
        If ItemExists(taskId) AndAlso _targets.GetItem(targetId) IsNot Nothing Then
            ' Stores the target's Guid rather than the Target object, and forwards only after the
            ' cached task has changed.
            Item(taskId).Targets.Add(targetId)
            If _itaskEventSink IsNot Nothing Then
                _itaskEventSink.TargetAdded(taskId, targetId)
            End If
        End If
    End Sub

    Private Sub ITaskEventSink_TargetRemoved(ByVal taskId As System.Guid, ByVal targetId As System.Guid) Implements ITaskEventSink.TargetRemoved
        If _disposed Then
            Throw New ObjectDisposedException("TaskManager")
        End If
        _trace.TraceEvent(TraceEventType.Information, 0, "Removing target {1} from task {0}", taskId, targetId)
        'Remove target from TaskManager in client
        If ItemExists(taskId) AndAlso _targets.GetItem(targetId) IsNot Nothing Then
            ' The return value of Remove is ignored, so the event is forwarded whenever task and
            ' target are known, even if the id was not in the list.
            Item(taskId).Targets.Remove(targetId)
            If _itaskEventSink IsNot Nothing Then
                _itaskEventSink.TargetRemoved(taskId, targetId)
            End If
        End If
    End Sub

    Private Sub ITaskEventSink_OnScheduleChanged(id As Guid, schedule As Schedule) Implements ITaskEventSink.OnScheduleChanged
        If _disposed Then
            Throw New ObjectDisposedException("TaskManager")
        End If
        _trace.TraceEvent(TraceEventType.Information, 0, "Changing schedule of task {0}", id)
        ' Only the task has to be cached; the Task applies the schedule itself before the sink is
        ' notified.
        If ItemExists(id) Then
            Item(id).UpdateSchedule(schedule)
            If _itaskEventSink IsNot Nothing Then
                _itaskEventSink.OnScheduleChanged(id, schedule)
            End If
        End If
    End Sub
#End Region

End Class
End Namespace
