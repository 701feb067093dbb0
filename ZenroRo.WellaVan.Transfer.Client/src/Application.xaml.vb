' Starts the desktop client and keeps its task and target lists in step with a remote transfer
' service. At startup it loads saved settings from the per-user folder, lets the first
' command-line argument override the service address, and composes plugin configurators through
' MEF. It then builds the service-client managers against that address and shows the main window.
' A refresh fetches targets, then tasks, then execution status, and applies the results to two
' observable collections through the UI scheduler. Manager add, remove and replace events are
' marshalled to the dispatcher, mirrored into those collections and passed to any configurator
' that is an item monitor.
Imports System.Collections.ObjectModel
Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.ComponentModel.Composition.Primitives
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Xml
Imports ZenroRo.WellaVan.Transfer.Client.Model
Imports ZenroRo.WellaVan.Transfer.Client.Plugins
Imports ZenroRo.WellaVan.Transfer.Client.ServiceClients
Imports ZenroRo.WellaVan.Transfer.Client.View
Imports ZenroRo.WellaVan.Transfer.Client.ViewModel
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Plugins
Imports ZenroRo.WellaVan.Transfer.Core.Services
Imports ZenroRo.Logging.File
Imports System.Diagnostics
Imports System.Windows.Input
Imports Essential.Diagnostics
Imports Task = System.Threading.Tasks.Task

Partial Friend Class Application
    Implements IDisposable

    ''' <summary>
    ''' Settings file in UserDirectory: read at startup if present, and rewritten on exit.
    ''' </summary>
    Private Const SettingsFileName = "ClientSettings.xml"

    ''' <summary>
    ''' Created in the constructor, so both unhandled-exception handlers can use it before Startup
    ''' has run.
    ''' </summary>
    Private ReadOnly _errorLog As ErrorLogger
    ''' <summary>
    ''' Shared by reference with the view models, so it is only emptied and refilled, never
    ''' replaced. It is changed only on the UI thread, through the dispatcher checks or the captured
    ''' UI scheduler.
    ''' </summary>
    Private ReadOnly _tasks As New ObservableCollection(Of Core.Task)
    ''' <summary>
    ''' Same sharing and threading rules as _tasks: the one instance is handed to the view models
    ''' and refilled in place.
    ''' </summary>
    Private ReadOnly _targets As New ObservableCollection(Of Target)
    Private Const DefaultPort As Integer = 9010

    ''' <summary>
    ''' These defaults remain in use when the settings file is missing or cannot be parsed or read.
    ''' </summary>
    Private _settings As New ApplicationSettings
    Private _targetManager As TargetManager
    Private _taskManager As TaskManager
    Private _fileManager As TaskFileManager
    Private _executionManager As ExecutionManager
    Private _logManager As ServiceLogManager
    Private _notificationManager As NotificationManager
    Private _testManager As TargetTester
    ''' <summary>
    ''' Filled by ComposeParts in LoadPlugins. Because each entry is Lazy, a plugin instance is
    ''' created only when its Value is first read. Metadata.Type is matched ordinally against
    ''' Task.Type.
    ''' </summary>
    <ImportMany()> Private _taskConfigurators As IEnumerable(Of Lazy(Of ITaskInfoConfigurator, ITransferItemMetadata))
    <ImportMany()> Private _targetConfigurators As IEnumerable(Of Lazy(Of ITargetInfoConfigurator, ITransferItemMetadata))
    Private _connectionStatus As ConnectionStatus
    ''' <summary>
    ''' Deferred so the scheduler is captured on first use. That first use is the refresh started
    ''' from Startup on the UI thread. FromCurrentSynchronizationContext throws if it is first read
    ''' on a thread with no synchronization context.
    ''' </summary>
    Private _taskContext As Lazy(Of TaskScheduler)
    ''' <summary>
    ''' The listeners for this source come from configuration; Startup searches them for a rolling
    ''' file listener.
    ''' </summary>
    Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Client")

    Public Sub New()
        _errorLog = New ErrorLogger(IO.Path.Combine(UserDirectory, "errors.log"))
        ' Only the delegate is stored here; the scheduler itself is not built until Value is read.
        _taskContext = New Lazy(Of TaskScheduler)(AddressOf TaskScheduler.FromCurrentSynchronizationContext)
    End Sub

    ''' <summary>
    ''' Per-user roaming application-data folder holding the settings file and errors.log. Startup
    ''' creates it if it is missing.
    ''' </summary>
    Public Shared ReadOnly Property UserDirectory() As String
        Get
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Fabrikam Controls, Inc\WellaVan\Transfer\Client")
        End Get
    End Property

    Public Sub ForceSingleInstanceApplication()
        ' The current process is filtered out by Id, so a single running instance never finds
        ' itself.
        Dim procCollection As Process() = Process.GetProcessesByName("Transfer").Where(Function(p) p.Id <> Process.GetCurrentProcess().Id).ToArray()
        If procCollection.Length > 0 Then

            ' Only the first other process with that name is checked, and only by its window title.
            If procCollection(0).MainWindowTitle.IndexOf("WellaVan") > -1 Then
                MessageBox.Show("Client Application is already running. Switching to the running application instead.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                ' Brings the other instance forward, then ends this process with code -2, which
                ' differs from the -1 used when plugin loading fails.
                Microsoft.VisualBasic.AppActivate(procCollection(0).Id)
                Environment.Exit(-2)
            End If

        End If
    End Sub

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ' Registered first, so failures in the rest of startup are still traced.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf LogAppDomainException

        If Not Directory.Exists(UserDirectory) Then Directory.CreateDirectory(UserDirectory)

        Dim filename = IO.Path.Combine(UserDirectory, SettingsFileName)

        ' Runs after the user folder exists but before settings are read or plugins are loaded. A
        ' second instance therefore exits without touching either.
        ForceSingleInstanceApplication()

        ' A malformed or unreadable settings file is ignored and the defaults stay. Any other
        ' exception type propagates.
        Try
            If File.Exists(filename) Then
                Using fs = File.OpenRead(filename)
                    _settings = ApplicationSettings.Load(fs)
                End Using
            End If
        Catch ex As XmlException
        Catch ex As IOException
        End Try

        ' Must follow the settings load, so the command line overrides the saved address. It must
        ' also precede LoadPlugins and the managers, which both read that address.
        ParseArgs(e.Args)
        If Not LoadPlugins() Then
            Shutdown(-1)
            Return
        End If      'We could not load plugins, so we can not continue to start the application

        ' The window exists here, but its DataContext is assigned only after the managers and view
        ' model are built.
        MainWindow = New MainWindow

        _targetManager = New TargetManager(_settings.ServiceBaseAddress & "/Targets")
        ' The task manager depends on the target manager, and the execution manager on both. That
        ' dependency fixes this construction order.
        _taskManager = New TaskManager(_settings.ServiceBaseAddress & "/Tasks", _targetManager)
        _fileManager = New TaskFileManager(_settings.ServiceBaseAddress & "/Tasks/Files")
        _executionManager = New ExecutionManager(_settings.ServiceBaseAddress & "/Execute", _taskManager, _targetManager)
        _logManager = New ServiceLogManager(_settings.ServiceBaseAddress & "/Logs")
        _notificationManager = New NotificationManager(_settings.ServiceBaseAddress & "/Notifications")
        _testManager = New TargetTester(_settings.ServiceBaseAddress & "/Targets/Test")

        ' Wired before the first RefreshItems, so item events raised during or after the refresh
        ' reach the collections.
        AddHandler _targetManager.ItemAdded, AddressOf TargetAdded
        AddHandler _targetManager.ItemRemoved, AddressOf TargetRemoved
        AddHandler _targetManager.ItemReplaced, AddressOf TargetReplaced
        AddHandler _taskManager.ItemAdded, AddressOf TaskAdded
        AddHandler _taskManager.ItemRemoved, AddressOf TaskRemoved
        AddHandler _taskManager.ItemReplaced, AddressOf TaskReplaced

        ' Only the first rolling file listener is used. Environment variables in its template
        ' folder are expanded, and an empty folder falls back to the application directory.
        Dim rollingFileListener = _trace.Listeners.OfType(Of RollingFileTraceListener)().FirstOrDefault()
        If rollingFileListener IsNot Nothing Then
            Dim logPath = Environment.ExpandEnvironmentVariables(Path.GetDirectoryName(rollingFileListener.FilePathTemplate))
            If String.IsNullOrEmpty(logPath) Then logPath = PathHelper.ApplicationDirectory
            DeleteOldLogFiles(logPath)
        End If

        ' Built last because the view model takes the collections, the managers and a dictionary
        ' of the already composed configurators.
        Dim vm = CreateMainWindowViewModel()
        MainWindow.DataContext = vm
        DirectCast(MainWindow, ZenroRo.WellaVan.Transfer.Client.View.MainWindow).LogManager = _logManager
        MainWindow.Show()
        ' The returned task is not awaited here; RefreshCompleted reports its outcome on the UI
        ' thread.
        RefreshItems()
    End Sub

    ''' <summary>
    ''' Fields are checked for Nothing because startup can shut down before the managers or
    ''' configurators exist.
    ''' </summary>
    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.[Exit]
        If _taskManager IsNot Nothing Then
            _taskManager.Dispose()
        End If

        If _targetManager IsNot Nothing Then
            _targetManager.Dispose()
        End If

        If _taskConfigurators IsNot Nothing Then
            For Each task As Lazy(Of ITaskInfoConfigurator, ITransferItemMetadata) In _taskConfigurators
                ' IsValueCreated skips configurators that were never instantiated, so none is
                ' created only to be disposed.
                If task.IsValueCreated Then
                    Dim disposable = TryCast(task.Value, IDisposable)
                    If disposable IsNot Nothing Then
                        disposable.Dispose()
                    End If
                End If
            Next
        End If

        If _targetConfigurators IsNot Nothing Then
            For Each target In _targetConfigurators
                If target.IsValueCreated Then
                    Dim disposable = TryCast(target.Value, IDisposable)
                    If disposable IsNot Nothing Then
                        disposable.Dispose()
                    End If
                End If
            Next
        End If


        ' FileMode.Create truncates the old file. The saved settings include any address set from
        ' the command line, so that override persists to the next run.
        If _settings IsNot Nothing Then
            Using fs = New FileStream(IO.Path.Combine(UserDirectory, SettingsFileName), FileMode.Create, FileAccess.Write, FileShare.None)
                _settings.Save(fs)
            End Using
        End If
    End Sub

    Private Sub Application_DispatcherUnhandledException(sender As Object, e As DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ' Writes the error to the error log, the trace and a message box. Security or access
        ' failures while doing so are swallowed so the handler itself does not throw.
        Try
            _errorLog.WriteError(e.Exception, e.Exception.Message, True)
            _trace.TraceEvent(TraceEventType.Critical, 0, "An unhandled exception occurred:{0}{1}", Environment.NewLine, e.Exception.ToString())
            MessageBox.Show("UnhandledException: " & e.Exception.Message, PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Security.SecurityException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    Private Sub LogAppDomainException(sender As Object, e As UnhandledExceptionEventArgs)
        '  NOTE: It is NOT guaranteed that we will be able to run code when handling
        '  this event, but we will try.
        _trace.TraceEvent(TraceEventType.Critical, 0, "An unhandled exception occurred:{0}{1}", Environment.NewLine, e.ExceptionObject)
        ' ExceptionObject need not be an Exception. A non-Exception object is only traced, not
        ' written to the error log.
        Dim ex = TryCast(e.ExceptionObject, Exception)
        If ex IsNot Nothing AndAlso _errorLog IsNot Nothing Then
            _errorLog.WriteError(ex)
        End If
        ' Flushes buffered trace output, because the process may terminate right after this event.
        Trace.Flush()
    End Sub

    Private Sub ParseArgs(args() As String)
        If args Is Nothing OrElse args.Length = 0 Then Return
        Dim input = args(0)
        Dim type As String
        If input.Contains("/") Then
            type = "address"
            _settings.ServiceBaseAddress = input
        Else
            Dim replacement As String
            If input.Contains(":") Then
                type = "host and port"
                replacement = "://" & input & "/"
            Else
                type = "host"
                replacement = "://" & input & ":" & DefaultPort.ToString(Globalization.CultureInfo.InvariantCulture) & "/"
            End If
            ' If the current address has no "/" after its host, the pattern does not match and the
            ' address is left unchanged.
            _settings.ServiceBaseAddress = Regex.Replace(_settings.ServiceBaseAddress, "://[^/]+/", replacement)
        End If
        _trace.TraceEvent(TraceEventType.Verbose, 0, "Using command line {0} {1}: {2}", type, input, _settings.ServiceBaseAddress)
    End Sub

    ''' <summary>
    ''' Composes parts from the entry assembly and from matching DLLs in the application directory.
    ''' Any failure shows a message and returns False, and Startup then shuts down with code -1.
    ''' </summary>
    Private Function LoadPlugins() As Boolean
        Try
            Dim composablePartCatalogs = {New AssemblyCatalog(Reflection.Assembly.GetEntryAssembly()), New DirectoryCatalog(PathHelper.ApplicationDirectory, "ZenroRo.WellaVan.Transfer.*.dll")}
            Dim catalog = New AggregateCatalog(composablePartCatalogs)
            Dim container = New CompositionContainer(catalog)
            _trace.TraceEvent(TraceEventType.Verbose, 0, "Loading extensions")
            ' Exported before ComposeParts, so plugins importing the "ServiceBaseAddress" contract
            ' receive the address after command-line adjustment.
            container.ComposeExportedValue(Of String)("ServiceBaseAddress", _settings.ServiceBaseAddress)
            container.ComposeParts(Me)
            Return True
        Catch ex As Exception
            MessageBox.Show("Error loading support files. Please reinstall or call support.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            _trace.TraceEvent(TraceEventType.Critical, 0, "Error loading support files: {0}", ex)
            Return False
        End Try
    End Function

#Region "RefreshItems() Functions"

    ''' <summary>
    ''' Has no dispatcher check, so callers must be on the UI thread. It assumes the window's
    ''' DataContext is a MainWindowViewModel. Requerying makes commands re-evaluate CanExecute
    ''' against the new status. View models receive it as a callback.
    ''' </summary>
    Private Sub SetConnectionStatus(value As ConnectionStatus)
        _connectionStatus = value
        DirectCast(MainWindow.DataContext, MainWindowViewModel).ConnectionStatus = _connectionStatus
        CommandManager.InvalidateRequerySuggested()
    End Sub

    Private Sub SetLastTransferStatus(value As String)
        ' Refresh steps call this from worker continuations. BeginInvoke queues the update without
        ' blocking the caller.
        If Not Dispatcher.CheckAccess Then
            Dispatcher.BeginInvoke(New Action(Of String)(AddressOf SetLastTransferStatus), value)
        Else
            DirectCast(MainWindow.DataContext, MainWindowViewModel).LastTransferStatus = value
        End If
    End Sub

    ''' <summary>
    ''' Keeps the two most recently written *.log files in the folder. For example, with five logs
    ''' the three oldest are deleted. A file that is locked or denied is simply left in place.
    ''' </summary>
    Private Sub DeleteOldLogFiles(directory As String)
        Dim infos = IO.Directory.GetFiles(directory, "*.log").Select(Function(name) New FileInfo(name))
        For Each info In infos.OrderByDescending(Function(f) f.LastWriteTime).Skip(2)
            Try
                File.Delete(info.FullName)
            Catch ex As UnauthorizedAccessException
            Catch ex As IOException
                'Ignore (And just don't delete)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Sequences two tasks. The second factory is called only after the first succeeds. A fault or
    ''' cancel in either step ends the returned task the same way, with the inner exceptions
    ''' unwrapped.
    ''' </summary>
    Private Shared Function [Then](first As Task, second As Func(Of Task)) As Task
        Dim tcs As New TaskCompletionSource(Of Object)()
        first.ContinueWith(Sub(tf)
                               If tf.IsFaulted Then
                                   tcs.TrySetException(tf.Exception.InnerExceptions)
                               ElseIf tf.IsCanceled Then
                                   tcs.TrySetCanceled()
                               Else
                                   ' The second task is created only now, so its work, including
                                   ' any status message, begins only after the first step has
                                   ' finished.
                                   Dim secondTask As Task = second()
                                   secondTask.ContinueWith(Sub(ts)
                                                            If ts.IsFaulted Then
                                                                tcs.TrySetException(ts.Exception.InnerExceptions)
                                                            ElseIf ts.IsCanceled Then
                                                                tcs.TrySetCanceled()
                                                            Else
                                                                tcs.TrySetResult(New Object())
                                                            End If
                                                        End Sub)
                               End If
                           End Sub)

        Return tcs.Task
    End Function


    ''' <summary>
    ''' Runs first through Task.Factory.StartNew and passes its result to second on the captured UI
    ''' scheduler. An exception thrown by second faults the returned task.
    ''' </summary>
    Private Function ThenOnContext(Of T)(first As Func(Of T), second As Action(Of T)) As Task
        Dim tcs As New TaskCompletionSource(Of Object)()
        Task.Factory.StartNew(first).ContinueWith(Sub(tf)
                                                      If tf.IsFaulted Then
                                                          tcs.TrySetException(tf.Exception.InnerExceptions)
                                                      ElseIf tf.IsCanceled Then
                                                          tcs.TrySetCanceled()
                                                      Else
                                                          Try
                                                              second(tf.Result)
                                                              tcs.TrySetResult(New Object())
                                                          Catch ex As Exception
                                                              tcs.TrySetException(ex)
                                                          End Try
                                                      End If
                                                  End Sub, _taskContext.Value) 'Do on the context (which should be the UI Context)
        Return tcs.Task
    End Function


    ''' <summary>
    ''' Fixed order: targets, then tasks, then status. A failure in an earlier step skips the later
    ''' ones. The outcome is reported by RefreshCompleted on the UI scheduler.
    ''' </summary>
    Friend Function RefreshItems() As Task
        SetConnectionStatus(ConnectionStatus.Connecting)
        ' Status is cleared before the Connecting state, so no stale execution status appears
        ' during the refresh.
        _executionManager.ClearStatus()
        Return [Then]([Then](RefreshTargets(), AddressOf RefreshTasks), AddressOf RefreshStatus).ContinueWith(AddressOf RefreshCompleted, _taskContext.Value)
    End Function

    ''' <summary>
    ''' Refreshes targets only. It reuses the same completion handling but does not set the
    ''' Connecting state first.
    ''' </summary>
    Friend Function RefreshTargetsOnly() As Task
        Return RefreshTargets().ContinueWith(AddressOf RefreshCompleted, _taskContext.Value)
    End Function

    ''' <summary>
    ''' Flatten unwraps the aggregate nesting produced by the chained steps, so the message shown is
    ''' that of the first underlying exception.
    ''' </summary>
    Private Sub RefreshCompleted(t As Task)
        If t.IsFaulted Then
            _trace.TraceEvent(TraceEventType.[Error], 0, "Connection to the service failed: {0}", t.Exception.Flatten().InnerException.Message)
            SetLastTransferStatus(String.Format("Connection to the service failed: {0}", t.Exception.Flatten().InnerException.Message))
            SetConnectionStatus(ConnectionStatus.Disconnected)
        ElseIf t.IsCanceled Then
            SetLastTransferStatus("Connection to the service Canceled")
            SetConnectionStatus(ConnectionStatus.Disconnected)
        Else
            SetLastTransferStatus("Refresh Complete")
            SetConnectionStatus(ConnectionStatus.Connected)
            '  Now we need to force the listview to rebind.
            Dim context = MainWindow.DataContext
            ' Setting the DataContext to Nothing and back forces every binding in the window to
            ' re-read its source.
            MainWindow.DataContext = Nothing
            MainWindow.DataContext = context
            CommandManager.InvalidateRequerySuggested()
        End If
    End Sub

    ''' <summary>
    ''' Applies the saved display order. For example, saved ids [B, A] and service list [A, C, B]
    ''' give [B, A, C]. Saved ids the service no longer returns are skipped, and unlisted tasks keep
    ''' the service order at the end.
    ''' </summary>
    Private Function RefreshTasks() As Task
        SetLastTransferStatus("Get List of Tasks from Service")
        Return ThenOnContext(Function() _taskManager.GetItems.ToList(),
                             Sub(unordered As List(Of Core.Task))
                                 ' Removing from the end one item at a time raises a Remove
                                 ' notification for each item instead of a single Reset.
                                 While _tasks.Count > 0
                                     Dim index = _tasks.Count - 1
                                     _tasks.RemoveAt(index)
                                 End While
                                 For Each row In _settings.TasksDisplay
                                     Dim display = row
                                     ' FindIndex takes the first match. Removing the match from
                                     ' unordered stops it being added again in the trailing loop.
                                     Dim index = unordered.FindIndex(Function(ut) ut.Id = display.Id)
                                     If index >= 0 Then
                                         _tasks.Add(unordered(index))
                                         unordered.RemoveAt(index)
                                     End If
                                 Next
                                 For Each item In unordered
                                     _tasks.Add(item)
                                 Next
                                 For Each item In _tasks
                                     ' Tasks with a transparent background get the default color
                                     ' of the configurator whose Type matches. The change is also
                                     ' sent to the service, so it is kept there.
                                     If item.UIBackgroundColor = Colors.Transparent Then
                                         Dim config = _taskConfigurators.FirstOrDefault(Function(l) String.Equals(l.Metadata.Type, item.Type, StringComparison.Ordinal))
                                         If config IsNot Nothing Then
                                             item.UIBackgroundColor = config.Value.DefaultBackgroundColor
                                             _taskManager.UpdateConfiguration(item.Id, New TaskConfig(item))
                                         End If
                                     End If
                                 Next
                             End Sub)
    End Function


    Private Function RefreshTargets() As Task
        SetLastTransferStatus("Get List of Targets from Service")
        Return ThenOnContext(Function() _targetManager.GetItems().ToList(),
                             Sub(result As List(Of Target))
                                 ' Clear raises one Reset, and the targets then keep the order
                                 ' returned by the service.
                                 _targets.Clear()
                                 For Each item In result
                                     _targets.Add(item)
                                 Next
                             End Sub)
    End Function

    Private Function RefreshStatus() As Task
        SetLastTransferStatus("Updating Status from Service")
        ' A failure in UpdateStatus faults this task, which then reaches RefreshCompleted through
        ' the Then chain.
        Return Task.Factory.StartNew(AddressOf _executionManager.UpdateStatus)
    End Function

#Region "Add/Remove/Replace Tasks/Targets"
    ''' <summary>
    ''' Invoke is synchronous, so the raising thread waits until the collection is updated. A task
    ''' whose Id is already listed is ignored, and monitors are not told. Reading l.Value
    ''' instantiates each configurator.
    ''' </summary>
    Private Sub TaskAdded(sender As Object, e As TransferItemEventArgs(Of Core.Task))
        If Not Dispatcher.CheckAccess Then
            Dispatcher.Invoke(New EventHandler(Of TransferItemEventArgs(Of Core.Task))(AddressOf TaskAdded), sender, e)
        Else
            Dim t = _tasks.FirstOrDefault(Function(t2) t2.Id = e.Item.Id)
            If t Is Nothing Then
                _tasks.Add(e.Item)
                For Each l In _taskConfigurators
                    Dim monitor = TryCast(l.Value, IItemMonitor(Of Core.Task))
                    If monitor IsNot Nothing Then
                        monitor.ItemAdded(e.Item)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removal matches the event's item by the collection's equality check. Monitors are notified
    ''' even if nothing was removed.
    ''' </summary>
    Private Sub TaskRemoved(sender As Object, e As TransferItemEventArgs(Of Core.Task))
        If Not Dispatcher.CheckAccess Then
            Dispatcher.Invoke(New EventHandler(Of TransferItemEventArgs(Of Core.Task))(AddressOf TaskRemoved), sender, e)
        Else
            _tasks.Remove(e.Item)
            For Each l In _taskConfigurators
                Dim monitor = TryCast(l.Value, IItemMonitor(Of Core.Task))
                If monitor IsNot Nothing Then
                    monitor.ItemRemoved(e.Item)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' An unknown Id is handled as an add. Otherwise the index assignment raises a Replace
    ''' notification, and monitors receive both the old and the new task.
    ''' </summary>
    Private Sub TaskReplaced(sender As Object, e As TransferItemEventArgs(Of Core.Task))
        If Not Dispatcher.CheckAccess Then
            Dispatcher.Invoke(New EventHandler(Of TransferItemEventArgs(Of Core.Task))(AddressOf TaskReplaced), sender, e)
        Else
            Dim t = _tasks.FirstOrDefault(Function(t2) t2.Id = e.Item.Id)
            If t Is Nothing Then
                'Another way to add a task....
                TaskAdded(Me, e)
            Else
                Dim index = _tasks.IndexOf(t)
                _tasks(index) = e.Item
                For Each l In _taskConfigurators
                    Dim monitor = TryCast(l.Value, IItemMonitor(Of Core.Task))
                    If monitor IsNot Nothing Then
                        monitor.ItemReplaced(t, e.Item)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' There is no check for an existing Id, so each event adds the item.
    ''' </summary>
    Private Sub TargetAdded(sender As Object, e As TransferItemEventArgs(Of Target))
        If Not Dispatcher.CheckAccess Then
            Dispatcher.Invoke(New EventHandler(Of TransferItemEventArgs(Of Target))(AddressOf TargetAdded), sender, e)
        Else
            _targets.Add(e.Item)
            For Each l In _targetConfigurators
                Dim monitor = TryCast(l.Value, IItemMonitor(Of Target))
                If monitor IsNot Nothing Then
                    monitor.ItemAdded(e.Item)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same marshalling as TaskRemoved. Monitors are notified whether or not the target was in the
    ''' collection.
    ''' </summary>
    Private Sub TargetRemoved(sender As Object, e As TransferItemEventArgs(Of Target))
        If Not Dispatcher.CheckAccess Then
            Dispatcher.Invoke(New EventHandler(Of TransferItemEventArgs(Of Target))(AddressOf TargetRemoved), sender, e)
        Else
            _targets.Remove(e.Item)
            For Each l In _targetConfigurators
                Dim monitor = TryCast(l.Value, IItemMonitor(Of Target))
                If monitor IsNot Nothing Then
                    monitor.ItemRemoved(e.Item)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' An unknown Id falls through to TargetAdded. Otherwise the target is replaced in place,
    ''' keeping its position in the list.
    ''' </summary>
    Private Sub TargetReplaced(sender As Object, e As TransferItemEventArgs(Of Target))
        If Not Dispatcher.CheckAccess Then
            Dispatcher.Invoke(New EventHandler(Of TransferItemEventArgs(Of Target))(AddressOf TargetReplaced), sender, e)
        Else
            Dim t = _targets.FirstOrDefault(Function(t2) t2.Id = e.Item.Id)
            If t Is Nothing Then
                'Another way to add a target....
                TargetAdded(Me, e)
            Else
                Dim index = _targets.IndexOf(t)
                _targets(index) = e.Item
                For Each l In _targetConfigurators
                    Dim monitor = TryCast(l.Value, IItemMonitor(Of Target))
                    If monitor IsNot Nothing Then
                        monitor.ItemReplaced(t, e.Item)
                    End If
                Next
            End If
        End If
    End Sub
#End Region

#End Region


    Friend Function CreateMainWindowViewModel() As MainWindowViewModel
        Return New MainWindowViewModel(_tasks, _targets, _taskManager, _fileManager, _executionManager, _taskConfigurators.ToDictionary(Function(l) l.Metadata.Type, Function(l) l.Value), _settings) With {.ServiceAddress = New Uri(_settings.ServiceBaseAddress).Host}
    End Function

    ''' <summary>
    ''' With no task the view model starts an add. With a task, that task is passed to it as well.
    ''' Both share the live targets collection and the managers.
    ''' </summary>
    Friend Function CreateAddTaskViewModel(task As Core.Task) As AddTaskViewModel
        If task Is Nothing Then
            Return New AddTaskViewModel(AddressOf SetConnectionStatus, _taskConfigurators, _targets, _taskManager, _fileManager, _executionManager)
        Else
            Return New AddTaskViewModel(AddressOf SetConnectionStatus, _taskConfigurators, _targets, _taskManager, _fileManager, _executionManager, task)
        End If
    End Function

    ''' <summary>
    ''' As with the main view model, every target configurator is instantiated and keyed by its
    ''' metadata Type.
    ''' </summary>
    Friend Function CreateTargetsViewModel() As TargetsViewModel
        Return New TargetsViewModel(AddressOf SetConnectionStatus, _targetManager, _testManager, _targets, _targetConfigurators.ToDictionary(Function(l) l.Metadata.Type, Function(l) l.Value))
    End Function

    ''' <summary>
    ''' The connected flag is a snapshot taken now; later status changes do not update it.
    ''' </summary>
    Friend Function CreateSettingsViewModel() As SettingsViewModel
        Return New SettingsViewModel(_executionManager, _logManager, _settings, _connectionStatus = ConnectionStatus.Connected)
    End Function

    Friend Function CreateNotificationViewModel() As NotificationViewModel
        Return New NotificationViewModel(_notificationManager)
    End Function


#Region "IDisposable Members"

    '''<summary>Protected implementation of Dispose pattern.</summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Disposes all six service managers only on the explicit Dispose path; configurators and
        ' settings are handled in Application_Exit.
        If disposing Then
            If _taskManager IsNot Nothing Then
                _taskManager.Dispose()
            End If

            If _targetManager IsNot Nothing Then
                _targetManager.Dispose()
            End If

            If _executionManager IsNot Nothing Then
                _executionManager.Dispose()
            End If

            If _logManager IsNot Nothing Then
                _logManager.Dispose()
            End If

            If _notificationManager IsNot Nothing Then
                _notificationManager.Dispose()
            End If

            If _fileManager IsNot Nothing Then
                _fileManager.Dispose()
            End If

        End If
    End Sub

    ''' <summary>Dispose pattern implementation helper method.</summary>
    ''' <remarks>Do not make this method virtual.</remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Take yourself off the Finalization queue to prevent finalization code for this object from executing a second time.
        GC.SuppressFinalize(Me)
    End Sub

#End Region


End Class
