' Keeps a WCF duplex callback subscription alive in the background and gives the caller one
' IDisposable to end it. Create schedules the first TrySubscribe on the thread pool and returns a
' SerialDisposable that holds the current step: a pending attempt or the teardown of a live
' subscription. TrySubscribe opens a channel and runs the subscribe action. On a communication or
' timeout error it schedules itself again after a minute, while a later fault on the channel
' schedules an immediate retry. Disposing the returned object cancels a pending attempt, or runs
' unsubscribe and closes the channel and factory.
Imports System.Reactive.Concurrency
Imports System.ServiceModel
Imports System.Diagnostics
Imports ZenroRo.WellaVan.Transfer.Core

Namespace ServiceClients

    Friend Module EventSourceFactory

        ''' <summary>
        ''' The sink is the callback object for the duplex channel. The subscribe action runs
        ''' against each newly created channel, and unsubscribe runs before that channel is closed.
        ''' </summary>
        Public Function Create(Of T As Class)(
                sink As Object,
                uri As String,
                subscribe As Action(Of T),
                unsubscribe As Action(Of T)) As IDisposable

            If sink Is Nothing Then
                Throw New ArgumentNullException("sink")
            End If
            If uri Is Nothing Then
                Throw New ArgumentNullException("uri")
            End If
            If subscribe Is Nothing Then
                Throw New ArgumentNullException("subscribe")
            End If
            If unsubscribe Is Nothing Then
                Throw New ArgumentNullException("unsubscribe")
            End If

            ' Assigning new content to a SerialDisposable disposes the old content, so each retry
            ' replaces the previous step. Once the SerialDisposable itself is disposed, any later
            ' assignment is disposed at once.
            Dim disposable As New System.Reactive.Disposables.SerialDisposable
            Dim subscriber As New Subscriber(Of T)(subscribe, unsubscribe, disposable)
            ' The scheduling state is the factory creator, which TrySubscribe calls to build a
            ' fresh DuplexChannelFactory when needed. The scheduled item owns the disposable that
            ' TrySubscribe returns, so disposing the serial disposable reaches it.
            disposable.Disposable = Scheduler.ThreadPool.Schedule(
                Function() New DuplexChannelFactory(Of T)(sink,
                                                          Serialization.WcfBindingHelper.CreateDefaultBinding,
                                                          Serialization.WcfBindingHelper.CreateEndpoint(New Uri(uri))),
                Function(sc, cf) subscriber.TrySubscribe(sc, AddressOf cf.Invoke))
            Return disposable
        End Function

        Private NotInheritable Class Subscriber(Of T As Class)
            Private ReadOnly _subscribe As Action(Of T)
            Private ReadOnly _unsubscribe As Action(Of T)
            Private ReadOnly _disposable As System.Reactive.Disposables.SerialDisposable
            ''' <summary>
            ''' Refreshed on each attempt so that every trace message reports the endpoint in use.
            ''' </summary>
            Private _traceUri As Uri
            ''' <summary>
            ''' Reused across attempts as long as it remains usable.
            ''' </summary>
            Private _factory As DuplexChannelFactory(Of T)

            Private Const TraceCategory As String = "Event Source"
            Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Client.Event")

            'Reschedule failed subscriptions every minute
            Private Shared ReadOnly SubscribeRetryTime As TimeSpan = TimeSpan.FromMinutes(1)

            Public Sub New(subscribe As Action(Of T),
                           unsubscribe As Action(Of T),
                           disposable As System.Reactive.Disposables.SerialDisposable)
                _subscribe = subscribe
                _unsubscribe = unsubscribe
                _disposable = disposable
            End Sub

            Public Function TrySubscribe(scheduler As IScheduler,
                                         creator As Func(Of DuplexChannelFactory(Of T))) As IDisposable

                If _factory Is Nothing Then
                    _factory = creator.Invoke
                End If

                ' Teardown closes or aborts the factory, and both leave it Closed. After a
                ' fault-triggered retry, this branch therefore builds a new factory.
                If _factory.State = CommunicationState.Closed OrElse _factory.State = CommunicationState.Faulted Then
                    _factory.AbortOrClose
                    _factory = creator.Invoke
                End If

                Dim channel As T = Nothing
                _traceUri = _factory.Endpoint.Address.Uri
                Try
                    TraceWithUri(TraceEventType.Verbose, 0, "Attempting subscription to {0}.")
                    channel = _factory.CreateChannel
                    _subscribe.Invoke(channel)
                    ' Setting Empty first disposes the current subscription's teardown, which
                    ' aborts the faulted channel and ends the factory. Only then is the next
                    ' attempt scheduled, with no delay; the one-minute wait applies only when an
                    ' attempt itself fails.
                    AddHandler DirectCast(channel, ICommunicationObject).Faulted, Sub(sender, e)
                                                                                 ' After the caller has disposed, the fault is only
                                                                                 ' traced and no reconnection starts.
                                                                                 If _disposable.IsDisposed Then
                                                                                     TraceWithUri(TraceEventType.Error, 0, "Fault detected in subscription to {0} after unsubscription.")
                                                                                     Exit Sub
                                                                                 End If
                                                                                 TraceWithUri(TraceEventType.Error, 0, "Fault detected in subscription to {0}, attempting reconnection.")
                                                                                 _disposable.Disposable = System.Reactive.Disposables.Disposable.Empty
                                                                                 _disposable.Disposable = scheduler.Schedule(creator, AddressOf TrySubscribe)
                                                                             End Sub
                    TraceWithUri(TraceEventType.Start, 0, "Subscription to {0} succeeded.")

                    ' A faulted channel is aborted because Close would throw on it. Otherwise
                    ' unsubscribe runs on the still-open channel before Close, and any
                    ' CommunicationException or TimeoutException falls back to Abort.
                    Return System.Reactive.Disposables.Disposable.Create(
                        Sub()
                            TraceWithUri(TraceEventType.Verbose, 0, "Ending subscription to {0}.")
                            Dim comm = DirectCast(channel, ICommunicationObject)
                            ' A channel that is already Closed matches neither branch, so a second
                            ' teardown leaves the channel alone.
                            If comm.State = CommunicationState.Faulted Then
                                TraceWithUri(TraceEventType.Warning, 0, "Subscription to {0} faulted, aborting.")
                                comm.Abort()
                            ElseIf comm.State <> CommunicationState.Closed Then
                                Try
                                    _unsubscribe.Invoke(channel)
                                    comm.Close()
                                    TraceWithUri(TraceEventType.Stop, 0, "Unsubscription from {0} succeeded, closing.")
                                Catch ex As Exception When TypeOf ex Is CommunicationException OrElse TypeOf ex Is TimeoutException
                                    TraceWithUri(TraceEventType.Warning, 0, "Unsubscription from {0} failed, aborting.")
                                    comm.Abort()
                                End Try
                            End If
                            ' The factory ends together with the subscription, so each successful
                            ' attempt is followed by one factory shutdown. A factory that is
                            ' already Closed needs no further step.
                            If _factory.State = CommunicationState.Faulted Then
                                TraceWithUri(TraceEventType.Warning, 0, "Channel factory for {0} faulted, aborting.")
                                _factory.Abort()
                            ElseIf _factory.State = CommunicationState.Closed Then
                                Exit Sub
                            Else
                                Try
                                    _factory.Close()
                                    TraceWithUri(TraceEventType.Verbose, 0, "Channel factory for {0} closed.")
                                Catch ex As Exception When TypeOf ex Is CommunicationException OrElse TypeOf ex Is TimeoutException
                                    TraceWithUri(TraceEventType.Verbose, 0, "Channel factory for {0} close failed, aborting.")
                                    _factory.Abort()
                                End Try
                            End If
                        End Sub)
                Catch ex As Exception When TypeOf ex Is CommunicationException OrElse TypeOf ex Is TimeoutException
                    ' Only CommunicationException and TimeoutException lead to a retry; other
                    ' exceptions are not caught here.
                    TraceWithUri(TraceEventType.Verbose, 0, "Subscription to {0} failed, rescheduling.")
                    ' channel is Nothing when CreateChannel itself failed. A channel that was created
                    ' is aborted, not closed.
                    If channel IsNot Nothing Then
                        Dim comm = DirectCast(channel, ICommunicationObject)
                        comm.Abort()
                    End If
                    ' The returned disposable becomes the content held by the scheduled item.
                    ' Disposing the serial disposable during the one-minute wait therefore cancels
                    ' the retry.
                    Return scheduler.Schedule(creator, SubscribeRetryTime, AddressOf TrySubscribe)
                End Try
            End Function

            ''' <summary>
            ''' Fills the message's {0} placeholder with the endpoint recorded by the latest
            ''' attempt.
            ''' </summary>
            Private Sub TraceWithUri(eventType As TraceEventType, id As Integer, format As String)
                _trace.TraceEvent(eventType, id, format, _traceUri)
            End Sub
        End Class
    End Module

End Namespace
