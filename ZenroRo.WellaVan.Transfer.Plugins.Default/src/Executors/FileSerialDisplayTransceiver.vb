' Drives a serial display through the inherited ZModem transceiver, with display commands built by
' a SerialDisplayCommandBuilder bound to the target's one-byte address. PerformAsyncOperation
' returns at once and runs the caller's operation on a thread-pool thread, wrapped in a
' FileProtocolDisplayOperation for this target. The nested TransceiverProtocol exposes the
' commands through ISerialTransferProtocol. It checks the cancellation token before each command
' and polls the display until the command completes. File transfers first reset the display
' status, then send a send or receive command, wait one second, and hand off to the base class's
' ZModem SendFiles or ReceiveFiles. FileTransferStatus is an immutable progress snapshot;
' WithPosition makes each update.
Imports System.IO.Ports
Imports System.Reactive.Linq
Imports System.Threading
Imports ZenroRo.WellaVan.Transfer.Core
Imports System.IO
Imports ZenroRo.WellaVan.Transfer.Plugins.Default.Targets
Imports ZenroRo.WellaVan.Transfer.Plugins.Default.ZModem
Imports System.Text
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

Namespace Executors
    Partial Friend NotInheritable Class FileSerialDisplayTransceiver
        Inherits ZModemTransceiver

        ''' <summary>
        ''' The target passed to the constructor, later handed to each FileProtocolDisplayOperation.
        ''' </summary>
        Private ReadOnly _target As SerialTargetInfo
        ''' <summary>
        ''' Builds every command byte array sent to the display, all addressed to the same target
        ''' address.
        ''' </summary>
        Private ReadOnly _builder As SerialDisplayCommandBuilder

        Public Sub New(port As SerialPort, target As SerialTargetInfo)
            MyBase.New(port)

            Me._target = target
            ' The address is converted to Byte once here, so every command from this transceiver
            ' carries the same address.
            Me._builder = New SerialDisplayCommandBuilder(CType(target.Address, Byte))
        End Sub

        ''' <summary>
        ''' The disposal and argument checks run on the caller's thread, so those errors reach the
        ''' caller directly. The work itself is queued, and this method returns without waiting for
        ''' it.
        ''' </summary>
        Public Overloads Sub PerformAsyncOperation(operation As Action(Of ISerialTransferProtocol), cancel As CancellationToken, progress As IObserver(Of TargetProgressEventArgs))
            CheckDisposed()
            If operation Is Nothing Then Throw New ArgumentNullException("operation")
            If progress Is Nothing Then Throw New ArgumentNullException("progress")

            Dim worker = New Action(Of Action(Of ISerialTransferProtocol), CancellationToken, IObserver(Of TargetProgressEventArgs))(AddressOf PerformAsyncOperationWorker)
            ' The delegate's BeginInvoke runs the worker on a thread-pool thread. The callback
            ' calls EndInvoke to finish the asynchronous call once the worker returns.
            worker.BeginInvoke(operation, cancel, progress, Sub(iar) worker.EndInvoke(iar), Nothing)
        End Sub

        Private Sub PerformAsyncOperationWorker(operation As Action(Of ISerialTransferProtocol), cancel As CancellationToken, progress As IObserver(Of TargetProgressEventArgs))
            ' Runs on the pool thread. It wraps the work in a display operation bound to this
            ' target and hands it to the single-argument overload.
            ' A Stop that came first has cancelled the token and disposed this transceiver.
            Try
                ' An ObjectDisposedException is swallowed only when the token is already
                ' cancelled; any other exception, or one thrown without cancellation, leaves the
                ' worker.
                PerformAsyncOperation(New FileProtocolDisplayOperation(Me, Me._target, cancel, progress, operation))
            Catch ex As ObjectDisposedException When cancel.IsCancellationRequested
            End Try
        End Sub

#Region "TransceiverProtocol Implementation"
        ''' <summary>
        ''' Swaps in the command's own timeout for one exchange. The Finally block restores the
        ''' previous timeout even when the exchange throws.
        ''' </summary>
        Private Overloads Function SendCommand(command As CommandData) As Byte()
            Dim Oldtimeout = Timeout
            Timeout = command.Timeout
            Try
                Return SendCommand(command.Data)
            Finally
                Timeout = Oldtimeout
            End Try
        End Function

        ''' <summary>
        ''' Sends a command, then polls the display for status until the reply has zero at index 6.
        ''' Callers receive the final status reply, not the reply to the original command.
        ''' </summary>
        Private Function SendCommandWithCompletion(command As Byte()) As Byte()
            Dim result = SendCommand(command)
            Dim attempts = 0
            ' Allows at most 30000 status requests. If index 6 is still nonzero after the last
            ' one, the check below throws TimeoutException.
            While result(6) <> 0 AndAlso attempts < 30000
                result = SendCommand(Me._builder.RequestStatus())
                attempts += 1
            End While
            If result(6) <> 0 Then
                Throw New TimeoutException("A timeout occurred while waiting for the display to execute a command.")
            End If
            Return result
        End Function

        ''' <summary>
        ''' The local file must exist before anything is sent. The remote name only has to be
        ''' non-blank.
        ''' </summary>
        Private Function SendFile(localFileName As String, remoteFileName As String, cancel As CancellationToken) As IObservable(Of FileTransferStatus)
            If localFileName Is Nothing Then Throw New ArgumentNullException("localFileName")
            If String.IsNullOrWhiteSpace(localFileName) Then
                Throw New ArgumentException("Local file name cannot be blank.", "localFileName")
            End If
            If Not File.Exists(localFileName) Then Throw New FileNotFoundException("Local file could not be found.", localFileName)

            If remoteFileName Is Nothing Then Throw New ArgumentNullException("remoteFileName")
            If String.IsNullOrWhiteSpace(remoteFileName) Then
                Throw New ArgumentException("Remote file name cannot be blank.", "remoteFileName")
            End If

            ' The reset command is sent three times in a row. All three go out before the
            ' cancellation check, so a cancelled call still resets the display status.
            SendCommand(Me._builder.ResetStatus())
            SendCommand(Me._builder.ResetStatus())
            SendCommand(Me._builder.ResetStatus())


            ' A cancellation seen here returns an empty sequence before the send command goes out.
            If cancel.IsCancellationRequested Then Return Observable.Empty(Of FileTransferStatus)()

            SendCommand(Me._builder.SendFile(remoteFileName))

            ' Waits one second after the send command, then sets SendRz and starts the ZModem send
            ' of the single local file.
            Thread.Sleep(1000)
            SendRz = True
            Return SendFiles({localFileName}, FileManagement.match)
        End Function

        ''' <summary>
        ''' Validates the same way as SendFile, except that the local file is not required to exist.
        ''' </summary>
        Private Function ReceiveFile(localFileName As String, remoteFileName As String, cancel As CancellationToken) As IProgressObservable(Of FileTransferStatus, String)
            If localFileName Is Nothing Then Throw New ArgumentNullException("localFileName")
            If String.IsNullOrWhiteSpace(localFileName) Then
                Throw New ArgumentException("Local file name cannot be blank.", "localFileName")
            End If

            If remoteFileName Is Nothing Then Throw New ArgumentNullException("remoteFileName")
            If String.IsNullOrWhiteSpace(remoteFileName) Then
                Throw New ArgumentException("Remote file name cannot be blank.", "remoteFileName")
            End If

            SendCommand(Me._builder.ResetStatus())
            SendCommand(Me._builder.ResetStatus())
            SendCommand(Me._builder.ResetStatus())
            ' Unlike SendFile, the receive command is sent before the cancellation check. A
            ' cancellation at that point still leaves the command issued, and returns an empty
            ' progress observable.
            SendCommand(Me._builder.ReceiveFile(remoteFileName))

            If cancel.IsCancellationRequested Then Return ProgressObservable.Empty(Of FileTransferStatus, String)()

            Thread.Sleep(1000)
            SendRz = True
            ' Only the directory part of localFileName is passed on, so the received files land in
            ' that directory under the names the transfer supplies.
            Return ReceiveFiles(Path.GetDirectoryName(localFileName))
        End Function

        ''' <summary>
        ''' Gives an operation the ISerialTransferProtocol surface over its owner transceiver. Each
        ''' instance is bound to a single cancellation token.
        ''' </summary>
        Private NotInheritable Class TransceiverProtocol
            Implements ISerialTransferProtocol

            Private ReadOnly _owner As FileSerialDisplayTransceiver
            Private ReadOnly _cancel As CancellationToken

            Public Sub New(owner As FileSerialDisplayTransceiver, cancel As CancellationToken)
                Me._owner = owner
                Me._cancel = cancel
            End Sub

            ''' <summary>
            ''' Checks cancellation before every command, so a cancelled operation fails with
            ''' OperationCanceledException before anything more is sent. Once a command is sent, the
            ''' completion poll is not interrupted.
            ''' </summary>
            Private Function SendCommand(command As Byte()) As Byte()
                Me._cancel.ThrowIfCancellationRequested()
                Return Me._owner.SendCommandWithCompletion(command)
            End Function

            Public ReadOnly Property Cancelled As System.Threading.CancellationToken Implements ISerialTransferProtocol.Cancelled
                Get
                    Return Me._cancel
                End Get
            End Property

            Public Sub CopyFiles(fileListFileName As String, destination As String) Implements ISerialTransferProtocol.CopyFiles
                SendCommand(Me._owner._builder.CopyFiles(fileListFileName, destination))
            End Sub

            Public Sub DeleteDirectory(directory As String) Implements ISerialTransferProtocol.DeleteDirectory
                SendCommand(Me._owner._builder.DeleteDirectory(directory))
            End Sub

            Public Function FindFiles(sourceFileName As String, resultFileName As String, _
                                      folders As IEnumerable(Of String)) As Integer _
                Implements ISerialTransferProtocol.FindFiles
                Dim result = SendCommand(Me._owner._builder.FindFiles(sourceFileName, resultFileName, folders))
                Dim fileCount = 0
                ' The count is read as ASCII text from index 7 up to, but not including, the last
                ' byte. For example, a 12-byte reply yields the 4 characters at indexes 7 to 10.
                ' Text that doesn't parse gives 0.
                Int32.TryParse(Encoding.ASCII.GetString(result, 7, result.Length - 8), fileCount)
                Return fileCount
            End Function


            Public Function GetCurrentParams() As DisplayParameters Implements ISerialTransferProtocol.GetCurrentParams
                Dim result = SendCommand(Me._owner._builder.GetCurrentParams())
                ' The payload layout is the same as for FindFiles. The text must hold at least one
                ' ';', otherwise fields(1) throws IndexOutOfRangeException. Fields after the second
                ' are ignored.
                Dim fields = Encoding.ASCII.GetString(result, 7, result.Length - 8).Split(";"c)
                Return New DisplayParameters(fields(0), fields(1))

            End Function


            Public Sub MoveDirectory(source As String, destination As String) Implements ISerialTransferProtocol.MoveDirectory
                SendCommand(Me._owner._builder.MoveDirectory(source, destination))
            End Sub

            Public Function ReceiveFile(localFileName As String, remoteFileName As String) As IProgressObservable(Of FileTransferStatus, String) Implements ISerialTransferProtocol.ReceiveFile
                Return Me._owner.ReceiveFile(localFileName, remoteFileName, Me._cancel)
            End Function

            Public Sub RunProgram(fileName As String, args As String) Implements ISerialTransferProtocol.RunProgram
                Dim command = Me._owner._builder.RunProgram(fileName, args)
                ' The command's timeout stays in force for the whole completion poll, so the
                ' status requests also use it. The owner's previous timeout comes back in Finally.
                Dim oldTimeout = Me._owner.Timeout
                Me._owner.Timeout = command.Timeout

                Try
                    SendCommand(command.Data)
                Finally
                    Me._owner.Timeout = oldTimeout
                End Try
            End Sub

            Public Function SendFile(localFileName As String, remoteFileName As String) As IObservable(Of FileTransferStatus) Implements ISerialTransferProtocol.SendFile
                Return Me._owner.SendFile(localFileName, remoteFileName, Me._cancel)
            End Function

            Public Sub UnzipFile(fileName As String, destination As String, restoreDirectories As Boolean) Implements ISerialTransferProtocol.UnzipFile
                SendCommand(Me._owner._builder.UnzipFile(fileName, destination, restoreDirectories))
            End Sub
        End Class
#End Region
    End Class

    ''' <summary>
    ''' Represents the current status of a file transfer.
    ''' </summary>
    Public NotInheritable Class FileTransferStatus
        ''' <summary>
        ''' Every field is set once in the constructor, so an instance never changes. Progress moves
        ''' on through new objects from WithPosition.
        ''' </summary>
        Private ReadOnly _fileName As String
        Private ReadOnly _position As Long
        Private ReadOnly _length As Long
        Private ReadOnly _startTime As Date

        ''' <summary>
        ''' Creates a new file transfer status.
        ''' </summary>
        ''' <param name="fileName">The name of the file which is being transferred.</param>
        ''' <param name="position">The current position of the transfer.</param>
        ''' <param name="length">The total length of the file.</param>
        ''' <param name="startTime">The time when the transfer was started.</param>
        Public Sub New(fileName As String, position As Long, length As Long, startTime As Date)
            ' Position is not checked against length. A position past the end is accepted, and
            ' TimeRemaining then returns Nothing.
            If position < 0 Then Throw New ArgumentException("Position cannot be negative.", "position")
            If length <= 0 Then Throw New ArgumentException("Length must be positive or null.", "length")
            ' The check compares against the local clock at construction time, and WithPosition
            ' runs it again for each new object.
            If startTime > Date.Now Then Throw New ArgumentException("Start time cannot be in the future.", "startTime")

            Me._fileName = fileName
            Me._position = position
            Me._length = length
            Me._startTime = startTime
        End Sub

        ''' <summary>
        ''' Gets the name of the file which is being transferred.
        ''' </summary>
        Public ReadOnly Property FileName As String
            Get
                Return Me._fileName
            End Get
        End Property

        ''' <summary>
        ''' Gets the current position of the transfer.
        ''' </summary>
        Public ReadOnly Property Position As Long
            Get
                Return Me._position
            End Get
        End Property

        ''' <summary>
        ''' Gets the total length of the file.
        ''' </summary>
        Public ReadOnly Property Length As Long
            Get
                Return Me._length
            End Get
        End Property

        ''' <summary>
        ''' Gets the percent completion of the transfer.
        ''' </summary>
        Public ReadOnly Property PercentComplete As Double
            Get
                If Me._length = 0 Then Return 0
                ' For example, position 250 of length 1000 gives 100 * 250 / 1000 = 25.
                Return 100 * Me._position / Me._length
            End Get
        End Property

        ''' <summary>
        ''' Gets the time when the transfer was started.
        ''' </summary>
        Public ReadOnly Property StartTime As Date
            Get
                Return Me._startTime
            End Get
        End Property

        ''' <summary>
        ''' Gets the estimate of time remaining in the transfer.
        ''' </summary>
        Public ReadOnly Property TimeRemaining As TimeSpan?
            Get
                ' No estimate is possible before any bytes have moved, or once the position runs
                ' past the length.
                If Me._position = 0 OrElse Me._position > Me._length Then Return Nothing
                ' Scales the elapsed time by the fraction still left. For example, 10 s elapsed at
                ' position 250 of 1000 gives 10 * (1000 / 250 - 1) = 30 s, floored to whole
                ' seconds.
                Return TimeSpan.FromSeconds(Math.Floor((Date.Now - Me._startTime).TotalSeconds * (CDbl(Me._length) / Me._position - 1)))
            End Get
        End Property

        ''' <summary>
        ''' Produces a new object with the same file name, total length, start time, and a new position.
        ''' </summary>
        ''' <param name="newPosition">The new current position of the resultant object.</param>
        Public Function WithPosition(newPosition As Long) As FileTransferStatus
            ' Goes through the constructor, so the new position is validated the same way as the
            ' original.
            Return New FileTransferStatus(Me._fileName, newPosition, Me._length, Me._startTime)
        End Function
    End Class

End Namespace
