' Turns a task, a target and their transfer progress events into a string stream; the metadata
' matches by task type, target type and notification type.
Imports System.ComponentModel.Composition
Imports ZenroRo.WellaVan.Transfer.Core

Public Interface ITransferMonitor

    Function Monitor(task As Task, target As Target, events As IObservable(Of TransferProgressEventArgs)) As IObservable(Of String)

End Interface

Public Interface ITransferMonitorMetadata
    ReadOnly Property TaskType As String
    ReadOnly Property TargetType As String
    ReadOnly Property NotificationType As String
End Interface
