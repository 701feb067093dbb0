' Declares a protocol operation as its timeout, try count, packetizer and a check that pairs each
' command with its response, plus the services it is handed while running. Execute receives those
' services to send commands, write raw data, watch unsolicited packets and run nested operations,
' and yields its results as an observable; Shutdown is given only a send delegate that takes a
' cancellation token.
Namespace Communication

    Public Interface IProtocolOperation
        ReadOnly Property Timeout As TimeSpan
        ReadOnly Property MaxTries As Integer
        ReadOnly Property Packetizer As ZenroRo.Reactive.Communication.Packetizer
        Function CheckResponse(command As Byte(), response As Byte()) As Boolean
    End Interface

    Public Interface IProtocolOperationMethods
        ReadOnly Property UnsolicitedPackets As IObservable(Of Byte())
        Function SendCommand(command As Byte(), cancellationToken As System.Threading.CancellationToken) As Task(Of Byte())
        Sub WriteData(data As Byte())
        Function ExecuteNestedOperation(Of T)(operation As IProtocolOperation(Of T)) As IObservable(Of T)
    End Interface

    Public Interface IProtocolOperation(Of Out T)
        Inherits IProtocolOperation

        Function Execute(methods As IProtocolOperationMethods) As IObservable(Of T)
        Function Shutdown(send As Func(Of Byte(), System.Threading.CancellationToken, Task(Of Byte()))) As IObservable(Of T)
    End Interface

End Namespace
