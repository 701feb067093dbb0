Imports System.Runtime.Serialization
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection

Namespace CommandLine
''' <summary>
''' Defines how a class type is marked up with the appropriate
''' attributes in order to specify command line properties which
''' will be set by the attribute-based parser.
''' </summary>
''' <remarks>The class type being marked up must be 
''' instantiable through a parameterless Public
''' Sub New(). Furthermore, parameters may only be of <see cref="String"/> or <see cref="Boolean"/> type.
''' </remarks>
Friend NotInheritable Class AttributeParameterSet(Of T As {Class, New})
    Implements IParameterSet

    ''' <summary>
    ''' All name, alias and mandatory lookups ignore case, using ordinal comparison.
    ''' </summary>
    Private ReadOnly _mandatory As New HashSet(Of String)(System.StringComparer.OrdinalIgnoreCase)
    '''<summary>List of named parameters</summary>
    Private ReadOnly _named As New Dictionary(Of String, 
                                    Action(Of T, String))(System.StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' List of switches
    ''' </summary>
    Private ReadOnly _switches As New Dictionary(Of String, 
                                      Action(Of T))(System.StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' List of aliases, where the key is the alias and the value is the parameter name.
    ''' </summary>
    Private ReadOnly _aliases As New Dictionary(Of String, String)(System.StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' This field is replaced at the end of the constructor with the names in ascending Position
    ''' order.
    ''' </summary>
    Private ReadOnly _positional As New LinkedList(Of String)()
    Private _verified As Boolean
    ''' <summary>
    ''' Every setter writes into this single instance, so a later value for the same parameter
    ''' overwrites an earlier one.
    ''' </summary>
    Private ReadOnly _result As T = New T

    ''' <summary>
    ''' Creates a new parameter set by reading the attributes of the public
    ''' instance properties of <typeparamref name="T"/>.
    ''' </summary>
    Public Sub New()
        ' Keyed by Position. Two properties with the same Position make SortedList.Add throw
        ' ArgumentException, and gaps are allowed: positions 0 and 5 only fix the order.
        Dim positions As New SortedList(Of Integer, String)
        Dim parameterProperties = From prop In GetType(T).GetProperties(BindingFlags.Instance Or BindingFlags.Public)
                                  Select prop, att = GetAttributes(Of CommandLineParameterAttribute)(prop).FirstOrDefault()
                                  Where att IsNot Nothing

        For Each parameter In parameterProperties
            Dim name = parameter.prop.Name
            Dim setter = parameter.prop.GetSetMethod()
            ' Boolean properties become switches. Their Position and Mandatory settings are never
            ' read.
            If parameter.prop.PropertyType Is GetType(Boolean) Then
                _switches.Add(name, Sub(target) setter.Invoke(target, New Object() {True}))
            ElseIf parameter.prop.PropertyType Is GetType(String) Then
                _named.Add(name, Sub(target, value) setter.Invoke(target, New Object() {value}))
                If parameter.att.Position >= 0 Then positions.Add(parameter.att.Position, name)
                If parameter.att.Mandatory Then _mandatory.Add(name)
            Else
                ' Any other property type fails when the parameter set is created, not during
                ' parsing.
                Throw New ParseException(
                    "Only string and boolean properties are currently supported in attribute-based parsing.")
            End If

            ' A property name that equals an alias registered by an earlier property is rejected.
            If _aliases.ContainsKey(name) Then Throw New AmbiguousMatchException(
                name,
                New String() {_aliases(name)},
                String.Format("Parameter alias '{0}' for '{1}' conflicts with an existing parameter name.",
                              name, _aliases(name)))
            ' Each name is registered as an alias of itself, so VerifyName resolves names and
            ' aliases through one dictionary.
            _aliases.Add(name, name)

            For Each aliasAttribute In GetAttributes(Of CommandLineAliasAttribute)(parameter.prop)
                ' An alias equal to any earlier name or alias is rejected. An alias that a later
                ' property uses as its name is caught at the name check above.
                If _aliases.ContainsKey(aliasAttribute.Alias) Then Throw New AmbiguousMatchException(
                    aliasAttribute.Alias,
                    New String() {name},
                    String.Format("Parameter alias '{0}' for '{1}' conflicts with another parameter or alias.",
                                  aliasAttribute.Alias, name))
                _aliases.Add(aliasAttribute.Alias, name)
            Next
        Next

        ' For example, Position 2 on Out and 0 on In gives the positional order In, Out.
        _positional = New LinkedList(Of String)(From pair In positions Select pair.Value)
    End Sub

#Region "IParameterSet Implementation"
    ''' <summary>
    ''' Gets the results of the parsing.
    ''' </summary>
    ''' <exception cref="InvalidOperationException">Object is not in verified state and values may not
    ''' yet be retrieved.</exception>
    Public ReadOnly Property Result As T
        Get
            If Not _verified Then Throw New _
                InvalidOperationException("Result cannot be retrieved before parameters have been verified.")
            Return _result
        End Get
    End Property

    Public ReadOnly Property ParameterNames As IEnumerable(Of String) Implements IParameterSet.ParameterNames
        Get
            ' The list holds every alias, including each property name itself.
            Return _aliases.Keys
        End Get
    End Property


    ''' <summary>
    ''' Sets a parameter value which has been specified by name.
    ''' </summary>
    ''' <param name="name">Name of the parameter.</param>
    ''' <param name="value">Value of the parameter.</param>
    ''' <exception cref="ParameterNotDefinedException">Name specified is not defined as a parameter.</exception>
    Public Sub SetNamed(name As String, value As String) Implements IParameterSet.SetNamed
        If _verified Then Throw New _
            InvalidOperationException("Cannot set parameters after verification.")

        ' Unknown names throw here, and aliases resolve to the property name used by the other
        ' dictionaries.
        Dim paramName = VerifyName(name)

        Dim namedParam As Action(Of T, String) = Nothing
        ' A known name that belongs to a switch fails here.
        If Not _named.TryGetValue(paramName, namedParam) Then _
            Throw New ParameterNotDefinedException(
            name,
            "The specified parameter is not a named parameter.")
        namedParam.Invoke(_result, value)
        ' A positional parameter given by name leaves the queue, so later positional values go to
        ' the next one. With In(0) and Out(1), "/In a b" sets Out to b.
        _positional.Remove(paramName)
        _mandatory.Remove(paramName)
    End Sub

    ''' <summary>
    ''' Sets the value of the next compatible positional parameter.
    ''' </summary>
    ''' <param name="value">Value of the positional parameter.</param>
    ''' <exception cref="ParseException">There are no remaining compatible positional parameters.</exception>
    Public Sub SetPositional(value As String) Implements IParameterSet.SetPositional
        If _verified Then Throw New _
            InvalidOperationException("Cannot set parameters after verification.")

        ' Extra positional values throw instead of being ignored.
        If _positional.Count = 0 Then Throw New _
            ParseException("Too many positional parameters were provided.")

        Dim targetLink = _positional.First
        ' The queue holds property names, which are always keys of _named.
        _named(targetLink.Value).Invoke(_result, value)
        _positional.RemoveFirst()
        _mandatory.Remove(targetLink.Value)
    End Sub


    ''' <summary>
    ''' Sets the specifies switch.
    ''' </summary>
    ''' <param name="name">Name of the parameter.</param>
    ''' <returns>
    ''' Returns <c>True</c>is a switch with the specified name exists; returns <c>False</c>
    ''' if no such switch with the specified name exists. Note: <c>False</c> does not reflect
    ''' an error because parsers will not know up front whether a particular identifier will
    ''' be resolved to a switch or a named parameter.
    ''' </returns>
    Public Function TrySetSwitch(name As String) As Boolean Implements IParameterSet.TrySetSwitch
        If _verified Then Throw New _
            InvalidOperationException("Cannot set parameters after verification.")
        ' Unknown names throw ParameterNotDefinedException here. False is returned only for a
        ' known name that is not a switch.
        Dim paramName = VerifyName(name)

        Dim switchParam As Action(Of T) = Nothing
        If Not _switches.TryGetValue(paramName, switchParam) Then Return False
        switchParam.Invoke(_result)
        Return True
    End Function

    ''' <summary>
    ''' Verifies that all parameters have been set and the parser is 
    ''' ready to return data to the caller.
    ''' </summary>
    ''' <exception cref="MissingParametersException">Not all mandatory parameters have been set.</exception>
    Public Sub VerifyParameters() Implements IParameterSet.VerifyParameters
        ' The exception holds this set itself, so later SetNamed or SetPositional calls change
        ' what its Parameters reports. Verification stays off, so values can still be set and
        ' verification retried.
        If _mandatory.Count > 0 Then Throw New _
            MissingParametersException(_mandatory)
        ' From here on every setter throws, and Result becomes readable.
        _verified = True
    End Sub
#End Region

#Region "Private Helpers"
    Private Function VerifyName(name As String) As String
        If name Is Nothing Then Throw New ArgumentNullException("name")
        ' After the null check, only the empty string is left for this to catch.
        If String.IsNullOrEmpty(name) Then Throw _
            New ArgumentException("Name cannot be blank.",
                                  "name")

        If Not _aliases.ContainsKey(name) Then Throw New _
            ParameterNotDefinedException(name)

        Return _aliases(name)
    End Function

    Private Shared Function GetAttributes(Of TAttribute)(
            [property] As PropertyInfo) _
            As IEnumerable(Of TAttribute)
        ' Attributes declared on overridden members of base classes are included.
        Return [property].GetCustomAttributes(GetType(TAttribute), True).OfType(Of TAttribute)()
    End Function
#End Region

End Class

''' <summary>
''' Defines an alias for a command line parameter property.
''' </summary>
Public NotInheritable Class CommandLineAliasAttribute
    Inherits System.Attribute
    Private ReadOnly _alias As String

    Public Sub New([alias] As String)
        If [alias] Is Nothing Then Throw New ArgumentNullException("alias")
        If [alias] = String.Empty Then Throw New ArgumentException(
            "Alias cannot be blank.", "alias")
        Me._alias = [alias]
    End Sub

    Public ReadOnly Property [Alias] As String
        Get
            Return _alias
        End Get
    End Property
End Class

''' <summary>
''' Specifies how an attribute-marked property is to be interpreted
''' </summary>
<System.AttributeUsage(System.AttributeTargets.Property,
                       AllowMultiple:=False)>
Public NotInheritable Class CommandLineParameterAttribute
    Inherits System.Attribute

    '0-based index corresponding to position of this parameter in the command
    '-1 indicates that the parameter is not positional
    Private _position As Integer = -1

    Private _mandatory As Boolean

    '''<summary>Position of this parameter in the overall command line</summary>
    Public Property Position() As Integer
        Get
            Return Me._position
        End Get
        Set(value As Integer)
            ' Negative values are rejected, so -1 ("not positional") is reachable only by leaving
            ' Position unset.
            If value < 0 Then Throw New ArgumentOutOfRangeException(
                "value",
                "Position cannot be negative.")
            Me._position = value
        End Set
    End Property

    ''' <summary>
    ''' Determines whether or not a value is mandatory. A mandatory parameter must be set,
    ''' and parameters are assumed to be non-mandatory otherwise.
    ''' </summary>
    Public Property Mandatory() As Boolean
        Get
            Return Me._mandatory
        End Get
        Set(value As Boolean)
            Me._mandatory = value
        End Set
    End Property
End Class

''' <summary>
''' Represents an exception where one or more mandatory parameters are
''' missing.
''' </summary>
<System.Serializable()>
Public NotInheritable Class MissingParametersException
    Inherits ParseException

    Private _parameters As IEnumerable(Of String)
    ''' <summary>
    ''' Creates a new instance of the  <see cref="MissingParametersException"/> class.
    ''' </summary>
    ''' <param name="parameters">List of missing parameters</param>
    ''' <exception cref="ArgumentNullException"><paramref name="parameters"/> is Nothing.</exception>
    Public Sub New(parameters As IEnumerable(Of String))
        ' MyBase.New must be the first statement, so the null check can only follow it.
        MyBase.New("One or more mandatory parameters were not set.")
        If parameters Is Nothing Then Throw New ArgumentNullException("parameters")

        Me._parameters = parameters
    End Sub

    Public Sub New(parameters As IEnumerable(Of String), message As String)
        MyBase.New(message)
        If parameters Is Nothing Then Throw New ArgumentNullException("parameters")

        Me._parameters = parameters
    End Sub

    Private Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
        ' The parameters come back as a String array, whatever enumerable was stored before
        ' serialization.
        _parameters = CType(info.GetValue("Parameters", GetType(String())), String())
    End Sub

    Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
        MyBase.GetObjectData(info, context)
        ' ToArray stores a snapshot, because an arbitrary enumerable may not be serializable.
        info.AddValue("Parameters", _parameters.ToArray())
    End Sub

    Public ReadOnly Property Parameters As IEnumerable(Of String)
        Get
            Return Me._parameters
        End Get
    End Property
End Class

''' <summary>
''' Represent an exception where a parameter was named but no value was provided.
''' </summary>
<System.Serializable()>
Public NotInheritable Class MissingValueException
    Inherits ParseException
    Private ReadOnly _parameter As String

    Public Sub New(parameter As String)
        ' The message is formatted before validation because MyBase.New must come first. A null
        ' name appears as an empty part of the message.
        MyBase.New(String.Format("The parameter '{0}' was named but no value was provided.", parameter))
        If parameter Is Nothing Then Throw New ArgumentNullException("parameter")
        If parameter = String.Empty Then Throw New ArgumentException(
            "Parameter name cannot be blank.", "parameter")

        Me._parameter = parameter
    End Sub

    Public Sub New(parameter As String, message As String)
        MyBase.New(message)
        If parameter Is Nothing Then Throw New ArgumentNullException("parameter")
        If parameter = String.Empty Then Throw New ArgumentException(
            "Parameter name cannot be blank.", "parameter")

        Me._parameter = parameter
    End Sub

    Private Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
        _parameter = info.GetString("Parameter")
    End Sub

    Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("Parameter", _parameter)
    End Sub

    ''' <summary>
    ''' Gets the parameter name.
    ''' </summary>
    Public ReadOnly Property Parameter() As String
        Get
            Return Me._parameter
        End Get
    End Property
End Class

''' <summary>
''' Represents and exception where the specified parameter name cannot be resolved
''' to a valid parameter.
''' </summary>
<System.Serializable()>
Public NotInheritable Class ParameterNotDefinedException
    Inherits ParseException
    Private ReadOnly _parameter As String

    Public Sub New(parameter As String)
        MyBase.New(String.Format("A parameter cannot be found that matches parameter name '{0}'.", parameter))
        If parameter Is Nothing Then Throw New ArgumentNullException("parameter")
        If parameter = String.Empty Then Throw New ArgumentException(
            "Parameter name cannot be blank.", "parameter")
        Me._parameter = parameter
    End Sub

    Public Sub New(parameter As String, message As String)
        MyBase.New(message)
        If parameter Is Nothing Then Throw New ArgumentNullException("parameter")
        If parameter = String.Empty Then Throw New ArgumentException(
            "Parameter name cannot be blank.", "parameter")
        Me._parameter = parameter
    End Sub

    Private Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
        _parameter = info.GetString("Parameter")
    End Sub

    Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("Parameter", _parameter)
    End Sub

    Public ReadOnly Property Parameter() As String
        Get
            Return Me._parameter
        End Get
    End Property
End Class

''' <summary>
''' Represents an exception that occured during parsing.
''' </summary>
<System.Serializable()>
Public Class ParseException
    Inherits System.Exception
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String,
                   innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    ''' <summary>
    ''' Protected so that derived exception types can chain their serialization constructors.
    ''' </summary>
    Protected Sub New(info As SerializationInfo,
                      context As StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

''' <summary>
''' Represents an exception where multiple parameters could resolve the specified
''' name.
''' </summary>
<System.Serializable()>
Public NotInheritable Class AmbiguousMatchException
    Inherits ParseException
    Private ReadOnly _parameter As String
    Private _matches As IEnumerable(Of String)
    ''' <summary>
    ''' Creates a new instance of the  <see cref="AmbiguousMatchException"/> class.
    ''' </summary>
    ''' <param name="parameter">Ambiguous parameter name.</param>
    ''' <param name="matches">List of parameters that matched.</param>
    Public Sub New(parameter As String, matches As IEnumerable(Of String))
        ' The checks live in MakeDefaultMessage so that they run before the base constructor,
        ' since nothing may precede MyBase.New.
        MyBase.New(MakeDefaultMessage(parameter, matches))
        Me._parameter = parameter
        Me._matches = matches
    End Sub

    Public Sub New(parameter As String, matches As IEnumerable(Of String), message As String)
        MyBase.New(message)
        If parameter Is Nothing Then Throw New ArgumentNullException("parameter")
        If parameter = String.Empty Then Throw New ArgumentException(
            "Parameter name cannot be blank.")
        If matches Is Nothing Then Throw New ArgumentNullException("matches")

        Me._parameter = parameter
        Me._matches = matches
    End Sub

    Private Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
        _parameter = info.GetString("Parameter")
        _matches = CType(info.GetValue("Matches", GetType(String())), String())
    End Sub

    Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("Parameter", _parameter)
        ' Matches is written as an array snapshot, and the deserialization constructor reads it
        ' back as a String array.
        info.AddValue("Matches", _matches.ToArray())
    End Sub

    ''' <summary>
    ''' Gets the parameter name that triggered the exception.
    ''' </summary>
    Public ReadOnly Property Parameter() As String
        Get
            Return Me._parameter
        End Get
    End Property

    ''' <summary>
    ''' Gets the list of possible ambiguous matches that was found.
    ''' </summary>
    Public ReadOnly Property Matches() As IEnumerable(Of String)
        Get
            Return Me._matches
        End Get
    End Property

    Private Shared Function MakeDefaultMessage(parameter As String, matches As IEnumerable(Of String)) As String
        If parameter Is Nothing Then Throw New ArgumentNullException("parameter")
        If parameter = String.Empty Then Throw New ArgumentException(
            "Parameter name cannot be blank.")
        If matches Is Nothing Then Throw New ArgumentNullException("matches")

        Return String.Format(
            "Parameter cannot be processed because the parameter name '{0}' is ambiguous. Possible matches include: {1}",
            parameter,
            String.Join(", ", matches.ToArray()))
    End Function
End Class
End Namespace
