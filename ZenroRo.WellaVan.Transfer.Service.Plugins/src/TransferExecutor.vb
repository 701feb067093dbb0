Imports ZenroRo.WellaVan.Transfer.Core

''' <summary>
''' Checks the task, target and port objects against the generic types before ExecuteSpecific is
''' called, in the same order as RunnableTransferExecutor.Run.
''' </summary>
Public MustInherit Class TransferExecutor(Of TTask As Class, TTarget As Class, TPort As Class)
    Implements ITransferExecutor

    Public Function Execute(taskInfo As Object, targetInfo As Object, targetPort As Object, fileNameResolver As Func(Of TaskFile, String)) As IObservable(Of TargetProgressEventArgs) Implements ITransferExecutor.Execute
        If taskInfo Is Nothing Then Throw New ArgumentNullException("taskInfo")
        If targetInfo Is Nothing Then Throw New ArgumentNullException("targetInfo")
        If targetPort Is Nothing Then Throw New ArgumentNullException("targetPort")
        Dim taskInfoParsed = TryCast(taskInfo, TTask)
        Dim targetInfoParsed = TryCast(targetInfo, TTarget)
        Dim targetPortParsed = TryCast(targetPort, TPort)
        If taskInfoParsed Is Nothing Then Throw New ArgumentException("Invalid task type", "taskInfo")
        If targetInfoParsed Is Nothing Then Throw New ArgumentException("Invalid target type", "targetInfo")
        If targetPortParsed Is Nothing Then Throw New ArgumentException("Invalid port type", "targetPort")
        If fileNameResolver Is Nothing Then Throw New ArgumentNullException("fileNameResolver")
        Return ExecuteSpecific(taskInfoParsed, targetInfoParsed, targetPortParsed, fileNameResolver)
    End Function

    ''' <summary>
    ''' Overrides always receive non-null arguments of the declared types.
    ''' </summary>
    Protected MustOverride Function ExecuteSpecific(taskInfo As TTask, targetInfo As TTarget, targetPort As TPort, fileNameResolver As Func(Of TaskFile, String)) As IObservable(Of TargetProgressEventArgs)
End Class
