Imports System.IO.Ports
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Plugins.Default
Imports ZenroRo.WellaVan.Transfer.Plugins.Default.Executors
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports ZenroRo.WellaVan.Transfer.ScheduledMessage

''' <summary>
''' Sends and runs a Scheduled Message task's pictures on a serial display, as the Collection Update
''' executor sends and runs a collection.
''' </summary>
<TransferExecutor(ScheduledMessageTaskInfo.TaskTypeName, "Serial", ScheduledMessageTaskInfo.TransferPriority)>
Public NotInheritable Class SerialTransferExecutor
    Inherits RunnableTransferExecutor(Of ScheduledMessageTaskInfo, SerialTargetInfo, SerialPort)

    Private ReadOnly _collection As New CollectionSerialExecutor()

    Protected Overrides Function ExecuteSpecific(taskInfo As ScheduledMessageTaskInfo, targetInfo As SerialTargetInfo, targetPort As SerialPort, fileNameResolver As Func(Of TaskFile, String)) As IObservable(Of TargetProgressEventArgs)
        Return PictureCollection.Send(taskInfo, fileNameResolver, Function(task, resolver) _collection.Execute(task, targetInfo, targetPort, resolver))
    End Function

    Protected Overrides Function RunSpecific(taskInfo As ScheduledMessageTaskInfo, targetInfo As SerialTargetInfo, targetPort As SerialPort, fileNameResolver As Func(Of TaskFile, String)) As IObservable(Of TargetProgressEventArgs)
        Return PictureCollection.Send(taskInfo, fileNameResolver, Function(task, resolver) _collection.Run(task, targetInfo, targetPort, resolver))
    End Function
End Class
