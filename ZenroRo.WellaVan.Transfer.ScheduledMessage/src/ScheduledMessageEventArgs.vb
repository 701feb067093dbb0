' Reports the result of scanning one scheduled-message image directory for a task, as task-status
' event data. Callers build instances only through the shared factory functions, which pass
' through one of three private constructors that check the directory and count and decide the
' Status. ToString then turns Status, Count and the file lists into a one-line summary that starts
' with the directory. The fields sit behind data-member properties, so serialization carries the
' same state that ToString reads.
Imports System.Runtime.Serialization
Imports ZenroRo.WellaVan.Transfer.Core

<DataContract()> _
Public NotInheritable Class ScheduledMessageEventArgs
    Inherits TaskStatusEventArgs

    ''' <summary>
    ''' Used when the caller names the status directly (Updating, Success); both file lists start
    ''' empty, so later Any or Count calls on them find nothing.
    ''' </summary>
    Private Sub New(task As Guid, directory As String, status As DirectoryStatus, count As Integer)
        MyBase.New(task, True)

        ' The null check comes first so Nothing raises ArgumentNullException, while the next check
        ' turns "" into ArgumentException; whitespace-only text passes both.
        If directory Is Nothing Then
            Throw New ArgumentNullException("directory")
        End If
        If String.IsNullOrEmpty(directory) Then
            Throw New ArgumentException("Directory cannot be blank.", "directory")
        End If
        If count < 0 Then
            Throw New ArgumentException("Count cannot be negative.", "count")
        End If

        _status = status
        _directory = directory
        _count = count
        _tooLarge = Enumerable.Empty(Of String)()
        _badFiles = Enumerable.Empty(Of String)()
    End Sub

    ''' <summary>
    ''' Used for failures: Status is always Failed and Count stays 0, and ToString then shows the
    ''' exception's Message.
    ''' </summary>
    Private Sub New(task As Guid, directory As String, [error] As Exception)
        MyBase.New(task, True)

        If directory Is Nothing Then
            Throw New ArgumentNullException("directory")
        End If
        If String.IsNullOrEmpty(directory) Then
            Throw New ArgumentException("Directory cannot be blank.", "directory")
        End If
        If [error] Is Nothing Then
            Throw New ArgumentNullException("error")
        End If

        _status = DirectoryStatus.Failed
        _directory = directory
        _error = [error]
        _tooLarge = Enumerable.Empty(Of String)()
    End Sub

    ''' <summary>
    ''' Status is worked out from the two lists instead of being passed in, so the list contents and
    ''' Status cannot disagree.
    ''' </summary>
    Private Sub New(ByVal task As Guid, ByVal directory As String, ByVal count As Integer, ByVal tooLarge As IEnumerable(Of String), ByVal badFiles As IEnumerable(Of String))
        MyBase.New(task, True)

        If directory Is Nothing Then
            Throw New ArgumentNullException("directory")
        End If
        If String.IsNullOrEmpty(directory) Then
            Throw New ArgumentException("Directory cannot be blank.", "directory")
        End If
        If count < 0 Then
            Throw New ArgumentException("Count cannot be negative.", "count")
        End If
        If tooLarge Is Nothing Then
            Throw New ArgumentNullException("tooLarge")
        End If
        If badFiles Is Nothing Then
            Throw New ArgumentNullException("badFiles")
        End If

        ' Too-large files outrank bad files: with tooLarge {"a.png"} and badFiles {"b.png"} the
        ' status is TooLargePictures, not SkippedPictures. Any walks the sequence here, and
        ' ToString walks it again when it counts, so a lazy sequence is evaluated more than once.
        If tooLarge.Any() Then
            _status = DirectoryStatus.TooLargePictures
        ElseIf badFiles.Any() Then
            _status = DirectoryStatus.SkippedPictures
        Else
            _status = DirectoryStatus.Success
        End If

        _directory = directory
        _count = count
        _tooLarge = tooLarge
        _badFiles = badFiles
    End Sub

    Private _status As DirectoryStatus
    <DataMember()> _
    Public Property Status() As DirectoryStatus
        Get
            Return _status
        End Get
        Private Set(ByVal value As DirectoryStatus)
            _status = value
        End Set
    End Property

    Private _directory As String
    <DataMember()> _
    Public Property Directory() As String
        Get
            Return _directory
        End Get
        Private Set(ByVal value As String)
            _directory = value
        End Set
    End Property

    Private _error As Exception
    <DataMember()> _
    Public Property [Error]() As Exception
        Get
            Return _error
        End Get
        Private Set(ByVal value As Exception)
            _error = value
        End Set
    End Property

    Private _count As Integer
    <DataMember()> _
    Public Property Count() As Integer
        Get
            Return _count
        End Get
        Private Set(ByVal value As Integer)
            _count = value
        End Set
    End Property

    Private _tooLarge As IEnumerable(Of String)
    <DataMember()> _
    Public Property TooLarge() As IEnumerable(Of String)
        Get
            Return _tooLarge
        End Get
        Private Set(ByVal value As IEnumerable(Of String))
            _tooLarge = value
        End Set
    End Property

    Private _badFiles As IEnumerable(Of String)
    <DataMember()> _
    Public Property BadFiles() As IEnumerable(Of String)
        Get
            Return _badFiles
        End Get
        Set(ByVal value As IEnumerable(Of String))
            _badFiles = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return ToString(Nothing)
    End Function

    ''' <summary>
    ''' With provider Nothing, String.Format uses the current culture. Example: Directory "C:\msg",
    ''' TooLargePictures, Count 12, two too large and one invalid gives "C:\msg - Success - 12
    ''' images found; 2 too large for control; 1 invalid".
    ''' </summary>
    Public Overloads Function ToString(provider As IFormatProvider) As String
        Dim statusString As String
        Select Case Status
            Case DirectoryStatus.Updating
                statusString = "Updating"
            Case DirectoryStatus.Success
                statusString = String.Format(provider, "Success - {0} images found", Count)
            Case DirectoryStatus.TooLargePictures
                ' TooLargePictures hides any bad files in Status, so they are checked here to
                ' still report the invalid count.
                If BadFiles.Any Then
                    statusString = String.Format(provider, "Success - {0} images found; {1} too large for control; {2} invalid", Count, TooLarge.Count, BadFiles.Count)
                Else
                    statusString = String.Format(provider, "Success - {0} images found; {1} too large for control", Count, TooLarge.Count)
                End If
            Case DirectoryStatus.Failed
                statusString = String.Format(provider, "Failed - {0}", [Error].Message)
            ' This status is reached only when TooLarge is empty, so only the invalid count is
            ' shown.
            Case DirectoryStatus.SkippedPictures
                statusString = String.Format(provider, "Success - {0} images found; {1} invalid", Count, BadFiles.Count)
            Case Else
                ' Covers any DirectoryStatus value without a branch above, such as an out-of-range
                ' number.
                statusString = "Unknown"
        End Select

        Return String.Format(provider, "{0} - {1}", Directory, statusString)
    End Function

    ''' <summary>
    ''' Count is fixed at 0 while the scan is in progress.
    ''' </summary>
    Public Shared Function Updating(task As Guid, directory As String) As ZenroRo.WellaVan.Transfer.ScheduledMessage.ScheduledMessageEventArgs
        Return New ScheduledMessageEventArgs(task, directory, DirectoryStatus.Updating, 0)
    End Function

    Public Shared Function Success(task As Guid, directory As String, count As Integer) As ZenroRo.WellaVan.Transfer.ScheduledMessage.ScheduledMessageEventArgs
        Return New ScheduledMessageEventArgs(task, directory, DirectoryStatus.Success, count)
    End Function

    Public Shared Function Failed(task As Guid, directory As String, [error] As Exception) As ZenroRo.WellaVan.Transfer.ScheduledMessage.ScheduledMessageEventArgs
        Return New ScheduledMessageEventArgs(task, directory, [error])
    End Function

    Public Shared Function ContainsTooLarge(task As Guid, directory As String, count As Integer, tooLarge As IEnumerable(Of String)) As ZenroRo.WellaVan.Transfer.ScheduledMessage.ScheduledMessageEventArgs
        ' An empty array is passed for the other list because the constructor throws on Nothing,
        ' and an empty list keeps Status decided by tooLarge alone.
        Return New ScheduledMessageEventArgs(task, directory, count, tooLarge, New String(-1) {})
    End Function

    Public Shared Function ContainsBadFiles(task As Guid, directory As String, count As Integer, badFiles As IEnumerable(Of String)) As ZenroRo.WellaVan.Transfer.ScheduledMessage.ScheduledMessageEventArgs
        ' With an empty tooLarge, a non-empty badFiles gives SkippedPictures and an empty one
        ' gives Success.
        Return New ScheduledMessageEventArgs(task, directory, count, New String(-1) {}, badFiles)
    End Function

    Public Shared Function ContainsSkipped(task As Guid, directory As String, count As Integer, tooLarge As IEnumerable(Of String), badFiles As IEnumerable(Of String)) As ZenroRo.WellaVan.Transfer.ScheduledMessage.ScheduledMessageEventArgs
        ' Both lists are passed as given, so the precedence rule in the constructor chooses the
        ' status.
        Return New ScheduledMessageEventArgs(task, directory, count, tooLarge, badFiles)
    End Function
End Class
