' Hosts the Scheduled Message task as one service object that is shared by every call, because the
' instance context mode is Single. UpdateSpecific merges newly received task info into the current
' info in place. TestDirectory lets a client check whether a directory exists, as seen by the
' service process.
Imports System.ServiceModel
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports ZenroRo.WellaVan.Transfer.ScheduledMessage

<TaskInfoProvider("Scheduled Message", ScheduleType.Sustained, IgnoreUpdateFrequency:=True, ServiceRelativeAddress:="/Tasks/ScheduledMessage", ServiceType:=GetType(IScheduledMessageTaskHost))>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Public NotInheritable Class TaskProvider
    Inherits HostTaskInfoProvider(Of ScheduledMessageTaskInfo)
    Implements IScheduledMessageTaskHost

    Protected Overrides Sub UpdateSpecific(currentInfo As ScheduledMessageTaskInfo, newInfo As ScheduledMessageTaskInfo)
        newInfo.Collection.CopyTo(currentInfo.Collection)
        currentInfo.PollRate = newInfo.PollRate
        currentInfo.Polled = newInfo.Polled
        ' The controls are cleared and refilled with clones, so the current info holds its own
        ' copies instead of sharing control objects with newInfo.
        currentInfo.Controls.Clear()

        For Each c As ScheduledMessageControl In newInfo.Controls
            currentInfo.Controls.Add(c.Clone())
        Next
    End Sub

    Public Function TestDirectory(directory As String) As Boolean Implements IScheduledMessageTaskHost.TestDirectory
        Try
            Return System.IO.Directory.Exists(directory)

        Catch ex As Exception
            ' Any exception during the check returns False, so callers only ever get a yes or no
            ' answer.
            Return False
        End Try
    End Function
End Class
