Imports System.ServiceModel
Imports ZenroRo.WellaVan.Transfer.Core.Serialization

Namespace Services
    <ServiceContract()>
    Public Interface IExecutionManager
        ''' <summary>
        ''' Get the number of retries for a transfer.
        ''' </summary>
        ''' <returns>The number of times to retry.</returns>
        <OperationContract()>
        Function GetTransferRetryCount() As Integer

        ''' <summary>
        ''' Change the number of retries for a transfer.
        ''' </summary>
        ''' <param name="value">The number of times to retry.</param>
        <OperationContract(IsOneWay:=True)>
        Sub SetTransferRetryCount(ByVal value As Integer)

        ''' <summary>
        ''' Runs the specified task.
        ''' </summary>
        ''' <param name="task">The id of the task to run.</param>
        <OperationContract(IsOneWay:=True)>
        Sub Run(ByVal task As Guid)

        ''' <summary>
        ''' Runs the specified task.
        ''' </summary>
        ''' <param name="task">The id of the task to run.</param>
        <OperationContract(IsOneWay:=True)>
        Sub RunImmediately(ByVal task As Guid)

        ''' <summary>
        ''' Temporarily pauses the specified task.
        ''' </summary>
        ''' <param name="task">The id of the task to pause.</param>
        <OperationContract(IsOneWay:=True)>
        Sub [Stop](ByVal task As Guid)

        ''' <summary>
        ''' Skips the specified task's next scheduled run.
        ''' </summary>
        ''' <param name="task">The id of the task to skip.</param>
        <OperationContract(IsOneWay:=True)>
        Sub SkipRun(ByVal task As Guid)

        ''' <summary>
        ''' Force a transfer to a specific target.
        ''' </summary>
        ''' <param name="task">The task with the target.</param>
        ''' <param name="target">The target to run.</param>
        <OperationContract(IsOneWay:=True)>
        Sub RunTarget(ByVal task As Guid, ByVal target As Guid)

        ''' <summary>
        ''' Gets the current status of all running transfer jobs.
        ''' </summary>
        ''' <returns>
        ''' The set of statuses on all running transfer jobs.
        ''' </returns>
        <OperationContract()>
        <UseNetDataContractSerializer()>
        Function GetCurrentTransferStatus() As IEnumerable(Of TransferProgressEventArgs)

        ''' <summary>
        ''' Gets the current status of all tasks.
        ''' </summary>
        ''' <returns>
        ''' The set of statuses.
        ''' </returns>
        <OperationContract()>
        <UseNetDataContractSerializer()>
        Function GetCurrentTaskStatus() As IEnumerable(Of TaskStatusEventArgs)

        ''' <summary>
        ''' Force a transfer regardless of the transfer window and other settings.
        ''' </summary>
        ''' <param name="task">The task that is to be transfered.</param>
        <OperationContract()>
        Sub ForceTransfer(ByVal task As Guid)
    End Interface
End Namespace
