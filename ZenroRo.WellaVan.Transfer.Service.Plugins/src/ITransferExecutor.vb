' Transfer plugin contracts: Execute takes task info, target info, a target port and a resolver
' from TaskFile to a file name, and streams TargetProgressEventArgs. IRunnableTransferExecutor
' adds Run, which has the same inputs and output. The metadata selects an executor by task type
' and target type and gives it a priority.
Imports System.ComponentModel.Composition
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Plugins

Public Interface ITransferExecutor
    Function Execute(taskInfo As Object, targetInfo As Object, targetPort As Object, fileNameResolver As Func(Of TaskFile, String)) As IObservable(Of TargetProgressEventArgs)
End Interface

Public Interface IRunnableTransferExecutor
    Inherits ITransferExecutor

    Function Run(taskInfo As Object,
                 targetInfo As Object,
                 targetPort As Object,
                 fileNameResolver As Func(Of TaskFile, String)) _
                 As IObservable(Of TargetProgressEventArgs)
End Interface

Public Interface ITransferExecutorMetadata
    ReadOnly Property TaskType As String
    ReadOnly Property TargetType As String

    ''' <summary>
    ''' Lower numbers (including negative) mean higher transfer priority
    ''' </summary>
    ''' <value>The priority.</value>
    ReadOnly Property TransferPriority As Integer
End Interface
