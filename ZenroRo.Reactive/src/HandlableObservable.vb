' Multicasts one source to an ordered chain of handling observers, where each value travels from
' the head of the chain until some observer reports it as handled. Connect subscribes to the
' source once, and SubscribeFirst and SubscribeLast place observers at either end; the first error
' or completion is stored and replayed to observers arriving later. One lock serializes dispatch
' and list changes, and unsubscriptions made during dispatch are queued and applied once dispatch
' ends.
Imports System.Reactive.Disposables
Imports System.Threading

Friend NotInheritable Class HandlableObservable(Of T)
    Implements IHandlableObservable(Of T)

    Private ReadOnly _source As IObservable(Of T)

    Private ReadOnly _connectionLock As New Object()
    ''' <summary>
    ''' Not Nothing while connected; disposing the connection clears it so the next Connect
    ''' subscribes to the source again.
    ''' </summary>
    Private _connection As IDisposable

    Private _subscriberLock As New Object()
    Private _subscribers As New LinkedList(Of IHandlingObserver(Of T))()
    ''' <summary>
    ''' True while a dispatch loop holds the lock; because SyncLock is reentrant, an observer
    ''' disposing its subscription from inside its own callback gets past the lock and must defer
    ''' removal to _subToRemove.
    ''' </summary>
    Private _inSubLock As Boolean
    Private _subToRemove As New List(Of LinkedListNode(Of IHandlingObserver(Of T)))()

    ''' <summary>
    ''' An Integer so Interlocked.Exchange can flip it once from 0 to 1, letting only the first
    ''' terminal notification through.
    ''' </summary>
    Private _isStopped As Integer
    Private _error As Exception

#Region "Constructor"

    Public Sub New(source As IObservable(Of T))
        If source Is Nothing Then Throw New ArgumentNullException("source")

        _source = source
    End Sub

#End Region

#Region "IHandlableObservable Region"

    Public Function Connect() As IDisposable Implements IHandlableObservable(Of T).Connect
        SyncLock _connectionLock

            If _connection Is Nothing Then

                Dim subDispose = _source.Subscribe(AddressOf OnNext, AddressOf OnError, AddressOf OnCompleted)
                Dim connDispose = Disposable.Create(Sub() _connection = Nothing)

                _connection = New CompositeDisposable(subDispose, connDispose)

            End If

        End SyncLock

        ' Repeated calls while connected return the same disposable, so disposing any of them ends
        ' the shared connection.
        Return _connection
    End Function

    Public Function SubscribeFirst(observer As IHandlingObserver(Of T)) As IDisposable Implements IHandlableObservable(Of T).SubscribeFirst
        Return SubscribeInternal(observer, Function(o) _subscribers.AddFirst(o))
    End Function

    Public Function SubscribeLast(observer As IHandlingObserver(Of T)) As IDisposable Implements IHandlableObservable(Of T).SubscribeLast
        Return SubscribeInternal(observer, Function(o) _subscribers.AddLast(o))
    End Function

    Private Function SubscribeInternal(observer As IHandlingObserver(Of T), add As Func(Of IHandlingObserver(Of T), LinkedListNode(Of IHandlingObserver(Of T)))) As IDisposable
        If observer Is Nothing Then Throw New ArgumentNullException("observer")

        SyncLock _subscriberLock

            If _isStopped = 0 Then

                Dim node = add(observer)
                Return Disposable.Create(Sub()
                                             SyncLock _subscriberLock
                                                 If _inSubLock Then
                                                     _subToRemove.Add(node)
                                                 Else
                                                     _subscribers.Remove(node)
                                                 End If
                                             End SyncLock
                                         End Sub)
            Else

                ' An observer arriving after termination receives the stored outcome at once,
                ' inside the lock, and gets nothing to unsubscribe.
                If _error IsNot Nothing Then
                    observer.OnError(_error)
                Else
                    observer.OnCompleted()
                End If

                Return Disposable.Empty

            End If

        End SyncLock

    End Function

#End Region

#Region "IHandlingObserver Region"

    Private Sub OnNext(value As T)
        If _isStopped = 1 Then Return

        SyncLock _subscriberLock

            _inSubLock = True

            ' A copy is enumerated, so a subscriber may subscribe another from within its callback.
            For Each subscriber In _subscribers.ToArray()

                ' Returning True means handled: observers later in the chain do not see this
                ' value.
                If subscriber.OnNext(value) Then Exit For

            Next

            RemoveSubscribers()

            _inSubLock = False

        End SyncLock
    End Sub

    Private Sub OnError([error] As Exception)
        ' Only the first of OnError and OnCompleted proceeds; later terminal calls and, through
        ' the check in OnNext, later values are ignored.
        If Interlocked.Exchange(_isStopped, 1) = 1 Then Return

        _error = [error]

        SyncLock _subscriberLock

            _inSubLock = True

            For Each subscriber In _subscribers
                subscriber.OnError([error])
            Next

            RemoveSubscribers()

            _inSubLock = False

        End SyncLock
    End Sub

    Private Sub OnCompleted()
        If Interlocked.Exchange(_isStopped, 1) = 1 Then Return

        SyncLock _subscriberLock

            _inSubLock = True

            For Each subscriber In _subscribers
                subscriber.OnCompleted()
            Next

            RemoveSubscribers()

            _inSubLock = False

        End SyncLock
    End Sub

    Private Sub RemoveSubscribers()
        If _subToRemove.Count > 0 Then

            For Each node In _subToRemove
                _subscribers.Remove(node)
            Next

            _subToRemove.Clear()
        End If
    End Sub

#End Region

End Class
