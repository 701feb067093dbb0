Imports System.IO
Imports System.ServiceModel
Imports System.Xml.Linq
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services

' Stand-ins of the service's managers: each keeps what the client sent and answers from plain data.

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class FakeTargetService
    Implements ITargetManager, ITargetEventSource

    Public ReadOnly Targets As New List(Of Target)
    Public Sink As ITargetEventSink

    Public Sub AddItem(item As Target) Implements IItemManager(Of Target).AddItem
    End Sub
    Public Function GetItemTypes() As IEnumerable(Of String) Implements IItemManager(Of Target).GetItemTypes
        Return {"Serial"}
    End Function
    Public Function GetItem(id As Guid) As Target Implements IItemManager(Of Target).GetItem
        Return Targets.FirstOrDefault(Function(t) t.Id = id)
    End Function
    Public Function GetItems() As IEnumerable(Of Target) Implements IItemManager(Of Target).GetItems
        Return Targets.ToArray()
    End Function
    Public Sub Delete(id As Guid) Implements IItemManager(Of Target).Delete
        Targets.RemoveAll(Function(t) t.Id = id)
    End Sub
    Public Sub Rename(id As Guid, name As String) Implements IItemManager(Of Target).Rename
        GetItem(id).Name = name
    End Sub
    Public Sub UpdateInfo(id As Guid, info As Object) Implements IItemManager(Of Target).UpdateInfo
        Dim old = GetItem(id)
        Targets.Remove(old)
        Targets.Add(New Target(old.Type, info, id) With {.Name = old.Name})
    End Sub
    Public Function Create(type As String, name As String, info As Object) As Target Implements ITargetManager.Create
        Dim t = New Target(type, info, Guid.NewGuid()) With {.Name = name}
        Targets.Add(t)
        Return t
    End Function
    Public Function CreateGroup(name As String, children As IEnumerable(Of Guid)) As TargetGroup Implements ITargetManager.CreateGroup
        Throw New NotSupportedException()
    End Function
    Public Sub UpdateChildren(groupId As Guid, newChildren As IEnumerable(Of Guid)) Implements ITargetManager.UpdateChildren
    End Sub
    Public Sub Subscribe() Implements ITargetEventSource.Subscribe
        Sink = OperationContext.Current.GetCallbackChannel(Of ITargetEventSink)()
    End Sub
    Public Sub Unsubscribe() Implements ITargetEventSource.Unsubscribe
        Sink = Nothing
    End Sub
End Class

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class FakeExecutionService
    Implements IExecutionManager, IExecutionEventSource

    Public ReadOnly Calls As New List(Of String)
    Public Sink As IExecutionEventSink
    Public RetryCount As Integer = 3

    Public Function GetTransferRetryCount() As Integer Implements IExecutionManager.GetTransferRetryCount
        Return RetryCount
    End Function
    Public Sub SetTransferRetryCount(value As Integer) Implements IExecutionManager.SetTransferRetryCount
        RetryCount = value
    End Sub
    Public Sub Run(task As Guid) Implements IExecutionManager.Run
        Calls.Add("Run " & task.ToString())
    End Sub
    Public Sub RunImmediately(task As Guid) Implements IExecutionManager.RunImmediately
        Calls.Add("RunImmediately " & task.ToString())
    End Sub
    Public Sub [Stop](task As Guid) Implements IExecutionManager.Stop
        Calls.Add("Stop " & task.ToString())
    End Sub
    Public Sub SkipRun(task As Guid) Implements IExecutionManager.SkipRun
        Calls.Add("SkipRun " & task.ToString())
    End Sub
    Public Sub RunTarget(task As Guid, target As Guid) Implements IExecutionManager.RunTarget
        Calls.Add("RunTarget " & task.ToString())
    End Sub
    Public Function GetCurrentTransferStatus() As IEnumerable(Of TransferProgressEventArgs) Implements IExecutionManager.GetCurrentTransferStatus
        Return New TransferProgressEventArgs() {}
    End Function
    Public Function GetCurrentTaskStatus() As IEnumerable(Of TaskStatusEventArgs) Implements IExecutionManager.GetCurrentTaskStatus
        Return New TaskStatusEventArgs() {}
    End Function
    Public Sub ForceTransfer(task As Guid) Implements IExecutionManager.ForceTransfer
        Calls.Add("ForceTransfer " & task.ToString())
    End Sub
    Public Sub Subscribe() Implements IExecutionEventSource.Subscribe
        Sink = OperationContext.Current.GetCallbackChannel(Of IExecutionEventSink)()
    End Sub
    Public Sub Unsubscribe() Implements IExecutionEventSource.Unsubscribe
        Sink = Nothing
    End Sub
    Public Sub OnTaskStatusUpdated(e As TaskStatusEventArgs) Implements IExecutionEventSource.OnTaskStatusUpdated
        Sink.TaskStatusUpdated(e)
    End Sub
    Public Sub OnTransferProgressUpdated(e As TransferProgressEventArgs) Implements IExecutionEventSource.OnTransferProgressUpdated
        Sink.TransferProgressUpdated(e)
    End Sub
End Class

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class FakeFileService
    Implements ITaskFileManager

    Public Checked As TaskFile()
    Public Uploaded As TaskFileData

    Public Function CheckTaskFiles(task As Guid, files As IEnumerable(Of TaskFile)) As IEnumerable(Of TaskFile) Implements ITaskFileManager.CheckTaskFiles
        Checked = files.ToArray()
        Return Checked
    End Function
    Public Sub UpdateTaskFiles(files As TaskFileData) Implements ITaskFileManager.UpdateTaskFiles
        Uploaded = files
    End Sub
End Class

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class FakeLogService
    Implements IServiceLogManager, INotificationManager

    Public Imported As String
    Public Configuration As XElement

    Public Function GetLogNames() As String() Implements IServiceLogManager.GetLogNames
        Return {"service"}
    End Function
    Public Function GetLogData(name As String) As Stream Implements IServiceLogManager.GetLogData
        Return New MemoryStream(Text.Encoding.UTF8.GetBytes("log of " & name))
    End Function
    Public Sub DeleteLogs() Implements IServiceLogManager.DeleteLogs
    End Sub
    Public Function GetTaskData() As Stream Implements IServiceLogManager.GetTaskData
        Return New MemoryStream()
    End Function
    Public Function GetTargetData() As Stream Implements IServiceLogManager.GetTargetData
        Return New MemoryStream()
    End Function
    Public Sub ImportTasks(data As Stream) Implements IServiceLogManager.ImportTasks
        Imported = New StreamReader(data).ReadToEnd()
    End Sub
    Public Sub ImportTargets(data As Stream) Implements IServiceLogManager.ImportTargets
    End Sub
    Public Sub ImportData(data As Stream) Implements IServiceLogManager.ImportData
    End Sub
    Public Function ExportData() As Stream Implements IServiceLogManager.ExportData
        Return New MemoryStream(Text.Encoding.UTF8.GetBytes("exported"))
    End Function
    Public Sub RestartService() Implements IServiceLogManager.RestartService
    End Sub
    Public Function GetConfiguration(session As XElement) As XElement Implements INotificationManager.GetConfiguration
        Return <NotificationConfiguration><WebEmail><JobName>Job</JobName></WebEmail></NotificationConfiguration>
    End Function
    Public Sub UpdateConfiguration(element As XElement) Implements INotificationManager.UpdateConfiguration
        Configuration = element
    End Sub
    Public Function SendTestMessage(notificationType As String) As Exception Implements INotificationManager.SendTestMessage
        Return New InvalidOperationException("no " & notificationType)
    End Function
End Class

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class FakeTestService
    Implements ITargetTest

    Public Callback As ITargetTestCallback
    Public Stopped As Guid

    Public Sub StartTest(target As Guid) Implements ITargetTest.StartTest
        Callback = OperationContext.Current.GetCallbackChannel(Of ITargetTestCallback)()
    End Sub
    Public Sub StopTest(target As Guid) Implements ITargetTest.StopTest
        Stopped = target
    End Sub
End Class

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class FakeTaskService
    Implements ITaskManager

    Public ReadOnly Calls As New List(Of String)

    Public Sub AddItem(item As Task) Implements IItemManager(Of Task).AddItem
    End Sub
    Public Function GetItemTypes() As IEnumerable(Of String) Implements IItemManager(Of Task).GetItemTypes
        Return {"Fake"}
    End Function
    Public Function GetItem(id As Guid) As Task Implements IItemManager(Of Task).GetItem
        Return Nothing
    End Function
    Public Function GetItems() As IEnumerable(Of Task) Implements IItemManager(Of Task).GetItems
        Return New Task() {}
    End Function
    Public Sub Delete(id As Guid) Implements IItemManager(Of Task).Delete
    End Sub
    Public Sub Rename(id As Guid, name As String) Implements IItemManager(Of Task).Rename
    End Sub
    Public Sub UpdateInfo(id As Guid, info As Object) Implements IItemManager(Of Task).UpdateInfo
    End Sub
    Public Function Create(type As String, name As String) As Task Implements ITaskManager.Create
        Calls.Add("Create " & type & " " & name)
        Return New BurstTask(type, "info") With {.Name = name}
    End Function
    Public Sub UpdateConfiguration(id As Guid, configuration As TaskConfig) Implements ITaskManager.UpdateConfiguration
        Calls.Add("UpdateConfiguration " & configuration.Name)
    End Sub
    Public Function CreateSchedule(type As String) As Schedule Implements ITaskManager.CreateSchedule
        Return New BurstSchedule()
    End Function
    Public Sub UpdateSchedule(id As Guid, schedule As Schedule) Implements ITaskManager.UpdateSchedule
    End Sub
    Public Sub AddTarget(taskId As Guid, targetId As Guid) Implements ITaskManager.AddTarget
        Calls.Add("AddTarget " & targetId.ToString())
    End Sub
    Public Sub RemoveTarget(taskId As Guid, targetId As Guid) Implements ITaskManager.RemoveTarget
    End Sub
End Class
