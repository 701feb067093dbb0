' A single-instance WCF service that relays task events to subscribed clients. Clients call
' Subscribe to register the callback channel of their own operation context and Unsubscribe to
' drop it. Each event method wraps its call in a lambda and passes it to the inherited
' ExecuteCallback, which runs it against an ITaskEventSink watcher.
Imports System.ServiceModel
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services

''' <summary>
''' With InstanceContextMode.Single, one instance serves every client, so the subscriptions kept by
''' the base class are shared across all sessions.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single,
                 IncludeExceptionDetailInFaults:=True)>
Friend NotInheritable Class TaskEventSource
    Inherits TransferItemEventSource(Of Task, ITaskEventSink)
    Implements ITaskEventSource

    ''' <summary>
    ''' TaskFileManager uses the same source name, so one trace configuration covers both classes.
    ''' </summary>
    Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Task")

    Protected Overrides ReadOnly Property TraceSource As TraceSource
        Get
            Return TaskEventSource._trace
        End Get
    End Property

    Public Sub OnTargetAdded(taskId As Guid, targetId As Guid) _
    Implements ITaskEventSource.OnTargetAdded

        ExecuteCallback(Sub(watcher) watcher.TargetAdded(taskId, targetId))
    End Sub

    Public Sub OnTargetRemoved(taskId As Guid, targetId As Guid) _
    Implements ITaskEventSource.OnTargetRemoved

        ExecuteCallback(Sub(watcher) watcher.TargetRemoved(taskId, targetId))
    End Sub

    Public Sub OnScheduleChanged(id As Guid, schedule As Schedule) _
    Implements ITaskEventSource.OnScheduleChanged

        ExecuteCallback(Sub(watcher) watcher.OnScheduleChanged(id, schedule))
    End Sub

    ''' <summary>
    ''' Overloads keeps any inherited Subscribe members visible next to this parameterless one.
    ''' </summary>
    Public Overloads Sub Subscribe() Implements ITaskEventSource.Subscribe
        AddContextSubscription()
    End Sub

    Public Sub Unsubscribe() Implements ITaskEventSource.Unsubscribe
        RemoveContextSubscription()
    End Sub

End Class
