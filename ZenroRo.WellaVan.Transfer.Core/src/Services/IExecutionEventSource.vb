Imports System.ServiceModel

Namespace Services
    <ServiceContract(SessionMode:=SessionMode.Required,
                     CallbackContract:=GetType(IExecutionEventSink))>
    Public Interface IExecutionEventSource

        <OperationContract(IsOneWay:=True)>
        Sub Subscribe()

        <OperationContract(IsOneWay:=True)>
        Sub Unsubscribe()

        ''' <summary>
        ''' Publishes a task status to the subscribers; the service calls it, clients don't.
        ''' </summary>
        Sub OnTaskStatusUpdated(ByVal e As TaskStatusEventArgs)

        ''' <summary>
        ''' Publishes transfer progress to the subscribers; the service calls it, clients don't.
        ''' </summary>
        Sub OnTransferProgressUpdated(ByVal e As TransferProgressEventArgs)
    End Interface
End Namespace
