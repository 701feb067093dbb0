Imports System.Collections
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Windows.Media
Imports ZenroRo.Common
Imports Xunit

Public Class TaskTests
    Private Shared Function RoundTrip(Of T)(value As T, serializer As XmlObjectSerializer) As T
        Using ms As New MemoryStream()
            serializer.WriteObject(ms, value)
            ms.Position = 0
            Return DirectCast(serializer.ReadObject(ms), T)
        End Using
    End Function

    <Fact>
    Public Sub ScheduleCloneIsDeepAndUpdateScheduleRefillsTheTasksSchedule()
        Dim task As New BurstTask("Collection Update", New Object())
        Dim edited = DirectCast(task.Schedule.Clone(), BurstSchedule)
        edited.SendTime = #6/1/2020 3:00:00 PM#
        edited.Recurrence = Recurrence.Weekdays()
        Dim copy = DirectCast(edited.Clone(), BurstSchedule)
        copy.Recurrence.StartDate = #1/1/2021#
        Assert.NotEqual(copy.Recurrence.StartDate, edited.Recurrence.StartDate)
        Assert.Equal(Date.MinValue, DirectCast(task.Schedule, BurstSchedule).SendTime)

        Dim original = task.Schedule
        Dim changed = 0
        AddHandler task.ScheduleChanged, Sub(s, e) changed += 1
        task.UpdateSchedule(edited)
        Assert.Same(original, task.Schedule)
        Assert.Equal(#6/1/2020 3:00:00 PM#, DirectCast(task.Schedule, BurstSchedule).SendTime)
        Assert.Equal(1, changed)
        Assert.Throws(Of ArgumentException)(Sub() task.UpdateSchedule(New SustainedSchedule(False)))

        Dim sustained As New SustainedTask("Live Data", New Object(), True)
        Dim periods = DirectCast(sustained.Schedule.Clone(), SustainedSchedule)
        periods.ActivePeriods.RemoveAt(0)
        Assert.Equal(7, DirectCast(sustained.Schedule, SustainedSchedule).ActivePeriods.Count)
        sustained.UpdateSchedule(periods)
        Assert.Equal(6, DirectCast(sustained.Schedule, SustainedSchedule).ActivePeriods.Count)
    End Sub

    <Fact>
    Public Sub TasksCrossTheDataContractSerializer()
        Dim burst As New BurstTask("Collection Update", "info") With {.Name = "Lobby", .UIBackgroundColor = Color.FromArgb(128, 255, 0, 0)}
        burst.Targets.Add(Guid.NewGuid())
        With DirectCast(burst.Schedule, BurstSchedule)
            .SendTime = #6/1/2020 3:00:00 PM#
            .RunTime = #6/1/2020 3:30:00 PM#
            .Recurrence = Recurrence.Monthly(1, 2, DayOfWeek.Tuesday)
            .Recurrence.StartDate = #6/1/2020#
        End With
        Dim sustained As New SustainedTask("Live Data", "info", True)
        DirectCast(sustained.Schedule, SustainedSchedule).InactivePeriods.Add(New Range(Of Date)(#12/24/2020#, #12/27/2020#))

        Dim serializer As New DataContractSerializer(GetType(Task))
        Dim b = DirectCast(RoundTrip(Of Task)(burst, serializer), BurstTask)
        Assert.Equal({burst.Id, burst.Targets(0)}, {b.Id, b.Targets(0)})
        Assert.Equal(burst.UIBackgroundColor, b.UIBackgroundColor)
        Assert.Equal(burst.Schedule.RunTimes().Take(3), b.Schedule.RunTimes().Take(3))
        Assert.Equal(DayOfWeek.Tuesday, DirectCast(DirectCast(b.Schedule, BurstSchedule).Recurrence, MonthlyRecurrence).Day)

        Dim s = DirectCast(RoundTrip(Of Task)(sustained, serializer), SustainedTask)
        Dim schedule = DirectCast(s.Schedule, SustainedSchedule)
        Assert.True(schedule.IgnoreUpdateFrequency)
        Assert.Equal(7, schedule.ActivePeriods.Count)
        Assert.Equal(New TimeOfWeek(DayOfWeek.Saturday, TimeSpan.FromDays(1)), schedule.ActivePeriods(6).End)
        Assert.Equal(#12/27/2020#, schedule.InactivePeriods(0).End)
    End Sub

    <Fact>
    Public Sub TargetGroupCrossesTheDataContractSerializerWithItsChildren()
        Dim child As New Target("Serial", "COM1") With {.Name = "Lobby"}
        Dim group As New TargetGroup({child}) With {.Name = "Floor 1"}
        ' Info and Children are one collection: references are kept, as the
        ' NetDataContractSerializer of the contracts does (Mono's cannot read collections back).
        Dim serializer As New DataContractSerializer(GetType(Target), {GetType(ObjectModel.ObservableCollection(Of Target))}, Integer.MaxValue, False, True, Nothing)
        Dim g = DirectCast(RoundTrip(Of Target)(group, serializer), TargetGroup)
        Assert.Equal({group.Id, child.Id}, {g.Id, g.Children.Single().Id})
        Assert.Equal("Lobby", g.Children(0).Name)
        Assert.Same(g.Info, g.Children)
    End Sub
End Class
