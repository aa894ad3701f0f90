' DateParser turns text into DateTime values and checks whether a format string can be used for
' formatting dates. ParseDate first rejects a null input and any format that IsValidDateFormat
' turns down. It then tries the given format exactly, falling back to general parsing, or a fixed
' list of formats when no format is given. IsValidDateFormat keeps its answers in a shared
' Hashtable so that each format string is tested only once. IsStandardDateFormat is a separate
' check on whether a string is a single-letter standard specifier.
Imports System.Globalization
Imports BaseClasses.Utils

Namespace BaseClasses.Data

''' <summary>
''' Summary of DateParser.
''' </summary>
Public Class DateParser

#Region "Private Constructor"

    ''' <summary>
    ''' Cache of IsValidDateFormat results, shared by all callers and never cleared. The key puts
    ''' "y" or "n" (the reparse flag) before the format, so "ydd/MM" and "ndd/MM" are stored
    ''' separately.
    ''' </summary>
    Private Shared _ValidDateFormats As New Hashtable
    
    ''' <summary>
    ''' The constructor is private, so the class cannot be instantiated and is used only through its
    ''' Shared members.
    ''' </summary>
    Private Sub New()
    End Sub
    
#End Region
    
#Region "Parse Date"
    
    ''' <summary>
    ''' Returns the parsed DateTime or throws. A failed exact parse is retried with DateTime.Parse,
    ''' so only a string that no attempt accepts raises an exception.
    ''' </summary>
    Public Shared Overloads Function ParseDate(ByVal formattedDate As String, ByVal formatString As String) As DateTime

        If IsNothing(formattedDate) Then
            Throw New System.ArgumentNullException("formattedDate")
        End If

        ' A null or empty formatString passes this check. A format that DateTime.ToString rejects
        ' ends here as ArgumentOutOfRangeException.
        If Not IsValidDateFormat(formatString, True) Then
            Throw New System.ArgumentOutOfRangeException("formatString", formatString, Nothing)
        End If

        ' In Visual Basic a Nothing string compares equal to "", so a null formatString also takes
        ' this branch.
        If formatString = "" Then
            Try
                Return DateTime.Parse(formattedDate)
            Catch
                ' Support for "M-d-yy" format.
                Dim formats() As String = {"D", "d", "T", "t", "F", "f", "G", "g", "M", "m", "R", "r", "s", "U", "u", "Y", "y", "M-d-yy"}
                ' The fallback tries every standard specifier plus the custom "M-d-yy" under the
                ' current culture, so "3-7-24" is read as month 3, day 7, two-digit year 24. If no
                ' format matches, the FormatException goes to the caller.
                Return DateTime.ParseExact(formattedDate, formats, Nothing, DateTimeStyles.AllowWhiteSpaces)
            End Try
        Else
            If Len(formatString) > 0 Then

                Try
                    ' An exact-match failure is swallowed here on purpose. Example: "2024-03-07"
                    ' with "dd/MM/yyyy" fails this step and is then handled by DateTime.Parse
                    ' below.
                    Return DateTime.ParseExact(formattedDate, formatString, Nothing)
                Catch

                End Try

            End If

            ' Any FormatException from this general parse reaches the caller.
            Return DateTime.Parse(formattedDate)

        End If

    End Function
    
#End Region

#Region "Private Helper Functions"

    ''' <summary>
    ''' A null or empty string is accepted. With bValidateLengthOnly set, any single character is
    ''' also accepted. Otherwise only the listed letters pass, and anything of two or more
    ''' characters is rejected.
    ''' </summary>
    Public Shared Function IsStandardDateFormat(ByVal formatString As String, ByVal bValidateLengthOnly As Boolean) As Boolean

        Dim length As Integer = Len(formatString)

        If length < 1 Then
            ' Empty string is ok.
            Return True
        ElseIf length = 1 Then
            If Not bValidateLengthOnly Then
                Dim chFormat As Char = formatString.Chars(0)

                Select Case chFormat
                    Case "d", "D", _
                         "f", "F", _
                         "g", "G", _
                         "m", "M", _
                         "r", "R", _
                         "s", _
                         "t", "T", _
                         "u", "U", _
                         "y", "Y"

                        ' A single character not listed, such as "S" or "x", matches no Case. The
                        ' function then ends without a Return and gives the default False.
                        Return True
                End Select
            Else
                Return True
            End If
        Else
            ' Custom patterns such as "dd/MM" are longer than one character and land here.
            Return False
        End If

    End Function

    ''' <summary>
    ''' Null and empty formats return True straight away and are never cached.
    ''' </summary>
    Public Shared Function IsValidDateFormat(ByVal formatString As String, ByVal bValidateReparseability As Boolean) As Boolean

        If IsNothing(formatString) Then
            Return True
        End If

        If formatString.Length = 0 Then
            Return True
        End If

        Dim key As String = _
            MiscUtils.IIff(bValidateReparseability, "y", "n") & formatString

        ' A cache hit skips the trial formatting. This read happens outside the SyncLock.
        If _ValidDateFormats.ContainsKey(key) Then
            Return CType(_ValidDateFormats(key), Boolean)
        End If

        Dim bFormatOk As Boolean = False

        Try
            ' Format our DateTime using the specified format string
            Dim dt As DateTime = Now
            ' DateTime.ToString throws FormatException for a format it cannot use. The Catch below
            ' then leaves bFormatOk False, and that result is cached.
            Dim dts As String = dt.ToString(formatString)

            If bValidateReparseability Then
                ' Re-parse our formatted DateTime string using the same format
                Dim dtReparsed As DateTime = _
                    DateTime.ParseExact(dts, formatString, Nothing)

                If DateTime.Equals(dt, dtReparsed) Then
                    ' We reparsed to the correct date/time
                    bFormatOk = True
                ElseIf DateTime.Equals(dtReparsed, DateTime.ParseExact(dt.ToString("d"), "d", Nothing)) Then
                    ' We wind up at least with the correct date in the local time zone
                    bFormatOk = True
                End If
            End If

            bFormatOk = True
        Catch
            ' Bad format, returns false
        End Try

        ' ContainsKey is checked again under the lock because another thread may have stored the
        ' same key since the first check, and Hashtable.Add throws on a duplicate key.
        SyncLock _ValidDateFormats
            Try
                If Not _ValidDateFormats.ContainsKey(key) Then
                    _ValidDateFormats.Add(key, bFormatOk)
                End If
            Catch ex As Exception
                ' We supress errors since we'll just compute the result each time if an error occurs.
            End Try
        End SyncLock

        Return bFormatOk

    End Function
    
#End Region

End Class

End Namespace
