' Extension operators for Rx observables. They run cleanup or follow-up sequences once when a
' sequence terminates and route the two sides of an Either stream. They also group values into
' windows, bridge between observables and callback-style tasks, and block or await until an
' observable finishes. Most operators subscribe lazily through Observable.Create, so any
' per-subscription state is rebuilt for each observer. The ToObservable family is layered: the
' curried overloads reduce to the single-creator forms through the private StripFirst/StripFirst2
' and Compose helpers.
Imports ZenroRo.Reactive
Imports System.Threading
Imports System.Reactive.Subjects
Imports System.Reactive.Threading.Tasks
Imports System.Reactive.Disposables
Imports System.Reactive.Concurrency
Imports System.Reactive
Imports System.Reactive.Linq
Imports System.Runtime.CompilerServices

Namespace Global.ZenroRo.Extensions
''' <summary>
''' Every public member is an extension method. The private helpers at the bottom are only reached
''' through the public overloads.
''' </summary>
Public Module ObservableExtensions
  ''' <summary>
  ''' Runs terminationAction once per subscription, at whichever comes first: source error, source
  ''' completion, or disposal of the returned subscription. Values pass through unchanged.
  ''' </summary>
  <Extension()>
  Public Function BeforeTermination(Of T)(source As IObservable(Of T), terminationAction As Action) As IObservable(Of T)
    ' Check for null arguments
    If source Is Nothing Then Throw New ArgumentNullException("source")
    If terminationAction Is Nothing Then Throw New ArgumentNullException("terminationAction")

    Return Observable.Create(Function(obs As IObserver(Of T))
                               ' Ensure idempotency over the termination event
                               Dim terminated = 0

                               ' Interlocked.Exchange sets the flag to 1 and returns its previous
                               ' value. Only the first caller sees 0, so later paths skip the
                               ' action. For example, completion runs it, and the later Dispose
                               ' finds 1 and does nothing.
                               Dim termAction As Action =
                                 Sub()
                                   If Interlocked.Exchange(terminated, 1) <> 1 Then terminationAction()
                                 End Sub

                               ' Run the termination action on error/completion in the
                               ' source. If the termination action throws, the exception
                               ' is passed on to the observer instead.
                               Dim handle As IDisposable = source.Subscribe(AddressOf obs.OnNext,
                                 Sub(ex)
                                   ' If the action throws here, the observer gets that exception
                                   ' and the source error is dropped, so the observer never gets
                                   ' two OnError calls.
                                   Try
                                     termAction()
                                   Catch exc As Exception
                                     obs.OnError(exc)
                                     Return
                                   End Try
                                   obs.OnError(ex)
                                 End Sub,
                                 Sub()
                                   Try
                                     termAction()
                                   Catch exc As Exception
                                     obs.OnError(exc)
                                     Return
                                   End Try
                                   obs.OnCompleted()
                                 End Sub)

                               ' Dispose termination handle subscription along with
                               ' invoking of the termination action
                               Return Disposable.Create(Sub()
                                                          ' The source subscription is released before the
                                                          ' action runs. A source that never terminated still
                                                          ' gets the action exactly once on disposal.
                                                          handle.Dispose()
                                                          termAction()
                                                        End Sub)
                             End Function)
  End Function

  ''' <summary>
  ''' Appends the values of a second sequence, delivered synchronously, just before the source's
  ''' termination notice is passed on or when the subscription is disposed.
  ''' </summary>
  <Extension()>
  Public Function BeforeTermination(Of T)(source As IObservable(Of T), termination As IObservable(Of T)) As IObservable(Of T)
    ' Check for null arguments
    If source Is Nothing Then Throw New ArgumentNullException("source")
    If termination Is Nothing Then Throw New ArgumentNullException("termination")

    Return New BeforeTerminationObservable(Of T)(source, termination)
  End Function

  Private NotInheritable Class BeforeTerminationObservable(Of T)
    Implements IObservable(Of T)

    Private ReadOnly _source As IObservable(Of T)
    Private ReadOnly _termination As IObservable(Of T)

    Public Sub New(source As IObservable(Of T), termination As IObservable(Of T))
      _source = source
      _termination = termination
    End Sub

    Public Function Subscribe(observer As IObserver(Of T)) As IDisposable Implements IObservable(Of T).Subscribe
      ' Flag shared by both lambdas below. Whichever path sets it first to 1 owns the single run
      ' of _termination.
      Dim terminated = 0

      ' Continues the source with _termination, or with an empty sequence if the flag was already
      ' set. Defer postpones the flag check until the source actually ends.
      Dim termination =
                 _source.OnErrorResumeNext(Observable.Defer(Function()
                                                              If Interlocked.Exchange(terminated, 1) = 0 Then
                                                                Return _termination
                                                              Else
                                                                Return Observable.Empty(Of T)()
                                                              End If
                                                            End Function))

      ' Subscribes to _termination and blocks the calling thread until it ends, pushing each of
      ' its values to the observer. An error in _termination surfaces from the wait as an
      ' exception that the callers below catch.
      Dim termAction As Action =
           Sub()
             If Interlocked.Exchange(terminated, 1) <> 1 Then
               _termination.SubscribeAndWait(Sub(v) observer.OnNext(v), CancellationToken.None)
             End If
           End Sub

      ' The handle is created before subscribing so the disposal lambda below can close over it.
      ' SingleAssignmentDisposable allows its Disposable to be set only once.
      Dim handle As New SingleAssignmentDisposable()
      handle.Disposable = _source.Subscribe(AddressOf observer.OnNext,
                             Sub(ex)
                               ' The termination values reach the observer before it sees OnError.
                               ' If running _termination fails, that failure replaces the source
                               ' error.
                               Try
                                 termAction.Invoke()
                               Catch exc As Exception
                                 observer.OnError(exc)
                                 Return
                               End Try
                               observer.OnError(ex)
                             End Sub,
                             Sub()
                               Try
                                 termAction.Invoke()
                               Catch exc As Exception
                                 observer.OnError(exc)
                                 Return
                               End Try
                               observer.OnCompleted()
                             End Sub)

      ' Disposing also runs the termination sequence, so an observer can still receive values
      ' during Dispose if the source had not terminated yet.
      Return Disposable.Create(Sub()
                                 handle.Dispose()
                                 termAction.Invoke()
                               End Sub)
    End Function
  End Class

  ''' <summary>
  ''' Keeps only the left-hand values of an Either stream. The second Switch action ignores
  ''' right-hand values, and errors and completion are forwarded as they are.
  ''' </summary>
  <Extension()>
  Public Function Left(Of TLeft, TRight)(source As IObservable(Of Either(Of TLeft, TRight))) As IObservable(Of TLeft)
    ' Check for null arguments
    If source Is Nothing Then Throw New ArgumentNullException("source")

    Return Observable.Create(Function(obs As IObserver(Of TLeft))
                               Return source.Subscribe(Sub(e)
                                                         e.Switch(AddressOf obs.OnNext,
                                                                  Sub(r)
                                                                  End Sub)
                                                       End Sub,
                                                       AddressOf obs.OnError,
                                                       AddressOf obs.OnCompleted)
                             End Function)
  End Function

  ''' <summary>
  ''' Mirror of Left: the first Switch action swallows left-hand values and right-hand values go to
  ''' the observer.
  ''' </summary>
  <Extension()>
  Public Function Right(Of TLeft, TRight)(source As IObservable(Of Either(Of TLeft, TRight))) As IObservable(Of TRight)
    ' Check for null arguments
    If source Is Nothing Then Throw New ArgumentNullException("source")

    Return Observable.Create(Function(obs As IObserver(Of TRight))
                               Return source.Subscribe(Sub(e)
                                                         e.Switch(Sub(l)
                                                                  End Sub,
                                                                  AddressOf obs.OnNext)
                                                       End Sub,
                                                       AddressOf obs.OnError,
                                                       AddressOf obs.OnCompleted)
                             End Function)
  End Function

  <Extension()>
  Public Function Split(Of TLeft, TRight)(source As IObservable(Of Either(Of TLeft, TRight))) As Tuple(Of IObservable(Of TLeft), IObservable(Of TRight))
    ' Check for null arguments
    If source Is Nothing Then Throw New ArgumentNullException("source")

    ' Publish().RefCount() shares one source subscription between both returned streams. The
    ' source is subscribed when the first of them subscribes and released when both have
    ' unsubscribed. Without it, each side would subscribe to the source separately.
    Dim pub As IObservable(Of Either(Of TLeft, TRight)) = source.Publish().RefCount()
    Return Tuple.Create(pub.Left(), pub.Right())
  End Function

  ''' <summary>
  ''' List form where closing depends only on the newest value. Indexing Count - 1 is safe because
  ''' the accumulator has already appended that value before the check runs.
  ''' </summary>
  <Extension()>
  Public Function Packetize(Of T)(source As IObservable(Of T), isOpening As Func(Of T, Boolean), isClosing As Func(Of T, Boolean)) As IObservable(Of IList(Of T))
    Return source.Packetize(isOpening, AddressOf PacketizeListAccumulator(Of T), (Function(list As IList(Of T)) isClosing(list(list.Count - 1))))
  End Function

  <Extension()>
  Public Function Packetize(Of T)(source As IObservable(Of T), isOpening As Func(Of T, Boolean), isClosing As Func(Of IList(Of T), Boolean)) As IObservable(Of IList(Of T))
    Return source.Packetize(isOpening, AddressOf PacketizeListAccumulator(Of T), isClosing)
  End Function

  <Extension()>
  Public Function Packetize(Of TSource, TWindow)(source As IObservable(Of TSource), isOpening As Func(Of TSource, Boolean), accumulate As Func(Of TWindow, TSource, TWindow), isClosed As Func(Of TWindow, Boolean)) As IObservable(Of TWindow)
    ' Maps a boolean close test onto WindowState. This overload can only yield Closed or Opened,
    ' never Aborted.
    Return source.Packetize(isOpening, accumulate, Function(w As TWindow) If(isClosed(w), WindowState.Closed, WindowState.Opened))
  End Function

  <Extension()>
  Public Function Packetize(Of T)(source As IObservable(Of T), isOpening As Func(Of T, Boolean), stateSelector As Func(Of T, WindowState)) As IObservable(Of IList(Of T))
    ' stateSelector is checked here because the lambda below captures it and would only fail
    ' later, on the first value of an open window.
    If stateSelector Is Nothing Then Throw New ArgumentNullException("stateSelector")

    ' The selector sees only the last element, so a value mapped to Aborted drops the whole window
    ' being built.
    Return source.Packetize(isOpening, AddressOf PacketizeListAccumulator(Of T), Function(list As IList(Of T)) stateSelector(list(list.Count - 1)))
  End Function

  <Extension()>
  Public Function Packetize(Of T)(source As IObservable(Of T), isOpening As Func(Of T, Boolean), stateSelector As Func(Of T, WindowState), aborts As IObservable(Of Unit)) As IObservable(Of IList(Of T))
    ' Same last-element mapping as above, plus an external aborts stream that can reset a window
    ' at any time.
    If stateSelector Is Nothing Then Throw New ArgumentNullException("stateSelector")

    Return source.Packetize(isOpening, AddressOf PacketizeListAccumulator(Of T), Function(list) stateSelector(list(list.Count - 1)), aborts)
  End Function

  <Extension()>
  Public Function Packetize(Of T)(source As IObservable(Of T), isOpening As Func(Of T, Boolean), stateSelector As Func(Of IList(Of T), WindowState)) As IObservable(Of IList(Of T))
    Return source.Packetize(isOpening, AddressOf PacketizeListAccumulator(Of T), stateSelector)
  End Function

  <Extension()>
  Public Function Packetize(Of T)(source As IObservable(Of T), isOpening As Func(Of T, Boolean), stateSelector As Func(Of IList(Of T), WindowState), aborts As IObservable(Of Unit)) As IObservable(Of IList(Of T))
    Return source.Packetize(isOpening, AddressOf PacketizeListAccumulator(Of T), stateSelector, aborts)
  End Function

  ''' <summary>
  ''' Observable.Never never emits, so this overload behaves as if no external abort ever happens.
  ''' </summary>
  <Extension()>
  Public Function Packetize(Of TSource, TWindow)(source As IObservable(Of TSource), isOpening As Func(Of TSource, Boolean), accumulate As Func(Of TWindow, TSource, TWindow), stateSelector As Func(Of TWindow, WindowState)) As IObservable(Of TWindow)
    ' Call overload with no abort semantics
    Return source.Packetize(isOpening, accumulate, stateSelector, Observable.Never(Of Unit))
  End Function

  ''' <summary>
  ''' Core windowing operator that every other Packetize overload calls.
  ''' </summary>
  <Extension()>
  Public Function Packetize(Of TSource, TWindow)(source As IObservable(Of TSource), isOpening As Func(Of TSource, Boolean), accumulate As Func(Of TWindow, TSource, TWindow), stateSelector As Func(Of TWindow, WindowState), aborts As IObservable(Of Unit)) As IObservable(Of TWindow)
    If source Is Nothing Then Throw New ArgumentNullException("source")
    If isOpening Is Nothing Then Throw New ArgumentNullException("isOpening")
    If accumulate Is Nothing Then Throw New ArgumentException("accumulate")
    If stateSelector Is Nothing Then Throw New ArgumentNullException("stateSelector")
    If aborts Is Nothing Then Throw New ArgumentNullException("aborts")

    ' The accumulator and open flag are created per subscription and are written by both the
    ' aborts and the source subscriptions.
    Return Observable.Create(Function(obs As IObserver(Of TWindow))
                               Dim acc As TWindow = Nothing
                               Dim isOpen = False

                               ' Each aborts value throws away the current window without emitting
                               ' it. The next window then needs a new opening value.
                               Dim abortSubscription = aborts.Subscribe(Sub(v)
                                                             acc = Nothing
                                                             isOpen = False
                                                           End Sub)
                               Dim sourceSubscription = source.Subscribe(Sub(v)
                                                             ' While no window is open, values are dropped unless
                                                             ' isOpening accepts them. An opening value starts a
                                                             ' window but is not passed to stateSelector, so a
                                                             ' window always needs at least one more value before
                                                             ' it can close.
                                                             If Not isOpen Then
                                                               If isOpening(v) Then
                                                                 acc = accumulate(acc, v)
                                                                 isOpen = True
                                                               End If
                                                             Else
                                                               ' Worked example with isOpening(v) = v is "<" and
                                                               ' closing on ">": source a, <, b, >, c. The value a
                                                               ' is dropped. The < starts the list [<]. The b gives
                                                               ' [<, b] with state Opened. The > gives [<, b, >]
                                                               ' with state Closed, and that list is emitted. The c
                                                               ' is dropped.
                                                               acc = accumulate(acc, v)
                                                               Dim state = stateSelector(acc)
                                                               Dim isClosed = state = WindowState.Closed
                                                               Dim isAborted = state = WindowState.Aborted
                                                               If isClosed Then
                                                                 obs.OnNext(acc)
                                                                 ' Resetting acc to Nothing makes the accumulator
                                                                 ' start fresh. For the list accumulator this means a
                                                                 ' new List, so an emitted list is never appended to
                                                                 ' again.
                                                                 acc = Nothing
                                                                 isOpen = False
                                                               ElseIf isAborted Then
                                                                 acc = Nothing
                                                                 isOpen = False
                                                               End If
                                                             End If
                                                           End Sub,
                                                           AddressOf obs.OnError,
                                                             AddressOf obs.OnCompleted)

                               Return New CompositeDisposable(abortSubscription, sourceSubscription)
                             End Function)
  End Function

  ''' <summary>
  ''' Receives Nothing at the start of each window and allocates a new list. Later calls append in
  ''' place and return the same instance.
  ''' </summary>
  Private Function PacketizeListAccumulator(Of T)(list As IList(Of T), value As T) As IList(Of T)
    If list Is Nothing Then list = New List(Of T)()
    list.Add(value)
    Return list
  End Function

  ''' <summary>
  ''' Blocks the caller until source ends, invoking onNext for each value.
  ''' </summary>
  <Extension()>
  Public Sub SubscribeAndWait(Of T)(source As IObservable(Of T), onNext As Action(Of T), cancel As CancellationToken)
    ' Check for null arguments
    If source Is Nothing Then Throw New ArgumentNullException("source")
    If onNext Is Nothing Then Throw New ArgumentNullException("onNext")

    SubscribeAndWait(source, Observer.Create(onNext), cancel)
  End Sub

  <Extension()>
  Public Sub SubscribeAndWait(Of T)(source As IObservable(Of T), observer As IObserver(Of T), cancel As CancellationToken)
    ' Check for null arguments
    If source Is Nothing Then Throw New ArgumentNullException("source")
    If observer Is Nothing Then Throw New ArgumentNullException("observer")

    ' Subscribe to the observable and start with a default value that the observer
    ' doesn't see, so an empty sequence completes as well. Wait for completion/error
    ' to pop out.
    Dim tapped = source.Do(observer)
    ' ToTask produces the last value and faults on an empty sequence. Prepending one default
    ' element after the Do tap lets an empty source finish normally, and the observer never sees
    ' that element. A source error or a cancellation of the token makes Wait throw an
    ' AggregateException.
    Dim guarded = tapped.StartWith(New T() {Nothing})
    guarded.ToTask(cancel).Wait()
  End Sub

  ''' <summary>
  ''' Wraps a callback-reporting task factory as a cold observable. Each subscription calls creator
  ''' again and gets its own cancellation token.
  ''' </summary>
  <Extension()>
  Public Function ToObservable(Of TResult)(creator As Func(Of CancellationToken, Action(Of TResult), Task)) As IObservable(Of TResult)
    Return Observable.Create(Function(obs As IObserver(Of TResult))
                               ' Disposing the returned CancellationDisposable cancels this token,
                               ' so unsubscribing signals cancellation to the running work.
                               Dim cancel As New CancellationDisposable()
                               ' Values reported through the callback become OnNext calls. The
                               ' task itself only decides how the sequence terminates.
                               Call creator(cancel.Token, AddressOf obs.OnNext).ContinueWith(Sub(result)
                                                                                               If result.IsFaulted Then
                                                                                                 ' Flatten unwraps nested AggregateExceptions, and
                                                                                                 ' the first inner exception is reported. A canceled
                                                                                                 ' task is not faulted, so it ends with OnCompleted
                                                                                                 ' rather than an error.
                                                                                                 obs.OnError(result.Exception.Flatten().InnerException)
                                                                                               Else
                                                                                                 obs.OnCompleted()
                                                                                               End If
                                                                                             End Sub)
                               Return cancel
                             End Function)
  End Function

  <Extension> _
  Public Function ToObservable(Of T, TResult)(creator As Func(Of T, CancellationToken, Action(Of TResult), Task)) As Func(Of T, IObservable(Of TResult))
    ' StripFirst turns (T, token, callback) into T => (token, callback). Compose then applies
    ' ToObservable to the inner function, giving T => IObservable. The task is not started until
    ' something subscribes.
    Return creator.StripFirst().Compose(AddressOf ToObservable(Of TResult))
  End Function

  <Extension>
  Public Function ToObservable(Of T1, T2, TResult)(creator As Func(Of T1, T2, CancellationToken, Action(Of TResult), Task)) As Func(Of T1, T2, IObservable(Of TResult))
    ' Same shape as above for two leading arguments: StripFirst2 peels off T1 and T2 before
    ' composing.
    Return creator.StripFirst2().Compose(AddressOf ToObservable(Of TResult))
  End Function

  <Extension()>
  Public Function ToObservable(Of TResult)(creator As Func(Of Action(Of TResult), Task)) As IObservable(Of TResult)
    ' The token is still created and cancelled on dispose, but creator never receives it, so
    ' unsubscribing cannot stop this work.
    Return ToObservable(Of TResult)(Function(c As CancellationToken, a As Action(Of TResult)) creator(a))
  End Function

  <Extension>
  Public Function ToObservable(Of T, TResult)(creator As Func(Of T, Action(Of TResult), Task)) As Func(Of T, IObservable(Of TResult))
    Return creator.StripFirst().Compose(AddressOf ToObservable(Of TResult))
  End Function

  <Extension>
  Public Function ToObservable(Of T1, T2, TResult)(creator As Func(Of T1, T2, Action(Of TResult), Task)) As Func(Of T1, T2, IObservable(Of TResult))
    Return creator.StripFirst2().Compose(AddressOf ToObservable(Of TResult))
  End Function

  ''' <summary>
  ''' Progress reports become Left values, and the task's own result becomes a single final Right
  ''' value.
  ''' </summary>
  <Extension()>
  Public Function ToObservable(Of TProgress, TResult)(creator As Func(Of CancellationToken, Action(Of TProgress), Task(Of TResult))) As IObservable(Of Either(Of TProgress, TResult))
    Return Observable.Create(Of Either(Of TProgress, TResult))(Function(obs)
                                                                 Dim cancel As New CancellationDisposable()
                                                                 Call creator(cancel.Token, Sub(p) obs.OnNext(Either(Of TProgress, TResult).Left(p))).ContinueWith(Sub(result)
                                                                                                                                                                    If result.Status = TaskStatus.Faulted Then
                                                                                                                                                                      obs.OnError(result.Exception.Flatten().InnerException)
                                                                                                                                                                    Else
                                                                                                                                                                      ' The Right value is emitted only when the task ran
                                                                                                                                                                      ' to completion. For example, reports 10 and 50 then
                                                                                                                                                                      ' result 7 produce Left 10, Left 50, Right 7, then
                                                                                                                                                                      ' completion. A canceled task completes after its
                                                                                                                                                                      ' Left values with no Right.
                                                                                                                                                                      If result.Status = TaskStatus.RanToCompletion Then obs.OnNext(Either(Of TProgress, TResult).Right(result.Result))
                                                                                                                                                                      obs.OnCompleted()
                                                                                                                                                                    End If
                                                                                                                                                                  End Sub)
                                                                 Return cancel
                                                               End Function)
  End Function

  <Extension>
  Public Function ToObservable(Of T, TProgress, TResult)(creator As Func(Of T, CancellationToken, Action(Of TProgress), Task(Of TResult))) As Func(Of T, IObservable(Of Either(Of TProgress, TResult)))
    ' Curried variant: fixing T yields a function that builds a new progress/result observable for
    ' each call.
    Return creator.StripFirst().Compose(AddressOf ToObservable(Of TProgress, TResult))
  End Function

  <Extension>
  Public Function ToObservable(Of T1, T2, TProgress, TResult)(creator As Func(Of T1, T2, CancellationToken, Action(Of TProgress), Task(Of TResult))) As Func(Of T1, T2, IObservable(Of Either(Of TProgress, TResult)))
    Return creator.StripFirst2().Compose(AddressOf ToObservable(Of TProgress, TResult))
  End Function

  <Extension()>
  Public Function ToObservable(Of TProgress, TResult)(creator As Func(Of Action(Of TProgress), Task(Of TResult))) As IObservable(Of Either(Of TProgress, TResult))
    ' The wrapper discards the cancellation token, so disposal does not reach the task started by
    ' creator.
    Return ToObservable(Of TProgress, TResult)(Function(c As CancellationToken, a As Action(Of TProgress)) creator(a))
  End Function

  <Extension>
  Public Function ToObservable(Of T, TProgress, TResult)(creator As Func(Of T, Action(Of TProgress), Task(Of TResult))) As Func(Of T, IObservable(Of Either(Of TProgress, TResult)))
    Return creator.StripFirst().Compose(AddressOf ToObservable(Of TProgress, TResult))
  End Function

  <Extension>
  Public Function ToObservable(Of T1, T2, TProgress, TResult)(creator As Func(Of T1, T2, Action(Of TProgress), Task(Of TResult))) As Func(Of T1, T2, IObservable(Of Either(Of TProgress, TResult)))
    Return creator.StripFirst2().Compose(AddressOf ToObservable(Of TProgress, TResult))
  End Function

  ''' <summary>
  ''' Curries the first argument: original(a1, a2) becomes StripFirst(original)(a1)(a2).
  ''' </summary>
  <Extension>
  Private Function StripFirst(Of T1, T2, TResult)(original As Func(Of T1, T2, TResult)) As Func(Of T1, Func(Of T2, TResult))
    Return Function(a1) Function(a2) original(a1, a2)
  End Function

  <Extension>
  Private Function StripFirst(Of T1, T2, T3, TResult)(original As Func(Of T1, T2, T3, TResult)) As Func(Of T1, Func(Of T2, T3, TResult))
    Return Function(a1) Function(a2, a3) original(a1, a2, a3)
  End Function

  ''' <summary>
  ''' Curries the first two arguments: original(a1, a2, a3) becomes f(a1, a2)(a3).
  ''' </summary>
  <Extension>
  Private Function StripFirst2(Of T1, T2, T3, TResult)(original As Func(Of T1, T2, T3, TResult)) As Func(Of T1, T2, Func(Of T3, TResult))
    Return Function(a1, a2) Function(a3) original(a1, a2, a3)
  End Function

  <Extension>
  Private Function StripFirst2(Of T1, T2, T3, T4, TResult)(original As Func(Of T1, T2, T3, T4, TResult)) As Func(Of T1, T2, Func(Of T3, T4, TResult))
    Return Function(a1, a2) Function(a3, a4) original(a1, a2, a3, a4)
  End Function

  ''' <summary>
  ''' Function composition: the result of first feeds second, so Compose(f, g)(x) equals g(f(x)).
  ''' </summary>
  <Extension>
  Private Function Compose(Of T1, TIntermediate, TResult)(first As Func(Of T1, TIntermediate), second As Func(Of TIntermediate, TResult)) As Func(Of T1, TResult)
    Return Function(arg) second(first(arg))
  End Function

  <Extension>
  Private Function Compose(Of T1, T2, TIntermediate, TResult)(first As Func(Of T1, T2, TIntermediate), second As Func(Of TIntermediate, TResult)) As Func(Of T1, T2, TResult)
    Return Function(a1, a2) second(first(a1, a2))
  End Function

  ''' <summary>
  ''' Bridges an observable to an awaitable Task. Each value goes to progress, and the task ends
  ''' with the sequence's completion, error or cancellation.
  ''' </summary>
  <Extension()>
  Public Function ToTaskWithProgress(Of T)(source As IObservable(Of T), cancellationToken As CancellationToken, progress As Action(Of T)) As Task
    ' Check for null arguments
    If source Is Nothing Then Throw New ArgumentNullException("source")
    If progress Is Nothing Then Throw New ArgumentException("progress")

    ' Shared state
    Dim completionSource = New TaskCompletionSource(Of Unit)()
    ' SingleAssignmentDisposable lets the cancellation callback be registered before the
    ' subscription exists. If cancellation fires first, disposing it disposes the subscription as
    ' soon as it is assigned.
    Dim subscription = New SingleAssignmentDisposable()

    ' Handle cancellation
    If cancellationToken.CanBeCanceled Then
      ' An already cancelled token returns at once without ever subscribing to source.
      If cancellationToken.IsCancellationRequested Then
        Return TaskExtensions.Canceled(Of Unit)()
      End If
      ' Cancellation both stops the subscription and marks the task canceled. The Try* setters let
      ' whichever of cancel, error or completion happens first decide the outcome, and later ones
      ' are ignored.
      cancellationToken.Register(Sub()
                                   subscription.Dispose()
                                   completionSource.TrySetCanceled()
                                 End Sub)
    End If

    ' The fully qualified call selects the Rx Subscribe overload with onNext, onError and
    ' onCompleted delegates rather than an extension from this module.
    subscription.Disposable = System.ObservableExtensions.Subscribe(source, progress,
      Sub(ex)
        ' Termination
        completionSource.TrySetException(ex)
      End Sub,
      Sub()
        ' Termination
        completionSource.TrySetResult(Unit.Default)
      End Sub)

    ' The task completes with Unit.Default on success. The progress values are delivered only
    ' through the callback.
    Return completionSource.Task
  End Function

End Module
End Namespace
