' Helpers that treat a progress-reporting operation as one Rx stream of Either values, where each
' item is either a progress update or a result. Create builds such a stream from a callback that
' drives an IProgressObserver, or from separate progress and result sources. Every delegate-based
' Subscribe overload ends in the observer overload, which sends each Either to OnProgress or
' OnResult. The Select, Do and Where operators apply the Rx operator to the Either stream and wrap
' the output in ProgressAlias, so callers keep the IProgressObservable type.
Imports System.Reactive
Imports System.Reactive.Linq
Imports System.Reactive.Disposables

Public Module ProgressObservable

    ''' <summary>
    ''' Builds the stream lazily. Each subscription runs subscribe with a ProgressObserver that
    ''' wraps the Rx observer, so calls to OnProgress and OnResult become InProgress and Result
    ''' items on one sequence. The IDisposable that subscribe returns is what Rx disposes on
    ''' unsubscribe.
    ''' </summary>
    Public Function Create(Of TProgress, TResult)(subscribe As Func(Of IProgressObserver(Of TProgress, TResult), IDisposable)) As IProgressObservable(Of TProgress, TResult)
        If subscribe Is Nothing Then Throw New ArgumentNullException("subscribe")
        Return New ProgressAlias(Of TProgress, TResult)(
            Observable.Create(Of Either(Of TProgress, TResult))(Function(obs As IObserver(Of Either(Of TProgress, TResult))) subscribe(New ProgressObserver(Of TProgress, TResult)(obs)))
        )
    End Function

    Public Function Create(Of TProgress, TResult)(progress As IObservable(Of TProgress), result As IObservable(Of TResult)) As IProgressObservable(Of TProgress, TResult)
        ' A missing source counts as one that completes with no values. A missing result source
        ' therefore completes the combined stream as soon as it is subscribed.
        If progress Is Nothing Then
            progress = Observable.Empty(Of TProgress)()
        End If
        If result Is Nothing Then
            result = Observable.Empty(Of TResult)()
        End If
        ' Only the result source forwards OnCompleted, so the combined stream ends when the result
        ' source completes. Values the progress source sends after that are ignored by the
        ' Observable.Create wrapper.
        Return Create(Of TProgress, TResult)(
            Function(pobs As IProgressObserver(Of TProgress, TResult))
                ' Holds both subscriptions, so disposing the stream detaches from both sources.
                ' Example: progress sends 10 and 50, then result sends R and completes; the
                ' subscriber sees InProgress(10), InProgress(50), Result(R), then completion.
                Dim disposable = New CompositeDisposable(2)
                ' Progress completion goes to an empty handler, so it does not end the stream. An
                ' error from either source does end it.
                disposable.Add(progress.Subscribe(AddressOf pobs.OnProgress, AddressOf pobs.OnError,
                    Sub()
                    End Sub))
                ' The result source is subscribed second, so values that a synchronous progress
                ' source sends during its own subscription arrive before any result.
                disposable.Add(result.Subscribe(AddressOf pobs.OnResult, AddressOf pobs.OnError, AddressOf pobs.OnCompleted))
                Return disposable
            End Function
        )
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function Subscribe(Of TProgress, TResult)(source As IProgressObservable(Of TProgress, TResult), observer As IProgressObserver(Of TProgress, TResult)) As IDisposable
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If observer Is Nothing Then Throw New ArgumentNullException("observer")
        ' Unpacks each Either: the progress case goes to OnProgress and the result case goes to
        ' OnResult. Error and completion pass straight through.
        Return source.Subscribe(
            Sub(v As Either(Of TProgress, TResult))
                v.Switch(AddressOf observer.OnProgress, AddressOf observer.OnResult)
            End Sub, AddressOf observer.OnError, AddressOf observer.OnCompleted
        )
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function Subscribe(Of TProgress, TResult)(source As IProgressObservable(Of TProgress, TResult), onProgress As Action(Of TProgress)) As IDisposable
        ' Fills the missing callbacks with defaults: results and completion are ignored, and an
        ' error is rethrown from inside the error callback instead of being handled.
        Return Subscribe(Of TProgress, TResult)(source, onProgress,
            Sub(r As TResult)
            End Sub,
            Sub(ex As Exception)
                Throw ex
            End Sub,
            Sub()
            End Sub)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function Subscribe(Of TProgress, TResult)(source As IProgressObservable(Of TProgress, TResult), onResult As Action(Of TResult)) As IDisposable
        ' Uses the same defaults as the progress-only overload, but here progress values are
        ' ignored instead of results.
        Return Subscribe(Of TProgress, TResult)(source,
            Sub(p As TProgress)
            End Sub,
            onResult,
            Sub(ex As Exception)
                Throw ex
            End Sub,
            Sub()
            End Sub)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function Subscribe(Of TProgress, TResult)(source As IProgressObservable(Of TProgress, TResult), onProgress As Action(Of TProgress), onResult As Action(Of TResult)) As IDisposable
        ' Completion is ignored and errors are rethrown from the error callback.
        Return Subscribe(Of TProgress, TResult)(source, onProgress, onResult,
            Sub(ex As Exception)
                Throw ex
            End Sub,
            Sub()
            End Sub)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function Subscribe(Of TProgress, TResult)(source As IProgressObservable(Of TProgress, TResult), onProgress As Action(Of TProgress), onResult As Action(Of TResult), onError As Action(Of Exception)) As IDisposable
        ' Only completion gets a default, which is a no-op.
        Return Subscribe(Of TProgress, TResult)(source, onProgress, onResult, onError,
            Sub()
            End Sub)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function Subscribe(Of TProgress, TResult)(source As IProgressObservable(Of TProgress, TResult), onProgress As Action(Of TProgress), onResult As Action(Of TResult), onCompleted As Action) As IDisposable
        ' Errors get the rethrowing default, and the caller's completion action is kept.
        Return Subscribe(Of TProgress, TResult)(source, onProgress, onResult,
            Sub(ex As Exception)
                Throw ex
            End Sub,
            onCompleted)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function Subscribe(Of TProgress, TResult)(source As IProgressObservable(Of TProgress, TResult), onProgress As Action(Of TProgress), onResult As Action(Of TResult), onError As Action(Of Exception), onCompleted As Action) As IDisposable
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If onProgress Is Nothing Then Throw New ArgumentNullException("onProgress")
        If onResult Is Nothing Then Throw New ArgumentNullException("onResult")
        If onError Is Nothing Then Throw New ArgumentNullException("onError")
        If onCompleted Is Nothing Then Throw New ArgumentNullException("onCompleted")
        ' All the other delegate-based overloads end here. All four delegates must be non-null,
        ' and the observer overload does the Either dispatch.
        Return Subscribe(Of TProgress, TResult)(source, New AnonymousProgressObserver(Of TProgress, TResult)(onProgress, onResult, onError, onCompleted))
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function AsProgress(Of TProgress, TResult)(source As IObservable(Of Either(Of TProgress, TResult))) As IProgressObservable(Of TProgress, TResult)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        ' Wraps an existing Either stream without transforming it; subscriptions go straight to
        ' source.
        Return New ProgressAlias(Of TProgress, TResult)(source)
    End Function

    Public Function [Empty](Of TProgress, TResult)() As IProgressObservable(Of TProgress, TResult)
        ' Completes at once with neither a progress value nor a result.
        Return New ProgressAlias(Of TProgress, TResult)(Observable.Empty(Of Either(Of TProgress, TResult))())
    End Function

    Public Function [Throw](Of TProgress, TResult)(exception As Exception) As IProgressObservable(Of TProgress, TResult)
        ' The progress source fails on subscription and the result source never sends, so a
        ' subscriber sees only OnError with exception.
        Return Create(Of TProgress, TResult)(Observable.Throw(Of TProgress)(exception), Observable.Never(Of TResult)())
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function SelectProgress(Of TProgress, TResult, T)(source As IProgressObservable(Of TProgress, TResult), selector As Func(Of TProgress, T)) As IProgressObservable(Of T, TResult)
        ' Only progress values pass through selector; results are rewrapped unchanged under the
        ' new progress type. Example: with p => p * 100, InProgress(0.5) becomes InProgress(50),
        ' and Result(r) stays Result(r).
        Return AsProgress(Of T, TResult)(Observable.Select(Of Either(Of TProgress, TResult), Either(Of T, TResult))(
            source, Function(e As Either(Of TProgress, TResult)) e.Switch(Of Either(Of T, TResult))(Function(p) Either(Of T, TResult).InProgress(selector(p)), Function(r) Either(Of T, TResult).Result(r))
        ))
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function [DoProgress](Of TProgress, TResult)(source As IProgressObservable(Of TProgress, TResult), progressAction As Action(Of TProgress)) As IProgressObservable(Of TProgress, TResult)
        ' The result action is a no-op, so only progress items trigger the side effect.
        Return [Do](Of TProgress, TResult)(source, progressAction,
            Sub(r As TResult)
            End Sub)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function [DoResult](Of TProgress, TResult)(source As IProgressObservable(Of TProgress, TResult), resultAction As Action(Of TResult)) As IProgressObservable(Of TProgress, TResult)
        ' The progress action is a no-op, so only result items trigger the side effect.
        Return [Do](Of TProgress, TResult)(source,
            Sub(p As TProgress)
            End Sub,
            resultAction)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function [Do](Of TProgress, TResult)(source As IProgressObservable(Of TProgress, TResult), progressAction As Action(Of TProgress), resultAction As Action(Of TResult)) As IProgressObservable(Of TProgress, TResult)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If progressAction Is Nothing Then Throw New ArgumentNullException("progressAction")
        If resultAction Is Nothing Then Throw New ArgumentNullException("resultAction")
        ' Observable.Do runs the action that matches each item's case, then passes the item on
        ' unchanged. Errors and completion are not observed here.
        Return New ProgressAlias(Of TProgress, TResult)(Observable.Do(Of Either(Of TProgress, TResult))(
            source, Sub(e As Either(Of TProgress, TResult))
                        e.Switch(progressAction, resultAction)
                    End Sub
        ))
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function WhereProgressOrAnyResult(Of TProgress, TResult)(source As IProgressObservable(Of TProgress, TResult), progressPredicate As Func(Of TProgress, Boolean)) As IProgressObservable(Of TProgress, TResult)
        ' Keeps every result and filters only progress values.
        Return Where(Of TProgress, TResult)(source, progressPredicate, Function(r As TResult) True)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function WhereResultOrAnyProgress(Of TProgress, TResult)(source As IProgressObservable(Of TProgress, TResult), resultPredicate As Func(Of TResult, Boolean)) As IProgressObservable(Of TProgress, TResult)
        ' Keeps every progress value and filters only results.
        Return Where(Of TProgress, TResult)(source, Function(p As TProgress) True, resultPredicate)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function Where(Of TProgress, TResult)(source As IProgressObservable(Of TProgress, TResult), progressPredicate As Func(Of TProgress, Boolean), resultPredicate As Func(Of TResult, Boolean)) As IProgressObservable(Of TProgress, TResult)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If progressPredicate Is Nothing Then Throw New ArgumentNullException("progressPredicate")
        If resultPredicate Is Nothing Then Throw New ArgumentNullException("resultPredicate")
        ' Switch picks the predicate for the item's case. Example: with progressPredicate p => p
        ' Mod 10 = 0, InProgress(20) passes and InProgress(25) is dropped, while results are
        ' tested by resultPredicate.
        Return New ProgressAlias(Of TProgress, TResult)(Observable.Where(Of Either(Of TProgress, TResult))(source, Function(v As Either(Of TProgress, TResult)) v.Switch(Of Boolean)(progressPredicate, resultPredicate)))
    End Function

    ''' <summary>
    ''' Gives a plain Either stream the IProgressObservable type. It adds no behavior and forwards
    ''' every subscription to the wrapped source.
    ''' </summary>
    Private NotInheritable Class ProgressAlias(Of TProgress, TResult)
        Implements IProgressObservable(Of TProgress, TResult)

        Private ReadOnly _wrapped As IObservable(Of Either(Of TProgress, TResult))

        Public Sub New(wrapped As IObservable(Of Either(Of TProgress, TResult)))
            _wrapped = wrapped
        End Sub

        Public Function Subscribe(observer As IObserver(Of Either(Of TProgress, TResult))) As IDisposable Implements IObservable(Of Either(Of TProgress, TResult)).Subscribe
            Return _wrapped.Subscribe(observer)
        End Function
    End Class
End Module
