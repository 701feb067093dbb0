' Writes exported data into a single zip archive, using the same layout as the directory saver:
' Save adds an XML entry named by the caller, and Copy adds a file under Tasks/{taskId}. Each call
' opens one entry, writes it fully and then closes it, so calls must not be interleaved. The
' archive is finished only when Dispose closes the zip stream.
Imports System.IO
Imports System.Xml.Linq
Imports ICSharpCode.SharpZipLib.Zip

Friend NotInheritable Class ExportDataSaver
    Implements IDataSaver

    Private disposedValue As Boolean
    Private ReadOnly _destination As ZipOutputStream


    Public Sub New(ByVal destination As String)
        If destination Is Nothing Then Throw New ArgumentNullException("destination")
        If String.IsNullOrWhiteSpace(destination) Then Throw New ArgumentException("Destination cannot be blank.", "destination")

        ' FileMode.Create truncates any existing file at the destination path.
        _destination = New ZipOutputStream(New FileStream(destination, FileMode.Create, FileAccess.Write, FileShare.None))
    End Sub

    Private Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing AndAlso _destination IsNot Nothing Then _destination.Dispose()
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDataSaver.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Sub Copy(ByVal fileName As String, ByVal taskId As Guid) Implements IDataSaver.Copy
        Dim entry As New ZipEntry(Path.Combine("Tasks", taskId.ToString(), Path.GetFileName(fileName)))
        _destination.PutNextEntry(entry)
        Using s As FileStream = File.OpenRead(fileName)
            s.CopyTo(_destination)
        End Using
        _destination.CloseEntry()
    End Sub
    Public Sub Save(ByVal fileName As String, ByVal data As XElement) Implements IDataSaver.Save
        Dim entry As New ZipEntry(fileName)
        _destination.PutNextEntry(entry)
        data.Save(_destination)
        _destination.CloseEntry()
    End Sub
End Class
