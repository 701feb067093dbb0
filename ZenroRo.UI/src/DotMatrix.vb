' Shows a Dots glyph as an editable grid of toggle buttons, one per dot, inside the Grid named
' PART_DotContainer from the control template. OnApplyTemplate sizes that grid from Rows and
' Columns, creates the buttons and subscribes to Dots.DotChanged. From then on, a click writes the
' button's state into Dots through SetDot, and a DotChanged event copies the dot back into its
' button. Buttons hold no index of their own; each is found by its Grid row and column. Handlers
' that touch the grid return early while container is Nothing, that is, before a template with
' that part has been applied.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
<TemplatePart(Name:="PART_DotContainer", Type:=GetType(Grid))>
Partial Public Class DotMatrix
    Inherits Control

    ''' <summary>
    ''' When False, every dot button is disabled, so the glyph can't be edited by clicking.
    ''' </summary>
    Public Shared ReadOnly ChangeOnClickProperty As DependencyProperty = _
        DependencyProperty.Register("ChangeOnClick", GetType(Boolean), GetType(DotMatrix), New FrameworkPropertyMetadata(True, AddressOf OnChangeOnClickChanged))

    ''' <summary>
    ''' Rows and Columns default to 7 and 5, matching the Dots built by the instance constructor;
    ''' changing either resizes Dots and the grid incrementally.
    ''' </summary>
    Public Shared ReadOnly ColumnsProperty As DependencyProperty = _
        DependencyProperty.Register("Columns", GetType(Integer), GetType(DotMatrix), New FrameworkPropertyMetadata(5, FrameworkPropertyMetadataOptions.AffectsArrange Or FrameworkPropertyMetadataOptions.AffectsRender, AddressOf OnRowsColumnsChanged))

    Public Shared ReadOnly CornerRadiusProperty As DependencyProperty = _
        DependencyProperty.Register("CornerRadius", GetType(CornerRadius), GetType(DotMatrix), New FrameworkPropertyMetadata(New CornerRadius(0.0), FrameworkPropertyMetadataOptions.AffectsRender))

    ''' <summary>
    ''' The metadata default is Nothing; the constructor gives each instance its own Dots instead.
    ''' </summary>
    Public Shared ReadOnly DotsProperty As DependencyProperty = _
        DependencyProperty.Register("Dots", GetType(Dots), GetType(DotMatrix), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf OnDotsChanged))

    ''' <summary>
    ''' Template given to each dot button when it is created; buttons already made keep the template
    ''' they were created with.
    ''' </summary>
    Public Shared ReadOnly DotTemplateProperty As DependencyProperty = _
        DependencyProperty.Register("DotTemplate", GetType(ControlTemplate), GetType(DotMatrix), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsArrange Or FrameworkPropertyMetadataOptions.AffectsRender))

    Public Shared ReadOnly OffColorProperty As DependencyProperty = _
        DependencyProperty.Register("OffColor", GetType(Color), GetType(DotMatrix), New FrameworkPropertyMetadata(Colors.DarkRed, FrameworkPropertyMetadataOptions.AffectsRender))

    Public Shared ReadOnly OnColorProperty As DependencyProperty = _
        DependencyProperty.Register("OnColor", GetType(Color), GetType(DotMatrix), New FrameworkPropertyMetadata(Colors.Red, FrameworkPropertyMetadataOptions.AffectsRender))

    Public Shared ReadOnly RowsProperty As DependencyProperty = _
        DependencyProperty.Register("Rows", GetType(Integer), GetType(DotMatrix), New FrameworkPropertyMetadata(7, FrameworkPropertyMetadataOptions.AffectsArrange Or FrameworkPropertyMetadataOptions.AffectsRender, AddressOf OnRowsColumnsChanged))

    ''' <summary>
    ''' Grid from the template's PART_DotContainer; Nothing until OnApplyTemplate finds it.
    ''' </summary>
    Private container As Grid

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(DotMatrix), New FrameworkPropertyMetadata(GetType(DotMatrix)))
    End Sub

    Public Sub New()
        ' Matches the 7 by 5 defaults of Rows and Columns, so the first layout needs no resizing.
        Me.Dots = New Dots(7, 5)
    End Sub

    Public Property ChangeOnClick() As Boolean
        Get
            Return CBool(GetValue(ChangeOnClickProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(ChangeOnClickProperty, value)
        End Set
    End Property

    Public Property Columns As Integer
        Get
            Return CInt(GetValue(ColumnsProperty))
        End Get
        Set(value As Integer)
            SetValue(ColumnsProperty, value)
        End Set
    End Property

    Public Property CornerRadius() As CornerRadius
        Get
            Return DirectCast(GetValue(CornerRadiusProperty), CornerRadius)
        End Get
        Set(ByVal value As CornerRadius)
            SetValue(CornerRadiusProperty, value)
        End Set
    End Property

    Public Property Dots As Dots
        Get
            Return DirectCast(GetValue(DotsProperty), Dots)
        End Get
        Set(value As Dots)
            SetValue(DotsProperty, value)
        End Set
    End Property

    Public Property DotTemplate As ControlTemplate
        Get
            Return DirectCast(GetValue(DotTemplateProperty), ControlTemplate)
        End Get
        Set(value As ControlTemplate)
            SetValue(DotTemplateProperty, value)
        End Set
    End Property

    Public Property OffColor As Color
        Get
            Return DirectCast(GetValue(OffColorProperty), Color)
        End Get
        Set(value As Color)
            SetValue(OffColorProperty, value)
        End Set
    End Property

    Public Property OnColor As Color
        Get
            Return DirectCast(GetValue(OnColorProperty), Color)
        End Get
        Set(value As Color)
            SetValue(OnColorProperty, value)
        End Set
    End Property

    Public Property Rows As Integer
        Get
            Return CInt(GetValue(RowsProperty))
        End Get
        Set(value As Integer)
            SetValue(RowsProperty, value)
        End Set
    End Property

    Private Shared Sub OnChangeOnClickChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, DotMatrix).OnChangeOnClickChanged(e)
    End Sub

    ''' <summary>
    ''' Applies the new flag to buttons that already exist; CreateControl applies it to buttons made
    ''' later.
    ''' </summary>
    Private Sub OnChangeOnClickChanged(e As DependencyPropertyChangedEventArgs)
        If container Is Nothing Then Return
        Dim value = CBool(e.NewValue)
        For Each button As Primitives.ToggleButton In container.Children.Cast(Of Primitives.ToggleButton)()
            button.IsEnabled = value
        Next
    End Sub

    Private Shared Sub OnRowsColumnsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, DotMatrix).OnRowsColumnsChanged(e)
    End Sub

    ''' <summary>
    ''' Adds or removes only the difference between the old and new size. For example, when Rows
    ''' goes from 7 to 9, i runs 8 to 9, which adds two star-sized row definitions and, for each
    ''' column, buttons at row indices 7 and 8. When Rows goes from 7 to 5, the last two row
    ''' definitions are removed and every button whose row is 5 or more is destroyed. Columns works
    ''' the same way along the other axis.
    ''' </summary>
    Private Sub OnRowsColumnsChanged(e As DependencyPropertyChangedEventArgs)
        If container Is Nothing Then Return

        Dim value = CInt(e.NewValue)
        Dim oldValue = CInt(e.OldValue)

        If e.Property Is RowsProperty Then
            ' Dots is resized first so that CreateControl's GetDot reads cells inside the new
            ' size.
            Dots.Rows = value
            If value > oldValue Then
                For i = oldValue + 1 To value
                    container.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
                    For j = 0 To Columns - 1
                        CreateControl(i - 1, j)
                    Next
                Next
            Else
                For i = value + 1 To oldValue
                    container.RowDefinitions.RemoveAt(container.RowDefinitions.Count - 1)
                Next
                ' ToArray takes a snapshot, because DestroyControl removes from Children, which
                ' can't change while it is being enumerated.
                For Each element In container.Children.Cast(Of UIElement)().Where(Function(child) Grid.GetRow(child) >= value).ToArray()
                    DestroyControl(element)
                Next
            End If
        Else
            Dots.Columns = value
            If value > oldValue Then
                For i = oldValue + 1 To value
                    container.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
                    For j = 0 To Rows - 1
                        CreateControl(j, i - 1)
                    Next
                Next
            Else
                For i = value + 1 To oldValue
                    container.ColumnDefinitions.RemoveAt(container.ColumnDefinitions.Count - 1)
                Next
                For Each element In container.Children.Cast(Of UIElement)().Where(Function(child) Grid.GetColumn(child) >= value).ToArray()
                    DestroyControl(element)
                Next
            End If
        End If

    End Sub

    Private Shared Sub OnDotsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, DotMatrix).OnDotsChanged(e)
    End Sub

    ''' <summary>
    ''' IsChecked is set from Dots before the handlers are attached, so the initial state isn't
    ''' written back through SetDot.
    ''' </summary>
    Private Sub CreateControl(row As Integer, column As Integer)
        Dim button As New Primitives.ToggleButton() With {.Template = DotTemplate}
        button.IsChecked = Dots.GetDot(row, column)
        AddHandler button.Checked, AddressOf ToggleButtonCheckedChanged
        AddHandler button.Unchecked, AddressOf ToggleButtonCheckedChanged
        button.IsEnabled = ChangeOnClick
        container.Children.Add(button)
        ' The Grid row and column set here are the only link between a button and its dot;
        ' ToggleButtonCheckedChanged, DotChanged and the resize code all depend on them.
        Grid.SetRow(button, row)
        Grid.SetColumn(button, column)
    End Sub

    ''' <summary>
    ''' Detaching both handlers means a removed button can no longer write into Dots.
    ''' </summary>
    Private Sub DestroyControl(ctl As UIElement)
        container.Children.Remove(ctl)
        Dim button = TryCast(ctl, Primitives.ToggleButton)
        If button IsNot Nothing Then
            RemoveHandler button.Checked, AddressOf ToggleButtonCheckedChanged
            RemoveHandler button.Unchecked, AddressOf ToggleButtonCheckedChanged
        End If
    End Sub

    ''' <summary>
    ''' Runs each time the template is applied. If the template has no Grid named PART_DotContainer,
    ''' nothing below runs and container keeps its earlier value.
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()
        Dim container As Grid = TryCast(GetTemplateChild("PART_DotContainer"), Grid)
        If container Is Nothing Then Return
        Me.container = container

        ' Dots is brought to the control's size before the buttons read their initial state from
        ' it.
        Dots.Rows = Rows
        Dots.Columns = Columns

        For i = 0 To Rows - 1
            container.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        Next
        For i = 0 To Columns - 1
            container.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        Next

        For i = 0 To Rows - 1
            For j = 0 To Columns - 1
                CreateControl(i, j)
            Next
        Next

        ' Removing before adding keeps a single subscription when the template is applied more
        ' than once.
        RemoveHandler Dots.DotChanged, AddressOf DotChanged
        AddHandler Dots.DotChanged, AddressOf DotChanged
    End Sub

    ''' <summary>
    ''' IsChecked is a Nullable(Of Boolean); CBool turns the checked state into the dot value stored
    ''' at the button's Grid position.
    ''' </summary>
    Private Sub ToggleButtonCheckedChanged(sender As Object, e As RoutedEventArgs)
        Dim button As Primitives.ToggleButton = TryCast(sender, Primitives.ToggleButton)
        If button Is Nothing Then Return
        Dots.SetDot(Grid.GetRow(button), Grid.GetColumn(button), CBool(button.IsChecked))
    End Sub

    ''' <summary>
    ''' Looks up the button at the event's row and column and copies the current dot from Dots into
    ''' it.
    ''' </summary>
    Private Sub DotChanged(sender As Object, e As DotChangedEventArgs)
        If container Is Nothing Then Return
        Dim target As Primitives.ToggleButton = TryCast(container.Children.Cast(Of UIElement)().Where(Function(child) Grid.GetRow(child) = e.Row AndAlso Grid.GetColumn(child) = e.Column).First(), Primitives.ToggleButton)
        If target Is Nothing Then Return
        target.IsChecked = Dots.GetDot(e.Row, e.Column)
    End Sub

    ''' <summary>
    ''' Refreshes every button from Dots in one pass, with the container hidden during the pass and
    ''' shown again after it.
    ''' </summary>
    Private Sub DotsReset(sender As Object, e As System.EventArgs)
        If container Is Nothing Then Return
        container.Visibility = Visibility.Hidden
        For Each child As Primitives.ToggleButton In container.Children.OfType(Of Primitives.ToggleButton)()
            child.IsChecked = Dots.GetDot(Grid.GetRow(child), Grid.GetColumn(child))
        Next
        container.Visibility = Visibility.Visible
    End Sub
End Class
