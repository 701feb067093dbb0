Imports System.Reactive
Imports System.Threading

Friend NotInheritable Class AnonymousHandlingObserver(Of T)
    Implements IHandlingObserver(Of T)
    Private ReadOnly _onNext As Func(Of T, Boolean)
    Private ReadOnly _onError As Action(Of Exception)
    Private ReadOnly _onCompleted As Action
    ''' <summary>
    ''' Holds 0 while running and 1 once stopped. It is an Integer because Interlocked.Exchange has
    ''' no Boolean overload.
    ''' </summary>
    Private _isStopped As Integer

    Public Sub New(onNext As Func(Of T, Boolean), onError As Action(Of Exception), onCompleted As Action)
        If onNext Is Nothing Then
            Throw New ArgumentNullException("onNext")
        End If
        If onError Is Nothing Then
            Throw New ArgumentNullException("onError")
        End If
        If onCompleted Is Nothing Then
            Throw New ArgumentNullException("onCompleted")
        End If

        _onNext = onNext
        _onError = onError
        _onCompleted = onCompleted
    End Sub

    ''' <summary>
    ''' Notifies the observer that the provider has finished sending push-based notifications.
    ''' </summary>
    Public Sub OnCompleted() Implements IHandlingObserver(Of T).OnCompleted
        ' Exchange lets only the first of OnCompleted and OnError run its handler, even when they
        ' are called concurrently. Later calls are ignored.
        If Interlocked.Exchange(_isStopped, 1) = 1 Then Return
        Me._onCompleted()
    End Sub

    ''' <summary>
    ''' Notifies the observer that the provider encountered an exception.
    ''' </summary>
    ''' <param name="error">A Exception object.</param>
    Public Sub OnError(ByVal [error] As Exception) Implements IHandlingObserver(Of T).OnError
        If Interlocked.Exchange(_isStopped, 1) = 1 Then Return
        _onError([error])
    End Sub

    ''' <summary>
    ''' Provides the observer with new data.
    ''' </summary>
    ''' <param name="value">The current notification information.</param>
    ''' <returns>The result of the handler, or False once the observer has stopped.</returns>
    Public Function OnNext(ByVal value As T) As Boolean Implements IHandlingObserver(Of T).OnNext
        ' Plain read. After a stop, values are refused with False and the handler is not called.
        If _isStopped = 1 Then Return False
        Return _onNext(value)
    End Function
End Class
