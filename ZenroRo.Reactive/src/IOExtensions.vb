Imports System.IO
Imports System.Net.Sockets
Imports System.Reactive.Linq
Imports System.Runtime.CompilerServices
Imports System.Threading

''' <summary>
''' Reads from streams and sockets as observable sequences of byte arrays.
''' </summary>
Public Module IOExtensions
    ''' <summary>
    ''' Emits each buffer the socket receives, and completes when the remote side shuts down its
    ''' sending (a receive of 0 bytes).
    ''' </summary>
    <Extension()>
    Public Function ReceiveUntilCompleted(socket As Socket, socketFlags As SocketFlags) As IObservable(Of Byte())
        If socket Is Nothing Then Throw New ArgumentNullException("socket")

        Return Observable.Create(Of Byte())(Async Function(obs As IObserver(Of Byte()), cancel As CancellationToken) As Task
                                                Dim buffer(socket.ReceiveBufferSize - 1) As Byte
                                                Do
                                                    Dim count = Await Task.Factory.FromAsync(socket.BeginReceive(buffer, 0, buffer.Length, socketFlags, Nothing, Nothing), AddressOf socket.EndReceive)
                                                    If count = 0 Then Return
                                                    Dim data(count - 1) As Byte
                                                    Array.Copy(buffer, data, count)
                                                    obs.OnNext(data)
                                                Loop Until cancel.IsCancellationRequested
                                            End Function)
    End Function

    ''' <summary>
    ''' Reads up to count bytes and emits them as one array, shorter if the stream ends first.
    ''' </summary>
    <Extension()>
    Public Function ReadAsync(stream As Stream, count As Integer) As IObservable(Of Byte())
        If stream Is Nothing Then Throw New ArgumentNullException("stream")

        Return Observable.FromAsync(Async Function(cancel As CancellationToken) As Task(Of Byte())
                                        Dim buffer(count - 1) As Byte
                                        Dim total = 0
                                        Do While total < count
                                            Dim read = Await stream.ReadAsync(buffer, total, count - total, cancel)
                                            If read = 0 Then Exit Do
                                            total += read
                                        Loop
                                        If total < count Then Array.Resize(buffer, total)
                                        Return buffer
                                    End Function)
    End Function
End Module
