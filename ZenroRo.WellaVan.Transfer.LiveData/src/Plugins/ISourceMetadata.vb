Namespace Plugins

''' <summary>
''' Interface for the metadata used for exporting sources.
''' </summary>
Public Interface ISourceMetadata

    ''' <summary>
    ''' The unique name of the source.
    ''' </summary>
    ''' <value>The unique name of the source.</value>
    ReadOnly Property Name As String

End Interface

End Namespace
