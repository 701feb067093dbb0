' Maps a task and its status event stream to an observable of strings; the metadata pairs a task
' type with a notification type.
Imports System.ComponentModel.Composition
Imports ZenroRo.WellaVan.Transfer.Core

Public Interface ITaskMonitor

    Function Monitor(task As Task, events As IObservable(Of TaskStatusEventArgs)) As IObservable(Of String)

End Interface

Public Interface ITaskMonitorMetadata
    ReadOnly Property TaskType As String
    ReadOnly Property NotificationType As String
End Interface
