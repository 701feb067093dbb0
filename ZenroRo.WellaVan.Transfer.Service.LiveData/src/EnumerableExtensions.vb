Imports System.Runtime.CompilerServices

''' <summary>
''' Sequence helpers the executors use.
''' </summary>
Friend Module EnumerableExtensions

    ''' <summary>
    ''' The sequence followed by the given values.
    ''' </summary>
    <Extension()>
    Public Function EndWith(Of T)(source As IEnumerable(Of T), ParamArray values As T()) As IEnumerable(Of T)
        Return source.Concat(values)
    End Function

End Module
