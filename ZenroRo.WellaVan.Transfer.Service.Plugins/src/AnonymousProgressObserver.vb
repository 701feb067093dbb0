Imports System.ComponentModel
Imports System.ComponentModel.Composition

''' <summary>
''' Adapts four delegates to IProgressObserver. They are not checked for null, so a missing delegate
''' fails only when its notification is delivered.
''' </summary>
Friend NotInheritable Class AnonymousProgressObserver(Of TProgress, TResult)
    Implements IProgressObserver(Of TProgress, TResult)

    ''' <summary>
    ''' The four fields are ReadOnly and set only in the constructor, so each instance forwards to
    ''' the same callbacks for its whole life.
    ''' </summary>
    Private ReadOnly _onProgress As Action(Of TProgress)
    Private ReadOnly _onResult As Action(Of TResult)
    Private ReadOnly _onError As Action(Of Exception)
    Private ReadOnly _onCompleted As Action

    ''' <summary>
    ''' Arguments are stored as given, so one delegate may be passed for several slots to route
    ''' those notifications to a single handler.
    ''' </summary>
    Sub New(onProgress As Action(Of TProgress), onResult As Action(Of TResult),
            onError As Action(Of Exception), onCompleted As Action)
        _onProgress = onProgress
        _onResult = onResult
        _onError = onError
        _onCompleted = onCompleted
    End Sub

    ''' <summary>
    ''' The delegate runs synchronously on the caller's thread, and any exception it throws reaches
    ''' whoever raised the notification.
    ''' </summary>
    Public Sub OnProgress(value As TProgress) Implements IProgressObserver(Of TProgress, TResult).OnProgress
        Me._onProgress(value)
    End Sub

    Public Sub OnResult(value As TResult) Implements IProgressObserver(Of TProgress, TResult).OnResult
        Me._onResult(value)
    End Sub

    ''' <summary>
    ''' The exception is handed to the error delegate unchanged.
    ''' </summary>
    Public Sub OnError([error] As Exception) Implements IProgressObserver(Of TProgress, TResult).OnError
        Me._onError([error])
    End Sub

    Public Sub OnCompleted() Implements IProgressObserver(Of TProgress, TResult).OnCompleted
        Me._onCompleted()
    End Sub
End Class
