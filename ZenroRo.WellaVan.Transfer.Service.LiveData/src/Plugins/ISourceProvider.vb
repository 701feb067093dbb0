Imports System.Xml.Linq

Namespace Plugins

    ''' <summary>
    ''' Copies the settings of an incoming source onto the stored source of the same type.
    ''' </summary>
    Public Interface ISourceProvider

        Sub Update(currentSource As ISourceAddress, newSource As ISourceAddress)

    End Interface

    ''' <summary>
    ''' Base of the source providers of one source type.
    ''' </summary>
    Public MustInherit Class SourceProvider(Of T As ISourceAddress)
        Implements ISourceProvider

        Public Sub Update(currentSource As ISourceAddress, newSource As ISourceAddress) Implements ISourceProvider.Update
            If currentSource Is Nothing Then Throw New ArgumentNullException("currentSource")
            If newSource Is Nothing Then Throw New ArgumentNullException("newSource")

            UpdateSpecific(DirectCast(currentSource, T), DirectCast(newSource, T))
        End Sub

        Protected MustOverride Sub UpdateSpecific(currentSource As T, newSource As T)

    End Class

    ''' <summary>
    ''' Saves and loads the sources of one source type in the task file.
    ''' </summary>
    Public Interface IXmlSourceSerializer

        Function Serialize(source As ISourceAddress) As XElement

        Function Deserialize(data As XElement) As ISourceAddress

    End Interface

End Namespace
