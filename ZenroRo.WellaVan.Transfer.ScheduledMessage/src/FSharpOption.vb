Public Module FSharpOption
    ''' <summary>
    ''' Wraps a value into an F# Option
    ''' </summary>
    ''' <typeparam name="T">Compile time type of the value</typeparam>
    ''' <param name="value">Value to wrap</param>
    ''' <returns>Option instance wrapping the value</returns>
    Public Function Some(Of T)(value As T) As Microsoft.FSharp.Core.FSharpOption(Of T)
        ' There is no None counterpart here. An empty option must come from FSharpOption(Of
        ' T).None.
        Return Microsoft.FSharp.Core.FSharpOption(Of T).Some(value)
    End Function
End Module
