Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports ZenroRo.WellaVan.Transfer.ScheduledMessage

''' <summary>
''' Checks that a task is non-null and has a SustainedSchedule and ScheduledMessageTaskInfo, then
''' wraps it with the file-name resolver in a TaskExecutor tagged "Scheduled Message".
''' </summary>
Public Module TaskExecutorFactory
    <TaskExecutor("Scheduled Message")>
    Public Function Create(task As SustainedTask, fileNameResolver As Func(Of TaskFile, String)) As ITaskExecutor
        If (task Is Nothing) Then
            Throw New ArgumentNullException("task")
        End If

        ' A Nothing schedule also fails this TypeOf test, so it gets the same ArgumentException.
        If (TypeOf task.Schedule IsNot SustainedSchedule) Then
            Throw New ArgumentException("Invalid schedule type", "task")
        End If

        If (TypeOf task.Info IsNot ScheduledMessageTaskInfo) Then
            Throw New ArgumentException("Invalid info type", "task")
        End If

        Return New TaskExecutor(task, fileNameResolver)
    End Function
End Module
