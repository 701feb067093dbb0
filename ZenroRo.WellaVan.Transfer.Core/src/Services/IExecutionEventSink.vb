Imports System.ServiceModel
Imports ZenroRo.WellaVan.Transfer.Core.Serialization

Namespace Services
    Public Interface IExecutionEventSink

        ''' <summary>
        ''' Both callbacks are one-way, so the sender does not wait for a reply and does not see any
        ''' error raised on the receiving side.
        ''' </summary>
        <OperationContract(IsOneWay:=True)>
        <UseNetDataContractSerializer()>
        Sub TaskStatusUpdated(ByVal e As TaskStatusEventArgs)

        <OperationContract(IsOneWay:=True)>
        <UseNetDataContractSerializer()>
        Sub TransferProgressUpdated(ByVal e As TransferProgressEventArgs)
    End Interface
End Namespace
