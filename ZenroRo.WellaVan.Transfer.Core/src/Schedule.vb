Imports System.ComponentModel
Imports System.Runtime.Serialization

''' <summary>
''' Defines when it is appropriate to run items of work.
''' </summary>
<DataContract()>
<KnownType(GetType(BurstSchedule))>
<KnownType(GetType(SustainedSchedule))>
Public MustInherit Class Schedule
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Defines dates when the schedule should be run.
    ''' </summary>
    ''' <returns>An enumerable of all execution times, in ascending chronological order. By
    ''' convention, the first value returned by this property should represent the next scheduled
    ''' execution.</returns>
    Public MustOverride Function RunTimes() As IEnumerable(Of Date)

    ''' <summary>
    ''' Returns the next run time for this schedule. Default implementation uses the
    ''' earliest time from RunTimes(). May be overridden for performance if getting the
    ''' run time iteratively is more expensive.
    ''' </summary>
    ''' <returns></returns>
    Protected Overridable Function NextRunTime() As Date?
        For Each d In RunTimes()
            Return d
        Next
        Return Nothing
    End Function

    Public MustOverride Function Clone() As Schedule

    Friend Sub New()
        ' Prevent outside inheritance.
    End Sub

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Class
