Namespace Plugins
    Public Interface ITransferItemMetadata

        ''' <summary>
        ''' This interface's only member, a read-only string.
        ''' </summary>
        ReadOnly Property Type As String
    End Interface
End Namespace
