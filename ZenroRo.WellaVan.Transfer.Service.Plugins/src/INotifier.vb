''' <summary>
''' Notifier contract: Send delivers notification text, and SendTestMessage returns an Exception
''' value.
''' </summary>
Public Interface INotifier
    Sub Send(notification As String)
    Function SendTestMessage() As Exception
End Interface

Public Interface INotifierMetadata
    ReadOnly Property NotificationType As String
End Interface
