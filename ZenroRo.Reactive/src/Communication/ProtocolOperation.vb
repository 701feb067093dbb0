Imports System.Reactive.Linq
Imports System.Reactive.Threading.Tasks
Imports System.Threading
Imports ZenroRo.Extensions

Namespace Communication
''' <summary>
''' Base class for <see cref="IProtocolOperation"/> implementations.
''' </summary>
Public MustInherit Class ProtocolOperationBase(Of T)
	Implements IProtocolOperation(Of T)

	''' <summary>
	''' Gets the packetizer to be used for this operation.
	''' </summary>
	Public MustOverride ReadOnly Property Packetizer As Packetizer Implements IProtocolOperation.Packetizer
	''' <summary>
	''' Checks if the given response correctly responds to the given command.
	''' </summary>
	''' <param name="command">The command sent.</param>
	''' <param name="response">The response to <paramref name="command"/>.</param>
	''' <returns>True if the given response correctly responds to the given command, False otherwise.</returns>
	Public MustOverride Function CheckResponse(command() As Byte, response() As Byte) As Boolean Implements IProtocolOperation.CheckResponse

	''' <summary>
	''' Defaults are 5 attempts per command and a 500 ms wait for a response.
	''' </summary>
	Protected Sub New()
		_maxTries = 5
		_timeout = TimeSpan.FromMilliseconds(500)
	End Sub

	Private _maxTries As Integer
	''' <summary>
	''' Gets or sets the maximum number of times the operation will attempt to send a command.
	''' </summary>
	Public Property MaxTries As Integer
		Get
			Return _maxTries
		End Get
		Set(value As Integer)
			' At least one attempt must be made.
			If value < 1 Then
				Throw New ArgumentException("MaxTries must be positive.", "value")
			End If
			_maxTries = value
		End Set
	End Property

	Private _timeout As TimeSpan
	''' <summary>
	''' Gets or sets the amount of time to wait for a response to a command.
	''' </summary>
	Public Property Timeout As TimeSpan
		Get
			Return _timeout
		End Get
		Set(value As TimeSpan)
			' Zero is accepted; only negative spans are rejected.
			If value < TimeSpan.Zero Then
				Throw New ArgumentException("Timeout must be positive.", "value")
			End If
			_timeout = value
		End Set
	End Property

	Private ReadOnly Property IProtocolOperation_MaxTries As Integer Implements IProtocolOperation.MaxTries
		Get
			Return MaxTries
		End Get
	End Property

	Private ReadOnly Property IProtocolOperation_Timeout As TimeSpan Implements IProtocolOperation.Timeout
		Get
			Return Timeout
		End Get
	End Property

	Public Function Execute(methods As IProtocolOperationMethods) As IObservable(Of T) Implements IProtocolOperation(Of T).Execute
		' Adapts the protected task-based Execute into the observable that the transceiver
		' subscribes to.
		Return ZenroRo.Extensions.ObservableExtensions.ToObservable(Of IProtocolOperationMethods, T)(AddressOf Execute)(methods)
	End Function

	Protected MustOverride Function Execute(methods As IProtocolOperationMethods, cancellationToken As CancellationToken, progress As Action(Of T)) As Task

	Public Function Shutdown(send As Func(Of Byte(), CancellationToken, Task(Of Byte()))) As IObservable(Of T) Implements IProtocolOperation(Of T).Shutdown
		Return ZenroRo.Extensions.ObservableExtensions.ToObservable(Of Func(Of Byte(), CancellationToken, Task(Of Byte())), T)(AddressOf Shutdown)(send)
	End Function

	Protected Overridable Function Shutdown(send As Func(Of Byte(), CancellationToken, Task(Of Byte())), cancellationToken As CancellationToken, progress As Action(Of T)) As Task
		' By default no shutdown commands are sent, and the returned task is already cancelled.
		Return ZenroRo.Extensions.TaskExtensions.Canceled(Of T)()
	End Function

	Protected Function ExecuteNestedOperation(Of TNested)(operation As IProtocolOperation(Of TNested), methods As IProtocolOperationMethods, cancellationToken As CancellationToken, progress As Action(Of TNested)) As Task
		' StartWith guarantees at least one element, because ToTask fails on an empty sequence
		' when the nested operation reports no progress. It comes after Do, so the default value
		' is not passed to progress.
		Return methods.ExecuteNestedOperation(operation).Do(progress).StartWith(New TNested() {Nothing}).ToTask(cancellationToken)
	End Function
End Class

''' <summary>
''' Represents an operation where a sequence of commands is sent independently of any response.
''' </summary>
''' <typeparam name="T">The type of information returned as progress.</typeparam>
Public NotInheritable Class OneWayOperation(Of T)
	Inherits ProtocolOperationBase(Of T)

	''' <summary>
	''' Creates a new <see cref="OneWayOperation(Of T)"/>.
	''' </summary>
	''' <param name="packetizer">The packetizer for the operation.</param>
	''' <param name="responseValidator">The function by which responses are checked.</param>
	''' <param name="commands">The sequence of commands to be executed, along with the progress reported for each.</param>
	Public Sub New(packetizer As Packetizer, responseValidator As Func(Of Byte(), Byte(), Boolean), commands As IEnumerable(Of Tuple(Of Byte(), T)))
		If packetizer Is Nothing Then Throw New ArgumentNullException("packetizer")
		If responseValidator Is Nothing Then Throw New ArgumentNullException("responseValidator")
		If commands Is Nothing Then Throw New ArgumentNullException("commands")

		_packetizer = packetizer
		_responseValidator = responseValidator
		_commands = commands
	End Sub

	Private ReadOnly _responseValidator As Func(Of Byte(), Byte(), Boolean)
	Private ReadOnly _commands As IEnumerable(Of Tuple(Of Byte(), T))
	Private ReadOnly _packetizer As Packetizer

	Public Overrides ReadOnly Property Packetizer As Packetizer
		Get
			Return _packetizer
		End Get
	End Property

	Public Overrides Function CheckResponse(command() As Byte, response() As Byte) As Boolean
		Return _responseValidator(command, response)
	End Function

	Protected Overrides Function Execute(methods As IProtocolOperationMethods, cancellationToken As CancellationToken, progress As System.Action(Of T)) As Task
		' Progress for each command is reported before that command is sent. _commands is
		' enumerated again on every execution.
		Return _commands.ForEachAsync(Function(c)
										  progress(c.Item2)
										  Return methods.SendCommand(c.Item1, cancellationToken)
									  End Function, cancellationToken)
	End Function
End Class
End Namespace
