Imports System.ServiceModel
Imports ZenroRo.WellaVan.Transfer.Core.Serialization

Namespace Services
    <ServiceContract(SessionMode:=SessionMode.Required,
                     CallbackContract:=GetType(ITargetEventSink))>
    Public Interface ITargetEventSource
        Inherits IItemEventSource

        ''' <summary>
        ''' Subscribe for notifications from this manager.
        ''' </summary>
        <OperationContract(IsOneWay:=True)>
        Sub Subscribe()

        ''' <summary>
        ''' Unsubscribe for notifications from this manager.
        ''' </summary>
        <OperationContract(IsOneWay:=True)>
        Sub Unsubscribe()
    End Interface
End Namespace
