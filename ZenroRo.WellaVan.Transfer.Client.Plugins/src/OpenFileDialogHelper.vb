Imports System.IO
Imports System.Windows
Imports Microsoft.Win32
Imports ZenroRo.WellaVan.Transfer.Core

''' <summary>
''' Lets the user pick the file of a task (a collection, a source file).
''' </summary>
Public NotInheritable Class OpenFileDialogHelper
	Private Sub New()
	End Sub

	''' <summary>
	''' Opens the dialog at the file chosen before, if any. On OK the picked file's name, time,
	''' CRC and computer are copied into file and True is returned; on Cancel, or when the file
	''' can't be read (the user is told), file is left as it was and False is returned.
	''' </summary>
	Public Shared Function SelectTaskFile(file As TaskFile, filter As String) As Boolean
		If file Is Nothing Then Throw New ArgumentNullException("file")

		Dim dialog As New OpenFileDialog() With {.Filter = filter, .CheckFileExists = True}
		If Not String.IsNullOrEmpty(file.OriginalName) Then
			dialog.InitialDirectory = Path.GetDirectoryName(file.OriginalName)
			dialog.FileName = Path.GetFileName(file.OriginalName)
		End If

		If Not dialog.ShowDialog().GetValueOrDefault() Then Return False

		Dim selected As TaskFile
		Try
			selected = TaskFile.FromOriginalFile(dialog.FileName)
		Catch ex As IOException
			MessageBox.Show(ex.Message, PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
			Return False
		Catch ex As UnauthorizedAccessException
			MessageBox.Show(ex.Message, PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
			Return False
		End Try

		selected.CopyTo(file)
		Return True
	End Function
End Class
