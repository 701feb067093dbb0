' Presents the transfer tasks and targets to the main window, along with connection state, the
' service address and the latest transfer message. The constructor wraps each Task in a TaskStatus
' through a mirror of the source collection. The mirror factory takes the executor's status,
' applies any configurator registered for the task type, then restores the saved ShowFull and
' ShowInfo values. Handlers on the settings, on the mirror and on each status enforce single
' expansion when AllowMultipleExpanded is off, using _updatingTaskStatus to stop the cascade from
' re-entering. UpdateSettings writes the display state back into settings.TasksDisplay, which the
' factory reads whenever it builds a status.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports ZenroRo.Collections
Imports ZenroRo.WellaVan.Transfer.Client.Model
Imports ZenroRo.WellaVan.Transfer.Client.Plugins
Imports ZenroRo.WellaVan.Transfer.Client.ServiceClients
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services
Namespace ViewModel
    ''' <summary>
    ''' Acts as the main window's data context, forwarding user actions on a task to the task, file
    ''' and execution managers by task Id.
    ''' </summary>
    Friend NotInheritable Class MainWindowViewModel
        Inherits ViewModelBase

        Private ReadOnly _manager As ITaskManager
        Private ReadOnly _fileManager As TaskFileManager
        Private ReadOnly _executor As IExecutionManager
        Private ReadOnly _settings As ApplicationSettings
        Private ReadOnly _taskSource As ObservableCollection(Of Task)
        ''' <summary>
        ''' Holds one TaskStatus per Task in _taskSource, built by the factory given in the
        ''' constructor; the view binds to this collection, not to the source.
        ''' </summary>
        Private ReadOnly _tasks As MirrorObservableCollection(Of Task, TaskStatus)
        Private ReadOnly _targets As ObservableCollection(Of Target)
        ''' <summary>
        ''' ExpandAll can run only while AllowMultipleExpanded is on, because expanding every task
        ''' would break the single-expansion rule. CollapseAll passes Nothing as its can-execute
        ''' check.
        ''' </summary>
        Private ReadOnly _expandAllCommand As RelayCommand = New RelayCommand(AddressOf OnExpandAllExecuted, AddressOf OnCanExecuteExpandAll)
        Private ReadOnly _collapseAllCommand As RelayCommand = New RelayCommand(AddressOf OnCollapseAllExecuted, Nothing)
        Private _connectionStatus As ConnectionStatus
        Private _serviceAddress As String
        Private _lastTransferStatus As String
        ''' <summary>
        ''' Set while this class changes ShowFull itself, so that OnTaskStatusPropertyChanged
        ''' ignores the property changes that result.
        ''' </summary>
        Private _updatingTaskStatus As Boolean
        Public Sub New(tasks As ObservableCollection(Of Task), targets As ObservableCollection(Of Target), manager As ITaskManager, fileManager As TaskFileManager, executor As ExecutionManager, configurators As Dictionary(Of String, ITaskInfoConfigurator), settings As ApplicationSettings)
            ' The base receives no connection callback, so any call to TryConnectedOperation from
            ' this class throws InvalidOperationException.
            MyBase.New(Nothing)
            If tasks Is Nothing Then Throw New ArgumentNullException("tasks")
            If targets Is Nothing Then Throw New ArgumentNullException("targets")
            If manager Is Nothing Then Throw New ArgumentNullException("manager")
            If fileManager Is Nothing Then Throw New ArgumentNullException("fileManager")
            If executor Is Nothing Then Throw New ArgumentNullException("executor")
            If configurators Is Nothing Then Throw New ArgumentNullException("configurators")

            _taskSource = tasks
            ' The factory runs once for each Task to be mirrored. Its result depends on the
            ' registered configurators and on settings.TasksDisplay at the moment it runs.
            _tasks = MirrorObservableCollection.Create(Of Task, TaskStatus, ObservableCollection(Of Task))(tasks, Function(t)
                                                                  Dim status As TaskStatus = executor.GetTaskStatus(t)
                                                                  ' If a configurator is registered for the type, assign selection / display configuration here
                                                                  If configurators.ContainsKey(t.Type) Then
                                                                      Dim config As ITaskInfoConfigurator = configurators(t.Type)
                                                                      ' A configurator may have no status display (Nothing).
                                                                      Dim display = config.CreateStatusDisplay()
                                                                      ' A configurator that returns Nothing leaves the
                                                                      ' status display the executor supplied.
                                                                      If display IsNot Nothing Then status.StatusDisplay = display
                                                                      ' UpdateFiles later calls this selector; tasks
                                                                      ' without a configurator keep a FileSelector of
                                                                      ' Nothing, so UpdateFiles does nothing for them.
                                                                      status.FileSelector = AddressOf config.GetTaskFiles
                                                                  End If

                                                                  ' If an entry exists in the settings, set the showFull from
                                                                  ' that entry, otherwise if multiple selection is disabled, set
                                                                  ' the showFull based on whether no other task is shown.
                                                                  Dim existing = settings.TasksDisplay.FirstOrDefault(Function(d) d.Id = t.Id)
                                                                  ' A saved entry wins over the single-expansion rule,
                                                                  ' so both ShowFull and ShowInfo come back exactly as
                                                                  ' UpdateSettings stored them.
                                                                  If existing IsNot Nothing Then
                                                                      status.ShowFull = existing.ShowFull
                                                                      status.ShowInfo = existing.ShowInfo
                                                                  ElseIf Not settings.AllowMultipleExpanded Then
                                                                      ' _tasks can still be Nothing while the mirror is
                                                                      ' being created, hence the check. For example, with
                                                                      ' multiple expansion off and one status already
                                                                      ' showing full, a new task with no saved entry
                                                                      ' starts collapsed.
                                                                      If _tasks IsNot Nothing AndAlso _tasks.Where(Function(x) x.ShowFull).Count > 0 Then
                                                                          status.ShowFull = False
                                                                      End If
                                                                  End If
                                                                  Return status
                                                              End Function)
            _targets = targets
            ' Replace and Reset on the targets trigger a complete rebuild of the task statuses;
            ' see TargetsCollectionChanged.
            AddHandler _targets.CollectionChanged, AddressOf TargetsCollectionChanged

            _manager = manager
            _fileManager = fileManager
            _executor = executor
            _settings = settings

            ' Progress updates only set LastTransferStatus; they never change task statuses.
            executor.TransferProgress.Subscribe(AddressOf OnTransferProgressChanged)
            AddHandler settings.PropertyChanged, AddressOf OnSettingsPropertyChanged

            ' Perform extra logic to monitor task status elements
            AddHandler _tasks.CollectionChanged, AddressOf OnTaskCollectionChanged
            For Each status In _tasks
                AddHandler status.PropertyChanged, AddressOf OnTaskStatusPropertyChanged
            Next status
        End Sub

        ''' <summary>
        ''' Gets the collection of tasks defined in the service configuration.
        ''' </summary>
        Public ReadOnly Property Tasks As ObservableCollection(Of TaskStatus)
            Get
                Return _tasks
            End Get
        End Property

        ''' <summary>
        ''' Gets the collection of targets defined in the service configuration.
        ''' </summary>
        Public ReadOnly Property Targets As ObservableCollection(Of Target)
            Get
                Return _targets
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the current connection status to the service.
        ''' </summary>
        Public Property ConnectionStatus As ConnectionStatus
            Get
                Return _connectionStatus
            End Get

            Set(value As ConnectionStatus)
                ' Raises PropertyChanged only on a real change, so bindings are not refreshed for
                ' repeated equal values.
                If value <> _connectionStatus Then
                    _connectionStatus = value
                    OnPropertyChanged("ConnectionStatus")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the service address for display.
        ''' </summary>
        Public Property ServiceAddress As String
            Get
                Return _serviceAddress
            End Get

            Set(value As String)
                ' Compares ordinally and case-sensitively, so a change of letter case alone still
                ' notifies.
                If Not String.Equals(value, _serviceAddress, StringComparison.Ordinal) Then
                    _serviceAddress = value
                    OnPropertyChanged("ServiceAddress")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets information about the last transfer.
        ''' </summary>
        Public Property LastTransferStatus As String
            Get
                Return _lastTransferStatus
            End Get

            Set(value As String)
                ' The VB <> operator on strings treats Nothing and "" as equal, so switching
                ' between them raises no notification.
                If value <> _lastTransferStatus Then
                    _lastTransferStatus = value
                    OnPropertyChanged("LastTransferStatus")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets the command used to expand a task to show full status.
        ''' </summary>
        Public ReadOnly Property ExpandAllCommand As RelayCommand
            Get
                Return _expandAllCommand
            End Get
        End Property

        ''' <summary>
        ''' Gets the command used to collapse a task status.
        ''' </summary>
        Public ReadOnly Property CollapseAllCommand As RelayCommand
            Get
                Return _collapseAllCommand
            End Get
        End Property

        ''' <summary>
        ''' Marks the task for deletion.
        ''' </summary>
        Public Sub Delete(task As Task)
            If task Is Nothing Then Throw New ArgumentNullException("task")

            ' Deletes the task only if the user answers Yes; otherwise nothing happens.
            If MessageBox.Show(String.Format(CultureInfo.CurrentCulture, "Are you sure you want to delete {0}?  This operation cannot be undone.", task.Name), PathHelper.MessageBoxTitle, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                _manager.Delete(task.Id)
            End If
        End Sub

        ''' <summary>
        ''' Skips the next run of the specified task.
        ''' </summary>
        Public Sub SkipRun(task As Task)
            ' Only the task Id is passed on, so task must not be Nothing, or this line throws
            ' NullReferenceException.
            _executor.SkipRun(task.Id)
        End Sub

        ''' <summary>
        ''' Stops execution on the specified task.
        ''' </summary>
        Public Sub [Stop](task As Task)
            _executor.Stop(task.Id)
        End Sub

        ''' <summary>
        ''' Immediately starts execution on the specified task.
        ''' </summary>
        Public Sub RunImmediately(task As Task)
            _executor.RunImmediately(task.Id)
        End Sub

        ''' <summary>
        ''' Forces execution on the specified task even if it is skipped due to dates or an existing ignore all status.
        ''' </summary>
        Public Sub ForceTransfer(task As Task)
            _executor.ForceTransfer(task.Id)
        End Sub

        ''' <summary>
        ''' Immediately starts execution to the specified target of the task.
        ''' </summary>
        Public Sub RunTarget(task As Guid, target As Guid)
            _executor.RunTarget(task, target)
        End Sub

        ''' <summary>
        ''' Updates the file list.
        ''' </summary>
        Public Sub UpdateFiles(task As Guid)
            ' Looks the status up by task Id; an unknown Id leaves the file list and the task info
            ' unchanged.
            Dim status = _tasks.Where(Function(t) t.Task.Id = task).FirstOrDefault()
            If status IsNot Nothing AndAlso status.FileSelector IsNot Nothing Then
                ' The selector derives the file list from the task's Info. The file manager
                ' receives that list, and the task manager then receives the same Info object.
                _fileManager.UpdateFiles(status.Task.Id, status.FileSelector(status.Task.Info))
                _manager.UpdateInfo(status.Task.Id, status.Task.Info)
            End If
        End Sub

        ''' <summary>
        ''' Updates the settings information based on the UI elements changed.
        ''' </summary>
        Public Sub UpdateSettings()
            ' Clearing first keeps only tasks still present in _tasks, stored in display order,
            ' with no duplicate entries.
            _settings.TasksDisplay.Clear()
            For Each task In _tasks
                _settings.TasksDisplay.Add(New TaskDisplay(task.Task.Id, task.ShowFull, task.ShowInfo))
            Next task
        End Sub

        ''' <summary>
        ''' Collapses all non-first expanded tasks.
        ''' </summary>
        ''' <remarks>Has no effect when operating in multiple select mode.</remarks>
        Private Sub CollapseAllButOne()
            ' Without this guard, each ShowFull change below would run OnTaskStatusPropertyChanged
            ' again.
            _updatingTaskStatus = True

            ' Keeps the first expanded task in list order. For example, ShowFull values [False,
            ' True, True, False] become [False, True, False, False].
            Dim foundExpanded As Boolean
            For Each task In _tasks
                If foundExpanded Then
                    task.ShowFull = False
                ElseIf task.ShowFull Then
                    foundExpanded = True
                End If
            Next task

            _updatingTaskStatus = False
        End Sub

        Private Sub OnTransferProgressChanged(e As TransferProgressEventArgs)
            ' Progress for a task that is not in the mirror is ignored.
            Dim task = _tasks.FirstOrDefault(Function(t) t.Task.Id = e.Task)
            If task IsNot Nothing Then
                ' Guid.Empty marks a message about the whole task, shown as "Name: message". Other
                ' messages appear as "Name to TargetName: message", and are dropped if the target
                ' Id is unknown.
                If e.Target = Guid.Empty Then
                    LastTransferStatus = String.Format(CultureInfo.CurrentCulture, "{0}: {1}", task.Task.Name, e.Message)
                Else
                    Dim target = _targets.FirstOrDefault(Function(t) t.Id = e.Target)
                    If target IsNot Nothing Then
                        LastTransferStatus = String.Format(CultureInfo.CurrentCulture, "{0} to {1}: {2}", task.Task.Name, target.Name, e.Message)
                    End If
                End If
            End If
        End Sub

        Private Sub OnSettingsPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Only the switch to single-expansion mode acts; turning multiple expansion on leaves
            ' every task as it is.
            If String.Equals(e.PropertyName, "AllowMultipleExpanded", StringComparison.Ordinal) Then
                If Not _settings.AllowMultipleExpanded Then
                    CollapseAllButOne()
                End If
            End If
        End Sub

        Private Sub OnTaskCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            ' A Move only reorders the same statuses, so their handlers must stay attached.
            If e.Action = NotifyCollectionChangedAction.Move Then Return
            If e.OldItems IsNot Nothing Then
                For Each status In e.OldItems.OfType(Of TaskStatus)()
                    RemoveHandler status.PropertyChanged, AddressOf OnTaskStatusPropertyChanged
                    ' Statuses leaving the mirror are detached and disposed here, so this class
                    ' owns their disposal.
                    status.Dispose()
                Next status
            End If

            If e.NewItems IsNot Nothing Then
                For Each status In e.NewItems.OfType(Of TaskStatus)()
                    AddHandler status.PropertyChanged, AddressOf OnTaskStatusPropertyChanged
                Next status
            End If
        End Sub

        Private Sub OnTaskStatusPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Setting other tasks' ShowFull below raises this event again; the flag turns those
            ' nested calls into no-ops.
            If Not _updatingTaskStatus Then
                _updatingTaskStatus = True
                Dim status = CType(sender, TaskStatus)
                If String.Equals(e.PropertyName, "ShowFull", StringComparison.Ordinal) Then
                    ' Collapse all other tasks if multiple expansion isn't enabled
                    If Not _settings.AllowMultipleExpanded Then
                        ' Only expanding a task collapses the others; collapsing a task changes
                        ' nothing else.
                        If status.ShowFull Then
                            For Each task In _tasks
                                If task IsNot status Then task.ShowFull = False
                            Next task
                        End If
                    End If
                End If
                _updatingTaskStatus = False
            End If
        End Sub

        Private Function OnCanExecuteExpandAll(parameter As Object) As Boolean
            Return _settings.AllowMultipleExpanded
        End Function

        Private Sub OnExpandAllExecuted(parameter As Object)
            For Each task In _tasks
                task.ShowFull = True
            Next task
        End Sub

        Private Sub OnCollapseAllExecuted(parameter As Object)
            For Each task In _tasks
                task.ShowFull = False
            Next task
        End Sub

        Friend Sub ReorderTask(list As IList, toMove As Object, targetIndex As Integer)
            ' Drops from any other list are ignored.
            If list Is _tasks Then
                ' Clamps the target to the last index. For example, with 3 tasks a targetIndex of
                ' 5 becomes 2.
                If targetIndex >= _tasks.Count Then targetIndex = _tasks.Count - 1

                ' Moves the underlying Task within _taskSource, not the TaskStatus. The index is
                ' looked up in the source collection, so the mirror's order is never relied on
                ' directly.
                Dim index = _taskSource.IndexOf(CType(toMove, TaskStatus).Task)
                If index >= 0 Then
                    _taskSource.Move(index, targetIndex)
                End If
            End If
        End Sub

        Public Sub RemirrorAllItems()
            ' An empty mirror has nothing to rebuild.
            If _tasks.Count = 0 Then Return
            _tasks.RemirrorItems(True)
        End Sub

        ' Force a complete redisplay when the targets change
        Private Sub TargetsCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            ' Only Replace and Reset trigger the rebuild; Add, Remove and Move of targets leave
            ' the statuses as they are.
            If e.Action = NotifyCollectionChangedAction.Replace OrElse e.Action = NotifyCollectionChangedAction.Reset Then
                If _tasks.Count = 0 Then Return
                ' Saves the current expansion state first, so the factory can read it back from
                ' TasksDisplay when the statuses are rebuilt.
                UpdateSettings()
                _tasks.RemirrorItems(True)
            End If
        End Sub
    End Class
End Namespace
