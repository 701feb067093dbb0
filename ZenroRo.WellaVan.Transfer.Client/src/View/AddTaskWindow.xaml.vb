' Drives a three-page task-creation wizard hosted in the frmNav frame, in the order configuration,
' displays, schedule. It also wires the save, save-as, close and page commands to an
' AddTaskViewModel held in DataContext. The wizard's position is kept only in the PreviousPageName
' and NextPageName pair: Navigate sets them, and the next and previous handlers read them to pick
' the page. Every navigated page receives the window's DataContext, so all pages edit one view
' model.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Navigation
Imports ZenroRo.WellaVan.Transfer.Client.ViewModel
Imports ZenroRo.WellaVan.Transfer.Client.Model

Namespace View
Friend Class AddTaskWindow

    ' Page names for navigation.
    Private Const ConfigPageName As String = "Configuration"
    Private Const SchedulePageName As String = "Schedule"
    Private Const TargetPageName As String = "Displays"

    ' Locations for each page.
    Private Const ConfigPageAddress As String = "View/TaskConfigPage.xaml"
    Private Const SchedulePageAddress As String = "View/TaskSchedulePage.xaml"
    Private Const TargetPageAddress As String = "View/TaskTargetPage.xaml"

    ''' <summary>
    ''' Page names are dependency properties so that changes notify any bindings; an empty or null
    ''' value marks the first or last page.
    ''' </summary>
    Protected Shared ReadOnly PreviousPageNameProperty As DependencyProperty = DependencyProperty.Register("PreviousPageName", GetType(String), GetType(AddTaskWindow), New FrameworkPropertyMetadata(Nothing))
    Protected Shared ReadOnly NextPageNameProperty As DependencyProperty = DependencyProperty.Register("NextPageName", GetType(String), GetType(AddTaskWindow), New FrameworkPropertyMetadata(Nothing))

    Public Shared ReadOnly SaveErrorProperty As DependencyProperty = DependencyProperty.Register("SaveError", GetType(String), GetType(AddTaskWindow), New PropertyMetadata(Nothing))

    Protected Property PreviousPageName() As String
        Get
            Return CStr(GetValue(PreviousPageNameProperty))
        End Get
        Set(ByVal value As String)
            SetValue(PreviousPageNameProperty, value)
        End Set
    End Property

    Protected Property NextPageName() As String
        Get
            Return CStr(GetValue(NextPageNameProperty))
        End Get
        Set(ByVal value As String)
            SetValue(NextPageNameProperty, value)
        End Set
    End Property

    Public Property SaveError As String
        Get
            Return CStr(GetValue(SaveErrorProperty))
        End Get
        Set(value As String)
            SetValue(SaveErrorProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The handler is attached before the first Navigate so the configuration page also gets the
    ''' view model; no previous name and displays as next marks the first position.
    ''' </summary>
    Private Sub AddTaskWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        AddHandler frmNav.Navigated, AddressOf SetPageDataContext
        Navigate(New Uri(ConfigPageAddress, UriKind.RelativeOrAbsolute), "", TargetPageName)
    End Sub

#Region "Commands"
    ' Save or Save As logic.

    Private Sub OnCanExecuteSave(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim viewModel = CType(DataContext, AddTaskViewModel)
        ' Both name and type must be non-blank; each re-query also clears or sets SaveError, so
        ' the message follows the command state.
        e.CanExecute = viewModel IsNot Nothing AndAlso
                  Not String.IsNullOrWhiteSpace(viewModel.TaskName) AndAlso
                  Not String.IsNullOrWhiteSpace(viewModel.SelectedType)
        If e.CanExecute Then
            SaveError = Nothing
        Else
            SaveError = "Must have Taskname, Type and Targets to save."
        End If
    End Sub

    Private Sub OnExecuteSave(sender As Object, e As ExecutedRoutedEventArgs)
        SaveAndClose(False, e)
    End Sub

    Private Sub OnCanExecuteSaveAs(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim viewModel = CType(DataContext, AddTaskViewModel)
        ' Save As also needs at least one selected target; with none it is disabled here, and
        ' SaveError keeps the value from the last Save check.
        If viewModel IsNot Nothing AndAlso TargetSelector.GetSelected(viewModel.Targets).Count = 0 Then
            e.CanExecute = False
            Return
        End If
        OnCanExecuteSave(sender, e)
    End Sub

    Private Sub OnExecuteSaveAs(sender As Object, e As ExecutedRoutedEventArgs)
        SaveAndClose(True, e)
    End Sub

    ' Close dialog.

    Private Sub OnExecuteClose(sender As Object, e As ExecutedRoutedEventArgs)
        ' DialogResult can only be set on a window shown as a dialog, so it is assigned only while
        ' the thread is modal.
        If ComponentDispatcher.IsThreadModal Then
            DialogResult = False
        End If
        Close()
    End Sub

    ''' <summary>
    ''' A page inside a frame does not inherit the window's DataContext, so each page is given it
    ''' after every navigation.
    ''' </summary>
    Private Sub SetPageDataContext(sender As Object, e As NavigationEventArgs)
        Dim page = TryCast(e.Content, FrameworkElement)
        If page IsNot Nothing Then
            page.DataContext = DataContext
        End If
    End Sub

    Private Sub SaveAndClose(runNow As Boolean, e As ExecutedRoutedEventArgs)
        Dim viewModel = CType(DataContext, AddTaskViewModel)
        ' Repeats the CanExecute check before saving; marking the event handled stops it routing
        ' further.
        If String.IsNullOrWhiteSpace(viewModel.TaskName) OrElse
           String.IsNullOrWhiteSpace(viewModel.SelectedType) Then
            e.Handled = True
            Return
        End If
        ' Ensure that any pending changes get pushed to the task object prior to saving.
        Dim focusElement = CType(FocusManager.GetFocusedElement(Me), Control)
        ' Moving focus to the frame and back makes the focused control lose focus, which pushes
        ' bindings that update on lost focus into the view model before Save reads it.
        frmNav.Focus()
        If focusElement IsNot Nothing Then
            focusElement.Focus()
        End If
        If viewModel.Save(runNow) Then
            If ComponentDispatcher.IsThreadModal Then
                DialogResult = True
            End If
            Close()
        Else
            e.Handled = True
        End If
    End Sub

#End Region

    Public Sub Navigate(currentPageLocation As Uri, previousPageName As String, nextPageName As String)
        ' Requires DataContext to be an AddTaskViewModel; the view model tries to build its
        ' schedule before every page change, including the first.
        TryCast(DataContext, AddTaskViewModel).TryCreateSchedule()
        frmNav.Navigate(currentPageLocation)
        Me.PreviousPageName = previousPageName
        Me.NextPageName = nextPageName
    End Sub

    Private Sub OnCanExecuteNextPage(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = Not String.IsNullOrEmpty(NextPageName)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' An empty previous name means the configuration page is shown, so next goes to displays;
    ''' otherwise displays is shown and next goes to schedule, whose empty next name then disables
    ''' this command.
    ''' </summary>
    Private Sub OnExecuteNextPage(sender As Object, e As ExecutedRoutedEventArgs)
        If Not String.IsNullOrEmpty(NextPageName) Then
            If String.IsNullOrEmpty(PreviousPageName) Then
                Navigate(New Uri(TargetPageAddress, UriKind.RelativeOrAbsolute), ConfigPageName, SchedulePageName)
            Else
                Navigate(New Uri(SchedulePageAddress, UriKind.RelativeOrAbsolute), TargetPageName, "")
            End If
        End If
        e.Handled = True
    End Sub

    Private Sub OnCanExecutePreviousPage(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = Not String.IsNullOrEmpty(PreviousPageName)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' An empty next name means the schedule page is shown, so previous returns to displays;
    ''' otherwise displays is shown and previous returns to configuration, whose empty previous name
    ''' disables this command.
    ''' </summary>
    Private Sub OnExecutePreviousPage(sender As Object, e As ExecutedRoutedEventArgs)
        If Not String.IsNullOrEmpty(PreviousPageName) Then
            If String.IsNullOrEmpty(NextPageName) Then
                Navigate(New Uri(TargetPageAddress, UriKind.RelativeOrAbsolute), ConfigPageName, SchedulePageName)
            Else
                Navigate(New Uri(ConfigPageAddress, UriKind.RelativeOrAbsolute), "", TargetPageName)
            End If
        End If
        e.Handled = True
    End Sub
End Class
End Namespace
