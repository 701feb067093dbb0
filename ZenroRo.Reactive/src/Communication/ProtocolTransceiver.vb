' Runs protocol operations over one IO channel as a stack, so an operation can hand control to a
' nested one and get it back afterwards. PerformOperationAsync pushes the outer operation, opens
' the IO and connects the shared received-byte stream. Nested operations are pushed on top, and
' the one beneath has its packet connection suspended until the nested one ends. Each operation's
' packetizer subscribes the unsolicited-packet subject as its default handler. SendCommand allows
' one outstanding PendingCommand at a time, tied to the top operation. Ending the outermost
' operation disconnects the byte stream and closes the IO.
Imports System.Reactive.Linq
Imports System.Reactive.Threading.Tasks
Imports System.Reactive.Subjects
Imports ZenroRo.Reactive.Rx
Imports System.Reactive.Disposables
Imports System.Threading
Imports ZenroRo.Extensions

Namespace Communication
''' <summary>
''' Coordinates communication with an device described by a protocol.
''' </summary>
''' <remarks>
''' This class coordinates communication with a device which speaks a certain fixed protocol.
''' These commands are encapsulated by objects implementing <see cref="IProtocolOperation"/> which
''' describe the protocol and what information to return.
''' </remarks>
Partial Public Class ProtocolTransceiver
	Implements IDisposable

	Public Sub New(io As IProtocolIO)
		If io Is Nothing Then Throw New ArgumentNullException("io")
		_io = io
		' Defer postpones reading _io.DataReceived until connection, and Publish shares one source
		' subscription among every operation's packetizer. No bytes flow until BeginOperation
		' calls Connect.
		_dataReceived = Observable.Defer(Function() _io.DataReceived).Publish()
	End Sub

	''' <summary>
	''' Disconnects the byte stream before disposing the IO, then drains the stack. It holds the
	''' same lock that PerformOperationAsync takes, so no operation can be pushed while the stack is
	''' being emptied.
	''' </summary>
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not disposedValue Then
			If disposing Then
				If _dataReceivedConnection IsNot Nothing Then _dataReceivedConnection.Dispose()
				If _io IsNot Nothing Then _io.Dispose()
				If _unsolicitedPackets IsNot Nothing Then _unsolicitedPackets.Dispose()

				SyncLock _runningOperations
					Dim op As RunningOperation = Nothing
					Do While _runningOperations.TryPop(op)
						op.Dispose()
					Loop
				End SyncLock
			End If
		End If
		disposedValue = True
	End Sub

	Private disposedValue As Boolean
	Private ReadOnly _io As IProtocolIO
	Private ReadOnly _dataReceived As IConnectableObservable(Of Byte)

	Private _dataReceivedConnection As IDisposable

	''' <summary>
	''' Starts the given operation.
	''' </summary>
	''' <typeparam name="T">The type of progress reported by the operation.</typeparam>
	''' <param name="operation">The protocol operation to perform.</param>
	''' <returns>An observable sequence of operations progress.</returns>
	''' <exception cref="ArgumentNullException">Thrown if <paramref name="operation"/> is null.</exception>
	''' <exception cref="InvalidOperationException">Thrown if another operation is already pending,
	''' or if the underlying IO system is unable to synchronously open.</exception>
	Public Function PerformOperationAsync(Of T)(operation As IProtocolOperation(Of T)) As IObservable(Of T)
		If operation Is Nothing Then Throw New ArgumentNullException("operation")

		' Holding the lock across the check and BeginOperation means two concurrent callers cannot
		' both see an empty stack and start at once.
		SyncLock _runningOperations
			If _runningOperations.Count <> 0 Then
				Throw New InvalidOperationException("Cannot perform an operation while one is in progress.")
			End If

			BeginOperation(operation)
		End SyncLock

		' Shutdown is deferred so it runs only after Execute terminates, while the operation is
		' still on the stack. This matters because SendCommand fails when the stack is empty.
		' EndOperation is attached afterwards, so popping and closing the IO happen last.
		Return operation.Execute(New OperationMethods(Me)).BeforeTermination(Observable.Defer(Function() operation.Shutdown(AddressOf SendCommand))) _
						.BeforeTermination(AddressOf EndOperation)
	End Function

	Private Function PerformNestedOperationAsync(Of T)(operation As IProtocolOperation(Of T)) As IObservable(Of T)
		If operation Is Nothing Then Throw New ArgumentNullException("operation")

		SyncLock _runningOperations
			If _runningOperations.Count = 0 Then
				' Returning a failing observable instead of throwing delivers the error through
				' the nesting operation's subscription.
				Return Observable.Throw(Of T)(New InvalidOperationException("Cannot enter a nested operation without one in progress."))
			End If

			BeginNestedOperation(operation)
		End SyncLock

		Return operation.Execute(New OperationMethods(Me)).BeforeTermination(Observable.Defer(Function() operation.Shutdown(AddressOf SendCommand))) _
						.BeforeTermination(AddressOf EndNestedOperation)
	End Function

	Private Sub WriteData(data As Byte())
		If data Is Nothing Then Throw New ArgumentNullException("data")
		_io.Write(data)
	End Sub

	Private Function SendCommand(command As Byte(), cancellationToken As CancellationToken) As Task(Of Byte())
		If command Is Nothing Then Throw New ArgumentNullException("command")

		' Sends and compares against a private copy, so the caller can change its array after the
		' call without affecting the bytes written or the response check.
		Dim commandCopy = New Byte(command.Length - 1) {}
		Array.Copy(command, commandCopy, command.Length)

		If cancellationToken.IsCancellationRequested Then
			Return ZenroRo.Extensions.TaskExtensions.Canceled(Of Byte())()
		End If

		Dim operation As RunningOperation = Nothing
		' A command belongs to the innermost running operation, which is the top of the stack.
		If Not _runningOperations.TryPeek(operation) Then
			Return ZenroRo.Extensions.TaskExtensions.Faulted(Of Byte())(New InvalidOperationException("Cannot send a command without an operation."))
		End If

		Dim pending As PendingCommand
		SyncLock _commandLock
			' A second concurrent command faults immediately rather than being queued.
			If _currentCommand IsNot Nothing Then
				Return ZenroRo.Extensions.TaskExtensions.Faulted(Of Byte())(New InvalidOperationException("Cannot send a command while one is pending."))
			End If

			pending = New PendingCommand(Me, commandCopy, operation)
			_currentCommand = pending
		End SyncLock

		If cancellationToken.IsCancellationRequested Then
			' Cancel also clears the pending command.
			pending.Cancel()
			Return ZenroRo.Extensions.TaskExtensions.Canceled(Of Byte())()
		End If
		' Later cancellation of the token cancels the pending task.
		cancellationToken.Register(AddressOf pending.Cancel)

		' A write failure is reported through the returned task instead of being thrown to the
		' caller.
		Try
			_io.Write(commandCopy)
		Catch ex As Exception
			pending.SetError(ex)
		End Try

		Return pending.Task
	End Function

	Private Sub ClearCommand()
		SyncLock _commandLock
			_currentCommand = Nothing
		End SyncLock
	End Sub

	Private Sub BeginOperation(operation As IProtocolOperation)
		' The push happens before the IO is opened and connected, so the operation's packetizer is
		' already attached when the first bytes arrive.
		PushOperation(operation)

		Try
			If Not _io.IsOpen Then
				_io.Open()
			End If

			_dataReceivedConnection = _dataReceived.Connect()
		Catch ex As Exception
			' Undoes the connection and the push before rethrowing, leaving an empty stack so a
			' later PerformOperationAsync is not rejected.
			If _dataReceivedConnection IsNot Nothing Then
				_dataReceivedConnection.Dispose()
				_dataReceivedConnection = Nothing
			End If

			Dim operationToClose As RunningOperation = Nothing
			If _runningOperations.TryPop(operationToClose) Then
				operationToClose.Dispose()
			End If

			Throw
		End Try
	End Sub

	''' <summary>
	''' Pops the outermost operation the same way a nested one is popped, then tears down the shared
	''' connection and the IO.
	''' </summary>
	Private Sub EndOperation()
		EndNestedOperation()
		If _dataReceivedConnection IsNot Nothing Then
			_dataReceivedConnection.Dispose()
			_dataReceivedConnection = Nothing
		End If

		_io.Close()
	End Sub

	Private Sub BeginNestedOperation(operation As IProtocolOperation)
		Dim nestingOperation As RunningOperation = Nothing
		If Not _runningOperations.TryPeek(nestingOperation) Then
			Debug.Fail("A nested operation started without an operation on the stack.")
		End If

		' Suspend swaps the outer operation's packet connection for an empty disposable, so it
		' receives no packets while the nested operation runs.
		nestingOperation.Suspend()

		PushOperation(operation)
	End Sub

	Private Sub EndNestedOperation()
		Dim currentOperation As RunningOperation = Nothing
		
		If Not _runningOperations.TryPop(currentOperation) Then
			Debug.Fail("Protocol operation ended without an operation on the stack.")
		End If

		Debug.WriteLine("Popping operation " & currentOperation.Operation.ToString(), "ProtocolTransceiver")
		currentOperation.Dispose()

		Dim outerOperation As RunningOperation = Nothing
		If _runningOperations.TryPeek(outerOperation) Then
			' After a nested pop, the operation beneath it reconnects its packet stream and
			' continues.
			outerOperation.Resume()
		End If
	End Sub

	Private Sub PushOperation(operation As IProtocolOperation)
		' Each operation gets its own packetizer over the shared byte stream, and every packet is
		' logged as hex.
		Dim packets = operation.Packetizer.Packetize(_dataReceived).Do(Sub(v) Debug.WriteLine(v.ToHexString(), "ProtocolTransceiver")).AsHandlable()
		' The unsolicited-packet subject is subscribed as the last handler of this operation's
		' packets.
		Dim subscription = packets.SubscribeLast(_unsolicitedPackets.AsHandling)
		Debug.WriteLine("Pushing operation " & operation.ToString(), "ProtocolTransceiver")
		_runningOperations.Push(New RunningOperation(operation, packets, subscription))
	End Sub

	Private ReadOnly _runningOperations As New Concurrent.ConcurrentStack(Of RunningOperation)
	Private ReadOnly _unsolicitedPackets As New Subject(Of Byte())

	Partial Private NotInheritable Class PendingCommand
		Implements IDisposable

		Public Sub Dispose() Implements IDisposable.Dispose
			Cancel()
		End Sub

		Public ReadOnly Property Task As Task(Of Byte())
			Get
				Return _task.Task
			End Get
		End Property

		''' <summary>
		''' Returns False once the command has already finished or been cancelled. A matching
		''' response disposes the cleanup and completes the task with a copy of the response. An
		''' exception thrown by the checker faults the task instead of propagating.
		''' </summary>
		Public Function Check(response As IList(Of Byte)) As Boolean
			If _cleanup.IsDisposed Then
				Return False
			End If
			Dim responseCopy As Byte()
			Try
				responseCopy = response.ToArray()
				If _checker(_command, responseCopy) Then
					_cleanup.Dispose()
					Return _task.TrySetResult(responseCopy)
				End If
			Catch ex As Exception
				_cleanup.Dispose()
				_task.TrySetException(ex)
			End Try

			Return False
		End Function

		''' <summary>
		''' Because TrySetCanceled is used, calling this after the task has already completed leaves
		''' the earlier result in place. Dispose relies on that.
		''' </summary>
		Public Sub Cancel()
			_cleanup.Dispose()
			_task.TrySetCanceled()
		End Sub

		Public Sub SetError(ex As Exception)
			If _cleanup IsNot Nothing Then
				_cleanup.Dispose()
			End If
			_task.TrySetException(ex)
		End Sub

		Private ReadOnly _command As Byte()
		Private ReadOnly _checker As Func(Of Byte(), Byte(), Boolean)
		Private ReadOnly _cleanup As CompositeDisposable
		Private ReadOnly _task As TaskCompletionSource(Of Byte())
	End Class

	Private NotInheritable Class RunningOperation
		Implements IDisposable


		''' <summary>
		''' The packet stream is connected immediately, so the operation sees packets from the
		''' moment it is pushed. The SerialDisposable lets Suspend and Resume replace that
		''' connection, and Dispose ends whichever connection is current.
		''' </summary>
		Public Sub New(operation As IProtocolOperation, packets As IHandlableObservable(Of IList(Of Byte)), defaultSubscription As IDisposable)
			_connection = New SerialDisposable()
			_operation = operation
			_packets = packets
			_connection.Disposable = packets.Connect()
			_defaultSubscription = defaultSubscription
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			If _connection IsNot Nothing Then
				_connection.Dispose()
			End If

			If _defaultSubscription IsNot Nothing Then
				_defaultSubscription.Dispose()
			End If
		End Sub

		Public ReadOnly Property Operation As IProtocolOperation
			Get
				Return _operation
			End Get
		End Property

		Public ReadOnly Property Packets As IHandlableObservable(Of IList(Of Byte))
			Get
				Return _packets
			End Get
		End Property

		Public Sub Suspend()
			_connection.Disposable = Disposable.Empty
		End Sub

		Public Sub [Resume]()
			_connection.Disposable = _packets.Connect()
		End Sub

		Private ReadOnly _connection As SerialDisposable
		Private ReadOnly _defaultSubscription As IDisposable
		Private ReadOnly _operation As IProtocolOperation
		Private ReadOnly _packets As IHandlableObservable(Of IList(Of Byte))
	End Class

	Private ReadOnly _commandLock As New Object()
	Private _currentCommand As PendingCommand

	''' <summary>
	''' This is the handle given to an operation's Execute. It forwards to the owner's private send,
	''' write and nesting members and exposes the unsolicited-packet subject.
	''' </summary>
	Private NotInheritable Class OperationMethods
		Implements IProtocolOperationMethods


		Public Sub New(owner As ProtocolTransceiver)
			_owner = owner
		End Sub

		Public Function SendCommand(command() As Byte, cancellationToken As Threading.CancellationToken) As System.Threading.Tasks.Task(Of Byte()) Implements IProtocolOperationMethods.SendCommand
			Return _owner.SendCommand(command, cancellationToken)
		End Function

		Public Sub WriteData(data() As Byte) Implements IProtocolOperationMethods.WriteData
			_owner.WriteData(data)
		End Sub

		Public ReadOnly Property UnsolicitedPackets As IObservable(Of Byte()) Implements IProtocolOperationMethods.UnsolicitedPackets
			Get
				Return _owner._unsolicitedPackets
			End Get
		End Property

		''' <summary>
		''' Nested operations go through the owner's stack, so they suspend the caller's packet
		''' stream until they finish.
		''' </summary>
		Public Function ExecuteNestedOperation(Of TProgress)(operation As IProtocolOperation(Of TProgress)) As IObservable(Of TProgress) Implements IProtocolOperationMethods.ExecuteNestedOperation
			Return _owner.PerformNestedOperationAsync(Of TProgress)(operation)
		End Function

		Private ReadOnly _owner As ProtocolTransceiver
	End Class

#Region "IDisposable Support"
	''' <summary>
	''' Dispose(True) releases the connection, the IO, the subject and every stacked operation.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region
End Class
End Namespace
