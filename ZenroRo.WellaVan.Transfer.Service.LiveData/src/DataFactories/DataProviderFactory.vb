Imports System.Reactive.Linq
Imports ZenroRo.WellaVan.Transfer.LiveData.Plugins

Namespace DataFactories

    ''' <summary>
    ''' Resolver for IDataProvider dependencies.
    ''' </summary>
    Public NotInheritable Class DataProviderFactory
        Inherits RegexRuleSet(Of IDataProvider)

        Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Execution.LiveData")

        Public Sub New(ByVal defaultProvider As IDataProvider, ByVal providers As IEnumerable(Of Lazy(Of IDataProvider, IDataExportMetadata)))
            MyBase.New(defaultProvider)

            ' Exports with a null or empty pattern are skipped, while a whitespace-only pattern
            ' reaches Register and throws, which aborts construction.
            For Each prov In providers.Where(Function(p) Not String.IsNullOrEmpty(p.Metadata.Pattern))
                ' Reading Value creates every patterned provider now rather than on first lookup.
                Register(prov.Metadata.Pattern, prov.Value)
                _trace.TraceEvent(TraceEventType.Verbose, 0, "Provider {0} registered with pattern {1}", prov.Value.GetType.Name, prov.Metadata.Pattern)
            Next
        End Sub

        ''' <summary>
        ''' Gets the Data Provider for a given destination.
        ''' </summary>
        ''' <param name="location">The location to find a provider for.</param>
        ''' <returns>Returns the specific provider for this location.</returns>
        Public Function GetProvider(ByVal location As String) As IDataProvider
            Return GetItem(location)
        End Function

        ''' <summary>
        ''' Gets the Data Provider as an asyncronous data provider for a given destination.
        ''' </summary>
        ''' <param name="location">The location to find a provider for.</param>
        ''' <returns>Returns the specific provider for this location.</returns>
        Public Function GetAsyncProvider(ByVal location As String) As IObservable(Of SourceData)
            Dim match = GetProvider(location)
            ' A provider that implements IAsyncDataProvider supplies its own sequence, and any
            ' other provider has its synchronous GetData run through Observable.Start, which
            ' yields a single value.
            Dim asyncMatch = TryCast(match, IAsyncDataProvider)

            If asyncMatch IsNot Nothing Then
                Return asyncMatch.GetDataAsync(location)
            Else
                Return Observable.Start(Function() match.GetData(location))
            End If
        End Function
    End Class
End Namespace
