' Code-behind for a dialog that checks for a job name, then saves or tests settings through the
' NotificationViewModel in its DataContext, closing with a true or false DialogResult.
Imports System.Windows
Imports ZenroRo.WellaVan.Transfer.Client.ViewModel

Namespace View
Friend Class NotificationsWindow

  Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
    ' Taking focus from the text boxes lets LostFocus-triggered bindings push their values before
    ' validation and Save.
    btnOk.Focus()

    If String.IsNullOrWhiteSpace(txtJobName.Text) Then
      MessageBox.Show("You must enter a job name.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)

      Return
    End If

    Dim vm = TryCast(DataContext, NotificationViewModel)
    ' Without the expected view model, the dialog stays open and nothing is saved.
    If vm Is Nothing Then
      Return
    End If

    vm.Save()
    DialogResult = True
    Close()
  End Sub

  Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
    DialogResult = False
    Close()
  End Sub

  Private Sub TestEmail(sender As Object, e As RoutedEventArgs)
    Dim vm = TryCast(DataContext, NotificationViewModel)
    If vm Is Nothing Then
      Return
    End If

    vm.Test("WebEmail")
  End Sub
End Class
End Namespace
