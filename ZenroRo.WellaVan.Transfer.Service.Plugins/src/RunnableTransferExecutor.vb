' Untyped entry point for running a transfer. Run checks that the task, target and port are
' non-null instances of the executor's generic types and that a file name resolver is given. It
' then passes the typed values to the subclass's RunSpecific and returns its observable of
' progress events unchanged.
Imports ZenroRo.WellaVan.Transfer.Core

Public MustInherit Class RunnableTransferExecutor(Of TTask As Class, TTarget As Class, TPort As Class)
    Inherits TransferExecutor(Of TTask, TTarget, TPort)
    Implements IRunnableTransferExecutor

    Public Function Run(taskInfo As Object, targetInfo As Object, targetPort As Object, fileNameResolver As Func(Of TaskFile, String)) As IObservable(Of TargetProgressEventArgs) Implements IRunnableTransferExecutor.Run
        If taskInfo Is Nothing Then Throw New ArgumentNullException("taskInfo")
        If targetInfo Is Nothing Then Throw New ArgumentNullException("targetInfo")
        If targetPort Is Nothing Then Throw New ArgumentNullException("targetPort")
        ' TryCast yields Nothing for a value of another type, so a wrong type becomes an
        ' ArgumentException that names the parameter.
        Dim taskInfoParsed = TryCast(taskInfo, TTask)
        Dim targetInfoParsed = TryCast(targetInfo, TTarget)
        Dim targetPortParsed = TryCast(targetPort, TPort)
        If taskInfoParsed Is Nothing Then Throw New ArgumentException("Invalid task type", "taskInfo")
        If targetInfoParsed Is Nothing Then Throw New ArgumentException("Invalid target type", "targetInfo")
        If targetPortParsed Is Nothing Then Throw New ArgumentException("Invalid port type", "targetPort")
        If fileNameResolver Is Nothing Then Throw New ArgumentNullException("fileNameResolver")
        Return RunSpecific(taskInfoParsed, targetInfoParsed, targetPortParsed, fileNameResolver)
    End Function

    ''' <summary>
    ''' Called only after every argument has been checked, so implementations receive non-null,
    ''' correctly typed inputs.
    ''' </summary>
    Protected MustOverride Function RunSpecific(taskInfo As TTask, targetInfo As TTarget, targetPort As TPort, fileNameResolver As Func(Of TaskFile, String)) As IObservable(Of TargetProgressEventArgs)
End Class
