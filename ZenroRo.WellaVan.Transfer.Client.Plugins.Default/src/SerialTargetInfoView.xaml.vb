Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports ZenroRo.UI

Partial Friend NotInheritable Class SerialTargetInfoView
    Inherits NavigableListView

    ''' <summary>
    ''' The configurator assigns the shared network collection.
    ''' </summary>
    Public Shared ReadOnly NetworksProperty As DependencyProperty =
        DependencyProperty.Register("Networks", GetType(ObservableCollection(Of SerialNetwork)), GetType(SerialTargetInfoView), New FrameworkPropertyMetadata(Nothing))

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property Networks As ObservableCollection(Of SerialNetwork)
        Get
            Return GetValue(NetworksProperty)
        End Get
        Set(value As ObservableCollection(Of SerialNetwork))
            SetValue(NetworksProperty, value)
        End Set
    End Property

    Private Sub SerialTargetInfoView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.Items.SortDescriptions.Add(New SortDescription("Target.Info.Network.Name", ListSortDirection.Ascending))
        Me.Items.SortDescriptions.Add(New SortDescription("Target.Name", ListSortDirection.Ascending))
    End Sub

End Class
