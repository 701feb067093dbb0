' XML configuration under a named element, whose Serialize and Deserialize both receive a session
' element.
Imports System.ComponentModel.Composition
Imports System.Xml.Linq

Public Interface IXmlConfigurable
    ReadOnly Property ElementName As String
    Function Serialize(session As XElement) As XElement
    Sub Deserialize(data As XElement, session As XElement)
End Interface
