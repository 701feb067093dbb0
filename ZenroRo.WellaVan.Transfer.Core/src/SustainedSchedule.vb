Imports ZenroRo.Common
Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization

''' <summary>Represents a schedule for a sustained <see cref="Task"/>.</summary>
''' <remarks>Current implementation ignores "end before start" configurations, also "beyond week" DateTimes for inactive periods are ignored.</remarks>
<DataContract()> _
Public NotInheritable Class SustainedSchedule
    Inherits Schedule

    ''' <summary>
    ''' Starts with seven one-day ranges, from Sunday 00:00 to the end of Saturday. A new
    ''' schedule is therefore active all week until its periods are replaced.
    ''' </summary>
    Public Sub New(ignoreUpdateFrequency As Boolean)
        MyBase.New()

        Me._ignoreUpdateFrequency = ignoreUpdateFrequency

        Me._activePeriods.Add(New Range(Of TimeOfWeek)( _
            New TimeOfWeek(DayOfWeek.Sunday, TimeSpan.Zero), _
            New TimeOfWeek(DayOfWeek.Monday, TimeSpan.Zero)))

        Me._activePeriods.Add(New Range(Of TimeOfWeek)( _
            New TimeOfWeek(DayOfWeek.Monday, TimeSpan.Zero), _
            New TimeOfWeek(DayOfWeek.Tuesday, TimeSpan.Zero)))

        Me._activePeriods.Add(New Range(Of TimeOfWeek)( _
            New TimeOfWeek(DayOfWeek.Tuesday, TimeSpan.Zero), _
            New TimeOfWeek(DayOfWeek.Wednesday, TimeSpan.Zero)))

        Me._activePeriods.Add(New Range(Of TimeOfWeek)( _
            New TimeOfWeek(DayOfWeek.Wednesday, TimeSpan.Zero), _
            New TimeOfWeek(DayOfWeek.Thursday, TimeSpan.Zero)))

        Me._activePeriods.Add(New Range(Of TimeOfWeek)( _
            New TimeOfWeek(DayOfWeek.Thursday, TimeSpan.Zero), _
            New TimeOfWeek(DayOfWeek.Friday, TimeSpan.Zero)))

        Me._activePeriods.Add(New Range(Of TimeOfWeek)( _
            New TimeOfWeek(DayOfWeek.Friday, TimeSpan.Zero), _
            New TimeOfWeek(DayOfWeek.Saturday, TimeSpan.Zero)))

        ' The last range ends at Saturday plus one day, not at Sunday 00:00. DayOfWeek numbers
        ' Sunday as 0, so a Sunday end would sit at the very start of the week, before this
        ' range begins.
        Me._activePeriods.Add(New Range(Of TimeOfWeek)( _
            New TimeOfWeek(DayOfWeek.Saturday, TimeSpan.Zero), _
            New TimeOfWeek(DayOfWeek.Saturday, TimeSpan.FromDays(1))))
    End Sub
    Private _ignoreUpdateFrequency As Boolean
    ''' <summary>Gets a <see cref="Boolean"/> value indicating whether the update frequency (the interval at which tasks run on the server) should be ignored and the content updated at a frequency designated by the client.</summary>
    <DataMember()> _
    Public Property IgnoreUpdateFrequency() As Boolean
        Get
            Return Me._ignoreUpdateFrequency
        End Get
        Private Set(ByVal value As Boolean)
            Me._ignoreUpdateFrequency = value
        End Set
    End Property
    ''' <summary>
    ''' Five minutes by default. MoveNextActive adds this step to the last returned time to get
    ''' the next candidate.
    ''' </summary>
    Private _displayUpdateFrequency As TimeSpan = TimeSpan.FromMinutes(5)
    ''' <summary>Gets or sets the interval at which content is updated on the display.</summary>
    <DataMember()> _
    Public Property DisplayUpdateFrequency() As TimeSpan
        Get
            Return Me._displayUpdateFrequency
        End Get
        Set(ByVal value As TimeSpan)
            ' Setting an equal value raises no PropertyChanged.
            If value <> Me._displayUpdateFrequency Then
                Me._displayUpdateFrequency = value
                OnPropertyChanged("DisplayUpdateFrequency")
            End If
        End Set
    End Property
    Private _activePeriods As New ObservableCollection(Of Range(Of TimeOfWeek))
    ''' <summary>Gets a collection of <see cref="Range(Of TimeOfWeek)"/> representing the active periods within TimeOfWeek.</summary>
    <DataMember()> _
    Public Property ActivePeriods() As ObservableCollection(Of Range(Of TimeOfWeek))
        Get
            Return Me._activePeriods
        End Get
        Private Set(ByVal value As ObservableCollection(Of Range(Of TimeOfWeek)))
            ' Nothing is rejected because IsActive and the run-time enumerator read this
            ' collection without checks.
            If value Is Nothing Then Throw New ArgumentNullException("value")
            If value IsNot Me._activePeriods Then
                Me._activePeriods = value
                OnPropertyChanged("ActivePeriods")
            End If
        End Set
    End Property
    Private _inactivePeriods As New ObservableCollection(Of Range(Of Date))
    ''' <summary>Gets a <see cref="ObservableCollection(Of T)"/> in which each <see cref="Range(Of Date)"/> represents a period of inactivity that takes precedence over activity periods.</summary>
    <DataMember()> _
    Public Property InactivePeriods() As ObservableCollection(Of Range(Of Date))
        Get
            Return Me._inactivePeriods
        End Get
        Private Set(ByVal value As ObservableCollection(Of Range(Of Date)))
            If value Is Nothing Then Throw New ArgumentNullException("value")
            If value IsNot Me._inactivePeriods Then
                Me._inactivePeriods = value
                OnPropertyChanged("InactivePeriods")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Gets a <see cref="Boolean"/> value indicating whether an item covered by this schedule should currently be active.
    ''' </summary>
    ''' <remarks>
    ''' As InactivePeriods supercede ActivePeriods, a <see cref="SustainedSchedule"/> for which IsActive returns True will not necessarily be active during its next iteration.
    ''' </remarks>
    Public ReadOnly Property IsActive() As Boolean
        Get
            ' Inactive periods win over active ones. DateTime.Now is read again in each test,
            ' so right at a boundary the two tests may see slightly different instants.
            Return Me._activePeriods.Any(Function(p) p.Contains(DateTime.Now)) AndAlso _
                Not Me._inactivePeriods.Any(Function(p) p.Contains(DateTime.Now))
        End Get
    End Property
    ''' <summary>Returns an <see cref="IEnumerable(Of Date)"/> presenting the run times of this schedule.</summary>
    ''' <remarkks>The enumeration returned by this system is completely finite and it takes into account periods of inactivity.</remarkks>
    Public Overrides Function RunTimes() As System.Collections.Generic.IEnumerable(Of Date)
        ' Each call returns a new lazy sequence. Each enumerator starts from DateTime.Now at
        ' the moment GetEnumerator is called, not when RunTimes is called, and it reads the
        ' live period collections.
        Return New PeriodOcurrencesEnumerable(Me)
    End Function

    ''' <summary>Returns a deep clone of this <see cref="Schedule"/>.</summary>
    Public Overrides Function Clone() As Schedule
        ' The constructor adds the seven default day ranges, so both lists are cleared before
        ' the source periods are copied in. The range items themselves are added as they are.
        Dim result As New SustainedSchedule(Me._ignoreUpdateFrequency)
        result.ActivePeriods.Clear()
        result.InactivePeriods.Clear()

        result.DisplayUpdateFrequency = Me.DisplayUpdateFrequency

        For Each ap In Me.ActivePeriods
            result.ActivePeriods.Add(ap)
        Next

        For Each ip In Me.InactivePeriods
            result.InactivePeriods.Add(ip)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Lazy sequence over the owner's periods. Nothing is computed until an enumerator is
    ''' moved.
    ''' </summary>
    Private NotInheritable Class PeriodOcurrencesEnumerable
        Implements IEnumerable(Of Date)

        Public Sub New(ByVal owner As SustainedSchedule)
            Me._owner = owner
        End Sub
        Private ReadOnly _owner As SustainedSchedule
        ''' <summary>Returns an enumerator that iterates through the collection.</summary>
        Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Date) Implements System.Collections.Generic.IEnumerable(Of Date).GetEnumerator
            Return New PeriodOcurrencesEnumerator(Me)
        End Function
        Private NotInheritable Class PeriodOcurrencesEnumerator
            Implements IEnumerator(Of Date)
            Public Sub New(ByVal owner As PeriodOcurrencesEnumerable)
                Me._owner = owner
                ' The inactive enumerator only moves forward. Inactive periods are therefore
                ' expected in ascending order, matching the ascending run times.
                Me._inactive = owner._owner.InactivePeriods.GetEnumerator()
                ' True when there are no inactive periods, which turns off all inactive
                ' filtering.
                Me._afterAllInactive = Not Me._inactive.MoveNext()
                ' The first candidate is this instant plus DisplayUpdateFrequency.
                Me._current = DateTime.Now
            End Sub
            Private ReadOnly _owner As PeriodOcurrencesEnumerable
            ''' <summary>
            ''' Both period enumerators stay open across MoveNext calls. Adding or removing
            ''' periods during enumeration makes the next MoveNext throw
            ''' InvalidOperationException.
            ''' </summary>
            Private ReadOnly _inactive As IEnumerator(Of Range(Of DateTime))
            Private _afterAllInactive As Boolean
            Private _active As IEnumerator(Of Range(Of TimeOfWeek))
            Private _current As DateTime
            Public Sub Dispose() Implements IDisposable.Dispose
                If Me._inactive IsNot Nothing Then Me._inactive.Dispose()
                If Me._active IsNot Nothing Then Me._active.Dispose()
            End Sub
            Public ReadOnly Property Current() As Date Implements System.Collections.Generic.IEnumerator(Of Date).Current
                Get
                    Return Me._current
                End Get
            End Property
            ''' <summary>
            ''' The non-generic Current boxes the same Date.
            ''' </summary>
            Private ReadOnly Property Current1() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return Me.Current
                End Get
            End Property
            ''' <summary>
            ''' Returns False only when MoveNextActive finds no active period.
            ''' </summary>
            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                Dim value As DateTime?
                Do
                    value = Me.MoveNextActive()
                    If Not value.HasValue Then Return False
                    ' Skipped points advance the search too, else the same point comes back.
                    Me._current = value.Value

                    ' If the point is covered by the current inactive period, move to the next point.
                    If Not Me._afterAllInactive AndAlso Me._inactive.Current.Contains(value.Value) Then Continue Do

                    ' While the point is after the current inactive period, move to the next inactive period.
                    Do While Not Me._afterAllInactive AndAlso Me._inactive.Current.End.CompareTo(value.Value) < 0
                        Me._afterAllInactive = Not Me._inactive.MoveNext()
                    Loop

                    ' If the current inactive period covers the point, the point is not active and we move to the next point.
                Loop Until Me._afterAllInactive OrElse Not Me._inactive.Current.Contains(value.Value)

                ' The next search starts from the returned time.
                Return True
            End Function
            ''' <summary>
            ''' Finds the next time after _current that lies in an active period. Example: with
            ''' _current at Monday 10:00 and a five-minute step, the candidate is Monday 10:05.
            ''' If the current range covers it, that time is returned; otherwise the search
            ''' looks for a later range. Ranges are expected in ascending week order because the
            ''' search only moves forward through them.
            ''' </summary>
            Public Function MoveNextActive() As DateTime?
                If Me._active Is Nothing Then
                    Me._active = Me._owner._owner.ActivePeriods.GetEnumerator()
                    ' With no active periods, the enumerator is dropped and Nothing is
                    ' returned, so MoveNext reports the end. A later call opens a fresh
                    ' enumerator and checks again.
                    If Not Me._active.MoveNext() Then
                        Me._active.Dispose()
                        Me._active = Nothing
                        Return Nothing
                    End If
                End If

                Dim candidate = Me._current + Me._owner._owner._displayUpdateFrequency
                ' A candidate past the end of the week is searched for from the first range again.
                If TimeOfWeek.FromDateTime(candidate) < TimeOfWeek.FromDateTime(Me._current) Then
                    Me._active.Dispose()
                    Me._active = Me._owner._owner.ActivePeriods.GetEnumerator()
                    If Not Me._active.MoveNext() Then Return Nothing
                End If
                Do
                    ' If the next candidate (_current + _owner._displayUpdateFrequency) falls within the current range, simply return it.
                    If Me._active.Current.Contains(candidate) Then Return candidate

                    ' If the period starts after the next candidate, find when the period starts and return it.
                    If Me._active.Current.Start > TimeOfWeek.FromDateTime(candidate) Then
                        ' Returns the first range that starts later in the week than the
                        ' candidate. Ranges passed over here are not revisited until the
                        ' search wraps to the next week.
                        Return Me._active.Current.Start.NextOccurrenceAfter(Me._current)
                    End If

                Loop While Me._active.MoveNext()

                ' Past the last range, the search restarts from the first range and returns
                ' that range's next start after _current, which falls in the following week.
                If Not Me._active.MoveNext() Then
                    Me._active.Dispose()
                    Me._active = Me._owner._owner.ActivePeriods.GetEnumerator()
                    If Not Me._active.MoveNext() Then
                        Return Nothing
                    End If
                End If

                Return Me._active.Current.Start().NextOccurrenceAfter(Me._current)
            End Function
            ''' <summary>
            ''' Rewinds both period enumerators but keeps _current. A reset enumeration
            ''' therefore continues from the last returned time, not from DateTime.Now.
            ''' </summary>
            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                Me._inactive.Reset()
                Me._afterAllInactive = Not Me._inactive.MoveNext()
                If Me._active IsNot Nothing Then
                    Me._active.Dispose()
                    Me._active = Nothing
                End If
            End Sub
        End Class
        ''' <summary>Returns an enumerator that iterates through the collection.</summary>
        Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return Me.GetEnumerator()
        End Function
    End Class

End Class
