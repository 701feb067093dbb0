Namespace Plugins

    ''' <summary>
    ''' Fetches the data at a location (a file, an http address, a resource ...).
    ''' </summary>
    Public Interface IDataProvider

        Function GetData(location As String) As SourceData

    End Interface

    ''' <summary>
    ''' A provider that can also fetch without blocking; the sequence yields one value.
    ''' </summary>
    Public Interface IAsyncDataProvider
        Inherits IDataProvider

        Function GetDataAsync(location As String) As IObservable(Of SourceData)

    End Interface

    ''' <summary>
    ''' Turns a source's input into display data (XML) with the transform's data.
    ''' </summary>
    Public Interface IDataTransform

        Function Transform(inputData As String, transformData As String, additionalVariables As IEnumerable(Of Tuple(Of String, Object))) As String

    End Interface

    ''' <summary>
    ''' Metadata of DataProvider and DataTransform exports: the regular expression of the locations
    ''' or transform data they serve.
    ''' </summary>
    Public Interface IDataExportMetadata

        ReadOnly Property Pattern As String

    End Interface

End Namespace
