Imports System.ServiceModel
Imports ZenroRo.WellaVan.Transfer.Core.Serialization

Namespace Services
    ''' <summary>
    ''' Receives notifications from an IItemManager.
    ''' </summary>
    Public Interface ITargetEventSink
        Inherits IItemEventSink

        ''' <summary>
        ''' Notifies the sink that a group has had a child added.
        ''' </summary>
        ''' <param name="groupId">The group's id.</param>
        ''' <param name="childId">The child's id.</param>
        <OperationContract(IsOneWay:=True)>
        Sub GroupChildAdded(ByVal groupId As Guid, ByVal childId As Guid)

        ''' <summary>
        ''' Notifies the sink that a group has had a child removed.
        ''' </summary>
        ''' <param name="groupId">The group's id.</param>
        ''' <param name="childId">The child's id.</param>
        <OperationContract(IsOneWay:=True)>
        Sub GroupChildRemoved(ByVal groupId As Guid, ByVal childId As Guid)
    End Interface
End Namespace
