''' <summary>
''' Adapts an Rx observer of Either values into an IProgressObserver. OnProgress and OnResult wrap
''' their value as the InProgress or Result case and send it through the wrapped observer's single
''' OnNext, while OnError and OnCompleted pass straight through. ProgressObservable.Create hands one
''' of these to the caller's subscribe callback.
''' </summary>
Public Class ProgressObserver(Of TProgress, TResult)
    Implements IProgressObserver(Of TProgress, TResult)

    Private ReadOnly _wrapped As IObserver(Of Either(Of TProgress, TResult))

    Public Sub New(wrapped As IObserver(Of Either(Of TProgress, TResult)))
        If wrapped Is Nothing Then Throw New ArgumentNullException("wrapped")
        _wrapped = wrapped
    End Sub

    Public Sub OnProgress(value As TProgress) Implements IProgressObserver(Of TProgress, TResult).OnProgress
        _wrapped.OnNext(Either(Of TProgress, TResult).InProgress(value))
    End Sub

    Public Sub OnResult(value As TResult) Implements IProgressObserver(Of TProgress, TResult).OnResult
        _wrapped.OnNext(Either(Of TProgress, TResult).Result(value))
    End Sub

    Public Sub OnCompleted() Implements IProgressObserver(Of TProgress, TResult).OnCompleted
        _wrapped.OnCompleted()
    End Sub

    Public Sub OnError([error] As Exception) Implements IProgressObserver(Of TProgress, TResult).OnError
        _wrapped.OnError([error])
    End Sub

    Private Sub OnNext(value As Either(Of TProgress, TResult))
        _wrapped.OnNext(value)
    End Sub
End Class
