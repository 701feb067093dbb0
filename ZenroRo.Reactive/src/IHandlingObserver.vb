''' <summary>
''' Defines an observer whose OnNext reports whether it handled a value, the observable that
''' connects and orders such observers first or last, and a three-state window status.
''' </summary>
Public Interface IHandlingObserver(Of In T)
    Function OnNext(value As T) As Boolean
    Sub OnError([error] As Exception)
    Sub OnCompleted()
End Interface

Public Interface IHandlableObservable(Of Out T)
    Function Connect() As IDisposable
    Function SubscribeFirst(observer As IHandlingObserver(Of T)) As IDisposable
    Function SubscribeLast(observer As IHandlingObserver(Of T)) As IDisposable
End Interface

Public Enum WindowState
    Opened = 0
    Closed = 1
    Aborted = 2
End Enum
