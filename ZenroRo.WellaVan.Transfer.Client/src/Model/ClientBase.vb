Imports System.ServiceModel
Imports ZenroRo.WellaVan.Transfer.Core.Serialization

Namespace Model

    ''' <summary>
    ''' Keeps one ChannelFactory per instance and opens a new channel for each operation.
    ''' </summary>
    Friend MustInherit Class ClientBase(Of T)
        Implements IDisposable

        Private _disposed As Boolean

        Private ReadOnly _client As ChannelFactory(Of T)

#Region "Constructors"
        Protected Sub New(uri As String)

            If uri Is Nothing Then Throw New ArgumentNullException("uri")
            ' Nothing and blank are rejected with different exceptions. A malformed string still
            ' throws from New Uri.
            If String.IsNullOrEmpty(uri) Then Throw New ArgumentException("Uri cannot be blank.", "uri")

            Me._client = New ChannelFactory(Of T)(WcfBindingHelper.CreateDefaultBinding(), WcfBindingHelper.CreateEndpoint(New Uri(uri)))

        End Sub
#End Region


        ''' <summary>
        ''' Only the disposing path releases the factory. A finalizer call with disposing False
        ''' leaves _disposed unset and does nothing.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)

            If Not Me._disposed Then

                If disposing Then

                    Me._disposed = True
                    If Me._client IsNot Nothing Then Me._client.AbortOrClose()

                End If

            End If

        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#Region "Service call operations"
        Protected Sub TryClientOperation(operation As Action(Of T))

            If operation Is Nothing Then Throw New ArgumentNullException("operation")

            Dim _client As T = Nothing
            Dim _communicationObject As ICommunicationObject = Nothing
            Try

                _client = Me._client.CreateChannel()
                ' T is expected to be the service contract. The channel returned by CreateChannel
                ' implements ICommunicationObject, which gives Close and Abort.
                _communicationObject = DirectCast(_client, ICommunicationObject)

                operation.Invoke(_client)

                _communicationObject.Close()

            Catch ex As CommunicationException

                ' A channel that failed is aborted rather than closed, because Close on a faulted
                ' channel throws as well. Throw keeps the original stack trace.
                If _communicationObject IsNot Nothing Then _communicationObject.Abort()

                Throw

            End Try

        End Sub

        Protected Function TryClientOperation(Of TResult)(operation As Func(Of T, TResult)) As TResult

            If operation Is Nothing Then Throw New ArgumentNullException("operation")

            Dim _client As T = Nothing
            Dim _communicationObject As ICommunicationObject = Nothing
            Try

                _client = Me._client.CreateChannel()

                _communicationObject = DirectCast(_client, ICommunicationObject)

                Dim _retVal As TResult = operation.Invoke(_client)

                ' The result is read before Close, so the returned value does not depend on the
                ' channel still being open.
                _communicationObject.Close()

                Return _retVal

            Catch ex As CommunicationException

                If _communicationObject IsNot Nothing Then _communicationObject.Abort()

                Throw

            End Try

        End Function
#End Region

    End Class

End Namespace
