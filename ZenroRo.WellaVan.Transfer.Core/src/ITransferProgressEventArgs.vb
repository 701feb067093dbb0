Imports System.Globalization
Imports System.Runtime.Serialization

''' <summary>
''' The later names share values with the first seven members. So an event sent as Error, Cancelled
''' or Stopped cannot be told apart once received, and a check for Success also matches Finished and
''' UpToDate.
''' </summary>
Public Enum TransferStatus
    Stopped = 0
    Sleeping = 1
    Waiting = 2
    Sending = 3
    ''' <summary>The transfer ended without error (or was stopped by the user).</summary>
    Complete = 4
    ''' <summary>The run was skipped, or a run begins that may need attention.</summary>
    Warning = 5
    ''' <summary>No status has been received.</summary>
    Unknown = 6
    ' The names the plug-ins, the service and the client use for the same states.
    [Error] = Stopped
    Cancelled = Stopped
    Queued = Waiting
    Start = Waiting
    Started = Waiting
    Transferring = Sending
    Working = Sending
    InProgress = Sending
    Info = Unknown
    Finished = Complete
    Success = Complete
    UpToDate = Complete
End Enum

<DataContract()>
Public NotInheritable Class TransferProgressEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Sleeping notice: nextRun must be later than the local clock at construction, or
    ''' ArgumentOutOfRangeException is thrown. Target stays Guid.Empty, and the message is formatted
    ''' in the current culture.
    ''' </summary>
    Public Sub New(ByVal task As Guid, ByVal nextRun As DateTime)
        If (nextRun <= DateTime.Now) Then
            Throw New ArgumentOutOfRangeException("nextRun", "NextRun must be in the future.")
        End If

        _status = TransferStatus.Sleeping
        _task = task
        _nextRun = nextRun
        _message = String.Format(CultureInfo.CurrentCulture, "Next run at: {0}", nextRun)
    End Sub

    ''' <summary>
    ''' General form: the status is taken as given, a null message is rejected, and NextRun keeps
    ''' its default value.
    ''' </summary>
    Public Sub New(ByVal task As Guid,
                   ByVal target As Guid,
                   ByVal message As String,
                   ByVal status As TransferStatus)
        If (message Is Nothing) Then
            Throw New ArgumentNullException("message")
        End If

        _status = status
        _task = task
        _target = target
        _message = message
    End Sub

    ''' <summary>
    ''' Failure form: the status is forced to Stopped, which is the same value as Error, and Message
    ''' repeats the exception's message.
    ''' </summary>
    Public Sub New(ByVal task As Guid,
                   ByVal target As Guid,
                   ByVal [error] As Exception)
        If ([error] Is Nothing) Then
            Throw New ArgumentNullException("error")
        End If

        _status = TransferStatus.Stopped
        _task = task
        _target = target
        _error = [error]
        _message = [error].Message
    End Sub

    ''' <summary>
    ''' Wraps a per-target progress report under the task and target ids; its status, message and
    ''' error are copied unchanged.
    ''' </summary>
    Public Sub New(ByVal task As Guid,
                   ByVal target As Guid,
                   ByVal e As TargetProgressEventArgs)
        If (e Is Nothing) Then
            Throw New ArgumentNullException("e")
        End If

        _task = task
        _target = target
        _status = e.Status
        _message = e.Message
        _error = e.Error
    End Sub

    ''' <summary>
    ''' The setters are private, so callers cannot change an instance after construction, while the
    ''' data contract serializer can still fill these members on receipt.
    ''' </summary>
    Private _task As Guid
    <DataMember()>
    Public Property Task As Guid
        Get
            Return _task
        End Get
        Private Set(ByVal value As Guid)
            _task = value
        End Set
    End Property

    Private _target As Guid
    <DataMember()>
    Public Property Target As Guid
        Get
            Return _target
        End Get
        Private Set(ByVal value As Guid)
            _target = value
        End Set
    End Property

    Private _status As TransferStatus
    <DataMember()>
    Public Property Status As TransferStatus
        Get
            Return _status
        End Get
        Private Set(ByVal value As TransferStatus)
            _status = value
        End Set
    End Property

    Private _message As String
    <DataMember()>
    Public Property Message As String
        Get
            Return _message
        End Get
        Private Set(ByVal value As String)
            _message = value
        End Set
    End Property

    Private _error As Exception
    <DataMember()>
    Public Property [Error] As Exception
        Get
            Return _error
        End Get
        Private Set(ByVal value As Exception)
            _error = value
        End Set
    End Property

    ''' <summary>
    ''' Only the sleeping constructor assigns NextRun; the other forms leave DateTime's default
    ''' value.
    ''' </summary>
    Private _nextRun As Date
    <DataMember()>
    Public Property NextRun As DateTime
        Get
            Return _nextRun
        End Get
        Private Set(ByVal value As DateTime)
            _nextRun = value
        End Set
    End Property
End Class
