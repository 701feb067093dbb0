Imports System.ServiceModel
Imports ZenroRo.WellaVan.Transfer.Core.Serialization

Namespace Services
''' <summary>
''' A manager for target tests.
''' </summary>
<ServiceContract(SessionMode:=SessionMode.Required, CallbackContract:=GetType(ITargetTestCallback))>
Public Interface ITargetTest
    ''' <summary>
    ''' Start testing a target.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub StartTest(target As Guid)


    ''' <summary>
    ''' Stop testing a target.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub StopTest(target As Guid)
End Interface

''' <summary>
''' Target test callback.
''' </summary>
Public Interface ITargetTestCallback
    ''' <summary>
    ''' The test status has changed.
    ''' </summary>
    <OperationContract(IsOneWay:=True), UseNetDataContractSerializer>
    Sub StatusChanged(status As TestStatusEventArgs)

    <OperationContract(IsOneWay:=True), UseNetDataContractSerializer>
    Sub OnError([error] As Exception)

    ''' <summary>
    ''' The test has completed.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub OnCompleted()

End Interface
End Namespace
