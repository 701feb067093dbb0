Imports System.ServiceModel
Imports ZenroRo.WellaVan.Transfer.Core.Serialization

Namespace Services
''' <summary>
''' A manager for tasks.
''' </summary>
<ServiceContract()>
Public Interface ITaskManager
    Inherits IItemManager(Of Task)

    ''' <summary>
    ''' Create a new task.
    ''' </summary>
    <OperationContract(), UseNetDataContractSerializer>
    Function Create(type As String, name As String) As Task

    ''' <summary>
    ''' Update a tasks configuration.
    ''' </summary>
    <OperationContract>
    Sub UpdateConfiguration(id As Guid, configuration As TaskConfig)

    ''' <summary>
    ''' Create a schedule for the specified task.
    ''' </summary>
    <OperationContract(), UseNetDataContractSerializer>
    Function CreateSchedule(type As String) As Schedule

    ''' <summary>
    ''' Update a tasks schedule.
    ''' </summary>
    <OperationContract(), UseNetDataContractSerializer>
    Sub UpdateSchedule(id As Guid, schedule As Schedule)

    ''' <summary>
    ''' Assoscciate the task with the target.
    ''' </summary>
    <OperationContract()>
    Sub AddTarget(taskId As Guid, targetId As Guid)

    ''' <summary>
    ''' Disassociate the target from the task.
    ''' </summary>
    <OperationContract()>
    Sub RemoveTarget(taskId As Guid, targetId As Guid)
End Interface
End Namespace
