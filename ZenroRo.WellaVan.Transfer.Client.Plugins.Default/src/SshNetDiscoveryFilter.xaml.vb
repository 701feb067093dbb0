' Lets the user pick SSH networks from a list sorted by name and toggle fast search, then packages
' the choice for discovery. Both values live in dependency properties so the XAML can bind to
' them. GetParameters reads the current selection from the lstNetworks list when it is called.
Imports System.Windows

Public Class SshNetDiscoveryFilter

    Public Shared ReadOnly AvailableNetworksProperty As DependencyProperty =
        DependencyProperty.Register("AvailableNetworks", GetType(IEnumerable(Of SshNetwork)), GetType(SshNetDiscoveryFilter), New FrameworkPropertyMetadata(Nothing))

    ''' <summary>
    ''' Fast search is on unless the view or a caller turns it off.
    ''' </summary>
    Public Shared ReadOnly FastSearchProperty As DependencyProperty =
        DependencyProperty.Register("FastSearch", GetType(Boolean), GetType(SshNetDiscoveryFilter), New FrameworkPropertyMetadata(True))

    Public Sub New(networks As IEnumerable(Of SshNetwork))

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AvailableNetworks = networks.OrderBy(Function(p) p.Name).ToList()
    End Sub

    Public Property AvailableNetworks As IEnumerable(Of SshNetwork)

        Get
            Return GetValue(AvailableNetworksProperty)
        End Get

        Set(value As IEnumerable(Of SshNetwork))
            SetValue(AvailableNetworksProperty, value)
        End Set
    End Property


    Public Property FastSearch As Boolean
        Get
            Return CBool(GetValue(FastSearchProperty))
        End Get
        Set(value As Boolean)
            SetValue(FastSearchProperty, value)
        End Set
    End Property

    Private Sub SshNetworkDiscoveryFilter_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub

    Public Function GetParameters() As SshNetDiscoveryParameters
        Dim names As IEnumerable(Of String)
        ' Without the list element, the parameters carry no network names instead of failing.
        If lstNetworks Is Nothing Then
            names = Enumerable.Empty(Of String)()
        Else
            names = lstNetworks.SelectedItems.OfType(Of SshNetwork).Select(Function(network) network.Name)
        End If
        Return New SshNetDiscoveryParameters(names) With {.FastSearch = FastSearch}
    End Function
End Class
