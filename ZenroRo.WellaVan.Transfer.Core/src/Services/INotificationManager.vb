Imports System.ServiceModel
Imports ZenroRo.WellaVan.Transfer.Core.Serialization
Imports System.Xml.Linq

Namespace Services
    <ServiceContract()>
    Public Interface INotificationManager

        <OperationContract()>
        Function GetConfiguration(ByVal session As XElement) As XElement

        <OperationContract()>
        Sub UpdateConfiguration(ByVal element As XElement)

        ''' <summary>
        ''' Returns an Exception object as data rather than as a fault; unlike the two XML
        ''' operations above, it carries the serializer attribute.
        ''' </summary>
        <OperationContract()>
        <UseNetDataContractSerializer()>
        Function SendTestMessage(ByVal notificationType As String) As Exception
    End Interface
End Namespace
