Imports ZenroRo.Reactive
Imports System.Reactive
Imports System.Threading
Imports System.Runtime.CompilerServices

Namespace Global.ZenroRo.Extensions
Public Module TaskExtensions
    ' NowOrThen: ASYNC VERSION OF a IF b EXISTS, THEN a ELSE c
    ''' <summary>
    ''' Just like writng 'a if b exists, otherwise c'.
    ''' </summary>
    ''' <param name="maybeFirst">Runs first if it is not null.</param>
    ''' <param name="second">the generator of the later item. Continues after 'maybeFirst', or is called at once if it is null.</param>
    Public Function NowOrThen(Of T1, T2)(maybeFirst As Task(Of T1), second As Func(Of T1, Task(Of T2))) As Task(Of T2)
        If second Is Nothing Then
            Throw New ArgumentNullException("second")
        End If

        If maybeFirst Is Nothing Then
            ' With no first task, second gets Nothing (the default of T1, for example 0 for
            ' Integer) and runs at once on the calling thread. A throw from it escapes directly
            ' instead of faulting a task.
            Return second(Nothing)
        Else
            Return maybeFirst.Then(second)
        End If
    End Function

    ''' <summary>
    ''' Just like writng 'a if b exists, otherwise c'.
    ''' </summary>
    ''' <param name="maybeFirst">Runs first if it is not null.</param>
    ''' <param name="second">the generator of the later item. Continues after 'maybeFirst', or is called at once if it is null.</param>
    Public Function NowOrThen(Of T)(maybeFirst As Task(Of T), second As Func(Of T, Task)) As Task
        If second Is Nothing Then
            Throw New ArgumentNullException("second")
        End If

        If maybeFirst Is Nothing Then
            ' With no first task, second gets Nothing (the default of T) at once on the calling
            ' thread, so its exceptions escape directly.
            Return second(Nothing)
        Else
            Return maybeFirst.Then(second)
        End If
    End Function

    ''' <summary>
    ''' Just like writng 'a if b exists, otherwise c'.
    ''' </summary>
    ''' <param name="maybeFirst">Runs first if it is not null.</param>
    ''' <param name="second">the generator of the later item. Continues after 'maybeFirst', or is called at once if it is null.</param>
    Public Function NowOrThen(Of T)(maybeFirst As Task, second As Func(Of Task(Of T))) As Task(Of T)
        If second Is Nothing Then
            Throw New ArgumentNullException("second")
        End If

        If maybeFirst Is Nothing Then
            ' second runs at once on the calling thread, so a throw escapes directly instead of
            ' faulting a task.
            Return second()
        Else
            Return maybeFirst.Then(second)
        End If
    End Function

    ''' <summary>
    ''' Just like writng 'a if b exists, otherwise c'.
    ''' </summary>
    ''' <param name="maybeFirst">Runs first if it is not null.</param>
    ''' <param name="second">the generator of the later item. Continues after 'maybeFirst', or is called at once if it is null.</param>
    Public Function NowOrThen(maybeFirst As Task, second As Func(Of Task)) As Task
        If second Is Nothing Then
            Throw New ArgumentNullException("second")
        End If

        If maybeFirst Is Nothing Then
            ' second runs at once on the calling thread, so a throw escapes directly instead of
            ' faulting a task.
            Return second()
        Else
            Return maybeFirst.Then(second)
        End If
    End Function

    ' Then: ASYNC SEQUENCING (and variants)
    ''' <summary>
    ''' Atomatically chains two tasks created with async/await or ContinueWith. Treats the Task like a Promise.
    ''' </summary>
    ''' <param name="first">The first 'promise'.</param>
    ''' <param name="second">Fires as soon as the first task completes.</param>
    ''' <returns>A task that completes when the second task completes.</returns>
    <Extension()>
    Public Function [Then](Of T1, T2)(first As Task(Of T1), second As Func(Of T1, Task(Of T2))) As Task(Of T2)
        If second Is Nothing Then
            Throw New ArgumentNullException("second")
        End If

        Return first.ThenInternal(
                    Function(f) second(CType(f, Task(Of T1)).Result),
                    Function(s) CType(s, Task(Of T2)).Result).Task()
    End Function

    ''' <summary>
    ''' Atomatically chains two tasks created with async/await or ContinueWith. Treats the Task like a Promise.
    ''' </summary>
    ''' <param name="first">The first 'promise'.</param>
    ''' <param name="second">Fires as soon as the first task completes.</param>
    ''' <returns>A task that completes when the second task completes.</returns>
    <Extension()>
    Public Function [Then](Of T)(first As Task(Of T), second As Func(Of T, Task)) As Task
        If second Is Nothing Then
            Throw New ArgumentNullException("second")
        End If

        ' The follow-up's completion is reported as Unit.Default, so the returned Task is a
        ' Task(Of Unit) typed as Task.
        Return first.ThenInternal(
                    Function(f) second(CType(f, Task(Of T)).Result),
                    Function(s) Unit.Default).Task()
    End Function

    ''' <summary>
    ''' Atomatically chains two tasks created with async/await or ContinueWith. Treats the Task like a Promise.
    ''' </summary>
    ''' <typeparam name="T">The result type of the second task.</typeparam>
    ''' <param name="first">The first 'promise'.</param>
    ''' <param name="second">Fires as soon as the first task completes.</param>
    ''' <returns>A task that completes when the second task completes. That task returns the second task's value.</returns>
    <Extension()>
    Public Function [Then](Of T)(first As Task, second As Func(Of Task(Of T))) As Task(Of T)
        If second Is Nothing Then
            Throw New ArgumentNullException("second")
        End If

        Return first.ThenInternal(
                    Function(f) second(),
                    Function(s) CType(s, Task(Of T)).Result).Task()
    End Function

    ''' <summary>
    ''' Atomatically chains two tasks created with async/await or ContinueWith. Treats the Task like a Promise.
    ''' </summary>
    ''' <param name="first">The first 'promise'.</param>
    ''' <param name="second">Fires as soon as the first task completes.</param>
    ''' <returns>A task that completes when the second task completes.</returns>
    <Extension()>
    Public Function [Then](first As Task, second As Func(Of Task)) As Task
        If second Is Nothing Then
            Throw New ArgumentNullException("second")
        End If

        ' The follow-up's completion is reported as Unit.Default, so the returned Task is a
        ' Task(Of Unit) typed as Task.
        Return first.ThenInternal(Function(f) second(),
                                  Function(s) Unit.Default).Task()
    End Function


    ''' <summary>
    ''' Shared core of the Then overloads. second builds the follow-up task from the finished first
    ''' task, and secondResult extracts the value from the finished follow-up. It returns the
    ''' completion source, not its Task.
    ''' </summary>
    <Extension()>
    Private Function ThenInternal(Of T1 As Task, T2 As Task, TResult)(first As T1, _
                                                                      second As Func(Of Task, T2), _
                                                                      secondResult As Func(Of Task, TResult)) _
                                                                      As TaskCompletionSource(Of TResult)
        If first Is Nothing Then
            Throw New ArgumentNullException("first")
        End If

        If second Is Nothing Then
            Throw New ArgumentNullException("second")
        End If

        If secondResult Is Nothing Then
            Throw New ArgumentNullException("secondResult")
        End If

        Dim ret = New TaskCompletionSource(Of TResult)()

        ' ExecuteSynchronously asks for second to run on the thread that completes first, with no
        ' extra scheduling hop.
        first.ContinueWith(Sub(firstFin)
                               ' Only a first task that ran to completion reaches second. A fault
                               ' or cancellation is copied to ret, and second is never called.
                               If firstFin.CheckComplete(ret) Then
                                   Try
                                       Dim secondTask As T2
                                       secondTask = second(firstFin)

                                       ' If second returns Nothing, the chain ends as canceled,
                                       ' not faulted.
                                       If secondTask Is Nothing Then
                                           ret.SetCanceled()
                                       Else
                                           secondTask.ContinueWith(Sub(secFin)
                                                                  If secFin.CheckComplete(ret) Then
                                                                      ' Result is read only after CheckComplete saw
                                                                      ' success, so it neither blocks nor rethrows.
                                                                      ret.TrySetResult(secondResult(secFin))
                                                                  End If
                                                              End Sub)
                                       End If
                                   Catch ex As Exception
                                       ' A synchronous throw from second is placed in ret rather
                                       ' than left on the continuation. Without this, ret would
                                       ' never complete.
                                       ret.TrySetException(ex)
                                   End Try
                               End If
                           End Sub, TaskContinuationOptions.ExecuteSynchronously)

        Return ret
    End Function

    <Extension()>
    Private Function CheckComplete(Of T)(task As Task, tcs As TaskCompletionSource(Of T)) As Boolean
        If task.IsFaulted Then
            ' The whole AggregateException is stored as one inner exception, so waiters on the
            ' result see the original errors one level deeper than in the source task.
            tcs.TrySetException(task.Exception)
            Return False
        End If

        If task.IsCanceled Then
            tcs.TrySetCanceled()
            Return False
        End If

        Return True
    End Function

    ' Do: JS World
    ''' <summary>
    ''' Processes the result of a given task in a void fashion. Chain .ContinueWith() or .Then() onto this to do stuff in sequence.
    ''' </summary>
    ''' <param name="task">The given task.</param>
    ''' <param name="resultProcessor">The result processor. Throw exceptions here if you want.</param>
    ''' <returns>A task that does the same thing as the task returned by the given task, then afterwards processes the result.</returns>
    <Extension>
    Public Function [Do](Of T)(task As Task(Of T), resultProcessor As Action(Of T)) As Task(Of T)
        If task Is Nothing Then
            Throw New ArgumentNullException("task")
        End If

        If resultProcessor Is Nothing Then
            Throw New ArgumentNullException("resultProcessor")
        End If

        Dim taskComp As New TaskCompletionSource(Of T)

        task.ContinueWith(Sub(finished)
                              If finished.CheckComplete(taskComp) Then
                                  Try
                                      ' The processor runs before the result is published. If it
                                      ' throws, the returned task faults with that exception and
                                      ' the value is dropped.
                                      resultProcessor(finished.Result)
                                  Catch ex As Exception
                                      taskComp.TrySetException(ex)
                                      Return
                                  End Try

                                  ' The same value is passed on unchanged, so Do can sit inside a
                                  ' chain.
                                  taskComp.TrySetResult(finished.Result)
                              End If
                          End Sub, TaskContinuationOptions.ExecuteSynchronously)

        Return taskComp.Task
    End Function

    ' Select: FUNCTIONAL WORLD
    ''' <summary>
    ''' Applies a given function to the result of the given task, and returns the result of this projection.
    ''' </summary>
    ''' <typeparam name="T">The type returned by the given task.</typeparam>
    ''' <typeparam name="TResult">The type returned by the projection.</typeparam>
    ''' <param name="task">The given task.</param>
    ''' <param name="selector">The projection to apply to the result of the given task, if it is successful.</param>
    ''' <returns>A task that does the same thing as the given task, then afterwards executes the projection on the result.</returns>
    <Extension>
    Public Function [Select](Of T, TResult)(task As Task(Of T), selector As Func(Of T, TResult)) As Task(Of TResult)
        If task Is Nothing Then
            Throw New ArgumentNullException("task")
        End If

        If selector Is Nothing Then
            Throw New ArgumentNullException("selector")
        End If

        ' The identity exception selector passes the source's AggregateException on as the new
        ' fault.
        Return task.Select(selector, Function(ex) ex)
    End Function

    ''' <summary>
    ''' Applies a given function to the result of the given task, and returns the result of this projection. If the given task returns no result, it applies another function to return a new exception.
    ''' </summary>
    <Extension>
    Public Function [Select](Of T, TResult)(task As Task(Of T), _
                                            resultSelector As Func(Of T, TResult), _
                                            exceptionSelector As Func(Of AggregateException, Exception)) As Task(Of TResult)
        If task Is Nothing Then
            Throw New ArgumentNullException("task")
        End If

        If resultSelector Is Nothing Then
            Throw New ArgumentNullException("resultSelector")
        End If

        If exceptionSelector Is Nothing Then
            Throw New ArgumentNullException("exceptionSelector")
        End If

        Dim ret As New TaskCompletionSource(Of TResult)

        task.ContinueWith(Sub(finished)
                              ' task and finished are the same object here, so either one can be
                              ' checked.
                              Try
                                  If task.IsFaulted Then
                                      ' The selected exception replaces the AggregateException and
                                      ' becomes the result's only inner exception.
                                      ret.TrySetException(exceptionSelector(finished.Exception))
                                  ElseIf task.IsCanceled Then
                                      ret.TrySetCanceled()
                                  Else
                                      ret.TrySetResult(resultSelector(finished.Result))
                                  End If
                              Catch ex As Exception
                                  ' A throw from a selector, or a Nothing exception, faults ret
                                  ' so it always completes.
                                  ret.TrySetException(ex)
                              End Try
                          End Sub, TaskContinuationOptions.ExecuteSynchronously)

        Return ret.Task
    End Function


    ''' <summary>
    ''' Applies a given function to the exception of the given exception, returning a new exception created that way into the resulting task.
    ''' </summary>
    ''' <typeparam name="T">The value type returned by the task and resulting value. (unaffected)</typeparam>
    ''' <param name="task">The given task.</param>
    ''' <param name="selector">The selector to apply to the exception of the inner task.</param>
    ''' <returns>A task which returns with the value of the previous task normally, or applies the new selector upon failure and returns that as its exception.</returns>
    <Extension>
    Public Function SelectException(Of T)(task As Task(Of T), selector As Func(Of AggregateException, Exception)) As Task(Of T)
        If task Is Nothing Then
            Throw New ArgumentNullException("task")
        End If

        If selector Is Nothing Then
            Throw New ArgumentNullException("selector")
        End If

        ' Identity projection: a successful value passes through unchanged, and only a fault is
        ' mapped.
        Return task.Select(Function(r) r, selector)
    End Function


    ' SelectMany: So we cant be lazy. but it allows async/await in LINQ e.g IEnumerable.SelectMany(Function(x) SomeAsyncFunc(x))

    ''' <summary>
    ''' Executes both succesively, and then creates a value type based on both.
    ''' </summary>
    ''' <typeparam name="T1">The type of the first generated task.</typeparam>
    ''' <typeparam name="T2">The type of the second generated task.</typeparam>
    ''' <typeparam name="TResult">The overall type returned by the continuation.</typeparam>
    ''' <param name="task">The first generator of a task.</param>
    ''' <param name="taskSelector">The second generator for a task.</param>
    ''' <param name="resultSelector">The projection that generates a resulting value from the first and second generated results.</param>
    ''' <returns>Represents the success or failure of the projection.</returns>
    ''' <remarks>This exists so the Task module can work nicely LINQ notation. For example, Return Function(x) SomeTask.SelectMany(Function(y) SomeAsyncFunc(y), Function(a, b) (a + b) * 2))</remarks>
    <Extension>
    Public Function [SelectMany](Of T1, T2, TResult)(task As Task(Of T1),
                                                 taskSelector As Func(Of T1, Task(Of T2)),
                                                 resultSelector As Func(Of T1, T2, TResult)) As Task(Of TResult)

        ' task.Result is read only after Then has seen task succeed, so it neither blocks nor
        ' throws. Example: with results 2 and 3 and (a + b) * 2, the result is 10.
        Return task.Then(taskSelector) _
                   .Select(Function(r) resultSelector(task.Result, r))
    End Function


    ' Retry:
    ''' <summary>
    ''' Retries a task a given number of times, in a given delay, optionally adapting to conditions.
    ''' </summary>
    ''' <typeparam name="T">The result type of the returned tasks.</typeparam>
    ''' <param name="taskCreator">The function used to create a new task for each try. It is passed the number of the try.</param>
    ''' <param name="retryCount">The amount of times to retry the async operation.</param>
    ''' <param name="retryDelay">The delay, after a failure, before the next retry.</param>
    ''' <param name="shouldRetry">The condition that must be true to retry. A parameter is passed in with the number of tasks created.</param>
    ''' <returns>A task that returns the first success. Throws an error if the retryCount is reached, or returns the last result if shouldRetry returns false.</returns>
    <Extension>
    Public Function Retry(Of T)(taskCreator As Func(Of Integer, Task(Of T)),
                                retryCount As Integer,
                                retryDelay As TimeSpan,
                                shouldRetry As Func(Of Task(Of T), Integer, Boolean)) As Task(Of T)
        If taskCreator Is Nothing Then
            Throw New ArgumentNullException("taskCreator")
        End If

        If retryCount < 1 Then
            Throw New ArgumentOutOfRangeException("retryCount must be positive.")
        End If

        If shouldRetry Is Nothing Then
            Throw New ArgumentNullException("shouldRetry")
        End If

        ' Negative delays are clamped to zero because Delay rejects them.
        If retryDelay < TimeSpan.Zero Then
            retryDelay = TimeSpan.Zero
        End If

        Dim ret As New TaskCompletionSource(Of T)
        Dim tryNumber = 1 ' tryNumber comes into play if first try fails.

        ' Declared before it is assigned so the lambda can pass itself as the continuation of the
        ' next attempt.
        Dim retryAction As Action(Of Task(Of T)) = Nothing
        retryAction = Sub(finished)
                          ' shouldRetry sees every finished attempt, whether it succeeded or not.
                          ' It alone decides whether a success is accepted or a failure is
                          ' retried.
                          If shouldRetry(finished, tryNumber) Then
                              ' retryCount counts all attempts, the first included. With
                              ' retryCount 3, tries 1, 2 and 3 run. If shouldRetry is still True
                              ' after try 3, the task faults with "Retry limit reached".
                              If tryNumber = retryCount Then
                                  ret.TrySetException(New Exception("Retry limit reached"))
                              Else
                                  ' Incremented before the delayed taskCreator call reads it, so
                                  ' attempt n is created with n.
                                  tryNumber += 1
                                  ' Unwrap flattens the Task(Of Task(Of T)) from the delay
                                  ' continuation, so retryAction receives the attempt itself
                                  ' rather than its wrapper.
                                  Delay(retryDelay, Nothing).ContinueWith(Function(delayFinished) _
                                                                              (taskCreator(tryNumber))).Unwrap().ContinueWith(retryAction)
                              End If
                          Else
                              ' When shouldRetry declines, that attempt's outcome becomes the
                              ' result, whether it is a fault, a cancellation or a value.
                              If finished.IsFaulted Then
                                  ret.TrySetException(finished.Exception)
                              ElseIf finished.IsCanceled Then
                                  ret.TrySetCanceled()
                              Else
                                  ret.TrySetResult(finished.Result)
                              End If
                          End If

                      End Sub

        ' Init the first request by giving a try number of 1.
        taskCreator(tryNumber).ContinueWith(retryAction)

        ' Return the action part.
        Return ret.Task
    End Function

    ''' <summary>
    ''' Waits for a given amount of time, and does nothing (except free up the thread.)
    ''' <example>Delay(TimeSpan.FromMilliseconds(500), Nothing) waits 500ms and does nothing.</example>
    ''' </summary>
    ''' <param name="dueTime">The amount of time to wait.</param>
    ''' <param name="cancellationToken">The instance with the ability to cancel the wait.</param>
    <Extension>
    Public Function Delay(dueTime As TimeSpan, cancellationToken As CancellationToken) As Task
        ' Zero is allowed; the task then completes as soon as the timer fires.
        If dueTime < TimeSpan.Zero Then
            Throw New ArgumentOutOfRangeException("dueTime cannot be negative")
        End If

        Dim ret = New TaskCompletionSource(Of Unit)
        Dim registration As CancellationTokenRegistration

        ' Timer(callback) starts with no due time and passes the timer itself as state, which is
        ' why self can be cast back to Timer.
        Dim delayTimer = New Timer(Sub(self)
                                       registration.Dispose()
                                       DirectCast(self, Timer).Dispose()
                                       ' TrySetResult does nothing if cancellation has already
                                       ' completed the task.
                                       ret.TrySetResult(Unit.Default)
                                   End Sub)

        If cancellationToken.CanBeCanceled Then
            ' Cancellation disposes the timer and ends the task as canceled. The Try setters let
            ' whichever path comes first win.
            registration = cancellationToken.Register(Sub()
                                                          delayTimer.Dispose()
                                                          ret.TrySetCanceled()
                                                      End Sub)
        End If

        ' A period of -1 ms makes the timer fire once, after dueTime. The timer starts only here,
        ' after registration is assigned, so the callback disposes the registration set up above.
        delayTimer.Change(dueTime, TimeSpan.FromMilliseconds(-1))

        Return ret.Task
    End Function


    ' MONAD 101
    ''' <summary>
    ''' Creates a Task that is cancelled automatically.
    ''' <example>Public Function Test() As Task(Of Integer)
    ''' Return Canceled(Of Integer)()
    ''' End Function
    ''' </example>
    ''' </summary>
    ''' <typeparam name="T">The objective type of this Task. Can be anything.</typeparam>
    ''' <returns>A Cancelled task of the specifed type.</returns>
    Public Function Canceled(Of T)() As Task(Of T)
        ' The returned task is already complete; no thread or timer is involved.
        Dim ret = New TaskCompletionSource(Of T)
        ret.TrySetCanceled()
        Return ret.Task
    End Function

    ''' <summary>
    ''' Creates a Task with the specified exception built in.
    ''' <example>Public Function Test() As Task(OF Integer)
    ''' Return Faulted(Of Integer)(New Exception("Oh no!"))
    ''' End Function
    ''' </example>
    ''' </summary>
    ''' <typeparam name="T">The objective type of this Task. Can be anything.</typeparam>
    ''' <param name="error">The exception to create it with.</param>
    ''' <returns>A Faulted task with that exception immediately through Return.</returns>
    Public Function Faulted(Of T)([error] As Exception) As Task(Of T)
        Dim ret = New TaskCompletionSource(Of T)
        ' The task is faulted from the start. Waiting on it throws an AggregateException wrapping
        ' error.
        ret.TrySetException([error])
        Return ret.Task
    End Function

    ''' <summary>
    ''' Creates a task that contains the given value.
    ''' </summary>
    ''' <typeparam name="T">The type of the result.</typeparam>
    ''' <param name="value">The value to wrap.</param>
    ''' <returns>A completed task that holds the given value.</returns>
    Public Function [Return](Of T)(value As T) As Task(Of T)
        Dim ret = New TaskCompletionSource(Of T)
        ret.TrySetResult(value)

        Return ret.Task
    End Function

    ''' <summary>
    ''' Runs body for each item in turn, starting the next only when the previous task has ended
    ''' well. A fault or cancellation ends the whole run the same way.
    ''' </summary>
    <Extension>
    Public Async Function ForEachAsync(Of T)(source As IEnumerable(Of T), body As Func(Of T, Task), cancellationToken As CancellationToken) As Task
        For Each item In source
            cancellationToken.ThrowIfCancellationRequested()
            Await body(item)
        Next
    End Function
End Module
End Namespace
