Imports System.Runtime.Serialization

''' <summary>Represents a task that runs at the times of a <see cref="BurstSchedule"/>.</summary>
<DataContract()> _
Public NotInheritable Class BurstTask
    Inherits Task

    Public Sub New(ByVal type As String, ByVal info As Object)
        MyBase.New(type, info, New BurstSchedule())
    End Sub
    Public Sub New(ByVal type As String, ByVal info As Object, ByVal id As Guid)
        MyBase.New(type, info, New BurstSchedule(), id)
    End Sub

    ''' <summary>
    ''' Updates the schedule for this <see cref="BurstTask"/>.
    ''' </summary>
    ''' <param name="schedule">The new <see cref="Schedule"/>.</param>
    ''' <exception cref="ArgumentNullException">schedule is Nothing.</exception>
    ''' <exception cref="ArgumentException">schedule is not of type <see cref="BurstSchedule"/>.</exception>
    Public Overrides Sub UpdateSchedule(ByVal schedule As Schedule)
        If schedule Is Nothing Then Throw New ArgumentNullException("schedule")

        Dim newSchedule = TryCast(schedule, BurstSchedule)
        If newSchedule Is Nothing Then
            Throw New ArgumentException("Incorrect schedule type.", "schedule")
        End If

        ' As in SustainedTask, the existing schedule instance is refilled rather than replaced.
        With DirectCast(Me.Schedule, BurstSchedule)
            .SendTime = newSchedule.SendTime
            .RunTime = newSchedule.RunTime
            .WaitToRun = newSchedule.WaitToRun
            .Recurrence = newSchedule.Recurrence
        End With

        MyBase.OnScheduleChanged()
    End Sub
End Class
