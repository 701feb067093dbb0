''' <summary>
''' Builds IHandlingObserver instances from delegates, where onNext returns True to claim a value as
''' handled. Every overload ends in the three-delegate one, which rejects Nothing for each delegate
''' and wraps them in AnonymousHandlingObserver. Overloads lacking onError supply one that rethrows
''' the error to whoever signalled it, and those lacking onCompleted supply one that does nothing.
''' </summary>
Public Module HandlingObserver

    Public Function Create(Of T)(onNext As Func(Of T, Boolean)) As IHandlingObserver(Of T)
        Return Create(Of T)(onNext, Sub(ex As Exception)
                                        Throw ex
                                    End Sub, Sub()
                                             End Sub)
    End Function

    Public Function Create(Of T)(onNext As Func(Of T, Boolean), onError As Action(Of Exception)) As IHandlingObserver(Of T)
        Return Create(Of T)(onNext, onError, Sub()
                                             End Sub)
    End Function

    Public Function Create(Of T)(onNext As Func(Of T, Boolean), onError As Action(Of Exception), onCompleted As Action) As IHandlingObserver(Of T)
        If onNext Is Nothing Then Throw New ArgumentNullException("onNext")
        If onError Is Nothing Then Throw New ArgumentNullException("onError")
        If onCompleted Is Nothing Then Throw New ArgumentNullException("onCompleted")
        Return (New AnonymousHandlingObserver(Of T)(onNext, onError, onCompleted))
    End Function

    Public Function Create(Of T)(onNext As Func(Of T, Boolean), onCompleted As Action) As IHandlingObserver(Of T)
        Return Create(Of T)(onNext, Sub(ex As Exception)
                                        Throw ex
                                    End Sub, onCompleted)
    End Function

End Module
