Imports System.ServiceModel

Namespace Services
    <ServiceContract(SessionMode:=SessionMode.Required,
                     CallbackContract:=GetType(IExecutionEventSink))>
    Public Interface IExecutionEventSource

        <OperationContract(IsOneWay:=True)>
        Sub Subscribe()

        <OperationContract(IsOneWay:=True)>
        Sub Unsubscribe()
    End Interface
End Namespace
