' Exception carrying the byte of a failed serial command, keeping that byte across serialization
' by storing it under the "Command" key.
Imports System.Runtime.Serialization

<Serializable()> _
Public NotInheritable Class SerialCommandFailedException
    Inherits Exception

    Private ReadOnly _command As Byte
    Public Sub New(command As Byte, message As String)
        MyBase.New(message)
        _command = command
    End Sub

    ''' <summary>
    ''' Runtime deserialization constructor that reads back the byte GetObjectData wrote, so both
    ''' must use the same key.
    ''' </summary>
    Private Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
        _command = info.GetByte("Command")
    End Sub

    Public ReadOnly Property Command As Byte
        Get
            Return _command
        End Get
    End Property

    Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("Command", _command)
    End Sub
End Class
