#Region "Imports statements"

Option Explicit On
Option Strict On

Imports System
Imports System.Globalization
Imports System.Text
Imports System.Web
Imports System.Text.RegularExpressions
Imports BaseClasses.Resources

#End Region

Namespace BaseClasses.Utils

    ''' <summary>
    ''' Module members are shared. The only shared state is the cached format-specifier pattern.
    ''' </summary>
    Public Module StringUtils

#Region "Constants"

        ''' <summary>
        ''' This matches one character that is not an ASCII letter or digit, so accented letters and
        ''' '_' count as dividers.
        ''' </summary>
        Public Const wordDividers As String = "[^a-zA-Z0-9]"

#End Region

#Region "Static functions"

        Function RemoveCharsFromString(ByVal chars As Char(), ByVal s As String) As String

            ' Nothing passes through. Each character in chars is removed everywhere it occurs,
            ' using an ordinal match.
            If s Is Nothing Then Return s
            For Each c As Char In chars
                s = s.Replace(c, "")
            Next
            Return s

        End Function

        ''' <summary>
        ''' Whitespace is collapsed before any tag handling, so newlines in the source become
        ''' spaces. Only &lt;br&gt;, &lt;p...&gt; and &lt;tr...&gt; produce line breaks. Collapsing
        ''' first also removes newlines inside tags, which lets "&lt;.*?&gt;" match them, since "."
        ''' does not cross line breaks without Singleline.
        ''' </summary>
        Function ConvertHTMLToPlainText(ByVal htmlContent As String) As String
            Dim ret As String = ""
            If String.IsNullOrEmpty(htmlContent) Then
                Return htmlContent
            End If

            'encode HTML character entities that could represent whitespace (this could be weird, but internet explorer sends &#160; characters
            'when the content is copied in from somewhere else)
            'see: http://www.w3.org/TR/html4/sgml/entities.html and http://www.w3.org/2003/entities/

            'lowercase only needed for entities that do not decode as written; MatchEvaluator returns a lowercase representation of those matches.
            ret = Regex.Replace(htmlContent, "&(\w*;)?", New MatchEvaluator(Function(m As Match) If(HttpUtility.HtmlDecode(m.Value) <> m.Value, m.Value, m.Value.ToLower())))
            'part 2
            ret = HttpUtility.HtmlDecode(ret)
            'check for additional "&"
            ret = Regex.Replace(ret, "&(\w*;)?", New MatchEvaluator(Function(m As Match) If(HttpUtility.HtmlDecode(m.Value) <> m.Value, m.Value, m.Value.ToLower())))
            ' The second lowercase-and-decode pass handles entities encoded twice. For example,
            ' "&AMP;NBSP;" becomes "&amp;NBSP;", then "&NBSP;", then "&nbsp;", and finally a
            ' no-break space. A third level of encoding survives as literal "&nbsp;" text, which
            ' the next step turns into a space. Decoding runs before the tag rules, so encoded
            ' markup such as "&lt;b&gt;" becomes a real tag and is stripped.
            ret = HttpUtility.HtmlDecode(ret)

            'remove multiple &nbsp sequences and replace with a single space
            ret = Regex.Replace(ret, "(&nbsp;)+", " ", RegexOptions.IgnoreCase)
            'remove multiple whitespace sequences and replace with a single space
            ret = Regex.Replace(ret, "\s+", " ")

            'change br tags into a form that should survive all the replace commands below (##LB##)
            ret = Regex.Replace(ret, "(<br>|<br/>|<br />)", "##LB##", RegexOptions.IgnoreCase)

            'change <p> tags into a form that should survive all the replace commands below (##LB####LB##)
            ret = Regex.Replace(ret, "<p.*?>", "##LB####LB##", RegexOptions.IgnoreCase)

            ' change table <tr> tags to ##LB##
            ret = Regex.Replace(ret, "<tr.*?>", "##LB##", RegexOptions.IgnoreCase)

            ' remove table tags: </tr>, </td>, <table>, </table>
            ret = Regex.Replace(ret, "(</tr.*?>|</td.*?>|<table.*?>|</table.*?>)", String.Empty, RegexOptions.IgnoreCase)

            ' <td> replace with space
            ret = Regex.Replace(ret, "<td.*?>", " ", RegexOptions.IgnoreCase)
            'do not replace unordered list tags with any text
            'remove all other HTML tags
            ret = Regex.Replace(ret, "<.*?>", String.Empty)
            'replace any nulls with spaces for Word-created HTML
            ret = ret.Replace(ChrW(0), " "c)
            'remove multiple whitespace sequences (including nulls) and replace with a single space
            ret = Regex.Replace(ret, "\s+", " ")
            'remove whitespace in front of and following LB
            ret = Regex.Replace(ret, "\s*##LB##\s*", "##LB##", RegexOptions.IgnoreCase)
            'remove multiple LB sequences and replace with two breaks
            ret = Regex.Replace(ret, "(##LB##){3,}", "##LB####LB##", RegexOptions.IgnoreCase)
            'change LB sequences to carriage returns
            ret = Regex.Replace(ret, "##LB##", ControlChars.CrLf, RegexOptions.IgnoreCase)

            ' The ##LB## markers contain no angle brackets, so they survive tag removal. Runs of
            ' three or more are capped at two, so there is never more than one blank line. For
            ' example, "a<br><br><br>b" gives "a" CrLf CrLf "b". Breaks at the very start or end
            ' are kept.
            Return ret
        End Function

        ''' <summary>
        ''' forward trims the end to a word boundary, backward trims the start, and both trims both
        ''' ends.
        ''' </summary>
        Public Enum Direction
            forward
            backward
            both
        End Enum 'Direction

        'Function returns sub-string with whole words that are located within or have at least one character within specified interval.
        'begIndex - specified begin index of interval
        'endIndex - specified end index of interval
        'direction - specifies direction in which words should be located.
        Function GetSubstringWithWholeWords(ByVal original As String, ByVal begIndex As Integer, ByVal endIndex As Integer, ByVal dir As Direction) As String
            If String.IsNullOrEmpty(original) Then
                Return ""
            End If
            If begIndex < 0 Then
                begIndex = 0
            End If
            If endIndex > original.Length - 1 Then
                endIndex = original.Length - 1
            End If
            Dim res As String = ""
            ' Each match is a single divider character, so two spaces give two consecutive
            ' matches. The loops rely on that to tell runs of dividers apart from words.
            Dim reg As New Regex(wordDividers, RegexOptions.IgnoreCase)

            ' forward keeps the start at begIndex, even in the middle of a word, and cuts the end
            ' back to the last word that ends by endIndex. Example: "the quick brown" from 0 to 7
            ' gives "the", and from 0 to 8 gives "the quick".
            If dir = Direction.forward Then
                'Get the first whole word within interval
                Dim curBegInd As Integer = begIndex
                Dim curEndInd As Integer = begIndex

                If reg.IsMatch(original, begIndex) Then
                    Dim m As Match
                    For Each m In reg.Matches(original, begIndex)
                        ' The + 1 lets a divider just past the interval close a word that ends
                        ' exactly on endIndex.
                        If m.Index <= endIndex + 1 Then
                            ' A gap of at least one character since the previous divider means a
                            ' word ended here. curBegInd ends up on the divider that follows the
                            ' last such word.
                            If curEndInd < m.Index - 1 Then
                                'set a next begin index
                                curBegInd = m.Index
                            End If
                            'set next end index
                            curEndInd = m.Index
                        Else
                            Exit For
                        End If
                    Next
                    If endIndex = original.Length - 1 AndAlso curEndInd < endIndex Then
                        'the last word reaches the end of the string
                        curBegInd = original.Length
                    End If
                Else
                    ' With no divider from begIndex on, the whole rest of the string is returned,
                    ' even beyond endIndex.
                    curBegInd = original.Length
                End If
                If curBegInd = begIndex Then
                    'there are no whole words in interval
                    Return ""
                End If
                ' This moves curBegInd from the divider back to the last character of the word
                ' before it.
                curBegInd = curBegInd - 1
                Return original.Substring(begIndex, curBegInd - begIndex + 1)
            ElseIf dir = Direction.backward Then
                'Get the last whole word within interval
                Dim curEndInd As Integer = endIndex
                ' backward keeps the end at endIndex, so the last word may be cut; only the start
                ' is moved forward.
                If begIndex = 0 Then
                    'Interval starts from the first characted of string
                    curEndInd = 0
                ElseIf reg.IsMatch(original.Chars(begIndex - 1)) AndAlso Not reg.IsMatch(original.Chars(begIndex)) Then
                    'Interval starts from the first character of whole word
                    curEndInd = begIndex
                Else
                    'Interval starts from a middle of a whole word
                    If reg.IsMatch(original, begIndex) Then
                        Dim m As Match
                        For Each m In reg.Matches(original, begIndex)
                            ' Only dividers at most endIndex - 2 count. curEndInd starts at
                            ' endIndex to mark that none has been seen yet.
                            If (m.Index + 1 >= begIndex) AndAlso (m.Index + 1 < endIndex) Then
                                'get the first index of the current whole word to initialize current end index
                                'that will be compared with results of the checks below
                                If (m.Index - curEndInd = 1) OrElse (curEndInd = endIndex) Then
                                    'We've found the next whole word or the current end index is end index of interval
                                    curEndInd = m.Index
                                Else
                                    'We've found a beginning of whole word.
                                    'Set current end index to it and exit from the loop
                                    curEndInd = curEndInd + 1
                                    Exit For
                                End If
                            End If
                        Next
                        If curEndInd <> endIndex AndAlso reg.IsMatch(original.Chars(curEndInd)) Then
                            curEndInd = curEndInd + 1
                        End If
                    End If
                End If
                If curEndInd = endIndex Then
                    'there are no whole words in interval
                    Return ""
                Else
                    Return original.Substring(curEndInd, endIndex - curEndInd + 1)
                End If
            Else 'can be only dir = Direction.both
                ' both runs the forward pass to find the end, then the backward pass over begIndex
                ' up to that end.
                Dim curBegInd As Integer = begIndex
                Dim curEndInd As Integer = begIndex

                If reg.IsMatch(original, begIndex) Then
                    Dim m As Match
                    For Each m In reg.Matches(original, begIndex)
                        If m.Index <= endIndex + 1 Then
                            If curEndInd < m.Index - 1 Then
                                'set a next begin index
                                curBegInd = m.Index
                            End If
                            'set next end index
                            curEndInd = m.Index
                        Else
                            Exit For
                        End If
                    Next
                    If endIndex = original.Length - 1 AndAlso curEndInd < endIndex Then
                        'the last word reaches the end of the string
                        curBegInd = original.Length
                    End If
                Else
                    curBegInd = original.Length
                End If
                If curBegInd = begIndex Then
                    'there are no whole words in interval
                    Return ""
                End If
                ' From here curBegInd is the last character of the forward result, and the
                ' backward pass below uses it as its end.
                curBegInd = curBegInd - 1

                'Search for backward direction
                Dim begIndBack As Integer = curBegInd
                If begIndex = 0 Then
                    'Interval starts from the first characted of string
                    begIndBack = 0
                ElseIf reg.IsMatch(original.Chars(begIndex - 1)) AndAlso Not reg.IsMatch(original.Chars(begIndex)) Then
                    'Interval starts from the first character of whole word
                    begIndBack = begIndex
                Else
                    'Interval starts from a middle of a whole word
                    If reg.IsMatch(original, begIndex) Then
                        Dim m As Match
                        For Each m In reg.Matches(original, begIndex)
                            If (m.Index + 1 >= begIndex) AndAlso (m.Index + 1 < curBegInd) Then
                                'get the first index of the current whole word to initialize current end index
                                'that will be compared with results of the checks below
                                If (m.Index - begIndBack = 1) OrElse (begIndBack = curBegInd) Then
                                    'We've found the next whole word or the current end index is end index of interval
                                    begIndBack = m.Index
                                Else
                                    'We've found a beginning of whole word.
                                    'Set current end index to it and exit from the loop
                                    begIndBack = begIndBack + 1
                                    Exit For
                                End If
                            End If
                        Next
                        If begIndBack <> curBegInd AndAlso reg.IsMatch(original.Chars(begIndBack)) Then
                            begIndBack = begIndBack + 1
                        End If
                    End If
                End If
                If begIndBack = curBegInd Then
                    'there are no whole words in interval
                    Return ""
                Else
                    Return original.Substring(begIndBack, curBegInd - begIndBack + 1)
                End If
            End If
        End Function

        ''' <summary>
        ''' Modifies the capitalization of the characters in the input string randomly (for testing purposes only).
        ''' </summary>
        ''' <param name="name">The original string.</param>
        ''' <returns>The modified string.</returns>
        ''' <remarks>Only characters that match the IsLetter method are modified.  The capitalization is changed to its opposite.</remarks>
        Public Function ModifyName(ByVal name As String) As String

            ' Nothing and whitespace-only names come back unchanged.
            If name Is Nothing OrElse name.Trim() = "" Then
                Return name
            End If

            Dim result As String = ""
            Try
                ' A new Random on each call is seeded from the clock, so calls in quick succession
                ' can produce the same pattern.
                Dim rand As New Random()
                Dim chars As Char() = name.ToCharArray()

                For i As Integer = 0 To chars.Length - 1
                    If Char.IsLetter(chars(i)) Then
                        ' Next(0, 2) returns 0 or 1, so each letter flips case with even odds.
                        Dim x As Integer = rand.Next(0, 2)
                        If x > 0 Then
                            Dim upCase As Boolean = Char.IsLower(chars(i))
                            If upCase Then
                                chars(i) = Char.ToUpper(chars(i), CultureInfo.CurrentCulture)
                            Else
                                chars(i) = Char.ToLower(chars(i), CultureInfo.CurrentCulture)
                            End If
                        End If
                    End If

                Next

                result = New String(chars)
            Catch ex As Exception
                ' just return the original name
                result = name
            End Try

            If result Is Nothing OrElse result.Length <> name.Length Then
                ' just return the original name
                result = name
            End If

            Return result
        End Function

        Function RemoveInvalidCharsFromString(ByVal validChars As Char(), ByVal s As String) As String

            Dim invalidChars As Char() = Nothing

            If s Is Nothing Then Return s

            ' This takes two passes. Removing the valid characters leaves exactly the invalid
            ' ones, which are then removed from the original. Example: valid {'a','b'} with s
            ' "abc1a" gives invalid "c1" and result "aba".
            invalidChars = RemoveCharsFromString(validChars, s).ToCharArray()
            s = RemoveCharsFromString(invalidChars, s)

            Return s

        End Function

        ''' <summary>
        ''' Reverses a format string: each {n} becomes a greedy named group, and the captured texts
        ''' come back in index order. Example: format "{0}-{1}" with input "ab-cd-ef" gives
        ''' {"ab-cd", "ef"}, because the first group takes as much as it can.
        ''' </summary>
        Function Unformat(ByVal format As String, ByVal formattedString As String) As Object()
            Dim b As New StringBuilder()
            Dim pieces As String() = SplitFormatString(format, False)
            Dim numMatchingGroups As Integer = 0
            b.Append("^")
            For Each piece As String In pieces
                If piece.StartsWith("{", StringComparison.InvariantCulture) Then
                    Dim pStartName As Integer = 1
                    Dim pEndName As Integer = piece.IndexOfAny(",:}".ToCharArray())
                    ' The text between "{" and the first ',', ':' or '}' must parse as an integer,
                    ' so a specifier like {0.recordName} throws here.
                    Dim name As Integer = Int32.Parse(piece.Substring(pStartName, pEndName - pStartName))
                    ' The result has one entry per index up to the highest one seen, so a format
                    ' using only {2} still yields three entries.
                    numMatchingGroups = Math.Max(numMatchingGroups, name + 1)
                    Dim minMatchLength As Integer = -1
                    Dim dot As String
                    If minMatchLength < 0 Then
                        dot = ".*"
                    Else
                        dot = ".{" & minMatchLength & "}"
                    End If

                    b.Append("(?<match")
                    b.Append(name)
                    b.Append(">")
                    b.Append(dot)
                    b.Append(")")
                Else
                    b.Append(Regex.Escape(piece))
                End If
            Next piece
            b.Append("$")
            ' Singleline lets groups span newlines, and the ^ and $ anchors force the whole input
            ' to match.
            Dim m As Match = Regex.Match(formattedString, b.ToString(), RegexOptions.ExplicitCapture Or RegexOptions.Singleline)
            Dim result As ArrayList = New ArrayList(numMatchingGroups)
            Dim n As Integer
            For n = 0 To numMatchingGroups - 1 Step 1
                Dim target As String = "${match" & n & "}"
                ' If the input does not fit the format, the match fails and Result throws.
                Dim value As String = m.Result(target)
                result.Add(value)
            Next n
            Return result.ToArray()
        End Function

#End Region

#Region "Static data"

        Private _FormatSpecifierPattern As String

#End Region

#Region "Static properties"

        ''' <summary>
        ''' This matches "{", at least one character other than "}", and then "}". So "{}" is not a
        ''' specifier, and nested braces are not supported. "{0:N2}" matches as a whole.
        ''' </summary>
        Private ReadOnly Property FormatSpecifierPattern() As String
            Get
                If IsNothing(_FormatSpecifierPattern) Then
                    SyncLock GetType(StringUtils)
                        If IsNothing(_FormatSpecifierPattern) Then
                            'the "[^}]+" portion of the regex means one or more characters
                            'that are not "}"
                            _FormatSpecifierPattern = "\{[^}]+}"
                        End If
                    End SyncLock
                End If

                Return _FormatSpecifierPattern
            End Get
        End Property

#End Region

#Region "Static methods"

        ''' <summary>
        ''' This is a case-insensitive replace. Both sides are upper-cased with the invariant
        ''' culture only to find positions, and the inserted text keeps newValue's case. Example:
        ''' ("Foo foo", "FOO", "bar") gives "bar bar". Nothing returns Nothing.
        ''' </summary>
        Function InvariantReplace(ByVal stringToModify As String, ByVal oldValue As String, ByVal newValue As String) As String
            If IsNothing(stringToModify) Then
                Return Nothing
            ElseIf InvariantUCase(stringToModify).Equals(InvariantUCase("")) Then
                Return ""
            ElseIf InvariantUCase(oldValue).Equals(InvariantUCase("")) Then
                Return stringToModify
            ElseIf InvariantUCase(oldValue).Equals(InvariantUCase(newValue)) Then
                Return stringToModify
            Else
                Dim replaceIndex As Integer = InvariantUCase(stringToModify).IndexOf(InvariantUCase(oldValue), StringComparison.InvariantCulture)
                While replaceIndex >= 0
                    stringToModify = stringToModify.Remove(replaceIndex, InvariantUCase(oldValue).Length).Insert(replaceIndex, newValue)
                    ' The search resumes after the inserted text, so a newValue that contains
                    ' oldValue is not replaced again.
                    replaceIndex = InvariantUCase(stringToModify).IndexOf(InvariantUCase(oldValue), replaceIndex + InvariantUCase(newValue).Length, StringComparison.InvariantCulture)
                End While

                Return stringToModify
            End If
        End Function

        ''' <summary>
        ''' Splits a "format string" like "Pattern is {0.recordName} weekly" into
        '''  a list of 3 separate strings: { "Pattern is ", "{0.recordName}", " weekly" }
        '''
        ''' </summary>
        ''' <param name="formatString">the "format string" to be split</param>
        ''' <param name="bReturnTextOnly">if true, strips out the format
        '''  specifiers so the returned array only contains text; if false,
        '''  returns an array that includes all the format specifiers, like this:
        '''  { "Pattern is ", "{0.recordName}", " weekly" }</param>
        '''
        Function SplitFormatString(ByVal formatString As String, _
            ByVal bReturnTextOnly As Boolean) As [String]()
            Dim regexOptions As RegexOptions = RegexOptions.None
            Dim pattern As String

            If bReturnTextOnly Then
                'note: the FormatSpecifierPattern ends with a "+" that matches
                '  1 or more repetitions of a character, so even though we are
                '  using a Regex.Split() it will never return two subsequent
                '  "format specifier" matches, so we know it will return "text
                '  only" substrings.
                pattern = FormatSpecifierPattern
            Else
                'adding the parentheses around the FormatSpecifierPattern makes
                ' the Regex.Split() also return the "format specifier" matches
                ' (the regular expression was not modified except to add the
                ' parentheses).
                pattern = "(" & FormatSpecifierPattern & ")"
            End If

            Dim regex As Regex = New Regex(pattern, regexOptions)
            ' With the capturing group, Split interleaves text and specifiers and keeps empty text
            ' entries. For example, "{0}{1}" gives "", "{0}", "", "{1}", "". A Nothing
            ' formatString throws.
            Dim split As String() = regex.Split(formatString)
            Return split
        End Function

        ''' <summary>
        ''' Turns named specifiers into positional ones, numbered by their order in
        ''' formatSpecifierNames. Example: "Hi {first}, {last,5:N}" with ("first", "last") gives "Hi
        ''' {0}, {1,5:N}".
        ''' </summary>
        Function ReplaceNamedFormatSpecifiers(ByVal format As String, ByVal bIgnoreCase As Boolean, ByVal bIgnoreWhitespace As Boolean, ByVal ParamArray formatSpecifierNames As String()) As String

            Dim ret As String = format
            Dim formatSpecStart As String = "\{"
            Dim iFmt As Integer
            Dim matchFormat As String = "(,-?\d+)?"
            Dim space As String = "(:[^\}]+)?"
            Dim formatSpecEnd As String = matchFormat + space + "\}"

            Dim options As RegexOptions = RegexOptions.ExplicitCapture

            If bIgnoreCase Then
                options = options Or RegexOptions.IgnoreCase
            End If

            iFmt = 0

            For Each name As String In formatSpecifierNames
                ' Escaping makes regex characters in a name, such as '.', match literally.
                Dim namePattern As String = Regex.Escape(name)

                If bIgnoreWhitespace Then
                    ' Surrounding whitespace is matched as part of the name and replaced with it,
                    ' so "{ first }" becomes "{0}".
                    namePattern = "(?:\s)*" & namePattern & "(?:\s)*"
                End If

                Dim specBuilder As StringBuilder = New StringBuilder(256)
                ' The lookbehind and lookahead keep the braces, alignment and format part out of
                ' the match, so only the name is replaced.
                specBuilder.Append("(?<=")
                specBuilder.Append(formatSpecStart)
                specBuilder.Append(")")
                specBuilder.Append("(?<Name>")
                specBuilder.Append(namePattern)
                specBuilder.Append(")")
                ' A name matches only when followed directly by ',', ':' or '}', so "first" does
                ' not hit "{firstName}".
                specBuilder.Append("(?=")
                specBuilder.Append(formatSpecEnd)
                specBuilder.Append(")")

                Dim replacement As String = iFmt.ToString()

                ret = Regex.Replace(ret, specBuilder.ToString(), replacement, options)
                iFmt += 1
            Next

            Return ret

        End Function

#Region "String Comparisons"

        ''' <summary>
        ''' Nothing becomes "", never Nothing, so results can be compared directly. InvariantUCase
        ''' does the same.
        ''' </summary>
        Function InvariantLCase(ByVal s As String) As String
            If IsNothing(s) Then
                s = String.Empty
            End If
            Return s.ToLower(CultureInfo.InvariantCulture)
        End Function

        Function InvariantLCase(ByVal c As Char) As Char
            Return Char.ToLower(c, CultureInfo.InvariantCulture)
        End Function

        Function InvariantUCase(ByVal s As String) As String
            If IsNothing(s) Then
                s = String.Empty
            End If
            Return s.ToUpper(CultureInfo.InvariantCulture)
        End Function

        Function InvariantUCase(ByVal c As Char) As Char
            Return Char.ToUpper(c, CultureInfo.InvariantCulture)
        End Function

        Function InvariantEquals(ByVal s As String, ByVal s2 As String, ByVal bIgnoreCase As Boolean) As Boolean
            ' Two Nothing values are equal. Nothing never equals a string, not even "".
            If IsNothing(s) AndAlso IsNothing(s2) Then
                Return True
            ElseIf Not IsNothing(s) AndAlso Not IsNothing(s2) Then
                ' The length check runs first, so strings of different length are never equal
                ' here, even where the invariant culture comparison alone would call them equal.
                If s.Length <> s2.Length Then
                    Return False
                End If
                Return (0 = [String].Compare(s, s2, bIgnoreCase, CultureInfo.InvariantCulture))
            End If
            Return False
        End Function

        Function InvariantStartsWith(ByVal s As String, ByVal prefix As String, ByVal bIgnoreCase As Boolean) As Boolean
            ' A Nothing s returns False, while a Nothing prefix throws. An empty prefix matches
            ' any s that is not Nothing.
            If IsNothing(s) Then
                Return False
            End If
            If IsNothing(prefix) Then
                Throw New ArgumentNullException("prefix")
            End If
            If s.Length < prefix.Length Then
                Return False
            End If
            Return [String].Compare(s, 0, prefix, 0, prefix.Length, bIgnoreCase, CultureInfo.InvariantCulture) = 0
        End Function

        Function StartsWithAny(ByVal s As String, ByVal ParamArray substrings As String()) As Boolean
            If IsNothing(s) Then
                Throw New ArgumentNullException("s")
            End If
            For Each st As String In substrings
                ' This uses the current culture, unlike the Invariant helpers. An empty entry
                ' matches any s, a Nothing entry throws, and an empty list returns False.
                If s.StartsWith(st) Then
                    Return True
                End If
            Next
            Return False
        End Function

        Function EndsWithAny(ByVal s As String, ByVal ParamArray substrings As String()) As Boolean
            If IsNothing(s) Then
                Throw New ArgumentNullException("s")
            End If
            For Each st As String In substrings
                If s.EndsWith(st) Then
                    Return True
                End If
            Next
            Return False
        End Function

        Function GetCharCount(ByVal source As String, ByVal c As Char, ByVal startIndex As Integer, ByVal count As Integer) As Integer
            If IsNothing(source) Then
                Throw New ArgumentNullException("source")
            End If
            If startIndex < 0 Then
                Throw New ArgumentOutOfRangeException(Nothing, RU.GetErrMsg( _
                 RU.ErrRes.MustBeNonNegative).Replace("{Parameter}", "Start Index").Replace("{Value}", startIndex.ToString()))
            End If
            If count < 1 Then
                Throw New ArgumentOutOfRangeException(Nothing, RU.GetErrMsg( _
                RU.ErrRes.MustBePositive).Replace("{Parameter}", "Count").Replace("{Value}", count.ToString()))
            End If

            Dim found As Integer = 0
            Dim endIndex As Integer = startIndex + count - 1
            ' c is widened to a one-character String here, so the search uses the
            ' culture-sensitive invariant comparison rather than an ordinal char match. startIndex
            ' + count must not pass the end of source, or IndexOf throws.
            Dim ind As Integer = source.IndexOf(c, startIndex, count, StringComparison.InvariantCulture)

            While 0 <= ind AndAlso ind < endIndex
                found += 1
                ind = source.IndexOf(c, ind + 1, endIndex - ind, StringComparison.InvariantCulture)
            End While

            If ind = endIndex Then
                found += 1
            End If

            Return found
        End Function

        Function IndexOfDigit(ByVal s As String) As Integer
            ' s must not be Nothing.
            Return IndexOfDigit(s, 0, s.Length)
        End Function

        Function IndexOfDigit(ByVal s As String, ByVal startIndex As Integer, ByVal count As Integer) As Integer
            Dim endIndex As Integer = startIndex + count - 1
            Dim i As Integer
            Dim c As Char
            ' Char.IsDigit accepts any Unicode decimal digit, not only '0' to '9'. A count of 0
            ' returns -1, and a range past the end throws.
            For i = startIndex To endIndex
                c = s(i)
                If Char.IsDigit(c) Then
                    Return i
                End If
            Next
            ' no digit found, return -1
            Return -1
        End Function

#End Region

#Region "Number parsing and formatting"

        Function FormatMoney(ByVal value As String, ByVal format As String) As String
            Return FormatDecimal(value, format)
        End Function

        ''' <summary>
        ''' Formats a number for display according to the Number format passed in.
        ''' </summary>
        ''' <param name="value">The number to be formatted for display</param>
        ''' <param name="format">The format string used to control the formatting of the value
        ''' See http://www.microsoft.com/resources/documentation/Windows/XP/all/proddocs/en-us/581110043.mspx?mfr=true
        ''' for Numeric format strings.</param>
        ''' <returns>A number formatted for display.  If the passed value is Null, then
        ''' the method returns Nothing</returns>
        Function FormatInteger(ByVal value As String, ByVal format As String) As String
            ' A blank value gives Nothing. A blank format returns value as given, untrimmed and
            ' unchecked. The other Format functions follow the same rules.
            If value Is Nothing OrElse value.Trim() = "" Then
                Return Nothing
            End If

            If format Is Nothing OrElse format.Trim() = "" Then
                Return value
            End If

            ' CType from String parses with the current culture and throws InvalidCastException on
            ' text that is not a number.
            Dim longValue As Long = CType(value, Long)
            Return longValue.ToString(format)
        End Function

        Function FormatDecimal(ByVal value As String, ByVal format As String) As String
            If value Is Nothing OrElse value.Trim() = "" Then
                Return Nothing
            End If

            If format Is Nothing OrElse format.Trim() = "" Then
                Return value
            End If

            Dim decimalValue As Decimal = CType(value, Decimal)
            Return decimalValue.ToString(format)
        End Function

        ''' <summary>
        ''' Formats a date for display according to the Date format passed in.
        ''' </summary>
        ''' <param name="value">The date to be formatted for display</param>
        ''' <param name="format">The format string used to control the
        ''' formatting of the value.  Use the parsing function 'parse_date'
        ''' in a database expression to convert from tags to a date value. </param>
        ''' <returns>A date formatted for display.  If the passed value is Null, then
        ''' the method returns Nothing</returns>
        Function FormatDate(ByVal value As String, ByVal format As String) As String
            If value Is Nothing OrElse value.Trim() = "" Then
                Return Nothing
            End If

            If format Is Nothing OrElse format.Trim() = "" Then
                Return value
            End If

            ' Parsing and output both follow the current culture, so the same text can fail or
            ' read differently under another culture.
            Dim dateValue As DateTime = CType(value, DateTime)
            Return dateValue.ToString(format)

        End Function

        ''' <summary>
        ''' Formats a Double for display as a string according to the format provided
        ''' </summary>
        ''' <param name="value">The double to be formatted</param>
        ''' <param name="format">The standard or custom format string used to format the value</param>
        ''' <returns>The double formatted as a string</returns>
        ''' <remarks>http://www.microsoft.com/resources/documentation/Windows/XP/all/proddocs/en-us/cpconFormatStringsOverview.mspx
        ''' for format strings</remarks>
        Public Function FormatDouble(ByVal value As String, ByVal format As String) As String

            If value Is Nothing OrElse value.Trim() = "" Then
                Return Nothing
            End If

            If format Is Nothing OrElse format.Trim() = "" Then
                Return value
            End If

            Dim dblValue As Double = CType(value, Double)
            Return dblValue.ToString(format)

        End Function

        Function ParseMoney(ByVal value As String, ByVal format As String) As Decimal
            Return ParseDecimal(value, format)
        End Function

        Function ParseInteger(ByVal value As Object) As Long
            Return ParseInteger(value, Nothing)
        End Function

        Function ParseInteger(ByVal value As Object, ByVal format As String) As Long
            ' value must not be Nothing. Non-strings go through CInt, so they must fit Int32, and
            ' fractions are rounded.
            If value.GetType() Is GetType(String) Then
                Return ParseInteger(CType(value, String), format)
            Else
                Return CInt(value)
            End If
        End Function

        Function ParseInteger(ByVal value As String) As Long
            Return ParseInteger(value, Nothing)
        End Function

        Function ParseInteger(ByVal value As String, ByVal format As String) As Long
            If value Is Nothing OrElse value.Trim() = "" Then
                Return 0
            End If

            value = value.Trim()
            Dim decimalValue As Decimal = ParseDecimal(value, format)

            ' Decimal.Round rounds half to even, so "2.5" gives 2 and "3.5" gives 4. Values beyond
            ' Long's range throw OverflowException.
            Return Decimal.ToInt64(Decimal.Round(decimalValue, 0))
        End Function

        Function ParseDecimal(ByVal value As Object) As Decimal
            Return ParseDecimal(value, Nothing)
        End Function

        Function ParseDecimal(ByVal value As Object, ByVal format As String) As Decimal
            If value.GetType() Is GetType(String) Then
                Return ParseDecimal(CType(value, String), format)
            Else
                Return CType(value, Decimal)
            End If
        End Function

        Function ParseDecimal(ByVal value As String) As Decimal
            Return ParseDecimal(value, Nothing)
        End Function

        Function ParseDecimal(ByVal value As String, ByVal format As String) As Decimal
            ' Blank or Nothing input returns 0, so callers cannot tell it apart from "0".
            If value Is Nothing OrElse value.Trim() = "" Then
                Return 0
            End If

            value = value.Trim()

            If format Is Nothing OrElse format.Trim() = "" Then
                ' Because the test is > 0, a '%' at the very start does not take the percent path.
                If value.IndexOf("%"c) > 0 Then
                    'this is a special case.  If we have a percent sign somewhere in the text and also a number separator
                    'then try to format this as a percent value.  for example "20.00 %" will parse to 0.20
                    Return BaseClasses.Data.NumberParser.ParseDecimal(value, "P")
                Else
                    ' NumberStyles.Any with the current culture accepts currency symbols, group
                    ' separators, parentheses and exponents. In en-US, "(1,234.50)" gives
                    ' -1234.50.
                    Return Decimal.Parse(value, NumberStyles.Any)
                End If
            Else
                Return BaseClasses.Data.NumberParser.ParseDecimal(value, format)
            End If
        End Function

        Function ParseDouble(ByVal value As Object) As Double
            ' This overload converts through Decimal, unlike ParseDouble(value, format). Text
            ' beyond Decimal's range, such as "1e30", throws OverflowException instead of parsing.
            Return CType(ParseDecimal(value, Nothing), Double)
        End Function

        Function ParseDouble(ByVal value As Object, ByVal format As String) As Double
            If value.GetType() Is GetType(String) Then
                Return ParseDouble(CType(value, String), format)
            Else
                ' Non-string values also pass through Decimal, so they must fit Decimal's range.
                Return CType(CType(value, Decimal), Double)
            End If
        End Function

        Function ParseDouble(ByVal value As String) As Double
            Return ParseDouble(value, Nothing)
        End Function

        Function ParseDouble(ByVal value As String, ByVal format As String) As Double
            If value Is Nothing OrElse value.Trim() = "" Then
                Return 0
            End If

            value = value.Trim()

            If format Is Nothing OrElse format.Trim() = "" Then
                If value.IndexOf("%"c) > 0 Then
                    'this is a special case.  If we have a percent sign somewhere in the text and also a number separator
                    'then try to format this as a percent value.  for example "20.00 %" will parse to 0.20
                    Return BaseClasses.Data.NumberParser.ParseDouble(value, "P")
                Else
                    Return Double.Parse(value, NumberStyles.Any)
                End If
            Else
                Return BaseClasses.Data.NumberParser.ParseDouble(value, format)
            End If
        End Function

#End Region

        ''' <summary>
        ''' Encodes a string for display by escaping newlines and tabs to HTML tags
        ''' </summary>
        ''' <param name="stringToEncode">The string to be encoded</param>
        ''' <returns>The encoded string</returns>
        Public Function EncodeStringForHtmlDisplay(ByVal stringToEncode As String) As String

            If IsNothing(stringToEncode) Then
                Return stringToEncode
            End If

            Dim sb As StringBuilder = New StringBuilder(stringToEncode)

            ' CrLf is replaced before lone Cr and Lf so that a Windows line break becomes one
            ' <br>, not two.
            sb.Replace(vbCrLf, "<br>")
            sb.Replace(vbCr, "<br>")
            sb.Replace(vbLf, "<br>")

            ' Only line breaks and tabs change; other characters, including '<' and '&', pass
            ' through as they are.
            sb.Replace(vbTab, "&nbsp;&nbsp;&nbsp;&nbsp;")

            Return sb.ToString()

        End Function

        ''' <summary>
        ''' Searches a collection for a string, ignoring capitalization.
        ''' </summary>
        ''' <param name="collection">The collection we want to search in.</param>
        ''' <param name="str">The string we want to find in the collection of strings.</param>
        ''' <returns>The index of the first occurence of the string in the collection, without consideration of
        ''' capitalization, or -1 if the string wasn't found.</returns>
        Public Function ContainsInvariant(ByVal collection As System.Collections.ICollection, ByVal str As String) As Integer
            Dim i As Integer = -1
            Dim s As String

            If collection Is Nothing Then
                Return -1
            End If
            If str Is Nothing Then
                Return -1
            End If

            For Each o As Object In collection
                i += 1
                ' The return value is a position in enumeration order, not a Boolean. A Nothing
                ' element throws at ToString. Example: {"A", "b"} with "B" gives 1.
                s = InvariantLCase(o.ToString())
                If s = InvariantLCase(str) Then
                    Return i
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Trim String that can contains spaces inside.
        ''' </summary>
        ''' <param name="stringToTrim">The string to trim.</param>
        ''' <returns>The string where all spaces are removed.</returns>
        Public Function TrimSpaces(ByVal stringToTrim As String) As String
            Dim s As String = stringToTrim

            ' Only U+0020 is removed, not tabs or other whitespace, and a string made only of
            ' whitespace comes back unchanged. Example: "1 234 567" gives "1234567".
            If Not IsNothing(s) AndAlso s.Trim() <> "" Then
                s = s.Replace(" ", "")
            End If

            Return s
        End Function
#End Region

    End Module

End Namespace
