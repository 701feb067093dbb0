Imports System.Windows
Imports System.Windows.Controls
Imports ZenroRo.WellaVan.Transfer.Client.LiveData

''' <summary>
''' Picks the editor template of a source from the configurator registered under its Name.
''' </summary>
Public NotInheritable Class ConfiguratorTemplateSelector
    Inherits DataTemplateSelector

    Private ReadOnly _configurators As New Dictionary(Of String, ISourceConfigurator)(StringComparer.Ordinal)

    Public ReadOnly Property Configurators As Dictionary(Of String, ISourceConfigurator)
        Get
            Return _configurators
        End Get
    End Property

    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
        Dim source = TryCast(item, ISourceAddress)
        Dim configurator As ISourceConfigurator = Nothing
        If source IsNot Nothing AndAlso _configurators.TryGetValue(source.Name, configurator) Then
            Return configurator.EditorTemplate
        End If
        Return MyBase.SelectTemplate(item, container)
    End Function

End Class
