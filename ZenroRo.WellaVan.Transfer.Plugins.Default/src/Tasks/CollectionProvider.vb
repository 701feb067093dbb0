' Marks a FileTaskProvider subclass with TaskInfoProvider "Collection Update", adding no behaviour
' beyond the inherited provider.
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

Namespace Tasks
    <TaskInfoProvider("Collection Update")>
    Public NotInheritable Class CollectionProvider
        Inherits FileTaskProvider

        Public Sub New()
        End Sub
    End Class
End Namespace
