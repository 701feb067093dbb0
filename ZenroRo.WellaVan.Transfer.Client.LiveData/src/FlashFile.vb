Imports System.IO
Imports System.Windows

''' <summary>
''' A Flash movie of the collection: its file name (relative to the folder it was extracted to),
''' its size from the control's Location, the data lines it shows ({n} in its Text lines) and the
''' other variables set by its Text lines.
''' </summary>
Public NotInheritable Class FlashFile

    Private ReadOnly _fileName As String
    Private ReadOnly _size As Size
    Private ReadOnly _linesUsed As New HashSet(Of Integer)
    Private ReadOnly _otherVariables As New List(Of String)

    Public Sub New(fileName As String, size As Size)
        _fileName = fileName
        _size = size
    End Sub

    Public ReadOnly Property FileName As String
        Get
            Return _fileName
        End Get
    End Property

    ''' <summary>
    ''' The movie name shown to pick a preview: the file name without its extension.
    ''' </summary>
    Public ReadOnly Property Movie As String
        Get
            Return Path.GetFileNameWithoutExtension(_fileName)
        End Get
    End Property

    Public ReadOnly Property Size As Size
        Get
            Return _size
        End Get
    End Property

    ''' <summary>
    ''' Lines of "name^value^..." pairs set on the movie once it is loaded.
    ''' </summary>
    Public ReadOnly Property OtherVariables As IList(Of String)
        Get
            Return _otherVariables
        End Get
    End Property

    Public Sub AddLineUsed(line As Integer)
        _linesUsed.Add(line)
    End Sub

    Public Function IsLineUsed(line As Integer) As Boolean
        Return _linesUsed.Contains(line)
    End Function

End Class
