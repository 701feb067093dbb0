Namespace Transforms

    ''' <summary>
    ''' Default transform for transform data no registered pattern matches: the input is already
    ''' display data and is returned as it is.
    ''' </summary>
    Public NotInheritable Class ReturnTransform
        Implements Plugins.IDataTransform

        Public Function Transform(inputData As String, transformData As String, additionalVariables As IEnumerable(Of Tuple(Of String, Object))) As String Implements Plugins.IDataTransform.Transform
            Return inputData
        End Function

    End Class

End Namespace
