Imports System.Runtime.Serialization

<DataContract()>
Public Class TestStatusEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' The message is stored as given with no null check, unlike TransferProgressEventArgs, which
    ''' rejects a null message.
    ''' </summary>
    Public Sub New(ByVal message As String)
        _message = message
    End Sub

    Private _message As String
    <DataMember()>
    Public Property Message As String
        Get
            Return _message
        End Get
        Private Set(ByVal value As String)
            _message = value
        End Set
    End Property
End Class
