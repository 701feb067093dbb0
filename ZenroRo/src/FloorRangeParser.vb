' Expands compact floor lists such as "1-3,B5" into one string per floor, and folds floor lists
' back into that compact form. Parse splits on the entry separator. Any piece that contains the
' range separator is validated and expanded as a range, and every other piece passes through as
' written. The ToRangeString overloads walk their input in order and grow a run while each value
' is one step past the last. They emit each run through RangeToString, so the prefix style matches
' what Parse accepts under the same options. The FloorRangeOptions flags on the instance decide
' how empty entries, prefixes and reverse ranges are handled, and what happens to bad ranges.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Public NotInheritable Class FloorRangeParser
    Private Const defaultEntrySeparator As Char = ","c
    Private Const defaultRangeSeparator As Char = "-"c

    ''' <summary>
    ''' Whole-entry patterns used by the string ToRangeString: plain digits, or an optional run of
    ''' ASCII letters followed by digits, captured as prefix and number.
    ''' </summary>
    Private numEntryExpr As New Regex("^\d+$")
    Private numAlphaEntryExpr As New Regex("^([A-Za-z]*)(\d+)$")
    ''' <summary>
    ''' Built by OnRangeSeparatorChanged rather than here, because they embed the range separator.
    ''' numAlphaRangeExpr puts the prefix on the start only ("B1-3"). matchingPrefixRangeExpr uses
    ''' the \1 backreference, so the end must repeat the same prefix ("B1-B3").
    ''' </summary>
    Private numRangeExpr As Regex
    Private numAlphaRangeExpr As Regex
    Private matchingPrefixRangeExpr As Regex

    ''' <summary>
    ''' A bit set of FloorRangeOptions flags, tested with And wherever behaviour depends on it.
    ''' </summary>
    Private _options As FloorRangeOptions
    Private _entrySeparator As Char
    Private _rangeSeparator As Char


    Public Sub New()
        MyClass.New(FloorRangeOptions.None)
    End Sub

    Public Sub New(ByVal options As FloorRangeOptions)
        MyClass.New(options, defaultEntrySeparator, defaultRangeSeparator)
    End Sub

    ''' <summary>
    ''' Assigning RangeSeparator through its property is the step that builds the range regexes, so
    ''' this assignment must stay in the constructor that the other two call.
    ''' </summary>
    Public Sub New(ByVal options As FloorRangeOptions, ByVal entrySeparator As Char, ByVal rangeSeparator As Char)
        Me.Options = options
        Me.EntrySeparator = entrySeparator
        Me.RangeSeparator = rangeSeparator
    End Sub

    Public Property Options() As FloorRangeOptions
        Get
            Return _options
        End Get
        Set(ByVal value As FloorRangeOptions)
            _options = value
        End Set
    End Property

    Public Property EntrySeparator() As Char
        Get
            Return _entrySeparator
        End Get
        Set(ByVal value As Char)
            _entrySeparator = value
        End Set
    End Property

    Public Property RangeSeparator() As Char
        Get
            Return _rangeSeparator
        End Get
        Set(ByVal value As Char)
            ' Skipping an unchanged value avoids rebuilding the three regexes.
            If value = _rangeSeparator Then Return
            _rangeSeparator = value

            OnRangeSeparatorChanged()
        End Set
    End Property

    Private Sub OnRangeSeparatorChanged()
        ' The separator is escaped, so a regex metacharacter such as "+" or "(" matches only
        ' itself.
        numRangeExpr = New Regex("^(\d+)" & Regex.Escape(_rangeSeparator) & "(\d+)$")
        numAlphaRangeExpr = New Regex("^([A-Za-z]*)(\d+)" & Regex.Escape(_rangeSeparator) & "(\d+)$")
        matchingPrefixRangeExpr = New Regex("^([A-Za-z]*)(\d+)" & Regex.Escape(_rangeSeparator) & "\1(\d+)$")
    End Sub

    ''' <summary>
    ''' Returns Nothing, not an empty array, for null or empty input. Entries without the range
    ''' separator, such as "B12" or "x", are copied through unchecked; only ranges are validated.
    ''' Example with AllowAlphaPrefix: "1,B3-5,7" gives "1","B3","B4","B5","7".
    ''' </summary>
    Public Function Parse(ByVal range As String) As String()
        If String.IsNullOrEmpty(range) Then Return Nothing

        Dim m As Match, alpha As String, startText As String, endText As String, start As Integer, [end] As Integer
        Dim valid As Boolean, errorText As String, separatorIndex As Integer

        ' Left at its default of None unless RemoveEmptyEntries is set, so ",," otherwise yields
        ' empty entries that are kept in place.
        Dim splitOptions As StringSplitOptions
        If (Me.Options And FloorRangeOptions.RemoveEmptyEntries) <> 0 Then _
            splitOptions = StringSplitOptions.RemoveEmptyEntries

        Dim floors As New List(Of String)
        Dim entry As String, direction As Integer

        For Each entry In range.Split(New Char() {Me.EntrySeparator}, splitOptions)
            If String.IsNullOrEmpty(entry) Then
                floors.Add(entry)
            Else
                separatorIndex = entry.IndexOf(Me.RangeSeparator)
                If separatorIndex < 0 Then
                    floors.Add(entry)
                Else
                    valid = True

                    ' A separator at either end, as in "-3" or "3-", is rejected before any regex
                    ' runs.
                    If separatorIndex = 0 OrElse separatorIndex = entry.Length - 1 Then
                        valid = False
                        errorText = My.Resources.FrpMissingOutside
                    Else
                        ' Digits-only ranges are accepted under every option combination; the
                        ' alpha patterns are tried only when this match fails.
                        m = Me.numRangeExpr.Match(entry)
                        If m.Success Then
                            alpha = String.Empty
                            startText = m.Groups(1).Value
                            endText = m.Groups(2).Value
                        ElseIf (Me.Options And FloorRangeOptions.AllowAlphaPrefix) = 0 Then
                            ' No alphabetic prefixes
                            valid = False
                            errorText = My.Resources.FrpOnlyDigitsAllowed
                        Else
                            ' Prefix placement is exclusive. With RequireMatchingPrefix only
                            ' "B1-B3" is accepted and "B1-3" is rejected. Without it only "B1-3"
                            ' is accepted, and "B1-B3" falls through to the invalid-characters
                            ' error.
                            m = Me.numAlphaRangeExpr.Match(entry)
                            If m.Success Then
                                If (Me.Options And FloorRangeOptions.RequireMatchingPrefix) <> 0 Then
                                    valid = False
                                    errorText = My.Resources.FrpNoMatchingPrefix
                                Else
                                    alpha = m.Groups(1).Value
                                    startText = m.Groups(2).Value
                                    endText = m.Groups(3).Value
                                End If
                            ElseIf (Me.Options And FloorRangeOptions.RequireMatchingPrefix) <> 0 Then
                                m = Me.matchingPrefixRangeExpr.Match(entry)
                                If m.Success Then
                                    alpha = m.Groups(1).Value
                                    startText = m.Groups(2).Value
                                    endText = m.Groups(3).Value
                                Else
                                    valid = False
                                    errorText = My.Resources.FrpInvalidCharacters
                                End If
                            Else
                                valid = False
                                errorText = My.Resources.FrpInvalidCharacters
                            End If
                        End If
                    End If

                    If valid Then
                        ' TryParse fails on digit strings too long for Int32, which reports a
                        ' non-integer value. Leading zeros parse normally, so "01-03" expands to
                        ' "1","2","3".
                        If Int32.TryParse(startText, start) AndAlso Int32.TryParse(endText, [end]) Then
                            If start > [end] AndAlso (Me.Options And FloorRangeOptions.AllowReverseRanges) = 0 Then
                                valid = False
                                errorText = My.Resources.FrpStartGreaterThanEnd
                            End If
                        Else
                            valid = False
                            errorText = My.Resources.FrpNonIntegerRangeValue
                        End If
                    End If

                    If valid Then
                        ' The direction makes the For loop count down for reverse ranges. Equal
                        ' bounds yield a single floor: "4-4" gives just "4".
                        If start > [end] Then direction = -1 Else direction = 1

                        If String.IsNullOrEmpty(alpha) Then
                            For i As Integer = start To [end] Step direction
                                floors.Add(i.ToString(CultureInfo.InvariantCulture))
                            Next
                        Else
                            For i As Integer = start To [end] Step direction
                                floors.Add(alpha & i.ToString(CultureInfo.InvariantCulture))
                            Next
                        End If
                    Else
                        ' ThrowOnInvalidRange takes precedence over RemoveInvalidRanges. With
                        ' neither flag set, the bad entry is kept in the output exactly as
                        ' written.
                        If (Me.Options And FloorRangeOptions.ThrowOnInvalidRange) <> 0 Then
                            Throw New InvalidRangeException(errorText, entry)
                        ElseIf (Me.Options And FloorRangeOptions.RemoveInvalidRanges) = 0 Then
                            floors.Add(entry)
                        End If
                    End If
                End If
            End If
        Next

        Return floors.ToArray()
    End Function

    ''' <summary>
    ''' Null or empty input gives an empty string. A single element is returned as is, without being
    ''' checked against the patterns or options.
    ''' </summary>
    Public Function ToRangeString(ByVal floors() As String) As String
        If floors Is Nothing OrElse floors.Length = 0 Then
            Return String.Empty
        ElseIf floors.Length = 1 Then
            Return floors.First()
        Else
            Return ToRangeString(floors.AsEnumerable())
        End If
    End Function

    ''' <summary>
    ''' Joins runs of consecutive numbers that share a prefix. An entry that fails the pattern
    ''' or Int32 parsing is copied verbatim and ends the current run. Here rangeStart holds the
    ''' first value of a run and rangeEnd the latest one. RangeToString receives them in that
    ''' order, so output reads first to last.
    ''' </summary>
    Public Function ToRangeString(ByVal floors As IEnumerable(Of String)) As String
        If floors Is Nothing Then Return String.Empty

        Dim sbRange As New List(Of String)

        Dim m As Match, value As Integer
        Dim inRange As Boolean = False, valid As Boolean, prefix As String = Nothing, alpha As String = Nothing, digits As String = Nothing
        Dim rangeStart As Integer, rangeEnd As Integer

        ' Example with AllowAlphaPrefix: "1","2","3","5","B1","B2" gives "1-3,5,B1-2", or
        ' "1-3,5,B1-B2" when RequireMatchingPrefix is also set. A change of prefix closes the
        ' current run.
        For Each f As String In floors
            ' Empty entries are dropped under RemoveEmptyEntries. Otherwise they close any open
            ' run and are kept, so the output has an empty slot in the same position.
            If String.IsNullOrEmpty(f) Then
                If (Me.Options And FloorRangeOptions.RemoveEmptyEntries) = 0 Then
                    If inRange Then
                        sbRange.Add(RangeToString(rangeStart, rangeEnd, alpha))
                        inRange = False
                    End If

                    sbRange.Add(String.Empty)
                End If
            Else
                valid = True

                ' Without AllowAlphaPrefix, an entry like "B1" fails the digits pattern and is
                ' copied verbatim.
                If (Me.Options And FloorRangeOptions.AllowAlphaPrefix) = 0 Then
                    ' No alphabetic prefixes
                    m = Me.numEntryExpr.Match(f)

                    If m.Success Then
                        prefix = String.Empty
                        digits = m.Groups(0).Value
                    Else
                        valid = False
                    End If
                Else
                    m = Me.numAlphaEntryExpr.Match(f)

                    If m.Success Then
                        prefix = m.Groups(1).Value
                        digits = m.Groups(2).Value
                    Else
                        valid = False
                    End If
                End If

                If valid AndAlso Not Int32.TryParse(digits, value) Then valid = False

                If valid Then
                    If inRange AndAlso prefix = alpha Then
                        ' A one-value run can grow either way, and its second value fixes the
                        ' direction; downward is allowed only with AllowReverseRanges. Later
                        ' values must keep stepping the same way.
                        If rangeStart = rangeEnd Then
                            If value = rangeStart + 1 OrElse (value = rangeStart - 1 AndAlso (Me.Options And FloorRangeOptions.AllowReverseRanges) <> 0) Then
                                rangeEnd = value
                            Else
                                sbRange.Add(RangeToString(rangeStart, rangeEnd, alpha))
                                alpha = prefix
                                rangeStart = value
                                rangeEnd = value
                            End If
                        ElseIf rangeStart < rangeEnd AndAlso value = rangeEnd + 1 Then
                            rangeEnd += 1
                        ElseIf rangeStart > rangeEnd AndAlso value = rangeEnd - 1 Then
                            rangeEnd -= 1
                        Else
                            sbRange.Add(RangeToString(rangeStart, rangeEnd, alpha))
                            alpha = prefix
                            rangeStart = value
                            rangeEnd = value
                        End If
                    Else
                        ' Reached when no run is open or the prefix differs; any open run is
                        ' flushed and this entry starts a new one-value run.
                        If inRange Then sbRange.Add(RangeToString(rangeStart, rangeEnd, alpha))

                        inRange = True
                        alpha = prefix
                        rangeStart = value
                        rangeEnd = value
                    End If
                Else
                    If inRange Then
                        sbRange.Add(RangeToString(rangeStart, rangeEnd, alpha))
                        inRange = False
                    End If

                    sbRange.Add(f)
                End If
            End If
        Next

        If inRange Then
            sbRange.Add(RangeToString(rangeStart, rangeEnd, alpha))
        End If

        Return String.Join(Me.EntrySeparator, sbRange.ToArray())
    End Function

    ''' <summary>
    ''' Integers carry no prefix and never produce empty entries. The loop lags one value behind:
    ''' prevValue is emitted, or joined to a run, once the next value is known. Example with
    ''' AllowReverseRanges: 3,4,5,7,6 gives "3-5,7-6"; without it the result is "3-5,7,6".
    ''' </summary>
    Public Function ToRangeString(ByVal floors As IEnumerable(Of Integer)) As String
        If floors Is Nothing Then Return String.Empty

        Dim sbRange As New List(Of String)

        Dim value As Integer
        Dim direction As Integer
        Dim inRange As Boolean
        Dim rangeStart As Integer
        Dim prevValue As Integer, finalText As String

        Using e As IEnumerator(Of Integer) = floors.GetEnumerator()
            If Not e.MoveNext() Then
                finalText = String.Empty
            Else
                prevValue = e.Current
                While e.MoveNext()
                    value = e.Current

                    If inRange Then
                        ' Ending a run does not test the current value; it becomes prevValue and
                        ' may open a new run on the next pass.
                        If value <> prevValue + direction Then
                            sbRange.Add(String.Format(CultureInfo.InvariantCulture, "{0}{2}{1}", rangeStart, prevValue, Me.RangeSeparator))
                            inRange = False
                        End If
                    Else
                        ' Int32 extremes are emitted singly, so the prevValue + 1 and prevValue -
                        ' 1 tests below cannot overflow when a run would start.
                        If prevValue = Int32.MaxValue OrElse prevValue = Int32.MinValue Then
                            sbRange.Add(prevValue.ToString(CultureInfo.InvariantCulture))
                        ElseIf value = prevValue + 1 Then
                            rangeStart = prevValue
                            direction = 1
                            inRange = True
                        ElseIf (Me.Options And FloorRangeOptions.AllowReverseRanges) <> 0 AndAlso value = prevValue - 1 Then
                            rangeStart = prevValue
                            direction = -1
                            inRange = True
                        Else
                            sbRange.Add(prevValue.ToString(CultureInfo.InvariantCulture))
                        End If
                    End If

                    prevValue = value
                End While

                ' The last value is still pending after the loop, so it is flushed here, either as
                ' the end of the open run or as a single value.
                If inRange Then
                    sbRange.Add(String.Format(CultureInfo.InvariantCulture, "{0}{2}{1}", rangeStart, prevValue, Me.RangeSeparator))
                Else
                    sbRange.Add(prevValue.ToString(CultureInfo.InvariantCulture))
                End If

                finalText = String.Join(Me.EntrySeparator, sbRange.ToArray())
            End If
        End Using

        Return finalText
    End Function

    ''' <summary>
    ''' The prefix goes before the start, and also before the end only under RequireMatchingPrefix.
    ''' This mirrors the two range forms Parse accepts, so the output parses back under the same
    ''' options. Equal bounds print one number.
    ''' </summary>
    Private Function RangeToString(ByVal rangeStart As Integer, ByVal rangeEnd As Integer, ByVal prefix As String) As String
        Dim sb As New StringBuilder

        If Not String.IsNullOrEmpty(prefix) Then sb.Append(prefix)
        sb.Append(rangeStart)

        If rangeStart <> rangeEnd Then
            sb.Append(Me.RangeSeparator)

            If Not String.IsNullOrEmpty(prefix) AndAlso (Me.Options And FloorRangeOptions.RequireMatchingPrefix) <> 0 Then
                sb.Append(prefix)
            End If

            sb.Append(rangeEnd)
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Each shared overload builds a new parser, so its options and separators apply only to that
    ''' one call.
    ''' </summary>
    Public Shared Function Parse(ByVal range As String, ByVal options As FloorRangeOptions) As String()
        Return Parse(range, options, defaultEntrySeparator, defaultRangeSeparator)
    End Function

    Public Shared Function Parse(ByVal range As String, ByVal options As FloorRangeOptions, ByVal entrySeparator As Char, ByVal rangeSeparator As Char) As String()
        Dim frp As New FloorRangeParser(options, entrySeparator, rangeSeparator)
        Return frp.Parse(range)
    End Function

    Public Shared Function ToRangeString(ByVal floors() As String, ByVal options As FloorRangeOptions) As String
        Return ToRangeString(floors, options, defaultEntrySeparator, defaultRangeSeparator)
    End Function

    Public Shared Function ToRangeString(ByVal floors() As String, ByVal options As FloorRangeOptions, ByVal entrySeparator As Char, ByVal rangeSeparator As Char) As String
        Dim frp As New FloorRangeParser(options, entrySeparator, rangeSeparator)
        Return frp.ToRangeString(floors)
    End Function

    Public Shared Function ToRangeString(ByVal floors As IEnumerable(Of String), ByVal options As FloorRangeOptions) As String
        Return ToRangeString(floors, options, defaultEntrySeparator, defaultRangeSeparator)
    End Function

    Public Shared Function ToRangeString(ByVal floors As IEnumerable(Of String), ByVal options As FloorRangeOptions, ByVal entrySeparator As Char, ByVal rangeSeparator As Char) As String
        Dim frp As New FloorRangeParser(options, entrySeparator, rangeSeparator)
        Return frp.ToRangeString(floors)
    End Function

    Public Shared Function ToRangeString(ByVal floors As IEnumerable(Of Integer), ByVal options As FloorRangeOptions) As String
        Return ToRangeString(floors, options, defaultEntrySeparator, defaultRangeSeparator)
    End Function

    Public Shared Function ToRangeString(ByVal floors As IEnumerable(Of Integer), ByVal options As FloorRangeOptions, ByVal entrySeparator As Char, ByVal rangeSeparator As Char) As String
        Dim frp As New FloorRangeParser(options, entrySeparator, rangeSeparator)
        Return frp.ToRangeString(floors)
    End Function

End Class
