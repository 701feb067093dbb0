Imports System.ServiceModel
Imports ZenroRo.WellaVan.Transfer.Core.Serialization

Namespace Services
''' <summary>
''' A task event sink.
''' </summary>
Public Interface ITaskEventSink
    Inherits IItemEventSink

    ''' <summary>
    ''' A target has been added to a task.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub TargetAdded(taskId As Guid, targetId As Guid)

    ''' <summary>
    ''' A target has been removed from a task.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub TargetRemoved(taskId As Guid, targetId As Guid)


    ''' <summary>
    ''' The schedule has changed.
    ''' </summary>
    <OperationContract(IsOneWay:=True), UseNetDataContractSerializer>
    Sub OnScheduleChanged(id As Guid, schedule As Schedule)

End Interface
End Namespace
