' Stores exported data as plain files under one root folder, which the constructor creates if it
' is missing. Save writes an XML element to a file directly under that root, and Copy places a
' copy of an existing file in a per-task subfolder. Nothing is held open, so Dispose has no work
' to do.
Imports System.IO
Imports System.Xml.Linq


Friend NotInheritable Class DirectoryDataSaver
    Implements IDataSaver

    Private ReadOnly _directory As String


    Public Sub New(ByVal directory As String)
        If directory Is Nothing Then Throw New ArgumentNullException("directory")
        If String.IsNullOrWhiteSpace(directory) Then Throw New ArgumentException("Directory cannot be blank.", "directory")
        _directory = directory

        If Not IO.Directory.Exists(directory) Then IO.Directory.CreateDirectory(directory)
    End Sub


    Public Sub Dispose() Implements IDataSaver.Dispose

    End Sub

    Public Sub Copy(ByVal fileName As String, ByVal taskId As Guid) Implements IDataSaver.Copy
        Dim dest As String = Path.Combine(_directory, "Tasks", taskId.ToString())
        If Not Directory.Exists(dest) Then Directory.CreateDirectory(dest)
        dest = Path.Combine(dest, Path.GetFileName(fileName))
        ' Overwrite is on, so copying the same file name twice for one task replaces the earlier
        ' copy.
        File.Copy(fileName, dest, True)
    End Sub
    Public Sub Save(ByVal fileName As String, ByVal data As XElement) Implements IDataSaver.Save
        data.Save(Path.Combine(_directory, fileName))
    End Sub
End Class
