Imports System.Reactive.Linq
Imports System.Reactive.Disposables

Namespace Communication
Partial Public Class ProtocolTransceiver
	Partial Private NotInheritable Class PendingCommand
		''' <summary>
		''' Subscribes first to the operation's packets, so the reply is claimed before the
		''' unsolicited subscriber sees it. SendCommand writes the first try; every time-out
		''' without a reply writes the command again, until the operation's MaxTries are used up.
		''' </summary>
		Public Sub New(owner As ProtocolTransceiver, command As Byte(), operation As RunningOperation)
			_command = command
			_checker = AddressOf operation.Operation.CheckResponse
			_task = New TaskCompletionSource(Of Byte())()
			_cleanup = New CompositeDisposable()

			Dim maxTries = operation.Operation.MaxTries
			Dim timeout = operation.Operation.Timeout
			_cleanup.Add(Disposable.Create(AddressOf owner.ClearCommand))
			_cleanup.Add(operation.Packets.SubscribeFirst(HandlingObserver.Create(Of IList(Of Byte))(AddressOf Check, AddressOf SetError)))
			' Tick n means try n + 1 went unanswered.
			_cleanup.Add(Observable.Timer(timeout, timeout).Subscribe(Sub(tick)
																		If tick + 1 >= maxTries Then
																			SetError(New TimeoutException("The maximum amount of tries has been reached."))
																			Return
																		End If
																		Try
																			owner._io.Write(_command)
																		Catch ex As Exception
																			SetError(ex)
																		End Try
																	End Sub))
		End Sub
	End Class
End Class
End Namespace
