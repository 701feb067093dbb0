''' <summary>
''' Represents an exception which occurred while creating or reading a package.
''' </summary>
<Serializable()> _
Public NotInheritable Class InvalidPackageException
    Inherits Exception

    ''' <summary>
    ''' The key under which FileName is stored. GetObjectData and the deserialization
    ''' constructor must both use this same key.
    ''' </summary>
    Private Const FileNameSerializationString = "FileName"

    Private _fileName As String

    ''' <summary>
    ''' Creates a new exception.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates a new exception.
    ''' </summary>
    ''' <param name="message">The exception message.</param>
    Public Sub New(message As String)
        ' Constructors that take no file name leave FileName as Nothing.
        MyBase.New(message)
    End Sub

    ''' <summary>
    ''' Creates a new exception.
    ''' </summary>
    ''' <param name="message">The exception message.</param>
    ''' <param name="innerException">The causal exception.</param>
    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    ''' <summary>
    ''' Creates a new exception.
    ''' </summary>
    ''' <param name="message">The exception message.</param>
    ''' <param name="fileName">The name of the file whose packaging caused the exception.</param>
    Public Sub New(message As String, fileName As String)
        MyBase.New(message)

        Me._fileName = fileName
    End Sub

    ''' <summary>
    ''' Creates a new exception.
    ''' </summary>
    ''' <param name="message">The exception message.</param>
    ''' <param name="fileName">The name of the file whose packaging caused the exception.</param>
    ''' <param name="innerException">The causal exception.</param>
    Public Sub New(message As String, fileName As String, innerException As Exception)
        MyBase.New(message, innerException)

        Me._fileName = fileName
    End Sub

    ''' <summary>
    ''' Produces a serialized exception for deserialization.
    ''' </summary>
    Private Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        ' Called by the serializer. The FileName entry must be present in the data, otherwise
        ' GetValue throws SerializationException.
        MyBase.New(info, context)

        Me._fileName = CStr(info.GetValue(FileNameSerializationString, GetType(String)))
    End Sub

    ''' <summary>
    ''' Serializes the exception for storage.
    ''' </summary>
    Public Overrides Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        ' Base data is written first so the message and inner exception are kept alongside the
        ' file name, which may be Nothing.
        MyBase.GetObjectData(info, context)

        info.AddValue(FileNameSerializationString, Me._fileName)
    End Sub

    ''' <summary>
    ''' Gets the name of the file whose packaging caused the exception.
    ''' </summary>
    Public ReadOnly Property FileName As String
        Get
            Return Me._fileName
        End Get
    End Property
End Class
