' Hosts the main window: it wires toolbar buttons and context-menu routed commands to the shared
' application object and the MainWindowViewModel held in DataContext, and adds a web download that
' fetches a JSON file list and mirrors it into a local folder. Task commands go through
' ExecuteViewModelTaskAction, which turns any thrown exception into a Disconnected status and a
' trace entry instead of letting it escape. Dialogs are shown modally, owned by this window and
' centred on it. The download runs asynchronously and is guarded by the _inDownload flag, and its
' result is shown on the UI thread once it finishes.
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services
Imports ZenroRo.WellaVan.Transfer.Client.Model
Imports ZenroRo.WellaVan.Transfer.Client.ViewModel
Imports ZenroRo.UI
Imports System.Net
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
Imports System.Configuration
Imports System.Reflection
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging

Namespace View
Partial Class MainWindow
    Inherits Window

    Private Shared ReadOnly _trace As TraceSource = New TraceSource("ZenroRo.WellaVan.Transfer.Client")
    ''' <summary>
    ''' The current WPF application cast to the project's own Application type, which supplies the
    ''' view-model factories and refresh calls used by every handler.
    ''' </summary>
    Private app As Application = CType(System.Windows.Application.Current, Application)
	Public Property LogManager As IServiceLogManager
	''' <summary>
	''' Download gate: 0 when idle, 1 while GetData is running. It is set through
	''' Interlocked.Exchange and reset by the download continuation.
	''' </summary>
	Private _inDownload As Integer

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Class handlers apply to every TextBox in the process, not just this window, so any text
        ' box selects its whole content when it gains keyboard focus or mouse capture.
        EventManager.RegisterClassHandler(GetType(TextBox), [UIElement].GotKeyboardFocusEvent, New RoutedEventHandler(AddressOf TextBox_SelectAll))
        EventManager.RegisterClassHandler(GetType(TextBox), [UIElement].GotMouseCaptureEvent, New RoutedEventHandler(AddressOf TextBox_SelectAll))
        Dim ver = Assembly.GetEntryAssembly().GetName().Version
        Me.Title += String.Format(Globalization.CultureInfo.CurrentCulture, " v{0}.{1}.{2}", ver.Major, ver.Minor, ver.Build)
    End Sub

    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        CType(DataContext, MainWindowViewModel).UpdateSettings()
    End Sub

    Private Shared Sub TextBox_SelectAll(sender As Object, e As RoutedEventArgs)
        Dim watermarkTextBox = TryCast(sender, Microsoft.Windows.Controls.WatermarkTextBox)
        ' A WatermarkTextBox inside a DateTimeUpDown template is left alone, so that control keeps
        ' its own caret handling rather than selecting all text.
        Dim templated = watermarkTextBox IsNot Nothing AndAlso TypeOf watermarkTextBox.TemplatedParent Is Microsoft.Windows.Controls.DateTimeUpDown

        If templated Then Return
        DirectCast(sender, TextBox).SelectAll()
    End Sub

#Region "App bar buttons"

    Private Sub btnNewTask_Click(sender As Object, e As RoutedEventArgs) Handles btnNewTask.Click
        Dim addTaskWindow As New AddTaskWindow() With {
            .DataContext = app.CreateAddTaskViewModel(Nothing),
            .Owner = Me, .WindowStartupLocation = WindowStartupLocation.CenterOwner}
        addTaskWindow.ShowDialog()
    End Sub

    Private Sub btnDisplays_Click(sender As Object, e As RoutedEventArgs) Handles btnDisplays.Click
        Dim targetsWindow As New TargetsWindow()
        ' The button stays disabled from the click until the targets dialog closes, which prevents
        ' a second refresh or a second dialog.
        btnDisplays.IsEnabled = False
        ' The continuation runs on the UI thread whether the refresh completed or faulted, so the
        ' dialog opens in both cases. Items are refreshed after it closes so that target edits
        ' show up in the main list.
        app.RefreshTargetsOnly().ContinueWith(Sub(t)
                                                  targetsWindow.DataContext = app.CreateTargetsViewModel()
                                                  targetsWindow.Owner = Me
                                                  targetsWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner
                                                  targetsWindow.ShowDialog()
                                                  btnDisplays.IsEnabled = True
                                                  app.RefreshItems()
                                              End Sub, TaskScheduler.FromCurrentSynchronizationContext())

    End Sub

    Private Sub btnSettings_Click(sender As Object, e As RoutedEventArgs) Handles btnSettings.Click
        Dim settingsWindow As New SettingsWindow()
        Dim settings = app.CreateSettingsViewModel()
        settingsWindow.DataContext = settings
        settingsWindow.Owner = Me
        settingsWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner
        settingsWindow.ShowDialog()
    End Sub

    Private Sub btnDownloadFromWeb_Click(sender As Object, e As RoutedEventArgs) Handles btnDownloadFromWeb.Click
		' Exchange returns the previous value, so only a click that finds 0 starts a download;
		' clicks made while one is running do nothing.
		If Interlocked.Exchange(_inDownload, 1) = 0 Then
			GetData(). _
				ContinueWith(Sub(t As Task(Of String))
								 If t.IsFaulted Then
									 ' Only the first inner exception's message is shown, because
									 ' the task wraps failures in an AggregateException.
									 MessageBox.Show(t.Exception.InnerException.Message, "Download Result:", MessageBoxButton.OK, MessageBoxImage.Error)
								 Else
									 MessageBox.Show(t.Result, "Download Result:", MessageBoxButton.OK, MessageBoxImage.Information)
								 End If
								 ' Clearing the flag here, after the message box closes, lets the
								 ' next click start a new download.
								 _inDownload = 0
							 End Sub, TaskScheduler.FromCurrentSynchronizationContext())
		End If
    End Sub

    Private Sub btnAbout_Click(sender As Object, e As RoutedEventArgs) Handles btnAbout.Click
        Dim dialog As New AboutWindow() With {.Description = My.Resources.AboutWindowDescription}

        ' The pack URI loads the icon embedded in the application, and the frame with the greatest
        ' height is chosen so the About dialog gets the largest image.
        Dim decoder = New IconBitmapDecoder(New Uri("pack://application:,,,/Translator.ico", UriKind.RelativeOrAbsolute), BitmapCreateOptions.None, BitmapCacheOption.Default)
        Dim maxHeight = decoder.Frames.Max(Function(f) f.Height)
        dialog.Image = decoder.Frames.First(Function(f) f.Height = maxHeight)
        dialog.ShowDefaultCopyLogs = False

        dialog.Owner = Me
        dialog.ShowDialog()
    End Sub

    Private Sub OnCanExecuteRefresh(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim vm = CType(DataContext, MainWindowViewModel)
        ' Refresh is disabled while there is no view model and while a connection attempt is in
        ' progress. Marking the event handled stops the query from bubbling further.
        e.CanExecute = vm IsNot Nothing AndAlso vm.ConnectionStatus <> ConnectionStatus.Connecting
        e.Handled = True
    End Sub

    Private Sub OnExecuteRefresh(sender As Object, e As ExecutedRoutedEventArgs)
        app.RefreshItems()
    End Sub

#End Region

#Region "Context menu commands"

    Private Sub OnCanExecuteTaskCommand(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = TypeOf e.Parameter Is ZenroRo.WellaVan.Transfer.Core.Task
    End Sub

    Private Sub OnCanExecutePlay(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim task = TryCast(e.Parameter, ZenroRo.WellaVan.Transfer.Core.Task)
        ' Run is allowed only for a Task that has at least one target or is flagged to run without
        ' targets.
        e.CanExecute = task IsNot Nothing AndAlso (task.Targets.Count > 0 OrElse task.RunsWithoutTargets)
    End Sub

    Private Sub OnCanExecuteFastForward(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim task = TryCast(e.Parameter, ZenroRo.WellaVan.Transfer.Core.Task)
        e.CanExecute = (task IsNot Nothing)
    End Sub

    Private Sub OnExecuteDelete(sender As Object, e As ExecutedRoutedEventArgs)
        ExecuteViewModelTaskAction(e.Parameter, "Delete task", Sub(vm, t) vm.Delete(t))
    End Sub

    Private Sub OnExecuteProperties(sender As Object, e As ExecutedRoutedEventArgs)
        Dim window As New AddTaskWindow() With {
            .DataContext = app.CreateAddTaskViewModel(CType(e.Parameter, ZenroRo.WellaVan.Transfer.Core.Task)),
            .Owner = Me, .WindowStartupLocation = WindowStartupLocation.CenterOwner}
        window.ShowDialog()
    End Sub

    Private Sub OnCanExecuteTaskStatusCommand(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = TypeOf e.Parameter Is Model.TaskStatus
    End Sub

    Private Sub OnExecuteZoom(sender As Object, e As ExecutedRoutedEventArgs)
        Dim status = CType(e.Parameter, Model.TaskStatus)
        status.ShowInfo = Not status.ShowInfo
    End Sub

    Private Sub OnExecuteNextTrack(sender As Object, e As ExecutedRoutedEventArgs)
        ExecuteViewModelTaskAction(e.Parameter, "Skip run", Sub(vm, t) vm.SkipRun(t))
    End Sub

    Private Sub OnExecuteStop(sender As Object, e As ExecutedRoutedEventArgs)
        ExecuteViewModelTaskAction(e.Parameter, "Stop task", Sub(vm, t) vm.[Stop](t))
    End Sub

    Private Sub OnExecutePlay(sender As Object, e As ExecutedRoutedEventArgs)
        ExecuteViewModelTaskAction(e.Parameter, "Run immediately", Sub(vm, t) vm.RunImmediately(t))
    End Sub

    Private Sub OnExecuteFastForward(sender As Object, e As ExecutedRoutedEventArgs)
        ExecuteViewModelTaskAction(e.Parameter, "Force transfer", Sub(vm, t) vm.ForceTransfer(t))
    End Sub

    Private Sub OnExecuteRecord(sender As Object, e As ExecutedRoutedEventArgs)
        MessageBox.Show("Logs not yet provided.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Private Sub OnCanExecuteRunToTarget(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim target = TryCast(e.Parameter, Model.TargetStatus)
        If target IsNot Nothing Then
            ' Only targets that are UpToDate or Queued may be run. The Execute handler repeats the
            ' same check because the state can change between the query and the click.
            e.CanExecute = target.Status = WellaVan.Transfer.Core.TransferStatus.UpToDate OrElse target.Status = WellaVan.Transfer.Core.TransferStatus.Queued
            Return
        End If

        Dim group = TryCast(e.Parameter, TargetGroupStatus)
        ' A group is enabled as soon as it has children, even if none of them is in a runnable
        ' state; in that case the Execute handler runs nothing.
        e.CanExecute = group IsNot Nothing AndAlso group.Children.Count > 0
    End Sub

    Private Sub OnExecuteRunToTarget(sender As Object, e As ExecutedRoutedEventArgs)
        Dim vm = CType(DataContext, MainWindowViewModel)

        Dim targetStatus = TryCast(e.Parameter, TargetStatus)
        If targetStatus IsNot Nothing Then
            If targetStatus.Status = WellaVan.Transfer.Core.TransferStatus.UpToDate OrElse targetStatus.Status = WellaVan.Transfer.Core.TransferStatus.Queued Then
                vm.RunTarget(targetStatus.Task, targetStatus.Id)
            End If
        Else
            Dim group = TryCast(e.Parameter, TargetGroupStatus)
            If group IsNot Nothing Then
                Dim statuses = group.Children
                ' Each child in a runnable state is started on its own through RunTarget; children
                ' in other states are skipped.
                For Each trg In statuses.Where(Function(c) c.Status = WellaVan.Transfer.Core.TransferStatus.UpToDate OrElse c.Status = WellaVan.Transfer.Core.TransferStatus.Queued)
                    vm.RunTarget(trg.Task, trg.Id)
                Next
            End If
        End If
    End Sub

    Private Sub OnCanUpdateFiles(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim status = TryCast(e.Parameter, Model.TaskStatus)
        e.CanExecute = status IsNot Nothing AndAlso status.HasModifiedFile
    End Sub

    Private Sub OnExecuteUpdateFiles(sender As Object, e As ExecutedRoutedEventArgs)
        Dim status = TryCast(e.Parameter, Model.TaskStatus)
        If status IsNot Nothing Then
            ExecuteViewModelTaskAction(status.Task, "Update Files", Sub(vm, t) vm.UpdateFiles(t.Id))
            ' The modified flag is cleared even if UpdateFiles threw, because
            ' ExecuteViewModelTaskAction catches the exception and does not rethrow it.
            status.HasModifiedFile = False
        End If
    End Sub

    ''' <summary>
    ''' Parameters that are not a Task are ignored without a message. A failure in the action is
    ''' reported through the view model's status fields and the trace source rather than a dialog.
    ''' </summary>
    Private Sub ExecuteViewModelTaskAction(parameter As Object, actionName As String, action As Action(Of MainWindowViewModel, ZenroRo.WellaVan.Transfer.Core.Task))
        Dim task = TryCast(parameter, ZenroRo.WellaVan.Transfer.Core.Task)
        If task Is Nothing Then Return

        Dim vm = CType(DataContext, MainWindowViewModel)
        Try
            action.Invoke(vm, task)
        Catch ex As Exception
            vm.ConnectionStatus = ConnectionStatus.Disconnected
            vm.LastTransferStatus = ex.Message
            _trace.TraceEvent(TraceEventType.Error, 0, "An error occurred while executing a task action: {0}", ex)
        End Try
    End Sub

    Private Sub ReorderTask(list As IList, toMove As Object, targetIndex As Integer)
        CType(DataContext, MainWindowViewModel).ReorderTask(list, toMove, targetIndex)
    End Sub

#End Region


	''' <summary>
	''' Mirrors the JSON returned by the content-list URL. The property names follow the JSON keys,
	''' count decides whether results are processed, and error is checked when count is zero.
	''' </summary>
	Public Class MyCeContentManagerInfo
		Public Property information As String
		Public Property count As Integer
		Public Property results As List(Of CollectionInfo)
		Public Property [error] As String
	End Class
	Public Class CollectionInfo
		Public Property name As String
		Public Property current_version As Integer
		Public Property checksum_sha256 As String
		Public Property last_updated As String
		Public Property download As String
	End Class

	''' <summary>
	''' Downloads every listed file whose local copy is missing or has a different last-write time
	''' than the server's last_updated value, and returns a line-per-file summary. Progress is
	''' written to LastTransferStatus as it goes.
	''' </summary>
	Private Async Function GetData() As Task(Of String)
		Dim vm = CType(DataContext, MainWindowViewModel)
		vm.LastTransferStatus = "Test 1"

		Dim setting As SettingsViewModel = app.CreateSettingsViewModel()
		Dim strLocalDirectory As String = setting.WebDirectory.Trim
		Dim strUrl As String = setting.WebUrlCE.Trim
		Dim strCustomerID As String = setting.CustomerID.Trim

		' A blank customer ID returns a message as the result, without any network call, so the
		' caller shows it as an informational result.
		If strCustomerID = "" Then Return "Customer ID can Not be blank.  Please Contact Northbridge for your Customer ID."
		' The configured URL is a template, and every "CUSTID" token in it is replaced with the
		' trimmed customer ID.
		strUrl = strUrl.Replace("CUSTID", strCustomerID)

		Dim summary As String = ""
		vm.LastTransferStatus = "Querying Web page at: " & DateTime.Now
		ServicePointManager.Expect100Continue = True
		' These ServicePointManager settings are process-wide, so they also apply to any other web
		' request the client makes afterwards.
		ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

		Using client As New WebClient()
			Dim strContentList As String = Await client.DownloadStringTaskAsync(strUrl)

			Dim MyFileList As MyCeContentManagerInfo = Newtonsoft.Json.JsonConvert.DeserializeObject(Of MyCeContentManagerInfo)(strContentList)
			If Not Directory.Exists(strLocalDirectory) Then
				Directory.CreateDirectory(strLocalDirectory)
			End If
			If MyFileList.count > 0 Then
				For Each entry As CollectionInfo In MyFileList.results
					Dim dt As DateTime
					Dim strMyDate As String = entry.last_updated
					' The last six characters are removed before parsing, so a 25-character value
					' leaves the 19 characters that match the colon-separated pattern. Entries
					' whose date does not parse are skipped without a summary line.
					Dim blnGoodDate As Boolean = DateTime.TryParseExact(strMyDate.Remove(strMyDate.Length - 6, 6), "yyyy:MM:dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AllowWhiteSpaces, dt)
					If blnGoodDate Then
						Dim strFilename As String = strLocalDirectory & "\" & entry.name
						' Entries whose name resolves outside the local directory, for example
						' through "..\" segments, are skipped without download or summary line.
						If Directory.Exists(strLocalDirectory) AndAlso IsInsideDirectory(strLocalDirectory, strFilename) Then
							If File.Exists(strFilename) Then
								' The exact match works because each download below stamps the
								' file with the parsed server time. An unchanged file is therefore
								' recognised on the next run, and any other time triggers a new
								' download.
								If File.GetLastWriteTime(strFilename) = dt Then
									vm.LastTransferStatus = "File already exists: " & entry.name
									summary &= "File already exists: " & entry.name & vbCrLf
								Else
									vm.LastTransferStatus = "Downloading file: " & entry.name
									Await client.DownloadFileTaskAsync(entry.download, strFilename)
									summary &= "Downloaded file: " & entry.name & vbCrLf
									vm.LastTransferStatus = "Downloaded file: " & entry.name
									File.SetLastWriteTime(strFilename, dt)
								End If
							Else
								vm.LastTransferStatus = "Downloading file: " & entry.name
								Await client.DownloadFileTaskAsync(entry.download, strFilename)
								summary &= "Downloaded file: " & entry.name & vbCrLf
								vm.LastTransferStatus = "Downloaded file: " & entry.name
								File.SetLastWriteTime(strFilename, dt)
							End If
						End If
					End If

				Next entry
			Else
				' With no results, the server's error text decides the message; any other response
				' is returned in full so the user sees it.
				If MyFileList.error.Contains("invalid request") Then
					summary = "No data found for CustomerID: " & strCustomerID
				Else
					summary = "Unknow error on request for list of files: " & strContentList
				End If
			End If
		End Using
		Return summary

	End Function

	Private Shared Function IsInsideDirectory(directoryPath As String, filePath As String) As Boolean
		Dim root As String = Path.GetFullPath(directoryPath)
		' A trailing separator is added before the prefix test, so a root of C:\Data does not also
		' accept C:\DataOld\file. The comparison ignores case to match the file system's usual
		' behaviour.
		If Not root.EndsWith(Path.DirectorySeparatorChar.ToString()) Then root &= Path.DirectorySeparatorChar
		Return Path.GetFullPath(filePath).StartsWith(root, StringComparison.OrdinalIgnoreCase)
	End Function

End Class
End Namespace
