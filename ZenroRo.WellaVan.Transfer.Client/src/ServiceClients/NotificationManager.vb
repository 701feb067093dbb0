' Client proxy for the remote notification service. Each INotificationManager member passes its
' arguments unchanged to the channel supplied by ClientBase's TryClientOperation and returns that
' call's result.
Imports System.ServiceModel
Imports System.Xml.Linq
Imports ZenroRo.WellaVan.Transfer.Client.Model
Imports ZenroRo.WellaVan.Transfer.Core.Services
Imports System.Diagnostics

Namespace ServiceClients

    Friend NotInheritable Class NotificationManager
        Inherits Model.ClientBase(Of INotificationManager)
        Implements INotificationManager

        Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Client")

        ''' <summary>
        ''' The uri is only passed to ClientBase; this class keeps no copy of it.
        ''' </summary>
        Public Sub New(ByVal uri As String)
            MyBase.New(uri)
        End Sub

        Public Function GetConfiguration(session As XElement) As XElement Implements INotificationManager.GetConfiguration
            Return TryClientOperation(Function(client) client.GetConfiguration(session))
        End Function

        Public Sub UpdateConfiguration(element As XElement) Implements INotificationManager.UpdateConfiguration
            TryClientOperation(Sub(client) client.UpdateConfiguration(element))
        End Sub

        ''' <summary>
        ''' The service's answer is an Exception value, which this method returns rather than
        ''' throws.
        ''' </summary>
        Public Function SendTestMessage(notificationType As String) As Exception Implements INotificationManager.SendTestMessage
            Return TryClientOperation(Function(client) client.SendTestMessage(notificationType))
        End Function
    End Class
End Namespace
