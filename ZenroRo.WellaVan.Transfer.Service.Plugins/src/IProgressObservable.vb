''' <summary>
''' A stream of Either values: progress updates and results share one ordered sequence, ended by
''' one error or completion.
''' </summary>
Public Interface IProgressObservable(Of TProgress, TResult)
    Inherits IObservable(Of Either(Of TProgress, TResult))
End Interface
