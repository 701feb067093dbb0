Imports ZenroRo.Extensions

''' <summary>Reads settings elements.</summary>
Friend Module XElementExtensions
   ''' <summary>The value of the first element, or defaultValue when there is none.</summary>
   <Runtime.CompilerServices.Extension>
   Public Function ValueOrDefault(source As IEnumerable(Of XElement), defaultValue As String) As String
      Return source.ParseOrDefault(Function(value As String) value, defaultValue)
   End Function
End Module
