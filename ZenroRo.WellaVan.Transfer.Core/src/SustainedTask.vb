Imports System.Runtime.Serialization

''' <summary>Represents a task that runs continuously within a <see cref="SustainedSchedule"/>.</summary>
<DataContract()> _
Public NotInheritable Class SustainedTask
    Inherits Task
    ''' <summary>
    ''' Both constructors start from the default all-week schedule; UpdateSchedule later
    ''' replaces its contents.
    ''' </summary>
    Public Sub New(ByVal type As String, ByVal info As Object, ByVal ignoreUpdateFrequency As Boolean)
        MyBase.New(type, info, New SustainedSchedule(ignoreUpdateFrequency))
    End Sub
    Public Sub New(ByVal type As String, ByVal info As Object, ByVal ignoreUpdateFrequency As Boolean, ByVal id As Guid)
        MyBase.New(type, info, New SustainedSchedule(ignoreUpdateFrequency), id)
    End Sub
    ''' <summary>
    ''' Updates the schedule for this <see cref="SustainedTask"/>.
    ''' </summary>
    ''' <param name="schedule">The new <see cref="Schedule"/>.</param>
    ''' <exception cref="ArgumentNullException">schedule is Nothing.</exception>
    ''' <exception cref="ArgumentException">schedule is not of type <see cref="SustainedSchedule"/>.</exception>
    Public Overrides Sub UpdateSchedule(ByVal schedule As Schedule)
        If schedule Is Nothing Then Throw New ArgumentNullException("schedule")

        Dim newSchedule = TryCast(schedule, SustainedSchedule)
        If newSchedule Is Nothing Then
            Throw New ArgumentException("Incorrect schedule type.", "schedule")
        End If

        ' The existing schedule instance is refilled rather than replaced, so anything holding
        ' Me.Schedule sees the new periods. IgnoreUpdateFrequency keeps its current value
        ' because its setter is private.
        If Not Object.ReferenceEquals(newSchedule, Me.Schedule) Then
            With DirectCast(Me.Schedule, SustainedSchedule)
                .DisplayUpdateFrequency = newSchedule.DisplayUpdateFrequency
                .ActivePeriods.Clear()
                For Each ap In newSchedule.ActivePeriods
                    .ActivePeriods.Add(ap)
                Next
                .InactivePeriods.Clear()
                For Each ip In newSchedule.InactivePeriods
                    .InactivePeriods.Add(ip)
                Next
            End With
        End If

        ' Raised once, after every period has been copied.
        MyBase.OnScheduleChanged()
    End Sub
End Class
