' Marks a FileTaskSerializer subclass with XmlTaskSerializer "Code Update", adding no behaviour
' beyond the inherited serializer.
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

Namespace Tasks
    <XmlTaskSerializer("Code Update")>
    Public NotInheritable Class CodeUpdateSerializer
        Inherits FileTaskSerializer

        Public Sub New()

        End Sub

    End Class
End Namespace
