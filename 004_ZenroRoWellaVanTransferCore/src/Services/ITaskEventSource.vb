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

End Interface
End Namespace
