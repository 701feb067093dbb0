Imports System.Runtime.Serialization

''' <summary>Represents a schedule for a burst <see cref="Task"/>: content sent at a set time, once or by a <see cref="Recurrence"/>.</summary>
<DataContract()> _
Public NotInheritable Class BurstSchedule
    Inherits Schedule

    Public Sub New()
        MyBase.New()
    End Sub

    Private _sendTime As Date
    ''' <summary>Gets or sets when the content is sent.</summary>
    <DataMember()> _
    Public Property SendTime() As Date
        Get
            Return Me._sendTime
        End Get
        Set(ByVal value As Date)
            If value <> Me._sendTime Then
                Me._sendTime = value
                OnPropertyChanged("SendTime")
            End If
        End Set
    End Property

    Private _runTime As Date
    ''' <summary>Gets or sets when the sent content is run.</summary>
    <DataMember()> _
    Public Property RunTime() As Date
        Get
            Return Me._runTime
        End Get
        Set(ByVal value As Date)
            If value <> Me._runTime Then
                Me._runTime = value
                OnPropertyChanged("RunTime")
            End If
        End Set
    End Property

    Private _waitToRun As Boolean
    ''' <summary>Gets or sets whether the transfer waits for RunTime instead of going at SendTime.</summary>
    <DataMember()> _
    Public Property WaitToRun() As Boolean
        Get
            Return Me._waitToRun
        End Get
        Set(ByVal value As Boolean)
            If value <> Me._waitToRun Then
                Me._waitToRun = value
                OnPropertyChanged("WaitToRun")
            End If
        End Set
    End Property

    Private _recurrence As Recurrence
    ''' <summary>Gets or sets the <see cref="Recurrence"/> repeating the transfer; Nothing for a single run.</summary>
    <DataMember()> _
    Public Property Recurrence() As Recurrence
        Get
            Return Me._recurrence
        End Get
        Set(ByVal value As Recurrence)
            If value IsNot Me._recurrence Then
                Me._recurrence = value
                OnPropertyChanged("Recurrence")
            End If
        End Set
    End Property

    ''' <summary>Returns the run times, past ones included: SendTime (RunTime when WaitToRun) once, or on each day the recurrence gives.</summary>
    Public Overrides Function RunTimes() As IEnumerable(Of Date)
        ' The time of day (and any days after the send day) comes from SendTime or RunTime; a
        ' recurrence only supplies the days.
        Dim offset = If(Me._waitToRun, Me._runTime, Me._sendTime) - Me._sendTime.Date
        If Me._recurrence Is Nothing Then Return {Me._sendTime.Date + offset}
        Return From d In Me._recurrence.Occurrences() Select d.Date + offset
    End Function

    ''' <summary>Returns a deep clone of this <see cref="Schedule"/>.</summary>
    Public Overrides Function Clone() As Schedule
        Return New BurstSchedule() With {.SendTime = Me._sendTime,
                                          .RunTime = Me._runTime,
                                          .WaitToRun = Me._waitToRun,
                                          .Recurrence = If(Me._recurrence Is Nothing, Nothing, Me._recurrence.Clone())}
    End Function
End Class
