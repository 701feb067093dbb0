Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Edits the Ethernet networks. Networks holds the edited list and DeletedNetworks the networks
''' the user removed; both are read by the caller after ShowDialog returns True.
''' </summary>
Friend Class SshNetworkWindow

    Private _networks As New ObservableCollection(Of SshNetwork)
    Private ReadOnly _deletedNetworks As New List(Of SshNetwork)
    Private _original As New HashSet(Of Guid)

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property Networks As IList(Of SshNetwork)
        Get
            Return _networks
        End Get
        Set(value As IList(Of SshNetwork))
            _networks = New ObservableCollection(Of SshNetwork)(value)
            _original = New HashSet(Of Guid)(value.Select(Function(n) n.Id))
            _deletedNetworks.Clear()
            dgNetworks.ItemsSource = _networks
        End Set
    End Property

    Public ReadOnly Property DeletedNetworks As IEnumerable(Of SshNetwork)
        Get
            Return _deletedNetworks
        End Get
    End Property

    Private Sub AddNetwork(sender As Object, e As RoutedEventArgs)
        ' New networks follow on from the highest end port in use.
        Dim startPort = If(_networks.Count = 0, 1, _networks.Max(Function(n) n.EndPort) + 1)
        Dim network = New SshNetwork("Network " & (_networks.Count + 1), Math.Min(startPort, 65515))
        _networks.Add(network)
        dgNetworks.SelectedItem = network
        dgNetworks.ScrollIntoView(network)
    End Sub

    Private Sub DeleteNetwork(sender As Object, e As RoutedEventArgs)
        For Each network In dgNetworks.SelectedItems.OfType(Of SshNetwork)().ToList()
            _networks.Remove(network)
            ' Only networks the service knows need deleting there.
            If _original.Contains(network.Id) Then _deletedNetworks.Add(network)
        Next
    End Sub

    Private Sub OkClicked(sender As Object, e As RoutedEventArgs)
        If Not dgNetworks.CommitEdit(DataGridEditingUnit.Row, True) Then Return
        DialogResult = True
    End Sub

End Class
