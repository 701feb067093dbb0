' Immutable pairing of a command byte array with a positive timeout, checked in the constructor.
' The array is kept by reference, and a default-valued instance skips the constructor, leaving
' Data as Nothing and Timeout as 0.
Namespace Targets

Public Structure CommandData
    Public Sub New(data() As Byte, timeout As Integer)
        If data Is Nothing Then
            Throw New ArgumentNullException("data")
        End If
        If timeout <= 0 Then
            Throw New ArgumentException("Timeout must be positive.", "timeout")
        End If
        _data = data
        _timeout = timeout
    End Sub

    Private ReadOnly _data() As Byte
    Public ReadOnly Property Data As Byte()
        Get
            Return _data
        End Get
    End Property

    Private ReadOnly _timeout As Integer
    Public ReadOnly Property Timeout As Integer
        Get
            Return _timeout
        End Get
    End Property

End Structure

End Namespace
