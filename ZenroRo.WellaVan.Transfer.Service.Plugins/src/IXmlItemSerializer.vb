' Converts untyped info for a TransferItem type to and from an XElement.
Imports System.Xml.Linq
Imports ZenroRo.WellaVan.Transfer.Core

Public Interface IXmlItemSerializer(Of T As TransferItem)
    Function Serialize(info As Object) As XElement
    Function Deserialize(data As XElement) As Object
End Interface
