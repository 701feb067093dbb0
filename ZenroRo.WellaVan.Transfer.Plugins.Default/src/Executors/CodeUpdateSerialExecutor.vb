Imports System.ComponentModel.Composition
Imports System.IO.Ports
Imports System.Globalization
Imports System.IO
Imports System.Reactive.Disposables
Imports System.Reactive.Linq
Imports System.Security.Cryptography
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports ICSharpCode.SharpZipLib.Zip

Namespace Executors
    ''' <summary>
    ''' Defines a put (to display) of a file transfer to an serial connected target via a serial port.
    ''' </summary>
    <TransferExecutor("Code Update", "Serial", 0)>
    Public NotInheritable Class CodeUpdateSerialExecutor
        Inherits RunnableTransferExecutor(Of FileTaskInfo, SerialTargetInfo, SerialPort)

        Private Const KeyFileName = "CodeUpdate.upk"
        Private Shared ReadOnly BaseDir As String = System.IO.Path.Combine(ZenroRo.PathHelper.ApplicationDirectory, "CodeUpdate")

        ''' <summary>
        ''' Transfers the code update package to the display.
        ''' </summary>
        ''' <param name="taskInfo">The task info.</param>
        ''' <param name="targetInfo">The target info.</param>
        ''' <param name="targetPort">The target port.</param>
        ''' <param name="fileNameResolver">The file name resolver.</param>
        ''' <returns>The observable progress.</returns>
        Protected Overrides Function ExecuteSpecific(taskInfo As FileTaskInfo, targetInfo As SerialTargetInfo, targetPort As SerialPort, fileNameResolver As Func(Of TaskFile, String)) As IObservable(Of TargetProgressEventArgs)
            Return Observable.Create(Function(observer As IObserver(Of TargetProgressEventArgs))
                                         ' Create a new overall cancellation switch.
                                         Dim cancellation = New CancellationDisposable()
                                         Dim state = New TransferState(taskInfo, fileNameResolver, observer)
                                         Dim tx = New FileSerialDisplayTransceiver(targetPort, targetInfo)

                                         tx.ProgressBlockSize = 10240
                                         tx.UseUtcFileTime = False
                                         tx.PerformAsyncOperation(AddressOf state.Execute, cancellation.Token, observer)

                                         Return New CompositeDisposable(cancellation, tx)
                                     End Function)

        End Function

        ''' <summary>
        ''' Runs the actual exe at the display.
        ''' </summary>
        ''' <param name="taskInfo">The task info.</param>
        ''' <param name="targetInfo">The target info.</param>
        ''' <param name="targetPort">The target port.</param>
        ''' <param name="fileNameResolver">The file name resolver.</param>
        ''' <returns>The observable progress.</returns>
        Protected Overrides Function RunSpecific(taskInfo As FileTaskInfo, targetInfo As SerialTargetInfo, targetPort As SerialPort, fileNameResolver As Func(Of TaskFile, String)) As IObservable(Of TargetProgressEventArgs)
            Return Observable.Create(Function(observer As IObserver(Of TargetProgressEventArgs))
                                         ' Create a new overall cancellation switch.
                                         Dim cancellation = New CancellationDisposable()
                                         Dim state = New RunState(taskInfo, fileNameResolver, observer)
                                         Dim tx = New FileSerialDisplayTransceiver(targetPort, targetInfo)

                                         tx.PerformAsyncOperation(AddressOf state.Execute, cancellation.Token, observer)

                                         Return New CompositeDisposable(cancellation, tx)
                                     End Function)

        End Function

        ''' <summary>
        ''' Verifies the given package file.
        ''' </summary>
        ''' <param name="fileName">The package file name.</param>
        ''' <returns>The name of the executable file in the package.</returns>
        Private Shared Function VerifyPackage(fileName As String) As String
            Dim package_file_name As String

            Using provider = New RSACryptoServiceProvider(512) With {.PersistKeyInCsp = False}
                Using key_stream = New FileOrResourceStream(KeyFileName, BaseDir, GetType(CodeUpdateSerialExecutor).Assembly, "ZenroRo.WellaVan.Transfer.Plugins.Default")
                    Using tr = New StreamReader(key_stream)
                        provider.FromXmlString(tr.ReadToEnd())
                    End Using
                End Using

                Using instr = New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using zis = New ZipInputStream(instr)
                        Dim item_cache = New Dictionary(Of String, Tuple(Of Byte(), Byte()))()
                        Dim ze As ZipEntry = zis.GetNextEntry()

                        While ze IsNot Nothing
                            Dim buf(0 To CInt(ze.Size - 1)) As Byte
                            zis.Read(buf, 0, buf.Length)

                            If String.Equals(IO.Path.GetExtension(ze.Name), ".signature") Then
                                Dim base_file_name = IO.Path.GetFileNameWithoutExtension(ze.Name)

                                If item_cache.ContainsKey(base_file_name) Then
                                    item_cache(base_file_name) = New Tuple(Of Byte(), Byte())(item_cache(base_file_name).Item1, buf)
                                Else
                                    item_cache.Add(base_file_name, New Tuple(Of Byte(), Byte())(Nothing, buf))
                                End If
                            Else
                                If item_cache.ContainsKey(ze.Name) Then
                                    item_cache(ze.Name) = New Tuple(Of Byte(), Byte())(buf, item_cache(ze.Name).Item2)
                                Else
                                    item_cache.Add(ze.Name, New Tuple(Of Byte(), Byte())(buf, Nothing))
                                End If
                            End If

                            zis.CloseEntry()
                            ze = zis.GetNextEntry()
                        End While

                        If item_cache.Count <> 1 Then Throw New InvalidPackageException("The package does not contain the correct number of files.", fileName)

                        Dim item = item_cache.First()
                        If Not provider.VerifyData(item.Value.Item1, New SHA1CryptoServiceProvider(), item.Value.Item2) Then Throw New InvalidPackageException("The package file does not contain a valid signature.", fileName)
                        package_file_name = item.Key
                    End Using
                End Using
            End Using

            Return package_file_name
        End Function

        ''' <summary>
        ''' Transfer state.
        ''' </summary>
        Private NotInheritable Class TransferState
            Private ReadOnly _info As FileTaskInfo
            Private ReadOnly _fileNameResolver As Func(Of TaskFile, String)
            Private ReadOnly _progress As IObserver(Of TargetProgressEventArgs)

            Private Const SearchListFileName = "searchList.txt"
            Private Const FoundListFileName = "foundList.txt"
            Private Const SearchDirs = "temp"

            ''' <summary>
            ''' Initializes a new instance of the <see cref="TransferState"/> class.
            ''' </summary>
            ''' <param name="info">The info.</param>
            ''' <param name="fileNameResolver">The file name resolver.</param>
            ''' <param name="progress">The progress.</param>
            Public Sub New(info As FileTaskInfo, fileNameResolver As Func(Of TaskFile, String), progress As IObserver(Of TargetProgressEventArgs))
                _info = info
                _fileNameResolver = fileNameResolver
                _progress = progress
            End Sub

            ''' <summary>
            ''' Reports the progress.
            ''' </summary>
            ''' <param name="message">The message.</param>
            Private Sub ReportProgress(message As String)
                _progress.OnNext(New TargetProgressEventArgs(message, TransferStatus.InProgress))
            End Sub

            ''' <summary>
            ''' Executes the transfer.
            ''' </summary>
            ''' <param name="protocol">The transfer protocol to use.</param>
            Public Sub Execute(protocol As ISerialTransferProtocol)
                Dim upload_dir As String = Nothing
                Dim search_list_file As String = Nothing
                Dim local_file = _fileNameResolver(_info.File)

                VerifyPackage(local_file)

                Try
                    Do
                        upload_dir = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
                    Loop While IO.Directory.Exists(upload_dir)
                    IO.Directory.CreateDirectory(upload_dir)

                    search_list_file = IO.Path.Combine(upload_dir, SearchListFileName)
                    File.WriteAllLines(search_list_file, TransferFileInfo.ApplyDstOffsets({TransferFileInfo.FromFile(local_file)}).Select(Function(f As TransferFileInfo) (String.Join(";", f.Name, f.Date.ToString("MM/dd/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture), f.Size.ToString(CultureInfo.InvariantCulture)))))
                    ReportProgress("Checking for existing files")
                    protocol.SendFile(search_list_file, SearchListFileName).SubscribeAndWait(Sub(fts) ReportFileTransferTime("Checking for existing files", fts), protocol.Cancelled)

                    Dim package_file = IO.Path.ChangeExtension(IO.Path.GetFileName(_info.File.Name), "zip")

                    If protocol.FindFiles(SearchListFileName, FoundListFileName, {SearchDirs}) = 0 Then
                        ' There can be tons of junk that builds up, get rid of it all
                        protocol.DeleteDirectory(SearchDirs)

                        ' Transfer the file.
                        protocol.SendFile(local_file, package_file).SubscribeAndWait(Sub(fts) ReportFileTransferTime("Sending new files to display", fts), protocol.Cancelled)
                    End If

                    ReportProgress("Decompressing files at the display")
                    protocol.UnzipFile(package_file, SearchDirs, False)
                Finally
                    If Not String.IsNullOrEmpty(upload_dir) AndAlso IO.Directory.Exists(upload_dir) Then IO.Directory.Delete(upload_dir, True)
                End Try
            End Sub

            Private Sub ReportFileTransferTime(message As String, status As FileTransferStatus)
                _progress.OnNext(New TargetProgressEventArgs(String.Format(CultureInfo.InvariantCulture, "{0} - estimated time remaining {1}", message, status.TimeRemaining), TransferStatus.InProgress))
            End Sub
        End Class

        ''' <summary>
        ''' Run state.
        ''' </summary>
        Private NotInheritable Class RunState
            Private ReadOnly _info As FileTaskInfo
            Private ReadOnly _fileNameResolver As Func(Of TaskFile, String)
            Private ReadOnly _progress As IObserver(Of TargetProgressEventArgs)

            ''' <summary>
            ''' Initializes a new instance of the <see cref="RunState"/> class.
            ''' </summary>
            ''' <param name="info">The info.</param>
            ''' <param name="fileNameResolver">The file name resolver.</param>
            ''' <param name="progress">The progress.</param>
            Public Sub New(info As FileTaskInfo, fileNameResolver As Func(Of TaskFile, String), progress As IObserver(Of TargetProgressEventArgs))
                _info = info
                _fileNameResolver = fileNameResolver
                _progress = progress
            End Sub

            ''' <summary>
            ''' Reports the progress.
            ''' </summary>
            ''' <param name="message">The message.</param>
            Private Sub ReportProgress(message As String)
                _progress.OnNext(New TargetProgressEventArgs(message, TransferStatus.InProgress))
            End Sub

            ''' <summary>
            ''' Runs the program of the package at the display.
            ''' </summary>
            ''' <param name="protocol">The transfer protocol to use.</param>
            Public Sub Execute(protocol As ISerialTransferProtocol)
                Dim exe_file = VerifyPackage(_fileNameResolver(_info.File))
                ReportProgress("Communicating to display")
                ReportProgress("Running exe at the display")
                protocol.RunProgram(IO.Path.Combine("temp", IO.Path.GetFileName(exe_file)), String.Empty)
            End Sub
        End Class
    End Class
End Namespace
