Imports System.Data.SqlTypes
Imports System.Globalization
Imports GalvaVik.Base.Utils

Namespace GalvaVik.Base.Data

    ''' <summary>
    ''' The NumberParser class is responsible for converting localized formatted strings into numbers.
    ''' </summary>
    Public Class NumberParser

        Private Sub New()
            ' Empty private constructor so that users cannot create instances of this object
        End Sub


        '--------------------------------------------------------------------------------------------
        ' Functions for parsing Integers
        '--------------------------------------------------------------------------------------------


        ''' <summary>
        ''' Parse an integer from a localized format string.
        ''' </summary>
        ''' <param name="formattedNumber">formatted integer string</param>
        ''' <param name="formatString">format string to use in parsing number (e.g. ### after decimal point, comma thousand separators, etc)</param>
        ''' <returns>Unformatted integer</returns>
        ''' <remarks>
        ''' This function provides the "inverse" of the ToString function, i.e. you can use this to convert
        ''' the result of ToString back into  the original integer.
        ''' <br />
        ''' Caveat: Leading spaces before the currency symbol will not be parsed as none of the format strings
        ''' allow for leading white space.
        ''' </remarks>
        Public Shared Function ParseInteger(ByVal formattedNumber As String, _
                                            ByVal formatString As String) As Long

            ' A null text is rejected before the format is checked.
            If IsNothing(formattedNumber) Then
                Throw New ArgumentNullException("formattedNumber")
            End If

            ' The format check only confirms that formatting sample values does not throw.
            If Not IsValidIntegerFormat(formatString) Then
                Throw New ArgumentOutOfRangeException("formatString", formatString, Nothing)
            End If

            Return ParseIntegerHelper(formattedNumber, formatString)

        End Function


        Private Shared Function ParseIntegerHelper(ByVal formattedNumber As String, _
                                                   ByVal formatString As String) As Long

            Dim sPercentSymbol As String
            Dim decimalPosition As Integer

            'Check for formatted number with decimal places, and remove the decimal
            'places if they are all zeros.

            decimalPosition = formattedNumber.IndexOf(".")
            If (decimalPosition >= 0) Then
                ' Only an all-zero fraction is dropped: "12.000" becomes "12", and ".00" or "-.0"
                ' become "0". A nonzero fraction such as "12.5" is kept for the rounding step
                ' below.
                If (formattedNumber.Substring(decimalPosition + 1).Replace("0", "") = "") Then
                    formattedNumber = formattedNumber.Substring(0, decimalPosition)  ' Strip out decimals
                    If formattedNumber = "" OrElse formattedNumber = "-" Then
                        formattedNumber = "0"    ' Replace "." with "0"
                    End If
                End If
            End If

            ' With no format, numeric text that still has a fraction is rounded to a whole number
            ' instead of failing the Long parse.
            If (formatString = "") AndAlso (IsNumeric(formattedNumber)) Then
                If (formattedNumber.IndexOf(".") >= 0) Then
                    Dim parseResult As Decimal
                    parseResult = ParseDecimal(formattedNumber, "")
                    ' Decimal.Round rounds halves to even, so "2.5" gives 2 and "3.5" gives 4.
                    Return Decimal.ToInt64(Decimal.Round(parseResult, 0))
                Else
                    Return Long.Parse(formattedNumber, CLng(NumberStyles.Number))
                End If
            End If

            If IsStandardNumericFormat(formatString) Then
                ' With an empty format, only text that IsNumeric rejected gets this far, and it is
                ' handed to the default-style parse.
                If (formatString = "") Then
                    Return Long.Parse(formattedNumber)
                End If

                ' Only the specifier letter picks the branch, so a precision suffix such as the
                ' "2" in "N2" does not change how the text is read.
                Select Case formatString.Substring(0, 1)

                    Case "C", "c"      ' currency format: remove sep chars and do a straight parse
                        ' Joins a sign or "$" to the digits when a space separates them, e.g. "$
                        ' 1,234" becomes "$1,234", before the Currency-style parse. Other currency
                        ' symbols are not touched.
                        formattedNumber = formattedNumber.Replace("- ", "-")
                        formattedNumber = formattedNumber.Replace("$ ", "$")
                        Return Long.Parse(formattedNumber, CLng(NumberStyles.Currency))


                    Case "E", "e"      ' exponential format
                        ' Exponent notation is allowed so text produced by E formatting can be
                        ' read back as a whole number.
                        Return Long.Parse(formattedNumber, CLng(NumberStyles.Number Or NumberStyles.AllowExponent))

                    Case "F", "f", "G", "g", "N", "n"
                        Return Long.Parse(formattedNumber, CLng(NumberStyles.Number))

                    Case "P", "p"
                        ' The current culture's percent symbol is removed once, wherever it
                        ' stands, before the number is parsed.
                        sPercentSymbol = NumberFormatInfo.CurrentInfo.PercentSymbol
                        decimalPosition = formattedNumber.IndexOf(sPercentSymbol)
                        If (decimalPosition >= 0) Then
                            formattedNumber = formattedNumber.Substring(0, decimalPosition) + formattedNumber.Substring(decimalPosition + sPercentSymbol.Length)
                        End If

                        ' Exact percentage conversions require fractional hundreths, not allowed by Int64.

                        decimalPosition = formattedNumber.IndexOf(".")
                        ' An all-zero fraction is dropped here too, e.g. "1,200.00" becomes
                        ' "1,200".
                        If (decimalPosition >= 0) Then
                            If (formattedNumber.Substring(decimalPosition + 1).Replace("0", "") = "") Then
                                formattedNumber = formattedNumber.Substring(0, decimalPosition)  ' Strip out decimals
                            End If
                        End If

                        ' The parsed percentage is kept in decimalPosition, and Int32.Parse limits
                        ' it to the Int32 range, so larger percentage text raises
                        ' OverflowException.
                        decimalPosition = Int32.Parse(formattedNumber, CLng(NumberStyles.Number))

                        ' The percent text holds 100 times the value, so it must divide evenly by
                        ' 100 to give a whole number: "1,200" gives 12, while "150" would give 1.5
                        ' and is rejected with the MustBeNumeric_Int message.
                        If (CDec(0.01 * decimalPosition) = CDec(CLng(0.01 * decimalPosition))) Then
                            Return CLng(0.01 * decimalPosition)
                        Else
                            Throw New ArgumentOutOfRangeException("formattedNumber", formattedNumber, GalvaVik.Base.Resources.RU.GetErrMsg(GalvaVik.Base.Resources.RU.ErrRes.MustBeNumeric_Int))
                        End If

                    Case "R", "r"      ' round trip format: no comma seps, no dec point
                        Return Long.Parse(formattedNumber, CLng(NumberStyles.Number))

                    Case "D", "d"      ' decimal: no comma seps, no dec point
                        Return Long.Parse(formattedNumber, CLng(NumberStyles.Number))

                    ' HexNumber takes no sign and no "0x" prefix. A negative Long formatted with
                    ' "X" is its 16-digit two's complement, so "FFFFFFFFFFFFFFFF" reads back as
                    ' -1.
                    Case "X", "x"      ' hexadecimal format: one straight clng will cover both
                        Return Long.Parse(formattedNumber, CLng(NumberStyles.HexNumber))

                    ' IsStandardNumericFormat accepts any letter, so an unknown specifier such as
                    ' "Z2" ends here with ArgumentOutOfRangeException.
                    Case Else
                        Throw New ArgumentOutOfRangeException("formatString", formatString, Nothing)

                End Select


            Else    'Not Standard Numeric Format

                ' Custom formats are read by discarding every character except digits, signs, "."
                ' and the exponent letters. Group separators, currency and percent signs and
                ' literal text drop out, so "$1,234" becomes "1234".
                formattedNumber = StringUtils.RemoveInvalidCharsFromString("eE+-.1234567890".ToCharArray(), formattedNumber)

                ' A custom format with only "#" placeholders renders zero as empty text, which is
                ' read back here as 0.
                If formattedNumber = "" Then
                    formattedNumber = "0"
                End If

                Dim parseResult As Long
                If (formattedNumber.IndexOfAny("eE".ToCharArray()) >= 0) Then
                    parseResult = Long.Parse(formattedNumber, CLng(NumberStyles.Integer Or NumberStyles.AllowExponent))
                Else
                    parseResult = Long.Parse(formattedNumber, CLng(NumberStyles.Integer))
                End If
                ' A "%" in a custom format multiplied the value by 100 when it was formatted, so
                ' it is divided back. CLng rounds halves to even, so a parsed 1250 gives 12.
                If (IsCustomPercentageFormat(formatString)) Then
                    parseResult = CLng(0.01D * CDec(parseResult))
                End If
                Return parseResult
            End If

        End Function 'ParseIntegerHelper
        Private Shared Function IsCustomPercentageFormat(ByVal formatString As String) As Boolean

            ' Null and empty formats have length 0 and are never percentage formats.
            If (Len(formatString) < 1) Then
                Return False
            End If

            Try
                If (formatString.IndexOf("%"c) >= 0) Then
                    Dim testDecimal As Decimal = 1
                    Dim parseResult As Decimal

                    ' Formatting 1 shows whether a "%" in the format scales the value: "0%"
                    ' renders "100%" and reads back as 100, while the escaped "0\%" renders "1%"
                    ' and reads back as 1.
                    Dim testDecimalAsString As String = testDecimal.ToString(formatString)
                    ' The placeholder format is longer than three characters, so ParseDecimal
                    ' treats it as custom and keeps only digits, signs, dot and exponent letters.
                    ' It has no "%", so the nested percentage check returns False at once instead
                    ' of recursing.
                    parseResult = ParseDecimal(testDecimalAsString, "CustomLenientNonPercentageFormat")

                    If parseResult = 100 Then
                        Return True
                    ElseIf parseResult = 1 Then
                        Return False
                    Else
                        ' Else must be a weird custom format.
                        Return False
                    End If
                End If
                ' Else no percent sign in format string so not a percentage format.
            Catch anyException As Exception
            End Try

            ' Any failure while probing the format, such as the rendered text not parsing, counts
            ' as not a percentage format.
            Return False

        End Function 'IsCustomPercentageFormat

        '--------------------------------------------------------------------------------------------
        ' Functions for parsing Decimals
        '--------------------------------------------------------------------------------------------


        ''' <summary>
        ''' Parse a decimal from a localized format string.
        ''' </summary>
        ''' <param name="formattedNumber">formatted Decimal string</param>
        ''' <param name="formatString">format string to use in parsing number (e.g. ### after decimal point, comma thousand separators, etc)</param>
        ''' <returns>Unformatted decimal</returns>
        ''' <remarks>
        ''' This function provides the "inverse" of the ToString function, i.e. you can use this to convert
        ''' the result of ToString back into  the original decimal.
        ''' <br />
        ''' Caveat: Leading spaces before the currency symbol will not be parsed as none of the format strings
        ''' allow for leading white space.
        ''' </remarks>
        Public Shared Function ParseDecimal(ByVal formattedNumber As String, _
                                            ByVal formatString As String) As Decimal

            ' A null text is rejected before the format is checked.
            If IsNothing(formattedNumber) Then
                Throw New ArgumentNullException("formattedNumber")
            End If

            If Not IsValidDecimalFormat(formatString) Then
                Throw New ArgumentOutOfRangeException("formatString", formatString, Nothing)
            End If

            ParseDecimal = ParseDecimalHelper(formattedNumber, formatString)

        End Function


        Private Shared Function ParseDecimalHelper(ByVal formattedNumber As String, _
                                                   ByVal formatString As String) As Decimal

            Dim sPercentSymbol As String
            Dim decimalPosition As Integer


            If (formatString = "") AndAlso (IsNumeric(formattedNumber)) Then
                ParseDecimalHelper = Decimal.Parse(formattedNumber)
                Exit Function
            End If

            If IsStandardNumericFormat(formatString) Then
                If (formatString = "") Then
                    Return Decimal.Parse(formattedNumber)
                End If

                Select Case formatString.Substring(0, 1)

                    Case "C", "c"      ' currency format: remove sep chars and do a straight parse
                        formattedNumber = formattedNumber.Replace("- ", "-")
                        formattedNumber = formattedNumber.Replace("$ ", "$")
                        Return Decimal.Parse(formattedNumber, CLng(NumberStyles.Currency))


                    Case "E", "e", "F", "f", "G", "g"  ' no comma separators
                        ' Float already contains both added flags. None of them allows group
                        ' separators, so "1,234.5" raises FormatException here while the N branch
                        ' accepts it.
                        Return Decimal.Parse(formattedNumber, CLng(NumberStyles.AllowDecimalPoint Or _
                                                                     NumberStyles.AllowLeadingSign Or _
                                                                     NumberStyles.Float))


                    Case "N", "n"      ' numeric format: one straight parse will get the correct results
                        Return Decimal.Parse(formattedNumber, CLng(NumberStyles.Number))


                    Case "P", "p"      ' percentage format: just lop off the pct symbol and shift the decimal over
                        sPercentSymbol = NumberFormatInfo.CurrentInfo.PercentSymbol
                        decimalPosition = formattedNumber.IndexOf(sPercentSymbol)
                        If (decimalPosition >= 0) Then
                            formattedNumber = formattedNumber.Substring(0, decimalPosition) + formattedNumber.Substring(decimalPosition + sPercentSymbol.Length)
                        End If
                        ' Shifts the value back by two places: "12.50 %" is read as 12.50 and
                        ' returned as 0.125.
                        Return 0.01D * Decimal.Parse(formattedNumber, CLng(NumberStyles.Number))

                    Case "R", "r"      ' round trip format: no comma seps, no dec point
                        Return Decimal.Parse(formattedNumber, CLng(NumberStyles.Number))

                    Case "D", "d"      ' decimal: no comma seps, no dec point
                        Return Decimal.Parse(formattedNumber, CLng(NumberStyles.Number))

                    Case "X", "x"      ' hexadecimal format: one straight clng will cover both
                        ' Hex text is read as a Long and widened to Decimal, so "FFFFFFFFFFFFFFFF"
                        ' gives -1 and not a large positive value.
                        Return Long.Parse(formattedNumber, CLng(NumberStyles.HexNumber))

                    Case Else
                        Throw New ArgumentOutOfRangeException("formatString", formatString, Nothing)

                End Select


            Else    'Not Standard Numeric Format

                formattedNumber = StringUtils.RemoveInvalidCharsFromString("eE+-.1234567890".ToCharArray(), formattedNumber)

                If (formattedNumber.IndexOfAny("eE".ToCharArray()) >= 0) Then
                    ParseDecimalHelper = Decimal.Parse(formattedNumber, CLng(NumberStyles.Float))
                Else
                    ParseDecimalHelper = Decimal.Parse(formattedNumber, CLng(NumberStyles.Number))
                End If

                ' Unlike the integer path there is no rounding, so a parsed 1250 gives 12.5.
                If (IsCustomPercentageFormat(formatString)) Then
                    ParseDecimalHelper = 0.01D * ParseDecimalHelper
                End If

                Exit Function
            End If

        End Function 'ParseDecimalHelper


        '--------------------------------------------------------------------------------------------
        ' Functions for parsing Doubles 
        '--------------------------------------------------------------------------------------------


        ''' <summary>
        ''' Parse a double from a localized format string.
        ''' </summary>
        ''' <param name="formattedNumber">formatted Double string</param>
        ''' <param name="formatString">format string to use in parsing number (e.g. ### after decimal point, comma thousand separators, etc)</param>
        ''' <returns>Unformatted double</returns>
        ''' <remarks>
        ''' This function provides the "inverse" of the ToString function, i.e. you can use this to convert
        ''' the result of ToString back into  the original Double.
        ''' <br />
        ''' Caveat: Leading spaces before the currency symbol will not be parsed as none of the format strings
        ''' allow for leading white space.
        ''' </remarks>
        Public Shared Function ParseDouble(ByVal formattedNumber As String, _
                                           ByVal formatString As String) As Double

            If IsNothing(formattedNumber) Then
                Throw New ArgumentNullException("formattedNumber")
            End If

            If Not IsValidDoubleFormat(formatString) Then
                Throw New ArgumentOutOfRangeException("formatString", formatString, Nothing)
            End If

            ParseDouble = ParseDoubleHelper(formattedNumber, formatString)
        End Function


        Private Shared Function ParseDoubleHelper(ByVal formattedNumber As String, _
                                                   ByVal formatString As String) As Double

            Dim sPercentSymbol As String
            Dim decimalPosition As Integer

            If (formatString = "") AndAlso (IsNumeric(formattedNumber)) Then
                ParseDoubleHelper = Double.Parse(formattedNumber)
                Exit Function
            End If

            If IsStandardNumericFormat(formatString) Then
                If (formatString = "") Then
                    Return Double.Parse(formattedNumber)
                End If

                Select Case formatString.Substring(0, 1)

                    Case "C", "c"      ' currency format: remove sep chars and do a straight parse
                        formattedNumber = formattedNumber.Replace("- ", "-")
                        formattedNumber = formattedNumber.Replace("$ ", "$")
                        Return Double.Parse(formattedNumber, CLng(NumberStyles.Currency))


                    Case "E", "e", "F", "f", "G", "g"  ' no comma separators
                        Return Double.Parse(formattedNumber, CLng(NumberStyles.AllowDecimalPoint Or _
                                                                     NumberStyles.AllowLeadingSign Or _
                                                                     NumberStyles.Float))


                    Case "N", "n"      ' numeric format: one straight parse will get the correct results
                        Return Double.Parse(formattedNumber, CLng(NumberStyles.Number))


                    Case "P", "p"      ' percentage format: just lop off the pct symbol and shift the decimal over
                        sPercentSymbol = NumberFormatInfo.CurrentInfo.PercentSymbol
                        decimalPosition = formattedNumber.IndexOf(sPercentSymbol)
                        If (decimalPosition >= 0) Then
                            formattedNumber = formattedNumber.Substring(0, decimalPosition) + formattedNumber.Substring(decimalPosition + sPercentSymbol.Length)
                        End If
                        ' A percentage such as "12.5 %" is read as 12.5 and returned as 0.125.
                        Return 0.01 * Double.Parse(formattedNumber, CLng(NumberStyles.Number))

                    Case "R", "r"      ' round trip format: no comma seps, no dec point
                        Return Convert.ToDouble(Decimal.Parse(formattedNumber, CLng(NumberStyles.Number)))

                    Case "D", "d"      ' decimal: no comma seps, no dec point
                        Return Convert.ToDouble(Decimal.Parse(formattedNumber, CLng(NumberStyles.Number)))

                    Case "X", "x"      ' hexadecimal format: one straight clng will cover both
                        Return Convert.ToDouble(Decimal.Parse(formattedNumber, CLng(NumberStyles.HexNumber)))

                    Case Else
                        Throw New ArgumentOutOfRangeException("formatString", formatString, Nothing)

                End Select


            Else    'Not Standard Numeric Format

                formattedNumber = StringUtils.RemoveInvalidCharsFromString("eE+-.1234567890".ToCharArray(), formattedNumber)

                If (formattedNumber.IndexOfAny("eE".ToCharArray()) >= 0) Then
                    ParseDoubleHelper = Double.Parse(formattedNumber, CLng(NumberStyles.Float))
                Else
                    ParseDoubleHelper = Double.Parse(formattedNumber, CLng(NumberStyles.Number))
                End If

                If (IsCustomPercentageFormat(formatString)) Then
                    ParseDoubleHelper = 0.01 * ParseDoubleHelper
                End If

                Exit Function
            End If

        End Function 'ParseDoubleHelper


        '--------------------------------------------------------------------------------------------
        ' Public Functions for checking the validity of a number format string
        '--------------------------------------------------------------------------------------------


        ''' <summary>
        ''' Returns True if one of the standard numeric format strings was passed . From the
        ''' MSDN help file, here are the standard numeric format strings are:
        ''' C - Currency, D - Decimal, E - Exponent, F - Fixed Point, G - General,
        ''' N - Number, P - Percent, R - Round tripable, X - Hex number
        ''' </summary>
        Public Shared Function IsStandardNumericFormat(ByVal formatString As String) As Boolean
            ' Null and empty count as standard, so the parse helpers send them to the
            ' default-style parse.
            If IsNothing(formatString) Then
                Return True
            End If

            If formatString.Length = 0 Then
                Return True
            End If

            ' The standard shape is one letter followed by at most two digits, such as "N2" or
            ' "D10". "N100", "#,0" and "0.00" are treated as custom.
            If formatString.Length > 3 Then
                Return False
            End If

            ' If the first char is not a letter, definitely return false
            If Not Char.IsLetter(formatString, 0) Then
                Return False
            End If

            If formatString.Length > 1 AndAlso Not Char.IsDigit(formatString, 1) Then
                Return False
            End If

            If formatString.Length > 2 AndAlso Not Char.IsDigit(formatString, 2) Then
                Return False
            End If

            ' Any letter passes, including ones that are not .NET specifiers; the parse helpers
            ' reject those in their Case Else.
            Return True
        End Function


        ''' <summary>
        ''' Returns True if the format string passed in is a valid Integer format according to the
        ''' current NumberFormatInfo
        ''' </summary>
        Public Shared Function IsValidIntegerFormat(ByVal formatString As String) As Boolean
            ' A format is valid when formatting a positive, a negative and a zero sample all
            ' succeed. Together the three samples reach every ";" section of a custom format. An
            ' empty format always passes.
            If Not IsValidFormat(formatString, 123456L) Then
                Return False
            End If

            If Not IsValidFormat(formatString, -123456L) Then
                Return False
            End If

            If Not IsValidFormat(formatString, 0L) Then
                Return False
            End If

            Return True
        End Function


        ''' <summary>
        ''' Returns True if the format string passed in is a valid Double format according to the 
        ''' current NumberFormatInfo
        ''' </summary>
        Public Shared Function IsValidDoubleFormat(ByVal formatString As String) As Boolean
            If Not IsValidFormat(formatString, 123.456) Then
                Return False
            End If

            If Not IsValidFormat(formatString, -123.456) Then
                Return False
            End If

            If Not IsValidFormat(formatString, 0.0) Then
                Return False
            End If

            Return True
        End Function


        ''' <summary>
        ''' Returns True if the format string passed in is a valid Decimal Format according to the 
        ''' current NumberFormatInfo
        ''' </summary>
        Public Shared Function IsValidDecimalFormat(ByVal formatString As String) As Boolean
            If Not IsValidFormat(formatString, 123.456@) Then
                Return False
            End If

            If Not IsValidFormat(formatString, -123.456@) Then
                Return False
            End If

            If Not IsValidFormat(formatString, 0@) Then
                Return False
            End If

            Return True
        End Function


        ''' <summary>
        ''' Returns True if the format string passed in is a valid Integer round trip format
        ''' according to the current NumberFormatInfo.
        ''' (In other words, converting to a string with this format and back results in the original value)
        ''' </summary>
        Public Shared Function IsValidIntegerRoundTripFormat(ByVal formatString As String) As Boolean

            ' Each sample is formatted and parsed back with the integer rules, and the format
            ' passes only when all three come back unchanged.
            If Not IsValidRoundTripFormat(formatString, 123456L) Then
                Return False
            End If

            If Not IsValidRoundTripFormat(formatString, -123456L) Then
                Return False
            End If

            If Not IsValidRoundTripFormat(formatString, 0L) Then
                Return False
            End If

            Return True
        End Function


        ''' <summary>
        ''' Returns True if the format string passed in is a valid Double round trip format
        ''' according to the current NumberFormatInfo.
        ''' (In other words, converting to a string with this format and back results in the original value)
        ''' </summary>
        Public Shared Function IsValidDoubleRoundTripFormat(ByVal formatString As String) As Boolean
            ' Two decimal places must survive, so "N0" fails because 123.45 reads back as 123.
            If Not IsValidRoundTripFormat(formatString, 123.45) Then
                Return False
            End If

            If Not IsValidRoundTripFormat(formatString, -123.45) Then
                Return False
            End If

            If Not IsValidRoundTripFormat(formatString, 0.0) Then
                Return False
            End If

            Return True
        End Function


        ''' <summary>
        ''' Returns True if the format string passed in is a valid Decimal round trip format
        ''' according to the current NumberFormatInfo.
        ''' (In other words, converting to a string with this format and back results in the original value)
        ''' </summary>
        Public Shared Function IsValidDecimalRoundTripFormat(ByVal formatString As String) As Boolean
            ' "N1" fails here because 123.45 reads back as 123.5.
            If Not IsValidRoundTripFormat(formatString, 123.45@) Then
                Return False
            End If

            If Not IsValidRoundTripFormat(formatString, -123.45@) Then
                Return False
            End If

            If Not IsValidRoundTripFormat(formatString, 0@) Then
                Return False
            End If

            Return True
        End Function


        ''' <summary>
        ''' Returns True if the format string passed in is a valid Number Round Trip format
        ''' according to the current NumberFormatInfo.
        ''' (In other words, converting to a string with this format and back results in the original value)
        ''' </summary>
        Public Shared Function IsValidNumberColumnRoundTripFormat(ByVal formatString As String) As Boolean
            ' Defaults to probing with Decimal samples.
            Return IsValidNumberColumnRoundTripFormat(formatString, TypeCode.Decimal)
        End Function


        ''' <summary>
        ''' Returns True if the format string passed in is a valid Number Round Trip format
        ''' according to the current NumberFormatInfo.
        ''' (In other words, converting to a string with this format and back results in the original value)
        ''' </summary>
        Public Shared Function IsValidNumberColumnRoundTripFormat(ByVal formatString As String, _
                                                                  ByVal valueTypeCode As TypeCode) As Boolean
            ' Any exception during probing, including the one thrown for an unsupported type code,
            ' makes the result False.
            Try
                Select Case valueTypeCode
                    ' Unsigned type codes are probed with -123 too, held as a Long.
                    Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, _
                         TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64

                        ' The samples are whole numbers, so a format that drops decimals, such as
                        ' "N0", passes for every type code.
                        Dim longValue As Long = 123L
                        Dim longValueNeg As Long = -123L
                        Dim longValueZero As Long = 0L

                        Return IsValidRoundTripFormat(formatString, longValue) AndAlso _
                                IsValidRoundTripFormat(formatString, longValueNeg) AndAlso _
                                IsValidRoundTripFormat(formatString, longValueZero)

                    Case TypeCode.Single, TypeCode.Double

                        Dim doubleValue As Double = 123.0
                        Dim doubleValueNeg As Double = -123.0
                        Dim doubleValueZero As Double = 0.0

                        Return IsValidRoundTripFormat(formatString, doubleValue) AndAlso _
                                IsValidRoundTripFormat(formatString, doubleValueNeg) AndAlso _
                                IsValidRoundTripFormat(formatString, doubleValueZero)

                    Case TypeCode.Decimal

                        Dim decimalValue As Decimal = CDec(123I)
                        Dim decimalValueNeg As Decimal = CDec(-123I)
                        Dim decimalValueZero As Decimal = 0.0@

                        Return IsValidRoundTripFormat(formatString, decimalValue) AndAlso _
                                IsValidRoundTripFormat(formatString, decimalValueNeg) AndAlso _
                                IsValidRoundTripFormat(formatString, decimalValueZero)

                    Case Else
                        ' This is caught below, so an unsupported type code returns False rather
                        ' than throwing.
                        Throw New ArgumentOutOfRangeException("valueTypeCode", valueTypeCode, Nothing)

                End Select

            Catch fe As FormatException
            Catch e As Exception
            End Try

            Return False
        End Function


        Private Shared Function IsValidFormat(ByVal formatString As String, ByVal n As Decimal) As Boolean
            Dim ns As String

            ' An empty format is accepted without formatting anything.
            If (formatString = "") Then
                Return True
            End If

            Try
                ' Only whether ToString throws matters; the rendered text is not inspected.
                ns = n.ToString(formatString)
            Catch
                Return False
            End Try

            Return True
        End Function


        Private Shared Function IsValidRoundTripFormat(ByVal formatString As String, ByVal n As Decimal) As Boolean
            If (formatString = "") Then
                Return True
            End If

            Try
                ' A failure either in formatting or in parsing back counts as not round-tripping.
                If (n = ParseDecimalHelper(n.ToString(formatString), formatString)) Then
                    Return True
                End If
            Catch
            End Try

            Return False
        End Function


        Private Shared Function IsValidFormat(ByVal formatString As String, ByVal n As Double) As Boolean
            Dim ns As String

            If (formatString = "") Then
                Return True
            End If

            Try
                ns = n.ToString(formatString)
            Catch
                Return False
            End Try

            Return True
        End Function


        Private Shared Function IsValidRoundTripFormat(ByVal formatString As String, ByVal n As Double) As Boolean
            If (formatString = "") Then
                Return True
            End If

            Try
                ' The comparison is exact Double equality after the parse.
                If (n = ParseDoubleHelper(n.ToString(formatString), formatString)) Then
                    Return True
                End If
            Catch
            End Try

            Return False
        End Function


        Private Shared Function IsValidFormat(ByVal formatString As String, ByVal n As Long) As Boolean
            Dim ns As String

            If (formatString = "") Then
                Return True
            End If

            Try
                ns = n.ToString(formatString)
            Catch
                Return False
            End Try

            Return True
        End Function


        Private Shared Function IsValidRoundTripFormat(ByVal formatString As String, ByVal n As Long) As Boolean
            If (formatString = "") Then
                Return True
            End If

            Try
                ' Uses the integer parse rules, so an all-zero fraction in the rendered text is
                ' tolerated.
                If (n = ParseIntegerHelper(n.ToString(formatString), formatString)) Then
                    Return True
                End If
            Catch
            End Try

            Return False
        End Function


        '--------------------------------------------------------------------------------------------
        ' Public Functions for checking the validity of fixed point numbers
        '--------------------------------------------------------------------------------------------


        ''' <summary>
        ''' Returns False if the number passed in has roundoff error, meaning rounding the number
        ''' to the given number of maxPrecision and maxScale will result in a number different from
        ''' the original value. 
        ''' </summary>
        Public Shared Function IsValidFixedPoint(ByVal value As Long, _
                                                 ByVal maxPrecision As Integer, _
                                                 ByVal maxScale As Integer) As Boolean
            ' A negative scale is treated as 0.
            If maxScale < 0 Then
                maxScale = 0
            End If

            ' Zero fits any column, and the "#" placeholders below would render it as empty text.
            If value = 0 Then
                Return True
            End If

            ' If maxScale > 0 then the precision is offset by the scale since the scale is a measure of the
            ' accuracy after the decimal. To test whether a value fits into a database column such as a 
            ' numeric(x, y) column in SQL Server where x is the precision and y is the scale, just check 
            ' IsValidFixedPoint(value, x-y, y)
            If maxScale > 0 Then
                ' With precision 10 and scale 2, this leaves 8 integer digits allowed.
                maxPrecision -= maxScale
            End If

            ' Counts the integer's digits: 12345 renders "12345", length 5. The 19 placeholders
            ' cover the 19 digits of the Long range. Math.Abs raises OverflowException for
            ' Long.MinValue.
            Dim precision As Integer = Math.Abs(value).ToString("###################").Length
            If precision <= maxPrecision Then
                Return True
            End If

            Return False
        End Function


        ''' <summary>
        ''' Returns False if the number passed in has roundoff error, meaning rounding the number
        ''' to the given number of maxPrecision and maxScale will result in a number different from
        ''' the original value. The logic for rounding is the same that we do in the database and
        ''' thus will match the local database behaviors exactly.
        ''' </summary>
        Public Shared Function IsValidFixedPoint(ByVal value As Decimal, _
                                                 ByVal maxPrecision As Integer, _
                                                 ByVal maxScale As Integer) As Boolean
            ' A negative scale first rounds to a whole number, and Math.Round rounds halves to
            ' even, so 2.5 becomes 2.
            If maxScale < 0 Then
                value = System.Math.Round(value, 0)
                maxScale = 0
            End If

            ' Zero fits any precision and scale.
            If value = 0.0@ Then
                Return True
            End If

            If maxPrecision < 0 Then
                ' A negative precision means the largest SqlDecimal precision, 38.
                maxPrecision = SqlDecimal.MaxPrecision
            End If

            Try
                Dim sqlDec As New SqlDecimal(value)
                Dim converted As SqlDecimal = SqlDecimal.ConvertToPrecScale(sqlDec, _
                                                                            maxPrecision, _
                                                                            maxScale)
                ' Any change in conversion means the column cannot hold the value exactly, e.g.
                ' 1.235 at scale 2.
                If Not sqlDec.Equals(converted) Then
                    Return False
                End If
            Catch ste As SqlTypes.SqlTruncateException
                ' Truncation during conversion, overflow or any other failure counts as not
                ' fitting.
                Return False
            Catch oe As OverflowException
                Return False
            Catch e As Exception
                Return False
            End Try

            Return True
        End Function


        ''' <summary>
        ''' Returns False if the number passed in has roundoff error, meaning rounding the number
        ''' to the given number of maxPrecision and maxScale will result in a number different from
        ''' the original value. The logic for rounding is the same that we do in the database and
        ''' thus will match the local database behaviors exactly.
        ''' </summary>
        Public Shared Function IsValidFixedPoint(ByVal value As Double, _
                                                 ByVal maxPrecision As Integer, _
                                                 ByVal maxScale As Integer) As Boolean
            ' A negative scale truncates toward zero: 2.7 becomes 2 and -2.7 becomes -2.
            If maxScale < 0 Then
                If value > 0.0 Then
                    value = Math.Floor(value)
                Else
                    value = Math.Ceiling(value)
                End If
                maxScale = 0
            End If

            ' Values that survive conversion to Decimal unchanged get the exact SqlDecimal check.
            ' CDec raises OverflowException for NaN, infinities and magnitudes beyond the Decimal
            ' range, and that is not caught here.
            If value = CDec(value) Then
                Return IsValidFixedPoint(CDec(value), maxPrecision, maxScale)
            End If

            If value = 0.0 Then
                Return True
            End If

            ' The integer and fractional parts are measured separately.
            Dim absValue As Double = Math.Abs(value)
            Dim front As Double = Math.Floor(absValue)
            Dim back As Double = absValue - front

            ' The "0.0E0" exponent gives the magnitude of each part. For 12345.25 the front
            ' renders "1.2E4", so precision is 4, and the back 0.25 renders "2.5E-1", so scale is
            ' 1.
            Dim precision As Integer = CInt(front.ToString("0.0E0").Substring(4))
            Dim scale As Integer = -1 * CInt(back.ToString("0.0E0").Substring(4))

            If maxScale < 0 Then
                If precision > maxPrecision Then
                    Return False
                End If
            Else
                ' The allowed precision is reduced by the scale before the integer part is
                ' compared.
                maxPrecision -= maxScale
                If precision > maxPrecision Then
                    Return False
                End If
                If scale > maxScale Then
                    Return False
                End If
            End If

            Return True
        End Function

    End Class

End Namespace
