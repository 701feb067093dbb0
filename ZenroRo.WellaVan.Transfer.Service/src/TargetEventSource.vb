Imports System.ServiceModel
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services

''' <summary>
''' The target manager's event source. A single instance serves every client, like
''' TaskEventSource, and adds the group child notifications.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single,
                 IncludeExceptionDetailInFaults:=True)>
Friend NotInheritable Class TargetEventSource
    Inherits TransferItemEventSource(Of Target, ITargetEventSink)
    Implements ITargetEventSource

    Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Target")

    Protected Overrides ReadOnly Property TraceSource As TraceSource
        Get
            Return TargetEventSource._trace
        End Get
    End Property

    Public Sub OnGroupChildAdded(groupId As Guid, childId As Guid)
        ExecuteCallback(Sub(watcher) watcher.GroupChildAdded(groupId, childId))
    End Sub

    Public Sub OnGroupChildRemoved(groupId As Guid, childId As Guid)
        ExecuteCallback(Sub(watcher) watcher.GroupChildRemoved(groupId, childId))
    End Sub

    Public Overloads Sub Subscribe() Implements ITargetEventSource.Subscribe
        AddContextSubscription()
    End Sub

    Public Sub Unsubscribe() Implements ITargetEventSource.Unsubscribe
        RemoveContextSubscription()
    End Sub
End Class
