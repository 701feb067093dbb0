' Pushes a collection (a zip holding a .clt file and its companion files) to a display over SSH,
' and separately makes the display run it. Each of the two entry points wraps a state object in a
' cold observable: subscribing builds a transceiver and hands it the state's Execute method with a
' cancellation token, and disposing the subscription cancels the token and disposes the
' transceiver. TransferState uploads the zip, unpacks it into the display's build directory and
' promotes that to new. RunState rotates new into the idle current slot, keeping two older
' generations, launches the display program on the .clt there and polls until the display reports
' it. Progress and errors reach the subscriber as TargetProgressEventArgs.
Imports System.ComponentModel.Composition
Imports System.Globalization
Imports System.IO
Imports System.Reactive
Imports System.Reactive.Concurrency
Imports System.Reactive.Disposables
Imports System.Reactive.Linq
Imports System.Threading
Imports ZenroRo.Common
Imports ZenroRo.WellaVan.Configuration
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports ICSharpCode.SharpZipLib.Zip

Namespace Executors

''' <summary>
''' Executes a Collection Update through Ethernet SSH
''' </summary>
''' <remarks>Logges to the <c>ZenroRo.WellaVan.Transfer.Service.Transfer.Collection</c> trace source</remarks>
<TransferExecutor("Collection Update", "Ethernet")>
Public NotInheritable Class CollectionEthernetSshExecutor
    Inherits RunnableTransferExecutor(Of FileTaskInfo, SshNetTargetInfo, SshNetwork)

    ''' <summary>
    ''' Shared by every instance; only RunState's polling loop writes to it, and only at Verbose
    ''' level.
    ''' </summary>
    Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Transfer.Collection")

    ''' <summary>
    ''' Nothing runs until subscription, and each subscriber gets its own token, state and
    ''' transceiver, so two subscriptions mean two independent transfers to the display.
    ''' </summary>
    Protected Overrides Function ExecuteSpecific(taskInfo As FileTaskInfo, targetInfo As SshNetTargetInfo, targetPort As SshNetwork, fileNameResolver As Func(Of TaskFile, String)) As IObservable(Of TargetProgressEventArgs)
        Return Observable.Create(Function(observer As IObserver(Of TargetProgressEventArgs)) As IDisposable
                                     Dim cancellation As New CancellationDisposable()
                                     Dim state As New TransferState(taskInfo, fileNameResolver, observer)
                                     Dim transceiver As New FileEthernetSshDisplayTransceiver(targetPort, targetInfo)
                                     transceiver.PerformAsyncOperation(AddressOf state.Execute, cancellation.Token, observer)
                                     ' Disposing the subscription first signals the token that the
                                     ' protocol exposes as Cancelled, then releases the
                                     ' transceiver and its connection.
                                     Return New CompositeDisposable(cancellation, transceiver)
                                 End Function)
    End Function

    ''' <summary>
    ''' Same wiring as ExecuteSpecific, but drives RunState, which relies on files already unpacked
    ''' into the display's directories rather than uploading anything.
    ''' </summary>
    Protected Overrides Function RunSpecific(taskInfo As FileTaskInfo, targetInfo As SshNetTargetInfo, targetPort As SshNetwork, fileNameResolver As Func(Of TaskFile, String)) As IObservable(Of TargetProgressEventArgs)
        Return Observable.Create(Function(observer As IObserver(Of TargetProgressEventArgs)) As IDisposable
                                     Dim cancellation As New CancellationDisposable()
                                     Dim state As New RunState(taskInfo, fileNameResolver, observer)
                                     Dim transceiver As New FileEthernetSshDisplayTransceiver(targetPort, targetInfo)
                                     transceiver.PerformAsyncOperation(AddressOf state.Execute, cancellation.Token, observer)
                                     Return New CompositeDisposable(cancellation, transceiver)
                                 End Function)
    End Function

    ''' <summary>
    ''' Holds one transfer's inputs and performs its steps in a fixed order on the protocol the
    ''' transceiver supplies.
    ''' </summary>
    Private NotInheritable Class TransferState
        ''' <summary>
        ''' Remote names are relative paths on the display; build is the staging area and new is
        ''' where a finished transfer is promoted to.
        ''' </summary>
        Private Const SearchListFileName As String = "searchList.txt"
        Private Const FoundListFileName As String = "foundList.txt"
        Private Const DisplayCollectionFileName As String = "newCollection.zip"
        Private Const DisplayBuildDirectory As String = "build"
        Private Const DisplayNewDirectory As String = "new"

        Private ReadOnly _taskInfo As FileTaskInfo
        Private ReadOnly _fileNameResolver As Func(Of TaskFile, String)
        Private ReadOnly _progress As IObserver(Of TargetProgressEventArgs)
        Private ReadOnly SearchDirs As String() = {DisplayNewDirectory, "preload", "old1", "old2", "current1", "current2"}

        Public Sub New(taskInfo As FileTaskInfo, fileNameResolver As Func(Of TaskFile, String), progress As IObserver(Of TargetProgressEventArgs))
            _taskInfo = taskInfo
            _fileNameResolver = fileNameResolver
            _progress = progress
        End Sub

        ''' <summary>
        ''' Every progress message is reported with the Transferring status, so the subscriber sees
        ''' the transfer as still in progress.
        ''' </summary>
        Private Sub ReportProgress(message As String)
            _progress.OnNext(New TargetProgressEventArgs(message, TransferStatus.Transferring))
        End Sub

        ''' <summary>
        ''' Errors are sent through OnNext rather than OnError, so the sequence is not terminated by
        ''' this call.
        ''' </summary>
        Private Sub ReportError([error] As Exception)
            _progress.OnNext(New TargetProgressEventArgs([error]))
        End Sub

        ''' <summary>
        ''' The temp folder is created first so that the Finally block can always remove it,
        ''' including after the early exit for a missing CLT and after any exception.
        ''' </summary>
        Public Sub Execute(protocol As IEthernetSshTransferProtocol)
            Dim tempPath As String = Nothing
            Dim searchPath As String = Nothing
            Dim displayCollectionPath As String = Nothing
            Try
                'Get a temp folder that will hold the files we received and the zip.
                '
                Do
                    ' GetRandomFileName may name an existing entry, so the loop keeps drawing
                    ' until the combined path is unused.
                    tempPath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetRandomFileName())
                Loop While System.IO.Directory.Exists(tempPath)
                System.IO.Directory.CreateDirectory(tempPath)

                'Get the list of files from the collection file (zip file with clt and the image files that perfectly matches a display backup collection)
                ReportProgress("Getting list of files for display.")
                Dim fileConfig As String
                Dim fileList As IEnumerable(Of TransferFileInfo)
                ' The resolver maps the task's file to a local path; that zip is read here for its
                ' listing and later copied whole for upload.
                fileConfig = _fileNameResolver(_taskInfo.File)
                Using zip = New ZipFile(fileConfig)
                    ' Only file entries are kept, so folder entries do not count toward the totals
                    ' compared with the display's found count.
                    fileList = (From entry As ZipEntry In CType(zip, IEnumerable)
                                Where entry.IsFile
                                Select New TransferFileInfo(entry.Name, entry.DateTime, entry.Size)).ToList()
                End Using
                ' The extension test ignores case, so an entry such as Design.CLT is accepted; a
                ' collection with no .clt is reported as an error and nothing is sent.
                If Not fileList.Any(Function(f) String.Equals(System.IO.Path.GetExtension(f.Name), ".clt", StringComparison.OrdinalIgnoreCase)) Then
                    'Expects to send a full backup collection
                    ReportError(New InvalidOperationException("The specified collection does not have a CLT file."))
                    Exit Sub
                End If

                'Write file to send to the Display
                searchPath = System.IO.Path.Combine(tempPath, SearchListFileName)
                ' Each line is the entry name, its timestamp after ApplyDstOffsets in
                ' invariant-culture 12-hour form with AM/PM, and its size in bytes, joined by
                ' semicolons; for example a 2048-byte logo.bmp yields a line starting logo.bmp;
                ' and ending ;2048.
                File.WriteAllLines(searchPath, From fileInfo In TransferFileInfo.ApplyDstOffsets(fileList) Select String.Join(";", fileInfo.Name, fileInfo.Date.ToString("MM/dd/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture), fileInfo.Size.ToString(CultureInfo.InvariantCulture)))

                ReportProgress("Sending list of files")
                ' SubscribeAndWait blocks this thread until the upload completes, and every status
                ' update becomes a progress message with the remaining-time estimate.
                protocol.SendFile(searchPath, SearchListFileName).SubscribeAndWait(
                    Sub(fts As FileTransferStatus)
                        ReportFileTransferTime("Sending list of files", fts)
                    End Sub, protocol.Cancelled)

                'Find files at display and cleanup
                protocol.DeleteDirectory(DisplayBuildDirectory)

                Dim foundFileCount As Integer = 0

                If (foundFileCount > 0) Then
                    ReportProgress("Copying existing files at display")
                    protocol.CopyFiles(FoundListFileName, DisplayBuildDirectory)

                    foundFileCount = protocol.FindFiles(SearchListFileName, FoundListFileName, {DisplayBuildDirectory})
                End If

                ' The upload package is a copy inside the temp folder, so the caller's collection
                ' file is never modified.
                displayCollectionPath = System.IO.Path.Combine(tempPath, DisplayCollectionFileName)
                ' Overwrite is permitted because this name may already exist in the freshly
                ' created temp folder.
                System.IO.File.Copy(fileConfig, displayCollectionPath, True) 'copy the display backup collection package into the zip file to upload to the Display

                ' The package is uploaded and unpacked into build unless the number of found files
                ' equals the number of file entries in the collection.
                If (foundFileCount <> fileList.Count) Then
                    If (foundFileCount > 0) Then
                        Dim receivedFoundList As Boolean = False
                        ReportProgress("Receiving list of copied files")
                        searchPath = System.IO.Path.Combine(tempPath, FoundListFileName)
                        protocol.ReceiveFile(searchPath, FoundListFileName).
                            SubscribeAndWait(
                                Sub(result As Either(Of FileTransferStatus, String))
                                    result.Switch(
                                        Sub(fts As FileTransferStatus)
                                            ReportFileTransferTime("Receving list of copied files", fts)
                                        End Sub,
                                        Sub(r As String)
                                            If (String.Equals(FoundListFileName, r, StringComparison.OrdinalIgnoreCase)) Then
                                                receivedFoundList = True
                                            End If
                                        End Sub)
                                End Sub, protocol.Cancelled
                           )
                        If Not receivedFoundList Then
                            Throw New ReceiveFailedException("Did not receive the found list file from the display.", FoundListFileName)
                        End If

                        ReportProgress("Building temporary zip file")
                        Using zip As New ICSharpCode.SharpZipLib.Zip.ZipFile(displayCollectionPath)
                            'Remove what is already at the display
                            zip.BeginUpdate()
                            For Each fname As String In From line As String In File.ReadLines(searchPath)
                                                        Select System.IO.Path.GetFileName(line.Split(";"c)(3)).Trim()
                                If zip.FindEntry(fname, False) >= 0 Then
                                    zip.Delete(fname)
                                End If
                            Next
                            zip.CommitUpdate()
                        End Using
                    End If

                    ReportProgress("Sending new files to display")
                    ' The copied package is uploaded under the fixed name newCollection.zip, which
                    ' the following unzip call refers to.
                    protocol.SendFile(displayCollectionPath, DisplayCollectionFileName).SubscribeAndWait(
                        Sub(fts As FileTransferStatus)
                            ReportFileTransferTime("Sending new files to display", fts)
                        End Sub,
                         protocol.Cancelled)

                    ReportProgress("Decompressing files at the display")
                    ' The package is unpacked into build, which the later move promotes to new.
                    protocol.UnzipFile(DisplayCollectionFileName, DisplayBuildDirectory, False)
                End If

                ReportProgress("Moving new files at display")
                ' new is deleted before the move so that build can take its name; afterwards the
                ' display holds only the freshly built set under new.
                protocol.DeleteDirectory(DisplayNewDirectory)
                protocol.MoveDirectory(DisplayBuildDirectory, DisplayNewDirectory)
            Finally
                'Cleanup
                If (Not String.IsNullOrEmpty(tempPath)) AndAlso Directory.Exists(tempPath) Then
                    ' Recursive delete removes the search list, the copied zip and anything else
                    ' written to the temp folder.
                    Directory.Delete(tempPath, True)
                End If
            End Try
        End Sub

        Private Sub ReportFileTransferTime(message As String, status As FileTransferStatus)
            ' The invariant culture keeps the TimeRemaining text identical regardless of the
            ' service's regional settings.
            _progress.OnNext(New TargetProgressEventArgs(String.Format(CultureInfo.InvariantCulture, "{0} - estimated time remaining {1}", message, status.TimeRemaining), TransferStatus.Transferring))
        End Sub
    End Class


    ''' <summary>
    ''' Holds one run request; it sends no search list of its own, so its FindFiles calls use
    ''' whatever searchList.txt is already on the display, such as the one a transfer uploads.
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
            _progress.OnNext(New TargetProgressEventArgs(message, TransferStatus.Transferring))
        End Sub

        Private Sub ReportError([error] As Exception)
            _progress.OnNext(New TargetProgressEventArgs([error]))
        End Sub

        ''' <summary>
        ''' OperationCanceledException becomes a Cancelled progress event and any other exception an
        ''' error event, so nothing escapes to the transceiver from this method.
        ''' </summary>
        Public Sub Execute(protocol As IEthernetSshTransferProtocol)
            Try
                ReportProgress("Communicating to display")

                'Get the list of files from the collection
                Dim fileConfig As String
                Dim fileList As IEnumerable(Of TransferFileInfo)
                fileConfig = _fileNameResolver(_taskInfo.File)
                Using zip = New ZipFile(fileConfig)
                    fileList = (From entry As ZipEntry In CType(zip, IEnumerable)
                                Where entry.IsFile
                                Select New TransferFileInfo(entry.Name, entry.DateTime, entry.Size)).ToList()
                End Using

                ' Only the first .clt entry is used; its name later supplies the file name of the
                ' configuration to launch.
                Dim cltName As String = (From fileInfo In fileList
                                         Where String.Equals(System.IO.Path.GetExtension(fileInfo.Name), ".clt", StringComparison.OrdinalIgnoreCase)
                                        Select fileInfo.Name).FirstOrDefault()

                If String.IsNullOrEmpty(cltName) Then
                    ReportError(New InvalidOperationException("The specified collection does not have a CLT file."))
                    Exit Sub
                End If

                ReportProgress("Getting current configuration")
                Dim dispParams As DisplayParameters
                dispParams = protocol.GetCurrentParams()

                Dim searchDirs As String() = {"new"}
                Dim newdir, olddir As String
                ' A case-insensitive substring test picks the idle slot: a Config containing
                ' current1 makes current2 the target, and any other Config, including one naming
                ' neither slot, makes current1 the target.
                If dispParams.Config.IndexOf("current1", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    ReportProgress("Running from current1.")
                    newdir = "current2"
                    olddir = "current1"
                Else
                    ReportProgress("Running from current2.")
                    newdir = "current1"
                    olddir = "current2"
                End If

                ' When new holds every file, the generations shift: old2 is dropped, old1 becomes
                ' old2, the idle slot becomes old1 and new takes the idle slot's name, so the
                ' running slot is left untouched.
                If protocol.FindFiles(SearchListFileName, FoundListFileName, searchDirs) = fileList.Count Then
                    ReportProgress("Moving directories at the display")
                    protocol.DeleteDirectory("old2")
                    protocol.MoveDirectory("old1", "old2")
                    protocol.MoveDirectory(newdir, "old1")
                    protocol.MoveDirectory("new", newdir)
                Else
                    searchDirs = {olddir}
                    ' Finding the whole set in the running slot means the display already runs
                    ' this collection, so the method returns without launching anything.
                    If protocol.FindFiles(SearchListFileName, FoundListFileName, searchDirs) = fileList.Count Then
                        'Already running new configuration
                        ReportProgress("Is Running " & dispParams.Config)
                        Exit Sub
                    Else
                        searchDirs = {newdir}
                        ' The last fallback accepts a complete set already sitting in the idle
                        ' slot; anything short of that is raised as an exception that is not
                        ' retried.
                        If protocol.FindFiles(SearchListFileName, FoundListFileName, searchDirs) <> fileList.Count Then
                            Throw New SerialTransferNoRetryException("Missing design files on the display.")
                        End If
                    End If
                End If

                ' The .clt path is rebuilt beside the display executable; for executable
                ' C:\disp\run.exe, target slot current2 and entry sub/design.clt it gives
                ' C:\disp\current2\design.clt, because GetFileName drops the zip folder.
                fileConfig = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(dispParams.Executable), newdir, System.IO.Path.GetFileName(cltName))
                ReportProgress(String.Format(Globalization.CultureInfo.InvariantCulture, "Running new design at the display ({0})", fileConfig))
                ' The argument string quotes the whole -f switch with its path, for example
                ' "-fC:\disp\current2\design.clt" -s.
                protocol.RunProgram(dispParams.Executable, String.Format(Globalization.CultureInfo.InvariantCulture, """-f{0}"" -s", fileConfig))

                'Check status
                System.Threading.Thread.Sleep(3000)
                ' Stays Nothing only if every poll times out, which the check after the loop
                ' treats as failure.
                Dim curDisp As DisplayParameters = Nothing

                'Poll to see if the new program is running
                For n As Integer = 1 To 10
                    Try
                        ReportProgress(String.Format(Globalization.CultureInfo.InvariantCulture, "Check for new design - try: {0}", n))
                        ' The SSH connection is reopened before each query, and a TimeoutException
                        ' from the reopen or the query only skips that attempt while keeping the
                        ' previous reply.
                        protocol.ReOpenSshConnection()
                        curDisp = protocol.GetCurrentParams()
                        ReportProgress("Running " & curDisp.Config)
                        ' Success requires Config to equal the rebuilt path exactly, apart from
                        ' case; a reply naming the previous Config is logged as an old design and
                        ' any other reply as invalid.
                        If String.Equals(curDisp.Config, fileConfig, StringComparison.OrdinalIgnoreCase) Then
                            Exit For
                        ElseIf String.Equals(curDisp.Config, dispParams.Config, StringComparison.OrdinalIgnoreCase) Then
                            _trace.TraceEvent(TraceEventType.Verbose, 0, "Got an old design reply - try: {0}", n)
                        Else
                            _trace.TraceEvent(TraceEventType.Verbose, 0, "Invalid config name: " & curDisp.Config)
                        End If
                    Catch ex As TimeoutException
                    End Try
                    System.Threading.Thread.Sleep(3000)
                Next
                ' A missing or mismatched reply is reported as an error event, not thrown, so the
                ' directory rotation done above stays in place.
                If curDisp Is Nothing OrElse Not String.Equals(curDisp.Config, fileConfig, StringComparison.OrdinalIgnoreCase) Then
                    ReportError(New SerialCommandFailedException(5, "Not running new configuration"))
                End If
            Catch ex As OperationCanceledException
                ' Cancellation through the protocol's token ends here with the Cancelled status
                ' rather than as an error.
                _progress.OnNext(New TargetProgressEventArgs("Cancelled by user", TransferStatus.Cancelled))
            Catch ex As Exception
                _progress.OnNext(New TargetProgressEventArgs([ex]))
            End Try
        End Sub
    End Class

End Class

End Namespace
