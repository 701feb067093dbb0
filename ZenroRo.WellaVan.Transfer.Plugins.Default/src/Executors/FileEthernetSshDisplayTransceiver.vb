' Runs file-transfer and display-control operations against one SSH-connected display.
' PerformAsyncOperation hands the caller's operation to a background worker, which wraps it in a
' FileProtocolDisplayOperation. The operation then drives the display through the nested
' TransceiverProtocol, which checks the cancellation token before each command. Every command goes
' through SendCommandWithCompletion, which polls the display's status until it reports completion.
' File transfers first send three status resets, then return observables that turn SFTP progress
' events into FileTransferStatus values. The shared command builder is created once per
' transceiver from the target address.
Imports System.Threading
Imports PluginServices=ZenroRo.WellaVan.Transfer.Service.Plugins
Imports DefaultPlugin=ZenroRo.WellaVan.Transfer.Plugins.[Default]
Imports System.Reactive.Linq
Imports ZenroRo.WellaVan.Transfer.Core
Imports Rebex.Net
Imports System.ServiceModel
Imports System.Text
Imports System.IO
Imports Rebex.Networking
Namespace Executors
	Partial Friend NotInheritable Class FileEthernetSshDisplayTransceiver
		Inherits DefaultPlugin.Targets.EthernetSshDisplayTransceiver
		Public ReadOnly _target As SshNetTargetInfo
		Public ReadOnly _network As SshNetwork
		Private ReadOnly _builder As DefaultPlugin.Targets.SshNetDisplayCommandBuilder

#Region "Construction"
		Public Sub New(network As SshNetwork, target As SshNetTargetInfo)
			MyBase.New(network, target, True)
			_target = target
			_network = network
			' The target address has to convert to a single byte, or construction throws before
			' the builder exists.
			_builder = New DefaultPlugin.Targets.SshNetDisplayCommandBuilder(CByte(target.Address))
		End Sub
#End Region

#Region "Methods"
		''' <summary>
		''' Perform an async operation.
		''' </summary>
		''' <param name="operation">Operation.</param>
		''' <param name="cancel">Cancellation.</param>
		''' <param name="progress">Progress.</param>
		Public Overloads Sub PerformAsyncOperation(operation As Action(Of IEthernetSshTransferProtocol), cancel As CancellationToken, progress As IObserver(Of TargetProgressEventArgs))
			' Both arguments are checked on the caller's thread, so bad input throws here rather
			' than being lost on the worker thread.
			CheckDisposed()
			If operation Is Nothing Then Throw New ArgumentNullException("operation")
			If progress Is Nothing Then Throw New ArgumentNullException("progress")
			Dim worker As New Action(Of Action(Of IEthernetSshTransferProtocol), CancellationToken, IObserver(Of TargetProgressEventArgs))(AddressOf PerformAsyncOperationWorker)
			' The call returns at once and the worker runs on the thread pool. EndInvoke is passed
			' as the completion callback, so each BeginInvoke is paired with its EndInvoke.
			worker.BeginInvoke(operation, cancel, progress, AddressOf worker.EndInvoke, Nothing)
		End Sub
#End Region

#Region "Private Methods"

		Private Sub PerformAsyncOperationWorker(operation As Action(Of IEthernetSshTransferProtocol), cancel As CancellationToken, progress As IObserver(Of TargetProgressEventArgs))
			' A Stop that came first has cancelled the token and disposed this transceiver.
			Try
				' The caller's action is wrapped with this transceiver, the target, the token and
				' the progress observer. It is then handed to the single-argument overload.
				PerformAsyncOperation(New FileProtocolDisplayOperation(Me, _target, cancel, progress, operation))
			Catch ex As ObjectDisposedException When cancel.IsCancellationRequested
			End Try
		End Sub

		Private Overloads Function SendCommand(command As DefaultPlugin.Targets.CommandData) As Byte()
			' The command's own timeout applies only to this send. The Finally block puts back the
			' previous timeout even when the send throws, so later commands keep the usual limit.
			Dim oldTimeout = Timeout
			Timeout = command.Timeout
			Try
				Return SendCommand(command.Data)
			Finally
				Timeout = oldTimeout
			End Try
		End Function

		''' <summary>
		''' The first reply is checked at index 9, so every reply must be at least ten bytes long.
		''' If that byte is not &amp;H32, the method sends status requests until it is, up to 30000
		''' extra requests. If the first reply already matches, no status request is sent.
		''' </summary>
		Private Function SendCommandWithCompletion(command As Byte()) As Byte()
			Dim result = SendCommand(command)
			Dim count = 0
			While result(9) <> &H32 AndAlso count < 30000
				result = SendCommand(_builder.RequestStatus())
				count += 1
			End While

			' The last reply is checked again after the loop ends. This tells a loop that ended on
			' the count limit apart from one that ended on completion.
			If result(9) <> &H32 Then Throw New TimeoutException("A timeout occurred while waiting for the display to execute a command.")
			Return result
		End Function

		Private Function SendFile(localFileName As String, remoteFileName As String, cancel As CancellationToken) As IObservable(Of FileTransferStatus)
			If localFileName Is Nothing Then Throw New ArgumentNullException("localFileName")
			If String.IsNullOrWhiteSpace(localFileName) Then Throw New ArgumentException("Local file name cannot be blank.", "localFileName")
			If Not File.Exists(localFileName) Then Throw New FileNotFoundException("Local file could not be found.", localFileName)
			If remoteFileName Is Nothing Then Throw New ArgumentNullException("remoteFileName")
			If String.IsNullOrWhiteSpace(remoteFileName) Then Throw New ArgumentException("Remote file name cannot be blank.", "remoteFileName")
			' Three status resets go out after all argument checks pass and before the
			' cancellation check, so the display is reset even when the transfer is then skipped.
			SendCommand(_builder.ResetStatus())
			SendCommand(_builder.ResetStatus())
			SendCommand(_builder.ResetStatus())

			' If cancellation was requested, the result is an empty observable that completes at
			' once and starts no transfer.
			Return If(cancel.IsCancellationRequested, Observable.Empty(Of FileTransferStatus)(), SendFileThread(localFileName, remoteFileName))
		End Function

		Private Function ReceiveFile(localFileName As String, remoteFileName As String, cancel As CancellationToken) As PluginServices.IProgressObservable(Of FileTransferStatus, String)
			If localFileName Is Nothing Then Throw New ArgumentNullException("localFileName")
			If String.IsNullOrWhiteSpace(localFileName) Then Throw New ArgumentException("Local file name cannot be blank.", "localFileName")
			If remoteFileName Is Nothing Then Throw New ArgumentNullException("remoteFileName")
			If String.IsNullOrWhiteSpace(remoteFileName) Then Throw New ArgumentException("Remote file name cannot be blank.", "remoteFileName")
			SendCommand(_builder.ResetStatus())
			SendCommand(_builder.ResetStatus())
			SendCommand(_builder.ResetStatus())

			' This mirrors SendFile, except the local file need not exist yet, and a cancelled
			' token yields an empty progress observable.
			Return If(cancel.IsCancellationRequested, PluginServices.ProgressObservable.Empty(Of FileTransferStatus, String)(), ReceiveFileThread(localFileName, remoteFileName))
		End Function

		Public Function ReceiveFileThread(localFileName As String, remoteFileName As String) As PluginServices.IProgressObservable(Of FileTransferStatus, String)
			If localFileName Is Nothing Then Throw New ArgumentNullException("localFileName")
			If String.IsNullOrWhiteSpace(localFileName) Then Throw New ArgumentException("Local Filename cannot be blank.", "localFileName")
			If remoteFileName Is Nothing Then Throw New ArgumentNullException("remoteFileName")
			If String.IsNullOrWhiteSpace(remoteFileName) Then Throw New ArgumentException("Remote Filename cannot be blank.", "remoteFileName")
			' The start time is taken when the observable is built, not when it is subscribed.
			' Every status it produces measures elapsed time from this moment.
			Dim start = DateTime.Now
			' Each SFTP progress event becomes one FileTransferStatus holding the local file name,
			' the bytes transferred and total, and the shared start time.
			Return PluginServices.ProgressObservable.SelectProgress(Of SftpTransferProgressChangedEventArgs, String, FileTransferStatus)(ReceiveFileFromDisplay(localFileName, remoteFileName), Function(e) New FileTransferStatus(localFileName, e.BytesTransferred, e.BytesTotal, start))
		End Function

		Public Function SendFileThread(localFileName As String, remoteFileName As String) As IObservable(Of FileTransferStatus)
			If localFileName Is Nothing Then Throw New ArgumentNullException("localFileName")
			If String.IsNullOrWhiteSpace(localFileName) Then Throw New ArgumentException("Local Filename cannot be blank.", "localFileName")
			If remoteFileName Is Nothing Then Throw New ArgumentNullException("remoteFileName")
			If String.IsNullOrWhiteSpace(remoteFileName) Then Throw New ArgumentException("Remote Filename cannot be blank.", "remoteFileName")
			Dim start = DateTime.Now
			' This is the send counterpart of ReceiveFileThread; it uses a plain Select because
			' the send side returns an ordinary observable.
			Return Observable.Select(Of SftpTransferProgressChangedEventArgs, FileTransferStatus)(SendFileToDisplay(localFileName, remoteFileName), Function(e) New FileTransferStatus(localFileName, e.BytesTransferred, e.BytesTotal, start))
		End Function
#End Region

#Region "Transceiver Protocol"
		''' <summary>
		''' This adapter is what operations see. It routes every display command through the owner's
		''' completion polling and passes its token on to file transfers.
		''' </summary>
		Private NotInheritable Class TransceiverProtocol
			Implements IEthernetSshTransferProtocol
			Private ReadOnly _owner As FileEthernetSshDisplayTransceiver
			Private ReadOnly _cancel As CancellationToken

			Public Sub New(owner As FileEthernetSshDisplayTransceiver, cancel As CancellationToken)
				_owner = owner
				_cancel = cancel
			End Sub

			Private Function SendCommand(command As Byte()) As Byte()
				' Cancellation is checked only before a command starts. A command already waiting
				' on completion runs until the display finishes or the polling limit is reached.
				_cancel.ThrowIfCancellationRequested()
				Return _owner.SendCommandWithCompletion(command)
			End Function

			Public ReadOnly Property Cancelled As CancellationToken Implements IEthernetSshTransferProtocol.Cancelled
				Get
					Return _cancel
				End Get
			End Property

			Public Sub CopyFiles(fileListFileName As String, destination As String) Implements IEthernetSshTransferProtocol.CopyFiles
				SendCommand(_owner._builder.CopyFiles(fileListFileName, destination))
			End Sub

			Public Sub DeleteDirectory(directory As String) Implements IEthernetSshTransferProtocol.DeleteDirectory
				SendCommand(_owner._builder.DeleteDirectory(directory))
			End Sub

			Public Function FindFiles(sourceFileName As String, resultFileName As String, folders As IEnumerable(Of String)) As Integer Implements IEthernetSshTransferProtocol.FindFiles
				' The reply text from index 10 onward, minus the last byte, is read as the
				' found-file count.
				Dim result = SendCommand(_owner._builder.FindFiles(sourceFileName, resultFileName, folders))
				Dim count = 0
				' For a 15-byte reply, bytes 10 to 13 are parsed. If the text is not a number,
				' TryParse fails and the method returns 0.
				Integer.TryParse(Encoding.ASCII.GetString(result, 10, result.Length - 11), count)

				Return count
			End Function

			Public Function ReOpenSshConnection() As Boolean Implements IEthernetSshTransferProtocol.ReOpenSshConnection
				' Connect is called only when the connection is closed. The return value reports
				' the state afterwards, so a failed reconnect returns False unless Connect throws.
				If Not _owner.IsOpen Then _owner.Connect()
				Return _owner.IsOpen
			End Function

			Public Function GetCurrentParams() As DisplayParameters Implements IEthernetSshTransferProtocol.GetCurrentParams
				Dim result = SendCommand(_owner._builder.GetCurrentParams())
				Dim versionText = Encoding.ASCII.GetString(result, 10, result.Length - 11)
				' The reply is split on semicolons and the first two parts build the parameters. A
				' reply with no semicolon has only one part, so indexing the second throws.
				Dim versionParts = versionText.Split(New [Char]() {";"c})
				Return New DisplayParameters(versionParts(0), versionParts(1))
			End Function

			Public Sub MoveDirectory(source As String, destination As String) Implements IEthernetSshTransferProtocol.MoveDirectory
				SendCommand(_owner._builder.MoveDirectory(source, destination))
			End Sub

			Public Function ReceiveFile(localFileName As String, remoteFileName As String) As PluginServices.IProgressObservable(Of FileTransferStatus, String) Implements IEthernetSshTransferProtocol.ReceiveFile
				Return _owner.ReceiveFile(localFileName, remoteFileName, _cancel)
			End Function

			Public Sub RunProgram(fileName As String, args As String) Implements IEthernetSshTransferProtocol.RunProgram
				Dim command = _owner._builder.RunProgram(fileName, args)
				' This uses the same timeout swap as the private SendCommand overload, but the
				' longer limit here also covers every status poll made while waiting for the
				' program.
				Dim oldTimeout = _owner.Timeout
				_owner.Timeout = command.Timeout
				Try
					SendCommand(command.Data)
				Finally
					_owner.Timeout = oldTimeout
				End Try
			End Sub

			Public Function SendFile(localFileName As String, remoteFileName As String) As IObservable(Of FileTransferStatus) Implements IEthernetSshTransferProtocol.SendFile
				' The protocol's token is passed on, so a transfer requested after cancellation
				' returns an empty observable.
				Return _owner.SendFile(localFileName, remoteFileName, _cancel)
			End Function

			Public Sub UnzipFile(fileName As String, destination As String, restoreDirectories As Boolean) Implements IEthernetSshTransferProtocol.UnzipFile
				SendCommand(_owner._builder.UnzipFile(fileName, destination, restoreDirectories))
			End Sub
		End Class
#End Region
	End Class
End Namespace
