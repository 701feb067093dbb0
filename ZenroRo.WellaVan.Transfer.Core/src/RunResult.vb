Imports System.Runtime.Serialization

''' <summary>
''' Represents the results of running a schedule.
''' </summary>
<DataContract()> _
Public NotInheritable Class RunResult

    Private _startTime As Date
    <DataMember()> _
    Public Property StartTime() As Date
        Get
            Return _startTime
        End Get
        Private Set(ByVal value As Date)
            _startTime = value
        End Set
    End Property
    Private _endTime As Date
    <DataMember()> _
    Public Property EndTime() As Date
        Get
            Return _endTime
        End Get
        Private Set(ByVal value As Date)
            _endTime = value
        End Set
    End Property

    <DataMember()> _
    Private _results As IDictionary(Of Guid, Exception)

    Public Sub New(ByVal startTime As Date, ByVal endTime As Date, ByVal results As IDictionary(Of Guid, Exception))
        If startTime > endTime Then
            Throw New ArgumentException("Start time cannot be after end time.")
        End If
        If results Is Nothing Then
            Throw New ArgumentNullException("results")
        End If

        Me._startTime = startTime
        Me._endTime = endTime
        Me._results = results
    End Sub

    ''' <summary>
    ''' Gets the result of a target based on index.
    ''' </summary>
    ''' <param name="target">The ID of the target.</param>
    ''' <value></value>
    Default Public ReadOnly Property Result(ByVal target As Guid) As Exception
        Get
            Return _results(target)
        End Get
    End Property

    ''' <summary>
    ''' Gets a list of all the targets that were run.
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property Targets() As IEnumerable(Of Guid)
        Get
            Return _results.Keys
        End Get
    End Property

End Class
