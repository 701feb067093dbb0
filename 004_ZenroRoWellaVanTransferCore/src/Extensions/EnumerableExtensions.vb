Imports System.Runtime.CompilerServices

Namespace Extensions
    Public Module EnumerableExtensions
        ''' <summary>
        ''' Returns the values followed by the source sequence; the source is not read until the
        ''' values have been enumerated.
        ''' </summary>
        <Extension()> _
        Public Function StartWith(Of T)(source As IEnumerable(Of T), ParamArray values As T()) As IEnumerable(Of T)
            Return values.Concat(source)
        End Function

        ''' <summary>
        ''' Parses the value of the first element, or returns defaultValue when there is none.
        ''' </summary>
        <Extension()> _
        Public Function ParseOrDefault(Of T)(source As IEnumerable(Of XElement), defaultValue As T, parser As Func(Of String, T)) As T
            If parser Is Nothing Then Throw New ArgumentNullException("parser")
            Dim e As XElement = If(source Is Nothing, Nothing, source.FirstOrDefault())
            If e Is Nothing Then Return defaultValue
            Return parser(e.Value)
        End Function
    End Module
End Namespace
