Imports System.IO

''' <summary>
''' Represents information about a file as returned from a bootloader's FINF packet.
''' </summary>
Friend NotInheritable Class TransferFileInfo
    Private ReadOnly _name As String
    Private ReadOnly _date As Date
    Private ReadOnly _size As Long

    ''' <summary>
    ''' Creates a new file information object.
    ''' </summary>
    ''' <param name="name">The file name.</param>
    ''' <param name="date">The last write date.</param>
    ''' <param name="size">The file size.</param>
    Public Sub New(name As String, [date] As Date, size As Long)
        Me._name = name
        Me._date = [date]
        Me._size = size
    End Sub

    ''' <summary>
    ''' Gets the file name.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return Me._name
        End Get
    End Property

    ''' <summary>
    ''' Gets the last write date.
    ''' </summary>
    Public ReadOnly Property [Date] As Date
        Get
            Return Me._date
        End Get
    End Property

    ''' <summary>
    ''' Gets the file size.
    ''' </summary>
    Public ReadOnly Property Size As Long
        Get
            Return Me._size
        End Get
    End Property

    ''' <summary>
    ''' Gets information about the specified file.
    ''' </summary>
    ''' <param name="fileName">The file name.</param>
    Public Shared Function FromFile(fileName As String) As TransferFileInfo
        ' Keeps only the file-name part of the path. FileInfo reports the last write time as
        ' local time, and reading Length throws FileNotFoundException if the file does not
        ' exist.
        Dim file = New IO.FileInfo(fileName)
        Return New TransferFileInfo(Path.GetFileName(fileName), file.LastWriteTime, file.Length)
    End Function

    ''' <summary>
    ''' Applies the offsets which can be incurred as part of the determination of the last write date to a list of
    ''' files.
    ''' </summary>
    ''' <param name="files">The original list of files.</param>
    Public Shared Function ApplyDstOffsets(files As IEnumerable(Of TransferFileInfo)) As IEnumerable(Of TransferFileInfo)
        ' Each input file becomes three entries: one hour earlier, unchanged, and one hour
        ' later, in that order, with name and size kept. For example, two files yield six
        ' entries. The result is lazy and re-enumerates files each time it is read.
        Return From file In files
               From dt In New Date() {file.Date.AddHours(-1), file.Date, file.Date.AddHours(1)}
               Select New TransferFileInfo(file.Name, dt, file.Size)
    End Function
End Class
