Imports System.ServiceModel

''' <summary>Provides helper methods for WCF clients.</summary>
Friend Module ClientExtensions
   ''' <summary>
   ''' Closes the client or aborts it in case it is faulted.
   ''' </summary>
   ''' <param name="client">The client.</param>
   <Runtime.CompilerServices.Extension>
   Public Sub AbortOrClose(ByVal client As ICommunicationObject)
      If client Is Nothing Then Throw New ArgumentNullException("client")
      ' Close on a faulted channel throws, so Abort is used to tear it down.
      If client.State = CommunicationState.Faulted Then
         client.Abort()
      Else
         Try
            client.Close()
         Catch ex As CommunicationException
            ' Only CommunicationException and TimeoutException are caught; any other exception
            ' from Close reaches the caller.
            client.Abort()
         Catch ex As TimeoutException
            client.Abort()
         End Try
      End If
   End Sub

End Module
