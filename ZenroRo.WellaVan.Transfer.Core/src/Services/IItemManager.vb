Imports System.ServiceModel
Imports ZenroRo.WellaVan.Transfer.Core.Serialization

Namespace Services
    <ServiceContract()>
    Public Interface IItemManager(Of T As TransferItem)
        ''' <summary>
        ''' Adds an item to the database.
        ''' </summary>
        ''' <param name="item">The item to add to the database.</param>
        Sub AddItem(ByVal item As T)

        ''' <summary>
        ''' Gets all possible transfer item types.
        ''' </summary>
        ''' <returns>The set of possible transfer item types.</returns>
        <OperationContract()>
        Function GetItemTypes() As IEnumerable(Of String)

        ''' <summary>
        ''' Gets the specified item.
        ''' </summary>
        ''' <param name="id">The id of the item.</param>
        ''' <returns>The specified item or null.</returns>
        <OperationContract()>
        <UseNetDataContractSerializer()>
        Function GetItem(ByVal id As Guid) As T

        ''' <summary>
        ''' Gets all the known items.
        ''' </summary>
        ''' <returns>A set of all known items.</returns>
        <OperationContract()>
        <UseNetDataContractSerializer()>
        Function GetItems() As IEnumerable(Of T)

        ''' <summary>
        ''' Deletes an item from the database.
        ''' </summary>
        ''' <param name="id">The id of the item to delete.</param>
        <OperationContract()>
        Sub Delete(ByVal id As Guid)

        ''' <summary>
        ''' Renames an item in the database.
        ''' </summary>
        ''' <param name="id">The id of the item to rename.</param>
        ''' <param name="name">The item's new name.</param>
        <OperationContract()>
        Sub Rename(ByVal id As Guid, ByVal name As String)

        ''' <summary>
        ''' Updates an item's info.
        ''' </summary>
        ''' <param name="id">The id of the item to be updated.</param>
        ''' <param name="info">The item's new info.</param>
        <OperationContract()>
        <UseNetDataContractSerializer()>
        Sub UpdateInfo(ByVal id As Guid, ByVal info As Object)
    End Interface
End Namespace
