Imports System.Collections.Generic
Imports System.Linq
Imports System.Reactive.Disposables
Imports System.Reactive.Subjects
Imports System.Reactive.Linq
Imports System.Reactive.Concurrency
Imports System.Reactive


''' <summary>
''' Extension helpers over IObservable(Of T). Every method checks its arguments when it is called,
''' not when the result is subscribed.
''' </summary>
Module ObservableExtensions

    ''' <summary>
    ''' Concatenates the result from values after the end of an observable sequence.
    ''' </summary>
    ''' <typeparam name="T">The type of the elements the Observable contains.</typeparam>
    ''' <param name="source">The Observable to which the values are concatenated.</param>
    ''' <param name="values">The values which are concatenated after <paramref name="source"/>.</param>
    ''' <returns>The observable Sequence.</returns>
    <System.Runtime.CompilerServices.Extension> Public Function EndWith(Of T)(source As IObservable(Of T), values As Func(Of IEnumerable(Of T))) As IObservable(Of T)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If values Is Nothing Then Throw New ArgumentNullException("values")
        ' Defer postpones calling values until the source completes, and calls it again for each
        ' subscription. If the source errors, values is never called.
        Return source.Concat(Observable.Defer(Function() values().ToObservable()))
    End Function

    ''' <summary>
    ''' If every element in the source complies with a given predicate append some constant values.
    ''' </summary>
    ''' <typeparam name="T">The type of elements in Observable</typeparam>
    ''' <param name="source">Observable sequence to process</param>
    ''' <param name="predicate">If all elements evaluate as true then postfix values will be added after the Observable</param>
    ''' <param name="values">Values to postfix</param>
    ''' <returns>The Observable containing all the original elements as well as the postfix values (if predicate is validated, otherwise Observable will contain original elements only).</returns>
    <System.Runtime.CompilerServices.Extension> Public Function EndWithIfAll(Of T)(source As IObservable(Of T), predicate As Func(Of T, Boolean), ParamArray values As T()) As IObservable(Of T)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If predicate Is Nothing Then Throw New ArgumentNullException("predicate")
        If values Is Nothing Then Throw New ArgumentNullException("values")
        Return Observable.Create(Of T)(Function(observer)
                                           ' This flag is created inside Create, so each
                                           ' subscription tracks its own elements. A source that
                                           ' completes empty leaves it True, and the values are
                                           ' still appended.
                                           Dim isValid = True
                                           Return source.Subscribe(Sub(value)
                                                                       If Not predicate(value) Then isValid = False
                                                                       observer.OnNext(value)
                                                                   End Sub, AddressOf observer.OnError, Sub()
                                                                                                            ' The values are sent before OnCompleted and only on
                                                                                                            ' normal completion. An error skips them. An empty
                                                                                                            ' values array yields only the completion.
                                                                                                            If (isValid) Then
                                                                                                                For Each v In values : observer.OnNext(v) : Next
                                                                                                            End If
                                                                                                            observer.OnCompleted()
                                                                                                        End Sub)
                                       End Function)
    End Function

    ''' <summary>
    ''' Invokes the given callback when the source completes, if at least one notification was published.
    ''' </summary>
    ''' <typeparam name="T">The type of elements in Observable</typeparam>
    ''' <param name="source">The Observable to process.</param>
    ''' <param name="onComplete">Method to be invoked (with no parameters) when source completes.</param>
    ''' <returns>The source Observable sequence.</returns>
    <System.Runtime.CompilerServices.Extension> Public Function OnCompleteIfAny(Of T)(source As IObservable(Of T), onComplete As Action) As IObservable(Of T)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If onComplete Is Nothing Then Throw New ArgumentNullException("onComplete")
        Return Observable.Create(Of T)(Function(obs)
                                           ' The flag is set by the first value, not by
                                           ' completion, so onComplete runs only if something
                                           ' arrived. Neither an empty source nor an error invokes
                                           ' it.
                                           Dim anyReceived = False
                                           Return source.Subscribe(Sub(v)
                                                                       anyReceived = True
                                                                       obs.OnNext(v)
                                                                   End Sub, AddressOf obs.OnError, Sub()
                                                                                                       If anyReceived Then
                                                                                                           ' This runs synchronously before observers see
                                                                                                           ' OnCompleted.
                                                                                                           onComplete()
                                                                                                       End If
                                                                                                       obs.OnCompleted()
                                                                                                   End Sub)
                                       End Function)
    End Function

    ''' <summary>
    ''' Retries an Observable when a predicate is valid, for a specific number of maximum times.
    ''' </summary>
    ''' <typeparam name="T">The type of elements in Observable.</typeparam>
    ''' <param name="source">The Observable to process.</param>
    ''' <param name="predicate">The predicate to determine if a resubscribtion should be performed.</param>
    ''' <param name="retryCount">Maximum number of times this Observable can be resubscribed.</param>
    ''' <param name="retryCountSelector">Method transforming the value from source Observable sequence using the try number (starting at 0).</param>
    ''' <param name="beforeResubscribe">Action to perform before resubscribing.</param>
    ''' <returns></returns>
    <System.Runtime.CompilerServices.Extension> Public Function RetryIf(Of T)(source As IObservable(Of T), predicate As Func(Of Boolean), retryCount As Integer, retryCountSelector As Func(Of T, Integer, T), beforeResubscribe As Action) As IObservable(Of T)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If predicate Is Nothing Then Throw New ArgumentNullException("predicate")
        If retryCount < 0 Then Throw New ArgumentException("Retry count cannot be negative.", "retryCount")
        If retryCountSelector Is Nothing Then Throw New ArgumentNullException("retryCountSelector")
        If beforeResubscribe Is Nothing Then Throw New ArgumentNullException("beforeResubscribe")
        ' With zero retries the source is returned as is, so retryCountSelector and
        ' beforeResubscribe are never called.
        If retryCount = 0 Then Return source
        Return Observable.Create(Of T)(Function(obs)
                                           Dim resubscribeTrigger As New Subject(Of Boolean)()
                                           ' Only completion feeds the trigger. An error from the
                                           ' source goes through Switch to the observer and is
                                           ' never retried.
                                           Dim triggeringSource = source.Do(Sub(v)
                                                                            End Sub, Sub() resubscribeTrigger.OnNext(predicate()))
                                           ' The first attempt counts too, so there are retryCount
                                           ' + 1 subscriptions in total. For example, retryCount 3
                                           ' gives tries 0 to 3. A False from predicate ends the
                                           ' outer sequence, and Switch then completes when the
                                           ' current attempt finishes. After the last try, Take
                                           ' has already completed, so that attempt's completion
                                           ' ends the result whatever predicate returns.
                                           Dim retryCounter = resubscribeTrigger.TakeWhile(Function(shouldRetry) shouldRetry).Take(retryCount + 1).Select(Function(shouldRetry, tryNumber)
                                                                                                                                                              ' This also runs before the first subscription, with
                                                                                                                                                              ' tryNumber 0, and not only before resubscriptions.
                                                                                                                                                              beforeResubscribe()
                                                                                                                                                              ' Switch drops the previous attempt when the next
                                                                                                                                                              ' one starts, so its completion never reaches the
                                                                                                                                                              ' observer.
                                                                                                                                                              Return triggeringSource.Select(Function(item) retryCountSelector(item, tryNumber))
                                                                                                                                                          End Function).Switch().Subscribe(obs)
                                           ' Starts try 0. This must follow the Subscribe above,
                                           ' because the Subject does not replay values to later
                                           ' subscribers.
                                           resubscribeTrigger.OnNext(True)
                                           ' Disposing stops the current attempt and the trigger
                                           ' Subject.
                                           Return New CompositeDisposable({retryCounter, resubscribeTrigger})
                                       End Function)

    End Function

    ''' <summary>
    ''' Retries an Observable when a predicate is valid, for a maximum number of times,
    ''' until the first value for which the predicate is valid has been produces by the source.
    ''' </summary>
    ''' <typeparam name="T">The type of elements in Observable.</typeparam>
    ''' <param name="source">The Observable to process.</param>
    ''' <param name="predicate">The predicate which determines if value should be retried.</param>
    ''' <param name="retryCount">Maximum number of times this Observable can be resubscribed.</param>
    ''' <param name="retryCountSelector">Method transforming the value from source Observable sequence using the try number (starting at 0).</param>
    ''' <returns></returns>
    <System.Runtime.CompilerServices.Extension> Public Function RetryIfAny(Of T)(source As IObservable(Of T), predicate As Func(Of T, Boolean), retryCount As Integer, retryCountSelector As Func(Of T, Integer, T)) As IObservable(Of T)
        Return source.RetryIfAny(predicate, retryCount, retryCountSelector, Sub()
                                                                            End Sub)
    End Function

    ''' <summary>
    ''' Retries an Observable when a predicate is valid, for a maximum number of times,
    ''' until the first value for which the predicate is valid has been produces by the source.
    ''' </summary>
    ''' <typeparam name="T">The type of elements in the Observable.</typeparam>
    ''' <param name="source">The Observable to process.</param>
    ''' <param name="predicate">The predicate which determines if value should be retried.</param>
    ''' <param name="retryCount">Maximum number of times this Observable can be resubscribed.</param>
    ''' <param name="retryCountSelector">Method transforming the value from source Observable sequence using the try number (starting at 0).</param>
    ''' <param name="beforeResubscribe">Action to perform before resubscribing.</param>
    ''' <returns></returns>
    <System.Runtime.CompilerServices.Extension> Public Function RetryIfAny(Of T)(source As IObservable(Of T), predicate As Func(Of T, Boolean), retryCount As Integer, retryCountSelector As Func(Of T, Integer, T), beforeResubscribe As Action) As IObservable(Of T)
        ' An attempt that produced at least one value matching predicate is resubscribed. An
        ' attempt with no match ends the sequence.
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If predicate Is Nothing Then Throw New ArgumentNullException("predicate")
        If retryCount < 0 Then Throw New ArgumentException("Retry count cannot be negative.", "retryCount")
        If retryCountSelector Is Nothing Then Throw New ArgumentNullException("retryCountSelector")
        If beforeResubscribe Is Nothing Then Throw New ArgumentNullException("beforeResubscribe")
        If retryCount = 0 Then Return source
        Return Observable.Defer(Function()
            Dim isFound As Boolean = False
            ' Do sits before RetryIf, so predicate sees the raw source values before
            ' retryCountSelector transforms them.
            Return source.Do(Sub(v)
                                 If predicate(v) Then
                                     isFound = True
                                 End If
                             End Sub).RetryIf(Function() isFound, retryCount, retryCountSelector, Sub()
                                                                                                      ' The flag is cleared before every attempt,
                                                                                                      ' including the first, so each attempt is judged
                                                                                                      ' only on its own values.
                                                                                                      isFound = False
                                                                                                      beforeResubscribe()
                                                                                                  End Sub)
        End Function)
    End Function

    ''' <summary>
    ''' Ignore repetitions of items in the observable sequence that occur during a given period.
    ''' </summary>
    ''' <typeparam name="T">The type of element in the Observable sequence.</typeparam>
    ''' <param name="source">The source Observable sequence.</param>
    ''' <param name="duration">The duration during which repetitions must be ignored.</param>
    ''' <returns>The Observable sequence.</returns>
    <System.Runtime.CompilerServices.Extension> Public Function IgnoreRepetition(Of T)(source As IObservable(Of T), duration As TimeSpan) As IObservable(Of T)
        Return source.IgnoreRepetition(duration, EqualityComparer(Of T).[Default])
    End Function

    ''' <summary>
    ''' Ignore repetitions of items in the observable sequence that occur during a given period.
    ''' </summary>
    ''' <typeparam name="T">The type of element in the Observable sequence.</typeparam>
    ''' <param name="source">The source Observable sequence.</param>
    ''' <param name="duration">The duration during which repetitions must be ignored.</param>
    ''' <param name="comparer">The EquaiiltyComparer used to determine if two elements are the same.</param>
    ''' <returns>The Observable sequence.</returns>
    <System.Runtime.CompilerServices.Extension> Public Function IgnoreRepetition(Of T)(source As IObservable(Of T), duration As TimeSpan, comparer As IEqualityComparer(Of T)) As IObservable(Of T)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        ' A negative duration is treated as zero. The removal is then scheduled immediately, so
        ' repeats are suppressed only until the thread pool runs it.
        If duration < TimeSpan.Zero Then duration = TimeSpan.Zero
        If comparer Is Nothing Then Throw New ArgumentNullException("comparer")

        Return New IgnoreRepetitionObservable(Of T)(source, duration, comparer)

    End Function


    <System.Runtime.CompilerServices.Extension> Public Function LongTimer(dueTime As DateTime) As IObservable(Of Long)
        ' Uses the thread pool scheduler.
        Return dueTime.LongTimer(Scheduler.ThreadPool)
    End Function
    <System.Runtime.CompilerServices.Extension> Public Function LongTimer(dueTime As DateTime, scheduler As IScheduler) As IObservable(Of Long)
        'If more than 7 days, do not create a timer but a recursive scheduling...
        If (dueTime - DateTime.Now).TotalDays > 7 Then
            Return Observable.Create(Of Long)(Function(obs)
                                                  ' The due time travels as the state t. When the hop
                                                  ' fires, LongTimer is called again with the
                                                  ' scheduler it received.
                                                  Return scheduler.Schedule(dueTime, DateTime.Now.AddDays(7), Function(s, t)
                                                                                                                  Return LongTimer(t, s).Subscribe(obs)
                                                                                                              End Function)
                                              End Function)
        Else
            ' Observable.Timer emits a single 0 and completes. A due time already past fires as
            ' soon as possible.
            Return Observable.Timer(dueTime, scheduler)
        End If
    End Function
    ''' <summary>
    ''' Suppresses a value while an equal value, by the given comparer, was let through less than
    ''' the duration ago. The table of recent values is held per instance, so concurrent
    ''' subscriptions share it. Values must not be Nothing, because Dictionary keys cannot be.
    ''' </summary>
    Private Class IgnoreRepetitionObservable(Of T)
        Implements IObservable(Of T)
        Private ReadOnly _wrapped As IObservable(Of T)
        Private ReadOnly _duration As TimeSpan
        Private ReadOnly _recentValues As Dictionary(Of T, IDisposable)
        Private ReadOnly _recentLock As New Object()

        Public Sub New(source As IObservable(Of T), duration As TimeSpan, comparer As IEqualityComparer(Of T))
            _duration = duration
            _recentValues = New Dictionary(Of T, IDisposable)(comparer)
            ' Publish with a selector gives each subscriber its own subscription to the source.
            ' That subscription is connected only after the WrapSource pipeline has been
            ' subscribed.
            _wrapped = source.Publish(AddressOf WrapSource)
        End Sub

        Private Function WrapSource(source As IObservable(Of T)) As IObservable(Of T)
            Return Observable.Create(Of T)(Function(obs)
                                               Dim disposer = source.Subscribe(Sub(v)
                                                                                   If AcceptOnNext(v) Then obs.OnNext(v)
                                                                               End Sub, AddressOf obs.OnError, AddressOf obs.OnCompleted)
                                               ' Disposal also cancels pending removals and empties
                                               ' the table, so a later subscription does not
                                               ' inherit suppressed values.
                                               Return New CompositeDisposable({disposer, Disposable.Create(AddressOf ClearRecent)})
                                           End Function)
        End Function

        Private Function AcceptOnNext(value As T) As Boolean
            ' The lookup and the insert happen under one lock, so a removal running on the thread
            ' pool cannot interleave between them. Because the lookup comes first, Add never sees
            ' a duplicate key.
            SyncLock _recentLock
                If _recentValues.ContainsKey(value) Then Return False
                ' This is the recursive Schedule overload. RemoveValue never calls its self
                ' callback, so each removal runs once. The returned handle is stored so that
                ' ClearRecent can cancel it.
                _recentValues.Add(value, Scheduler.Schedule(Scheduler.ThreadPool, value, _duration, AddressOf RemoveValue))
            End SyncLock
            Return True
        End Function

        Private Sub RemoveValue(value As T, self As Action(Of T, TimeSpan))
            SyncLock _recentLock
                ' A removal that fires after ClearRecent finds no key. Dictionary.Remove then just
                ' returns False.
                _recentValues.Remove(value)
            End SyncLock
        End Sub

        Private Sub ClearRecent()
            SyncLock _recentLock
                For Each d In _recentValues.Values
                    d.Dispose()
                Next
                _recentValues.Clear()
            End SyncLock
        End Sub

        Public Function Subscribe(observer As IObserver(Of T)) As IDisposable Implements IObservable(Of T).Subscribe
            Return _wrapped.Subscribe(observer)
        End Function
    End Class


End Module
