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
    End Module
End Namespace
