' Edits a live data task bound as the DataContext through WPF command handlers, which add and
' remove sources, choose the collection file and test a source's input or transform address. The
' configurator dictionary, keyed by source type name, supplies the type names through SourceTypes
' and, once the control has loaded, fills the template selector that picks each source's editor.
' Source tests go to the host first; when the host reports NotFound, the handler checks the
' source's recorded file on this machine instead. Disposing the editor also disposes the host when
' the host implements IDisposable.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports ZenroRo.WellaVan.Transfer.Client.LiveData
Imports ZenroRo.WellaVan.Transfer.Client.Plugins
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.LiveData.Plugins

Partial Friend Class TaskEditor
    Implements IDisposable

    ''' <summary>
    ''' Both arguments must be non-null, and the dictionary is kept by reference, so the caller and
    ''' this editor share the same configurator entries.
    ''' </summary>
    Public Sub New(host As ILiveDataTaskHost, configurators As Dictionary(Of String, ISourceConfigurator))
        If host Is Nothing Then
            Throw New ArgumentNullException("host")
        End If
        If configurators Is Nothing Then
            Throw New ArgumentNullException("configurators")
        End If

        InitializeComponent()
        _host = host
        _configurators = configurators
    End Sub

    'IDisposable
    Private disposedValue As Boolean
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The host is disposed only when it implements IDisposable, and the disposed flag
                ' makes later Dispose calls do nothing.
                Dim disposableHost = TryCast(_host, IDisposable)
                If disposableHost IsNot Nothing Then
                    disposableHost.Dispose()
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private ReadOnly _host As ILiveDataTaskHost
    Private ReadOnly _configurators As Dictionary(Of String, ISourceConfigurator)

    Public ReadOnly Property SourceTypes() As IEnumerable(Of String)
        Get
            Return _configurators.Keys
        End Get
    End Property

    Private Sub OnCanExecuteNew(sender As Object, e As CanExecuteRoutedEventArgs)
        ' The command is enabled only when a live data task is bound and a source type is
        ' selected; the null check on the selector guards against it not being set.
        e.CanExecute = TypeOf DataContext Is LiveDataTaskInfo AndAlso Me.cmbSourceType IsNot Nothing AndAlso Me.cmbSourceType.SelectedItem IsNot Nothing
    End Sub

    Private Sub OnExecuteNew(sender As Object, e As ExecutedRoutedEventArgs)
        Dim info = TryCast(DataContext, LiveDataTaskInfo)
        If info Is Nothing Then
            Return
        End If

        Dim sourceType As String = TryCast(Me.cmbSourceType.SelectedItem, String)
        If String.IsNullOrEmpty(sourceType) Then
            Return
        End If

        Dim configurator As ISourceConfigurator = Nothing
        ' A selected type name with no configurator is ignored rather than raising an error.
        If Not _configurators.TryGetValue(sourceType, configurator) Then
            Return
        End If

        info.Sources.Add(configurator.CreateLocal())
        ' The new source is appended last, so moving to the last item makes it the current item in
        ' the source display.
        Me.sourceDisplay.MoveCurrentToLast()
    End Sub

    Private Sub OnCanExecuteDelete(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = (TypeOf e.Parameter Is ISourceAddress) AndAlso _
            TypeOf DataContext Is LiveDataTaskInfo
    End Sub

    Private Sub OnExecuteDelete(sender As Object, e As ExecutedRoutedEventArgs)
        Dim source = TryCast(e.Parameter, ISourceAddress)
        Dim info = TryCast(DataContext, LiveDataTaskInfo)
        If (source Is Nothing) OrElse (info Is Nothing) Then
            Return
        End If

        info.Sources.Remove(source)
    End Sub

    Private Sub OnCanExecuteOpen(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = TypeOf DataContext Is LiveDataTaskInfo
    End Sub

    Private Sub OnExecuteOpen(sender As Object, e As ExecutedRoutedEventArgs)
        Dim info = TryCast(DataContext, LiveDataTaskInfo)
        If info Is Nothing Then
            Return
        End If

        Const FILE_FILTER As String = "Collection file (*.zip)|*.zip|All Files (*.*)|*.*"
        ' The helper receives the task's Collection file, with a filter that lists zip files
        ' first.
        OpenFileDialogHelper.SelectTaskFile(info.Collection, FILE_FILTER)
    End Sub

    Private Sub OnCanExecuteGoToPage(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim source = TryCast(e.Parameter, ISourceAddress)
        Dim srcButton = TryCast(e.OriginalSource, Button)
        ' The button's Tag chooses which address to test, and a blank or non-string Tag disables
        ' the command.
        e.CanExecute = (source IsNot Nothing) AndAlso (srcButton IsNot Nothing) AndAlso _
                        (Not String.IsNullOrWhiteSpace(TryCast(srcButton.Tag, String)))
    End Sub

    Private Sub OnExecuteGoToPage(sender As Object, e As ExecutedRoutedEventArgs)
        Dim source = TryCast(e.Parameter, ISourceAddress)
        Dim srcButton = TryCast(e.OriginalSource, Button)
        If (source Is Nothing) OrElse (srcButton Is Nothing) Then
            Return
        End If

        Dim address As String = Nothing
        Dim buttonTag As String = TryCast(srcButton.Tag, String)
        ' Only the Tags "Input" and "Transform" produce an address, compared case-sensitively, and
        ' each uses the first entry of its list.
        If String.Equals(buttonTag, "Input", StringComparison.Ordinal) Then
            address = source.Inputs.First
        ElseIf String.Equals(buttonTag, "Transform", StringComparison.Ordinal) Then
            address = source.Transforms.First
        End If
        If String.IsNullOrWhiteSpace(address) Then
            Return
        End If

        Dim testResult As SourceTestResult = Me._host.TestSource(address)
        ' A NotFound result from the host is replaced by a local check, and the source is cast to
        ' GenericSource to reach its file-or-address fields.
        If testResult.Result = SourceTestStatus.NotFound Then
            Dim src As GenericSource = DirectCast(source, GenericSource)
            Dim fileAddress As MaybeFileAddress = Nothing
            If String.Equals(buttonTag, "Input", StringComparison.Ordinal) Then
                fileAddress = src.Input
            ElseIf String.Equals(buttonTag, "Transform", StringComparison.Ordinal) Then
                fileAddress = src.Transform
            End If
            If (fileAddress IsNot Nothing) AndAlso fileAddress.IsFile Then
                Dim sourceFile As TaskFile = CType(fileAddress, MaybeFileAddress.FileAddress).File
                ' A file recorded on another computer cannot be checked here, so it is reported
                ' missing without touching the disk; for example, a file recorded on machine "A"
                ' fails when the editor runs on machine "B".
                If Not String.Equals(sourceFile.OriginalComputer, Environment.MachineName, StringComparison.Ordinal) Then
                    testResult = SourceTestResult.Failed("The specified file does not exist.")
                Else
                    address = sourceFile.OriginalName
                    If Not File.Exists(address) Then
                        testResult = SourceTestResult.Failed("The specified file does not exist.")
                    Else
                        Try
                            Dim info As New FileInfo(address)
                            ' A zero-length file gives Empty, which the message step below reports
                            ' the same way as Success.
                            If info.Length = 0 Then
                                testResult = SourceTestResult.Empty
                            Else
                                testResult = SourceTestResult.Success
                            End If
                        Catch ex As Exception
                            testResult = SourceTestResult.Failed(ex.Message)
                        End Try
                    End If
                End If
            Else
                testResult = SourceTestResult.Failed("The specified file does not exist.")
            End If
        End If

        Dim message As String
        ' NotFound never reaches this point because each branch of the fallback above replaces it,
        ' and any status not listed shows the error text.
        Select Case testResult.Result
            Case SourceTestStatus.Success, SourceTestStatus.Empty
                message = My.Resources.SourceTestSuccessful
            Case SourceTestStatus.Missing
                message = My.Resources.NoSourceDataMessage
            Case SourceTestStatus.NoProvider
                message = My.Resources.NoSourceProviderMessage
            Case Else
                message = String.Format(CultureInfo.CurrentCulture, My.Resources.SourceTestError, _
                                                                    testResult.ErrorMessage)
        End Select
        MessageBox.Show(message, PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Private Sub TaskEditor_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        ' Every configurator is copied into the SourceEditors resource on load, so each source row
        ' gets the editor template for its type.
        Dim selector = TryCast(FindResource("SourceEditors"), ConfiguratorTemplateSelector)
        For Each kvp In _configurators
            selector.Configurators(kvp.Key) = kvp.Value
        Next
        Me.sourceDisplay.ItemTemplateSelector = selector
    End Sub

End Class
