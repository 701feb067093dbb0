' Bundles a named group of editing targets with a WPF items control and buttons for extra actions,
' all taken from a configurator. The constructor checks its arguments, asks the configurator for
' the control and its actions, turns each action into a button that invokes it on click, and binds
' the control's ItemsSource to the target sequence. Everything is set once at construction, and
' the properties only hand back the stored values.
Imports System.Windows.Controls
Imports System.Windows.Data
Imports ZenroRo.WellaVan.Transfer.Client.Model
Imports ZenroRo.WellaVan.Transfer.Client.Plugins

Friend NotInheritable Class GroupedTargetDisplay
    Private ReadOnly _name As String
    Private ReadOnly _control As ItemsControl
    Private ReadOnly _actions As System.Collections.ObjectModel.ReadOnlyCollection(Of Button)
    Private ReadOnly _targets As IEnumerable(Of EditingTarget)

    Public Sub New(name As String, configurator As ITargetInfoConfigurator, targets As IEnumerable(Of EditingTarget))
        If name Is Nothing Then Throw New ArgumentNullException(NameOf(name))
        ' A null name is caught first, so it raises ArgumentNullException rather than this
        ' ArgumentException.
        If String.IsNullOrWhiteSpace(name) Then Throw New ArgumentException("Name cannot be blank.")
        If configurator Is Nothing Then Throw New ArgumentNullException(NameOf(configurator))
        If targets Is Nothing Then Throw New ArgumentNullException(NameOf(targets))

        _name = name
        _control = configurator.CreateControl()
        Dim buttons As New List(Of Button)
        For Each act In configurator.AdditionalActions()
            Dim b As New Button
            b.Content = act.Name
            AddHandler b.Click, Sub(sender, e) act.Action.Invoke()
            buttons.Add(b)
        Next
        _actions = buttons.AsReadOnly()
        _targets = targets

        ' The binding's Source is the stored sequence itself, so the control shows these targets,
        ' and WPF follows later changes only if the sequence raises collection-change
        ' notifications.
        _control.SetBinding(ItemsControl.ItemsSourceProperty, New Binding With {.Source = _targets})
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property Control As ItemsControl
        Get
            Return _control
        End Get
    End Property

    Public ReadOnly Property Actions As IEnumerable(Of Button)
        Get
            Return _actions
        End Get
    End Property

    Public ReadOnly Property Targets As IEnumerable(Of EditingTarget)
        Get
            Return _targets
        End Get
    End Property
End Class
