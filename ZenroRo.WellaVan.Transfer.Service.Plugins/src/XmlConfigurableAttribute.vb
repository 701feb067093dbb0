Imports System.ComponentModel.Composition

''' <summary>
''' Exports the class as an IXmlConfigurable, whose settings the service saves.
''' </summary>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)>
Public NotInheritable Class XmlConfigurableAttribute
    Inherits ExportAttribute

    Public Sub New()
        MyBase.New(GetType(IXmlConfigurable))
    End Sub
End Class
