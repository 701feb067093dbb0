' Base for loggers that mail each report to one recipient, fixed at construction; derived classes
' format the text and call SendMessage. The sender address is read from the current user's
' directory account. The message goes out over SMTP with the process's default credentials. The
' ILogger members describe a logger with no stored log: LogExists is False and CopyLog throws
' NotSupportedException.
Imports System.Net
Imports System.Net.Mail
Imports System.DirectoryServices.AccountManagement

Namespace Logging.Email

    Public MustInherit Class EmailLogger
        Implements ILogger

        Private ReadOnly _toAddress As String

        Protected Sub New(toAddress As String)
            ' Null and empty addresses are reported with different exception types.
            If toAddress Is Nothing Then Throw New ArgumentNullException("toAddress")
            If String.IsNullOrEmpty(toAddress) Then Throw New ArgumentException("ToAddress cannot be empty.")

            _toAddress = toAddress
        End Sub

        Public ReadOnly Property ToAddress() As String
            Get
                Return _toAddress
            End Get
        End Property

        Protected Sub SendMessage(ByVal subject As String, ByVal body As String)
            SendMessage(subject, body, New String() {})
        End Sub

        Protected Sub SendMessage(ByVal subject As String, ByVal body As String, ByVal ParamArray files() As String)
            Using message As New MailMessage()
                message.From = New MailAddress(UserPrincipal.Current.EmailAddress)
                message.[To].Add(_toAddress)
                message.Subject = subject
                message.Body = body

                ' Each path becomes an attachment. Disposing the MailMessage at the end of the
                ' Using also disposes its attachments and releases their files.
                If files IsNot Nothing AndAlso files.Length > 0 Then
                    For Each f As String In files
                        message.Attachments.Add(New Attachment(f))
                    Next
                End If

                Using client As New SmtpClient("mail.example")
                    client.UseDefaultCredentials = True
                    client.DeliveryMethod = SmtpDeliveryMethod.Network
                    client.Send(message)
                End Using
            End Using
        End Sub

        Public Sub CopyLog(ByVal destination As String, ByVal eraseSource As Boolean) Implements ILogger.CopyLog
            Throw New NotSupportedException("This logger does not support copying.")
        End Sub

        Public ReadOnly Property LogExists As Boolean Implements ILogger.LogExists
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property PreferredCopyName As String Implements ILogger.PreferredCopyName
            Get
                Return "EmailLog.log"
            End Get
        End Property

        ''' <summary>
        ''' Performs only a DNS lookup and returns True when at least one address comes back for the
        ''' host; it does not try to reach the mail server.
        ''' </summary>
        Public Shared Function CanUse() As Boolean
            Dim iph As IPHostEntry = Dns.GetHostEntry("server.example")
            Return iph.AddressList.Length > 0
        End Function

    End Class

End Namespace
