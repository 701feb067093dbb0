Imports System.ComponentModel
Imports System.Windows
Imports ZenroRo.WellaVan.Transfer.Client.ViewModel

Namespace View
''' <summary>
''' Shows the selected task type's configurator control inside a border and swaps it whenever the
''' view model raises a change for SelectedTypeConfigurator. The handler is attached on load and
''' removed on unload. DataContext must already hold an AddTaskViewModel by load, which the hosting
''' window sets on navigation.
''' </summary>
Friend Class TaskConfigPage
    Private Sub TaskConfigPage_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' Removed again on unload so a page navigated away from stops reacting.
        AddHandler CType(DataContext, AddTaskViewModel).PropertyChanged, AddressOf ViewModelPropertyChanged
        UpdateConfigurator()
    End Sub

    Private Sub TaskConfigPage_Unloaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Unloaded
        RemoveHandler CType(DataContext, AddTaskViewModel).PropertyChanged, AddressOf ViewModelPropertyChanged
        ' An element can have only one parent, so the configurator is detached for a later page
        ' instance to show it.
        bdConfig.Child = Nothing
    End Sub

    Private Sub ViewModelPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Any other property change is ignored.
        If String.Equals(e.PropertyName, NameOf(AddTaskViewModel.SelectedTypeConfigurator), StringComparison.Ordinal) Then
            UpdateConfigurator()
        End If
    End Sub

    Private Sub UpdateConfigurator()
        bdConfig.Child = CType(Me.DataContext, AddTaskViewModel).SelectedTypeConfigurator
    End Sub

End Class
End Namespace
