' Parses command-line arguments into an object of type T whose parameters come from an
' AttributeParameterSet. An argument starting with a dash names a parameter by any
' case-insensitive prefix that matches exactly one defined name. The parameter set decides whether
' that name is a switch or takes the following argument as its value. All other arguments are held
' back as positionals and passed over in order only after every named argument is applied, and the
' set's own verification runs last. Defined names are checked first so that no name is a prefix of
' another.
Imports ZenroRo.Extensions

Namespace CommandLine

    Public Module Parser
        Public Function Parse(Of T As {New, Class})() As T
            ' Skip(1) drops the first element, which is the program's own path.
            Return Parse(Of T)(Environment.GetCommandLineArgs().Skip(1))
        End Function

        Public Function Parse(Of T As {New, Class})(args As IEnumerable(Of String)) As T
            If args Is Nothing Then Throw New ArgumentNullException("args")
            Dim parameterSet As New AttributeParameterSet(Of T)()
            Parse(args, parameterSet)
            Return parameterSet.Result
        End Function

        Private Sub Parse(args As IEnumerable(Of String), parameters As IParameterSet)
            VerifyParameterNames(parameters)

            Dim missingParameter As String = Nothing
            Dim positionals As New List(Of String)()

            ' missingParameter holds a name waiting for its value in the next argument; if verbose
            ' is a switch and output is not, "-v -o a.txt x" sets verbose, sets output to a.txt
            ' and keeps x as a positional.
            For Each a As String In args
                If missingParameter IsNot Nothing Then
                    ' A dash-led argument cannot serve as a value, so "-o -1" throws instead of
                    ' setting output to -1.
                    If a.StartsWith("-", StringComparison.Ordinal) Then
                        Throw New MissingValueException(missingParameter)
                    End If

                    parameters.SetNamed(missingParameter, a)
                    missingParameter = Nothing
                ElseIf a.StartsWith("-", StringComparison.Ordinal) Then
                    Dim paramName As String = ResolveName(a.Substring(1), parameters.ParameterNames)

                    If Not parameters.TrySetSwitch(paramName) Then
                        missingParameter = paramName
                    End If
                Else
                    positionals.Add(a)
                End If
            Next a

            ' A named parameter left at the very end with no value is accepted only if the set
            ' takes it as a switch.
            If missingParameter IsNot Nothing Then
                Dim paramName As String = ResolveName(missingParameter, parameters.ParameterNames)

                If Not parameters.TrySetSwitch(paramName) Then
                    Throw New MissingValueException(paramName)
                End If
            End If

            For Each p As String In positionals
                parameters.SetPositional(p)
            Next p

            parameters.VerifyParameters()
        End Sub

        Private Sub VerifyParameterNames(parameters As IParameterSet)
            Dim paramNames As List(Of String) = parameters.ParameterNames.ToList()

            For i As Integer = 0 To paramNames.Count - 1
                Dim thisName As String = paramNames(i)
                Dim collisions As New List(Of String)

                ' Each pair is compared once. If one name were a prefix of another, such as out
                ' and output, then "-out" would match both.
                For j As Integer = i + 1 To paramNames.Count - 1
                    If thisName.StartsWith(paramNames(j), StringComparison.OrdinalIgnoreCase) OrElse paramNames(j).StartsWith(thisName, StringComparison.OrdinalIgnoreCase) Then
                        collisions.Add(paramNames(j))
                    End If
                Next j

                If collisions.Count > 0 Then
                    Throw New AmbiguousMatchException(thisName, collisions, String.Format("Defined parameter name {0} is ambiguous with other parameters {1}.", thisName, String.Join(", ", collisions.ToArray())))
                End If
            Next i

        End Sub

        Private Function ResolveName(partialName As String, names As IEnumerable(Of String)) As String
            Dim matchingNames = From n As String In names Where n.StartsWith(partialName, StringComparison.OrdinalIgnoreCase)
            Dim result As String

            Try
                ' SingleOrDefault throws on two or more matches and returns Nothing on none. A
                ' bare "-" gives an empty prefix, which matches every defined name.
                result = matchingNames.SingleOrDefault()
            Catch ex As InvalidOperationException
                Throw New AmbiguousMatchException(partialName, matchingNames)
            End Try

            If String.IsNullOrEmpty(result) Then
                Throw New ParameterNotDefinedException(partialName)
            End If

            Return result
        End Function
    End Module
End Namespace
