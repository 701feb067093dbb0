' Runs the transfer service as a Windows service. WinServiceHost forwards the service controller's
' start, stop, custom-command and dispose calls to one TransferService, built from the persistence
' options and Program.UserDirectory. TransferService receives its managers, serializer, base
' address and save triggers through composition imports, and OnImportsSatisfied must run before
' Start because it creates the log manager that Start hosts and uses. Start loads saved state,
' opens one WCF ServiceHost per contract under the base address, schedules a daily log purge and
' an optional daily task reset, then runs the tasks. Saving, data import and app-data deletion
' share the options field and the serializer lock, and switch saving off while files are being
' replaced or removed.
Imports System.ServiceModel
Imports System.ServiceProcess
Imports System.Runtime.CompilerServices
Imports System.IO
Imports System.Windows.Threading
Imports Essential.Diagnostics
Imports System.Timers
Imports System.ComponentModel.Composition

''' <summary>
''' Hosts the transfer service as a Windows service.
''' </summary>
Public NotInheritable Class WinServiceHost
    Inherits ServiceBase


#Region "Fields"

    ''' <summary>
    ''' Created once in the constructor and never replaced; every start, stop, custom command and
    ''' dispose is passed on to it.
    ''' </summary>
    Private ReadOnly _service As TransferService

    ''' <summary>
    ''' Uses the same source name as the TransferService trace, so both classes write to the same
    ''' configured listeners.
    ''' </summary>
    Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service")

#End Region


    ''' <summary>
    ''' Creates a new instance of the <see cref="WinServiceHost"/> class.
    ''' </summary>
    ''' <param name="options">Persistence options.</param>
    Friend Sub New(ByVal options As SerializationOptions)
        ' The service controller addresses the service by this name, so installed and running
        ' names must match.
        ServiceName = "WellaVan Transfer"
        _service = New TransferService(options, Program.UserDirectory)
    End Sub

#Region "Dispose Implementation"

    ''' <summary>
    ''' Guards against running the stop-and-dispose sequence a second time.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' Releases any unmanaged resources used by the class and disposes any instances
    ''' it is managing.
    ''' </summary>
    ''' <param name="disposing">If <c>true</c> then manual code is running and
    ''' both managed and unmanaged resources should be cleaned up.</param>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The flag is only set after the base dispose has run, so an exception thrown by the
        ' managed cleanup leaves the host marked as not disposed.
        If Not _disposed Then
            Try
                If disposing Then
                    _trace.TraceEvent(TraceEventType.Information, 0, "Disposing service host.")
                    ' Stops the service before disposing it, so the hosts are closed and state is
                    ' saved (when SaveOnExit is set) before the managers are disposed.
                    OnStop()
                    If _service IsNot Nothing Then _service.Dispose()
                End If
            Finally
                ' Runs in Finally so the base ServiceBase is disposed even when stopping or
                ' disposing the service throws.
                MyBase.Dispose(disposing)
            End Try
            _disposed = True
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Gets the actual service class.
    ''' </summary>
    Friend ReadOnly Property Service As TransferService
        Get
            ' Exposes the same instance the host starts and stops, so callers can reach it without
            ' a second construction.
            Return _service
        End Get
    End Property


    ''' <summary>
    ''' Starts the service.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Exceptions are logged at Critical and rethrown, which makes ServiceBase report the start
        ' as failed instead of leaving the service half running.
        MyBase.OnStart(args)
        Try
            _service.Start()
        Catch ex As Exception
            _trace.TraceEvent(TraceEventType.Critical, 0, "An unknown exception occurred while starting the service:{0}{1}", Environment.NewLine, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Stops the service.
    ''' </summary>
    Protected Overrides Sub OnStop()
        ' Same pattern as OnStart: the failure is logged and then rethrown to the service
        ' controller.
        MyBase.OnStop()
        Try
            _service.Stop()
        Catch ex As Exception
            _trace.TraceEvent(TraceEventType.Critical, 0, "An unknown exception occurred while stopping the service:{0}{1}", Environment.NewLine, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Custom command codes sent through the service controller arrive here as plain integers.
    ''' </summary>
    Protected Overrides Sub OnCustomCommand(command As Integer)
        ' Codes that are not defined in ServiceCustomCommand are rejected first, so the CType
        ' below only ever sees a named value.
        If [Enum].IsDefined(GetType(ServiceCustomCommand), command) Then
            Select Case CType(command, ServiceCustomCommand)
                ' DeleteAppData is the only command acted on; any other defined value falls to the
                ' warning in Case Else.
                Case ServiceCustomCommand.DeleteAppData
                    HandleDeleteAppData()
                Case Else
                    _trace.TraceEvent(TraceEventType.Warning, 0, "An unknown custom command {0} was received.", command)
            End Select
        Else
            _trace.TraceEvent(TraceEventType.Warning, 0, "An unknown custom command {0} was received.", command)
        End If
    End Sub

#Region "Delete"

    ''' <summary>
    ''' Removes the service's user data while the service keeps running, in an order that keeps
    ''' anything from writing back into the folders being deleted.
    ''' </summary>
    Private Sub HandleDeleteAppData()
        ' Clearing both save flags stops later change notifications and the final save in Stop
        ' from recreating files inside the deleted directory.
        Dim turnOffSaving = SerializationOptions.SaveOnChange Or SerializationOptions.SaveOnExit
        _service.Options = _service.Options And (Not turnOffSaving)

        ' Only rolling file listeners are picked out; other listener types on the source are left
        ' open.
        Dim rollingFileListeners = From tl In _trace.Listeners.Cast(Of TraceListener)()
                                   Where TypeOf tl Is RollingFileTraceListener
                                   Select tl
        ' ToList snapshots the matching listeners, so disposing them cannot disturb the query that
        ' is still being enumerated.
        For Each [listener] In rollingFileListeners.ToList()
            [listener].Dispose()
        Next
        ' Deletes the user directory recursively; the rolling file listeners were closed first so
        ' their log files are no longer held open.
        Directory.Delete(Program.UserDirectory, True)

        ' The shared "Example Devices" folder under the roaming application data folder is removed
        ' only when nothing else has left files in it.
        Dim userFolderDir = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Example Devices")
        ' EnumerateFiles searches every subfolder, so a single file at any depth keeps the folder;
        ' the folder must exist, or this call throws.
        If Not Directory.EnumerateFiles(userFolderDir, "*.*", SearchOption.AllDirectories).Any Then
            Directory.Delete(userFolderDir, True)
        End If
    End Sub

#End Region

End Class

''' <summary>
''' Provides the WellaVan transfer service.
''' </summary>
Friend NotInheritable Class TransferService
    Implements IDisposable, IPartImportsSatisfiedNotification

#Region "Fields"

    ''' <summary>
    ''' A separate static instance with the same source name as WinServiceHost, so messages from
    ''' both classes go to the same output.
    ''' </summary>
    Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service")

    ''' <summary>
    ''' Imported by the contract name "ServiceBaseAddress"; Start refuses to host anything when it
    ''' is blank.
    ''' </summary>
    <Import("ServiceBaseAddress")>
    Private _serviceBaseAddress As String

    ''' <summary>
    ''' All of the imported fields stay Nothing until composition fills them, which is why SaveState
    ''' and Stop check for Nothing.
    ''' </summary>
    <Import>
    Private _serializer As IManagerSerializer

    <Import>
    Private _taskManager As TaskManager

    <Import>
    Private _targetManager As TargetManager

    <Import>
    Private _fileManager As TaskFileManager

    <Import>
    Private _executionManager As ExecutionManager

    <Import>
    Private _notificationManager As NotificationManager

    ''' <summary>
    ''' Every part that raises SaveDataChanged; Start subscribes to them and Stop unsubscribes, but
    ''' only when SaveOnChange is set.
    ''' </summary>
    <ImportMany>
    Private _saveTriggers As IEnumerable(Of Plugins.INotifySaveDataChanged)

    ''' <summary>
    ''' Serializes calls to the serializer and the swaps of _options made around a data import, so a
    ''' save cannot run halfway through the change.
    ''' </summary>
    Private ReadOnly _serializerLock As New Object
    ''' <summary>
    ''' The user directory; the log manager is given it, and the import step looks for its Tasks
    ''' folder here.
    ''' </summary>
    Private ReadOnly _logDirectory As String
    Private _logManager As LogManager
    ''' <summary>
    ''' A non-empty list means the service is already hosting; Stop closes every entry and clears
    ''' the list so Start can run again.
    ''' </summary>
    Private _hosts As New List(Of ServiceHost)
    Private _dispatcherTimer As DispatcherTimer

    Private _timerDeleteLogs As Timers.Timer
    Private _timerResetTasks As Timers.Timer
    ''' <summary>
    ''' The next time the daily reset should fire; each reset advances it by exactly one day.
    ''' </summary>
    Private _resetServiceTime As DateTime

    ''' <summary>
    ''' Bit flags (Load, SaveOnChange, SaveOnExit) that are tested with And throughout; clearing
    ''' bits here turns saving off without unsubscribing any handler.
    ''' </summary>
    Private _options As SerializationOptions
    ''' <summary>
    ''' Keeps the options that applied before an import so AfterImportData can restore them,
    ''' including the Load bit it checks.
    ''' </summary>
    Private _importSaveOptions As SerializationOptions

#End Region

#Region "Constructor / Destructor"

    ''' <summary>
    ''' Creates a new instance of the <see cref="TransferService"/> class.
    ''' </summary>
    ''' <param name="options">Persistence options.</param>
    ''' <param name="logPath">Log path.</param>
    Public Sub New(ByVal options As SerializationOptions, ByVal logPath As String)
        ' Only stores the inputs; the managers arrive later by composition, and the log manager is
        ' built in OnImportsSatisfied.
        _options = options
        _logDirectory = logPath

        ' The handler is shared and only logs, so any unhandled exception in the process is
        ' recorded before the process ends.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf LogAppDomainException
    End Sub

#End Region

#Region "Dispose Implementation"

    ''' <summary>
    ''' Set even when disposing is False, so later calls to Dispose do nothing.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' Releases any unmanaged resources used by the class and disposes any instances
    ''' it is managing.
    ''' </summary>
    Private Sub Dispose(ByVal disposing As Boolean)
        ' Once disposed, repeat calls skip Stop and the manager disposals.
        If Not _disposed Then
            If disposing Then
                ' Stop can run more than once: after the first run the host list is empty, and the
                ' only steps left are the timer and save steps.
                [Stop]()
                ' Only these three managers are disposed here; the other imported parts are not
                ' touched.
                If _executionManager IsNot Nothing Then _executionManager.Dispose()
                If _taskManager IsNot Nothing Then _taskManager.Dispose()
                If _notificationManager IsNot Nothing Then _notificationManager.Dispose()
            End If
        End If
        _disposed = True
    End Sub

    ''' <summary>
    ''' Releases all resources used by the class and disposes any instances it is
    ''' managing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Nothing is left for a finalizer to do after a full dispose.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Load Options"

    ''' <summary>
    ''' Sets or gets the serialization options.
    ''' </summary>
    Public Property Options As SerializationOptions
        Get
            ' HandleDeleteAppData writes through this property to switch saving off while the
            ' service is running.
            Return _options
        End Get
        Set(ByVal value As SerializationOptions)
            ' Start, Stop and the save handler read the new value at their next call; handlers
            ' that are already subscribed stay subscribed.
            _options = value
        End Set
    End Property

#End Region

#Region "Lifetime Management"

    ''' <summary>
    ''' Deletes logs to free disk space
    ''' </summary>
    Private Sub OnTimedEvent(ByVal [source] As Object, ByVal e As ElapsedEventArgs)
        ' Raised on a thread-pool thread by the timer created in Start, which fires every 24
        ' hours.
        _logManager.DeleteLogs()
    End Sub

    ''' <summary>
    ''' Fires once per scheduled reset time: it stops every task, waits, restarts the tasks that
    ''' have targets, and then schedules the next reset.
    ''' </summary>
    Private Sub OnTimedResetEvent(ByVal [source] As Object, ByVal e As ElapsedEventArgs)

        '' Stop all of the tasks that are running now
        _trace.TraceEvent(TraceEventType.Information, 0, "In Timed Reset Event - Stopping all tasks ")
        ' Stops all tasks, including tasks that have no targets.
        StopAllTasks()

        ' Blocks the timer's thread for ten seconds between stopping and restarting the tasks.
        System.Threading.Thread.Sleep(10000)

        '' Start all of the tasks that are supposed to Run
        Try
            _trace.TraceEvent(TraceEventType.Information, 0, "Restarting tasks after StopAllTasks")

            ' Only tasks with at least one target are restarted, unlike Start, which runs every
            ' task.
            For Each task In _taskManager.GetItems()
                If task.Targets.Count > 0 Then
                    ' Rethrowing after logging still lets the Finally block reschedule the timer.
                    _executionManager.Run(task.Id)
                End If
            Next
        Catch ex As Exception
            _trace.TraceEvent(TraceEventType.Critical, 0, "An unknown exception occurred while starting tasks back up:{0}{1}", Environment.NewLine, ex)
            Throw
        Finally
            ''reset clock to new interval and start clock
            _resetServiceTime = _resetServiceTime.AddDays(1)

            ' The next reset is measured from the current time; for example, a reset at 02:00 that
            ' is handled at 02:00:12 gives an interval just under 24 hours.
            Dim diff As TimeSpan = _resetServiceTime - System.DateTime.Now
            ' The timer was set with AutoReset False, so it must be given a fresh interval and
            ' started again here for the next day's reset.
            _timerResetTasks.Interval = (diff.TotalMilliseconds)
            _timerResetTasks.Start()
            _trace.TraceEvent(TraceEventType.Information, 0, "Service will restart at {0}.", _resetServiceTime)
        End Try

    End Sub

    ''' <summary>
    ''' Starts the service.
    ''' </summary>
    Public Sub Start()

        ' With Load set, saved tasks and targets are read into the managers before any host
        ' exposes them.
        If (_options And SerializationOptions.Load) <> 0 Then
            _serializer.Deserialize(_taskManager, _targetManager)
        End If
        ' Each save trigger is wired to NotifySaveDataChangedHandler, which re-checks the flag at
        ' the time of every change.
        If (_options And SerializationOptions.SaveOnChange) <> 0 Then
            For Each trigger In _saveTriggers
                AddHandler trigger.SaveDataChanged, AddressOf NotifySaveDataChangedHandler
            Next
        End If

        ' A second Start leaves the hosts that are already open as they are and returns.
        If _hosts.Count > 0 Then
            _trace.TraceEvent(TraceEventType.Warning, 0, "Double service start detected.")
            Return
        End If

        ' Without a base address no endpoint URI can be built, so startup stops after an error is
        ' logged and without throwing.
        If String.IsNullOrWhiteSpace(_serviceBaseAddress) Then
            _trace.TraceEvent(TraceEventType.Error, 0, "You must provide a service base address.")
            Return
        End If

        _serviceBaseAddress = _serviceBaseAddress.TrimEnd("/"c)

        _trace.TraceEvent(TraceEventType.Information, 0, "Hosting services at base address: " & _serviceBaseAddress)

        ' Every host opened before a failure remains in _hosts, so Stop can still close it after
        ' the exception is rethrown.
        Try

            ' Opens the target manager at "/Targets" and its event source at "/Targets/Events".
            StartHostWithEvents(Of Core.Target, Core.Services.ITargetEventSource, Core.Services.ITargetManager)(_targetManager, _targetManager.EventSource, "Targets")
            _hosts.Add(StartHost(
                Of Core.Services.ITargetDiscovery)(
                    _targetManager,
                    New Uri(_serviceBaseAddress & "/Targets/Discovery"),
                    "Target Discovery"))

            ' The execution manager also serves target tests, so one object backs two endpoints.
            _hosts.Add(StartHost(
                Of Core.Services.ITargetTest)(
                    _executionManager,
                    New Uri(_serviceBaseAddress & "/Targets/Test"),
                    "Target Testing"))

            ' The task manager and its events are hosted at "/Tasks" and "/Tasks/Events",
            ' mirroring the targets.
            StartHostWithEvents(Of Core.Task, Core.Services.ITaskEventSource, Core.Services.ITaskManager)(_taskManager, _taskManager.EventSource, "Tasks")
            _hosts.Add(StartHost(
                Of Core.Services.ITaskFileManager)(
                    _fileManager,
                    New Uri(_serviceBaseAddress & "/Tasks/Files"),
                    "Task Files"))

            ' The non-generic overload is used because the execution manager does not go through
            ' IItemManager; it serves "/Execute" and "/Execute/Events".
            StartHostWithEvents(_executionManager, _executionManager.EventSource, "Execute")


            _hosts.Add(StartHost(
                Of Core.Services.INotificationManager)(
                    _notificationManager,
                    New Uri(_serviceBaseAddress & "/Notifications"),
                    "Notifications"))

            ' The log manager comes from OnImportsSatisfied, so Start depends on composition
            ' having finished.
            _hosts.Add(StartHost(
                    Of Core.Services.IServiceLogManager)(
                        _logManager,
                        New Uri(_serviceBaseAddress & "/Logs"),
                        "Logs"))

            ' Plugin services exported by the target manager; each is hosted at its own relative
            ' address under the base.
            For Each provider In _targetManager.GetHostProviders()
                ' The cast result is needed because the opened host is handed back to the plugin
                ' through its Host property.
                Dim host = TryCast(provider.Value, Plugins.IHostProvider)
                If host Is Nothing Then
                    _trace.TraceEvent(TraceEventType.Error, 0, "Host provider {0} does not implement IHostProvider.", provider.Value.GetType().FullName)
                    Continue For
                End If
                ' The relative address is added to the trimmed base with no separator, and the
                ' same string is used as the host's log name.
                host.Host = StartNonGenericHost(provider.Metadata.ServiceType, host, New Uri(_serviceBaseAddress & provider.Metadata.ServiceRelativeAddress), provider.Metadata.ServiceRelativeAddress)
                _hosts.Add(host.Host)
            Next

            ' Same handling for the host providers exported by the task manager.
            For Each provider In _taskManager.GetHostProviders()
                Dim host = TryCast(provider.Value, Plugins.IHostProvider)
                If host Is Nothing Then
                    _trace.TraceEvent(TraceEventType.Error, 0, "Host provider {0} does not implement IHostProvider.", provider.Value.GetType().FullName)
                    Continue For
                End If
                host.Host = StartNonGenericHost(provider.Metadata.ServiceType, host, New Uri(_serviceBaseAddress & provider.Metadata.ServiceRelativeAddress), provider.Metadata.ServiceRelativeAddress)
                _hosts.Add(host.Host)
            Next

            '' delete logs only once at start
            _logManager.DeleteLogs()
            ' Logs are purged once right away and then every 24 hours from the moment the service
            ' started.
            _timerDeleteLogs = New Timers.Timer
            _timerDeleteLogs.Interval = New TimeSpan(24, 0, 0).TotalMilliseconds  ' Default to fire once a day
            AddHandler _timerDeleteLogs.Elapsed, AddressOf OnTimedEvent
            _timerDeleteLogs.Start()

            ''Timer for Reset Tasks
            _timerResetTasks = New Timers.Timer

            ' Reads ResetServiceTime from the application settings; when it is missing or cannot
            ' be read, the reset timer is created but never started.
            Dim settingsReader As New System.Configuration.AppSettingsReader

            Dim resetTimeRead As Boolean = False

            ' Reset Service 
            Try
                Dim val As Object = settingsReader.GetValue("ResetServiceTime", GetType(String))
                ' A time-only value such as "02:00" converts to that time on today's date.
                _resetServiceTime = Convert.ToDateTime(val)
                resetTimeRead = True

                ''
                ''Since this is a daily thing if time is less than an hour then skip the next event
                ''

                Dim diff As TimeSpan = _resetServiceTime - System.DateTime.Now
                ' For example, with the setting at 02:00 and the current time 10:00, the
                ' difference is -8 hours, so the reset moves to tomorrow at 02:00 with an interval
                ' of 16 hours; at 01:30 the difference is 30 minutes, which also moves it to
                ' tomorrow.
                If diff.TotalSeconds < 3600 Then
                    _resetServiceTime = _resetServiceTime.AddDays(1)
                End If


                diff = _resetServiceTime - System.DateTime.Now
                _timerResetTasks.Interval = (diff.TotalMilliseconds)
                ' Firing only once lets OnTimedResetEvent compute each following interval from the
                ' wall clock.
                _timerResetTasks.AutoReset = False  'do not fire again until set the interval again

            Catch ane As System.ArgumentNullException
                ' Each of the three expected failures is logged at Information level and leaves
                ' resetTimeRead False, so the service starts without a daily reset.
                _trace.TraceEvent(TraceEventType.Information, 0, "Failed reading ResetServiceTime from Config file. No value")
            Catch ioe As System.InvalidOperationException
                _trace.TraceEvent(TraceEventType.Information, 0, "Failed reading ResetServiceTime from Config file. Not found in file")
            Catch fex As FormatException
                _trace.TraceEvent(TraceEventType.Information, 0, "Failed converting Reset Event Time")
            End Try

            ' The handler is attached even when no time was read; the timer just never starts in
            ' that case.
            AddHandler _timerResetTasks.Elapsed, AddressOf OnTimedResetEvent
            If resetTimeRead = True Then
                _timerResetTasks.Start()
                _trace.TraceEvent(TraceEventType.Information, 0, "Service will restart at {0}.", _resetServiceTime)
            End If


            ' At startup every task is run, whether or not it has targets.
            For Each task In _taskManager.GetItems()
                _executionManager.Run(task.Id)
            Next

        Catch ex As CommunicationException
            ' Communication failures are logged separately from other failures, and both are
            ' rethrown so WinServiceHost.OnStart fails.
            _trace.TraceEvent(TraceEventType.Critical, 0, "A communication exception occurred during service startup:{0}{1}", Environment.NewLine, ex)
            Throw

        Catch ex As Exception
            _trace.TraceEvent(TraceEventType.Critical, 0, "An unknown exception occurred during service startup:{0}{1}", Environment.NewLine, ex)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Stops the service.
    ''' </summary>
    Public Sub [Stop]()
        ' Faulted hosts are aborted and the rest are closed; see StopHost.
        For Each host In _hosts
            StopHost(host)
        Next
        _hosts.Clear()

        ' The timers only exist after a Start that got past host creation, hence the checks for
        ' Nothing.
        If _timerDeleteLogs IsNot Nothing Then
            _timerDeleteLogs.Stop()
            RemoveHandler _timerDeleteLogs.Elapsed, AddressOf OnTimedEvent
            _timerDeleteLogs.Dispose()
        End If

        If _timerResetTasks IsNot Nothing Then
            _timerResetTasks.Stop()
            RemoveHandler _timerResetTasks.Elapsed, AddressOf OnTimedResetEvent
            _timerResetTasks.Dispose()
        End If

        ' Unsubscribing needs the same flag test as in Start; _saveTriggers is Nothing when Stop
        ' runs before composition.
        If (_options And SerializationOptions.SaveOnChange) <> 0 AndAlso _saveTriggers IsNot Nothing Then
            For Each trigger In _saveTriggers
                RemoveHandler trigger.SaveDataChanged, AddressOf NotifySaveDataChangedHandler
            Next
        End If
        ' When the options were cleared by an import or by app-data deletion, no final save is
        ' made.
        If (_options And SerializationOptions.SaveOnExit) <> 0 Then
            SaveState()
        End If
    End Sub

#End Region

#Region "Persistence Management"

    ''' <summary>
    ''' Saves the target and task state.
    ''' </summary>
    Friend Sub SaveState()
        ' Saves from the change handler, from Stop and from import-related option swaps all run
        ' under this one lock.
        SyncLock _serializerLock
            ' Before composition there is no serializer, and the save is skipped.
            If _serializer Is Nothing Then Return
            _serializer.Serialize(_taskManager, _targetManager)
        End SyncLock
    End Sub


    ''' <summary>
    ''' Raised by any imported save trigger, on the thread of whichever part changed.
    ''' </summary>
    Private Sub NotifySaveDataChangedHandler(ByVal sender As Object, ByVal e As EventArgs)
        ' Checked again at each call because _options can lose SaveOnChange while the handlers
        ' stay attached.
        If (_options And SerializationOptions.SaveOnChange) <> 0 Then
            SaveState()
        End If
    End Sub

#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' Stops all Tasks
    ''' </summary>
    Friend Sub StopAllTasks()
        ''stop all tasks
        For Each task In _taskManager.GetItems()
            ' Used before an import and by the daily reset; it stops every task the task manager
            ' lists.
            _executionManager.Stop(task.Id)
        Next

    End Sub

    ''' <summary>
    ''' Hosts an item manager at "/name" and its event source at "/name/Events", then writes the
    ''' known item types and each item to the Verbose trace.
    ''' </summary>
    Private Sub StartHostWithEvents(Of TItem As Core.TransferItem, TEvents, TManager As Core.Services.IItemManager(Of TItem))(ByVal manager As TManager, ByVal events As TEvents, ByVal name As String)

        _hosts.Add(StartHost(
                   Of TManager)(
                       manager,
                       New Uri(_serviceBaseAddress & "/" & name),
                       name))

        _hosts.Add(StartHost(
                   Of TEvents)(
                       events,
                       New Uri(_serviceBaseAddress & "/" & name & "/Events"),
                       name & " Events"))

        ' For example, with name "Tasks" this logs "Loaded Tasks types: " followed by the
        ' comma-separated type names.
        _trace.TraceEvent(TraceEventType.Verbose, 0, "Loaded {0} types: {1}", name, String.Join(", ", manager.GetItemTypes()))

        For Each item In manager.GetItems()
            _trace.TraceEvent(TraceEventType.Verbose, 0, "{0} [{1}] ({2})", item.Name, item.Type, item.Id)
        Next

    End Sub

    ''' <summary>
    ''' Same two endpoints as the generic overload, for the execution manager, without listing any
    ''' items.
    ''' </summary>
    Private Sub StartHostWithEvents(ByVal manager As Core.Services.IExecutionManager, ByVal events As Core.Services.IExecutionEventSource, ByVal name As String)

        _hosts.Add(StartHost _
                   (Of Core.Services.IExecutionManager) _
                       (manager,
                       New Uri(_serviceBaseAddress & "/" & name),
                       name))

        _hosts.Add(StartHost _
                  (Of Core.Services.IExecutionEventSource) _
                       (events,
                       New Uri(_serviceBaseAddress & "/" & name & "/Events"),
                       name & " Events"))
    End Sub

    ''' <summary>
    ''' Lets a contract type that is only known at run time, such as a plugin's ServiceType, be
    ''' hosted through the generic StartHost.
    ''' </summary>
    Private Function StartNonGenericHost(
                  ByVal type As Type,
                  ByVal instance As Object,
                  ByVal uri As Uri,
                  ByVal name As String) As ServiceHost
        If type Is Nothing Then Throw New ArgumentNullException(NameOf(type))
        If instance Is Nothing Then Throw New ArgumentNullException(NameOf(instance))
        If uri Is Nothing Then Throw New ArgumentNullException(NameOf(uri))
        If name Is Nothing Then Throw New ArgumentNullException(NameOf(name))
        If String.IsNullOrWhiteSpace(name) Then Throw New ArgumentException("Name cannot be blank.", NameOf(name))

        ' The instance must implement the contract type, or the endpoint added in StartHost would
        ' not match the service object.
        If Not type.IsAssignableFrom(instance.GetType) Then Throw New ArgumentException("Instance is not an object of a valid type.")

        ' Reflection finds the single private instance method named StartHost and closes it over
        ' the runtime type; any exception it throws arrives wrapped in TargetInvocationException.
        Return DirectCast(
            Me.GetType().GetMethod(
                "StartHost",
                Reflection.BindingFlags.Instance Or
                Reflection.BindingFlags.NonPublic
                ).MakeGenericMethod({type}).Invoke(Me,
                    {
                        instance,
                        uri,
                        name
                    }
                    ), ServiceHost)
    End Function

    Private Function StartHost(Of T)(
            ByVal instance As T,
            ByVal uri As Uri,
            ByVal name As String
            ) As ServiceHost
        ' The host is built around an existing instance, so every call on this endpoint is served
        ' by that same object.
        Dim host As New ServiceHost(instance, uri)

        ' The empty relative address is replaced on the next line by the endpoint built from the
        ' full URI.
        Dim endpoint = host.AddServiceEndpoint(
            GetType(T),
            Core.Serialization.WcfBindingHelper.CreateDefaultBinding(),
            ""
            )

        endpoint.Address = Core.Serialization.WcfBindingHelper.CreateEndpoint(uri)

        ' Faults are only logged; the host stays in _hosts until Stop aborts it.
        AddHandler host.Faulted, AddressOf Host_Faulted

        _trace.TraceEvent(TraceEventType.Verbose, 0, "Opening {0} host", name)
        host.Open()
        ' The log shows the endpoint address with the first base-address-length characters
        ' removed, for example "/Targets/Events".
        _trace.TraceEvent(TraceEventType.Start, 0, "{1} service is running and listening on {0}", endpoint.Address.ToString.Substring(_serviceBaseAddress.Length), name)

        Return host
    End Function

    ''' <summary>
    ''' Shared, since it only needs the host and the shared trace.
    ''' </summary>
    Private Shared Sub StopHost(host As ServiceHost)
        If host Is Nothing Then Return

        ' Each host here was built with a single base address, which is the one logged.
        _trace.TraceEvent(TraceEventType.Stop, 0, "Stopping service listening on {0}", host.BaseAddresses(0))
        ' A faulted host cannot be closed gracefully, so it is aborted instead.
        If host.State = ServiceModel.CommunicationState.Faulted Then
            host.Abort()
        Else
            host.Close()
        End If
    End Sub

    ''' <summary>
    ''' The sender is the ServiceHost whose Faulted event was wired in StartHost.
    ''' </summary>
    Private Shared Sub Host_Faulted(ByVal sender As Object, ByVal e As EventArgs)
        _trace.TraceEvent(TraceEventType.Error, 0, "A fault occurred in the service at {0}.", DirectCast(sender, ServiceHost).BaseAddresses(0))
    End Sub

    Private Shared Sub LogAppDomainException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        ' The exception is logged before Trace.Flush is called, so the message is written out
        ' before the process ends.
        _trace.TraceEvent(TraceEventType.Critical, 0, "An unhandled exception occurred:{0}{1}", Environment.NewLine, e.ExceptionObject)
        Trace.Flush()
    End Sub
#End Region

#Region "Log Management"

    ''' <summary>
    ''' Called by composition once every import is set, which is the first point where the
    ''' serializer and managers exist for the log manager.
    ''' </summary>
    Public Sub OnImportsSatisfied() Implements IPartImportsSatisfiedNotification.OnImportsSatisfied
        ' The log manager receives the serializer and both managers, and it raises the import
        ' events handled below.
        _logManager = New LogManager(_logDirectory, _serializer, _taskManager, _targetManager)
        ' Handlers are attached once, so every import the log manager performs is wrapped by these
        ' two steps.
        AddHandler _logManager.ImportingData, AddressOf BeforeImportData
        AddHandler _logManager.DataImported, AddressOf AfterImportData
    End Sub

    ''' <summary>
    ''' Runs before imported data replaces files: it switches saving off and stops every task.
    ''' </summary>
    Private Sub BeforeImportData(
        ByVal sender As Object,
        ByVal e As EventArgs)
        SyncLock _serializerLock
            ' The options are captured under the same lock as saving and restored in
            ' AfterImportData once tasks have restarted; until then nothing is saved over the
            ' imported files.
            _importSaveOptions = _options
            ' Only the two save bits are cleared; Load stays set in the saved copy for
            ' AfterImportData to check.
            _options = _options And Not (SerializationOptions.SaveOnChange Or SerializationOptions.SaveOnExit)
        End SyncLock
        _trace.TraceEvent(TraceEventType.Verbose, 0, "Stopping all tasks before import")
        StopAllTasks()
    End Sub

    ''' <summary>
    ''' Reloads the imported state, restarts tasks that have targets and then restores saving.
    ''' </summary>
    Private Sub AfterImportData(
        ByVal sender As Object,
        ByVal e As EventArgs)

        ' Start all of the tasks which should be Run 
        Try
            _trace.TraceEvent(TraceEventType.Information, 0, "Restarting tasks after import")

            ' The managers take what was imported, as at Start. Clearing a task deletes its folder
            ' of files, so the Tasks folder, which the import has filled, stays aside meanwhile.
            If (_importSaveOptions And SerializationOptions.Load) <> 0 Then
                ' Creating the folder first means the move below works even when the import
                ' brought no Tasks folder; the move fails if a "Tasks.import" folder is already
                ' there.
                Dim taskFiles = Path.Combine(_logDirectory, "Tasks")
                Directory.CreateDirectory(taskFiles)
                Directory.Move(taskFiles, taskFiles & ".import")
                _taskManager.Clear()
                _targetManager.Clear()
                Directory.Move(taskFiles & ".import", taskFiles)
                ' The managers are empty at this point, so deserializing fills them with only the
                ' imported tasks and targets.
                _serializer.Deserialize(_taskManager, _targetManager)
            End If

            ' As in the daily reset, tasks without targets are not restarted.
            For Each task In _taskManager.GetItems()
                If task.Targets.Count > 0 Then
                    _executionManager.Run(task.Id)
                End If
            Next
        Catch ex As Exception
            _trace.TraceEvent(TraceEventType.Critical, 0, "An unknown exception occurred while loading import data:{0}{1}", Environment.NewLine, ex)
            Throw
        End Try

        SyncLock _serializerLock
            _trace.TraceEvent(TraceEventType.Verbose, 0, "Resuming saving after import")
            ' Restoring under the lock means a save already in progress finishes before
            ' SaveOnChange and SaveOnExit become active again.
            _options = _importSaveOptions
        End SyncLock

    End Sub

#End Region

End Class
