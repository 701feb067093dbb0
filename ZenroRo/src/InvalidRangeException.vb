' Exception thrown by the floor-range parser for a rejected range, carrying the raw entry text
' alongside the message. The entry survives serialization: GetObjectData stores it under the
' "Entry" key, and the protected constructor reads it back.
Imports System.Runtime.Serialization
Imports System.Security.Permissions

<Serializable()> _
Public Class InvalidRangeException
    Inherits Exception

    Private _entry As String

    ''' <summary>
    ''' Constructors that take no entry leave Entry as Nothing.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Public Sub New(message As String, entry As String)
        MyBase.New(message)
        _entry = entry
    End Sub

    Public Sub New(message As String, entry As String, innerException As Exception)
        MyBase.New(message, innerException)
        _entry = entry
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)

        _entry = info.GetString("Entry")
    End Sub

    Public ReadOnly Property Entry As String
        Get
            Return _entry
        End Get
    End Property

    <SecurityPermission(SecurityAction.LinkDemand, Flags:=SecurityPermissionFlag.SerializationFormatter)>
    Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
        MyBase.GetObjectData(info, context)

        info.AddValue("Entry", _entry)
    End Sub
End Class
