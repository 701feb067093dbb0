Imports ICSharpCode.SharpZipLib.Zip
Imports System.IO
Imports System.Runtime.Serialization

<DataContract()>
Public NotInheritable Class TaskFileData

    ''' <summary>
    ''' Private, so instances come only from Create, and Data is never Nothing.
    ''' </summary>
    Private Sub New(ByVal id As Guid, ByVal data As Byte())
        If (data Is Nothing) Then
            Throw New ArgumentNullException("data")
        End If

        _id = id
        _data = data
    End Sub

    Private _id As Guid
    <DataMember()>
    Public Property Id As Guid
        Get
            Return _id
        End Get
        Private Set(ByVal value As Guid)
            _id = value
        End Set
    End Property

    Private _data As Byte()
    <DataMember()>
    Public Property Data As Byte()
        Get
            Return _data
        End Get
        Private Set(ByVal value As Byte())
            _data = value
        End Set
    End Property

    ''' <summary>
    ''' Zips the given files in memory and keeps the archive bytes. Entries are named by file name
    ''' alone, compared without regard to case, so a\Report.txt and b\report.TXT together throw
    ''' ArgumentException. An empty sequence gives an empty archive.
    ''' </summary>
    Public Shared Function Create(ByVal id As Guid, ByVal files As IEnumerable(Of String)) As TaskFileData
        If (files Is Nothing) Then
            Throw New ArgumentNullException("files")
        End If

        Dim result As TaskFileData

        Using memStream As New MemoryStream()

            Using zip As New ZipOutputStream(memStream)
                ' Leaves memStream open when the zip is disposed. Disposing the zip first finishes
                ' the archive, and the Seek below then needs an open stream.
                zip.IsStreamOwner = False
                Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                For Each file In files
                    Dim name = System.IO.Path.GetFileName(file)

                    If (Not seen.Add(name)) Then
                        Throw New ArgumentException(
                            "Files must all have unique file names.")
                    End If

                    ' The entry's timestamp is the source file's UTC last write time, and its
                    ' contents are copied straight from the file.
                    Dim entry As New ZipEntry(name) With {
                        .DateTime = System.IO.File.GetLastWriteTimeUtc(file)}
                    zip.PutNextEntry(entry)

                    Using fileInFs = System.IO.File.OpenRead(file)
                        fileInFs.CopyTo(zip)
                    End Using
                Next
            End Using

            memStream.Seek(0, SeekOrigin.Begin)
            result = New TaskFileData(id, memStream.ToArray)
        End Using

        Return result
    End Function
End Class
