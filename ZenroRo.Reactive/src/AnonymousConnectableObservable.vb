' Wraps two delegates as a connectable observable: Subscribe hands each observer to the subscribe
' delegate and Connect calls the connect delegate. Both return the delegates' disposables
' unchanged, so the delegates decide all sharing and connection behaviour.
Imports System.Reactive
Imports System.Reactive.Subjects

Friend NotInheritable Class AnonymousConnectableObservable(Of T)
    Implements IConnectableObservable(Of T)
    Private _connect As Func(Of IDisposable)
    Private _subscribe As Func(Of IObserver(Of T), IDisposable)

    ''' <summary>
    ''' Both delegates are required, and a null one throws before any field is set.
    ''' </summary>
    Public Sub New(connect As Func(Of IDisposable), subscribe As Func(Of IObserver(Of T), IDisposable))
        If connect Is Nothing Then
            Throw New ArgumentNullException("connect")
        End If
        If subscribe Is Nothing Then
            Throw New ArgumentNullException("subscribe")
        End If

        _connect = connect
        _subscribe = subscribe
    End Sub

    Public Function Subscribe(observer As IObserver(Of T)) As IDisposable Implements IObservable(Of T).Subscribe
        Return _subscribe(observer)
    End Function

    Public Function Connect() As IDisposable Implements IConnectableObservable(Of T).Connect
        Return _connect()
    End Function
End Class
