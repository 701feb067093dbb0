Imports System.ServiceModel
Imports ZenroRo.WellaVan.Transfer.Core.Serialization

Namespace Services
    ''' <summary>
    ''' A session is required because the callback contract ties replies to the caller's channel.
    ''' Discover returns nothing, so progress, errors and completion arrive only through
    ''' ITargetDiscoveryCallback on that session.
    ''' </summary>
    <ServiceContract(SessionMode:=SessionMode.Required,
                     CallbackContract:=GetType(ITargetDiscoveryCallback))>
    Public Interface ITargetDiscovery
        <OperationContract(IsOneWay:=True)>
        <UseNetDataContractSerializer()>
        Sub Discover(ByVal parameters As IEnumerable(Of TargetDiscoveryParameters))
    End Interface

    Public Interface ITargetDiscoveryCallback
        <OperationContract(IsOneWay:=True)>
        <UseNetDataContractSerializer()>
        Sub OnProgress(ByVal progress As String)

        ''' <summary>
        ''' Errors come back as Exception objects through this callback rather than as faults.
        ''' </summary>
        <OperationContract(IsOneWay:=True)>
        <UseNetDataContractSerializer()>
        Sub OnError(ByVal [error] As Exception)

        <OperationContract(IsOneWay:=True)>
        <UseNetDataContractSerializer()>
        Sub OnCompleted()
    End Interface
End Namespace
