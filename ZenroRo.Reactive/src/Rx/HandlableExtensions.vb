Imports System.Runtime.CompilerServices

Namespace Rx
''' <summary>
''' Bridges plain Rx streams and observers to the handling shapes of this library.
''' </summary>
Public Module HandlableExtensions
    ''' <summary>
    ''' Multicasts the source to ordered handling subscribers. Nothing flows until Connect.
    ''' </summary>
    <Extension()>
    Public Function AsHandlable(Of T)(source As IObservable(Of T)) As IHandlableObservable(Of T)
        Return New HandlableObservable(Of T)(source)
    End Function

    ''' <summary>
    ''' A plain observer only watches, so it never marks a value handled.
    ''' </summary>
    <Extension()>
    Public Function AsHandling(Of T)(observer As IObserver(Of T)) As IHandlingObserver(Of T)
        If observer Is Nothing Then Throw New ArgumentNullException("observer")

        Return HandlingObserver.Create(Of T)(Function(v)
                                                 observer.OnNext(v)
                                                 Return False
                                             End Function, AddressOf observer.OnError, AddressOf observer.OnCompleted)
    End Function
End Module
End Namespace
