Imports System.Drawing
Imports System.IO
Imports System.Reactive
Imports System.Reactive.Linq
Imports System.Reactive.Subjects
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.ScheduledMessage

''' <summary>
''' Runs one Scheduled Message task: reads the picture folder of each message control when the task
''' starts and, when polled, again at every poll. Each folder's result is published as a status, and
''' an update is signalled whenever the pictures of a folder changed, and, once the task has
''' started, at once to each subscriber: the service subscribes after the start, so a run sends the
''' pictures it starts with.
''' </summary>
Friend NotInheritable Class TaskExecutor
    Inherits ZenroRo.WellaVan.Transfer.Service.Plugins.TaskExecutor
    Implements ZenroRo.WellaVan.Transfer.Service.Plugins.ITaskExecutor

    Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Execution.ScheduledMessage")
    Private Shared ReadOnly _pictureExtensions As String() = {".bmp", ".gif", ".jpg", ".jpeg", ".png"}
    ''' <summary>
    ''' A directory starting with this marker carries a task-level message for the client.
    ''' </summary>
    Private Const FakeMessage As String = "Fake_Message"

    Private ReadOnly _task As Guid
    Private ReadOnly _info As ScheduledMessageTaskInfo
    Private ReadOnly _fileNameResolver As Func(Of TaskFile, String)
    Private ReadOnly _status As New Subject(Of TaskStatusEventArgs)
    Private ReadOnly _lastStatuses As New Dictionary(Of String, TaskStatusEventArgs)(StringComparer.OrdinalIgnoreCase)
    ' What each folder held at its last reading, to tell a change.
    Private ReadOnly _contents As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _lock As New Object
    Private ReadOnly _runs As IDisposable
    Private _started As Boolean

    Friend Sub New(task As SustainedTask, fileNameResolver As Func(Of TaskFile, String))
        If task Is Nothing Then Throw New ArgumentNullException("task")
        _task = task.Id
        _info = CType(task.Info, ScheduledMessageTaskInfo)
        _fileNameResolver = fileNameResolver
        OnStatusSourceChanged(_status)

        ' Every start reads all folders at once, then at each poll until the task stops.
        _runs = Starts.Do(Sub(s)
                              ClearContents()
                              _started = True
                          End Sub).
            SelectMany(Function(s) If(_info.Polled, Observable.Interval(_info.PollRate).StartWith(-1L), Observable.Return(-1L)).TakeUntil(Stops)).
            Subscribe(Sub(tick)
                          Dim changed As Boolean
                          ReadFolders(changed)
                          If changed Then OnUpdateAvailable()
                      End Sub)
    End Sub

    Private ReadOnly Property UpdateAvailableOnSubscribe As IObservable(Of Unit) Implements ZenroRo.WellaVan.Transfer.Service.Plugins.ITaskExecutor.UpdateAvailable
        Get
            Return Observable.Defer(Function() If(_started, UpdateAvailable.StartWith(Unit.Default), UpdateAvailable))
        End Get
    End Property

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _runs.Dispose()
    End Sub

    Public Overrides ReadOnly Property LastStatuses As IEnumerable(Of TaskStatusEventArgs)
        Get
            SyncLock _lock
                Return _lastStatuses.Values.ToList()
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Reads every folder again, so a forced transfer reports what it sends.
    ''' </summary>
    Public Overrides Function PrepareForForcedTransfer() As IEnumerable(Of TaskStatusEventArgs)
        Return ReadFolders(False)
    End Function

    Private Sub ClearContents()
        SyncLock _lock
            _contents.Clear()
        End SyncLock
    End Sub

    Private Function ReadFolders(ByRef changed As Boolean) As IEnumerable(Of TaskStatusEventArgs)
        Dim results As New List(Of TaskStatusEventArgs)
        SyncLock _lock
            If Not String.IsNullOrEmpty(_info.Collection.Name) AndAlso _fileNameResolver IsNot Nothing Then
                Dim collection = _fileNameResolver(_info.Collection)
                If Not File.Exists(collection) Then
                    results.Add(Publish(FakeMessage, ScheduledMessageEventArgs.Failed(_task, FakeMessage & "Collection " & _info.Collection.Name & " not found.", New FileNotFoundException("The collection file does not exist.", collection))))
                Else
                    _lastStatuses.Remove(FakeMessage)
                End If
            End If

            ' Controls without a folder have nothing to show.
            For Each control In _info.Controls.Where(Function(c) Not String.IsNullOrWhiteSpace(c.Directory)).ToList()
                Publish(control.Directory, ScheduledMessageEventArgs.Updating(_task, control.Directory))
                Dim content As String = Nothing
                Dim result As ScheduledMessageEventArgs
                Try
                    result = ReadFolder(control, content)
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
                    _trace.TraceEvent(TraceEventType.Warning, 0, "Picture folder {0} could not be read: {1}", control.Directory, ex.Message)
                    result = ScheduledMessageEventArgs.Failed(_task, control.Directory, ex)
                End Try
                results.Add(Publish(control.Directory, result))

                Dim previous As String = Nothing
                _contents.TryGetValue(control.Directory, previous)
                If Not String.Equals(previous, content, StringComparison.Ordinal) Then changed = True
                _contents(control.Directory) = content
            Next
        End SyncLock
        Return results
    End Function

    ''' <summary>
    ''' Counts the pictures of the control's folder and names those larger than the control and
    ''' those that are no readable picture. content describes the pictures (names, times, sizes).
    ''' </summary>
    Private Function ReadFolder(control As ScheduledMessageControl, ByRef content As String) As ScheduledMessageEventArgs
        Dim tooLarge As New List(Of String)
        Dim badFiles As New List(Of String)
        Dim pictures = ReadPictures(control, tooLarge, badFiles)

        content = String.Join("|", From p In pictures
                                   Let info = New FileInfo(p)
                                   Select String.Concat(info.Name, "*", info.LastWriteTimeUtc.Ticks, "*", info.Length))
        _trace.TraceEvent(TraceEventType.Information, 0, "Found {0} pictures in {1}", pictures.Count, control.Directory)
        Return ScheduledMessageEventArgs.ContainsSkipped(_task, control.Directory, pictures.Count, tooLarge, badFiles)
    End Function

    ''' <summary>
    ''' The pictures of the control's folder, by name; those larger than the control are named in
    ''' tooLarge, those that are no readable picture in badFiles.
    ''' </summary>
    Friend Shared Function ReadPictures(control As ScheduledMessageControl, tooLarge As List(Of String), badFiles As List(Of String)) As List(Of String)
        Dim pictures = (From f In Directory.GetFiles(control.Directory)
                        Where _pictureExtensions.Contains(Path.GetExtension(f), StringComparer.OrdinalIgnoreCase)
                        Order By f).ToList()

        For Each picture In pictures
            Try
                Using stream = File.OpenRead(picture), image = System.Drawing.Image.FromStream(stream, False, False)
                    If image.Width > control.Bounds.Width OrElse image.Height > control.Bounds.Height Then
                        tooLarge.Add(Path.GetFileName(picture))
                    End If
                End Using
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is OutOfMemoryException
                badFiles.Add(Path.GetFileName(picture))
            End Try
        Next
        Return pictures
    End Function

    Private Function Publish(key As String, status As ScheduledMessageEventArgs) As ScheduledMessageEventArgs
        _lastStatuses(key) = status
        _status.OnNext(status)
        Return status
    End Function

End Class
