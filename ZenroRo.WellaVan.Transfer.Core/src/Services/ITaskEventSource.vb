Imports System.ServiceModel

Namespace Services
<ServiceContract(SessionMode:=SessionMode.Required, CallbackContract:=GetType(ITaskEventSink))>
Public Interface ITaskEventSource
    Inherits IItemEventSource

    ''' <summary>
    ''' Subscribe to status events.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub Subscribe()

    ''' <summary>
    ''' Unsubscribe.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub Unsubscribe()

    ''' <summary>
    ''' Publishes to the subscribers that a target was added to a task; called by the service.
    ''' </summary>
    Sub OnTargetAdded(taskId As Guid, targetId As Guid)

    ''' <summary>
    ''' Publishes to the subscribers that a target was removed from a task; called by the service.
    ''' </summary>
    Sub OnTargetRemoved(taskId As Guid, targetId As Guid)

    ''' <summary>
    ''' Publishes a task's new schedule to the subscribers; called by the service.
    ''' </summary>
    Sub OnScheduleChanged(id As Guid, schedule As Schedule)

End Interface
End Namespace
