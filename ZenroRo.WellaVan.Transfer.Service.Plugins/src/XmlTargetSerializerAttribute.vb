Imports System.ComponentModel.Composition
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Plugins

''' <summary>
''' Exports an IXmlItemSerializer(Of Target) for one target type.
''' </summary>
<MetadataAttribute>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)>
Public NotInheritable Class XmlTargetSerializerAttribute
    Inherits TransferItemMetadataAttribute

    Public Sub New(type As String)
        MyBase.New(GetType(IXmlItemSerializer(Of Target)), type)
    End Sub
End Class
