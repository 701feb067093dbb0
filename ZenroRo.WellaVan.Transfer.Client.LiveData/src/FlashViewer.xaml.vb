' Hosts a Shockwave Flash ActiveX control inside a WPF control through a Windows Forms host, then
' loads a movie file into it, sizes it to fit and pushes named variables into it. Changes to
' FlashFile, RootPath or IsEnabled, and the Loaded event, all lead into LoadFlashMovie. That
' method creates or reuses the control, loads and plays the movie, and applies the file's own
' variables before those parsed from VariableData. Each variable set is also recorded in a
' dictionary. A second class is a multi-binding converter that turns a status code and an optional
' date into display text.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Forms.Integration
Imports System.Xml
Imports System.Globalization
Imports System.Xml.Linq

Friend NotInheritable Class FlashViewer
    Implements IDisposable

    Private disposedValue As Boolean

    ''' <summary>
    ''' FlashFile and RootPath share this callback, so changing either one reloads the movie.
    ''' </summary>
    Public Shared ReadOnly FlashFileProperty As DependencyProperty = DependencyProperty.Register("FlashFile", GetType(FlashFile), GetType(FlashViewer), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf OnFlashFileChanged))

    Public Shared ReadOnly RootPathProperty As DependencyProperty = DependencyProperty.Register("RootPath", GetType(String), GetType(FlashViewer), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf OnFlashFileChanged))

    ''' <summary>
    ''' The empty default makes ParseAndSetVariables do nothing until XML is supplied, and a change
    ''' here reapplies variables without reloading the movie.
    ''' </summary>
    Public Shared ReadOnly VariableDataProperty As DependencyProperty = DependencyProperty.Register("VariableData", GetType(String), GetType(FlashViewer), New FrameworkPropertyMetadata(String.Empty, FrameworkPropertyMetadataOptions.None, AddressOf OnVariableDataChanged))

    Shared Sub New()
        ' Disabling the viewer disposes the Flash control, and enabling it builds and loads it
        ' again.
        UIElement.IsEnabledProperty.OverrideMetadata(GetType(FlashViewer), New FrameworkPropertyMetadata(AddressOf OnEnabledChanged))
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Holds the latest value for each variable name, and a repeated name overwrites the earlier
    ''' value.
    ''' </summary>
    Private variables As New Dictionary(Of String, String)

    Private Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If flash IsNot Nothing Then flash.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Property FlashFile As FlashFile
        Get
            Return DirectCast(GetValue(FlashFileProperty), FlashFile)
        End Get
        Set(value As FlashFile)
            SetValue(FlashFileProperty, value)
        End Set
    End Property

    Public Property RootPath As String
        Get
            Return CType(GetValue(RootPathProperty), String)
        End Get
        Set(value As String)
            SetValue(RootPathProperty, value)
        End Set
    End Property

    Public Property VariableData As String
        Get
            Return CType(GetValue(VariableDataProperty), String)
        End Get
        Set(value As String)
            SetValue(VariableDataProperty, value)
        End Set
    End Property

    Private Shared Sub OnFlashFileChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim fv = DirectCast(d, FlashViewer)
        fv.LoadFlashMovie()
    End Sub

    Private Shared Sub OnEnabledChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim fv = DirectCast(d, FlashViewer)
        If fv.IsEnabled Then
            fv.LoadFlashMovie()
        Else
            fv.HideFlashMovie()
        End If
    End Sub

    Private Shared Sub OnVariableDataChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim fv = DirectCast(d, FlashViewer)
        fv.ParseAndSetVariables()
    End Sub

    ''' <summary>
    ''' Expects XML whose root holds children named "Line" plus a number, such as Line3, and applies
    ''' only the lines that FlashFile reports as used; XML that fails to parse is ignored.
    ''' </summary>
    Private Sub ParseAndSetVariables()
        If Not String.IsNullOrWhiteSpace(VariableData) AndAlso FlashFile IsNot Nothing Then
            Dim variableDoc = New XmlDocument
            ' With no resolver, loading cannot fetch external DTDs or entities.
            variableDoc.XmlResolver = Nothing
            Try
                variableDoc.LoadXml(VariableData)
            Catch ex As XmlException
                Return
            End Try

            Dim variableDocXml = XElement.Parse(variableDoc.OuterXml)

            For Each line In variableDocXml.Elements.Where(Function(e) e.Name.LocalName.StartsWith("Line", StringComparison.Ordinal))
                ' Substring(4) drops the "Line" prefix, so Line12 yields 12, while a name such as
                ' LineX makes Int32.Parse throw.
                If FlashFile.IsLineUsed(Int32.Parse(line.Name.LocalName.Substring(4), CultureInfo.InvariantCulture)) Then
                    Using reader = line.CreateReader
                        reader.MoveToContent()
                        ' ReadInnerXml returns the element's content as markup text, which is then
                        ' split into pairs.
                        ParseAndSetFlash(reader.ReadInnerXml)
                    End Using
                End If
            Next
        End If
    End Sub

    Private Sub ParseAndSetFlash(line As String)
        ' Input is caret-separated name/value pairs, so "a^1^b^2" sets a=1 and b=2. Empty entries
        ' are removed, so "a^^b" pairs a with b, and an unpaired trailing name is dropped.
        Dim parts = line.Split(New Char() {"^"c}, StringSplitOptions.RemoveEmptyEntries)
        For i = 0 To parts.Length - 2 Step 2
            SetFlashVariable(parts(i), parts(i + 1))
        Next
    End Sub

    Private Sub SetFlashVariable(name As String, value As String)
        If variables.ContainsKey(name) Then
            variables(name) = value
        Else
            variables.Add(name, value)
        End If

        ' The value is always recorded, but it is pushed to Flash only while the viewer is enabled
        ' and a control exists; an ActiveX invalid-state error is swallowed.
        If Me.IsEnabled AndAlso flash IsNot Nothing Then
            Try
                flash.SetVariable(name, value)
            Catch ex As System.Windows.Forms.AxHost.InvalidActiveXStateException

            End Try
        End If
    End Sub

    Private Sub FlashViewer_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        LoadFlashMovie()
    End Sub

    Private Sub CreateFlash()
        ' A new control replaces any existing one, and its 1x1 size keeps a missing movie nearly
        ' invisible.
        If flash IsNot Nothing Then flash.Dispose()

        flash = New AxShockwaveFlashObjects.AxShockwaveFlash()
        wfh.Child = flash
        flash.Height = 1
        flash.Width = 1
    End Sub

    Private Sub LoadFlashMovie()
        ' Before Loaded the host is not ready, and the Loaded handler calls this method again.
        If Not Me.IsLoaded Then
            Return
        End If

        If (FlashFile Is Nothing) OrElse String.IsNullOrEmpty(FlashFile.FileName) Then
            CreateFlash()
            Return
        End If

        Dim filePath = FlashFile.FileName
        ' Relative file names resolve against RootPath, while rooted paths are used as given.
        If Not IO.Path.IsPathRooted(filePath) AndAlso Not String.IsNullOrEmpty(RootPath) Then
            filePath = IO.Path.Combine(RootPath, filePath)
        End If

        If Not IO.File.Exists(filePath) Then
            CreateFlash()
            Return
        End If

        If flash Is Nothing Then CreateFlash()

        ' Sizing happens only when the file declares positive dimensions; otherwise the control
        ' keeps its current size.
        If FlashFile.Size.Height > 0 AndAlso FlashFile.Size.Width > 0 Then
            Dim availableWidth = Me.MaxWidth - Me.Padding.Left - Me.Padding.Right
            Dim availableHeight = Me.MaxHeight - Me.Padding.Top - Me.Padding.Bottom

            ' no need to scale the movie down.
            If FlashFile.Size.Width <= availableWidth AndAlso FlashFile.Size.Height <= availableHeight Then
                flash.Height = CInt(FlashFile.Size.Height)
                flash.Width = CInt(FlashFile.Size.Width)
            Else
                ' scale down the movie
                Dim ratio = Math.Min(availableHeight / (FlashFile.Size.Height), availableWidth / (FlashFile.Size.Width))
                flash.Height = CInt(ratio * FlashFile.Size.Height)
                flash.Width = CInt(ratio * FlashFile.Size.Width)
            End If
        End If

        Try
            flash.LoadMovie(0, filePath)
            flash.Play()

            ' apply library variables
            For Each line In FlashFile.OtherVariables
                ParseAndSetFlash(line)
            Next
            spError.Visibility = Windows.Visibility.Collapsed

            ParseAndSetVariables()
        Catch ex As System.Windows.Forms.AxHost.InvalidActiveXStateException
            ' If the ActiveX control is in an invalid state, the error panel shows the file name
            ' in place of the movie.
            tbFileName.Text = FlashFile.FileName
            spError.Visibility = Windows.Visibility.Visible
        End Try

        ' Set minumum size to flash size (for scroll viewer)
        wfh.MinHeight = flash.Height
        wfh.MinWidth = flash.Width
        ' Set minumum size to flash size
        Me.MinHeight = flash.Height
        Me.MinWidth = flash.Width
    End Sub

    Private Sub HideFlashMovie()
        If Not Me.IsLoaded Then
            Return
        End If
        If flash IsNot Nothing Then
            flash.Dispose()
            ' Clearing the field makes the next LoadFlashMovie create a fresh control.
            flash = Nothing
        End If
    End Sub

    Private flash As AxShockwaveFlashObjects.AxShockwaveFlash

End Class

''' <summary>
''' Expects the status code in values(0) and the next period's start time in values(1).
''' </summary>
Public NotInheritable Class SourceComponentStatusConverter
    Inherits DependencyObject
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Missing or unset inputs return UnsetValue, which lets the binding fall back to its
        ' default.
        If values.Length < 2 Then
            Return DependencyProperty.UnsetValue
        End If

        If values(0) Is DependencyProperty.UnsetValue OrElse values(1) Is DependencyProperty.UnsetValue Then
            Return DependencyProperty.UnsetValue
        End If

        Dim statusValue As Integer
        Try
            ' A value that cannot convert to Integer also yields UnsetValue.
            statusValue = CType(values(0), Integer)
        Catch ex As InvalidCastException
            Return DependencyProperty.UnsetValue
        End Try

        If statusValue = SourceComponentStatus.Undefined Then
            ' The date is formatted with the binding's culture, and a null date leaves the
            ' placeholder empty.
            Return String.Format(culture, "Not in active period. Next period starts at: {0}", CType(values(1), DateTime?))
        Else
            ' Every other code shows the enum member's name, or the bare number if no member
            ' matches.
            Return CType(statusValue, SourceComponentStatus).ToString
        End If
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        ' The converter works one way only.
        Throw New NotSupportedException("Cannot convert back.")
    End Function
End Class
