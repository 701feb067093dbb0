' Executor that decides from task info whether it runs untargeted, and lists that info's targets.
Imports ZenroRo.WellaVan.Transfer.Core

Public Interface IUntargetedTransferExecutor
    Inherits ITransferExecutor

    Function CanRunUntargeted(taskInfo As Object) As Boolean
    Function GetTargets(taskInfo As Object) As IEnumerable(Of Target)

End Interface
