Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Runtime.Serialization

Public Interface IRunnableTaskInfo
    Property RunMode As RunMode
End Interface

Public Enum RecurrenceKind
    Daily
    Weekly
    Monthly
    Yearly
End Enum

''' <summary>
''' Only two underlying values exist; Immediate and System are aliases of SendOneRunOne and
''' SendAllRunAll, so either name of a pair compares equal to the other.
''' </summary>
Public Enum RunMode
    SendOneRunOne = 0
    SendAllRunAll = 1
    ''' <summary>Each target is run as soon as its content is sent.</summary>
    Immediate = SendOneRunOne
    ''' <summary>The run commands are queued by the system after all sends.</summary>
    System = SendAllRunAll
End Enum

''' <summary>
''' Values are ordered within a Sunday-first week: Day is compared by its DayOfWeek value, then
''' Time, so Sunday 23:00 sorts before Monday 01:00.
''' </summary>
<DataContract()>
<DebuggerDisplay("{Day} {Time}")>
Public Structure TimeOfWeek
    Implements System.IComparable(Of TimeOfWeek)
    Implements IEquatable(Of TimeOfWeek)

    Public Sub New(ByVal day As DayOfWeek, ByVal time As TimeSpan)
        ' Time must be under one day. The one exception is exactly one day on Saturday, which
        ' marks the very end of the week and sorts after every other value.
        If (time.TotalDays >= 1) Then
            If (time.TotalDays <> 1 OrElse
            day <> DayOfWeek.Saturday) Then
                Throw New ArgumentOutOfRangeException("time",
                                                      "Time must be less than a day.")
            End If
        End If

        _day = day
        _time = time
    End Sub

    Private _day As DayOfWeek
    <DataMember()>
    Public Property Day As DayOfWeek
        Get
            Return _day
        End Get
        Private Set(ByVal value As DayOfWeek)
            _day = value
        End Set
    End Property

    Private _time As TimeSpan
    <DataMember()>
    Public Property Time As TimeSpan
        Get
            Return _time
        End Get
        Private Set(ByVal value As TimeSpan)
            _time = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the time from whole hours, minutes and seconds, so 10:15:30.750 becomes 10:15:30;
    ''' FromDateTime keeps the fraction because it uses TimeOfDay.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal input As DateTime) As TimeOfWeek
        Return New TimeOfWeek(input.DayOfWeek,
                              New TimeSpan(input.Hour,
                                           input.Minute,
                                           input.Second))
    End Operator

    Public Function NextOccurrence() As DateTime
        Return NextOccurrenceAfter(DateTime.Now)
    End Function

    ''' <summary>
    ''' Walks forward one day at a time to the matching weekday, truncating to midnight after the
    ''' first step. If no step was needed and the time of day has already reached Time, it jumps a
    ''' week. Example with Friday 09:00: from Friday 10:00 it gives next Friday 09:00, from Friday
    ''' 08:00 the same day 09:00, and from Wednesday 14:00 Friday 09:00.
    ''' </summary>
    Public Function NextOccurrenceAfter(ByVal [date] As Date) As DateTime
        Dim result = [date]

        While (result.DayOfWeek <> Day)
            result = result.AddDays(1).Date
        End While

        If (result = [date] AndAlso result.TimeOfDay >= Time) Then
            result = result.AddDays(7)
        End If

        ' Time.Days is added separately because the hours cannot carry the Saturday one-day case:
        ' Saturday plus 1.00:00:00 gives the following Sunday at midnight. Fractions of a second
        ' in Time are dropped.
        Return New DateTime(result.Year, result.Month, result.Day, Time.Hours, Time.Minutes, Time.Seconds).AddDays(Time.Days)
    End Function

    Public Overrides Function ToString() As String
        Return Day.ToString & Time.ToString
    End Function

    ''' <summary>
    ''' Reverses ToString, which joins the day name and the time with no separator. The leading run
    ''' of non-digits is taken as the day name, so "Saturday1.00:00:00" splits into Saturday and one
    ''' day. Input with no leading name gives an empty name, which Enum.Parse rejects.
    ''' </summary>
    Public Shared Function Parse(ByVal s As String) As TimeOfWeek
        Dim length = Regex.Match(s, "^[\D]+").Length
        Dim parsedDay As DayOfWeek = [Enum].Parse(GetType(DayOfWeek),
                                            s.Substring(0, length))
        Dim parsedTime = TimeSpan.Parse(s.Substring(length), CultureInfo.InvariantCulture)

        Return New TimeOfWeek(parsedDay,
                              parsedTime)
    End Function

    Public Shared Function FromDateTime(ByVal [date] As DateTime) As TimeOfWeek
        Return New TimeOfWeek([date].DayOfWeek, [date].TimeOfDay)
    End Function

    Public Function CompareTo(ByVal other As TimeOfWeek) As Integer Implements System.IComparable(Of TimeOfWeek).CompareTo
        Dim dayCompare = Day.CompareTo(other.Day)

        If (dayCompare = 0) Then
            Return Time.CompareTo(other.Time)
        Else
            Return dayCompare
        End If
    End Function

    Public Shared Operator <(ByVal left As TimeOfWeek, ByVal right As TimeOfWeek) As Boolean
        Return Comparer(Of TimeOfWeek).Default.Compare(left, right) < 0
    End Operator

    Public Shared Operator >(ByVal left As TimeOfWeek, ByVal right As TimeOfWeek) As Boolean
        Return Comparer(Of TimeOfWeek).Default.Compare(left, right) > 0
    End Operator

    Public Shared Operator >=(ByVal left As TimeOfWeek, ByVal right As TimeOfWeek) As Boolean
        Return Comparer(Of TimeOfWeek).Default.Compare(left, right) >= 0
    End Operator

    Public Shared Operator <=(ByVal left As TimeOfWeek, ByVal right As TimeOfWeek) As Boolean
        Return Comparer(Of TimeOfWeek).Default.Compare(left, right) <= 0
    End Operator

    ''' <summary>
    ''' Equal values share Day and Time exactly, so equal values always hash alike.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Time.GetHashCode Xor Day.GetHashCode
    End Function

    Public Overloads Function Equals(ByVal other As TimeOfWeek) As Boolean Implements IEquatable(Of TimeOfWeek).Equals
        Return CompareTo(other) = 0
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Only a boxed TimeOfWeek can compare equal; Nothing or any other type returns False.
        If (obj Is Nothing OrElse obj.GetType IsNot GetType(TimeOfWeek)) Then Return False

        Return Equals(CType(obj, TimeOfWeek))
    End Function

    Public Shared Operator =(ByVal left As TimeOfWeek, ByVal right As TimeOfWeek) As Boolean
        Return Comparer(Of TimeOfWeek).Default.Compare(left, right) = 0
    End Operator

    Public Shared Operator <>(ByVal left As TimeOfWeek, ByVal right As TimeOfWeek) As Boolean
        Return Comparer(Of TimeOfWeek).Default.Compare(left, right) <> 0
    End Operator
End Structure
