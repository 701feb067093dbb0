' This WPF editor code-behind links a BurstSchedule dependency property to radio buttons and a
' checkbox, turning user choices into Recurrence objects on the schedule and turning schedule
' changes back into control states. Control Checked handlers write to the schedule, mostly through
' UpdateRecurrence. PropertyChanged handlers on the schedule and its current recurrence refresh
' the controls through SelectRecurrenceType, UpdateEndSelection and UpdateLinkTimes. Two flags
' guard these round trips, so a control state that code sets does not write back into the
' schedule. A dictionary keeps one Recurrence per choice, so switching kinds and back restores the
' earlier pattern.
Imports System.Windows
Imports ZenroRo.WellaVan.Transfer.Core

Namespace View
Friend Class BurstScheduleEditor

    ''' <summary>
    ''' This is finer than RecurrenceKind: daily is split into span, weekday and weekend, and
    ''' monthly and yearly are split into a fixed day or an nth weekday. Each value keys one entry
    ''' of _definedRecurrences.
    ''' </summary>
    Private Enum RecurrenceSelectionKind
        DailySpan
        Weekday
        Weekend
        Weekly
        MonthlySpan
        MonthlyDayOfWeek
        YearlySpan
        YearlyDayOfWeek
    End Enum

    ''' <summary>
    ''' Set while code is changing the recurrence radio buttons or pushing a recurrence. While it is
    ''' set, the Select handlers and SelectRecurrenceType return without acting, so neither can loop
    ''' back into the other.
    ''' </summary>
    Private _changingRecurrence As Boolean
    ''' <summary>
    ''' Holds one recurrence instance per choice. UpdateRecurrence reuses and mutates these same
    ''' instances, and SelectRecurrenceType overwrites an entry with the schedule's current
    ''' recurrence.
    ''' </summary>
    Private _definedRecurrences As New Dictionary(Of RecurrenceSelectionKind, Recurrence)
    ''' <summary>
    ''' One guard for both the end-condition radios and the link-times checkbox. It makes handlers
    ''' skip writes while code sets those controls.
    ''' </summary>
    Private _changingEnd As Boolean

    ''' <summary>
    ''' The change callback moves the PropertyChanged subscriptions from the old schedule to the new
    ''' one and refreshes the controls.
    ''' </summary>
    Public Shared ReadOnly ScheduleProperty As DependencyProperty = DependencyProperty.Register("Schedule", GetType(BurstSchedule), GetType(BurstScheduleEditor), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None, AddressOf OnScheduleChanged))

    Public Sub New()
        ' Both guards are raised while the XAML sets its initial IsChecked values, so the
        ' resulting Checked events are ignored. Handlers without a guard do nothing here because
        ' Schedule is still Nothing.
        _changingRecurrence = True
        _changingEnd = True
        InitializeComponent()
        _changingEnd = False
        _changingRecurrence = False
        ' The default patterns are seeded from the current date and time.
        Dim tod = DateTime.Now
        _definedRecurrences.Add(RecurrenceSelectionKind.DailySpan, Recurrence.Daily(1))
        _definedRecurrences.Add(RecurrenceSelectionKind.Weekday, Recurrence.Weekdays())
        _definedRecurrences.Add(RecurrenceSelectionKind.Weekend, Recurrence.Weekends())
        ' Only today's weekday flag is true; on a Tuesday, for example, only the Tuesday argument
        ' is True.
        _definedRecurrences.Add(RecurrenceSelectionKind.Weekly, Recurrence.Weekly(1, tod.DayOfWeek = DayOfWeek.Sunday, tod.DayOfWeek = DayOfWeek.Monday, tod.DayOfWeek = DayOfWeek.Tuesday, tod.DayOfWeek = DayOfWeek.Wednesday, tod.DayOfWeek = DayOfWeek.Thursday, tod.DayOfWeek = DayOfWeek.Friday, tod.DayOfWeek = DayOfWeek.Saturday))
        _definedRecurrences.Add(RecurrenceSelectionKind.MonthlySpan, Recurrence.Monthly(1, tod.Day))
        ' 1 + (Day - 1) \ 7 is the week ordinal of today's weekday in the month. Day 7 gives 1,
        ' day 15 gives 1 + 14 \ 7 = 3, and day 29 gives 5.
        _definedRecurrences.Add(RecurrenceSelectionKind.MonthlyDayOfWeek, Recurrence.Monthly(1, 1 + (tod.Day - 1) \ 7, tod.DayOfWeek))
        _definedRecurrences.Add(RecurrenceSelectionKind.YearlySpan, Recurrence.Yearly(tod.Month, tod.Day))
        _definedRecurrences.Add(RecurrenceSelectionKind.YearlyDayOfWeek, Recurrence.Yearly(tod.Month, 1 + (tod.Day - 1) \ 7, tod.DayOfWeek))
    End Sub

    ''' <summary>
    ''' When a recurrence already exists, checking rdoRecurringRun leaves it alone, because its
    ''' handler only creates one when none exists.
    ''' </summary>
    Private Sub BurstScheduleEditor_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Schedule IsNot Nothing AndAlso Schedule.Recurrence IsNot Nothing Then
            rdoRecurringRun.IsChecked = True
        Else
            rdoSingleRun.IsChecked = True
        End If
    End Sub

    Public Property Schedule As BurstSchedule
        Get
            Return DirectCast(GetValue(ScheduleProperty), BurstSchedule)
        End Get
        Set(value As BurstSchedule)
            SetValue(ScheduleProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Only the old value is passed on; the instance method reads the new one from Schedule.
    ''' </summary>
    Private Shared Sub OnScheduleChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, BurstScheduleEditor).OnScheduleChanged(DirectCast(e.OldValue, BurstSchedule))
    End Sub

    ''' <summary>
    ''' The old schedule and its recurrence are detached first, so edits to a schedule that is no
    ''' longer shown cannot update these controls.
    ''' </summary>
    Private Sub OnScheduleChanged(oldSchedule As BurstSchedule)
        If oldSchedule IsNot Nothing Then
            If oldSchedule.Recurrence IsNot Nothing Then RemoveHandler oldSchedule.Recurrence.PropertyChanged, AddressOf RecurrencePropertyChanged
            RemoveHandler oldSchedule.PropertyChanged, AddressOf SchedulePropertyChanged
        End If
        If Schedule IsNot Nothing Then
            AddHandler Schedule.PropertyChanged, AddressOf SchedulePropertyChanged
            ' The handler is attached before SelectRecurrenceType runs. A weekday or weekend match
            ' swaps in a new recurrence, and SchedulePropertyChanged must see that swap.
            UpdateLinkTimes()
            SelectRecurrenceType()
            If Schedule.Recurrence IsNot Nothing Then AddHandler Schedule.Recurrence.PropertyChanged, AddressOf RecurrencePropertyChanged
        End If
    End Sub

    Private Sub SchedulePropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If Schedule IsNot Nothing Then
            ' The schedule's recurrence was replaced. The radios are re-selected and the
            ' recurrence handler is moved to the new object; removing before adding keeps this
            ' path from subscribing twice. The old object's handler detaches itself in
            ' RecurrencePropertyChanged.
            If String.Equals(e.PropertyName, NameOf(Schedule.Recurrence), StringComparison.Ordinal) Then
                SelectRecurrenceType()
                If Schedule.Recurrence IsNot Nothing Then
                    RemoveHandler Schedule.Recurrence.PropertyChanged, AddressOf RecurrencePropertyChanged
                    AddHandler Schedule.Recurrence.PropertyChanged, AddressOf RecurrencePropertyChanged
                End If
                UpdateEndSelection()
            ElseIf String.Equals(e.PropertyName, NameOf(Schedule.SendTime), StringComparison.Ordinal) Then
                ' While linked, a new send time is copied to the run time. That raises the RunTime
                ' change, and the checkbox stays checked because the two times are now equal.
                If chkLinkTimes.IsChecked Then
                    Schedule.RunTime = Schedule.SendTime
                Else
                    UpdateLinkTimes()
                End If
            ElseIf String.Equals(e.PropertyName, NameOf(Schedule.RunTime), StringComparison.Ordinal) Then
                UpdateLinkTimes()
            End If
        End If
    End Sub

    Private Sub RecurrencePropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only end-count and end-date changes on the current recurrence affect the controls.
        If Schedule IsNot Nothing AndAlso sender Is Schedule.Recurrence Then
            If String.Equals(e.PropertyName, NameOf(Schedule.Recurrence.EndDate), StringComparison.Ordinal) OrElse String.Equals(e.PropertyName, NameOf(Schedule.Recurrence.MaxOccurrences), StringComparison.Ordinal) Then
                UpdateEndSelection()
            End If
        Else
            ' An event from a recurrence that is no longer the schedule's current one unsubscribes
            ' this handler from it lazily.
            RemoveHandler DirectCast(sender, System.ComponentModel.INotifyPropertyChanged).PropertyChanged, AddressOf RecurrencePropertyChanged
        End If
    End Sub

    Private Sub rdoSingleRun_Checked(sender As Object, e As RoutedEventArgs) Handles rdoSingleRun.Checked
        If Schedule IsNot Nothing Then
            ' Clearing the recurrence raises the Recurrence change, and SchedulePropertyChanged
            ' then refreshes the radios.
            Schedule.Recurrence = Nothing
        End If
    End Sub


    Private Sub rdoRecurringRun_Checked(sender As Object, e As RoutedEventArgs) Handles rdoRecurringRun.Checked
        ' Weekly is the default only when no recurrence exists, so checking this radio on load or
        ' from SelectRecurrenceType keeps the existing pattern.
        If Schedule IsNot Nothing AndAlso Schedule.Recurrence Is Nothing Then
            UpdateRecurrence(RecurrenceSelectionKind.Weekly)
        End If
    End Sub

    Private Sub chkLinkTimes_Checked(sender As Object, e As RoutedEventArgs) Handles chkLinkTimes.Checked
        ' The guard skips the copy when UpdateLinkTimes checked the box because the times were
        ' already equal.
        If Schedule IsNot Nothing AndAlso Not _changingEnd Then
            Try
                _changingEnd = True
                Schedule.RunTime = Schedule.SendTime
            Finally
                _changingEnd = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The checkbox only reflects whether the two times are equal. Unchecking it changes neither
    ''' time.
    ''' </summary>
    Private Sub UpdateLinkTimes()
        If Not _changingEnd Then
            Try
                _changingEnd = True
                chkLinkTimes.IsChecked = Schedule.SendTime = Schedule.RunTime
            Finally
                _changingEnd = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' This maps the schedule's recurrence onto the radio buttons and records it in
    ''' _definedRecurrences under the matching choice. The Finally block lowers the guard even on
    ''' the early returns.
    ''' </summary>
    Private Sub SelectRecurrenceType()
        If Not _changingRecurrence Then
            Dim selection As RecurrenceSelectionKind
            Try
                _changingRecurrence = True
                ' The four kind radios are cleared first, so exactly the one picked below ends up
                ' checked.
                rdoDaily.IsChecked = False
                rdoWeekly.IsChecked = False
                rdoMonthly.IsChecked = False
                rdoYearly.IsChecked = False
                If Schedule.Recurrence Is Nothing Then
                    rdoSingleRun.IsChecked = True
                Else
                    rdoRecurringRun.IsChecked = True
                    Dim k As RecurrenceKind = Schedule.Recurrence.Kind
                    Select Case k
                        Case RecurrenceKind.Daily
                            rdoDaily.IsChecked = True
                            selection = RecurrenceSelectionKind.DailySpan
                        Case RecurrenceKind.Weekly
                            Dim w = DirectCast(Schedule.Recurrence, WeeklyRecurrence)
                            Dim days = w.Monday
                            ' Monday to Friday must share one value, and Saturday and Sunday must
                            ' both differ from it. Monday to Friday true with the weekend false is
                            ' Weekday, and the reverse is Weekend. Monday to Saturday true with
                            ' Sunday false falls through to Weekly.
                            If w.Tuesday = days AndAlso w.Wednesday = days AndAlso w.Thursday = days AndAlso w.Friday = days AndAlso w.Saturday <> days AndAlso w.Sunday <> days Then
                                rdoDaily.IsChecked = True
                                If days Then
                                    rdoWeekday.IsChecked = True
                                    ' This path does not cache the schedule's recurrence. The
                                    ' cached weekday instance replaces it and takes over its
                                    ' start, count and end, while the guard keeps the resulting
                                    ' events from re-entering.
                                    UpdateRecurrence(RecurrenceSelectionKind.Weekday)
                                    Return
                                Else
                                    rdoWeekend.IsChecked = True
                                    UpdateRecurrence(RecurrenceSelectionKind.Weekend)
                                    Return
                                End If
                            Else
                                rdoWeekly.IsChecked = True
                                selection = RecurrenceSelectionKind.Weekly
                            End If
                        Case RecurrenceKind.Monthly
                            rdoMonthly.IsChecked = True
                            ' A Day value selects the day-of-week option; without one, the
                            ' fixed-day option is chosen.
                            If DirectCast(Schedule.Recurrence, MonthlyRecurrence).Day.HasValue Then
                                rdoMonthlyDayOfWeek.IsChecked = True
                                selection = RecurrenceSelectionKind.MonthlyDayOfWeek
                            Else
                                rdoMonthlySpan.IsChecked = True
                                selection = RecurrenceSelectionKind.MonthlySpan
                            End If
                        Case RecurrenceKind.Yearly
                            rdoYearly.IsChecked = True
                            If DirectCast(Schedule.Recurrence, YearlyRecurrence).Day.HasValue Then
                                rdoYearlyDayOfWeek.IsChecked = True
                                selection = RecurrenceSelectionKind.YearlyDayOfWeek
                            Else
                                rdoYearlySpan.IsChecked = True
                                selection = RecurrenceSelectionKind.YearlySpan
                            End If
                    End Select
                    ' Caching the live object means that switching to another kind and back
                    ' restores this exact pattern.
                    _definedRecurrences(selection) = Schedule.Recurrence
                End If
            Finally
                _changingRecurrence = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Start, occurrence count and end date carry over from the current recurrence, so a kind
    ''' switch keeps the user's limits. Without a current recurrence it starts now and has no limit.
    ''' Assigning it raises the schedule's Recurrence change.
    ''' </summary>
    Private Sub UpdateRecurrence(kind As RecurrenceSelectionKind)
        Dim recurrence = _definedRecurrences(kind)
        If Schedule.Recurrence IsNot Nothing Then
            With Schedule.Recurrence
                recurrence.StartDate = .StartDate
                recurrence.MaxOccurrences = .MaxOccurrences
                recurrence.EndDate = .EndDate
            End With
        Else
            recurrence.StartDate = DateTime.Now
            recurrence.MaxOccurrences = 0
            recurrence.EndDate = Nothing
        End If
        Schedule.Recurrence = recurrence
    End Sub


    ''' <summary>
    ''' All four radios share one handler, and the checked sub-option decides the pattern. When only
    ''' rdoDaily is checked and no sub-option is checked, nothing changes.
    ''' </summary>
    Private Sub SelectDaily(sender As Object, e As RoutedEventArgs) Handles rdoDaily.Checked, rdoWeekday.Checked, rdoWeekend.Checked, rdoDailySpan.Checked
        If Not _changingRecurrence Then
            Try
                _changingRecurrence = True
                If rdoDailySpan.IsChecked Then
                    UpdateRecurrence(RecurrenceSelectionKind.DailySpan)
                ElseIf rdoWeekday.IsChecked Then
                    UpdateRecurrence(RecurrenceSelectionKind.Weekday)
                ElseIf rdoWeekend.IsChecked Then
                    UpdateRecurrence(RecurrenceSelectionKind.Weekend)
                End If
            Finally
                _changingRecurrence = False
            End Try
        End If
    End Sub

    Private Sub SelectWeekly(sender As Object, e As RoutedEventArgs) Handles rdoWeekly.Checked
        If Not _changingRecurrence Then
            Try
                _changingRecurrence = True
                UpdateRecurrence(RecurrenceSelectionKind.Weekly)
            Finally
                _changingRecurrence = False
            End Try
        End If
    End Sub

    Private Sub SelectMonthly(sender As Object, e As RoutedEventArgs) Handles rdoMonthly.Checked, rdoMonthlySpan.Checked, rdoMonthlyDayOfWeek.Checked
        If Not _changingRecurrence Then
            Try
                _changingRecurrence = True
                If rdoMonthlySpan.IsChecked Then
                    UpdateRecurrence(RecurrenceSelectionKind.MonthlySpan)
                ElseIf rdoMonthlyDayOfWeek.IsChecked Then
                    UpdateRecurrence(RecurrenceSelectionKind.MonthlyDayOfWeek)
                End If
            Finally
                _changingRecurrence = False
            End Try
        End If
    End Sub

    Private Sub SelectYearly(sender As Object, e As RoutedEventArgs) Handles rdoYearly.Checked, rdoYearlySpan.Checked, rdoYearlyDayOfWeek.Checked
        If Not _changingRecurrence Then
            Try
                _changingRecurrence = True
                If rdoYearlySpan.IsChecked Then
                    UpdateRecurrence(RecurrenceSelectionKind.YearlySpan)
                ElseIf rdoYearlyDayOfWeek.IsChecked Then
                    UpdateRecurrence(RecurrenceSelectionKind.YearlyDayOfWeek)
                End If
            Finally
                _changingRecurrence = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A count takes priority over a date. MaxOccurrences 3 with an EndDate also set selects the
    ''' number option, and 0 with no EndDate selects no end.
    ''' </summary>
    Private Sub UpdateEndSelection()
        If Schedule IsNot Nothing AndAlso Schedule.Recurrence IsNot Nothing Then
            With Schedule.Recurrence
                If Not _changingEnd Then
                    Try
                        _changingEnd = True
                        If .MaxOccurrences > 0 Then
                            rdoEndNumber.IsChecked = True
                        ElseIf .EndDate.HasValue Then
                            rdoEndDate.IsChecked = True
                        Else
                            rdoEndNone.IsChecked = True
                        End If
                    Finally
                        _changingEnd = False
                    End Try
                End If
            End With
        End If
    End Sub

    Private Sub rdoEndNumber_Checked(sender As Object, e As RoutedEventArgs) Handles rdoEndNumber.Checked
        ' Raising the count to 1 makes UpdateEndSelection read the recurrence as count-limited; an
        ' existing positive count is kept.
        If Schedule IsNot Nothing AndAlso Schedule.Recurrence IsNot Nothing AndAlso Schedule.Recurrence.MaxOccurrences < 1 Then
            Schedule.Recurrence.MaxOccurrences = 1
        End If
    End Sub


    Private Sub rdoEndNumber_Unchecked(sender As Object, e As RoutedEventArgs) Handles rdoEndNumber.Unchecked
        If Schedule IsNot Nothing AndAlso Schedule.Recurrence IsNot Nothing Then
            ' Zero means no count limit, which is how UpdateEndSelection tests for it.
            Schedule.Recurrence.MaxOccurrences = 0
        End If
    End Sub

    Private Sub rdoEndDate_Checked(sender As Object, e As RoutedEventArgs) Handles rdoEndDate.Checked
        ' The default end date is the date part of the start. The guard keeps an existing end date
        ' when code checks this radio.
        If Schedule IsNot Nothing AndAlso Schedule.Recurrence IsNot Nothing AndAlso Not _changingEnd Then
            Schedule.Recurrence.EndDate = Schedule.Recurrence.StartDate.Date
        End If
    End Sub

    Private Sub rdoEndDate_Unchecked(sender As Object, e As RoutedEventArgs) Handles rdoEndDate.Unchecked
        If Schedule IsNot Nothing AndAlso Schedule.Recurrence IsNot Nothing Then
            ' Clearing EndDate lets UpdateEndSelection fall back to the count or no-end options.
            Schedule.Recurrence.EndDate = Nothing
        End If
    End Sub

End Class
End Namespace
