Imports System.ComponentModel.Composition
Imports ZenroRo.WellaVan.Transfer.LiveData.Plugins

Namespace Sources

    ''' <summary>
    ''' Live data source provider that reads a source file through an optional transform on an interval.  Generates
    ''' output that can be sent to core data specified in the XML data, else a default will be generated.
    ''' </summary>
    <SourceProvider("Generic")>
    Public NotInheritable Class GenericProvider
        Inherits SourceProvider(Of GenericSource)

        ''' <summary>
        ''' Copies changed settings onto the existing source instead of replacing it; any new
        ''' updatable property must be copied here or updates will drop it.
        ''' </summary>
        Protected Overrides Sub UpdateSpecific(currentSource As GenericSource,
                                               newSource As GenericSource)
            ' Add all properties that will be updated with the update method here.
            currentSource.Input = newSource.Input
            currentSource.Transform = newSource.Transform
        End Sub

    End Class

End Namespace
