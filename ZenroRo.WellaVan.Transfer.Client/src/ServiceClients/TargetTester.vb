' Runs a remote test of one target and exposes its status updates as an observable. Each
' subscription to Test opens its own duplex event source, calling StartTest on connect and
' StopTest on teardown. TestStatusObserver relays the service's callbacks to the subscriber.
Imports System.ServiceModel
Imports System.Reactive.Linq
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services

Namespace ServiceClients
    Friend NotInheritable Class TargetTester

        Private ReadOnly _uri As String

        Public Sub New(ByVal uri As String)
            If uri Is Nothing Then
                Throw New ArgumentNullException("uri")
            ElseIf String.IsNullOrEmpty(uri) Then
                Throw New ArgumentException("Uri cannot be blank.", "uri")
            End If
            _uri = uri
        End Sub

        Public Function Test(ByVal target As Guid) As IObservable(Of TestStatusEventArgs)
            ' Nothing connects until Subscribe is called. After a channel fault, the event source
            ' reconnects and calls StartTest again for the same target.
            Return Observable.Create(Of TestStatusEventArgs)(Function(obs As IObserver(Of TestStatusEventArgs)) EventSourceFactory.Create(Of ITargetTest)(
                                     New TestStatusObserver(obs),
                                     _uri,
                                     Sub(t) t.StartTest(target),
                                     Sub(t) t.StopTest(target)))
        End Function

        Private NotInheritable Class TestStatusObserver
            Implements ITargetTestCallback

            Private ReadOnly _observer As IObserver(Of TestStatusEventArgs)

            Public Sub New(ByVal observer As IObserver(Of TestStatusEventArgs))
                _observer = observer
            End Sub

            ''' <summary>
            ''' Observable.Create disposes the subscription once OnCompleted or OnError reaches the
            ''' observer, and that ends the event source for this test.
            ''' </summary>
            Public Sub OnCompleted() Implements ITargetTestCallback.OnCompleted
                _observer.OnCompleted()
            End Sub

            Public Sub OnError(ByVal [error] As Exception) Implements ITargetTestCallback.OnError
                _observer.OnError([error])
            End Sub

            Public Sub StatusChanged(ByVal status As TestStatusEventArgs) Implements ITargetTestCallback.StatusChanged
                _observer.OnNext(status)
            End Sub
        End Class
    End Class
End Namespace
