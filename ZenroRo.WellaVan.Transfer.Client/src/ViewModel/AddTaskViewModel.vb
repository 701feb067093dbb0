' Drives the dialog that creates a new transfer task or edits an existing one, binding name, type,
' color, schedule, target selection and type-specific settings to plugin configurators found by
' their metadata type. Choosing a type through SelectedType resets the color, the settings object
' and the editor control from that type's configurator, and clears the schedule so
' TryCreateSchedule can fetch one for the new type. Save validates the settings with the
' configurator, then either SaveEdits or CreateTask pushes changes to the TaskManager and
' TaskFileManager inside connected operations. The editing constructor runs the plain one first,
' then overwrites the type defaults with the task's stored values.
Imports ZenroRo.WellaVan.Transfer.Client.Plugins
Imports ZenroRo.WellaVan.Transfer.Client.ServiceClients
Imports ZenroRo.WellaVan.Transfer.Client.Model
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Plugins
Imports ZenroRo.WellaVan.Transfer.Core.Services
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Linq

Namespace ViewModel
    Friend NotInheritable Class AddTaskViewModel
        Inherits ViewModelBase

        ''' <summary>
        ''' Plugins stay lazy; TaskTypes reads only Metadata, while AllColors and GetConfigurator
        ''' read Value and so create the configurator instances.
        ''' </summary>
        Private ReadOnly _configurators As IEnumerable(Of Lazy(Of ITaskInfoConfigurator, ITransferItemMetadata))

        Private ReadOnly _manager As TaskManager
        Private ReadOnly _fileManager As TaskFileManager
        Private ReadOnly _executor As IExecutionManager
        ''' <summary>
        ''' Set only by the editing constructor; its presence is what switches Save into edit mode
        ''' and gives VerifyUniqueName an id other than Guid.Empty.
        ''' </summary>
        Private ReadOnly _editingTask As Task
        Private ReadOnly _anonymousGroup As TargetGroup

        Private _taskName As String
        ''' <summary>
        ''' Wraps a collection no other member keeps, so the set of groups stays fixed after
        ''' construction and only each selector's Selected state changes.
        ''' </summary>
        Private ReadOnly _targets As ReadOnlyObservableCollection(Of TargetGroupSelector)
        Private _selectedType As String
        Private _selectedColor As Color
        Private _selectedTypeConfigurator As Control
        Private _selectedTypeInfo As Object
        ''' <summary>
        ''' Stays Nothing until a schedule is cloned from an edited task or fetched by
        ''' TryCreateSchedule; a type change clears it again.
        ''' </summary>
        Private _schedule As Schedule

        Public Sub New(connectedStatusUpdate As Action(Of ConnectionStatus),
                       configurators As IEnumerable(Of Lazy(Of ITaskInfoConfigurator, ITransferItemMetadata)),
                       targets As ObservableCollection(Of Target),
                       manager As TaskManager,
                       fileManager As TaskFileManager,
                       executor As IExecutionManager)
            MyBase.New(connectedStatusUpdate)

            If configurators Is Nothing Then Throw New ArgumentNullException("configurators")
            If targets Is Nothing Then Throw New ArgumentNullException("targets")
            If manager Is Nothing Then Throw New ArgumentNullException("manager")
            If fileManager Is Nothing Then Throw New ArgumentNullException("fileManager")
            If executor Is Nothing Then Throw New ArgumentNullException("executor")

            _configurators = configurators
            _manager = manager
            _fileManager = fileManager
            _executor = executor

            ' Builds one selector per group returned by TargetGroup.GroupTargets, so the view
            ' binds to groups rather than to raw targets.
            Dim targetGroups = New ObservableCollection(Of TargetGroupSelector)()
            For Each group In TargetGroup.GroupTargets(targets, _anonymousGroup)
                targetGroups.Add(New TargetGroupSelector(group))
            Next

            _targets = New ReadOnlyObservableCollection(Of TargetGroupSelector)(targetGroups)
        End Sub

        Public Sub New(connectedStatusUpdate As Action(Of ConnectionStatus),
                       configurators As IEnumerable(Of Lazy(Of ITaskInfoConfigurator, ITransferItemMetadata)),
                       targets As ObservableCollection(Of Target),
                       manager As TaskManager,
                       fileManager As TaskFileManager,
                       executor As IExecutionManager,
                       task As Task)
            Me.New(connectedStatusUpdate, configurators, targets, manager, fileManager, executor)

            ' Order matters: setting SelectedType runs OnSelectedTypeChanged, which resets color,
            ' settings and schedule to type defaults, so the task's own color, schedule and
            ' settings are applied after it.
            TaskName = task.Name
            SelectedType = task.Type
            SelectedColor = task.UIBackgroundColor
            ' Cloned so edits in the dialog do not touch the task's schedule object before Save
            ' sends it.
            Schedule = task.Schedule.Clone()
            ' Written to the field directly, replacing the fresh settings created by the type
            ' change with a copy made by the configurator of the task's stored settings.
            _selectedTypeInfo = GetConfigurator(task.Type).Copy(task.Info)

            ' The set turns each selector lookup into a hash check; selectors whose id is not
            ' among the task's targets are explicitly deselected.
            Dim targetIds = New HashSet(Of Guid)(task.Targets)
            For Each target In TargetSelector.Flatten(_targets)
                target.Selected = targetIds.Contains(target.Id)
            Next

            ' Assigned last, so IsEditing is False while the setters above run.
            _editingTask = task
        End Sub

        Public ReadOnly Property IsEditing As Boolean
            Get
                Return _editingTask IsNot Nothing
            End Get
        End Property

        Public Property TaskName As String
            Get
                Return _taskName
            End Get
            Set(ByVal value As String)
                If Not String.Equals(value, _taskName, StringComparison.Ordinal) Then
                    _taskName = value
                    OnPropertyChanged("TaskName")
                End If
            End Set
        End Property

        Public ReadOnly Property Targets As ICollection(Of TargetGroupSelector)
            Get
                Return _targets
            End Get
        End Property

        ''' <summary>
        ''' Reads only plugin metadata, so listing the types does not instantiate any configurator.
        ''' </summary>
        Public ReadOnly Property TaskTypes As IEnumerable(Of String)
            Get
                Return _configurators.Select(Function(c) c.Metadata.Type)
            End Get
        End Property

        Public Property SelectedType As String
            Get
                Return _selectedType
            End Get
            Set(value As String)
                If Not String.Equals(value, _selectedType, StringComparison.Ordinal) Then
                    _selectedType = value
                    ' Called before the SelectedType notification so color, settings, editor and
                    ' schedule are already updated when listeners react.
                    OnSelectedTypeChanged()
                    OnPropertyChanged("SelectedType")
                End If
            End Set
        End Property

        Public Property SelectedColor As Color
            Get
                Return _selectedColor
            End Get
            Set(value As Color)
                If value <> _selectedColor Then
                    _selectedColor = value
                    OnPropertyChanged("SelectedColor")
                End If
            End Set
        End Property

        Public ReadOnly Property AllColors As IEnumerable(Of Color)
            Get
                Dim defaultColors = {Color.FromRgb(143, 51, 107), 'Raspberry
                                     Color.FromRgb(113, 81, 143), 'Grape
                                     Color.FromRgb(213, 99, 51)}  'Orange

                ' Three fixed colors plus each configurator's default, ordered by descending hue
                ' in sextant units from 0 up to 6.
                Dim colors = defaultColors.Concat(_configurators.Select(Function(c) c.Value.DefaultBackgroundColor))
                Return colors.OrderByDescending(Function(c)
                                                       Dim max = Math.Max(c.R, Math.Max(c.G, c.B))
                                                       Dim min = Math.Min(c.R, Math.Min(c.G, c.B))

                                                       ' max is never below min, so the difference always
                                                       ' fits in a byte; zero means a gray, whose hue is
                                                       ' taken as 0.
                                                       Dim delta As Byte = CByte(max - min)

                                                       Dim hue As Double
                                                       If delta = 0 Then
                                                           hue = 0
                                                       ElseIf c.R = max Then
                                                           hue = (CInt(c.G) - c.B) / delta
                                                       ElseIf c.G = max Then
                                                           hue = (CInt(c.B) - c.R) / delta + 2
                                                       Else
                                                           hue = (CInt(c.R) - c.G) / delta + 4
                                                       End If

                                                       ' Wraps negative hues into the 0 to 6 range.
                                                       ' Raspberry (143,51,107): R is max, delta 92, hue
                                                       ' (51-107)/92 = -0.609, wrapped to 5.391; Grape
                                                       ' (113,81,143) gives 4+32/62 = 4.516; Orange
                                                       ' (213,99,51) gives 48/162 = 0.296, so the list runs
                                                       ' Raspberry, Grape, Orange.
                                                       Return hue - 6 * Math.Floor(hue / 6)
                                                   End Function)
            End Get
        End Property

        Public ReadOnly Property SelectedTypeConfigurator As Control
            Get
                Return _selectedTypeConfigurator
            End Get
        End Property

        Public ReadOnly Property SelectedTypeInfo As Object
            Get
                Return _selectedTypeInfo
            End Get
        End Property

        Public Property Schedule As Schedule
            Get
                Return _schedule
            End Get
            Private Set(value As Schedule)
                If _schedule IsNot value Then
                    _schedule = value
                    OnPropertyChanged("Schedule")
                End If
            End Set
        End Property

        Private Sub OnSelectedTypeChanged()
            Dim configurator = GetConfigurator(_selectedType)

            SelectedColor = configurator.DefaultBackgroundColor
            ' A fresh settings object from the new type's configurator; settings made for the
            ' previous type are discarded.
            _selectedTypeInfo = configurator.CreateLocalInfo()
            OnPropertyChanged("SelectedTypeInfo")

            _selectedTypeConfigurator = configurator.CreateConfigurator()
            OnPropertyChanged("SelectedTypeConfigurator")

            ' Clearing the schedule lets the next TryCreateSchedule request one suited to the
            ' newly chosen type.
            Schedule = Nothing
        End Sub

        Public Sub TryCreateSchedule()
            ' Does nothing when a schedule already exists or no type is chosen, so repeated calls
            ' never replace a schedule the user is editing.
            If Schedule Is Nothing AndAlso Not String.IsNullOrEmpty(SelectedType) Then
                TryConnectedOperation(Sub() Schedule = _manager.CreateSchedule(SelectedType))
            End If
        End Sub

        Public Function Save(runNow As Boolean) As Boolean
            ' Runs before any server work, so invalid type settings stop the save with a message
            ' and a False result.
            Dim checkResult = GetConfigurator(SelectedType).CheckInfo(SelectedTypeInfo)
            If Not checkResult.IsValid Then
                MessageBox.Show(checkResult.Message, PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Hand)
                Return False
            End If

            Try
                If IsEditing Then
                    SaveEdits(runNow)
                Else
                    CreateTask(runNow)
                End If
                Return True
            Catch ex As InvalidOperationException
                MessageBox.Show(ex.Message, PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Hand)

                Return False
            End Try
        End Function

        Private Sub SaveEdits(runNow As Boolean)
            If String.IsNullOrEmpty(TaskName) Then Throw New InvalidOperationException("Cannot create a task without a name.")

            TryConnectedOperation(Sub()
                                      VerifyUniqueName()

                                      ' The configuration is only resent when the name or color
                                      ' actually differs from the task being edited.
                                      If Not String.Equals(_editingTask.Name, TaskName, StringComparison.Ordinal) OrElse _editingTask.UIBackgroundColor <> SelectedColor Then
                                          Dim config = New TaskConfig()
                                          config.Name = TaskName
                                          config.UIBackgroundColor = SelectedColor

                                          _manager.UpdateConfiguration(_editingTask.Id, config)
                                      End If

                                      ' Files are updated before the settings are sent, in the
                                      ' same order CreateTask uses.
                                      UpdateFiles(_editingTask)
                                      _manager.UpdateInfo(_editingTask.Id, SelectedTypeInfo)

                                      ' Nothing here means the type was changed and no new
                                      ' schedule was fetched, so the stored schedule is left as it
                                      ' is.
                                      If Schedule IsNot Nothing Then
                                          _manager.UpdateSchedule(_editingTask.Id, Schedule)
                                      End If

                                      ' Compares the task's stored target ids with the current
                                      ' selection to get the ids to add and to remove.
                                      Dim targetChanges = New TargetChanges(_editingTask.Targets, Targets)
                                      For Each target In targetChanges.Added
                                          If target <> _anonymousGroup.Id Then
                                              _manager.AddTarget(_editingTask.Id, target)
                                          End If
                                      Next

                                      For Each target In targetChanges.Removed
                                          _manager.RemoveTarget(_editingTask.Id, target)
                                      Next

                                      ' Runs only after every update above has been sent, so the
                                      ' immediate run sees the saved task.
                                      If runNow Then
                                          _executor.RunImmediately(_editingTask.Id)
                                      End If
                                  End Sub)
        End Sub

        Private Sub CreateTask(runNow As Boolean)
            If String.IsNullOrEmpty(SelectedType) Then Throw New InvalidOperationException("Cannot create a task without a type.")
            If String.IsNullOrEmpty(TaskName) Then Throw New InvalidOperationException("Cannot create a task without a name.")

            TryConnectedOperation(Sub()
                                      VerifyUniqueName()
                                      ' The manager creates the task first; its id is then used
                                      ' for every later call in this block.
                                      Dim task = _manager.Create(SelectedType, TaskName)

                                      Dim config = New TaskConfig()
                                      config.Name = TaskName
                                      config.UIBackgroundColor = SelectedColor

                                      ' Sent unconditionally, unlike SaveEdits, because a new task
                                      ' has no earlier color to compare against.
                                      _manager.UpdateConfiguration(task.Id, config)

                                      UpdateFiles(task)
                                      _manager.UpdateInfo(task.Id, SelectedTypeInfo)

                                      If Schedule IsNot Nothing Then
                                          _manager.UpdateSchedule(task.Id, Schedule)
                                      End If

                                      ' Only selectors currently marked selected are added, since
                                      ' a new task has no earlier targets to remove.
                                      For Each target In TargetSelector.GetSelected(Targets)
                                          If target.Id <> _anonymousGroup.Id Then
                                              _manager.AddTarget(task.Id, target.Id)
                                          End If
                                      Next

                                      If runNow Then
                                          _executor.RunImmediately(task.Id)
                                      End If
                                  End Sub)
        End Sub

        Private Sub VerifyUniqueName()
            ' A new task passes Guid.Empty; an edited task passes its own id so the manager can
            ' tell the task apart from others when checking the name.
            Dim taskId = If(_editingTask Is Nothing, Guid.Empty, _editingTask.Id)

            If Not _manager.CheckUniqueName(TaskName, taskId) Then
                Throw New InvalidOperationException("Task names must all be unique.")
            End If
        End Sub

        Private Function GetConfigurator(type As String) As ITaskInfoConfigurator
            ' Matches the metadata type with an ordinal comparison and returns Nothing when no
            ' configurator matches; only matching entries have their lazy Value created.
            Return _configurators.Where(Function(c) String.Equals(c.Metadata.Type, type, StringComparison.Ordinal)).Select(Function(c) c.Value).FirstOrDefault()
        End Function

        Private Sub UpdateFiles(task As Task)
            ' Uses the configurator for the task's own type, which for a new task is the type the
            ' manager returned after creation.
            _fileManager.UpdateFiles(task.Id, SelectedTypeInfo, GetConfigurator(task.Type))
        End Sub
    End Class
End Namespace
