' Marks a FileTaskSerializer subclass with XmlTaskSerializer "Collection Update", adding no
' behaviour beyond the inherited serializer.
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

Namespace Tasks
    <XmlTaskSerializer("Collection Update")>
    Public NotInheritable Class CollectionSerializer
        Inherits FileTaskSerializer

        Public Sub New()

        End Sub

    End Class
End Namespace
