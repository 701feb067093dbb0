' Contract for persisting task and target managers together, and for exporting either one alone to
' a caller-supplied stream. Serialize and Deserialize both receive the two managers, while each
' Export overload takes one manager and an output stream.
Imports System.IO
Imports ZenroRo.WellaVan.Transfer.Core

Friend Interface IManagerSerializer
    Sub Serialize(tasks As Core.Services.ITaskManager, targets As Core.Services.ITargetManager)
    Sub Deserialize(tasks As Core.Services.ITaskManager, targets As Core.Services.ITargetManager)
    Sub Export(tasks As Core.Services.ITaskManager, output As Stream)
    Sub Export(targets As Core.Services.ITargetManager, output As Stream)
End Interface
