Imports System.Diagnostics
Imports System.ServiceModel
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

''' <summary>Provides the sink and source of execution events.</summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, IncludeExceptionDetailInFaults:=True)>
Friend NotInheritable Class ExecutionEventSource : Inherits EventSource(Of IExecutionEventSink) : Implements IExecutionEventSource
    ''' <summary>The trace source.</summary>
    Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Execution")
    ''' <summary>Gets the trace source.</summary>
    Protected Overrides ReadOnly Property TraceSource As TraceSource
        Get
            ' Console listeners of this type print this source as "Execution" after trimming the
            ' service namespace.
            Return _trace
        End Get
    End Property
    ''' <summary>Publishes task updates.</summary>
    Public Sub OnTaskStatusUpdated(e As TaskStatusEventArgs) Implements IExecutionEventSource.OnTaskStatusUpdated
        ' With a single service instance, every subscribed client shares this feed and receives
        ' the same event arguments object.
        ExecuteCallback(Sub(watcher) watcher.TaskStatusUpdated(e))
        Return
    End Sub
    ''' <summary>Publishes transfer progress updates.</summary>
    Public Sub OnTransferProgressUpdated(e As TransferProgressEventArgs) Implements IExecutionEventSource.OnTransferProgressUpdated
        ExecuteCallback(Sub(watcher) watcher.TransferProgressUpdated(e))
        Return
    End Sub
    ''' <summary>Subscribes the client to the execution event feed.</summary>
    Public Overloads Sub Subscribe() Implements IExecutionEventSource.Subscribe
        ' Subscription state is kept on the single shared instance, so it outlasts this individual
        ' call.
        AddContextSubscription()
        Return
    End Sub
    ''' <summary>Unsubscribes the client from the execution event feed.</summary>
    Public Sub Unsubscribe() Implements IExecutionEventSource.Unsubscribe
        RemoveContextSubscription()
        Return
    End Sub
End Class
