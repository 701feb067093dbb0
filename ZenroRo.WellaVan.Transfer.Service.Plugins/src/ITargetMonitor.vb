' Turns a target and its transfer progress event stream into a string stream; the metadata keys a
' monitor by target type and notification type.
Imports ZenroRo.WellaVan.Transfer.Core

Public Interface ITargetMonitor

    Function Monitor(target As Target, events As IObservable(Of TransferProgressEventArgs)) As IObservable(Of String)

End Interface

Public Interface ITargetMonitorMetadata
    ReadOnly Property TargetType As String
    ReadOnly Property NotificationType As String
End Interface
