' Lists Ethernet targets in a navigable list view and exposes the shared network collection as the
' Networks dependency property, which defaults to Nothing, for bindings in the markup.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.UI

Partial Friend NotInheritable Class SshNetTargetInfoView
    Inherits NavigableListView

    Public Shared ReadOnly NetworksProperty As DependencyProperty =
        DependencyProperty.Register("Networks", GetType(ObservableCollection(Of SshNetwork)), GetType(SshNetTargetInfoView), New FrameworkPropertyMetadata(Nothing))

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property Networks As ObservableCollection(Of SshNetwork)
        Get
            Return GetValue(NetworksProperty)
        End Get
        Set(value As ObservableCollection(Of SshNetwork))
            SetValue(NetWorksProperty, value)
        End Set
    End Property

    Private Sub SshNetTargetInfoView_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Rows sort by their target's network name, then by target name within each network.
        Me.Items.SortDescriptions.Add(New SortDescription("Target.Info.SshNetwork.Name", ListSortDirection.Ascending))
        Me.Items.SortDescriptions.Add(New SortDescription("Target.Name", ListSortDirection.Ascending))
    End Sub

End Class
