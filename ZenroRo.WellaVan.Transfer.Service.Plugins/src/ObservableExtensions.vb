' Adds Rx helpers: a blocking subscribe that feeds an observer until the source ends or is
' cancelled, a heartbeat operator that repeats the latest value whenever the source stays quiet
' for a timeout, and a fallback that switches to a second sequence only when the first completes
' empty. AtLeastEvery and ConcatIfEmpty build their state inside Observable.Create, so each
' subscriber gets its own counter, timer and flag.
Imports System.Reactive.Concurrency
Imports System.Reactive.Linq
Imports System.Reactive.Subjects
Imports System.Reactive.Disposables
Imports System.Reactive
Imports System.Reactive.Threading.Tasks

<Runtime.CompilerServices.Extension()>
Public Module ObservableExtensions
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SubscribeAndWait(Of T)(source As IObservable(Of T),
                                     onNext As Action(Of T),
                                     cancel As System.Threading.CancellationToken)

        If source Is Nothing Then Throw New ArgumentNullException("source")
        If onNext Is Nothing Then Throw New ArgumentNullException("onNext")
        ' The wrapped observer has only an OnNext handler; the overload below does the blocking.
        source.SubscribeAndWait(Observer.Create(onNext), cancel)
    End Sub

    <Runtime.CompilerServices.Extension()>
    Public Sub SubscribeAndWait(Of T)(source As IObservable(Of T),
                                     observer As IObserver(Of T),
                                     cancel As System.Threading.CancellationToken)

        If source Is Nothing Then Throw New ArgumentNullException("source")
        If observer Is Nothing Then Throw New ArgumentNullException("observer")
        ' Do forwards each notification to the observer. StartWith prepends one default element
        ' after Do, so the observer never sees it, yet ToTask still has an element and does not
        ' fault when the source completes empty. Wait blocks until the source ends; a source error
        ' or cancellation surfaces as an AggregateException.
        source.
            Do(observer).
            StartWith(New T() {Nothing}).
            ToTask(cancel).
            Wait()
    End Sub

    ' These implementations were translated from the various AtLeastEvery methods from RxExt.
    <Runtime.CompilerServices.Extension()>
    Public Function AtLeastEvery(Of T)(source As IObservable(Of T),
                                                timeout As TimeSpan,
                                                defaultValue As T) As IObservable(Of T)

        If source Is Nothing Then Throw New ArgumentNullException("source")
        ' Timer ticks run on the thread pool when no scheduler is given.
        Return source.AtLeastEvery(timeout, defaultValue, Scheduler.ThreadPool)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function AtLeastEvery(Of T)(source As IObservable(Of T),
                                                timeout As TimeSpan,
                                                defaultValue As T,
                                                scheduler As IScheduler) As IObservable(Of T)

        If source Is Nothing Then Throw New ArgumentNullException("source")
        If scheduler Is Nothing Then Throw New ArgumentNullException("scheduler")

        Return Observable.Create(Function(observer As IObserver(Of T))
                                     ' Generation counter: each tick remembers the id it was
                                     ' scheduled under, and every source notification increments
                                     ' id, so older ticks see a mismatch and stop.
                                     Dim id As ULong = 0
                                     Dim gate = New Object
                                     Dim timer = New SerialDisposable
                                     ' Until the source emits, ticks repeat defaultValue; e.g.
                                     ' with a 1s timeout, a silent source yields defaultValue at
                                     ' 1s, 2s and 3s.
                                     Dim latest = defaultValue
                                     Dim timeoutAction As Action = Sub()
                                                                       Dim currentId As ULong = id

                                                                       ' Assigning to the SerialDisposable disposes the
                                                                       ' previous timer, and self.Invoke reschedules the
                                                                       ' same action each timeout while its generation is
                                                                       ' current. With a 1s timeout, when the source emits
                                                                       ' a at 0.3s, id goes from 0 to 1, a is forwarded,
                                                                       ' and the new timer repeats a at 1.3s and 2.3s.
                                                                       timer.Disposable = scheduler.Schedule(timeout, Sub(self As Action(Of TimeSpan))
                                                                                                                          Dim isCurrent As Boolean
                                                                                                                          SyncLock gate
                                                                                                                              ' The generation check and the read of latest share
                                                                                                                              ' the gate, so a tick cannot emit the value of a
                                                                                                                              ' generation that a source notification has just
                                                                                                                              ' replaced.
                                                                                                                              isCurrent = (currentId = id)
                                                                                                                              If isCurrent Then observer.OnNext(latest)
                                                                                                                          End SyncLock
                                                                                                                          If isCurrent Then
                                                                                                                              self.Invoke(timeout)
                                                                                                                          End If
                                                                                                                      End Sub)
                                                                   End Sub

                                     timeoutAction()

                                     Dim subscription = source.Subscribe(Sub(v)
                                                                             SyncLock gate
                                                                                 ' Incrementing before forwarding invalidates any
                                                                                 ' tick already scheduled under the old generation.
                                                                                 id = id + 1UL
                                                                                 latest = v
                                                                             End SyncLock

                                                                             observer.OnNext(v)
                                                                             ' Restarting the timer puts the next repeat a full
                                                                             ' timeout after v rather than on the old schedule.
                                                                             timeoutAction()
                                                                         End Sub,
                                                                         Sub(ex)
                                                                             SyncLock gate
                                                                                 ' Here and on completion, the bumped id makes any
                                                                                 ' pending tick stop without emitting, so nothing
                                                                                 ' follows the terminal notification.
                                                                                 id = id + 1UL
                                                                             End SyncLock

                                                                             observer.OnError(ex)
                                                                         End Sub,
                                                                         Sub()
                                                                             SyncLock gate
                                                                                 id = id + 1UL
                                                                             End SyncLock

                                                                             observer.OnCompleted()
                                                                         End Sub)
                                     ' Disposing the result cancels both the pending timer and the
                                     ' source subscription.
                                     Return New CompositeDisposable(timer, subscription)
                                 End Function)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function ConcatIfEmpty(Of T)(first As IObservable(Of T),
                                   second As IObservable(Of T)) As IObservable(Of T)
        If first Is Nothing Then Throw New ArgumentNullException("first")
        If second Is Nothing Then Throw New ArgumentNullException("second")

        ' Only concat with the second observable if the first completes without having
        ' sent any notifications.
        Return Observable.Create(Function(obs As IObserver(Of T))
                                     Dim hasValue = False
                                     ' serial holds the first subscription and is later swapped to
                                     ' the second, so the one returned disposable cancels
                                     ' whichever is active.
                                     Dim serial = New SerialDisposable()
                                     serial.Disposable =
                                         first.Subscribe(
                                             Sub(v)
                                                 hasValue = True
                                                 obs.OnNext(v)
                                             End Sub,
                                             AddressOf obs.OnError,
                                             Sub()
                                                 If hasValue Then
                                                     obs.OnCompleted()
                                                 Else
                                                     ' Don't subscribe to second if the downstream
                                                     ' subscriber has already disposed.
                                                     If Not serial.IsDisposed Then
                                                         Dim ssa As New SingleAssignmentDisposable
                                                         ' Installing the SingleAssignmentDisposable disposes
                                                         ' the first subscription. If serial is disposed
                                                         ' during second.Subscribe, the new subscription is
                                                         ' disposed at once. Example: an empty first followed
                                                         ' by a second that emits 1, 2 gives 1, 2; a first
                                                         ' that emits 5 and completes gives 5 and completion,
                                                         ' and second is never subscribed.
                                                         serial.Disposable = ssa
                                                         ssa.Disposable = second.Subscribe(obs)
                                                     End If
                                                 End If
                                             End Sub)
                                     Return serial
                                 End Function)
    End Function
End Module
