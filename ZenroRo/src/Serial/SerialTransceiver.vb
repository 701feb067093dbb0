#Region " Imports "

Imports System.ComponentModel
Imports System.IO.Ports
Imports System.Threading
Imports ZenroRo.Logging

#End Region

Namespace Serial

    ''' <summary>
    ''' Base for serial devices: one background command sequence at a time, with replies paired to
    ''' commands. Port settings can change only while the port is closed.
    ''' </summary>
    Public MustInherit Class SerialTransceiver
        Implements IDisposable

#Region " Constructor "

        ''' <summary> Constructor </summary>
        Protected Sub New(ByVal handleReceive As Boolean)
            _port = New SerialPort()
            _port.PortName = "COM1"
            _port.BaudRate = 9600
            _port.DataBits = 8
            _port.Parity = IO.Ports.Parity.None
            _port.StopBits = IO.Ports.StopBits.One

            _handleReceive = handleReceive
            ' If handleReceive is False, the Receiver is never fed bytes, so SendCommand with a
            ' Receiver set always ends in TimeoutException.
            If _handleReceive Then AddHandler _port.DataReceived, AddressOf ReceiveData
            _closingPort = False
            NotReceiving.Set()
        End Sub

#End Region

#Region " IDisposable Implementation "

        Private disposedValue As Boolean ' To detect redundant calls

        ''' <summary> Dispose of the unmanaged and managed resources </summary>
        ''' <param name="disposing"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then

                    ' CancelAsync already disconnects, and Disconnect still runs because
                    ' disposedValue is set only afterwards.
                    If IsOperationInProgress Then CancelAsync()

                    ' Disconnect runs outside _portLock, so a receive thread waiting for that lock
                    ' can finish while Disconnect waits for it.
                    Disconnect()
                    SyncLock _portLock
                        _port.Dispose()
                    End SyncLock

                    If ProcessResponse IsNot Nothing Then ProcessResponse.Close()
                    If ReceiveResponse IsNot Nothing Then ReceiveResponse.Close()

                End If
            End If
            Me.disposedValue = True
        End Sub

        ''' <summary> Dispose of the unmanaged and managed resources </summary>
        ''' <remarks></remarks>
        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

#Region " Fields "

        Private ReadOnly _portLock As New Object()
        Private ReadOnly _port As SerialPort
        Private ReadOnly _operationLock As New Object()
        Private _operationId As Object
        Private ReadOnly _handleReceive As Boolean

        Private _closingPort As Boolean

#Region " Transmit/Receive Fields "

        Private _receiver As ISerialReceiver

#End Region

#End Region

#Region " Properties "

#Region " Transmit/Receive Properties "

        ''' <summary> The protocol</summary>
        Protected Property Receiver() As ISerialReceiver
            Get
                Return _receiver
            End Get
            Set(ByVal value As ISerialReceiver)
                _receiver = value
            End Set
        End Property

#End Region

        ''' <summary> The name of the port </summary>
        Public Property PortName() As String
            Get
                CheckDisposed()
                SyncLock _portLock
                    Return _port.PortName
                End SyncLock
            End Get
            Set(ByVal value As String)
                CheckDisposed()
                If (String.IsNullOrEmpty(value)) Then Throw New ArgumentNullException("value")

                SyncLock _portLock
                    CheckPortIsOpen()
                    _port.PortName = value
                End SyncLock
            End Set
        End Property

        ''' <summary> The baud rate of the port </summary>
        Public Property BaudRate() As Integer
            Get
                CheckDisposed()
                SyncLock _portLock
                    Return _port.BaudRate
                End SyncLock
            End Get
            Set(ByVal value As Integer)
                CheckDisposed()
                If (value <= 0) Then Throw New ArgumentOutOfRangeException("value", "Baud rate must be positive.")

                SyncLock _portLock
                    CheckPortIsOpen()
                    _port.BaudRate = value
                End SyncLock
            End Set
        End Property

#End Region

#Region " Connect Region "

        ''' <summary> Connect to the port and transceive circuitry </summary>
        ''' <remarks></remarks>
        Protected Sub Connect()
            Connect(Nothing)
        End Sub

        ''' <summary> Connect to the port and transceive circuitry </summary>
        ''' <remarks>Passing a valid asyncOp will cause the OperationInProgress event
        ''' to fire on the thread that created the AsyncOperation.</remarks>
        Protected Overridable Sub Connect(ByVal asyncOp As AsyncOperation)
            CheckDisposed()

            ' Open the port
            SyncLock _portLock
                If Not _port.IsOpen Then
                    _port.Open()
                End If
            End SyncLock

            ' Output events only if this is a synchronous connection.
            ' When using asynchronous connections, this connect is only
            ' one part of a larger operation. If the rest of the operation
            ' fails, then the port will be disconnected. For this reason,
            ' we don't want to make to many transitions.
            If asyncOp Is Nothing Then
                OnOperationInProgressChanged()
            Else
                asyncOp.Post(AddressOf OperationInProgressChangedCallback, Nothing)
            End If

        End Sub

#End Region

#Region " Disconnect Region "


        ''' <summary> Disconnect from the port </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub Disconnect()

            If disposedValue Then Return

            ' Makes any ReceiveData call that starts from now on return at once.
            _closingPort = True
            ' Releases a receive thread parked in SignalAndWait. It is set again on every 200 ms
            ' retry, in case a new reply parks it again before it finishes.
            ProcessResponse.Set()
            While Not NotReceiving.WaitOne(200)
                ProcessResponse.Set()
                _trace.TraceEvent(TraceEventType.Information, 0, "Stuck Waiting for Receive to finish: " & PortName)
            End While

            ' Close the port
            SyncLock _portLock
                If _port.IsOpen Then
                    _port.DiscardInBuffer()
                    _port.DiscardOutBuffer()
                    _trace.TraceEvent(TraceEventType.Information, 0, "Before Port close: " & PortName)
                    _port.Close()
                    _trace.TraceEvent(TraceEventType.Information, 0, "After Port close: " & PortName)
                End If
            End SyncLock

            ' Drops any partly assembled response so the next connection starts clean.
            If Receiver IsNot Nothing Then Receiver.Reset()

            OnOperationInProgressChanged()
            _closingPort = False
        End Sub

#End Region

#Region " Status Properties "

        ''' <summary> Determine if a device is currently connected. </summary>
        Protected ReadOnly Property IsOpen() As Boolean
            Get
                CheckDisposed()
                SyncLock _portLock
                    Return _port.IsOpen
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' True whenever no operation is claimed, so cancelling is done by clearing _operationId.
        ''' </summary>
        Private ReadOnly Property IsCancelled() As Boolean
            Get
                SyncLock _operationLock
                    Return (_operationId Is Nothing)
                End SyncLock
            End Get
        End Property

        ''' <summary> Determine if an asynchronous operation is in progress. </summary>
        Public ReadOnly Property IsOperationInProgress() As Boolean
            Get
                SyncLock _operationLock
                    Return (_operationId IsNot Nothing)
                End SyncLock
            End Get
        End Property

#Region " Callbacks "

        ''' <summary> Fire the OperationInProgressChangedEvent </summary>
        Protected Sub OnOperationInProgressChanged()
            RaiseEvent OperationInProgressChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary> Fires when the state of IsOperationInProgress changes. </summary>
        Public Event OperationInProgressChanged As EventHandler
#End Region

#End Region

#Region " Utility Subroutines "

        ''' <summary> Check to see if an operation is already in progress and, if not, mark that we're starting one.</summary>
        Private Sub CheckOperationInProgress()
            SyncLock _operationLock
                If (_operationId IsNot Nothing) Then
                    Throw New InvalidOperationException(My.Resources.ProgrammerSingleUseMessage)
                Else
                    ' The check and claim happen under one lock, so two callers cannot both start
                    ' an operation. The token also becomes the AsyncOperation user state.
                    _operationId = New Object()
                End If
            End SyncLock
        End Sub

        ''' <summary> Check to see if the port is open and, if so, throw an exception. </summary>
        Private Sub CheckPortIsOpen()
            SyncLock _portLock
                If _port.IsOpen Then Throw New InvalidOperationException(My.Resources.SettingsWhilePortOpen)
            End SyncLock
        End Sub

        ''' <summary> Check to see if this object has had dispose called. </summary>
        Protected Sub CheckDisposed()
            If (Me.disposedValue) Then Throw New ObjectDisposedException("SerialTransceiver")
        End Sub

#End Region

#Region " Transmit "

        Protected Function WriteData(ByVal data() As Byte) As Boolean
            CheckDisposed()

            ' Validate Parameters
            If (data Is Nothing) Then Throw New ArgumentNullException("data")

            ' Send data
            SyncLock _portLock
                ' A closed port reports False instead of throwing; SendCommand turns this into a
                ' Nothing result.
                If (Not _port.IsOpen) Then Return False
                _port.Write(data, 0, data.Length)
                _port.BaseStream.Flush()

                Return True
            End SyncLock
        End Function

#End Region

#Region " Receive "

        ''' <summary> Receive data </summary>
        Private Sub ReceiveData(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs)
            ' Disconnect waits on this handle, so every return path below must set it again.
            NotReceiving.Reset()

            If _closingPort Then
                _trace.TraceEvent(TraceEventType.Information, 0, "Exiting ReceiveData becausing port is closing.")
                NotReceiving.Set()
                Return
            End If
            ' Abort if event type was not received character 
            If (e.EventType <> SerialData.Chars) Then
                NotReceiving.Set()
                Return
            End If

            ' Read the available bytes into buffer
            Dim bytes() As Byte
            SyncLock _portLock
                ' The event can arrive after close, or after an earlier event already drained the
                ' buffer.
                If (Not _port.IsOpen OrElse _port.BytesToRead = 0) Then
                    NotReceiving.Set()
                    Return
                End If

                ' Read bytes
                ReDim bytes(_port.BytesToRead - 1)
                _port.Read(bytes, 0, bytes.Length)
            End SyncLock

            If bytes Is Nothing OrElse bytes.Length = 0 Then
                NotReceiving.Set()
                Exit Sub
            End If

            ' If the port is terminated before an End of File (EOF) 
            ' character is caught, then an application will time out waiting for the data. 

            If (Receiver IsNot Nothing) Then

                For i As Integer = 0 To bytes.Length - 1
                    Dim responseComplete As Boolean = Receiver.ProcessResponseByte(bytes(i))
                    ' Clears the flag, wakes SendCommand, then waits until ProcessResponse is set.
                    ' With no command pending, ProcessResponse is already set, so the wait returns
                    ' at once and the reply goes to ProcessIncoming.
                    If (responseComplete) Then
                        ' Begin processing response only if not processing a command
                        responseSolicited = False
                        WaitHandle.SignalAndWait(ReceiveResponse, ProcessResponse)
                        ' A reply that CheckResponse rejected also lands here and is handled as
                        ' unsolicited.
                        If (Not responseSolicited) Then
                            ProcessIncoming(Receiver.GetResponseData())
                        End If
                    End If
                Next
            End If

            ' Set NotReceiving so that Disconnect doesn't hang
            NotReceiving.Set()
        End Sub

        ''' <summary>
        ''' Auto-reset, so each completed response wakes at most one waiting SendCommand.
        ''' </summary>
        Private ReceiveResponse As New AutoResetEvent(False)
        Private ProcessResponse As New ManualResetEvent(True)
        ''' <summary>
        ''' Written by the sending thread before ProcessResponse is set; read by the receive thread
        ''' only after that wait returns.
        ''' </summary>
        Private responseSolicited As Boolean
        Private NotReceiving As New ManualResetEvent(True)

#End Region

#Region " Transmit/Receive "

        Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Target")

        ''' <summary>
        ''' Milliseconds per try, passed to WaitOne; -1 waits indefinitely.
        ''' </summary>
        Private _timeOut As Integer = 500
        Protected Property Timeout As Integer
            Get
                Return _timeOut
            End Get
            Set(value As Integer)
                _timeOut = value
            End Set
        End Property

        ''' <summary>
        ''' With the defaults, a command that never gets a matching reply waits about 5 x 500 ms =
        ''' 2.5 s before TimeoutException.
        ''' </summary>
        Private _maxTries As Integer = 5
        Protected Property MaxTries As Integer
            Get
                Return _maxTries
            End Get
            Set(value As Integer)
                _maxTries = value
            End Set
        End Property

        Protected Function SendCommand(ByVal data() As Byte) As Byte()
            Return SendCommand(data, True)
        End Function

        Private Function SendCommand(ByVal data() As Byte, ByVal ignoreCancelled As Boolean) As Byte()
            CheckDisposed()

            If data Is Nothing Then Return Nothing

            ' Get data
            Dim outData(0 To data.Length - 1) As Byte
            Array.Copy(data, outData, data.Length)

            Dim tries As Integer = 0
            Dim received() As Byte = Nothing
            Dim solicited As Boolean

            ' Discards a signal left by an earlier unsolicited reply, which would otherwise end
            ' the first wait at once with stale data.
            ReceiveResponse.Reset()
            While (tries < MaxTries AndAlso Not solicited AndAlso (ignoreCancelled OrElse Not IsCancelled))
                tries += 1
                ' Holds the receive thread after it signals, so the response data cannot be
                ' replaced before this thread reads and checks it.
                ProcessResponse.Reset()
                If (Not WriteData(outData)) Then
                    ProcessResponse.Set()
                    Return Nothing
                End If

                If (Receiver IsNot Nothing) Then

                    If ReceiveResponse.WaitOne(Timeout, False) Then
                        Try
                            received = Receiver.GetResponseData()
                            solicited = CheckResponse(outData, received)
                            If solicited Then
                                responseSolicited = True
                            End If
                        Finally
                            ' Always releases the receive thread, whether the check passed, failed
                            ' or threw.
                            ProcessResponse.Set()
                        End Try
                    End If

                Else
                    ' Without a Receiver one write counts as success, and Nothing is returned.
                    solicited = True
                End If

            End While

            If Not ignoreCancelled AndAlso IsCancelled Then
                ProcessResponse.Set()
                Return Nothing
            End If

            ' If MaxTries is 0 or less, nothing is sent and this throws at once. An unanswered
            ' last try leaves ProcessResponse reset, so it is set here.
            If Not solicited AndAlso tries >= MaxTries Then
                ProcessResponse.Set()
                Throw New TimeoutException(My.Resources.SerialMaxTriesReached)
            End If
            Return received
        End Function

        Protected MustOverride Function CheckResponse(ByVal command() As Byte, ByVal response() As Byte) As Boolean
        Protected MustOverride Sub ProcessIncoming(ByVal response() As Byte)

#End Region

#Region " Asynchronous Operations "

        ''' <summary> Cancels any operation in progress</summary>
        ''' <remarks></remarks>
        Public Sub CancelAsync()
            SyncLock _operationLock
                ' The worker sees this at its next command. Disconnect closes the port, so a send
                ' in progress gets Nothing back.
                _operationId = Nothing
            End SyncLock
            Disconnect()
        End Sub

        ''' <summary> Begins executing one or more commands asynchronously.</summary>
        ''' <param name="operation"></param>
        ''' <remarks></remarks>
        Protected Sub PerformAsyncOperation(ByVal operation As ISerialOperation)
            ' Ensure state is correct
            CheckDisposed()
            CheckOperationInProgress()

            ' Validate argument
            If (operation Is Nothing) Then Throw New ArgumentNullException("operation")

            ' Begin asynchronous operation
            Dim worker As New Action(Of ISerialOperation, AsyncOperation)(AddressOf PerformAsyncOperationWorker)
            ' EndInvoke runs as the callback, so exceptions from the worker delegate are observed
            ' there rather than lost.
            worker.BeginInvoke(operation, AsyncOperationManager.CreateOperation(_operationId), AddressOf worker.EndInvoke, Nothing)
        End Sub

        ''' <summary> Performs the actual sequence of operations.</summary>
        ''' <param name="operation"></param>
        ''' <param name="asyncOp"></param>
        ''' <remarks></remarks>
        Private Sub PerformAsyncOperationWorker(ByVal operation As ISerialOperation, ByVal asyncOp As AsyncOperation)

            Dim ex As Exception = Nothing

            If (Not IsCancelled) Then
                Try
                    ' Open connection
                    Connect(asyncOp)

                    ' Get next command until there are no more
                    Do While operation.MoveNext()

                        ' Check for cancellation
                        Dim command As OperationCommand = operation.Current
                        ' The worker sends with ignoreCancelled True; cancellation is seen only
                        ' here, or through the closed port ending SendCommand with Nothing.
                        If IsCancelled() Then Exit Do

                        ' Report status
                        asyncOp.Post(Sub(state) operation.OnProgressChanged(DirectCast(state, ProgressMessageEventArgs)), New ProgressMessageEventArgs(command.Status, asyncOp.UserSuppliedState))

                        ' Send current message
                        Try
                            Dim response() As Byte = SendCommand(command.Command, True)
                            ' Nothing means the port closed or no Receiver is set; the sequence
                            ' stops without error.
                            If (response Is Nothing) Then Exit Do
                            operation.ProcessResponse(command.Command, response)
                        Catch tex As TimeoutException When command.TimeoutFilter(tex)
                        End Try

                    Loop

                Catch exp As Exception
                    ' Any other exception, including a TimeoutException the command's filter
                    ' refused, ends the sequence and is reported as the completion Error.
                    ex = exp
                End Try
            End If

            ' Operation completed
            asyncOp.PostOperationCompleted(Sub(state)
                                               ' Runs on the AsyncOperation context. Cancelled
                                               ' reflects IsCancelled at completion time, and the
                                               ' operation is disposed after its completion is
                                               ' reported.
                                               operation.OnCompleted(DirectCast(state, AsyncCompletedEventArgs))
                                               operation.Dispose()
                                           End Sub, New AsyncCompletedEventArgs(ex, IsCancelled, asyncOp.UserSuppliedState))

        End Sub

        ''' <summary> Callback indicating the OperationInProgress state has changed.</summary>
        ''' <param name="state"></param>
        ''' <remarks></remarks>
        Private Sub OperationInProgressChangedCallback(ByVal state As Object)
            OnOperationInProgressChanged()
        End Sub

#End Region

    End Class

    Public Interface ISerialReceiver
        ''' <summary>
        ''' Returns True when this byte completes a response; GetResponseData is read only after
        ''' that.
        ''' </summary>
        Function ProcessResponseByte(ByVal input As Byte) As Boolean
        Function GetResponseData() As Byte()
        Sub Reset()
    End Interface

End Namespace

Public Enum ChecksumMode
    TwosComplement
    StraightAdd
    ' The names the protocol code uses for the same two rules.
    Standard = TwosComplement
    Sum = StraightAdd
    Additive = StraightAdd
    Simple = StraightAdd
End Enum
