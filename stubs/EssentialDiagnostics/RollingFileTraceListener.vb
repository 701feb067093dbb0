Imports System.IO
Imports System.Text.RegularExpressions

' Stand-in for Essential.Diagnostics.RollingFileTraceListener (the package is not to be had here):
' writes each record as a line to the file its path template names at that moment, so a template
' with {DateTime:yyyy-MM-dd} starts a new file each day. Tokens: {DateTime:format} (UTC),
' {LocalDateTime:format}, {ApplicationName}, {MachineName}, {ProcessId}; environment variables
' such as %TEMP% are expanded.
Public Class RollingFileTraceListener
    Inherits TraceListenerBase

    Private Shared ReadOnly _tokenPattern As New Regex("\{(\w+)(?::([^}]*))?\}")
    Private ReadOnly _filePathTemplate As String
    Private ReadOnly _writeLock As New Object
    Private _currentPath As String
    Private _writer As StreamWriter

    Public Sub New(filePathTemplate As String)
        If filePathTemplate Is Nothing Then Throw New ArgumentNullException("filePathTemplate")
        _filePathTemplate = filePathTemplate
    End Sub

    Public ReadOnly Property FilePathTemplate As String
        Get
            Return _filePathTemplate
        End Get
    End Property

    Private Function GetPath(time As DateTimeOffset) As String
        Dim path = _tokenPattern.Replace(_filePathTemplate,
            Function(m)
                Dim format = m.Groups(2).Value
                Select Case m.Groups(1).Value
                    Case "DateTime"
                        Return time.UtcDateTime.ToString(format, Globalization.CultureInfo.InvariantCulture)
                    Case "LocalDateTime"
                        Return time.LocalDateTime.ToString(format, Globalization.CultureInfo.InvariantCulture)
                    Case "ApplicationName"
                        Return IO.Path.GetFileNameWithoutExtension(AppDomain.CurrentDomain.FriendlyName)
                    Case "MachineName"
                        Return Environment.MachineName
                    Case "ProcessId"
                        Return Process.GetCurrentProcess().Id.ToString(Globalization.CultureInfo.InvariantCulture)
                    Case Else
                        Return m.Value
                End Select
            End Function)
        Return IO.Path.GetFullPath(Environment.ExpandEnvironmentVariables(path))
    End Function

    Protected Overrides Sub WriteTrace(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Integer, message As String, relatedActivityId As Guid?, data As Object())
        Dim now = DateTimeOffset.Now
        Dim path = GetPath(now)
        SyncLock _writeLock
            If Not String.Equals(path, _currentPath, StringComparison.Ordinal) Then
                CloseWriter()
                Dim directory = IO.Path.GetDirectoryName(path)
                If Not String.IsNullOrEmpty(directory) Then IO.Directory.CreateDirectory(directory)
                _writer = New StreamWriter(New FileStream(path, FileMode.Append, FileAccess.Write, FileShare.ReadWrite Or FileShare.Delete))
                _currentPath = path
            End If
            _writer.WriteLine("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2}: {3} : {4}", now.LocalDateTime, source, eventType, id, message)
            _writer.Flush()
        End SyncLock
    End Sub

    Private Sub CloseWriter()
        If _writer IsNot Nothing Then _writer.Dispose()
        _writer = Nothing
        _currentPath = Nothing
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            SyncLock _writeLock
                CloseWriter()
            End SyncLock
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
