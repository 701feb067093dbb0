Imports System.Windows
Imports ZenroRo.WellaVan.Transfer.Client.Plugins
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.LiveData

Namespace Global.ZenroRo.WellaVan.Transfer.Client.LiveData

    ''' <summary>
    ''' Client side support for one kind of Live Data source. Exported with ISourceMetadata, whose
    ''' Name is the Name of the sources it handles.
    ''' </summary>
    Public Interface ISourceConfigurator

        Function CreateLocal() As ISourceAddress

        Function Copy(source As ISourceAddress) As ISourceAddress

        Function Check(source As ISourceAddress) As CheckResult

        Function GetTaskFiles(source As ISourceAddress) As IEnumerable(Of TaskFile)

        ''' <summary>
        ''' Template that edits one source in the task editor. Buttons in it run the GoToPage
        ''' command with the source as parameter and Tag "Input" or "Transform" to test it.
        ''' </summary>
        ReadOnly Property EditorTemplate As DataTemplate

    End Interface

End Namespace
