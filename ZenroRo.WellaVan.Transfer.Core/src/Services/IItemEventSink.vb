Imports System.ServiceModel
Imports ZenroRo.WellaVan.Transfer.Core.Serialization

Namespace Services
    ''' <summary>
    ''' Receives notifications from an IItemManager.
    ''' </summary>
    Public Interface IItemEventSink
        ''' <summary>
        ''' Notifies the sink that an item has been added.
        ''' </summary>
        ''' <param name="id">The id of the added item.</param>
        <OperationContract(IsOneWay:=True)>
        Sub OnAdded(ByVal id As Guid)

        ''' <summary>
        ''' Notifies the sink that an item has been removed.
        ''' </summary>
        ''' <param name="id">The id of the removed item.</param>
        <OperationContract(IsOneWay:=True)>
        Sub OnRemoved(ByVal id As Guid)

        ''' <summary>
        ''' Notifies the sink that an item has some property change.
        ''' </summary>
        ''' <param name="id">The id of the item.</param>
        ''' <param name="propertyName">The property name.</param>
        ''' <param name="newValue">The item's new value.</param>
        <OperationContract(IsOneWay:=True)>
        <UseNetDataContractSerializer()>
        Sub OnItemPropertyChanged(ByVal id As Guid,
                                  ByVal propertyName As String,
                                  ByVal newValue As Object)

        ''' <summary>
        ''' Notifies the sink that an item's info has been changed.
        ''' </summary>
        ''' <param name="itemId">The item's id.</param>
        ''' <param name="propertyName">The property name.</param>
        ''' <param name="newValue">The info's new value.</param>
        <OperationContract(IsOneWay:=True)>
        <UseNetDataContractSerializer()>
        Sub OnInfoPropertyChanged(ByVal itemId As Guid,
                                  ByVal propertyName As String,
                                  ByVal newValue As Object)
    End Interface
End Namespace
