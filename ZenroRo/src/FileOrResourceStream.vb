Imports System.IO
Imports System.Reflection

''' <summary>
''' Reads a file of the given folder or, where it is missing, the resource of the same name that
''' the assembly embeds under the given namespace.
''' </summary>
Public Class FileOrResourceStream
    Inherits Stream

    Private ReadOnly _inner As Stream

    Public Sub New(ByVal fileName As String, ByVal directory As String, ByVal assembly As Assembly, ByVal resourceNamespace As String)
        Dim filePath = Path.Combine(directory, fileName)
        If File.Exists(filePath) Then
            _inner = File.OpenRead(filePath)
        Else
            _inner = assembly.GetManifestResourceStream(resourceNamespace & "." & Path.GetFileName(fileName))
            If _inner Is Nothing Then Throw New FileNotFoundException("Neither the file nor the resource exists.", filePath)
        End If
    End Sub

    Public Overrides ReadOnly Property CanRead As Boolean
        Get
            Return _inner.CanRead
        End Get
    End Property

    Public Overrides ReadOnly Property CanSeek As Boolean
        Get
            Return _inner.CanSeek
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Length As Long
        Get
            Return _inner.Length
        End Get
    End Property

    Public Overrides Property Position As Long
        Get
            Return _inner.Position
        End Get
        Set(value As Long)
            _inner.Position = value
        End Set
    End Property

    Public Overrides Sub Flush()
    End Sub

    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        Return _inner.Read(buffer, offset, count)
    End Function

    Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
        Return _inner.Seek(offset, origin)
    End Function

    Public Overrides Sub SetLength(value As Long)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
        Throw New NotSupportedException()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _inner.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
