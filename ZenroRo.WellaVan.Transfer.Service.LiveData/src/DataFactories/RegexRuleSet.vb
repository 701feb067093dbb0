Imports System.Text.RegularExpressions

Namespace DataFactories

    ''' <summary>
    ''' Represents a regex-matched rule for an item of type T.
    ''' </summary>
    ''' <typeparam name="T">The type of item being resolved.</typeparam>
    Friend NotInheritable Class RegexRule(Of T)

        ''' <summary>
        ''' Creates a new Regex Rule.
        ''' </summary>
        ''' <param name="rule">The rule to use for the match.</param>
        ''' <param name="item">The item to return if the rule is matched.</param>
        Public Sub New(ByVal rule As Regex, ByVal item As T)
            _rule = rule
            _item = item
        End Sub

        Private ReadOnly _rule As Regex
        Private ReadOnly _item As T

        Public ReadOnly Property Rule As Regex
            Get
                Return _rule
            End Get
        End Property

        Public ReadOnly Property Item As T
            Get
                Return _item
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Allows the user to create a new Regex Rule.
    ''' </summary>
    Friend Module RegexRule

        ''' <summary>
        ''' Creates a new Regex Rule.
        ''' </summary>
        ''' <param name="rule">The rule to use for the match.</param>
        ''' <param name="item">The item to return if the rule is matched.</param>
        Public Function Create(Of T)(ByVal rule As Regex, ByVal item As T) As RegexRule(Of T)
            Return New RegexRule(Of T)(rule, item)
        End Function
    End Module

    ''' <summary>
    ''' Represents a regex-based, mapped dictionary.
    ''' </summary>
    ''' <typeparam name="T">The type of item to resolve.</typeparam>
    Public MustInherit Class RegexRuleSet(Of T As Class)

        ''' <summary>
        ''' Rules are tried in registration order, so when several patterns match, the earliest
        ''' registration wins.
        ''' </summary>
        Private ReadOnly _registeredItems As New List(Of RegexRule(Of T))
        Private ReadOnly _defaultItem As T

        Protected Sub New(ByVal defaultItem As T)
            ' A non-null default guarantees GetItem never returns Nothing.
            If defaultItem Is Nothing Then Throw New ArgumentNullException("defaultItem")
            _defaultItem = defaultItem
        End Sub

        ''' <summary>
        ''' Registers a rule for a given item.
        ''' </summary>
        ''' <param name="rule">The regex rule.</param>
        ''' <param name="item">The item to return if the regex is fulfilled.</param>
        Public Sub Register(ByVal rule As String, ByVal item As T)

            If rule Is Nothing Then
                Throw New ArgumentNullException("rule")
            ElseIf String.IsNullOrWhiteSpace(rule) Then
                Throw New ArgumentException("Rule cannot be blank", "rule")
            ElseIf item Is Nothing Then
                Throw New ArgumentNullException("item")
            End If

            Dim regex As Regex

            Try
                ' The pattern is compiled once, here, and an invalid pattern is reported against
                ' "rule" with the parse error kept as the inner exception.
                regex = New Regex(rule)
            Catch argExc As ArgumentException
                Throw New ArgumentException("Rule is not a valid regular expression.", "rule", argExc)
            End Try

            ' Duplicate patterns are accepted; a later duplicate is never reached because the
            ' earlier one matches first.
            _registeredItems.Add(DataFactories.RegexRule.Create(regex, item))
        End Sub

        ''' <summary>
        ''' Gets an item based on the data to match.
        ''' </summary>
        ''' <param name="toMatch">The data to run through all the registered rules.</param>
        ''' <returns>Returns the matched item. The default value if no other value matches.</returns>
        Protected Function GetItem(ByVal toMatch As String) As T
            ' IsMatch is unanchored, so a pattern matches if it occurs anywhere in the input
            ' unless it uses ^ or $ itself.
            Dim matchedItem = (From i In _registeredItems Where i.Rule.IsMatch(toMatch) Select i.Item).FirstOrDefault

            ' Register rejects a null item, so Nothing here can only mean that no rule matched.
            If matchedItem Is Nothing Then
                matchedItem = _defaultItem
            End If

            Return matchedItem
        End Function
    End Class
End Namespace
