' Provides a WPF editor panel whose Open command either relinks a scheduled-message task to a
' collection zip file or lets the user pick a picture directory for one message control. Connect,
' called during XAML loading, attaches the command handlers and captures the list control.
' OnCanExecuteOpen enables the command only for those two parameter types, and OnExecuteOpen
' branches on which one arrives. LoadCollection reparses the chosen design through a shared parser
' table and merges its message controls into the task's control list by name.
Imports ZenroRo.WellaVan.Designer
Imports ZenroRo.WellaVan.Transfer.Client.Plugins
Imports ZenroRo.WellaVan.Transfer.Core
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Input
Imports Microsoft.FSharp.Collections
Imports Microsoft.FSharp.Core

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Friend Class TaskEditor
    Inherits System.Windows.Controls.UserControl
    Implements Markup.IComponentConnector

    Private WithEvents controlList As CurrentItemControl

    Private _contentLoaded As Boolean

    ''' <summary>
    ''' Shared by all instances and passed to Design.Load, this table adds only a "TFMTDisplay"
    ''' entry mapped to MessageControl.Parse on top of Control.NoParsers.
    ''' </summary>
    Private Shared ReadOnly _parsers As IDictionary(Of String, Func(Of ControlProperties, IniSection, FSharpOption(Of Control))) _
                                       = Control.NoParsers.Add("TFMTDisplay", AddressOf MessageControl.Parse)

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub OnCanExecuteOpen(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = TypeOf e.Parameter Is ScheduledMessageTaskInfo OrElse TypeOf e.Parameter Is ScheduledMessageControl
    End Sub

    Private Sub OnExecuteOpen(sender As Object, e As ExecutedRoutedEventArgs)
        Dim info = TryCast(e.Parameter, ScheduledMessageTaskInfo)

        If info IsNot Nothing Then
            ' The dialog works on a scratch copy of the collection metadata, so info.Collection
            ' itself is changed only by LoadCollection.
            Dim file As New TaskFile()
            info.Collection.CopyTo(file)

            ' Loading proceeds only when the helper returns True, and it reads the path held in
            ' file.OriginalName.
            If Not OpenFileDialogHelper.SelectTaskFile(file, "Collection Files (*.zip)|*.zip") = False Then
                Try
                    LoadCollection(info, file.OriginalName)

                    controlList.MoveCurrentToFirst()
                Catch ex As Exception
                    ' LoadCollection throws its validation errors before it overwrites
                    ' info.Collection, so after this message the task keeps its previous data.
                    MessageBox.Show("Invalid design: " & ex.Message, PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If
        Else
            Dim ctrl = TryCast(e.Parameter, ScheduledMessageControl)

            If ctrl IsNot Nothing Then
                Using dialog As New Forms.FolderBrowserDialog()
                    dialog.Description = "Select Picture Directory"
                    dialog.RootFolder = Environment.SpecialFolder.MyComputer
                    ' The current directory is preselected only if it still exists on disk;
                    ' otherwise the dialog opens at the MyComputer root.
                    If Directory.Exists(ctrl.Directory) Then
                        dialog.SelectedPath = ctrl.Directory
                    End If
                    dialog.ShowNewFolderButton = False

                    ' Cancelling leaves ctrl.Directory unchanged.
                    If dialog.ShowDialog() <> Forms.DialogResult.OK Then
                        Return
                    End If

                    ctrl.Directory = dialog.SelectedPath
                End Using
            End If
        End If
    End Sub


    Public Shared Sub LoadCollection(info As ScheduledMessageTaskInfo, fileName As String)
        If Not File.Exists(fileName) Then
            Throw New ArgumentException("Collection does not exist.", "fileName")
        End If

        Dim selectedFile = TaskFile.FromOriginalFile(fileName)

        ' Reloading happens only when the CRC, UTC write time, computer or name differ, with names
        ' and computers compared case-insensitively. An identical file leaves info untouched,
        ' including the controls' Bounds and Duration.
        If selectedFile.Crc <> info.Collection.Crc OrElse
           selectedFile.LastWriteTimeUtc <> info.Collection.LastWriteTimeUtc OrElse
           String.Equals(selectedFile.OriginalComputer, info.Collection.OriginalComputer, StringComparison.OrdinalIgnoreCase) = False OrElse
           String.Equals(selectedFile.OriginalName, info.Collection.OriginalName, StringComparison.OrdinalIgnoreCase) = False Then
            Dim designOption = Design.Load(_parsers, selectedFile.OriginalName)

            If OptionModule.IsNone(designOption) Then
                Throw New FormatException("Collection file is not a valid collection.")
            End If

            ' Each MessageControl becomes a new ScheduledMessageControl. Its Duration comes from
            ' the first present period across its present schedule entries, in order. The query is
            ' lazy and runs inside ToDictionary.
            Dim controls = From c In designOption.Value.Controls.OfType(Of MessageControl)()
                           Select New ScheduledMessageControl() With {
                               .Name = c.Name,
                               .Bounds = c.Bounds,
                               .Duration = GetFirstDuration(From m In c.ScheduledMessages
                                                            Where OptionModule.IsSome(m)
                                                            From s In m.Value.Item2
                                                            Where OptionModule.IsSome(s)
                                                            Select s.Value)}

            Dim lookup As Dictionary(Of String, ScheduledMessageControl)

            Try
                ' Keys are ordinal and case-sensitive, so "Msg" and "msg" are separate controls.
                ' Two controls both named "Msg" make ToDictionary throw, and that error is
                ' reported as a FormatException.
                lookup = controls.ToDictionary(Function(c) c.Name, Function(c) c, StringComparer.Ordinal)
            Catch ex As ArgumentException
                Throw New FormatException("Design contains multiple message controls with the same name.", ex)
            End Try

            selectedFile.CopyTo(info.Collection)

            Dim remove As List(Of ScheduledMessageControl) = New List(Of ScheduledMessageControl)()
            Dim ctrl As ScheduledMessageControl = Nothing

            For Each c In info.Controls
                ' A matched entry keeps its object and any other properties, such as Directory.
                ' Only Bounds and Duration are refreshed, and removing the match from lookup
                ' leaves only new names behind. For example, existing A and B with design B and C
                ' give B updated, A removed and C appended.
                If lookup.TryGetValue(c.Name, ctrl) Then
                    ' Update control definition
                    c.Bounds = ctrl.Bounds
                    c.Duration = ctrl.Duration

                    lookup.Remove(c.Name)
                Else
                    ' No match; remove it
                    remove.Add(c)
                End If
            Next

            ' Removals are gathered first because changing info.Controls inside the loop above
            ' would break its enumeration.
            For Each c In remove
                info.Controls.Remove(c)
            Next

            For Each c In lookup.Values
                info.Controls.Add(c)
            Next
        End If
    End Sub

    Private Shared Function GetFirstDuration(periods As IEnumerable(Of SchedulePeriod)) As Integer
        Dim firstPeriod = periods.FirstOrDefault()

        If firstPeriod IsNot Nothing Then
            Return firstPeriod.Duration
        End If

        ' Fallback duration used when the control has no present schedule period.
        Return 15
    End Function

    <System.Diagnostics.DebuggerNonUserCode(),
     System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "4.0.0.0")>
    Public Sub InitializeComponent() Implements Markup.IComponentConnector.InitializeComponent
        If Not _contentLoaded Then
            _contentLoaded = True

            Dim resourceLocater As Uri = New Uri("/ZenroRo.WellaVan.Transfer.Client.ScheduledMessage;component/taskeditor.xaml", _
                                                 UriKind.Relative)

            Application.LoadComponent(Me, resourceLocater)
        End If
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(),
     System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "4.0.0.0"),
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Markup.IComponentConnector.Connect
        ' Connection 1 is the Open command binding and connection 2 is the CurrentItemControl
        ' list.
        If connectionId = 1 Then
            Dim commandBinding As Input.CommandBinding = CType(target, Input.CommandBinding)

            AddHandler commandBinding.CanExecute, New Input.CanExecuteRoutedEventHandler(AddressOf Me.OnCanExecuteOpen)
            AddHandler commandBinding.Executed, New Input.ExecutedRoutedEventHandler(AddressOf Me.OnExecuteOpen)
        ElseIf connectionId = 2 Then
            Me.controlList = CType(target, CurrentItemControl)
        Else
            _contentLoaded = True
        End If
    End Sub
End Class
