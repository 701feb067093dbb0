' Serial version of the stateless operation: each MoveNextOperation call advances to the next
' supplied OperationCommand and hands it out through current.
Option Strict Off
Option Explicit On
Option Infer Off

Imports ZenroRo.Debug.Logging
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.Serial
Imports System.Threading

Namespace Targets

Partial Public NotInheritable Class StatelessSerialDisplayOperation
    Inherits SerialDisplayOperation(Of SerialDisplayTransceiver)

    Private ReadOnly _commandEnumerator As IEnumerator(Of OperationCommand)

    Public Sub New(target As SerialTargetInfo, owner As SerialDisplayTransceiver, cancel As CancellationToken, progress As IObserver(Of TargetProgressEventArgs), commands As IEnumerable(Of OperationCommand))
        MyBase.New(target, owner, cancel, progress)

        _commandEnumerator = commands.GetEnumerator()
    End Sub

    Protected Overrides Function MoveNextOperation(ByRef current As OperationCommand) As Boolean
        If _commandEnumerator.MoveNext Then
            current = _commandEnumerator.Current
            Return True
        Else
            ' When the commands run out, current is left unassigned and False is returned.
            Return False
        End If
    End Function
End Class

End Namespace
