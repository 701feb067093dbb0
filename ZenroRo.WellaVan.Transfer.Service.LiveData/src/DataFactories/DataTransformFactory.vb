Imports System.ComponentModel.Composition

Namespace DataFactories

    ''' <summary>
    ''' Resolver for IDataTransform dependencies.
    ''' </summary>
    <Export()>
    Public NotInheritable Class DataTransformFactory
        Inherits RegexRuleSet(Of Plugins.IDataTransform)

        Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Execution.LiveData")

        <ImportingConstructor()>
        Public Sub New(<ImportMany> ByVal transforms As IEnumerable(Of Lazy(Of Plugins.IDataTransform, Plugins.IDataExportMetadata)))
            ' ReturnTransform is returned for any transform data that no registered pattern
            ' matches.
            MyBase.New(New Transforms.ReturnTransform)

            ' Exports without a pattern can never be selected, and a whitespace-only pattern
            ' throws from Register.
            For Each transform In transforms.Where(Function(t) Not String.IsNullOrEmpty(t.Metadata.Pattern))
                Register(transform.Metadata.Pattern, transform.Value)
                _trace.TraceEvent(TraceEventType.Verbose, 0, "Transform {0} registered with pattern {1}", transform.Value.GetType.Name, transform.Metadata.Pattern)
            Next
        End Sub

        ''' <summary>
        ''' Gets the IDataTransform for a given piece of Transform data.
        ''' </summary>
        ''' <param name="transformData">The transform data to get a Transform for.</param>
        ''' <returns>Returns the matched transform.</returns>
        Public Function GetTransform(ByVal transformData As String) As Plugins.IDataTransform
            Return MyBase.GetItem(transformData)
        End Function
    End Class
End Namespace
