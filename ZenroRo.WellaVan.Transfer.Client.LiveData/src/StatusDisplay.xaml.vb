' This WPF control shows the status of a live-data task held in its DataContext. When the task's
' collection changes, it unpacks Flash movies from the collection zip into a temp folder and
' parses the collection text to learn each movie's size and the data lines it uses. When the
' task's sources change, it mirrors them as input/transform status pairs. As an observer, it
' routes each status event to the overall status or to every pair whose addresses match. Address
' events that arrive before any pairs exist are queued and replayed once SourceStatuses is first
' set, and at most one preview window is kept open per movie.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports ZenroRo.Collections
Imports ICSharpCode.SharpZipLib.Zip
Imports ZenroRo.WellaVan.Transfer.Core

Partial Friend Class StatusDisplay
    Implements IObserver(Of TaskStatusEventArgs)

    ''' <summary>
    ''' Rebuilt from scratch on each collection change, so it only ever holds the movies of the
    ''' current collection file.
    ''' </summary>
    Private ReadOnly _flashFiles As New ObservableCollection(Of FlashFile)
    ''' <summary>
    ''' Holds address-specific events received while SourceStatuses is still Nothing, in arrival
    ''' order, until OnSourceStatusesChanged drains them.
    ''' </summary>
    Private ReadOnly _statusBuffer As New Queue(Of LiveDataEventArgs)
    ''' <summary>
    ''' Guards the buffer, the handler list and the status pairs, because status events and source
    ''' rebuilds can come from different calls.
    ''' </summary>
    Private ReadOnly _statusLock As New Object
    ''' <summary>
    ''' Each source notifier paired with the handler attached to it, so the next rebuild can detach
    ''' exactly those handlers.
    ''' </summary>
    Private ReadOnly _sourceHandlers As New List(Of KeyValuePair(Of INotifyPropertyChanged, PropertyChangedEventHandler))
    ''' <summary>
    ''' Format pattern whose {0} becomes the class captured from a Text0 line. For class Box1 it
    ''' becomes ^\s*Box1-Text\d="(.+)"\s*$. The class comes from \w+, so it holds only word
    ''' characters and needs no escaping.
    ''' </summary>
    Private Const flashEntryPattern As String = "^\s*{0}-Text\d=""(.+)""\s*$"
    Private ReadOnly _previews As New Dictionary(Of FlashFile, FlashPreviewWindow)
#Region "Dependency Properties"

    Public Shared ReadOnly IsActiveProperty As DependencyProperty = DependencyProperty.Register("IsActive", GetType(Boolean), GetType(StatusDisplay), New FrameworkPropertyMetadata(False))
    Public Property IsActive() As Boolean
        Get
            Return CBool(GetValue(IsActiveProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsActiveProperty, value)
        End Set
    End Property


    Private Shared ReadOnly DisplayStatusPropertyKey As DependencyPropertyKey = DependencyProperty.RegisterReadOnly("DisplayStatus", GetType(DataStatus), GetType(StatusDisplay), New FrameworkPropertyMetadata(Nothing))
    Public Shared ReadOnly DisplayStatusProperty As DependencyProperty = DisplayStatusPropertyKey.DependencyProperty
    Public ReadOnly Property DisplayStatus() As DataStatus
        Get
            Return DirectCast(GetValue(DisplayStatusProperty), DataStatus)
        End Get
    End Property

    ''' <summary>
    ''' The change callback replays buffered events whenever a new pair collection is set.
    ''' </summary>
    Private Shared ReadOnly SourceStatusesPropertyKey As DependencyPropertyKey = DependencyProperty.RegisterReadOnly("SourceStatuses", GetType(ObservableCollection(Of DataStatusPair)), GetType(StatusDisplay), New FrameworkPropertyMetadata(Nothing, AddressOf OnSourceStatusesChanged))
    Public Shared ReadOnly SourceStatusesProperty As DependencyProperty = SourceStatusesPropertyKey.DependencyProperty
    Public ReadOnly Property SourceStatuses() As ObservableCollection(Of DataStatusPair)
        Get
            Return DirectCast(GetValue(SourceStatusesProperty), ObservableCollection(Of DataStatusPair))
        End Get
    End Property

    Public ReadOnly Property FlashFiles() As ObservableCollection(Of FlashFile)
        Get
            Return _flashFiles
        End Get
    End Property

#End Region

    ''' <summary>
    ''' A line starting with a bracketed header such as [Controls] begins a new section.
    ''' </summary>
    Private Shared controlStartPattern As New Regex("^\[[^\]]+\]")
    ''' <summary>
    ''' Takes the third and fourth numbers as width and height. For example, Location=10,20,300,150,
    ''' gives a size of 300 by 150.
    ''' </summary>
    Private Shared flashSizePattern As New Regex("^Location=\d+,\d+,(\d+),(\d+),")
    ''' <summary>
    ''' Reads the class and movie name from a line such as Box1-Text0="~intro.swf", which gives
    ''' class Box1 and file intro.swf.
    ''' </summary>
    Private Shared flashFilenameLine As New Regex("^\s*(\w+)-Text0=""~(.+)\.swf""\s*$")
    ''' <summary>
    ''' Matches {n} placeholders, where n is a data line number.
    ''' </summary>
    Private Shared lineEntryPattern As New Regex("{(\d+)}")
    Public Sub New()

        InitializeComponent()
        AddHandler DataContextChanged, AddressOf OnDataContextChanged
        ' Created once and only its Data is replaced later, so bindings to DisplayStatus keep
        ' pointing at the same object.
        SetValue(DisplayStatusPropertyKey, New DataStatus(Nothing))
    End Sub

    ''' <summary>
    ''' Detaches from the previous task before reading the new one, so an old task's changes no
    ''' longer rebuild this control.
    ''' </summary>
    Private Sub OnDataContextChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
        Dim oldInfo = TryCast(e.OldValue, LiveDataTaskInfo)
        If (oldInfo IsNot Nothing) Then
            RemoveHandler oldInfo.PropertyChanged, AddressOf InfoPropertyChanged
        End If
        Dim info = TryCast(e.NewValue, LiveDataTaskInfo)
        If (info IsNot Nothing) Then
            ' The movies and pairs are built before the handler is attached, so they reflect the
            ' new task right away.
            UpdateFlashFiles(info)
            UpdateSourceStatuses(info)
            AddHandler info.PropertyChanged, AddressOf InfoPropertyChanged
            DisplayStatus.Data = info.DisplayData
        End If
    End Sub
    Private Sub InfoPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        Dim info = DirectCast(sender, LiveDataTaskInfo)
        ' Property names are compared ordinally; names other than these two are ignored.
        If String.Equals(e.PropertyName, "Collection", StringComparison.Ordinal) Then
            UpdateFlashFiles(info)
        ElseIf String.Equals(e.PropertyName, "Sources", StringComparison.Ordinal) Then
            UpdateSourceStatuses(info)
        End If
    End Sub
    Private Shared Sub OnSourceStatusesChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        DirectCast(d, StatusDisplay).OnSourceStatusesChanged()
    End Sub
    ''' <summary>
    ''' While draining, SourceStatuses is already set, so each replayed event goes straight to the
    ''' matching pairs instead of back into the buffer. The lock is re-entered inside OnNext on the
    ''' same thread, which Monitor allows.
    ''' </summary>
    Private Sub OnSourceStatusesChanged()
        If SourceStatuses IsNot Nothing Then
            SyncLock _statusLock
                While _statusBuffer.Count > 0
                    [OnNext](_statusBuffer.Dequeue())
                End While
            End SyncLock
        End If
    End Sub

    Private Sub UpdateFlashFiles(ByVal info As LiveDataTaskInfo)
        ' Cleared first, so a missing or blank collection file leaves the list empty.
        _flashFiles.Clear()
        Dim sourceFile = info.Collection.OriginalName
        If Not String.IsNullOrWhiteSpace(sourceFile) AndAlso
           File.Exists(sourceFile) Then
            If Not Directory.Exists(LiveDataTaskConfigurator.FlashTempDirectory) Then
                Directory.CreateDirectory(LiveDataTaskConfigurator.FlashTempDirectory)
            End If
            Dim flashRoot = Path.GetFullPath(LiveDataTaskConfigurator.FlashTempDirectory)
            ' A trailing separator keeps the prefix check below from matching a sibling folder
            ' whose name merely starts the same way.
            If Not flashRoot.EndsWith(Path.DirectorySeparatorChar.ToString(), StringComparison.Ordinal) Then
                flashRoot &= Path.DirectorySeparatorChar
            End If
            Using stream = File.OpenRead(sourceFile)
                Using zip = New ZipInputStream(stream)
                    Dim entry = zip.GetNextEntry
                    While entry IsNot Nothing
                        Dim ext = Path.GetExtension(entry.Name)
                        If String.Equals(ext, ".clt", StringComparison.OrdinalIgnoreCase) Then
                            ReadCollectionText(zip)
                        ElseIf String.Equals(ext, ".swf", StringComparison.OrdinalIgnoreCase) Then
                            ' Entry names may hold relative parts. An entry that resolves outside
                            ' the temp root, such as ..\x.swf, fails the StartsWith check and is
                            ' not written.
                            Dim moviePath = Path.GetFullPath(Path.Combine(flashRoot, entry.Name))
                            If moviePath.StartsWith(flashRoot, StringComparison.OrdinalIgnoreCase) Then
                                Using movie = File.Create(moviePath)
                                    ' Overwrites any movie of the same name left from an earlier
                                    ' extraction.
                                    zip.CopyTo(movie)
                                End Using
                            End If
                        End If
                        ' Skips whatever remains of the entry, including entries of other types
                        ' that were never read.
                        zip.CloseEntry()
                        entry = zip.GetNextEntry
                    End While
                End Using
            End Using
        End If
    End Sub

    Private Sub ReadCollectionText(ByVal stream As Stream)
        Dim currentClass As String = Nothing
        Dim currentFile As FlashFile = Nothing
        Dim currentSize As Size = Size.Empty
        Dim match As Match
        ' The reader is left undisposed, because disposing it would close the zip stream the
        ' caller keeps reading.
        Dim reader = New StreamReader(stream)
        While Not reader.EndOfStream
            Dim line = reader.ReadLine
            ' A blank line or section header ends the current block. Its movie is added and the
            ' pending size is dropped, so a Location line counts only for a movie named later in
            ' the same block.
            If String.IsNullOrEmpty(line.Trim) OrElse controlStartPattern.IsMatch(line) Then
                If currentFile IsNot Nothing Then
                    _flashFiles.Add(currentFile)
                End If
                currentFile = Nothing
                currentSize = Size.Empty
            Else
                match = flashSizePattern.Match(line)
                If match.Success Then
                    currentSize = New Size(
                            Math.Max(Double.Parse(match.Groups(1).Value, CultureInfo.InvariantCulture), 0),
                            Math.Max(Double.Parse(match.Groups(2).Value, CultureInfo.InvariantCulture), 0))
                Else
                    match = flashFilenameLine.Match(line)
                    If match.Success Then
                        ' A second movie name in the same block closes the previous movie first.
                        If currentFile IsNot Nothing Then
                            _flashFiles.Add(currentFile)
                        End If
                        currentClass = match.Groups(1).Value
                        currentFile = New FlashFile(match.Groups(2).Value & ".swf", currentSize)
                        ' The size is used by one movie only; a later movie needs its own Location
                        ' line.
                        currentSize = Size.Empty
                    ElseIf currentFile IsNot Nothing Then
                        ' Only TextN lines of the class that named the current movie are read. The
                        ' Text0 line itself was already taken by the branch above.
                        match = Regex.Match(line, String.Format(CultureInfo.InvariantCulture, flashEntryPattern, currentClass))
                        If match.Success Then
                            Dim textValue = match.Groups(1).Value
                            match = lineEntryPattern.Match(textValue)
                            While match.Success
                                currentFile.AddLineUsed(Integer.Parse(match.Groups(1).Value, CultureInfo.InvariantCulture))
                                match = match.NextMatch
                            End While
                            textValue = lineEntryPattern.Replace(textValue, String.Empty)
                            If Not String.IsNullOrEmpty(textValue) Then
                                currentFile.OtherVariables.Add(textValue)
                            End If
                        End If
                    End If
                End If
            End If
        End While
        ' The last block may end without a blank line or header, so its movie is added here.
        If currentFile IsNot Nothing Then
            _flashFiles.Add(currentFile)
        End If
    End Sub

    Private Sub UpdateSourceStatuses(ByVal info As LiveDataTaskInfo)
        ' Re-queues itself on the UI thread, because it sets a dependency property and replaces
        ' objects the view binds to.
        If Not Dispatcher.CheckAccess Then
            Dispatcher.BeginInvoke(New Action(Of LiveDataTaskInfo)(AddressOf UpdateSourceStatuses), info)
            Return
        End If
        SyncLock _statusLock
            ' Removes every hook from the previous rebuild, so an old source can no longer update
            ' pairs that are being discarded.
            For Each hook In _sourceHandlers
                RemoveHandler hook.Key.PropertyChanged, hook.Value
            Next
            _sourceHandlers.Clear()
            Dim oldStatuses = SourceStatuses
            ' The mapping function builds one pair per source, subscribes to that source's address
            ' changes and records the hook for the next rebuild.
            Dim statuses = MirrorObservableCollection.Create(info.Sources,
                    Function(ByVal source As ISourceAddress)
                        Dim pair = New DataStatusPair(source.Inputs, source.Transforms)
                        Dim notifier = DirectCast(source, INotifyPropertyChanged)
                        Dim handler = HookStatusToAddress(pair)
                        AddHandler notifier.PropertyChanged, handler
                        SyncLock _statusLock
                            _sourceHandlers.Add(New KeyValuePair(Of INotifyPropertyChanged, PropertyChangedEventHandler)(notifier, handler))
                        End SyncLock
                        Return pair
                    End Function)
            ' Carries the old status, time and error over to a new pair when its first input and
            ' first transform addresses equal an old pair's, so a rebuild does not reset known
            ' states. First() requires each pair to have at least one address of each kind.
            If oldStatuses IsNot Nothing Then
                For Each status In statuses
                    For Each oldStatus In oldStatuses
                        If String.Equals(status.Input.Addresses.First(), oldStatus.Input.Addresses.First(), System.StringComparison.Ordinal) AndAlso
                           String.Equals(status.Transform.Addresses.First(), oldStatus.Transform.Addresses.First(), System.StringComparison.Ordinal) Then
                            status.Input.Status = oldStatus.Input.Status
                            status.Input.LastUpdated = oldStatus.Input.LastUpdated
                            status.Input.Error = oldStatus.Input.Error
                            status.Transform.Status = oldStatus.Transform.Status
                            status.Transform.LastUpdated = oldStatus.Transform.LastUpdated
                            status.Transform.Error = oldStatus.Transform.Error
                            Exit For
                        End If
                    Next
                Next
            End If
            ' Setting this property runs OnSourceStatusesChanged, which replays buffered events
            ' while this lock is still held.
            SetValue(SourceStatusesPropertyKey, statuses)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The returned handler captures a single pair and copies the source's current Inputs or
    ''' Transforms into it whenever that list changes.
    ''' </summary>
    Private Shared Function HookStatusToAddress(ByVal status As DataStatusPair) As PropertyChangedEventHandler
        Return Sub(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            Dim address = DirectCast(sender, ISourceAddress)
            If String.Equals(e.PropertyName, "Inputs") Then
                status.Input.Addresses = address.Inputs
            ElseIf String.Equals(e.PropertyName, "Transforms") Then
                status.Transform.Addresses = address.Transforms
            End If
        End Sub
    End Function
    ''' <summary>
    ''' Status, error and next run time are always copied. LastUpdated and Data change only on
    ''' Running, so other states keep showing the last data received.
    ''' </summary>
    Private Shared Sub UpdateStatus(ByVal status As DataStatus, ByVal e As LiveDataEventArgs)
        status.Status = e.Status
        status.Error = e.Error
        status.NextRunTime = e.NextRunTime
        If e.Status = SourceComponentStatus.Running Then
            status.LastUpdated = DateTime.Now
            status.Data = e.Data
        End If
    End Sub
#Region "Observer Methods"

    Public Sub [OnNext](ByVal value As TaskStatusEventArgs) Implements IObserver(Of TaskStatusEventArgs).OnNext
        If value IsNot Nothing Then
            ' Events that are not live-data events only switch IsActive; live-data events without
            ' an address update the overall status.
            Dim status = TryCast(value, LiveDataEventArgs)
            If status Is Nothing Then
                ' this is a general status message
                IsActive = value.Running
            ElseIf String.IsNullOrWhiteSpace(status.Address) Then
                UpdateStatus(DisplayStatus, status)
            Else
                ' Before any pairs exist, address events are queued rather than lost.
                If SourceStatuses Is Nothing Then
                    SyncLock _statusLock
                        _statusBuffer.Enqueue(status)
                    End SyncLock
                Else
                    SyncLock _statusLock
                        ' One event may update both sides of a pair and several pairs, because
                        ' each address list is checked for an ordinal match.
                        For Each addressStatus In SourceStatuses
                            If (Aggregate address In addressStatus.Input.Addresses
                                Where String.Equals(address, status.Address, StringComparison.Ordinal)
                                Into Any()) Then
                                UpdateStatus(addressStatus.Input, status)
                            End If
                            If (Aggregate address In addressStatus.Transform.Addresses
                                Where String.Equals(address, status.Address, StringComparison.Ordinal)
                                Into Any()) Then
                                UpdateStatus(addressStatus.Transform, status)
                            End If
                        Next
                    End SyncLock
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' An error from the observed stream ends activity just as completion does; the exception
    ''' itself is not shown.
    ''' </summary>
    Public Sub [OnError](ByVal [error] As System.Exception) Implements IObserver(Of TaskStatusEventArgs).OnError
        IsActive = False
    End Sub

    ''' <summary>
    ''' Completion clears IsActive the same way an error does.
    ''' </summary>
    Public Sub [OnCompleted]() Implements IObserver(Of TaskStatusEventArgs).OnCompleted
        IsActive = False
    End Sub

#End Region

    ''' <summary>
    ''' Opens the data popup for the clicked status unless that status is still Loading. The event
    ''' is marked handled only when the popup opens.
    ''' </summary>
    Private Sub DataStatusRightClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim senderElement = TryCast(sender, FrameworkElement)
        If senderElement IsNot Nothing Then
            Dim status = TryCast(senderElement.DataContext, DataStatus)
            If status IsNot Nothing Then
                If status.Status <> SourceComponentStatus.Loading Then
                    popData.DataContext = status
                    popData.PlacementTarget = senderElement
                    popData.IsOpen = True
                    e.Handled = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' At most one preview per movie: picking an open movie again brings its window to the front. A
    ''' new window binds to DisplayStatus.Data, so it follows the overall data as it updates.
    ''' </summary>
    Private Sub OpenFlashPreview(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim flashFile = TryCast(cmbFlashPick.SelectedItem, FlashFile)
        If flashFile IsNot Nothing Then
            Dim preview As FlashPreviewWindow = Nothing
            If _previews.TryGetValue(flashFile, preview) Then
                preview.Activate()
            Else
                preview = New FlashPreviewWindow(flashFile)
                preview.SetBinding(FlashPreviewWindow.VariableDataProperty, New Binding("DisplayStatus.Data") With {
                  .Source = Me
                })
                AddHandler preview.Closed, AddressOf PreviewClosed
                _previews.Add(flashFile, preview)
                preview.Show()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Dropping the entry lets the next request for this movie create a fresh window.
    ''' </summary>
    Private Sub PreviewClosed(ByVal sender As Object, ByVal e As EventArgs)
        Dim preview = DirectCast(sender, FlashPreviewWindow)
        _previews.Remove(preview.FlashFile)
    End Sub

End Class
