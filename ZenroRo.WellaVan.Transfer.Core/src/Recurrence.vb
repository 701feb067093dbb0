Imports System.ComponentModel
Imports System.Runtime.Serialization

''' <summary>
''' Represents a recurrence rule specifying when an associated event should occur.
''' </summary>
<DataContract()> _
<KnownType(GetType(DailyRecurrence))> _
<KnownType(GetType(WeeklyRecurrence))> _
<KnownType(GetType(MonthlyRecurrence))> _
<KnownType(GetType(YearlyRecurrence))> _
Public MustInherit Class Recurrence
    Implements INotifyPropertyChanged

    Private _version As Integer

    Private _startDate As Date
    ''' <summary>
    ''' Gets or sets the date when the event starts repeating.
    ''' </summary>
    ''' <returns></returns>
    <DataMember()> _
    Public Property StartDate() As Date
        Get
            Return _startDate
        End Get
        Set(ByVal value As Date)
            If value <> _startDate Then
                _startDate = value
                OnPropertyChanged("StartDate")
            End If
        End Set
    End Property

    Private _maxOccurrences As Integer
    ''' <summary>
    ''' Gets or sets the number of times the event occurs.
    ''' </summary>
    ''' <returns></returns>
    ''' <exception cref="ArgumentOutOfRangeException"></exception>
    <DataMember()> _
    Public Property MaxOccurrences() As Integer
        Get
            Return _maxOccurrences
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then
                Throw New ArgumentOutOfRangeException("value", "MaxOccurrences cannot be negative.")
            End If
            If value <> _maxOccurrences Then
                _maxOccurrences = value
                OnPropertyChanged("MaxOccurrences")
            End If
        End Set
    End Property

    Private _endDate As Date?
    ''' <summary>
    ''' Gets or sets the date when we should stop occurring this event.
    ''' </summary>
    ''' <returns></returns>
    <DataMember()> _
    Public Property EndDate() As Date?
        Get
            Return _endDate
        End Get
        Set(ByVal value As Date?)
            If Not (value = _endDate).GetValueOrDefault() Then
                _endDate = value
                OnPropertyChanged("EndDate")
            End If
        End Set
    End Property

    Friend Sub New()
        ' Prevent outside inheritance.
    End Sub

    Friend Function Clone() As Recurrence
        Dim copy = Me.CloneDerived()

        copy.StartDate = Me.StartDate
        copy.MaxOccurrences = Me.MaxOccurrences
        copy.EndDate = Me.EndDate

        Return copy
    End Function

    ''' <summary>
    ''' Gets the kind of recurrence this class describes.
    ''' </summary>
    ''' <value></value>
    <IgnoreDataMember()> _
    Public MustOverride ReadOnly Property Kind() As RecurrenceKind

    Protected MustOverride Function CloneDerived() As Recurrence

    ''' <summary>
    ''' Calculates the next occurrence after the specified date.
    ''' </summary>
    ''' <param name="date"></param>
    ''' <returns></returns>
    Public MustOverride Function NextOccurrenceAfter(ByVal [date] As Date) As Date

    ''' <summary>
    ''' Implements a lazy-loaded collection of occurrence past the start date, until max occurrences or
    ''' end date is reached.
    ''' </summary>
    ''' <returns></returns>
    Public Function Occurrences() As IEnumerable(Of Date)
        Return New FutureOccurrencesEnumerable(Me)
    End Function

    Private NotInheritable Class FutureOccurrencesEnumerable
        Implements IEnumerable(Of Date)

        Private ReadOnly _owner As Recurrence

        Public Sub New(ByVal owner As Recurrence)
            Me._owner = owner
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Date) Implements IEnumerable(Of Date).GetEnumerator
            Return New FutureOccurrencesEnumerator(_owner)
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Private NotInheritable Class FutureOccurrencesEnumerator
            Implements IEnumerator(Of Date)

            Private ReadOnly _recurrence As Recurrence
            Private ReadOnly _initialVersion As Integer
            Private _hasMovedFirst As Boolean
            Private _count As Integer
            Private _current As Date = Date.MinValue

            Public Sub New(ByVal recurrence As Recurrence)
                Me._recurrence = recurrence
                Me._initialVersion = recurrence._version
            End Sub

            Public Sub Dispose() Implements IEnumerator(Of Date).Dispose
                ' Nothing to do here.
            End Sub

            Public ReadOnly Property Current() As Date Implements IEnumerator(Of Date).Current
                Get
                    Return Me._current
                End Get
            End Property

            Private ReadOnly Property Current1() As Object Implements IEnumerator.Current
                Get
                    Return Me.Current
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                If Me._recurrence._version <> Me._initialVersion Then
                    Throw New InvalidOperationException("The recurrance was modified; enumeration operation may not execute.")
                End If

                If Me._recurrence.MaxOccurrences > 0 AndAlso Me._count >= Me._recurrence.MaxOccurrences Then
                    Return False
                End If

                If Me._recurrence.EndDate.HasValue AndAlso Me._current >= Me._recurrence.EndDate.Value Then
                    Return False
                End If

                Me._count += 1

                If Not Me._hasMovedFirst Then
                    Me._current = Me._recurrence.StartDate
                    Me._hasMovedFirst = True
                    Return True
                End If

                Me._current = Me._recurrence.NextOccurrenceAfter(Me._current)

                Return (Not Me._recurrence.EndDate.HasValue OrElse Me._current < Me._recurrence.EndDate.Value)
            End Function

            Public Sub Reset() Implements IEnumerator.Reset
                Me._current = Date.MinValue
                Me._hasMovedFirst = False
                Me._count = 0
            End Sub

        End Class

    End Class

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        If _version = Int32.MaxValue Then
            _version = Int32.MinValue
        Else
            _version += 1
        End If

        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Creates a Recurrence object specifying a repetition pattern of days.
    ''' </summary>
    ''' <param name="span">The number of days to repeat after, must be 1 or more.</param>
    ''' <returns></returns>
    ''' <remarks>This creates a pattern represening every day, every 2 days, ... every x days.</remarks>
    ''' <exception cref="ArgumentOutOfRangeException"></exception>
    Public Shared Function Daily(ByVal span As Integer) As Recurrence
        If span < 1 Then
            Throw New ArgumentOutOfRangeException("span", "Span must be at least 1.")
        End If

        Return New DailyRecurrence(span)
    End Function

    ''' <summary>
    ''' Creates a Recurrence object specifying a repetition pattern of weeks.
    ''' </summary>
    ''' <param name="span">The number of weeks to repeat after, must be 1 or more.</param>
    ''' <param name="sunday"></param>
    ''' <param name="monday"></param>
    ''' <param name="tuesday"></param>
    ''' <param name="wednesday"></param>
    ''' <param name="thursday"></param>
    ''' <param name="friday"></param>
    ''' <param name="saturday"></param>
    ''' <returns></returns>
    ''' <remarks>This creates a patten representing every week, every 2 weeks, ... every x weeks.</remarks>
    ''' <exception cref="ArgumentOutOfRangeException"></exception>
    Public Shared Function Weekly(ByVal span As Integer,
        ByVal sunday As Boolean, ByVal monday As Boolean, ByVal tuesday As Boolean, ByVal wednesday As Boolean,
        ByVal thursday As Boolean, ByVal friday As Boolean, ByVal saturday As Boolean) As Recurrence
        If span < 1 Then
            Throw New ArgumentOutOfRangeException("span", "Span must be at least 1.")
        End If

        Return New WeeklyRecurrence(span) With {.Sunday = sunday, .Monday = monday, .Tuesday = tuesday, .Wednesday = wednesday, .Thursday = thursday, .Friday = friday, .Saturday = saturday}
    End Function

    ''' <summary>
    ''' Creates a Recurrence object specifying a pattern of week-days.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>This is a key pattern convienance routine equivalent to Weekly(1, False, True, True, True, True, True, False).</remarks>
    Public Shared Function Weekdays() As Recurrence
        Return Weekly(1, False, True, True, True, True, True, False)
    End Function

    ''' <summary>
    ''' Creates a Recurrence object specifying a pattern of weekends.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>This is a key pattern convienance routine equivalent to Weekly(1, True, False, False, False, False, False, True).</remarks>
    Public Shared Function Weekends() As Recurrence
        Return Weekly(1, True, False, False, False, False, False, True)
    End Function

    ''' <summary>
    ''' Creates a Recurrence object specifying a reoccurance pattern of days of the month.
    ''' </summary>
    ''' <param name="span">The number of months to repeat after, must be 1 or more.</param>
    ''' <param name="dayOfMonth">The day of the month from 1 to 31 to reccur on.</param>
    ''' <returns></returns>
    ''' <remarks>This creates a pattern of the day of every month, every 2 months, ... every x months.</remarks>
    ''' <exception cref="ArgumentOutOfRangeException"></exception>
    Public Shared Function Monthly(ByVal span As Integer, ByVal dayOfMonth As Integer) As Recurrence
        If span < 1 Then
            Throw New ArgumentOutOfRangeException("span", "Span must be at least 1.")
        End If
        If dayOfMonth < 1 OrElse dayOfMonth > 31 Then
            Throw New ArgumentOutOfRangeException("dayOfMonth", "Day of month must be from 1 to 31.")
        End If

        Return New MonthlyRecurrence(span) With {.Number = dayOfMonth, .Day = Nothing}
    End Function

    ''' <summary>
    ''' Creates a Recurrence object specifying a reoccurance pattern of a day of a given week of the month.
    ''' </summary>
    ''' <param name="span">The number of months to repeat after, must be 1 or more.</param>
    ''' <param name="weekNumber">The week number within the month, where 1 is the first week.</param>
    ''' <param name="day"></param>
    ''' <returns></returns>
    ''' <remarks>This creates a pattern of the week number and day of every month, every 2 months, ... every x months.</remarks>
    ''' <exception cref="ArgumentOutOfRangeException"></exception>
    Public Shared Function Monthly(ByVal span As Integer, ByVal weekNumber As Integer, ByVal day As DayOfWeek) As Recurrence
        If span < 1 Then
            Throw New ArgumentOutOfRangeException("span", "Span must be at least 1.")
        End If
        If weekNumber < 1 OrElse weekNumber > 5 Then
            Throw New ArgumentOutOfRangeException("weekNumber", "Week number must be from 1 to 5.")
        End If

        Return New MonthlyRecurrence(span) With {.Number = weekNumber, .Day = day}
    End Function

    ''' <summary>
    ''' Creates a Recurrence object specifying a reoccurance pattern of the month of a given year.
    ''' </summary>
    ''' <param name="month">The month of the year, from 1 to 12.</param>
    ''' <param name="day"></param>
    ''' <returns></returns>
    ''' <remarks>This creates a pattern of the month and date, every year.</remarks>
    ''' <exception cref="ArgumentOutOfRangeException"></exception>
    Public Shared Function Yearly(ByVal month As Integer, ByVal day As Integer) As Recurrence
        If month < 1 OrElse month > 12 Then
            Throw New ArgumentOutOfRangeException("month", "Month must be from 1 to 12.")
        End If
        If month = 2 Then
            If day < 1 OrElse day > 29 Then
                Throw New ArgumentOutOfRangeException("day", "Invalid day for the selected month.")
            End If
        Else
            If day < 1 OrElse day > Date.DaysInMonth(Date.Now.Year, month) Then
                Throw New ArgumentOutOfRangeException("day", "Invalid day for the selected month.")
            End If
        End If

        Return New YearlyRecurrence(month) With {.Number = day, .Day = Nothing}
    End Function

    ''' <summary>
    ''' Creates a Recurrence object specifying a reoccurance pattern of a day of the month of a given year.
    ''' </summary>
    ''' <param name="month">The month of the year, from 1 to 12.</param>
    ''' <param name="weekNumber">The week number within the month, where 1 is the first week.</param>
    ''' <param name="day"></param>
    ''' <returns></returns>
    ''' <remarks>This creates a pattern of the month, week number, and day, every year.</remarks>
    ''' <exception cref="ArgumentOutOfRangeException"></exception>
    Public Shared Function Yearly(ByVal month As Integer, ByVal weekNumber As Integer, ByVal day As DayOfWeek) As Recurrence
        If month < 1 OrElse month > 12 Then
            Throw New ArgumentOutOfRangeException("month", "Month must be from 1 to 12.")
        End If
        If weekNumber < 1 OrElse weekNumber > 5 Then
            Throw New ArgumentOutOfRangeException("weekNumber", "Week number must be from 1 to 5.")
        End If

        Return New YearlyRecurrence(month) With {.Number = weekNumber, .Day = day}
    End Function

End Class

''' <summary>
''' Represents an recurrence that occurs every d days.
''' </summary>
<DataContract()> _
Public NotInheritable Class DailyRecurrence
    Inherits Recurrence
    Private _span As Integer

    Friend Sub New(ByVal span As Integer)
        If span < 1 Then
            Throw New ArgumentOutOfRangeException("span", "Span must be positive.")
        End If

        Me._span = span
    End Sub

    ''' <summary>
    ''' Gets or sets the number of days to wait before a new occurrence.
    ''' </summary>
    ''' <value></value>
    <DataMember()> _
    Public Property Span() As Integer
        Get
            Return Me._span
        End Get
        Set(ByVal value As Integer)
            If value < 1 Then
                Throw New ArgumentOutOfRangeException("value", "Span must be positive.")
            End If
            If value <> _span Then
                _span = value
                Me.OnPropertyChanged("Span")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets the type of the pattern, Daily in this case.
    ''' </summary>
    ''' <value></value>
    Public Overrides ReadOnly Property Kind() As RecurrenceKind
        Get
            Return RecurrenceKind.Daily
        End Get
    End Property

    ''' <summary>
    ''' Calculates the next occurrence after the specified date.
    ''' </summary>
    ''' <param name="date"></param>
    ''' <returns></returns>
    ''' <remarks>Note: Time component of the date is retained.</remarks>
    Public Overrides Function NextOccurrenceAfter(ByVal [date] As Date) As Date
        Return [date].AddDays(Me.Span)
    End Function

    Protected Overrides Function CloneDerived() As Recurrence
        Return New DailyRecurrence(Me._span)
    End Function

End Class

''' <summary>
''' Represents an recurrence that occurs every n or nth m months.
''' </summary>
<DataContract()> _
Public NotInheritable Class MonthlyRecurrence
    Inherits Recurrence

    Private _span As Integer

    Friend Sub New(ByVal span As Integer)
        If span < 1 Then
            Throw New ArgumentOutOfRangeException("span", "Span must be positive.")
        End If

        Me._span = span
    End Sub

    ''' <summary>
    ''' Gets or sets the number of months to wait before a new occurrence.
    ''' </summary>
    ''' <value></value>
    <DataMember()> _
    Public Property Span() As Integer
        Get
            Return Me._span
        End Get
        Set(ByVal value As Integer)
            If value < 1 Then
                Throw New ArgumentOutOfRangeException("value", "Span must be positive.")
            End If
            If value <> _span Then
                _span = value
                Me.OnPropertyChanged("Span")
            End If
        End Set
    End Property

    Private _number As Integer

    ''' <summary>
    ''' Gets or sets the day of the month this will occur on (if Day is not specified), or the week of the month to occur during (if Day is specified).
    ''' </summary>
    ''' <value></value>
    <DataMember()> _
    Public Property Number() As Integer
        Get
            Return Me._number
        End Get
        Set(ByVal value As Integer)
            If value <> _number Then
                _number = value
                Me.OnPropertyChanged("Number")
            End If
        End Set
    End Property

    Private _day As DayOfWeek?
    ''' <summary>
    ''' Gets or sets the day of the week this will occur on.
    ''' </summary>
    ''' <value>Null for a physical date; otherwise, the day of the week to occur on.</value>
    <DataMember()> _
    Public Property Day() As DayOfWeek?
        Get
            Return Me._day
        End Get
        Set(ByVal value As DayOfWeek?)
            If Not (value = _day).GetValueOrDefault() Then
                _day = value
                Me.OnPropertyChanged("Day")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Gets the type of the pattern, Monthly in this case.
    ''' </summary>
    ''' <value></value>
    Public Overrides ReadOnly Property Kind() As RecurrenceKind
        Get
            Return RecurrenceKind.Monthly
        End Get
    End Property

    ''' <summary>
    ''' Calculates the next occurrence after the specified date.
    ''' </summary>
    ''' <param name="date"></param>
    ''' <returns></returns>
    ''' <remarks>Note: Time component of the date is retained if applicable.</remarks>
    Public Overrides Function NextOccurrenceAfter(ByVal [date] As Date) As Date
        If Me.Day Is Nothing Then
            Dim target = [date].AddMonths(Me.Span)
            Return target.AddDays(Math.Min(Me.Number, Date.DaysInMonth(target.Year, target.Month)) - target.Day)
        Else
            ' Day of month increases by one week each iteration, depending on the first day requested.

            [date] = [date].AddMonths(Me.Span)
            Dim [next] As New Date([date].Year, [date].Month, 1, [date].Hour, [date].Minute, [date].Second)

            While [next].DayOfWeek <> Me.Day.Value
                [next] = [next].AddDays(1)
            End While

            While ((([next]).Day - 1) \ 7) < Me.Number - 1 AndAlso [next].AddDays(7).Month = [next].Month
                [next] = [next].AddDays(7)
            End While

            Return [next]
        End If
    End Function

    Protected Overrides Function CloneDerived() As Recurrence
        Return New MonthlyRecurrence(Me._span) With {._number = Me._number, ._day = Me._day}
    End Function

End Class

''' <summary>
''' Allows execution of processing against a recurrence rule.
''' </summary>
''' <typeparam name="T"></typeparam>
Public MustInherit Class RecurrenceVisitor(Of T)

    Protected Sub New()
        ' Prevent outside inheritance.
    End Sub

    Protected MustOverride Function Visit(ByVal recurrence As DailyRecurrence) As T

    Protected MustOverride Function Visit(ByVal recurrence As WeeklyRecurrence) As T

    Protected MustOverride Function Visit(ByVal recurrence As MonthlyRecurrence) As T

    Protected MustOverride Function Visit(ByVal recurrence As YearlyRecurrence) As T

    Public Function Visit(ByVal recurrence As Recurrence) As T
        If recurrence Is Nothing Then
            Throw New ArgumentNullException("recurrence")
        End If

        Dim dr = TryCast(recurrence, DailyRecurrence)
        If dr IsNot Nothing Then
            Return Me.Visit(dr)
        End If

        Dim wr = TryCast(recurrence, WeeklyRecurrence)
        If wr IsNot Nothing Then
            Return Me.Visit(wr)
        End If

        Dim mr = TryCast(recurrence, MonthlyRecurrence)
        If mr IsNot Nothing Then
            Return Me.Visit(mr)
        End If

        Return Me.Visit(DirectCast(recurrence, YearlyRecurrence))
    End Function

End Class

''' <summary>
''' Represents an recurrence that occurs at week intervals, recurring on days of the week.
''' </summary>
<DataContract()> _
Public NotInheritable Class WeeklyRecurrence
    Inherits Recurrence

    Private _span As Integer

    Friend Sub New(ByVal span As Integer)
        If span < 1 Then
            Throw New ArgumentOutOfRangeException("span", "Span must be positive.")
        End If

        Me._span = span
    End Sub

    ''' <summary>
    ''' Gets or sets the number of weeks to wait before a new occurrence.
    ''' </summary>
    ''' <value></value>
    <DataMember()> _
    Public Property Span() As Integer
        Get
            Return Me._span
        End Get
        Set(ByVal value As Integer)
            If value < 1 Then
                Throw New ArgumentOutOfRangeException("value", "Span must be positive.")
            End If
            If value <> _span Then
                _span = value
                Me.OnPropertyChanged("Span")
            End If
        End Set
    End Property

    Private _sunday As Boolean
    ''' <summary>
    ''' Gets or sets whether occurrences are considered on Sunday.
    ''' </summary>
    ''' <value></value>
    <DataMember()> _
    Public Property Sunday() As Boolean
        Get
            Return Me._sunday
        End Get
        Set(ByVal value As Boolean)
            If value <> _sunday Then
                _sunday = value
                Me.OnPropertyChanged("Sunday")
            End If
        End Set
    End Property

    Private _monday As Boolean
    ''' <summary>
    ''' Gets or sets whether occurrences are considered on Monday.
    ''' </summary>
    ''' <value></value>
    <DataMember()> _
    Public Property Monday() As Boolean
        Get
            Return Me._monday
        End Get
        Set(ByVal value As Boolean)
            If value <> _monday Then
                _monday = value
                Me.OnPropertyChanged("Monday")
            End If
        End Set
    End Property

    Private _tuesday As Boolean
    ''' <summary>
    ''' Gets or sets whether occurrences are considered on Tuesday.
    ''' </summary>
    ''' <value></value>
    <DataMember()> _
    Public Property Tuesday() As Boolean
        Get
            Return Me._tuesday
        End Get
        Set(ByVal value As Boolean)
            If value <> _tuesday Then
                _tuesday = value
                Me.OnPropertyChanged("Tuesday")
            End If
        End Set
    End Property

    Private _wednesday As Boolean
    ''' <summary>
    ''' Gets or sets whether occurrences are considered on Wednesday.
    ''' </summary>
    ''' <value></value>
    <DataMember()> _
    Public Property Wednesday() As Boolean
        Get
            Return Me._wednesday
        End Get
        Set(ByVal value As Boolean)
            If value <> _wednesday Then
                _wednesday = value
                Me.OnPropertyChanged("Wednesday")
            End If
        End Set
    End Property

    Private _thursday As Boolean
    ''' <summary>
    ''' Gets or sets whether occurrences are considered on Thursday.
    ''' </summary>
    ''' <value></value>
    <DataMember()> _
    Public Property Thursday() As Boolean
        Get
            Return Me._thursday
        End Get
        Set(ByVal value As Boolean)
            If value <> _thursday Then
                _thursday = value
                Me.OnPropertyChanged("Thursday")
            End If
        End Set
    End Property

    Private _friday As Boolean
    ''' <summary>
    ''' Gets or sets whether occurrences are considered on Friday.
    ''' </summary>
    ''' <value></value>
    <DataMember()> _
    Public Property Friday() As Boolean
        Get
            Return Me._friday
        End Get
        Set(ByVal value As Boolean)
            If value <> _friday Then
                _friday = value
                Me.OnPropertyChanged("Friday")
            End If
        End Set
    End Property

    Private _saturday As Boolean
    ''' <summary>
    ''' Gets or sets whether occurrences are considered on Saturday.
    ''' </summary>
    ''' <value></value>
    <DataMember()> _
    Public Property Saturday() As Boolean
        Get
            Return Me._saturday
        End Get
        Set(ByVal value As Boolean)
            If value <> _saturday Then
                _saturday = value
                Me.OnPropertyChanged("Saturday")
            End If
        End Set
    End Property

    Friend Function AnyDaySelected() As Boolean
        Return Me._sunday OrElse Me._monday OrElse Me._tuesday OrElse Me._wednesday OrElse Me._thursday OrElse Me._friday OrElse Me._saturday
    End Function

    ''' <summary>
    ''' Gets the type of the pattern, Weekly in this case.
    ''' </summary>
    ''' <value></value>
    Public Overrides ReadOnly Property Kind() As RecurrenceKind
        Get
            Return RecurrenceKind.Weekly
        End Get
    End Property

    ''' <summary>
    ''' Calculates the next occurrence after the specified date.
    ''' </summary>
    ''' <param name="date"></param>
    ''' <returns></returns>
    ''' <remarks>Note: Time component of the date is retained.</remarks>
    Public Overrides Function NextOccurrenceAfter(ByVal [date] As Date) As Date
        ' NOTE: This takes the next selected day, skipping span - 1 weeks at each new week.

        If Not Me.AnyDaySelected() Then
            Throw New InvalidOperationException("No days are selected for this recurrence.")
        End If

        Do
            [date] = [date].AddDays(1)
            If [date].DayOfWeek = DayOfWeek.Sunday Then
                [date] = [date].AddDays(7 * (Me.Span - 1))
            End If
            Select Case [date].DayOfWeek
                Case DayOfWeek.Sunday
                    If Me.Sunday Then
                        Return [date]
                    End If
                Case DayOfWeek.Monday
                    If Me.Monday Then
                        Return [date]
                    End If
                Case DayOfWeek.Tuesday
                    If Me.Tuesday Then
                        Return [date]
                    End If
                Case DayOfWeek.Wednesday
                    If Me.Wednesday Then
                        Return [date]
                    End If
                Case DayOfWeek.Thursday
                    If Me.Thursday Then
                        Return [date]
                    End If
                Case DayOfWeek.Friday
                    If Me.Friday Then
                        Return [date]
                    End If
                Case DayOfWeek.Saturday
                    If Me.Saturday Then
                        Return [date]
                    End If
            End Select
        Loop While Me.AnyDaySelected()

        Return DateTime.MaxValue ' This should never happen... If it does, adding a day will throw.
    End Function

    Protected Overrides Function CloneDerived() As Recurrence
        Return Recurrence.Weekly(Me._span, Me._sunday, Me._monday, Me._tuesday, Me._wednesday, Me._thursday, Me._friday, Me._saturday)
    End Function

End Class

''' <summary>
''' Represents an recurrence that occurs every y years.
''' </summary>
<DataContract()> _
Public NotInheritable Class YearlyRecurrence
    Inherits Recurrence

    Private _month As Integer

    Friend Sub New(ByVal month As Integer)
        If month < 1 OrElse month > 12 Then
            Throw New ArgumentOutOfRangeException("month", "Invalid month number.")
        End If

        Me._month = month
    End Sub

    ''' <summary>
    ''' The month of the recurance.
    ''' </summary>
    ''' <remarks>From 1 to 12.</remarks>
    <DataMember()> _
    Public Property Month() As Integer
        Get
            Return Me._month
        End Get
        Set(ByVal value As Integer)
            If value < 1 OrElse value > 12 Then
                Throw New ArgumentOutOfRangeException("value", "Invalid month number.")
            End If
            If value <> _month Then
                _month = value
                Me.OnPropertyChanged("Month")
            End If
        End Set
    End Property

    Private _number As Integer

    ''' <summary>
    ''' Gets or sets the day of the year this will occur on (if Day is not specified), or the week of the month to occur during (if Day is specified).
    ''' </summary>
    ''' <value></value>
    <DataMember()> _
    Public Property Number() As Integer
        Get
            Return Me._number
        End Get
        Set(ByVal value As Integer)
            If value <> _number Then
                _number = value
                Me.OnPropertyChanged("Number")
            End If
        End Set
    End Property

    Private _day As DayOfWeek?
    ''' <summary>
    ''' Gets or sets the day of the week this will occur on.
    ''' </summary>
    ''' <value>Null for a physical date; otherwise, the day of the week to occur on.</value>
    <DataMember()> _
    Public Property Day() As DayOfWeek?
        Get
            Return Me._day
        End Get
        Set(ByVal value As DayOfWeek?)
            If Not (value = _day).GetValueOrDefault() Then
                _day = value
                Me.OnPropertyChanged("Day")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets the type of the pattern, Yearly in this case.
    ''' </summary>
    ''' <value></value>
    Public Overrides ReadOnly Property Kind() As RecurrenceKind
        Get
            Return RecurrenceKind.Yearly
        End Get
    End Property

    ''' <summary>
    ''' Calculates the next occurrence after the specified date.
    ''' </summary>
    ''' <param name="date"></param>
    ''' <returns></returns>
    ''' <remarks>Note: Time component of the date is retained if applicable.</remarks>
    Public Overrides Function NextOccurrenceAfter(ByVal [date] As Date) As Date
        If Me.Day Is Nothing Then
            Return [date].AddYears(1)
        Else
            ' Increments by year.

            [date] = [date].AddYears(1)
            Dim [next] As New Date([date].Year, Me.Month, 1, [date].Hour, [date].Minute, [date].Second)

            While [next].DayOfWeek <> Me.Day.Value
                [next] = [next].AddDays(1)
            End While

            While ((([next]).Day - 1) \ 7) < Me.Number - 1 AndAlso [next].AddDays(7).Month = [next].Month
                [next] = [next].AddDays(7)
            End While

            Return [next]
        End If
    End Function

    Protected Overrides Function CloneDerived() As Recurrence
        Return New YearlyRecurrence(Me._month) With { ._number = Me._number, ._day = Me._day}
    End Function

End Class
