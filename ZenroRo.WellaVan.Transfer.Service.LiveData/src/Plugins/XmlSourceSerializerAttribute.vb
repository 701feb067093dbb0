' Marks a class for MEF export under the IXmlSourceSerializer contract, handing the given name to
' the shared source metadata base attribute.
Imports System.ComponentModel.Composition

Namespace Plugins

    ''' <summary>
    ''' Exports a plugin provider type.
    ''' </summary>
    <MetadataAttribute>
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=False)>
    Public NotInheritable Class XmlSourceSerializerAttribute
        Inherits SourceMetadataAttribute

        Public Sub New(name As String)
            MyBase.New(GetType(IXmlSourceSerializer), name)
        End Sub

    End Class

End Namespace
