Imports System.ServiceModel
Imports ZenroRo.WellaVan.Transfer.Core.Serialization

Namespace Services
''' <summary>
''' A manager of targets.
''' </summary>
<ServiceContract>
Public Interface ITargetManager
    Inherits IItemManager(Of Target)


    ''' <summary>
    ''' Creates a target.
    ''' </summary>
    <OperationContract, UseNetDataContractSerializer>
    Function Create(type As String, name As String, info As Object) As Target


    ''' <summary>
    ''' Creates a target group.
    ''' </summary>
    <OperationContract, UseNetDataContractSerializer>
    Function CreateGroup(name As String, children As IEnumerable(Of Guid)) As TargetGroup

    ''' <summary>
    ''' Set the children.
    ''' </summary>
    <OperationContract>
    Sub UpdateChildren(groupId As Guid, newChildren As IEnumerable(Of Guid))

End Interface
End Namespace
