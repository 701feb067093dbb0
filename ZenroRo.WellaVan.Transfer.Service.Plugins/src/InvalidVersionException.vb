' Exception for an unsupported file version, optionally carrying the offending Version alongside
' the message and inner exception. The version survives binary serialization under the key
' "Version": GetObjectData writes it and the private serialization constructor reads it back.
Imports System.Runtime.Serialization

<Serializable>
Public NotInheritable Class InvalidVersionException : Inherits Exception

#Region "vars"
    Private ReadOnly _version As System.Version
#End Region

    Sub New()
        MyBase.New("The specified file version is not supported.")
    End Sub
    Sub New(version As Version)
        ' Chains to the parameterless constructor to reuse its default message, then records the
        ' version.
        MyClass.New()
        _version = version
    End Sub

    Sub New(message As String)
        MyBase.New(message)
    End Sub

    Sub New(version As Version, message As String)
        MyBase.New(message)
        _version = version
    End Sub

    Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Sub New(version As Version, message As String, innerException As Exception)
        MyBase.New(message, innerException)
        _version = version
    End Sub

    ' This constructor is needed for serialization.
    Private Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
        ' The key must match the one GetObjectData writes, or GetValue throws during
        ' deserialization.
        _version = DirectCast(info.GetValue("Version", GetType(Version)), Version)
    End Sub

    Public Overrides Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("Version", _version)
    End Sub

    Public ReadOnly Property Version As Version
        Get
            Return Me._version
        End Get
    End Property
End Class
