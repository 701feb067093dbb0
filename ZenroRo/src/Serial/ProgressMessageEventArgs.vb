Imports System.ComponentModel

Namespace Serial
    ''' <summary>
    ''' An <see cref="EventArgs"/> implementation used to send the status of a
    ''' backgroundWorker and an optional descriptive text message.
    ''' </summary>
    Public Class ProgressMessageEventArgs
        Inherits ProgressChangedEventArgs
        Private ReadOnly _message As String

        Public Sub New(ByVal percentComplete As Integer, ByVal message As String, ByVal userState As Object)
            ' This constructor does no range check on percentComplete, unlike OperationStatus, and
            ' passes the value straight to the base class.
            MyBase.New(percentComplete, userState)

            _message = message
        End Sub

        Public Sub New(ByVal status As OperationStatus, ByVal userState As Object)
            ' status is dereferenced here, so passing Nothing throws a NullReferenceException
            ' rather than an argument exception.
            Me.New(status.PercentComplete, status.Message, userState)
        End Sub

        ''' <summary>
        ''' A string containing a status message.
        ''' </summary>
        Public ReadOnly Property Message() As String
            Get
                Return _message
            End Get
        End Property
    End Class
End Namespace
