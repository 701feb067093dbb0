' Implements a serial-port transceiver base class that keeps the port open across commands. Each
' command is written and then answered by a frame that a pluggable receiver assembles, with up to
' MaxTries tries of Timeout milliseconds each. Bytes arrive on the DataReceived thread, or on a
' poll thread under Mono, and are fed to Receiver. When a frame completes, the receive thread
' signals ReceiveResponse and stays blocked on ProcessResponse until SendCommand has checked the
' frame; frames that no command claims go to ProcessIncoming. One asynchronous operation at a
' time, identified by _operationId, runs its command sequence on a worker and posts progress and
' completion through an AsyncOperation.
Imports System.IO.Ports
Imports System.Threading
Imports ZenroRo.Serial

Public Class SshNetDataReceivedEventArgs
    Inherits EventArgs

    Public Property Data As Byte()
    Public Property Count As Integer
    Public Property EventType As SshNetDataType
End Class

Public MustInherit Class StayOpenTransceiver
    Implements IDisposable

    ''' <summary>
    ''' Integer rather than Boolean so Interlocked.Exchange can switch it once from 0 to 1; the poll
    ''' loop and the receive path read it to stop after disposal.
    ''' </summary>
    Private disposedValue As Integer
    ''' <summary>
    ''' Records whether the DataReceived handler was attached, so Dispose removes only a handler it
    ''' added.
    ''' </summary>
    Private ReadOnly _handleReceive As Boolean
    ''' <summary>
    ''' Guards every access to _port, so a read in ReceiveData cannot interleave with a write or an
    ''' open.
    ''' </summary>
    Private ReadOnly _portLock As New Object
    Private ReadOnly _port As SerialPort
    Private ReadOnly _operationLock As New Object

    ''' <summary>
    ''' Nothing means no operation is running; otherwise it holds a fresh object that is also the
    ''' AsyncOperation's user state. Clearing it is how cancellation is signalled.
    ''' </summary>
    Private _operationId As Object
    Private _receiver As ISerialReceiver

    Public Event OperationInProgressChanged As EventHandler

    ''' <summary>
    ''' Auto-reset: the receive thread sets it when a frame completes, and SendCommand waits on it
    ''' for each try.
    ''' </summary>
    Private ReceiveResponse As New AutoResetEvent(False)
    ''' <summary>
    ''' Manual-reset and initially set, so frames arriving while no command waits pass straight
    ''' through; SendCommand resets it for each try and sets it again once the frame has been
    ''' checked.
    ''' </summary>
    Private ProcessResponse As New ManualResetEvent(True)

    ''' <summary>
    ''' Cleared by the receive thread on each completed frame and set by SendCommand when
    ''' CheckResponse accepts it; it decides whether the frame also goes to ProcessIncoming.
    ''' </summary>
    Private responseSolicited As Boolean
    ' 1 while the receive thread waits in SignalAndWait.
    Private _receiverParked As Integer

    Private _timeOut As Integer = 500
    Private _maxTries As Integer = 5

    ''' <summary>
    ''' Decides whether a frame answers the command; a False result makes SendCommand try again.
    ''' </summary>
    Protected MustOverride Function CheckResponse(command As Byte(), response As Byte()) As Boolean
    ''' <summary>
    ''' Receives each completed frame that SendCommand did not accept.
    ''' </summary>
    Protected MustOverride Sub ProcessIncoming(response As Byte())
    Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Target")

    Protected Sub New(port As SerialPort, handleReceive As Boolean)
        If port Is Nothing Then
            Throw New ArgumentNullException("port")
        End If
        _port = port
        _handleReceive = handleReceive
        If handleReceive Then
            AddHandler _port.DataReceived, AddressOf ReceiveData
            ' Mono does not raise DataReceived on Linux, so there the port is polled.
            If Type.GetType("Mono.Runtime") IsNot Nothing Then
                Dim poller As New Thread(AddressOf PollPort) With {.IsBackground = True}
                poller.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs until disposal, reading whatever is available every 5 ms; exceptions from a closed or
    ''' failing port are swallowed so the loop keeps going.
    ''' </summary>
    Private Sub PollPort()
        While disposedValue = 0
            Try
                ReceiveData(_port, Nothing)
            Catch ex As InvalidOperationException
            Catch ex As IO.IOException
            End Try
            Thread.Sleep(5)
        End While
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Exchange returns the old value, so only the first caller, even among concurrent ones,
        ' runs the disposal body.
        If Interlocked.Exchange(disposedValue, 1) <> 1 Then
            If disposing Then
                If IsOperationInProgress Then
                    CancelAsync()
                End If
                SyncLock (_portLock)
                    Disconnect()
                End SyncLock
                If (_handleReceive) Then
                    RemoveHandler _port.DataReceived, AddressOf ReceiveData
                End If
                If Not ProcessResponse Is Nothing Then
                    ' Setting before closing releases a receive thread parked in SignalAndWait; it
                    ' then sees disposedValue and leaves its loop.
                    ProcessResponse.[Set]()
                    ProcessResponse.Close()
                End If
                If Not ReceiveResponse Is Nothing Then
                    ReceiveResponse.Close()
                End If
            End If
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Property Receiver As ISerialReceiver
        Get
            Return _receiver
        End Get
        Set(value As ISerialReceiver)
            _receiver = value
        End Set
    End Property


    Public ReadOnly Property PortName As String
        Get
            CheckDisposed()
            SyncLock (_portLock)
                Return _port.PortName
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property BaudRate As Integer
        Get
            CheckDisposed()
            SyncLock (_portLock)
                Return _port.BaudRate
            End SyncLock
        End Get
    End Property

    Protected Sub Connect()
        Connect(Nothing)
    End Sub

    ''' <summary>
    ''' Opens the port only if it is closed, after a 2 s pause, and then raises
    ''' OperationInProgressChanged. With an AsyncOperation, the event is posted to the context
    ''' captured when the operation was created rather than raised on the worker thread.
    ''' </summary>
    Protected Overridable Sub Connect(ByVal asyncOp As System.ComponentModel.AsyncOperation)
        CheckDisposed()
        SyncLock (_portLock)
            ' we had some issue, we seem 2 have to wait a little time before opening the port again.
            If Not _port.IsOpen Then
                Thread.Sleep(2000)
                _port.Open()
            End If
        End SyncLock
        If asyncOp Is Nothing Then
            OnOperationInProgressChanged()
        Else
            ' this might fix the problem of cross thread operation which seems to proven right
            ' next call may come from external, outside the worker thread
            asyncOp.Post(Sub(state)
                             OnOperationInProgressChanged()
                         End Sub, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Resets the receiver so a partly assembled frame is dropped; the port itself is left open.
    ''' </summary>
    Protected Overridable Sub Disconnect()
        If disposedValue = 0 Then
            If Not Receiver Is Nothing Then
                Receiver.Reset()
            End If
            OnOperationInProgressChanged()
        End If
    End Sub

    Protected ReadOnly Property IsOpen As Boolean
        Get
            CheckDisposed()
            SyncLock (_portLock)
                Return _port.IsOpen
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' True whenever no operation id is held, which includes the time before any operation has
    ''' started.
    ''' </summary>
    Private ReadOnly Property IsCancelled As Boolean
        Get
            SyncLock _operationLock
                Return _operationId Is Nothing
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property IsOperationInProgress As Boolean
        Get
            SyncLock (_operationLock)
                Return Not _operationId Is Nothing
            End SyncLock
        End Get
    End Property

    Protected Sub OnOperationInProgressChanged()
        RaiseEvent OperationInProgressChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Claims the single operation slot and throws if another operation already holds it.
    ''' </summary>
    Private Sub CheckOperationInProgress()
        SyncLock (_operationLock)
            If Not _operationId Is Nothing Then
                Throw New InvalidOperationException(My.Resources.ProgrammerSingleUseMessage)
            End If
            ' we simply need a unique object as operationID
            _operationId = New Object
        End SyncLock
    End Sub

    Protected Sub CheckDisposed()
        If disposedValue <> 0 Then
            Throw New ObjectDisposedException("StayOpenTransceiver")
        End If
    End Sub

    ''' <summary>
    ''' Returns False rather than throwing when the port is closed; SendCommand treats False as a
    ''' reason to give up.
    ''' </summary>
    Protected Function WriteData(data As Byte()) As Boolean
        CheckDisposed()
        If data Is Nothing Then
            Throw New ArgumentNullException("data")
        End If
        SyncLock (_portLock)
            If Not _port.IsOpen Then
                Return False
            End If
            ' always write complete buffer
            _port.Write(data, 0, data.Length)
            _port.BaseStream.Flush()
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Drains all available bytes under the port lock, then feeds them to the receiver one at a
    ''' time, handing each completed frame to a waiting SendCommand or to ProcessIncoming.
    ''' </summary>
    Private Sub ReceiveData(sender As Object, e As SerialDataReceivedEventArgs)
        Dim result As Byte()
        Dim frameComplete As Boolean
        ' Only Chars events, or a poll passing none, are read; Eof events are ignored. Bytes are read under the port
        ' lock so a read cannot interleave with a write.
        If (e Is Nothing OrElse e.EventType = SerialData.Chars) AndAlso disposedValue = 0 Then
            SyncLock (_portLock)
                If Not _port.IsOpen OrElse _port.BytesToRead = 0 Then
                    Return
                End If
                ' ReDim takes the upper bound, so 7 waiting bytes give an array with indices 0 to
                ' 6.
                ReDim result(_port.BytesToRead - 1)
                _port.Read(result, 0, result.Length)
            End SyncLock
            If (result Is Nothing) OrElse (result.Length = 0) OrElse (Receiver Is Nothing) Then
                Return
            End If

            For i As Integer = 0 To result.Length - 1
                Try
                    frameComplete = Receiver.ProcessResponseByte(result(i))
                Catch unhandledException As Exception
                    _trace.TraceEvent(TraceEventType.[Error], 0, "Unhandled exception: Source {0} - Message {1}", unhandledException.Source, unhandledException.Message)
                End Try
                If frameComplete Then
                    ' Cleared before the hand-off so an acceptance left over from an earlier
                    ' command cannot keep this frame from ProcessIncoming.
                    responseSolicited = False
                    If disposedValue <> 0 Then
                        Exit For
                    End If
                    Try
                        ' Marks the wait so SendCommand can spin until this thread has left it.
                        _receiverParked = 1
                        ' Sets ReceiveResponse and waits on ProcessResponse in one step. If no
                        ' command is waiting, ProcessResponse is set and the call returns at once;
                        ' otherwise it blocks, and the receiver gets no further bytes until
                        ' SendCommand has read and checked the frame.
                        WaitHandle.SignalAndWait(ReceiveResponse, ProcessResponse)
                        _receiverParked = 0
                    Catch ex As ObjectDisposedException
                        _trace.TraceEvent(TraceEventType.Warning, 0, "Received data from serial port after transceiver disposal.")
                        Exit For
                    End Try
                    If disposedValue <> 0 Then
                        Exit For
                    End If
                    ' For example, a frame that arrives while no command is waiting, or one that
                    ' CheckResponse rejected, reaches ProcessIncoming.
                    If (Not responseSolicited) Then
                        Try
                            ProcessIncoming(Receiver.GetResponseData())
                        Catch unhandledException As Exception
                            _trace.TraceEvent(TraceEventType.[Error], 0, "Unhandled exception: Source {0} - Message {1}", unhandledException.Source, unhandledException.Message)
                        End Try
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Milliseconds to wait for a frame on each try; with the defaults of 500 and 5 tries, a
    ''' command fails after about 2.5 s of waiting.
    ''' </summary>
    Protected Property Timeout As Integer
        Get
            Return _timeOut
        End Get
        Set(value As Integer)
            _timeOut = value
        End Set
    End Property

    Protected Property MaxTries As Integer
        Get
            Return _maxTries
        End Get
        Set(value As Integer)
            _maxTries = value
        End Set
    End Property

    ''' <summary>
    ''' Ignores cancellation, so a command already started always runs through its tries.
    ''' </summary>
    Protected Function SendCommand(data As Byte()) As Byte()
        Return SendCommand(data, True)
    End Function
    Private Function SendCommand(data As Byte(), ignoreCancelled As Boolean) As Byte()
        CheckDisposed()
        If data Is Nothing Then
            Return Nothing
        End If
        Dim originalCommand As Byte()
        ' The private copy is what every retry writes and what CheckResponse compares against, so
        ' later changes to the caller's array have no effect.
        ReDim originalCommand(data.Length - 1)
        Array.Copy(data, originalCommand, data.Length)
        Dim tries = 0
        Dim response As Byte() = Nothing
        Dim parsed As Boolean

        ' Drops any signal or partial frame left over from earlier traffic, so it cannot be taken
        ' as this command's answer.
        ReceiveResponse.Reset()
        If Not Receiver Is Nothing Then
            Receiver.Reset()
        End If
        While (tries < MaxTries) AndAlso (Not parsed) AndAlso (ignoreCancelled OrElse (Not IsCancelled))
            tries += 1
            ' Reset before writing so a frame completing during this try holds the receive
            ' thread until it has been checked.
            ' Mono can lose a Set followed at once by this Reset, leaving the receive thread
            ' parked, so a receive thread let go by the last try is first allowed to leave.
            If ProcessResponse.WaitOne(0) Then SpinWait.SpinUntil(Function() Thread.VolatileRead(_receiverParked) = 0)
            ProcessResponse.Reset()
            ' Releases the receive thread before giving up, so a closed port yields Nothing rather
            ' than a parked thread.
            If (Not WriteData(originalCommand)) Then
                ProcessResponse.[Set]()
                Return Nothing
            End If
            ' Without a receiver nothing can answer, so one write counts as success and the
            ' response stays Nothing.
            If Not Receiver Is Nothing Then
                If ReceiveResponse.WaitOne(Timeout, False) Then
                    Try
                        response = Receiver.GetResponseData()
                        parsed = CheckResponse(originalCommand, response)
                        If parsed Then
                            responseSolicited = True
                        End If
                    Finally
                        ' Runs even if GetResponseData or CheckResponse throws, so the receive
                        ' thread is always released after a received frame.
                        ProcessResponse.[Set]()
                    End Try
                End If
            Else
                parsed = True
            End If
        End While
        If (Not ignoreCancelled) AndAlso IsCancelled Then
            ProcessResponse.[Set]()
            Return Nothing
        End If
        ' For example, with MaxTries 5 and five timed-out waits, tries reaches 5 and the caller
        ' gets a TimeoutException.
        If ((Not parsed) AndAlso tries >= MaxTries) Then
            ProcessResponse.[Set]()
            Throw New TimeoutException(My.Resources.SerialMaxTriesReached)
        End If
        Return response
    End Function

    ''' <summary>
    ''' Clearing the id makes IsCancelled True, and the worker checks it before each command.
    ''' </summary>
    Public Sub CancelAsync()
        SyncLock (_operationLock)
            _operationId = Nothing
        End SyncLock
        Disconnect()
    End Sub

    ''' <summary>
    ''' Claims the operation slot and then runs the worker through the delegate's BeginInvoke, with
    ''' EndInvoke as the callback. CreateOperation captures the caller's synchronization context and
    ''' uses the operation id as its user state.
    ''' </summary>
    Protected Sub PerformAsyncOperation(operation As ISerialOperation)
        CheckDisposed()
        CheckOperationInProgress()
        If operation Is Nothing Then
            Throw New ArgumentNullException("operation")
        End If
        Dim worker As Action(Of ISerialOperation, System.ComponentModel.AsyncOperation) =
                AddressOf PerformAsyncOperationWorker
        worker.BeginInvoke(operation,
                        System.ComponentModel.AsyncOperationManager.CreateOperation(_operationId),
                        AddressOf worker.EndInvoke,
                        Nothing)
    End Sub

    ''' <summary>
    ''' Connects, then sends each command the operation yields and passes each response back to it,
    ''' posting progress first. Completion is always posted, carrying any exception and the
    ''' cancellation state.
    ''' </summary>
    Private Sub PerformAsyncOperationWorker _
        (operation As ISerialOperation, asyncOp As System.ComponentModel.AsyncOperation)
        Dim failure As Exception = Nothing
        If Not IsCancelled Then
            Try
                Connect(asyncOp)
                While (operation.MoveNext())
                    Dim current As OperationCommand = operation.Current
                    If IsCancelled Then
                        Exit While
                    End If

                    asyncOp.Post(Sub(state) operation.OnProgressChanged(DirectCast(state, ProgressMessageEventArgs)),
                                 New ProgressMessageEventArgs(current.Status, asyncOp.UserSuppliedState))


                    Try
                        Dim response As Byte() = SendCommand(current.Command, True)
                        ' A Nothing response, from a closed port or from having no receiver, ends
                        ' the command sequence.
                        If response Is Nothing Then
                            Exit While
                        End If
                        operation.ProcessResponse(current.Command, response)
                    Catch ex As TimeoutException When current.TimeoutFilter(ex)
                    End Try
                End While
            Catch ex As Exception
                failure = ex
            End Try
        End If

        asyncOp.PostOperationCompleted(Sub(state) operation.OnCompleted(DirectCast(state, System.ComponentModel.AsyncCompletedEventArgs)),
                                       New System.ComponentModel.AsyncCompletedEventArgs(failure,
                                                                                         IsCancelled,
                                                                                         asyncOp.UserSuppliedState))

        ' The worker owns the operation and disposes of it once completion has been posted.
        operation.Dispose()

    End Sub

End Class
