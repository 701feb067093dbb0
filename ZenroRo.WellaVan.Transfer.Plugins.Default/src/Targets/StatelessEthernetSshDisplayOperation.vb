' Feeds a supplied sequence of OperationCommand values to the SSH display operation, one for each
' MoveNextOperation call, and stops returning True when the sequence is exhausted.
Option Strict Off
Option Explicit On
Option Infer Off

Imports ZenroRo.Debug.Logging
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Plugins.Default.Protocols
Imports ZenroRo.Serial
Imports System.Threading

Namespace Targets

Partial Public NotInheritable Class StatelessEthernetSshDisplayOperation
    Inherits EthernetSshDisplayOperation(Of EthernetSshDisplayTransceiver)

    Private ReadOnly _commandEnumerator As IEnumerator(Of OperationCommand)

    Public Sub New(target As SshNetTargetInfo, owner As EthernetSshDisplayTransceiver, cancel As CancellationToken, progress As IObserver(Of TargetProgressEventArgs), commands As IEnumerable(Of OperationCommand))
        MyBase.New(target, owner, cancel, progress)

        ' The enumerator is taken once here, so commands are pulled lazily and the sequence is
        ' walked only once per instance; an empty sequence makes the first call return False.
        _commandEnumerator = commands.GetEnumerator()
    End Sub

    Protected Overrides Function MoveNextOperation(ByRef current As OperationCommand) As Boolean
        If _commandEnumerator.MoveNext Then
            current = _commandEnumerator.Current
            Return True
        Else
            Return False
        End If
    End Function
End Class

End Namespace
