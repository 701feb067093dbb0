' Runs calls against a WCF service contract T, each on a fresh channel. The constructor builds one
' ChannelFactory from a URI string. Each call to TryClientOperation creates a channel from that
' factory, passes it to the caller's delegate and then closes it. If a communication or timeout
' error is raised, the channel is aborted and the error is rethrown. Dispose passes the shared
' factory to AbortOrClose.
Imports System.ServiceModel
Imports ZenroRo.WellaVan.Transfer.Core.Serialization

Namespace Model

    Friend MustInherit Class ClientBase(Of T)
        Implements IDisposable

        Private _disposed As Boolean

        Private ReadOnly _factory As ChannelFactory(Of T)

#Region "Constructors"
        ''' <summary>
        ''' Nothing and empty URIs are rejected with different exceptions. A non-empty string that
        ''' is not an absolute URI is left for New Uri to reject.
        ''' </summary>
        Protected Sub New(uri As String)

            If uri Is Nothing Then Throw New ArgumentNullException("uri")
            If String.IsNullOrEmpty(uri) Then Throw New ArgumentException("Uri cannot be blank.", "uri")

            Me._factory = New ChannelFactory(Of T)(WcfBindingHelper.CreateDefaultBinding(), WcfBindingHelper.CreateEndpoint(New Uri(uri)))

        End Sub
#End Region


        Protected Overridable Sub Dispose(disposing As Boolean)

            If Not Me._disposed Then

                ' The flag is set only on the explicit Dispose path, so a second call to Dispose
                ' skips the factory.
                If disposing Then

                    Me._disposed = True
                    If Me._factory IsNot Nothing Then Me._factory.AbortOrClose()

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

            Dim channel As T = Nothing
            Dim communicationObject As ICommunicationObject = Nothing
            Try

                channel = Me._factory.CreateChannel()
                communicationObject = DirectCast(channel, ICommunicationObject)

                operation.Invoke(channel)

                communicationObject.Close()

            Catch ex As Exception When TypeOf ex Is CommunicationException OrElse TypeOf ex Is TimeoutException

                If communicationObject IsNot Nothing Then communicationObject.Abort()

                Throw

            End Try

        End Sub

        Protected Function TryClientOperation(Of TResult)(operation As Func(Of T, TResult)) As TResult

            If operation Is Nothing Then Throw New ArgumentNullException("operation")

            Dim channel As T = Nothing
            Dim communicationObject As ICommunicationObject = Nothing
            Try

                channel = Me._factory.CreateChannel()

                communicationObject = DirectCast(channel, ICommunicationObject)

                Dim result As TResult = operation.Invoke(channel)

                ' The result is captured before Close, so if closing fails the result is dropped
                ' and the abort path runs.
                communicationObject.Close()

                Return result

            Catch ex As Exception When TypeOf ex Is CommunicationException OrElse TypeOf ex Is TimeoutException

                If communicationObject IsNot Nothing Then communicationObject.Abort()

                Throw

            End Try

        End Function
#End Region

    End Class

End Namespace
