' Abstracts a byte transport that can be opened, closed and written, exposing received bytes as an
' observable.
Namespace Communication

    Public Interface IProtocolIO
        Inherits IDisposable

        ReadOnly Property IsOpen As Boolean

        Sub Open()
        Sub Close()
        Sub Write(buffer As Byte())

        ReadOnly Property DataReceived As IObservable(Of Byte)

    End Interface

End Namespace
