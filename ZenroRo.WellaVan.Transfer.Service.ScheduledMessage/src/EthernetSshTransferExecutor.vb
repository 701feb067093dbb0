Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Plugins.Default
Imports ZenroRo.WellaVan.Transfer.Plugins.Default.Executors
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports ZenroRo.WellaVan.Transfer.ScheduledMessage

''' <summary>
''' Sends and runs a Scheduled Message task's pictures on an Ethernet/SSH display, as the Collection
''' Update executor sends and runs a collection.
''' </summary>
<TransferExecutor(ScheduledMessageTaskInfo.TaskTypeName, "Ethernet", ScheduledMessageTaskInfo.TransferPriority)>
Public NotInheritable Class EthernetSshTransferExecutor
    Inherits RunnableTransferExecutor(Of ScheduledMessageTaskInfo, SshNetTargetInfo, SshNetwork)

    Private ReadOnly _collection As New CollectionEthernetSshExecutor()

    Protected Overrides Function ExecuteSpecific(taskInfo As ScheduledMessageTaskInfo, targetInfo As SshNetTargetInfo, targetPort As SshNetwork, fileNameResolver As Func(Of TaskFile, String)) As IObservable(Of TargetProgressEventArgs)
        Return PictureCollection.Send(taskInfo, fileNameResolver, Function(task, resolver) _collection.Execute(task, targetInfo, targetPort, resolver))
    End Function

    Protected Overrides Function RunSpecific(taskInfo As ScheduledMessageTaskInfo, targetInfo As SshNetTargetInfo, targetPort As SshNetwork, fileNameResolver As Func(Of TaskFile, String)) As IObservable(Of TargetProgressEventArgs)
        Return PictureCollection.Send(taskInfo, fileNameResolver, Function(task, resolver) _collection.Run(task, targetInfo, targetPort, resolver))
    End Function
End Class
