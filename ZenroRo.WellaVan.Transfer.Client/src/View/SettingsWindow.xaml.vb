' Code-behind for a settings dialog. OK saves the SettingsViewModel found in DataContext and
' closes the window with a true result, and Cancel closes it with false. Advanced opens a popup of
' buttons, one per maintenance action, and each action receives the same view model. The actions
' move data and logs between local files and the service's LogManager: import and export through
' file dialogs, and bundling client and service logs into a zip that is either saved or uploaded
' over FTP. Client logs are read from Application.UserDirectory, and logs are pruned only after a
' copy or upload succeeds.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports ZenroRo.WellaVan.Transfer.Client.ViewModel
Imports ICSharpCode.SharpZipLib.Zip
Imports Microsoft.Win32

Namespace View
Partial Class SettingsWindow
    Private Const Filter As String = "Elite Transfer data files (*.etd)|*.etd"

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        btnOk.Focus() ' Give focus so bindings are updated
        ' If DataContext is not a SettingsViewModel, nothing is saved and the window stays open.
        Dim vm = TryCast(DataContext, SettingsViewModel)
        If vm IsNot Nothing Then
            vm.Save()
            DialogResult = True
            Close()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        DialogResult = False
        Close()
    End Sub

    Private Sub btnAdvanced_Click(sender As Object, e As RoutedEventArgs) Handles btnAdvanced.Click
        Dim vm = TryCast(DataContext, SettingsViewModel)
        If vm Is Nothing Then
            Return
        End If
        ' Each pair is a button caption and the action it runs; list order is the top-to-bottom
        ' order of the buttons.
        Dim actions As List(Of Tuple(Of String, Action(Of SettingsViewModel))) = New List(Of Tuple(Of String, Action(Of SettingsViewModel)))
        ' The actions need the service, so when it is not connected only a notice is shown and no
        ' popup is built.
        If vm.IsConnected Then
            AddAction(actions, "Import Tasks", AddressOf ImportTasks)
            AddAction(actions, "Import Data", AddressOf ImportData)
            AddAction(actions, "Export Data", AddressOf ExportData)
            AddAction(actions, "Copy Logs", AddressOf PromptCopyLog)
            AddAction(actions, "Upload Logs", AddressOf UploadLog)
            ' This entry is an instance method because the notifications window needs this window
            ' as its owner; the others are shared.
            AddAction(actions, "Notifications", AddressOf ShowNotificationsSettings)
            AddAction(actions, "Restart Service", AddressOf RestartService)
        Else
            MessageBox.Show("No service is connected.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        ' The popup is modal, centred on this window, and sized to fit its buttons. The buttons
        ' never close it, so it stays open until the user dismisses it.
        Dim popup As Window = New Window() With {
            .Owner = Me,
            .WindowStartupLocation = WindowStartupLocation.CenterOwner,
            .MinWidth = 100,
            .SizeToContent = SizeToContent.WidthAndHeight
        }
        Dim panel As StackPanel = New StackPanel()
        popup.Content = panel
        For Each actionButton In actions.Select(Function(action) MakeButton(action, vm))
            panel.Children.Add(actionButton)
        Next
        popup.ResizeMode = ResizeMode.NoResize
        popup.ShowDialog()
    End Sub

    Private Shared Sub AddAction(list As IList(Of Tuple(Of String, Action(Of SettingsViewModel))), name As String, action As Action(Of SettingsViewModel))
        list.Add(Tuple.Create(name, action))
    End Sub

    ''' <summary>
    ''' The click handler closes over param, so a button always acts on the view model captured when
    ''' the popup was built.
    ''' </summary>
    Private Shared Function MakeButton(action As Tuple(Of String, Action(Of SettingsViewModel)), param As SettingsViewModel) As Button
        Dim newButton As Button = New Button() With {
            .Content = action.Item1
        }
        AddHandler newButton.Click, (Sub() action.Item2.Invoke(param))
        Return newButton
    End Function

    Private Shared Sub ImportTasks(vm As SettingsViewModel)
        Import(Sub(s) vm.LogManager.ImportTasks(s))
    End Sub

    Private Shared Sub ImportData(vm As SettingsViewModel)
        Import(Sub(s) vm.LogManager.ImportData(s))
    End Sub

    ''' <summary>
    ''' Shared by both import actions. Only the target LogManager call differs, and it reads the
    ''' chosen file as a stream.
    ''' </summary>
    Private Shared Sub Import(importer As Action(Of Stream))
        Dim dialog As OpenFileDialog = New OpenFileDialog With {
            .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments),
            .Filter = Filter,
            .Title = "Select File to Import"
        }

        If Not dialog.ShowDialog() Then
            Return
        End If
        Try
            ' The file stream is disposed before the success message, so the file is no longer
            ' held open while the message is shown.
            Using st As Stream = dialog.OpenFile()
                importer(st)
            End Using
            MessageBox.Show("Data import completed.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As CommunicationException
            MessageBox.Show("Data could not be imported because the service could not be reached.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show("Data was not imported because: " & ex.Message, PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Shared Sub ExportData(vm As SettingsViewModel)
        Dim dialog As SaveFileDialog = New SaveFileDialog With {
            .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments),
            .Filter = Filter,
            .Title = "Select Export Location"
        }

        If Not dialog.ShowDialog() Then
            Return
        End If
        ' The outer handler covers opening the chosen file. The inner handler only catches service
        ' communication failures during the copy, and any other error falls through to the outer
        ' one.
        Try
            Using fs As Stream = dialog.OpenFile()
                Try
                    Using source = vm.LogManager.ExportData()
                        source.CopyTo(fs)
                    End Using
                    MessageBox.Show("Data export completed.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                Catch ex As CommunicationException
                    MessageBox.Show("Data could not be exported because the service could not be reached.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End Using
        Catch ex As Exception
            MessageBox.Show("Data was not exported because: " & ex.Message, PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ShowNotificationsSettings(vm As SettingsViewModel)
        ' The signature matches Action(Of SettingsViewModel) so this can sit in the action list.
        ' The notifications view model comes from the running application, not from vm.
        Dim nvm As NotificationViewModel = CType(Application.Current, Application).CreateNotificationViewModel()
        Dim dialog As New NotificationsWindow With {
            .Owner = Me,
            .DataContext = nvm
        }
        dialog.ShowDialog()
    End Sub

    ''' <summary>
    ''' Errors are not handled here, and nothing is shown when the call returns.
    ''' </summary>
    Private Shared Sub RestartService(vm As SettingsViewModel)
        vm.LogManager.RestartService()
    End Sub

    ''' <summary>
    ''' Order matters: logs are checked, zipped to the chosen file, and that file is closed before
    ''' anything is deleted. Cancelling the dialog returns before any deletion.
    ''' </summary>
    Private Shared Sub PromptCopyLog(vm As SettingsViewModel)
        Try
            If LogsExist(vm, Application.UserDirectory) Then
                Dim dialog As SaveFileDialog = New SaveFileDialog With {
                    .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments),
                    .Filter = "Zip files (*.zip)|*.zip",
                    .FileName = "TransferLogs.zip",
                    .Title = "Select Log Location"
                }

                If Not dialog.ShowDialog() Then
                    Return
                End If
                Using fs As Stream = dialog.OpenFile()
                    ZipLogFiles(vm, fs, Application.UserDirectory)
                End Using
                MessageBox.Show("The logs were copied successfully.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                DeleteLogFiles(vm, Application.UserDirectory)
            Else
                MessageBox.Show("There are no logs to copy.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        Catch ex As System.Security.SecurityException
            MessageBox.Show(My.Resources.Resources.FileWriteSecurityExceptionMessage, PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Catch ex As UnauthorizedAccessException
            MessageBox.Show(My.Resources.Resources.FileWriteSecurityExceptionMessage, PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Catch ex As CommunicationException
            MessageBox.Show("The logs could not be copied because the service could not be reached.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The zip is built fully in memory before any network use. A failure while reading logs or
    ''' talking to the service returns early, so nothing is uploaded and nothing is deleted.
    ''' </summary>
    Private Shared Sub UploadLog(vm As SettingsViewModel)
        If LogsExist(vm, Application.UserDirectory) Then
            Using ms As MemoryStream = New MemoryStream()
                Try
                    ZipLogFiles(vm, ms, Application.UserDirectory)
                Catch ex As System.Security.SecurityException
                    MessageBox.Show(My.Resources.Resources.FileReadSecurityExceptionMessage, PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Return
                Catch ex As UnauthorizedAccessException
                    MessageBox.Show(My.Resources.Resources.FileReadSecurityExceptionMessage, PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Return
                Catch ex As CommunicationException
                    MessageBox.Show("The logs could not be uploaded because the service could not be reached.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End Try
                ' The file name carries the current UTC time to the second, so two uploads within
                ' the same second get the same name.
                Dim address As String = String.Format(CultureInfo.InvariantCulture, "ftp://files.vendor.example/TransferLogsD{0:yyMMddTHHmmss}.zip", DateTime.UtcNow)
                Try
                    Dim request As FtpWebRequest = CType(WebRequest.Create(address), FtpWebRequest)
                    request.Credentials = New NetworkCredential("<ftp-user>", "<ftp-password>")
                    request.KeepAlive = False
                    request.UseBinary = True
                    request.Method = "STOR"
                    Using ns As Stream = request.GetRequestStream()
                        ' MemoryStream.WriteTo writes the whole buffer whatever the current
                        ' Position is, so the position left at the end by zipping does not matter.
                        ms.WriteTo(ns)
                    End Using
                Catch ex As WebException
                    MessageBox.Show(String.Format(CultureInfo.InvariantCulture, My.Resources.Resources.FtpFailedMessage, ex.Message), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Return
                Catch ex As InvalidOperationException
                    MessageBox.Show(String.Format(CultureInfo.InvariantCulture, My.Resources.Resources.FtpFailedMessage, ex.Message), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Return
                End Try
            End Using
            ' Reached only when no upload error returned early. The memory stream is already
            ' disposed by this point.
            MessageBox.Show("The logs were uploaded successfully.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            DeleteLogFiles(vm, Application.UserDirectory)
        Else
            MessageBox.Show("There are no logs to upload.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    Private Shared Function LogsExist(vm As SettingsViewModel, directory As String) As Boolean
        ' Client logs are checked first. The service is asked for log names only when the
        ' directory is blank, missing, or has no .log files.
        If Not String.IsNullOrWhiteSpace(directory) AndAlso IO.Directory.Exists(directory) AndAlso IO.Directory.EnumerateFiles(directory, "*.log").Any() Then
            Return True
        End If
        If vm.LogManager.GetLogNames().Any() Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The client logs; none where the directory is blank or missing, which LogsExist allows.
    ''' </summary>
    Private Shared Function ClientLogFiles(directory As String) As String()
        Return If(Not String.IsNullOrWhiteSpace(directory) AndAlso IO.Directory.Exists(directory), IO.Directory.GetFiles(directory, "*.log"), New String() {})
    End Function

    Private Shared Sub ZipLogFiles(vm As SettingsViewModel, stream As Stream, directory As String)
        Dim files() As String = ClientLogFiles(directory)
        ' IsStreamOwner is False, so disposing the zip writes the archive's closing records but
        ' leaves the caller's stream open. UploadLog depends on this to send the memory stream
        ' afterwards.
        Using zip As ZipOutputStream = New ZipOutputStream(stream)
            zip.IsStreamOwner = False
            For Each logFile In files
                ' ReadWrite sharing lets a log that is still open for writing be read.
                Using current As FileStream = New FileStream(logFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    ' Client logs go under Client\ and service data goes under Service\, so files
                    ' with the same name from the two sides do not collide.
                    PutNextEntry(zip, "Client\" & IO.Path.GetFileName(logFile), current)
                End Using
            Next
            If Not vm.LogManager Is Nothing Then
                ' If the service drops out partway, the error is passed to the caller, which reports
                ' the failure and keeps the logs.
                Dim logs As String() = vm.LogManager.GetLogNames()
                For Each log In logs
                    Using data As Stream = vm.LogManager.GetLogData(log)
                        ' Service log names are stored with a .log extension added.
                        PutNextEntry(zip, "Service\" & log & ".log", data)
                    End Using
                Next
                Using taskData As Stream = vm.LogManager.GetTaskData
                    PutNextEntry(zip, "Service\tasks.xml", taskData)
                End Using
                Using targetData As Stream = vm.LogManager.GetTargetData
                    PutNextEntry(zip, "Service\targets.xml", targetData)
                End Using
            End If
        End Using
    End Sub

    Private Shared Sub PutNextEntry(zip As ZipOutputStream, name As String, data As Stream)
        ' Each entry is closed before the next one is started. CloseEntry finishes that entry's
        ' data in the archive.
        zip.PutNextEntry(New ZipEntry(name))
        data.CopyTo(zip)
        zip.CloseEntry()
    End Sub

    Private Shared Sub DeleteLogFiles(vm As SettingsViewModel, directory As String)
        ' Client logs are sorted newest first and the two most recent are kept. For example, with
        ' five logs the three oldest are deleted.
        For Each info In (From name In ClientLogFiles(directory) Select New IO.FileInfo(name)).OrderByDescending(Function(fileInfo) fileInfo.LastWriteTime).Skip(2)
            Try
                IO.File.Delete(info.FullName)
            Catch ex As UnauthorizedAccessException
            Catch ex As IOException
            End Try
        Next
        ' Service logs are deleted through LogManager after the client files, and only when a
        ' LogManager is present.
        If Not vm.LogManager Is Nothing Then vm.LogManager.DeleteLogs()
    End Sub

End Class
End Namespace
