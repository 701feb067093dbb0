' Runs the "Collection Update" operations against a display reached over a serial port, each
' exposed as an observable stream of progress events. ExecuteSpecific and RunSpecific each build a
' fresh state object and transceiver per subscription and hand the state's Execute method to the
' transceiver together with a cancellation token and the observer. TransferState uploads a list of
' the collection zip's entries so the display can reuse files it already holds, then sends only
' the missing ones and stages the result in the "new" directory. RunState later rotates
' directories so that staged design sits in the idle slot, restarts the display program on its CLT
' file and polls until the display reports the new configuration. DisplayParameters carries the
' executable path and config path read back from the display.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports ZenroRo.WellaVan.Transfer.Core
Imports System.Diagnostics
Imports System.ServiceModel
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Globalization
Imports System.Reactive.Disposables
Imports System.Reactive
Imports System.Reactive.Linq
Imports ZenroRo.Reactive

Namespace Executors
    <TransferExecutor("Collection Update", "Serial", 0)>
    Public NotInheritable Class CollectionSerialExecutor
        Inherits RunnableTransferExecutor(Of FileTaskInfo, SerialTargetInfo, SerialPort)

        ''' <summary>
        ''' Shared by every instance; only RunState's polling loop writes to it, at verbose level.
        ''' </summary>
        Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Transfer.Collection")

        Protected Overrides Function ExecuteSpecific(taskInfo As FileTaskInfo, targetInfo As SerialTargetInfo, targetPort As SerialPort, fileNameResolver As Func(Of TaskFile, String)) As IObservable(Of TargetProgressEventArgs)
            ' Observable.Create defers all work until subscription, so each subscriber gets its
            ' own state, transceiver and cancellation token; disposing the returned
            ' CompositeDisposable cancels the token and disposes the transceiver.
            Return Observable.Create(Of TargetProgressEventArgs)(Function(observer As IObserver(Of TargetProgressEventArgs))
                                                                     Dim cancelToken As New CancellationDisposable()
                                                                     Dim state As New TransferState(taskInfo, fileNameResolver, observer)
                                                                     Dim protocol As New FileSerialDisplayTransceiver(targetPort, targetInfo)
                                                                     ' &H2800 is 10240, so progress is reported per 10240
                                                                     ' bytes transferred.
                                                                     protocol.ProgressBlockSize = &H2800
                                                                     protocol.UseUtcFileTime = False
                                                                     protocol.PerformAsyncOperation(AddressOf state.Execute, cancelToken.Token, observer)
                                                                     Return New CompositeDisposable(cancelToken, protocol)
                                                                 End Function)
        End Function

        Protected Overrides Function RunSpecific(taskInfo As FileTaskInfo, targetInfo As SerialTargetInfo, targetPort As SerialPort, fileNameResolver As Func(Of TaskFile, String)) As IObservable(Of TargetProgressEventArgs)
            Return Observable.Create(Of TargetProgressEventArgs)(Function(observer As IObserver(Of TargetProgressEventArgs))
                                                                     Dim cancelToken As New CancellationDisposable()
                                                                     Dim state As New RunState(taskInfo, fileNameResolver, observer)
                                                                     Dim protocol As New FileSerialDisplayTransceiver(targetPort, targetInfo)
                                                                     ' Unlike ExecuteSpecific, the transceiver keeps its
                                                                     ' default block size and file time settings here.
                                                                     protocol.PerformAsyncOperation(AddressOf state.Execute, cancelToken.Token, observer)
                                                                     Return New CompositeDisposable(cancelToken, protocol)
                                                                 End Function)
        End Function

        ''' <summary>
        ''' Per-subscription state for the upload; the observer passed in receives every progress
        ''' and error event.
        ''' </summary>
        Private NotInheritable Class TransferState
            Private ReadOnly _taskInfo As FileTaskInfo
            Private ReadOnly _fileNameResolver As Func(Of TaskFile, String)
            Private ReadOnly _progress As IObserver(Of TargetProgressEventArgs)

            ''' <summary>
            ''' Remembers the text of the latest step so a failure can be reported as "Error while
            ''' &lt;step&gt;"; it stays Nothing until the first ReportProgress call.
            ''' </summary>
            Private _lastProgress As String

            Private Const SearchListFileName As String = "searchList.txt"
            Private Const FoundListFileName As String = "foundList.txt"
            Private Const DisplayCollectionFileName As String = "newCollection.zip"
            Private Const DisplayBuildDirectory As String = "build"
            Private Const DisplayNewDirectory As String = "new"
            ''' <summary>
            ''' Display directories searched for files already present, including the staging
            ''' directory and both current and old slots, so files from any earlier design can be
            ''' reused.
            ''' </summary>
            Private ReadOnly SearchDirs As String() = {DisplayNewDirectory, "preload", "old1", "old2", "current1", "current2"}

            Public Sub New(taskInfo As FileTaskInfo, fileNameResolver As Func(Of TaskFile, String), progress As IObserver(Of TargetProgressEventArgs))
                _taskInfo = taskInfo
                _fileNameResolver = fileNameResolver
                _progress = progress
            End Sub

            Private Sub ReportProgress(message As String)
                _lastProgress = message
                _progress.OnNext(New TargetProgressEventArgs(message, TransferStatus.Working))
            End Sub

            Private Sub ReportError(ByVal [error] As Exception)
                _progress.OnNext(New TargetProgressEventArgs([error]))
            End Sub

            ''' <summary>
            ''' Failures here are rethrown wrapped with the current step, while a collection without
            ''' a CLT file is reported through the observer and ends the method without an
            ''' exception.
            ''' </summary>
            Public Sub Execute(protocol As ISerialTransferProtocol)
                Dim tempDirectory As String = Nothing
                Dim searchListPath As String = Nothing
                Dim newCollectionZipPath As String = Nothing
                Try
                    ' Draws random names until one does not exist, so an unrelated folder is never
                    ' reused and then deleted in the Finally block.
                    Do
                        tempDirectory = Path.Combine(Path.GetTempPath, Path.GetRandomFileName())
                    Loop While Directory.Exists(tempDirectory)
                    Directory.CreateDirectory(tempDirectory)

                    ReportProgress("Getting list of files for display.")
                    ' User search criteria
                    Dim filename As String = _fileNameResolver(_taskInfo.File)

                    Dim fileInfos As IEnumerable(Of TransferFileInfo)
                    ' ToList forces enumeration while the ZipFile is still open; a lazy query read
                    ' after End Using would touch a disposed archive.
                    Using zip As New ZipFile(filename)
                        fileInfos = (From entry As ZipEntry In zip
                                    Where entry.IsFile
                                    Select New TransferFileInfo(entry.Name, entry.DateTime, entry.Size)).ToList()
                    End Using


                    ' The check is case-insensitive, so an entry such as "Design.CLT" counts as
                    ' the collection file.
                    If Not fileInfos.Any(Function(f) String.Equals(Path.GetExtension(f.Name), ".clt", StringComparison.OrdinalIgnoreCase)) Then
                        ReportError(New InvalidOperationException("The specified collection does not have a CLT file."))
                        Exit Sub
                    End If


                    searchListPath = Path.Combine(tempDirectory, SearchListFileName)
                    ' Each line holds name, date and size separated by ';'; the date uses a
                    ' 12-hour clock with AM/PM and the invariant culture, so the text does not
                    ' vary with the machine's regional settings.
                    File.WriteAllLines(searchListPath,
                        TransferFileInfo.ApplyDstOffsets(fileInfos).Select(
                            Function(f) String.Join(";", f.Name,
                                f.Date.ToString("MM/dd/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture),
                                f.Size.ToString(CultureInfo.InvariantCulture))))

                    ReportProgress("Checking for existing files")
                    ' SubscribeAndWait blocks until the upload finishes, turning each status into
                    ' a time-remaining message; protocol.Cancelled lets a cancellation end the
                    ' wait.
                    protocol.SendFile(searchListPath, SearchListFileName).SubscribeAndWait(Sub(fts As FileTransferStatus) ReportFileTransferTime("Checking for existing files", fts), protocol.Cancelled)

                    ' Clearing the build directory first keeps leftovers from an earlier,
                    ' interrupted run out of the new design.
                    protocol.DeleteDirectory(DisplayBuildDirectory)

                    ReportProgress("Finding matching files")
                    ' The returned count is the number of listed files found in SearchDirs; it is
                    ' later compared with the entry count to decide whether anything must be
                    ' uploaded.
                    Dim fileCount As Integer = protocol.FindFiles(SearchListFileName, FoundListFileName, SearchDirs)

                    If fileCount > 0 Then
                        ReportProgress("Copying existing files at display")
                        protocol.CopyFiles(FoundListFileName, DisplayBuildDirectory)
                        ' Searching again only in the build directory makes fileCount reflect what
                        ' the build actually holds after copying, not what was found elsewhere.
                        fileCount = protocol.FindFiles(SearchListFileName, FoundListFileName, New String() {DisplayBuildDirectory})
                    End If

                    newCollectionZipPath = Path.Combine(tempDirectory, DisplayCollectionFileName)
                    ' The zip is copied into the temp folder so entries can be removed without
                    ' touching the user's original file.
                    File.Copy(filename, newCollectionZipPath, True)

                    ' When the build already holds every entry, no upload happens; for example 40
                    ' entries with 40 found skip straight to the move.
                    If fileCount <> fileInfos.Count Then

                        ' With no matches the whole copied zip is sent unchanged.
                        If fileCount > 0 Then
                            ReportProgress("Receiving list of copied files")
                            ' searchListPath is reused to point at the local copy of the found
                            ' list, which is what the loop below reads.
                            searchListPath = Path.Combine(tempDirectory, FoundListFileName)
                            ' Set only when the receive stream reports the expected file name;
                            ' without it the found list cannot be trusted and the method throws.
                            Dim nameReceived As Boolean = False
                            protocol.ReceiveFile(searchListPath, FoundListFileName).SubscribeAndWait(
                                Sub(received As Either(Of FileTransferStatus, String))
                                    received.Switch(Sub(fts As FileTransferStatus) ReportFileTransferTime("Receving list of copied files", fts),
                                                    Sub(receivedName As String)
                                                        If String.Equals(FoundListFileName, receivedName, StringComparison.OrdinalIgnoreCase) Then
                                                            nameReceived = True
                                                        End If
                                                    End Sub)
                                End Sub,
                                protocol.Cancelled)
                            If Not nameReceived Then
                                Throw New ReceiveFailedException("Did not receive the found list file from the display.", FoundListFileName)
                            End If

                            ReportProgress("Building temporary zip file")
                            Using zip As New ZipFile(newCollectionZipPath)
                                zip.BeginUpdate()
                                ' Each found-list line is split on ';' and its fourth field
                                ' reduced to a trimmed file name, so a field like "new\logo.png "
                                ' gives "logo.png"; lines with fewer than four fields would raise
                                ' an exception.
                                For Each name As String In File.ReadLines(searchListPath).Select(Function(line) Path.GetFileName(line.Split(";"c)(3)).Trim())
                                    ' The False argument makes the lookup case-sensitive, and
                                    ' entries are deleted only when found.
                                    Dim entryIndex As Integer = zip.FindEntry(name, False)
                                    If entryIndex >= 0 Then zip.Delete(name)
                                Next
                                ' Deletions between BeginUpdate and CommitUpdate are written to
                                ' the zip on commit, leaving only the files the display lacks.
                                zip.CommitUpdate()
                            End Using
                        End If

                        ReportProgress("Sending new files to display")
                        protocol.SendFile(newCollectionZipPath, DisplayCollectionFileName).SubscribeAndWait(Sub(fts As FileTransferStatus) ReportFileTransferTime("Sending new files to display", fts), protocol.Cancelled)

                        ReportProgress("Decompressing files at the display")
                        ' The reduced zip is unpacked into the build directory, completing it
                        ' alongside the files copied on the display.
                        protocol.UnzipFile(DisplayCollectionFileName, DisplayBuildDirectory, False)
                    End If

                    ReportProgress("Moving new files at display")

                    ' Replace the running one with the new one.
                    protocol.DeleteDirectory(DisplayNewDirectory)
                    ' The old staging directory is removed first so the build directory can take
                    ' over the "new" name.
                    protocol.MoveDirectory(DisplayBuildDirectory, DisplayNewDirectory)
                Catch ex As Exception
                    ' The last step is lowercased into the message, for example "Error while
                    ' finding matching files" followed by a newline and the inner message; the
                    ' original exception is kept as InnerException.
                    Throw New Exception(String.Format("Error while {0}{1}{2}", If(_lastProgress, String.Empty).ToLower, Environment.NewLine, ex.Message), ex)
                Finally
                    ' Runs on success, early exit and failure alike; the null check covers a
                    ' failure before any temp path was chosen.
                    If Not String.IsNullOrEmpty(tempDirectory) AndAlso Directory.Exists(tempDirectory) Then
                        Directory.Delete(tempDirectory, True)
                    End If
                End Try
            End Sub

            ''' <summary>
            ''' TimeRemaining is formatted with the invariant culture, so the text does not depend
            ''' on local settings.
            ''' </summary>
            Private Sub ReportFileTransferTime(message As String, status As FileTransferStatus)
                _progress.OnNext(New TargetProgressEventArgs(String.Format(CultureInfo.InvariantCulture, "{0} - estimated time remaining {1}", message, status.TimeRemaining), TransferStatus.Working))
            End Sub
        End Class


        ''' <summary>
        ''' Switches the display to a staged design; unlike TransferState it reports every failure
        ''' through the observer instead of throwing, and maps cancellation to a Cancelled status.
        ''' </summary>
        Private NotInheritable Class RunState
            Private Const SearchListFileName As String = "searchList.txt"
            Private Const FoundListFileName As String = "foundList.txt"
            Private ReadOnly _taskInfo As FileTaskInfo
            Private ReadOnly _fileNameResolver As Func(Of TaskFile, String)
            Private ReadOnly _progress As IObserver(Of TargetProgressEventArgs)

            Public Sub New(taskInfo As FileTaskInfo, fileNameResolver As Func(Of TaskFile, String), progress As IObserver(Of TargetProgressEventArgs))
                _taskInfo = taskInfo
                _fileNameResolver = fileNameResolver
                _progress = progress
            End Sub

            Private Sub ReportProgress(message As String)
                _progress.OnNext(New TargetProgressEventArgs(message, TransferStatus.Working))
            End Sub

            Private Sub ReportError([error] As Exception)
                _progress.OnNext(New TargetProgressEventArgs([error]))
            End Sub

            Public Sub Execute(protocol As ISerialTransferProtocol)
                Try
                    ReportProgress("Communicating to display")

                    ' User search criteria
                    Dim filename As String = _fileNameResolver(_taskInfo.File)

                    Dim fileInfos As IEnumerable(Of TransferFileInfo)
                    Using zip As New ZipFile(filename)
                        fileInfos = (From entry As ZipEntry In zip
                                    Where entry.IsFile
                                    Select New TransferFileInfo(entry.Name, entry.DateTime, entry.Size)).ToList()
                    End Using

                    ' Takes the full entry path of the first CLT entry, or Nothing when none
                    ' exists, which the next check turns into an error.
                    Dim collectionName As String = fileInfos.Where(Function(f) String.Equals(Path.GetExtension(f.Name), ".clt", StringComparison.OrdinalIgnoreCase)).Select(Function(f) f.Name).FirstOrDefault()

                    If String.IsNullOrEmpty(collectionName) Then
                        ReportError(New InvalidOperationException("The specified collection does not have a CLT file."))
                        Exit Sub
                    End If

                    ReportProgress("Getting current configuration")
                    ' The Config path read here decides which current slot is running and is later
                    ' compared with the polled value.
                    Dim currentParams As DisplayParameters = protocol.GetCurrentParams()
                    Dim searchDirs As String() = {"new"}
                    Dim idleDir As String
                    Dim runningDir As String
                    ' A config path containing "current1" means the display runs from current1.
                    ' The other directory, held in idleDir, is the one that gets the new
                    ' design, so the running files are never overwritten.
                    If currentParams.Config.IndexOf("current1", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        ReportProgress("Running from current1.")
                        idleDir = "current2"
                        runningDir = "current1"
                    Else
                        ReportProgress("Running from current2.")
                        idleDir = "current1"
                        runningDir = "current2"
                    End If

                    ' No search list is sent in this method; the name refers to the one left on
                    ' the display by the transfer step. When "new" holds every file, the slots
                    ' rotate: old2 is dropped, old1 becomes old2, the idle slot becomes old1 and
                    ' "new" becomes the idle slot.
                    If protocol.FindFiles(SearchListFileName, FoundListFileName, searchDirs) = fileInfos.Count Then
                        ReportProgress("Moving directories at the display")

                        protocol.DeleteDirectory("old2")
                        protocol.MoveDirectory("old1", "old2")
                        protocol.MoveDirectory(idleDir, "old1")
                        protocol.MoveDirectory("new", idleDir)
                    Else
                        Dim searchDirectories As String() = {runningDir}
                        ' If the running slot already holds every file, the design is treated as
                        ' already running and nothing is restarted.
                        If protocol.FindFiles(SearchListFileName, FoundListFileName, searchDirectories) = fileInfos.Count Then
                            ReportProgress("Is Running " & currentParams.Config)
                            Return
                        End If
                        searchDirectories = {idleDir}
                        ' Otherwise the idle slot must hold the full set; if it does not, the
                        ' failure is raised as a no-retry exception.
                        If protocol.FindFiles(SearchListFileName, FoundListFileName, searchDirectories) <> fileInfos.Count Then
                            Throw New SerialTransferNoRetryException("Missing design files on the display.")
                        End If
                    End If

                    ' The path is built from the executable's directory, the target directory and
                    ' the CLT name. For example, executable "D:\player\run.exe" and entry
                    ' "design.clt" with idleDir "current2" give
                    ' "D:\player\current2\design.clt".
                    Dim currentConfigName As String = Path.Combine(Path.GetDirectoryName(currentParams.Executable), idleDir, Path.GetFileName(collectionName))
                    ReportProgress(String.Format(CultureInfo.InvariantCulture, "Running new design at the display ({0})", currentConfigName))

                    ' The config path is passed quoted after -f, e.g.
                    ' "-fD:\player\current2\design.clt" followed by -s.
                    protocol.RunProgram(currentParams.Executable, String.Format(CultureInfo.InvariantCulture, """-f{0}"" -s", currentConfigName))

                    ' Waits before the first poll to give the display time to restart.
                    Thread.Sleep(3000)

                    Dim newerParams As DisplayParameters = Nothing
                    ' Up to 10 polls, each followed by a 3-second wait unless the new config is
                    ' seen.
                    For i As Integer = 1 To 10 ' Give up to 30 seconds to start the program from new directory
                        Try
                            ReportProgress(String.Format(CultureInfo.InvariantCulture, "Check for new design - try: {0}", i))
                            newerParams = protocol.GetCurrentParams()
                            ReportProgress("Running " & newerParams.Config)
                            ' A match with the expected path ends polling early and skips the
                            ' wait.
                            If String.Equals(newerParams.Config, currentConfigName, StringComparison.OrdinalIgnoreCase) Then Exit For
                            ' An answer still naming the old config only means the restart has not
                            ' taken effect yet; other answers are logged but also keep the loop
                            ' going.
                            If String.Equals(newerParams.Config, currentParams.Config, StringComparison.OrdinalIgnoreCase) Then
                                _trace.TraceEvent(TraceEventType.Verbose, 0, "Got an old design reply - try: {0}", i)
                            Else
                                _trace.TraceEvent(TraceEventType.Verbose, 0, "Invalid config name: " & newerParams.Config)
                            End If
                        Catch ex As TimeoutException
                            ' A timeout means the design has not restarted yet
                        End Try
                        Thread.Sleep(3000)
                    Next

                    ' newerParams stays Nothing when every poll timed out; any other exception
                    ' from polling leaves through the outer Catch instead.
                    If newerParams Is Nothing OrElse Not String.Equals(newerParams.Config, currentConfigName, StringComparison.OrdinalIgnoreCase) Then
                        ReportError(New SerialCommandFailedException(CommandByte.GetParams, "Not running new configuration"))
                    Else
                        ReportProgress("Is Running " & newerParams.Config)
                    End If

                Catch oce As OperationCanceledException
                    ' Cancellation is reported as a Cancelled status rather than as an error
                    ' event.
                    _progress.OnNext(New TargetProgressEventArgs("Cancelled by user", TransferStatus.Cancelled))
                Catch ex As Exception
                    _progress.OnNext(New TargetProgressEventArgs(ex))
                End Try
            End Sub
        End Class

    End Class

    ''' <summary>
    ''' Immutable pair of the display's executable path and the config path it is running; RunState
    ''' compares Config values case-insensitively.
    ''' </summary>
    Friend NotInheritable Class DisplayParameters
        Private ReadOnly _executable As String
        Private ReadOnly _config As String
        Public Sub New(executable As String, config As String)
            _executable = executable
            _config = config
        End Sub

        Public ReadOnly Property Executable As String
            Get
                Return _executable
            End Get
        End Property

        Public ReadOnly Property Config As String
            Get
                Return _config
            End Get
        End Property

    End Class

End Namespace
