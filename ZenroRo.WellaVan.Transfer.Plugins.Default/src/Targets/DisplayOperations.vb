Imports System.ComponentModel
Imports System.Threading
Imports ZenroRo.Serial
Imports ZenroRo.WellaVan.Transfer.Core

Namespace Targets

    ''' <summary>
    ''' Runs the commands of a derived class on a serial display transceiver, reporting each command's
    ''' status, and the end or the error, to the progress observer. Cancelling stops before the next
    ''' command.
    ''' </summary>
    Public MustInherit Class SerialDisplayOperation(Of T As Class)
        Implements ISerialOperation

        Private ReadOnly _operation As DisplayOperation(Of T, SerialTargetInfo)
        Private ReadOnly _opening As Queue(Of OperationCommand)
        Private ReadOnly _closing As Queue(Of OperationCommand)
        Private _done As Boolean

        Protected Sub New(target As SerialTargetInfo, owner As T, cancel As CancellationToken, progress As IObserver(Of TargetProgressEventArgs))
            _operation = New DisplayOperation(Of T, SerialTargetInfo)(target, owner, cancel, progress)
            _opening = New Queue(Of OperationCommand)(ChannelCommands(target, True))
            _closing = New Queue(Of OperationCommand)(ChannelCommands(target, False))
        End Sub

        ''' <summary>
        ''' Opens the hub and bank channels that lead to the target, or closes them again. Behind a
        ''' hub the target's bank is the hub channel, and the board on that channel is bank 1.
        ''' </summary>
        Private Shared Function ChannelCommands(target As SerialTargetInfo, opening As Boolean) As List(Of OperationCommand)
            Dim commands As New List(Of OperationCommand)
            If target Is Nothing OrElse target.Bank = 0 Then Return commands
            Dim hub = target.Network IsNot Nothing AndAlso target.Network.IsHub
            Dim bank = CByte(If(hub, 1, target.Bank))
            If opening Then
                If hub Then commands.Add(New OperationCommand(BankBoardCommand.OpenChannel(BankBoardCommand.HubBank, CByte(target.Bank)), 0, String.Format(Globalization.CultureInfo.InvariantCulture, "Opening hub channel {0}.", target.Bank)))
                commands.Add(New OperationCommand(BankBoardCommand.OpenChannel(bank, CByte(target.Channel)), 0, String.Format(Globalization.CultureInfo.InvariantCulture, "Opening bank {0} channel {1}.", bank, target.Channel)))
            Else
                commands.Add(New OperationCommand(BankBoardCommand.CloseMux(bank), 100, String.Format(Globalization.CultureInfo.InvariantCulture, "Closing bank {0}.", bank)))
                If hub Then commands.Add(New OperationCommand(BankBoardCommand.CloseMux(BankBoardCommand.HubBank), 100, "Closing hub."))
            End If
            Return commands
        End Function

        Protected ReadOnly Property Owner As T
            Get
                Return _operation.Owner
            End Get
        End Property

        Protected ReadOnly Property Target As SerialTargetInfo
            Get
                Return _operation.Target
            End Get
        End Property

        Protected MustOverride Function MoveNextOperation(ByRef current As OperationCommand) As Boolean

        Public ReadOnly Property Current As OperationCommand Implements IEnumerator(Of OperationCommand).Current
            Get
                Return _operation.Current
            End Get
        End Property

        Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
            Get
                Return _operation.Current
            End Get
        End Property

        ''' <summary>
        ''' The target's channels are opened before the commands of the derived class and closed
        ''' after them.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            If _opening.Count > 0 Then
                _operation.Current = _opening.Dequeue()
                Return True
            End If
            If Not _done Then
                If _operation.MoveNext(AddressOf MoveNextOperation) Then Return True
                _done = True
            End If
            If _closing.Count = 0 Then Return False
            _operation.Current = _closing.Dequeue()
            Return True
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            Throw New NotSupportedException()
        End Sub

        Public Overridable Sub ProcessResponse(command() As Byte, response() As Byte) Implements ISerialOperation.ProcessResponse
        End Sub

        Public Sub OnProgressChanged(e As ProgressMessageEventArgs) Implements ISerialOperation.OnProgressChanged
            _operation.OnProgressChanged(e)
        End Sub

        Public Sub OnCompleted(e As AsyncCompletedEventArgs) Implements ISerialOperation.OnCompleted
            _operation.OnCompleted(e)
        End Sub

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' The same for an Ethernet display reached by SSH.
    ''' </summary>
    Public MustInherit Class EthernetSshDisplayOperation(Of T As Class)
        Implements IEthernetSshOperation

        Private ReadOnly _operation As DisplayOperation(Of T, SshNetTargetInfo)

        Protected Sub New(target As SshNetTargetInfo, owner As T, cancel As CancellationToken, progress As IObserver(Of TargetProgressEventArgs))
            _operation = New DisplayOperation(Of T, SshNetTargetInfo)(target, owner, cancel, progress)
        End Sub

        Protected ReadOnly Property Owner As T
            Get
                Return _operation.Owner
            End Get
        End Property

        Protected ReadOnly Property Target As SshNetTargetInfo
            Get
                Return _operation.Target
            End Get
        End Property

        Protected MustOverride Function MoveNextOperation(ByRef current As OperationCommand) As Boolean

        Public ReadOnly Property Current As OperationCommand Implements IEnumerator(Of OperationCommand).Current
            Get
                Return _operation.Current
            End Get
        End Property

        Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
            Get
                Return _operation.Current
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Return _operation.MoveNext(AddressOf MoveNextOperation)
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            Throw New NotSupportedException()
        End Sub

        Public Overridable Sub ProcessResponse(command() As Byte, response() As Byte) Implements IEthernetSshOperation.ProcessResponse
        End Sub

        Public Sub OnProgressChanged(e As ProgressMessageEventArgs) Implements IProgress(Of ProgressMessageEventArgs).OnProgressChanged
            _operation.OnProgressChanged(e)
        End Sub

        Public Sub OnCompleted(e As AsyncCompletedEventArgs) Implements IEthernetSshOperation.OnCompleted
            _operation.OnCompleted(e)
        End Sub

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Friend Delegate Function MoveNextOperationHandler(ByRef current As OperationCommand) As Boolean

    ''' <summary>
    ''' What the serial and the SSH display operations share.
    ''' </summary>
    Friend NotInheritable Class DisplayOperation(Of TOwner As Class, TTarget As Class)
        Public ReadOnly Target As TTarget
        Public ReadOnly Owner As TOwner
        Private ReadOnly _cancel As CancellationToken
        Private ReadOnly _progress As IObserver(Of TargetProgressEventArgs)
        Public Current As OperationCommand

        Public Sub New(target As TTarget, owner As TOwner, cancel As CancellationToken, progress As IObserver(Of TargetProgressEventArgs))
            If owner Is Nothing Then Throw New ArgumentNullException("owner")
            If progress Is Nothing Then Throw New ArgumentNullException("progress")
            Me.Target = target
            Me.Owner = owner
            _cancel = cancel
            _progress = progress
        End Sub

        Public Function MoveNext(moveNextOperation As MoveNextOperationHandler) As Boolean
            If _cancel.IsCancellationRequested Then Return False
            Return moveNextOperation(Current)
        End Function

        Public Sub OnProgressChanged(e As ProgressMessageEventArgs)
            _progress.OnNext(New TargetProgressEventArgs(If(e.Message, String.Empty), TransferStatus.Working))
        End Sub

        ''' <summary>
        ''' A failure is reported as the target's error status, as the executors report theirs,
        ''' and the operation then ends.
        ''' </summary>
        Public Sub OnCompleted(e As AsyncCompletedEventArgs)
            If e.Error IsNot Nothing Then _progress.OnNext(New TargetProgressEventArgs(e.Error))
            _progress.OnCompleted()
        End Sub
    End Class

End Namespace
