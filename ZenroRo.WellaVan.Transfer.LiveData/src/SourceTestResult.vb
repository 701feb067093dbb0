' Represents the outcome of testing a source as a serializable status, with an optional error
' message or list of task ids. Outcomes that carry no data are shared instances created once.
' Failed and InTasks check their argument and then build a new instance on each call. All setters
' are private, so outside code can read a result but cannot change it.
Imports System.Runtime.Serialization

Public Enum SourceTestStatus
    Success
    Empty
    Failed
    NoProvider
    LocalFile
    InTasks
    ' Names the client's source test uses: a local file is checked on the client.
    NotFound = LocalFile
    ''' <summary>
    ''' Aliases share the underlying value, so a result built by InTasks also compares equal to
    ''' Missing, and LocalFile equals NotFound.
    ''' </summary>
    Missing = InTasks
End Enum

<DataContract()>
Public NotInheritable Class SourceTestResult

    ''' <summary>
    ''' Success, Empty, NoProvider and LocalFile return these same objects every time, so Is
    ''' comparisons hold; each has a Nothing message and no tasks.
    ''' </summary>
    Private Shared ReadOnly _success As New SourceTestResult(SourceTestStatus.Success, Nothing)

    Private Shared ReadOnly _empty As New SourceTestResult(SourceTestStatus.Empty, Nothing)

    Private Shared ReadOnly _noProvider As New SourceTestResult(SourceTestStatus.NoProvider, Nothing)

    Private Shared ReadOnly _localFile As New SourceTestResult(SourceTestStatus.LocalFile, Nothing)

    Private _result As SourceTestStatus
    Private _errorMessage As String
    Private _containingTasks As IEnumerable(Of Guid)

    ''' <summary>
    ''' Only a Failed status needs a non-blank message; other statuses accept Nothing, as the shared
    ''' instances pass.
    ''' </summary>
    Private Sub New(result As SourceTestStatus, errorMessage As String)
        If result = SourceTestStatus.Failed AndAlso String.IsNullOrWhiteSpace(errorMessage) Then
            Throw New ArgumentException("Error message cannot be blank if the result is failed.")
        End If

        _result = result
        _errorMessage = errorMessage
    End Sub

    ''' <summary>
    ''' The only path to InTasks; the error message stays Nothing.
    ''' </summary>
    Private Sub New(tasks As IEnumerable(Of Guid))
        _result = SourceTestStatus.InTasks
        _containingTasks = tasks
    End Sub

    <DataMember()>
    Public Property Result As SourceTestStatus
        Get
            Return _result
        End Get
        Private Set(value As SourceTestStatus)
            _result = value
        End Set
    End Property

    <DataMember()>
    Public Property ErrorMessage As String
        Get
            Return _errorMessage
        End Get
        Private Set(value As String)
            _errorMessage = value
        End Set
    End Property

    <DataMember()>
    Public Property ContainingTasks As IEnumerable(Of Guid)
        Get
            Return _containingTasks
        End Get
        Private Set(value As IEnumerable(Of Guid))
            _containingTasks = value
        End Set
    End Property

    Public Shared ReadOnly Property Success As SourceTestResult
        Get
            Return _success
        End Get
    End Property

    Public Shared ReadOnly Property Empty As SourceTestResult
        Get
            Return _empty
        End Get
    End Property

    ''' <summary>
    ''' Nothing raises ArgumentNullException and whitespace raises ArgumentException here, before
    ''' the constructor's own blank check.
    ''' </summary>
    Public Shared Function Failed(errorMessage As String) As SourceTestResult
        If errorMessage Is Nothing Then Throw New ArgumentNullException("errorMessage")
        If String.IsNullOrWhiteSpace(errorMessage) Then Throw New ArgumentException("Error message cannot be blank.", "errorMessage")

        Return New SourceTestResult(SourceTestStatus.Failed, errorMessage)
    End Function

    Public Shared ReadOnly Property NoProvider As SourceTestResult
        Get
            Return _noProvider
        End Get
    End Property

    Public Shared ReadOnly Property LocalFile As SourceTestResult
        Get
            Return _localFile
        End Get
    End Property

    ''' <summary>
    ''' Keeps the reference it is given; an empty sequence is accepted.
    ''' </summary>
    Public Shared Function InTasks(tasks As IEnumerable(Of Guid)) As SourceTestResult
        If tasks Is Nothing Then Throw New ArgumentNullException("tasks")

        Return New SourceTestResult(tasks)
    End Function

End Class
