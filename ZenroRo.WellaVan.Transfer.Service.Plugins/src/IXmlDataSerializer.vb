' Round-trips its data through an XElement and exposes an ElementName.
Imports System.ComponentModel.Composition
Imports System.Xml.Linq

Public Interface IXmlDataSerializer
    ReadOnly Property ElementName As String
    Function Serialize() As XElement
    Sub Deserialize(data As XElement)
End Interface
