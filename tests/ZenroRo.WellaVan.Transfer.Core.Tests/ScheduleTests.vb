Imports ZenroRo.Common
Imports Xunit

Public Class ScheduleTests
    <Fact>
    Public Sub BurstRunsOnceAtSendTimeOrAtRunTimeWhenWaiting()
        Dim s As New BurstSchedule() With {.SendTime = #3/4/2011 11:00:00 PM#, .RunTime = #3/5/2011 1:30:00 AM#}
        Assert.Equal({#3/4/2011 11:00:00 PM#}, s.RunTimes())
        s.WaitToRun = True
        Assert.Equal({#3/5/2011 1:30:00 AM#}, s.RunTimes())
    End Sub

    <Fact>
    Public Sub BurstRecurrenceGivesTheDaysAndSendTimeTheTime()
        Dim s As New BurstSchedule() With {.SendTime = #1/1/2020 3:15:00 PM#, .RunTime = #1/1/2020 3:15:00 PM#}
        s.Recurrence = Recurrence.Daily(2)
        s.Recurrence.StartDate = #6/1/2020 9:00:00 AM#
        s.Recurrence.MaxOccurrences = 3
        Assert.Equal({#6/1/2020 3:15:00 PM#, #6/3/2020 3:15:00 PM#, #6/5/2020 3:15:00 PM#}, s.RunTimes())

        ' Monday and Wednesday, up to the end date.
        s.Recurrence = Recurrence.Weekly(1, False, True, False, True, False, False, False)
        s.Recurrence.StartDate = #6/1/2020 9:00:00 AM#
        s.Recurrence.EndDate = #6/11/2020#
        Assert.Equal({#6/1/2020 3:15:00 PM#, #6/3/2020 3:15:00 PM#, #6/8/2020 3:15:00 PM#, #6/10/2020 3:15:00 PM#}, s.RunTimes())

        ' Every other week skips the week between.
        s.Recurrence = Recurrence.Weekly(2, False, True, False, True, False, False, False)
        s.Recurrence.StartDate = #6/1/2020 9:00:00 AM#
        s.Recurrence.MaxOccurrences = 4
        Assert.Equal({#6/1/2020 3:15:00 PM#, #6/3/2020 3:15:00 PM#, #6/15/2020 3:15:00 PM#, #6/17/2020 3:15:00 PM#}, s.RunTimes())

        ' Day 31 falls back to the month's last day and comes back after it.
        s.Recurrence = Recurrence.Monthly(1, 31)
        s.Recurrence.StartDate = #1/31/2020#
        s.Recurrence.MaxOccurrences = 3
        Assert.Equal({#1/31/2020 3:15:00 PM#, #2/29/2020 3:15:00 PM#, #3/31/2020 3:15:00 PM#}, s.RunTimes())

        ' A fifth Friday stays in a month that has four.
        s.Recurrence = Recurrence.Monthly(1, 5, DayOfWeek.Friday)
        s.Recurrence.StartDate = #1/31/2020#
        s.Recurrence.MaxOccurrences = 3
        Assert.Equal({#1/31/2020 3:15:00 PM#, #2/28/2020 3:15:00 PM#, #3/27/2020 3:15:00 PM#}, s.RunTimes())

        ' The second Monday of March, whatever the start's month.
        s.Recurrence = Recurrence.Yearly(3, 2, DayOfWeek.Monday)
        s.Recurrence.StartDate = #6/1/2020#
        s.Recurrence.MaxOccurrences = 2
        Assert.Equal({#6/1/2020 3:15:00 PM#, #3/8/2021 3:15:00 PM#}, s.RunTimes())
    End Sub

    <Fact>
    Public Sub SustainedStepsByUpdateFrequencyAndSkipsInactivePeriods()
        Dim s As New SustainedSchedule(False) With {.DisplayUpdateFrequency = TimeSpan.FromHours(1)}
        Dim before = Date.Now
        Dim times = s.RunTimes().Take(2).ToList()
        Assert.InRange(times(0), before.AddHours(1), Date.Now.AddHours(1))
        Assert.Equal(times(0).AddHours(1), times(1))

        s.InactivePeriods.Add(New Range(Of Date)(before, before.AddHours(3.5)))
        Assert.InRange(s.RunTimes().First(), before.AddHours(4), Date.Now.AddHours(4))
    End Sub

    <Fact>
    Public Sub SustainedStartsAtTheNextActivePeriodAndRunsAcrossTheWeekEnd()
        Dim day = Date.Today.AddDays(2)
        Dim s As New SustainedSchedule(False) With {.DisplayUpdateFrequency = TimeSpan.FromMinutes(30)}
        s.ActivePeriods.Clear()
        s.ActivePeriods.Add(New Range(Of TimeOfWeek)(New TimeOfWeek(day.DayOfWeek, TimeSpan.FromHours(10)),
                                                     New TimeOfWeek(day.DayOfWeek, TimeSpan.FromHours(11))))
        Dim ten = day.AddHours(10)
        Assert.Equal({ten, ten.AddMinutes(30), ten.AddDays(7)}, s.RunTimes().Take(3))

        ' Saturday night runs on into Sunday morning, the start of the next week.
        s.ActivePeriods.Clear()
        s.ActivePeriods.Add(New Range(Of TimeOfWeek)(New TimeOfWeek(DayOfWeek.Sunday, TimeSpan.Zero), New TimeOfWeek(DayOfWeek.Sunday, TimeSpan.FromHours(1))))
        s.ActivePeriods.Add(New Range(Of TimeOfWeek)(New TimeOfWeek(DayOfWeek.Saturday, TimeSpan.FromHours(23)), New TimeOfWeek(DayOfWeek.Saturday, TimeSpan.FromDays(1))))
        Assert.Contains(s.RunTimes().Take(6), Function(d) d.DayOfWeek = DayOfWeek.Sunday)
        ' The end of Saturday, asked on a Saturday, is the coming midnight.
        Assert.Equal(#6/7/2020#, New TimeOfWeek(DayOfWeek.Saturday, TimeSpan.FromDays(1)).NextOccurrenceAfter(#6/6/2020 10:00:00 AM#))
    End Sub
End Class
