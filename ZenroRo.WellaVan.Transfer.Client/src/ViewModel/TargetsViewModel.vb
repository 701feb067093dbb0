' Backs the target-editing screen. Edits go to a shared collection of Target objects, and a
' mirrored collection of EditingTarget wrappers is what the view binds to. The collection is
' validated by CanSaveChanges and committed by SaveChanges through the TargetManager inside
' TryConnectedOperation; SaveChanges does not call CanSaveChanges itself. Discovery, group
' editing, connection testing and pattern-based renaming are offered as RelayCommands that open
' modal windows. An IsDiscovering flag links the discover command, the wrapper factory and a
' five-second timer that ends a discovery session.
Imports System.Collections.ObjectModel
Imports System.ComponentModel.Composition
Imports System.Globalization
Imports System.Reactive.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports ZenroRo.Collections
Imports ZenroRo.WellaVan.Transfer.Client.Model
Imports ZenroRo.WellaVan.Transfer.Client.Plugins
Imports ZenroRo.WellaVan.Transfer.Client.ServiceClients
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services

Namespace ViewModel
Friend NotInheritable Class TargetsViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Keyed by target type string; these keys decide which types can be added, tested, discovered
    ''' and shown as type groups.
    ''' </summary>
    Private ReadOnly _configurators As IDictionary(Of String, ITargetInfoConfigurator)
    Private ReadOnly _tester As TargetTester
    Private ReadOnly _targetManager As TargetManager

    ''' <summary>
    ''' The collection that adds, removes and saves act on; _targets is derived from it.
    ''' </summary>
    Private ReadOnly _baseTargets As ObservableCollection(Of Target)
    Private ReadOnly _targets As ObservableCollection(Of EditingTarget)
    Private _discoveryStatus As String
    Private _isDiscovering As Boolean

    Public Sub New(connectedStatusUpdate As Action(Of ConnectionStatus), targetManager As TargetManager, tester As TargetTester, targets As ObservableCollection(Of Target), configurators As IDictionary(Of String, ITargetInfoConfigurator))
        MyBase.New(connectedStatusUpdate)

        If targetManager Is Nothing Then Throw New ArgumentNullException(NameOf(targetManager))
        If tester Is Nothing Then Throw New ArgumentNullException(NameOf(tester))
        If targets Is Nothing Then Throw New ArgumentNullException(NameOf(targets))
        If configurators Is Nothing Then Throw New ArgumentNullException(NameOf(configurators))

        _targetManager = targetManager
        _tester = tester

        _baseTargets = targets
        ' The factory reads _isDiscovering when each wrapper is built, so targets that arrive
        ' while discovery runs are flagged IsDiscovered until DelayEndDiscovering clears the flag.
        _targets = MirrorObservableCollection.Create(Of Target, EditingTarget, ObservableCollection(Of Target))(targets, Function(t) New EditingTarget(t) With {
                                                   .IsDiscovered = _isDiscovering
                                                   })
        _configurators = configurators
        ' The type-group properties are computed on every read, so the view is told to re-read
        ' them whenever the mirrored list changes.
        AddHandler _targets.CollectionChanged, AddressOf UpdateTargetGroupCount
    End Sub

    Public ReadOnly Property Manager As ITargetManager
        Get
            Return _targetManager
        End Get
    End Property

    Public ReadOnly Property Targets As ObservableCollection(Of EditingTarget)
        Get
            Return _targets
        End Get
    End Property

    Public ReadOnly Property TargetTypeGroups As IEnumerable(Of GroupedTargetDisplay)
        Get
            ' Builds one group per configurator, including types with no targets yet. TargetGroup
            ' entries are left out, and types are matched with an ordinal, case-sensitive
            ' comparison. The Where is lazy, so each enumeration reflects the current _targets.
            Return _configurators.
                Select(Function(type) New GroupedTargetDisplay(type.Key, type.Value, _targets.Where(Function(t) Not TypeOf t.Target Is TargetGroup AndAlso String.Equals(t.Target.Type, type.Key, StringComparison.Ordinal))))
        End Get
    End Property

    Public ReadOnly Property TargetTypeGroupCount As Integer
        Get
            ' One group is produced per configurator regardless of targets, so this count equals
            ' the configurator count.
            Return TargetTypeGroups.Count
        End Get
    End Property

    Public ReadOnly Property EmptyTypeGroups As IEnumerable(Of GroupedTargetDisplay)
        Get
            ' Same groups as TargetTypeGroups but with no members, for lists that only need the
            ' available types.
            Return _configurators.Select(Function(kv) New GroupedTargetDisplay(kv.Key, kv.Value, Enumerable.Empty(Of EditingTarget)()))
        End Get
    End Property

    Public ReadOnly Property EmptyTypeGroupCount As Integer
        Get
            Return _configurators.Count
        End Get
    End Property

    Public Property DiscoveryStatus As String
        Get
            Return _discoveryStatus
        End Get
        Private Set(value As String)
            ' Ordinal comparison means the change notification fires only on a real text change.
            If Not String.Equals(value, _discoveryStatus, StringComparison.Ordinal) Then
                _discoveryStatus = value
                OnPropertyChanged(NameOf(DiscoveryStatus))
            End If
        End Set
    End Property

    Public Property IsDiscovering As Boolean
        Get
            Return _isDiscovering
        End Get
        Set(value As Boolean)
            If value <> _isDiscovering Then
                _isDiscovering = value
                OnPropertyChanged(NameOf(IsDiscovering))
            End If
        End Set
    End Property

#Region "Add Targets"
    ''' <summary>
    ''' An unknown type throws; the new target goes into the base collection so the mirror and the
    ''' groups pick it up.
    ''' </summary>
    Public Sub AddTarget(type As String)
        If type Is Nothing Then Throw New ArgumentNullException(NameOf(type))

        Dim configurator As ITargetInfoConfigurator = Nothing
        If Not _configurators.TryGetValue(type, configurator) Then Throw New ArgumentException("Invalid target type", NameOf(type))

        Dim newTarget = configurator.CreateLocal()
        _baseTargets.Add(newTarget)
    End Sub
#End Region

#Region "Save Changes"
    ''' <summary>
    ''' Returns Nothing when the collection can be saved, otherwise the first error message.
    ''' Per-type checks run first: targets are grouped by Type, types without a configurator are
    ''' skipped, and the first non-empty message wins.
    ''' </summary>
    Public Function CanSaveChanges() As String
        'All target types that have an info configurator must be able to save correctly.
        Dim confGroupError = _baseTargets.
            GroupBy(Function(t) t.Type).
            Where(Function(g) _configurators.ContainsKey(g.Key)).
            Select(Function(g) _configurators(g.Key).CanSaveChanges(g)).
            Where(Function(s) Not String.IsNullOrEmpty(s)).
            FirstOrDefault()

        If Not String.IsNullOrEmpty(confGroupError) Then
            Return confGroupError
        Else
            'All display names must be different, ignoring case. Empty strings are ignored.
            Dim usedNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' HashSet.Add returns False on a repeat, so All stops at the first duplicate; for
            ' example "Pump 1" and "pump 1" fail. TargetGroups and blank names are not checked.
            If _baseTargets.
            Where(Function(t) Not TypeOf t Is TargetGroup AndAlso Not String.IsNullOrEmpty(t.Name)).
            All(Function(t) usedNames.Add(t.Name)) Then
                Return Nothing
            Else
                Return "Display Names must be different"
            End If
        End If
    End Function

    Public Sub SaveChanges()
        ' The commit loop runs inside TryConnectedOperation, and the cleanup below runs only when
        ' that call returns True.
        If TryConnectedOperation(
            Sub()
                'Commit all changes.
                For Each item In _baseTargets
                    If TypeOf item Is TargetGroup Then
                        Continue For
                    End If

                    ' A Guid.Empty Id marks a target the server has not created yet. A blank-named
                    ' new target is skipped with a warning and is then removed by the cleanup
                    ' below.
                    If item.Id = Guid.Empty Then
                        If Not String.IsNullOrEmpty(item.Name) Then
                            _targetManager.Create(item.Type, item.Name, item.Info)
                        Else
                            MessageBox.Show("Display Name can not be blank. It will not be saved", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        End If
                    Else
                        ' Every existing target is renamed and has its info sent, whether or not
                        ' it was edited.
                        _targetManager.Rename(item.Id, item.Name)
                        _targetManager.UpdateInfo(item.Id, item.Info)
                    End If
                Next
            End Sub) Then
            'Remove any targets that were created but not saved.
            For Each unsaved In (From tl In _baseTargets Where tl.Id = Guid.Empty).ToList()
                _baseTargets.Remove(unsaved)
            Next
        End If
    End Sub

    Public Sub CancelChanges()
        ' No local rollback happens here; the application-level refresh of targets is what
        ' replaces the edited data.
        CType(System.Windows.Application.Current, Application).RefreshTargetsOnly()
    End Sub
#End Region

#Region "Commands"
    ''' <summary>
    ''' Disabled while IsDiscovering is True. DelayEndDiscovering calls InvalidateRequerySuggested
    ''' so the command can re-enable.
    ''' </summary>
    Private ReadOnly _discoverCommand As New RelayCommand(AddressOf OnExecuteDiscover, AddressOf OnCanExecuteDiscover)
    Public ReadOnly Property DiscoverCommand As RelayCommand
        Get
            Return _discoverCommand
        End Get
    End Property

    Private ReadOnly _editGroupsCommand As New RelayCommand(AddressOf OnExecuteEditGroups, Nothing)
    Public ReadOnly Property EditGroupsCommand As RelayCommand
        Get
            Return _editGroupsCommand
        End Get
    End Property

    Private ReadOnly _testTargetCommand As New RelayCommand(AddressOf OnExecuteTest, AddressOf OnCanExecuteTest)
    Public ReadOnly Property TestTargetCommand As RelayCommand
        Get
            Return _testTargetCommand
        End Get
    End Property

    'fills names for selected targets
    Private ReadOnly _fillNamesCommand As New RelayCommand(AddressOf OnExecuteFillNames, AddressOf OnCanExecuteFillNames)
    Public ReadOnly Property FillNamesCommand As RelayCommand
        Get
            Return _fillNamesCommand
        End Get
    End Property
#End Region

    Private Sub OnExecuteDiscover(parameter As Object)
        Dim filter As New DiscoveryFilterWindow()
        Dim model As DiscoverFilterViewModel

        ' A string parameter limits discovery to that one type; an unknown type makes the
        ' dictionary indexer throw KeyNotFoundException.
        Dim type = TryCast(parameter, String)
        If type Is Nothing Then
            model = New DiscoverFilterViewModel(_configurators)
        Else
            model = New DiscoverFilterViewModel(type, _configurators(type))
        End If

        filter.DataContext = model
        ' A Nothing DialogResult is treated as accepted.
        If filter.ShowDialog().GetValueOrDefault(True) Then
            Dim filters = model.GetParameters().ToList()

            IsDiscovering = True
            ' Status strings are marshalled to the dispatcher because they update bound
            ' properties. The subscription is not stored, so it lasts until the sequence ends.
            _targetManager.Discover(filters).
                ObserveOnDispatcher().
                Subscribe(
                Sub(v)
                    DiscoveryStatus = v
                End Sub,
                Sub(ex)
                    ' An error ends the session the same way completion does, after the message
                    ' has been visible for five seconds.
                    DiscoveryStatus = String.Format(CultureInfo.CurrentCulture, "An error occurred during discovery: {0}", ex.Message)
                    DelayEndDiscovering()
                End Sub,
                Sub()
                    DiscoveryStatus = "Discovery complete"
                    DelayEndDiscovering()
                End Sub)
        End If
    End Sub

    Private Sub DelayEndDiscovering()
        ' Each call creates its own timer, which stops on its first tick, so it fires once. That
        ' tick ends the session and clears the discovered flag on every wrapper.
        Dim timer = New DispatcherTimer()
        timer.Interval = TimeSpan.FromSeconds(5)
        AddHandler timer.Tick, _
            Sub(sender, args)
                timer.Stop()
                IsDiscovering = False
                For Each item In _targets
                    item.IsDiscovered = False
                Next
                CommandManager.InvalidateRequerySuggested()
            End Sub
        timer.Start()
    End Sub

    Private Function OnCanExecuteDiscover(parameter As Object) As Boolean
        Return Not IsDiscovering
    End Function

    Private Sub OnExecuteEditGroups(parameter As Object)
        ' Group edits are saved only if the dialog is accepted, and only through
        ' TryConnectedOperation.
        Dim vmodel = New GroupsViewModel(_baseTargets)
        Dim dlg = New TargetGroupWindow() With {.DataContext = vmodel}

        If dlg.ShowDialog().GetValueOrDefault(True) Then
            TryConnectedOperation(Sub() vmodel.SaveChanges(_targetManager))
        End If
    End Sub

    Private Sub OnExecuteTest(parameter As Object)
        Dim testTarget = TryCast(parameter, Target)
        If testTarget IsNot Nothing Then
            Dim configurator As ITargetInfoConfigurator = Nothing
            ' Only targets whose type has a configurator can be tested; anything else throws.
            If Not _configurators.TryGetValue(testTarget.Type, configurator) Then Throw New ArgumentException("Invalid target type", NameOf(parameter))

            ' The tester's status stream is subscribed inside TargetTestViewModel, which pushes
            ' updates onto the display control on the dispatcher.
            Dim model = New TargetTestViewModel(testTarget.Name, _tester.Test(testTarget.Id), configurator.CreateTestDisplay(testTarget.Info))
            Using win = New TargetTestWindow()
                win.DataContext = model
                win.ShowDialog()
            End Using
        End If
    End Sub

    Private Function OnCanExecuteTest(parameter As Object) As Boolean
        ' Enabled only when the parameter is a Target, matching the TryCast check in
        ' OnExecuteTest.
        Return TypeOf parameter Is Target
    End Function

    Private Sub OnExecuteFillNames(parameter As Object)
        Dim list = TryCast(parameter, ListBox)
        If list IsNot Nothing Then
            'The objects we care about are the selected targets
            'Non descripted ones are insignificant
            ' New targets all have an empty Id until saved, so the selection is kept by item.
            Dim selectedTargets = New HashSet(Of EditingTarget)(list.SelectedItems.OfType(Of EditingTarget)())

            If Not selectedTargets.Count = 0 Then
                'Editing Targets -> filter to selected -> to list
                Dim enumeratedTargets = (From et In list.Items.OfType(Of EditingTarget)() Where selectedTargets.Contains(et)).ToList()

                'Determine the current formatting. Differs between ending numeric or single character
                Dim formatSample = enumeratedTargets(0).Target.Name.Split(" "c)
                ' A name without a space has no ending to increment.
                If formatSample.Length < 2 Then
                    MessageBox.Show("Could not determine a pattern to fill names.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If

                ' Splitting and rejoining on single spaces keeps any repeated spaces in the base.
                Dim namebase = String.Join(Chr(32), formatSample.Take(formatSample.Length - 1))
                Dim nameend = formatSample(formatSample.Length - 1)
                Dim startNumber As Integer

                Dim getNameEnd As Func(Of Integer, String)
                If Int32.TryParse(nameend, startNumber) Then
                    ' Pads to the digit count of the highest number; Math.Max keeps the Log10
                    ' argument at 1 or more. From 7 with 3 selected, the highest is 9, so the
                    ' width is 1 and the names are 7, 8, 9. With 12 selected, the highest is 18,
                    ' so the width is 2 and the names run from 07 to 18.
                    Dim formatPad = New String("0"c, CInt(Math.Floor(Math.Log10(Math.Max(1, startNumber + selectedTargets.Count - 1)))) + 1)
                    getNameEnd = Function(i) (startNumber + i).ToString(formatPad, CultureInfo.CurrentCulture)
                ElseIf nameend.Length = 1 Then
                    Dim startLabel = nameend(0)
                    ' A one-letter ending counts up by character code. For example, "Bay A" with 3
                    ' selected gives A, B, C. "Bay Y" with 3 selected would need '[', which is not
                    ' a letter, so it is rejected.
                    If IsLabelChar(startLabel) AndAlso IsLabelChar(Convert.ToChar(Convert.ToInt32(startLabel) + selectedTargets.Count - 1)) Then
                        getNameEnd = Function(i) Convert.ToChar(Convert.ToInt32(startLabel) + i)
                    Else
                        MessageBox.Show("Could not determine a pattern to fill names.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                        Return
                    End If
                Else
                    MessageBox.Show("Could not determine a pattern to fill names.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If

                For i As Integer = 0 To enumeratedTargets.Count - 1
                    ' The first target is rewritten too, and usually keeps its own name.
                    enumeratedTargets(i).Target.Name = namebase & Chr(32) & getNameEnd(i)
                Next
            End If
        End If
    End Sub

    Private Function OnCanExecuteFillNames(parameter As Object) As Boolean
        Return TypeOf parameter Is ListBox
    End Function

    ''' <summary>
    ''' Handler for _targets.CollectionChanged, hooked up in the constructor.
    ''' </summary>
    Private Sub UpdateTargetGroupCount(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        OnPropertyChanged(NameOf(TargetTypeGroups))
        OnPropertyChanged(NameOf(TargetTypeGroupCount))
    End Sub

    Private Shared Function IsLabelChar(value As Char) As Boolean
        ' Only ASCII letters count; accented letters and digits are rejected.
        Return (value >= "A"c AndAlso value <= "Z"c) OrElse (value >= "a"c AndAlso value <= "z"c)
    End Function
End Class
End Namespace
