Imports System.Net
Imports System.Net.Sockets
Imports System.Reactive.Linq
Imports System.Reactive.Threading.Tasks
Imports Xunit
Imports ZenroRo.Reactive.Communication

Public Class TransceiverTests
    ''' <summary>
    ''' A device on 127.0.0.1: reads 5-byte commands (7E 3 id 0 cs) and answers
    ''' 7E 3 id 1 cs to those that answer(count of this command) allows.
    ''' </summary>
    Private Shared Function Device(listener As TcpListener, answer As Func(Of Byte, Integer, Boolean), received As List(Of Byte)) As Task
        Return Task.Run(Sub()
                            Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                                Dim cmd(4) As Byte
                                Do While ReadAll(stream, cmd)
                                    SyncLock received
                                        received.Add(cmd(2))
                                    End SyncLock
                                    If answer(cmd(2), received.Where(Function(b) b = cmd(2)).Count()) Then
                                        Dim reply As Byte() = {&H7E, 3, cmd(2), 1, 0}
                                        ChecksumHelper.FillChecksum(reply, ChecksumMode.Sum)
                                        stream.Write(reply, 0, reply.Length)
                                    End If
                                Loop
                            End Using
                        End Sub)
    End Function

    Private Shared Function ReadAll(stream As IO.Stream, buffer As Byte()) As Boolean
        Dim total = 0
        Do While total < buffer.Length
            Dim n = stream.Read(buffer, total, buffer.Length - total)
            If n = 0 Then Return False
            total += n
        Loop
        Return True
    End Function

    Private Shared Function Run(answer As Func(Of Byte, Integer, Boolean), received As List(Of Byte), replies As List(Of Byte()), ParamArray ids As Byte()) As Task(Of IList(Of String))
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Device(listener, answer, received)
        Dim io As New SocketIO(Function() New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp),
                               New IPEndPoint(IPAddress.Loopback, CType(listener.LocalEndpoint, IPEndPoint).Port))
        Dim commands = ids.Select(Function(id)
                                      Dim cmd As Byte() = {&H7E, 3, id, 0, 0}
                                      ChecksumHelper.FillChecksum(cmd, ChecksumMode.Sum)
                                      Return Tuple.Create(cmd, "command " & id)
                                  End Function).ToList()
        Dim op As New OneWayOperation(Of String)(Packetizer.FromList(New HeaderLengthChecksumPacketizer(&H7E)),
                                                 Function(c, r)
                                                     SyncLock replies
                                                         replies.Add(r)
                                                     End SyncLock
                                                     Return r(2) = c(2) AndAlso r(3) = 1
                                                 End Function, commands) With {.MaxTries = 3, .Timeout = TimeSpan.FromMilliseconds(300)}
        Dim transceiver As New ProtocolTransceiver(io)
        Return transceiver.PerformOperationAsync(op).ToList().ToTask().ContinueWith(Function(t)
                                                                                       transceiver.Dispose()
                                                                                       listener.Stop()
                                                                                       Return t.Result
                                                                                   End Function)
    End Function

    <Fact>
    Public Sub SendsCommandsAndResendsOnTimeout()
        ' Command 1 is answered at its second try, command 2 at once.
        Dim received As New List(Of Byte), replies As New List(Of Byte())
        Dim progress = Run(Function(id, n) id <> 1 OrElse n = 2, received, replies, 1, 2).Result
        Assert.Equal({"command 1", "command 2"}, progress)
        Assert.Equal(New Byte() {1, 1, 2}, received)
        Assert.Equal(New Byte() {&H7E, 3, 2, 1, &H84}, replies.Last())

        ' A packet left unhandled may lead its observer to subscribe another, as a command sent on it does.
        Dim packets As New System.Reactive.Subjects.Subject(Of Integer), seen As New List(Of String)
        Dim handlable = Rx.HandlableExtensions.AsHandlable(packets)
        handlable.Connect()
        handlable.SubscribeLast(HandlingObserver.Create(Of Integer)(Function(v)
                                                                        seen.Add("a" & v)
                                                                        If v = 1 Then handlable.SubscribeFirst(HandlingObserver.Create(Of Integer)(Function(w)
                                                                                                                                               seen.Add("b" & w)
                                                                                                                                               Return False
                                                                                                                                           End Function))
                                                                        Return False
                                                                    End Function))
        packets.OnNext(1)
        packets.OnNext(2)
        Assert.Equal({"a1", "b2", "a2"}, seen)
    End Sub

    <Fact>
    Public Sub FailsWhenTriesRunOut()
        Dim received As New List(Of Byte), replies As New List(Of Byte())
        Dim ex = Assert.Throws(Of AggregateException)(Function() Run(Function(id, n) False, received, replies, 5).Result)
        Assert.IsType(Of TimeoutException)(ex.Flatten().InnerException)
        Assert.Equal(New Byte() {5, 5, 5}, received)
        Assert.Empty(replies)
    End Sub
End Class
