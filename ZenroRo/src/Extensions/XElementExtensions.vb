' Reads optional XML content. Each ParseOrDefault overload applies a parser to an element, or to
' the first element of a sequence, and returns a fallback when there is none. The overloads whose
' parser takes a String wrap it in a lambda over the element's Value and delegate to the
' XElement-parser forms. Overloads without a default pass Nothing, which becomes the default of T,
' such as 0 for Integer.
Namespace Extensions
    Public Module XElementExtensions
        <Runtime.CompilerServices.Extension> _
        Public Function ParseOrDefault(Of T)(element As XElement, parser As Func(Of XElement, T)) As T
            Return ParseOrDefault(element, parser, Nothing)
        End Function

        <Runtime.CompilerServices.Extension> _
        Public Function ParseOrDefault(Of T)(element As XElement, parser As Func(Of XElement, T), defaultValue As T) As T
            ' The parser is checked before the element, so a null parser throws even when the
            ' element is missing.
            If parser Is Nothing Then Throw New ArgumentNullException("parser")
            If element Is Nothing Then Return defaultValue
            Return parser(element)
        End Function

        <Runtime.CompilerServices.Extension> _
        Public Function ParseOrDefault(Of T)(element As XElement, parser As Func(Of String, T)) As T
            Return ParseOrDefault(element, parser, Nothing)
        End Function

        <Runtime.CompilerServices.Extension> _
        Public Function ParseOrDefault(Of T)(element As XElement, parser As Func(Of String, T), defaultValue As T) As T
            If parser Is Nothing Then Throw New ArgumentNullException("parser")
            ' The parser receives Value, the element's concatenated text, not the element itself.
            Return ParseOrDefault(element, Function(e As XElement) parser(e.Value), defaultValue)
        End Function


        <Runtime.CompilerServices.Extension> _
        Public Function ParseOrDefault(Of T)(source As IEnumerable(Of XElement), parser As Func(Of XElement, T)) As T
            Return ParseOrDefault(source, parser, Nothing)
        End Function


        <Runtime.CompilerServices.Extension> _
        Public Function ParseOrDefault(Of T)(source As IEnumerable(Of XElement), parser As Func(Of XElement, T), defaultValue As T) As T
            If parser Is Nothing Then Throw New ArgumentNullException("parser")
            If source Is Nothing Then Return defaultValue

            ' Only the first element is parsed and any further elements are ignored; an empty
            ' sequence returns defaultValue.
            Dim e As XElement = source.FirstOrDefault()

            If e Is Nothing Then Return defaultValue

            Return parser(e)
        End Function

        <Runtime.CompilerServices.Extension> _
        Public Function ParseOrDefault(Of T)(source As IEnumerable(Of XElement), parser As Func(Of String, T)) As T
            Return ParseOrDefault(source, parser, Nothing)
        End Function

        <Runtime.CompilerServices.Extension> _
        Public Function ParseOrDefault(Of T)(source As IEnumerable(Of XElement), parser As Func(Of String, T), defaultValue As T) As T
            If parser Is Nothing Then Throw New ArgumentNullException("parser")
            Return ParseOrDefault(source, Function(e As XElement) parser(e.Value), defaultValue)
        End Function

    End Module
End Namespace
