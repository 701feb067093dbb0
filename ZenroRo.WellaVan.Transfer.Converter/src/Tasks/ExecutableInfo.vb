' Describes a task executable. It is either a name with a file and an argument string, or, through
' the name-only constructor, an entry flagged by IsMTime that has no file. The argument string may
' hold brace tokens such as {year} or {date:yyyyMMdd}. Reading Args expands these tokens from the
' current local and UTC time on every read, so two reads can return different text. Unknown tokens
' are left as written, and a doubled opening brace becomes a literal brace.
Imports System.Text.RegularExpressions

Namespace Tasks

    Friend NotInheritable Class ExecutableInfo
        ''' <summary>
        ''' Matches a brace pair that holds no braces, but skips a pair whose opening brace follows
        ''' another brace, so "{{x}" is not expanded.
        ''' </summary>
        Private Shared ReadOnly _replaceFinder As New Regex("(?<!{){([^{}]+)}")
        ''' <summary>
        ''' Token names match regardless of case. The third argument is the optional text after the
        ''' colon, and it is passed on as the numeric or date format string. "date" and "now" behave
        ''' the same, as do "utcdate" and "utcnow".
        ''' </summary>
        Private Shared ReadOnly _replacements As New Dictionary(Of String, Func(Of DateTime, DateTime, String, String))(StringComparer.OrdinalIgnoreCase) From _
                {
                    {"year", Function(time, utcTime, format) time.Year.ToString(format, Globalization.CultureInfo.InvariantCulture)},
                    {"month", Function(time, utcTime, format) time.Month.ToString(format, Globalization.CultureInfo.InvariantCulture)},
                    {"day", Function(time, utcTime, format) time.Day.ToString(format, Globalization.CultureInfo.InvariantCulture)},
                    {"hour", Function(time, utcTime, format) time.Hour.ToString(format, Globalization.CultureInfo.InvariantCulture)},
                    {"minute", Function(time, utcTime, format) time.Minute.ToString(format, Globalization.CultureInfo.InvariantCulture)},
                    {"second", Function(time, utcTime, format) time.Second.ToString(format, Globalization.CultureInfo.InvariantCulture)},
                    {"date", Function(time, utcTime, format) time.ToString(format, Globalization.CultureInfo.InvariantCulture)},
                    {"now", Function(time, utcTime, format) time.ToString(format, Globalization.CultureInfo.InvariantCulture)},
                    {"utcdate", Function(time, utcTime, format) utcTime.ToString(format, Globalization.CultureInfo.InvariantCulture)},
                    {"utcnow", Function(time, utcTime, format) utcTime.ToString(format, Globalization.CultureInfo.InvariantCulture)}
                }


        Private ReadOnly _name, _file, _args As String
        Private _isMTime As Boolean


        Public Sub New(ByVal name As String)
            If name Is Nothing Then Throw New ArgumentNullException("name")
            If String.IsNullOrWhiteSpace(name) Then Throw New ArgumentException("Name cannot be blank.", "name")

            _name = name
            ' Only this constructor sets the flag, and it leaves File and Args as Nothing.
            _isMTime = True
        End Sub
        Public Sub New(ByVal name As String, ByVal file As String, ByVal args As String)
            If name Is Nothing Then Throw New ArgumentNullException("name")
            If String.IsNullOrWhiteSpace(name) Then Throw New ArgumentException("Name cannot be blank.", "name")
            If file Is Nothing Then Throw New ArgumentNullException("file")
            If String.IsNullOrWhiteSpace(file) Then Throw New ArgumentException("File cannot be blank.", "file")

            _name = name
            _file = file
            _args = args
        End Sub


        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property
        Public ReadOnly Property File As String
            Get
                Return _file
            End Get
        End Property
        Public ReadOnly Property Args As String
            Get
                ' Blank or Nothing argument text is returned as it is, with no token expansion.
                If String.IsNullOrWhiteSpace(_args) Then Return _args

                Return ReplaceArguments(_args)
            End Get
        End Property
        Public ReadOnly Property IsMTime As Boolean
            Get
                Return _isMTime
            End Get
        End Property


        Private Shared Function ReplaceArguments(ByVal format As String) As String
            If String.IsNullOrWhiteSpace(format) Then Return format

            Dim match = _replaceFinder.Match(format)
            ' Both times are read once, so every token in one string reflects the same instant.
            Dim nowTime = DateTime.Now
            Dim nowUtcTime = DateTime.UtcNow

            Dim result = format
            ' Match positions refer to the original string, so offset tracks how much earlier
            ' replacements have lengthened or shortened the result. For example, replacing
            ' "{second}" (8 characters) with "7" shifts every later position by -7.
            Dim offset = 0
            While (match.Success)
                Dim tokenName = match.Groups(1).Value
                Dim find As String
                Dim tokenFormat As String = Nothing
                If tokenName.Contains(":") Then
                    ' Splitting at the first colon only keeps any further colons inside the
                    ' format, so "{now:HH:mm}" gives the name "now" and the format "HH:mm".
                    Dim parts = tokenName.Split(New Char() {":"c}, 2)
                    find = parts(0)
                    tokenFormat = parts(1)
                Else
                    find = tokenName
                    tokenFormat = Nothing
                End If

                Dim replace As Func(Of DateTime, DateTime, String, String) = Nothing
                If _replacements.TryGetValue(find, replace) Then
                    Dim value = replace(nowTime, nowUtcTime, tokenFormat)
                    result = result.Remove(match.Index + offset, match.Length).Insert(match.Index + offset, value)
                    offset += value.Length - match.Length
                End If

                match = match.NextMatch()
            End While

            ' Escaped braces are collapsed after expansion, so "{{x}" becomes "{x}".
            result = result.Replace("{{", "{")

            Return result
        End Function
    End Class

End Namespace
