' Runs a caller-supplied action once, against a TransceiverProtocol wrapping the owning SSH
' transceiver and the cancellation token, instead of stepping through a list of commands. The
' action is invoked only from inside MoveNextOperation, so it runs when that method is first
' called.
Option Strict Off
Option Explicit On

Imports ZenroRo.Debug.Logging
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Plugins.Default.Targets
Imports ZenroRo.Serial
Imports System.Threading

Namespace Executors

Partial Friend NotInheritable Class FileEthernetSshDisplayTransceiver

    Inherits EthernetSshDisplayTransceiver

    Partial Private NotInheritable Class FileProtocolDisplayOperation
        Inherits EthernetSshDisplayOperation(Of FileEthernetSshDisplayTransceiver)

        Private ReadOnly _cancel As CancellationToken
        Private ReadOnly _operation As Action(Of IEthernetSshTransferProtocol)
        ''' <summary>
        ''' False until the first MoveNextOperation call; after that, each call returns False at
        ''' once.
        ''' </summary>
        Private _haveExecutedOperation As Boolean

        Public Sub New(owner As FileEthernetSshDisplayTransceiver, target As SshNetTargetInfo, cancel As CancellationToken, progress As IObserver(Of TargetProgressEventArgs), operation As Action(Of IEthernetSshTransferProtocol))
            MyBase.New(target, owner, cancel, progress)

            _cancel = cancel
            _operation = operation
        End Sub
        Protected Overrides Function MoveNextOperation(ByRef current As OperationCommand) As Boolean
            If _haveExecutedOperation Then
                Return False
            Else
                ' Set before the action runs, so a later call does not run a throwing action
                ' again.
                _haveExecutedOperation = True

                _operation(New TransceiverProtocol(Owner, _cancel))

                Return False
            End If
        End Function
    End Class
End Class

End Namespace
