' Marks a FileTaskProvider subclass with TaskInfoProvider "Code Update", adding no behaviour of
' its own.
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

Namespace Tasks
    <TaskInfoProvider("Code Update")>
    Public Class CodeUpdateProvider
        Inherits FileTaskProvider

        Public Sub New()

        End Sub

    End Class
End Namespace
