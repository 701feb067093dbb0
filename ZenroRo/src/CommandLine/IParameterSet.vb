Namespace CommandLine
    ''' <summary>Defines the functionality of the collection of parameters</summary>
    ''' <remarks></remarks>
    Interface IParameterSet
        ''' <summary>Parameter names that the parameter set understands and accepts.</summary>
        ReadOnly Property ParameterNames() As IEnumerable(Of String)

        ''' <summary>Attempts to set a switch, returning false if the name specified does not match a switch.</summary>
        ''' <param name="name"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function TrySetSwitch(ByVal name As String) As Boolean

        ''' <summary>Sets named parameter to specified value.</summary>
        ''' <param name="name"></param>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Sub SetNamed(ByVal name As String, ByVal value As String)

        ''' <summary>Sets the next positional parameter.</summary>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Sub SetPositional(ByVal value As String)

        ''' <summary>Used to verify that all parameters are specified, valid, and in-sync.</summary>
        ''' <remarks></remarks>
        Sub VerifyParameters()
    End Interface
End Namespace
