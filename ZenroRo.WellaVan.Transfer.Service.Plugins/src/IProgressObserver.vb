''' <summary>
''' Observer that receives TProgress values, TResult values, an error and a completion callback.
''' </summary>
Public Interface IProgressObserver(Of TProgress, TResult)
    Sub OnProgress(value As TProgress)
    Sub OnResult(value As TResult)
    Sub OnError([error] As Exception)
    Sub OnCompleted()
End Interface
