Option Strict On
Imports GalvaVik.Base.Resources
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading


Namespace GalvaVik.Base.Utils

    ''' <summary>
    ''' Shared string helpers. No state is kept between calls apart from the cached specifier
    ''' pattern.
    ''' </summary>
    Public Module StringUtils
        ''' <summary>
        ''' Remove the characters that exist in chars from from the string s;
        ''' can be used for converting any string into filename/column name.
        ''' </summary>
        ''' <param name="chars"></param>
        ''' <param name="s"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function RemoveCharsFromString(ByVal chars() As Char, ByVal s As String) As String
            Dim ch As Char
            For Each ch In chars
                ' Every occurrence of each char is removed. A Nothing s or chars throws.
                s = s.Replace(ch, "")
            Next
            Return s
        End Function

        ''' <summary>
        ''' Remove characters from the string s that aren't in the validChars array.
        ''' </summary>
        ''' <param name="validChars"></param>
        ''' <param name="s"></param>
        ''' <returns></returns>
        ''' <remarks>
        ''' Call RemoveCharsFromString with the return value of this function and s.
        ''' </remarks>
        Public Function RemoveInvalidCharsFromString(ByVal validChars() As Char, ByVal s As String) As String
            Dim invalidChars() As Char

            ' Removing the valid chars leaves exactly the invalid ones, which are then removed.
            ' Example: validChars "ab" and s "a1b2" give invalid "12" and result "ab".
            invalidChars = RemoveCharsFromString(validChars, s).ToCharArray()

            Return RemoveCharsFromString(invalidChars, s)
        End Function

        ''' <summary>
        ''' Given a formatted string, determine the contents of each format specifier.  For example, if
        ''' formatString = "The {0} brown {1}" and s = "The quick brown fox jumps", then heterogeneous
        ''' array contains: "quick", "fox jumps".
        ''' </summary>
        ''' <param name="format">A format string containing format specifiers like "{0}".</param>
        ''' <param name="formattedString">The string expected to have been produced by formatting format.</param>
        ''' <returns>A heterogeneous array of the values inserted into the format specifiers when format was formatted.</returns>
        ''' <remarks>The return values will always be strings for the time being.</remarks>
        Public Function Unformat(ByVal format As String, ByVal formattedString As String) As Object()
            ' The format becomes an anchored regex with one named group per specifier and the
            ' literal text escaped. Apart from escaping, "The {0} brown {1}" becomes "^The
            ' (?<match0>.*) brown (?<match1>.*)$".
            Dim sb As New StringBuilder
            Dim format_substrings As String() = StringUtils.SplitFormatString(format, False)

            Dim formatArgListLength As Integer = 0

            sb.Append("^")
            For Each format_substring As String In format_substrings
                Dim isFormatSpecifier As Boolean = format_substring.StartsWith("{")

                ' If the format substring is a format specifier, then parse it.
                If isFormatSpecifier Then
                    ' Find the argument index of this format specifier.
                    Dim argIndex As Integer
                    ' The index ends at the first ",", ":" or "}", so "{12,-5:N}" gives 12 and its
                    ' alignment and format are ignored. A non-numeric name such as "{Name}" makes
                    ' Integer.Parse throw FormatException.
                    Dim argIndexString As String = format_substring.Substring(1, format_substring.IndexOfAny(",:}".ToCharArray) - 1)
                    argIndex = Integer.Parse(argIndexString)

                    ' Keep track of the the highest argument index, which will
                    ' be incremented by our base column.
                    formatArgListLength = Math.Max(formatArgListLength, argIndex + 1)

                    ' Always -1, so every field matches a greedy ".*". With adjacent specifiers
                    ' such as "{0}{1}", the first takes everything and the second gets an empty
                    ' string.
                    Dim lengthSpecifier As Integer = -1

                    Dim strChanges As String

                    ' Create the .NET regex metacharacter on how many characters 
                    ' are matched.
                    If lengthSpecifier < 0 Then
                        ' A negative length specifier indicates that it's a variable-length
                        ' string.  The left-j char specifier still applies, but we'll
                        ' match the preceeding variable-length string.
                        strChanges = ".*"
                    Else
                        ' Use the length specifier to determine how many characters
                        ' to match in our regex.
                        strChanges = ".{" & lengthSpecifier & "}"
                    End If

                    ' Add the named group to the regex.
                    sb.Append("(?<match")
                    ' A repeated index reuses the group name, and the result takes that group's
                    ' last capture.
                    sb.Append(argIndex)
                    sb.Append(">")
                    sb.Append(strChanges)
                    sb.Append(")")
                Else ' It's just a string, so add it to the regex as is, escaped as needed.
                    sb.Append(Regex.Escape(format_substring))
                End If
            Next

            ' End the match at the end of the string.
            sb.Append("$")

            ' And the match is...
            Dim strTemplatedFormatString As String = sb.ToString()
            ' Singleline lets ".*" cross line breaks, and ExplicitCapture keeps only the named
            ' groups. The whole string must match, otherwise Result below throws.
            Dim mExtract As Match = Regex.Match(formattedString, strTemplatedFormatString, RegexOptions.Singleline Or RegexOptions.ExplicitCapture)

            ' Now, use the match object along with the named groups to extract the
            ' individual fields from the form.
            Dim arrStringResults As New ArrayList(formatArgListLength)
            For argIndex As Integer = 0 To formatArgListLength - 1
                Dim groupName As String = "${match" & argIndex & "}"
                Dim value As String = mExtract.Result(groupName)
                arrStringResults.Add(value)
            Next

            ' We could return an array of a common interface of types here instead of all strings: mExtract.Result(groupName)

            Return arrStringResults.ToArray()
        End Function

        Private _FormatSpecifierPattern As String

        ''' <summary>
        ''' Matches "{", one or more characters other than "}", then "}". "{}" is not a specifier.
        ''' </summary>
        Private ReadOnly Property FormatSpecifierPattern() As String
            Get
                If IsNothing(StringUtils._FormatSpecifierPattern) Then
                    SyncLock GetType(StringUtils)
                        If IsNothing(StringUtils._FormatSpecifierPattern) Then
                            StringUtils._FormatSpecifierPattern = "\{[^}]+}"
                        End If
                    End SyncLock
                End If
                Return StringUtils._FormatSpecifierPattern
            End Get
        End Property

        ''' <param name="formatString">The String.Format string to split.</param>
        ''' <param name="bReturnTextOnly">True if we want to include the format specifiers in the result or not.</param>
        ''' <returns>A string array where each item is either a single character or a format specifier from the input string.  Concatenating them will result in the original formatString.</returns>
        ''' 
        Public Function SplitFormatString(ByVal formatString As String, ByVal bReturnTextOnly As Boolean) As String()
            ' Nothing converts to RegexOptions.None.
            Dim rgxOptions As RegexOptions = Nothing
            Dim strPattern As String

            ' Match on the entire format specifier or just the text part.
            If bReturnTextOnly Then
                strPattern = FormatSpecifierPattern
            Else
                strPattern = "(" & FormatSpecifierPattern & ")"
            End If

            Dim rgxSplitter As New Regex(strPattern, rgxOptions)
            Dim arrFormatSubStrings As String() = rgxSplitter.Split(formatString)

            Return arrFormatSubStrings
        End Function

        ''' <summary>
        ''' Replaces each named specifier with its position in formatSpecifierNames and keeps
        ''' braces, alignment and format. Names ("First", "Last") turn "{Last,-10}, {First:X}" into
        ''' "{1,-10}, {0:X}". Every occurrence of a name gets the same number.
        ''' </summary>
        Public Function ReplaceNamedFormatSpecifiers(ByVal format As String, ByVal bIgnoreCase As Boolean, ByVal bIgnoreWhitespace As Boolean, ByVal ParamArray formatSpecifierNames() As String) As String
            Dim specifierName As String ' The format specifier's name.

            Dim strResult As String = format ' The result of all the replacements.
            Dim rgxOptions As RegexOptions = RegexOptions.ExplicitCapture
            Const beginDelim As String = "\{"
            Dim endDelim As String
            Const PositionOptionallyFollowedByPreSpecifierApertureLengthGroupedWithColon As String = "(,-?\d+)?"

            Const PostSpecifierPaddingFollowedByClosingBrace As String = "(:[^\}]+)?"

            endDelim = PositionOptionallyFollowedByPreSpecifierApertureLengthGroupedWithColon & PostSpecifierPaddingFollowedByClosingBrace & "\}"

            If bIgnoreCase Then
                rgxOptions = rgxOptions Or RegexOptions.IgnoreCase
            End If

            ' FieldNumber gets incremented, and therefore serves to change the argument index of each field as feasible.
            Dim FieldNumber As Integer = 0
            ' Of course, no field's index precedes its position in the original list by our algorithm, although after removing fields,
            ' they may become, one-by-one, less and less than their original index.  If need be, we may still want to find the 
            ' original index and consider adding that to our FieldNumber count.

            ' Go through each specifier name and perform a replacement.
            For Each specifierName In formatSpecifierNames

                ' First, escape the field name so that regex doesn't think there's a regex specifier in it.
                Dim escapedFieldName As String = Regex.Escape(specifierName)

                If bIgnoreWhitespace Then
                    ' Whitespace around the name is part of the match and is removed too, so "{
                    ' First }" becomes "{0}".
                    escapedFieldName = "(?:\s)*" & escapedFieldName & "(?:\s)*"
                End If

                Dim strBuildSpecifierPattern As New StringBuilder(256)
                strBuildSpecifierPattern.Append("(?<=")
                strBuildSpecifierPattern.Append(beginDelim)
                strBuildSpecifierPattern.Append(")")
                strBuildSpecifierPattern.Append("(?<Name>")
                strBuildSpecifierPattern.Append(escapedFieldName)
                strBuildSpecifierPattern.Append(")")
                strBuildSpecifierPattern.Append("(?=")
                strBuildSpecifierPattern.Append(endDelim)
                strBuildSpecifierPattern.Append(")")

                Dim replacementNumber As String = FieldNumber.ToString()

                ' Replacements apply to the running result, so a name made of digits can match a
                ' number written for an earlier name.
                strResult = Regex.Replace(strResult, strBuildSpecifierPattern.ToString(), replacementNumber, rgxOptions)
                ' Incremented even when the name is not found, so numbers always follow position
                ' in formatSpecifierNames.
                FieldNumber += 1
            Next

            Return strResult
        End Function

        ''' <summary>
        ''' Use in the UseDot() Function or where you want a string lowercased in an invariant culture.
        ''' The function checks for null strings and returns an empty string.
        ''' One other option is to just call <i><c>ToLower("IN",CultureInfo.InvariantCulture)</c></i> anywhere we call the former.
        ''' </summary>
        ''' <param name="s">String to convert to invariant (<i><c>InvariantLCase("random String")</c></i>) to lowercase.</param>
        ''' <returns>Lowercase version of <paramref name="s" /> or <c>string.Empty</c> if <paramref name="s" /> is a null string.</returns>
        ''' Microsoft Definition of Invariant culture:
        ''' An invariant culture is culture-insensitive.  It is associated with the English language but not 
        ''' with any country/region.  It can be used in almost all methods of the Thread, String, and Array classes.
        ''' An invariant culture is used in processes that require results that are culture-insensitive.  The 
        ''' invariant culture is appropriate for most formatting and parsing operations that persist formatted data
        ''' or that perform binary system-related operations, but it should not be used when displaying output to 
        ''' end users.  Formatted data and string comparisons should use either the current culture or a specific 
        ''' non-invariant culture.  
        Public Function InvariantLCase(ByVal s As String) As String
            If IsNothing(s) Then
                s = String.Empty
            End If
            Return s.ToLower(Globalization.CultureInfo.InvariantCulture)
        End Function
        ''' <param name="c">Character to convert to invariant (<i><c>InvariantLCase(aChar)</c></i>) lowercase.</param>
        ''' <returns>Lowercase version of <paramref name="c" />.</returns>
        Public Function InvariantLCase(ByVal c As Char) As Char
            Return Char.ToLower(c, Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Use in the UseDot() Function or where you want a string uppercased in an invariant culture.
        ''' The function checks for null strings and returns an empty string.
        ''' One other option is to just call <i><c>ToUpper("in",CultureInfo.InvariantCulture)</c></i> anywhere we call the former.
        ''' </summary>
        ''' <param name="s">String to convert to invariant (<i><c>InvariantUCase("random String")</c></i>) to uppercase.</param>
        ''' <returns>Uppercase version of <paramref name="s" /> or <c>string.Empty</c> if <paramref name="s" /> is a null string.</returns>
        ''' Microsoft Definition of Invariant culture:
        ''' An invariant culture is culture-insensitive.  It is associated with the English language but not 
        ''' with any country/region.  It can be used in almost all methods of the Thread, String, and Array classes.
        ''' An invariant culture is used in processes that require results that are culture-insensitive.  The 
        ''' invariant culture is appropriate for most formatting and parsing operations that persist formatted data
        ''' or that perform binary system-related operations, but it should not be used when displaying output to 
        ''' end users.  Formatted data and string comparisons should use either the current culture or a specific 
        ''' non-invariant culture.  
        Public Function InvariantUCase(ByVal s As String) As String
            If IsNothing(s) Then
                s = String.Empty
            End If
            Return s.ToUpper(Globalization.CultureInfo.InvariantCulture)
        End Function
        ''' <param name="c">Character to convert to invariant (<i><c>InvariantUCase(aChar)</c></i>) uppercase.</param>
        ''' <returns>Uppercase version of <paramref name="c" />.</returns>
        Public Function InvariantUCase(ByVal c As Char) As Char
            Return Char.ToUpper(c, Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <param name="source">The string to search.</param>
        ''' <param name="c">The character to count occurrences (of) in the string.</param>
        ''' <returns>The number of c's in the string from startIndex through count characters.</returns>
        Public Function GetCharCount(ByVal source As String, ByVal c As Char, ByVal startIndex As Integer, ByVal count As Integer) As Integer
            ' Counts c from startIndex through startIndex + count - 1. Example: source "abcabc", c
            ' "c", startIndex 0 and count 6 find hits at 2 and 5, giving 2.
            Dim iNumChars As Integer = 0
            Dim iChar As Integer


            If IsNothing(source) Then
                Throw New ArgumentNullException("source")
            End If
            If startIndex < 0 Then
                Throw New ArgumentOutOfRangeException("startIndex", Resources.RU.GetErrMsg(Resources.RU.ErrRes.MustBeNonNegative))
            End If
            If count < 1 Then
                Throw New ArgumentOutOfRangeException("count", Resources.RU.GetErrMsg(Resources.RU.ErrRes.MustBePositive))
            End If


            ' A range running past the end of source makes IndexOf throw
            ' ArgumentOutOfRangeException.
            Dim endIndex As Integer = startIndex + count - 1

            iChar = source.IndexOf(c, startIndex, count)
            While iChar >= 0 AndAlso iChar < endIndex
                iNumChars += 1
                ' Searches iChar + 1 through endIndex. The loop stops on a hit at endIndex, which
                ' the check below counts.
                iChar = source.IndexOf(c, iChar + 1, endIndex - iChar)
            End While
            If iChar = endIndex Then
                ' count the last character that was found
                iNumChars += 1
            End If

            Return iNumChars
        End Function ' GetCharCount


        ''' <summary>
        ''' s must not be Nothing.
        ''' </summary>
        Public Function IndexOfDigit(ByVal s As String) As Integer

            Return IndexOfDigit(s, 0, s.Length)

        End Function

        ''' <summary>
        ''' Char.IsDigit accepts any Unicode decimal digit, not only 0-9. Returns -1 when no digit
        ''' is found or count is 0. A range past the end of s throws IndexOutOfRangeException.
        ''' </summary>
        Public Function IndexOfDigit(ByVal s As String, ByVal startIndex As Integer, ByVal count As Integer) As Integer

            Dim endIndex As Integer = startIndex + count - 1


            For i As Integer = startIndex To endIndex
                If Char.IsDigit(s.Chars(i)) Then
                    Return i
                End If
            Next

            Return -1

        End Function


    End Module

    ''' <summary>
    ''' SystemUtils reads some of these keys as literal strings ("UserId", "UserName", "UserRole",
    ''' "LoginInfo"), so renaming a value here means changing those literals too.
    ''' </summary>
    Public Class SessionConst
        Public Const UserID As String = "UserId"
        Public Const UserName As String = "UserName"
        Public Const UserTable As String = "UserTable"
        Public Const UserRole As String = "UserRole"
        Public Const LoginInfo As String = "LoginInfo"
    End Class

End Namespace
