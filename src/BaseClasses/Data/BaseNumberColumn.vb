Imports System.Globalization

Namespace BaseClasses.Data
    ''' <summary>
    ''' Provides type-safe parsing for integer, double and decimal values using the
    ''' same Format Strings used by <c>ToString(String format)</c>.
    ''' </summary>
    ''' <remarks>
    ''' <para>Numeric values are most frequently represented visually as strings.
    ''' Yet the user interface components that present values to the user, like
    ''' the .NET <c>TextBox</c> control, present values stored as <c>String</c>
    ''' types.</para>
    ''' <para>The <c>ToString(String format)</c> methods on all of the .NET
    ''' numeric data types provide easy-to-use and flexible formatting of
    ''' numeric values for the TextBox control and other similar user interface
    ''' components. Yet unless the user is constrained to perfectly formatted
    ''' input, there is often a need to bi-directionally format numeric values,
    ''' interchanging between formatted numeric strings, numeric datatypes and
    ''' Format Strings. For example, a user can request to view a currency value
    ''' in floating point notation using format of <c>"E5"</c>.</para>
    ''' <para>This <c>NumberParser</c> class provides the needed support for round
    ''' trip formatting of numeric values through string values. More details
    ''' on Format Strings can be found <a href="http://msdn.microsoft.com/library/en-us/cpguide/html/cpcontypeconversion.asp">here</a>.
    ''' </para>
    ''' </remarks>
    Public Class NumberParser

        Private Sub New()
            ' This class serves as a bucket for a set of static
            ' methods. None of these methods should be instantiated.
            ' Set the constructor to private to prevent instantiation.
        End Sub

        ''' <summary>
        ''' Parses a formatted integer value into its integer representation.
        ''' </summary>
        ''' <param name="formattedNumber">Formatted numeric <c>String</c>, such as <c>"12.2"</c>.</param>
        ''' <returns>Value as an <c>Int64</c>.</returns>
        Public Shared Function ParseInteger(ByVal formattedNumber As String) As Long
            ' A Nothing format passes validation and takes the general-format path.
            Return ParseInteger(formattedNumber, Nothing)
        End Function 'ParseInteger

        ''' <summary>
        ''' Parses a formatted integer value into its integer representation as defined 
        ''' by <paramref name="formatString"/>.
        ''' </summary>
        ''' <param name="formattedNumber">Formatted numeric <c>String</c>, such as <c>"12.2"</c>.</param>
        ''' <param name="formatString">A valid Numeric Format String.</param>
        ''' <returns>Value as an <c>Int64</c>.</returns>
        ''' <exception cref="ArgumentOutOfRangeException">
        ''' <paramref name="formatString"/> is not one of a standard Numeric
        ''' Format String or a supported Custom Numeric Format String.
        ''' </exception>
        ''' <remarks>
        ''' <para>This method may be called with a zero length <paramref
        ''' name="formatString"/>, which is defined as returning a String equivalent
        ''' value using the general format.</para>
        ''' </remarks>
        Public Shared Function ParseInteger(ByVal formattedNumber As String, ByVal formatString As String) As Long
            ' Null text is rejected before the format is checked, so a bad format with null text
            ' throws ArgumentNullException.
            If (IsNothing(formattedNumber)) Then
                Throw New ArgumentNullException("formattedNumber")
            End If

            ' The format must produce text for 123456, -123456 and 0 without throwing. An empty
            ' format always passes.
            If Not IsValidIntegerFormat(formatString) Then
                Throw New ArgumentOutOfRangeException("formatString", formatString, Nothing)
            End If

            Return ParseIntegerHelper(formattedNumber, formatString)
        End Function 'ParseInteger

        ''' <summary>
        ''' No argument checks are done here. The round-trip tests call this directly and catch
        ''' whatever it throws.
        ''' </summary>
        Private Shared Function ParseIntegerHelper(ByVal formattedNumber As String, ByVal formatString As String) As Long

            Dim index As Integer = formattedNumber.IndexOf(".")
            Dim formatIsInteger As New Boolean
            ' A fraction made only of zeros is dropped before any format handling. "12.00" and
            ' "12." become "12", and ".0" or "-.00" leave "" or "-", which are turned into "0".
            ' Only a literal "." is looked for here, not the culture's separator.
            If index >= 0 AndAlso formattedNumber.Substring(index + 1).Replace("0", "") = "" Then
                formatIsInteger = True
            End If

            If formatIsInteger Then
                formattedNumber = formattedNumber.Substring(0, index)
                If formattedNumber = "" OrElse formattedNumber = "-" Then
                    formattedNumber = "0"
                End If
            End If


            ' A Nothing format compares equal to "" in Visual Basic, so it takes this general path
            ' too. A nonzero fraction still present is rounded with Decimal.Round, which rounds
            ' halves to even: "2.5" gives 2 and "3.5" gives 4.
            If formatString = "" AndAlso IsNumeric(formattedNumber) Then
                If formattedNumber.IndexOf(".") >= 0 Then
                    Dim value As Decimal = ParseDecimal(formattedNumber, "")
                    Return Decimal.ToInt64(Decimal.Round(value, 0))
                End If

                ' The Number style accepts group separators, so "1,234" gives 1234.
                Return Int64.Parse(formattedNumber, NumberStyles.Number)
            End If

            ' Scrub out the formatting characters
            If IsStandardNumericFormat(formatString) Then
                ' Non-numeric text with no format ends here and uses the default integer style,
                ' which accepts no group separators.
                If formatString = "" Then
                    Return Int64.Parse(formattedNumber)
                End If

                Dim firstChar As String = formatString.Substring(0, 1)

                If firstChar = "C" _
                OrElse firstChar = "c" Then
                    ' Spaces after a minus sign or a dollar sign are collapsed before the
                    ' currency-style parse. "- $ 12" becomes "-$12".
                    formattedNumber = formattedNumber.Replace("- ", "-")
                    formattedNumber = formattedNumber.Replace("$ ", "$")
                    Return Int64.Parse(formattedNumber, NumberStyles.Currency)
                ElseIf firstChar = "E" _
                OrElse firstChar = "e" Then
                    ' The decimal point is allowed so that "1.23E+005" parses to 123000.
                    ' Int64.Parse throws if a nonzero fraction is left after the exponent is
                    ' applied.
                    Return Int64.Parse(formattedNumber, NumberStyles.AllowExponent Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingSign Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands)
                ElseIf firstChar = "F" _
                OrElse firstChar = "f" _
                OrElse firstChar = "G" _
                OrElse firstChar = "g" _
                OrElse firstChar = "N" _
                OrElse firstChar = "n" Then
                    Return Int64.Parse(formattedNumber, NumberStyles.Number)
                ElseIf firstChar = "P" _
                OrElse firstChar = "p" Then
                    ' Find the percent symbol and remove it.
                    Dim percentSymbol As String = NumberFormatInfo.CurrentInfo.PercentSymbol
                    Dim index1 As Integer = formattedNumber.IndexOf(percentSymbol)
                    If index1 >= 0 Then
                        formattedNumber = formattedNumber.Substring(0, index1) & formattedNumber.Substring(index1 + percentSymbol.Length)
                    End If

                    ' Find out of the decimal part is empty,
                    ' and get rid of it if it is.
                    index1 = formattedNumber.IndexOf(".")
                    ' The earlier trailing-zero strip misses text like "300.00 %" because the
                    ' percent symbol follows the fraction. Once the symbol is removed, an all-zero
                    ' fraction can be dropped here.
                    If index1 >= 0 AndAlso formattedNumber.Substring(index1 + 1).Replace("0", "") = "" Then
                        formattedNumber = formattedNumber.Substring(0, index1)
                    End If

                    ' Percent text must fit in Int32 before scaling. A value outside that range
                    ' throws OverflowException even when the scaled result would fit in Int64.
                    Dim retVal As Int32 = Int32.Parse(formattedNumber, NumberStyles.Number)

                    ' Must be a whole number in the 1% = 0.01 scale,
                    ' e.g, must end up with a whole number when you convert from 
                    ' 1% to 0.01.
                    If CDec(0.01 * retVal) = CLng(0.01 * retVal) Then
                        Return CLng(0.01 * retVal)
                    Else
                        Throw New ArgumentOutOfRangeException("formattedNumber", formattedNumber, BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.MustBeNumeric_Int))
                    End If
                ElseIf firstChar = "R" _
                OrElse firstChar = "r" Then ' Allowed in the 2.0 framework.
                    ' Just assume they are digits.
                    Return Int64.Parse(formattedNumber, NumberStyles.Number)
                ElseIf firstChar = "D" _
                OrElse firstChar = "d" _
                OrElse firstChar = "X" _
                OrElse firstChar = "x" Then
                    ' Just assume they are digits.
                    If firstChar = "D" OrElse firstChar = "d" Then
                        Return Int64.Parse(formattedNumber, NumberStyles.Number)
                    Else
                        ' Negative values format as 16 hex digits of two's complement. For
                        ' example, -123456 with "X" gives "FFFFFFFFFFFE1DC0", and parsing that
                        ' with HexNumber returns -123456 again. No sign or "0x" prefix is
                        ' accepted.
                        Return Int64.Parse(formattedNumber, NumberStyles.HexNumber)
                    End If
                Else
                    Throw New ArgumentOutOfRangeException("formatString", formatString, Nothing)
                End If
            End If

            ' Custom formats are reduced to exponent letters, signs, digits and the culture's
            ' currency decimal separator. Group separators, symbols and literal text are dropped,
            ' so "1,234 units" becomes "1234". Text with nothing left parses as zero.
            Dim digits As String = "eE+-1234567890" + NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator
            formattedNumber = Utils.StringUtils.RemoveInvalidCharsFromString(digits.ToCharArray, formattedNumber)

            If formattedNumber = "" Then
                formattedNumber = "0"
            End If

            Dim retVal2 As Int64
            If formattedNumber.IndexOfAny("eE".ToCharArray) >= 0 Then
                retVal2 = Int64.Parse(formattedNumber, NumberStyles.AllowExponent Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite)
            Else
                ' NumberStyles.Integer admits no decimal separator, so text still holding one
                ' throws FormatException.
                retVal2 = Int64.Parse(formattedNumber, NumberStyles.Integer)
            End If

            If IsCustomPercentageFormat(formatString) Then
                ' A "%" in a custom format multiplies by 100 on output, so the value is divided
                ' back here. CType rounds the Decimal half to even: "250" gives 2.5, which becomes
                ' 2.
                retVal2 = CType(0.01D * retVal2, Int64)
            End If
            Return retVal2
        End Function 'ParseIntegerHelper


        ''' <summary>
        ''' Parses a formatted decimal value into its decimal representation.
        ''' </summary>
        ''' <param name="formattedNumber">Formatted numeric <c>String</c>, such as <c>"12.2"</c>.</param>
        ''' <returns>Value as a <c>Decimal</c> number.</returns>
        Public Shared Function ParseDecimal(ByVal formattedNumber As String) As Decimal
            Return ParseDecimal(formattedNumber, Nothing)
        End Function 'ParseDecimal

        ''' <summary>
        ''' Parses a formatted decimal value into its decimal representation as defined 
        ''' by <paramref name="formatString"/>.
        ''' </summary>
        ''' <param name="formattedNumber">Formatted numeric <c>String</c>, such as <c>"12.2"</c>.</param>
        ''' <param name="formatString">A valid Numeric Format String.</param>
        ''' <returns>Value as a <c>Decimal</c> number.</returns>
        ''' <exception cref="ArgumentOutOfRangeException">
        ''' <paramref name="formatString"/> is not one of a standard Numeric
        ''' Format String or a supported Custom Numeric Format String.
        ''' </exception>
        ''' <remarks>
        ''' <para>This method may be called with a zero length <paramref
        ''' name="formatString"/>, which is defined as returning a String equivalent
        ''' value using the general format.</para>
        ''' </remarks>
        Public Shared Function ParseDecimal(ByVal formattedNumber As String, ByVal formatString As String) As Decimal
            If (IsNothing(formattedNumber)) Then
                Throw New ArgumentNullException("formattedNumber")
            End If

            If Not IsValidDecimalFormat(formatString) Then
                Throw New ArgumentOutOfRangeException("formatString", formatString, Nothing)
            End If

            Return ParseDecimalHelper(formattedNumber, formatString)

        End Function 'ParseDecimal

        Private Shared Function ParseDecimalHelper(ByVal formattedNumber As String, ByVal formatString As String) As Decimal
            ' The default Decimal.Parse style uses the current culture.
            If formatString = "" AndAlso IsNumeric(formattedNumber) Then
                Return Decimal.Parse(formattedNumber)
            End If

            ' Scrub out the formatting characters
            If IsStandardNumericFormat(formatString) Then
                If formatString = "" Then
                    Return Decimal.Parse(formattedNumber)
                End If

                Dim firstChar As String = formatString.Substring(0, 1)

                If firstChar = "C" _
                OrElse firstChar = "c" Then
                    ' Allow for spurious spaces between symbols.
                    formattedNumber = formattedNumber.Replace("- ", "-")
                    formattedNumber = formattedNumber.Replace("$ ", "$")
                    ' Allow for currency symbols
                    Return Decimal.Parse(formattedNumber, NumberStyles.Currency)
                ElseIf firstChar = "E" _
                OrElse firstChar = "e" _
                OrElse firstChar = "F" _
                OrElse firstChar = "f" _
                OrElse firstChar = "G" _
                OrElse firstChar = "g" Then
                    ' Allow for exponents or other floating formats.
                    Return Decimal.Parse(formattedNumber, NumberStyles.Float)
                ElseIf firstChar = "N" _
                OrElse firstChar = "n" Then
                    Return Decimal.Parse(formattedNumber, NumberStyles.Number)
                ElseIf firstChar = "P" _
                OrElse firstChar = "p" Then
                    ' Find the percent symbol and remove it.
                    Dim percentSymbol As String = NumberFormatInfo.CurrentInfo.PercentSymbol
                    Dim index As Integer = formattedNumber.IndexOf(percentSymbol)
                    If index >= 0 Then
                        formattedNumber = formattedNumber.Substring(0, index) & formattedNumber.Substring(index + percentSymbol.Length)
                    End If
                    ' Only the first percent symbol is removed. "12.5 %" gives 0.125.
                    Return 0.01D * Decimal.Parse(formattedNumber, NumberStyles.Number)
                ElseIf firstChar = "R" _
                OrElse firstChar = "r" Then ' Allowed in the 2.0 framework.
                    ' Just assume they are digits.
                    Return Decimal.Parse(formattedNumber, NumberStyles.Number)
                ElseIf firstChar = "D" _
                OrElse firstChar = "d" Then
                    ' Just assume they are digits.
                    Return Decimal.Parse(formattedNumber, NumberStyles.Number)
                ElseIf firstChar = "X" _
                OrElse firstChar = "x" Then
                    ' HexNumber allows no sign, so "FF" gives 255.
                    Return New Decimal(Int64.Parse(formattedNumber, NumberStyles.HexNumber))
                Else
                    Throw New ArgumentOutOfRangeException("formatString", formatString, Nothing)
                End If
            End If

            ' For custom number formats
            Dim digits As String = "eE+-1234567890" + NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator
            formattedNumber = Utils.StringUtils.RemoveInvalidCharsFromString(digits.ToCharArray, formattedNumber)

            Dim retVal As Decimal
            ' Text with an exponent letter needs the Float style, and the rest needs the Number
            ' style, which accepts a decimal point.
            If formattedNumber.IndexOfAny("eE".ToCharArray) >= 0 Then
                retVal = Decimal.Parse(formattedNumber, NumberStyles.Float)
            Else
                retVal = Decimal.Parse(formattedNumber, NumberStyles.Number)
            End If

            If IsCustomPercentageFormat(formatString) Then
                retVal = 0.01D * retVal
            End If
            Return retVal
        End Function 'ParseDecimalHelper

        ''' <summary>
        ''' Parses a formatted double it into its double representation.
        ''' </summary>
        ''' <param name="formattedNumber">Formatted numeric <c>String</c>, such as <c>"12.2"</c>.</param>
        ''' <returns>Value as a <c>Double</c> floating point number.</returns>
        Public Shared Function ParseDouble(ByVal formattedNumber As String) As Double
            Return ParseDouble(formattedNumber, Nothing)
        End Function 'ParseDouble

        ''' <summary>
        ''' Parses a formatted double it into its double representation as defined 
        ''' by <paramref name="formatString"/>.
        ''' </summary>
        ''' <param name="formattedNumber">Formatted numeric <c>String</c>, such as <c>"12.2"</c>.</param>
        ''' <param name="formatString">A valid Numeric Format String.</param>
        ''' <returns>Value as a <c>Double</c> floating point number.</returns>
        ''' <exception cref="ArgumentOutOfRangeException">
        ''' <paramref name="formatString"/> is not one of a standard Numeric
        ''' Format String or a supported Custom Numeric Format String.
        ''' </exception>
        ''' <remarks>
        ''' <para>This method may be called with a zero length <paramref
        ''' name="formatString"/>, which is defined as returning a String equivalent
        ''' value using the general format.</para>
        ''' </remarks>
        Public Shared Function ParseDouble(ByVal formattedNumber As String, ByVal formatString As String) As Double
            If (IsNothing(formattedNumber)) Then
                Throw New ArgumentNullException("formattedNumber")
            End If

            If Not IsValidDoubleFormat(formatString) Then
                Throw New ArgumentOutOfRangeException("formatString", formatString, Nothing)
            End If

            Return ParseDoubleHelper(formattedNumber, formatString)
        End Function 'ParseDouble

        Private Shared Function ParseDoubleHelper(ByVal formattedNumber As String, ByVal formatString As String) As Double
            If formatString = "" AndAlso IsNumeric(formattedNumber) Then
                Return Double.Parse(formattedNumber)
            End If

            ' Scrub out the formatting characters
            If IsStandardNumericFormat(formatString) Then
                If formatString = "" Then
                    Return Double.Parse(formattedNumber)
                End If

                Dim firstChar As String = formatString.Substring(0, 1)

                If firstChar = "C" _
                OrElse firstChar = "c" Then
                    ' Allow for currency symbols.
                    formattedNumber = formattedNumber.Replace("- ", "-")
                    formattedNumber = formattedNumber.Replace("$ ", "$")
                    Return Double.Parse(formattedNumber, NumberStyles.Currency)
                ElseIf firstChar = "E" _
                OrElse firstChar = "e" _
                OrElse firstChar = "F" _
                OrElse firstChar = "f" _
                OrElse firstChar = "G" _
                OrElse firstChar = "g" Then
                    ' Allow for exponents or other floating formats.
                    Return Double.Parse(formattedNumber, NumberStyles.Float)
                ElseIf firstChar = "N" _
                OrElse firstChar = "n" Then
                    Return Double.Parse(formattedNumber, NumberStyles.Number)
                ElseIf firstChar = "P" _
                OrElse firstChar = "p" Then
                    ' Find the percent symbol and remove it.
                    Dim percentSymbol As String = NumberFormatInfo.CurrentInfo.PercentSymbol
                    Dim index As Integer = formattedNumber.IndexOf(percentSymbol)
                    If index >= 0 Then
                        formattedNumber = formattedNumber.Substring(0, index) & formattedNumber.Substring(index + percentSymbol.Length)
                    End If
                    ' Dividing in Double keeps binary rounding, so the result can differ in the
                    ' last bit from the exact decimal quotient.
                    Return 0.01 * Double.Parse(formattedNumber, NumberStyles.Number)
                ElseIf firstChar = "R" _
                OrElse firstChar = "r" Then ' Allowed in the 2.0 framework.
                    ' Just assume they are digits.
                    Return Decimal.Parse(formattedNumber, NumberStyles.Number)
                ElseIf firstChar = "D" _
                OrElse firstChar = "d" Then
                    ' Just assume they are digits.
                    ' Do the arithmetic on a decimal, cast result to a Double.
                    Return Decimal.Parse(formattedNumber, NumberStyles.Number)
                ElseIf firstChar = "X" _
                OrElse firstChar = "x" Then
                    Return Decimal.Parse(formattedNumber, NumberStyles.HexNumber)
                Else
                    Throw New ArgumentOutOfRangeException("formatString", formatString, Nothing)
                End If
            End If

            Dim digits As String = "eE+-1234567890" + NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator
            formattedNumber = Utils.StringUtils.RemoveInvalidCharsFromString(digits.ToCharArray, formattedNumber)

            Dim retVal As Double
            If formattedNumber.IndexOfAny("eE".ToCharArray) >= 0 Then
                retVal = Double.Parse(formattedNumber, NumberStyles.Float)
            Else
                retVal = Double.Parse(formattedNumber, NumberStyles.Number)
            End If

            If IsCustomPercentageFormat(formatString) Then
                retVal = (0.01 * retVal)
            End If
            Return retVal
        End Function 'ParseDoubleHelper

        ''' <summary>
        ''' Returns <c>true</c> if the format string matches one of the standard
        ''' numeric format strings.
        ''' </summary>
        ''' <param name="formatString">The candidate format string.</param>
        ''' <returns><c>true</c> only if <paramref name="formatString"/> is one of
        ''' the standard numeric format strings.</returns>
        Public Shared Function IsStandardNumericFormat(ByVal formatString As String) As Boolean
            ' Nothing and "" both count as standard and mean the general format.
            If IsNothing(formatString) Then
                Return True
            End If

            If formatString.Length = 0 Then
                ' Blank String is a valid numeric format string,
                ' which currently returns the same as "G"
                Return True
            ElseIf formatString.Length > 3 Then
                ' a numeric format string longer than 3
                ' characters is not currently valid.
                Return False
            ElseIf Not Char.IsLetter(formatString, 0) Then
                ' Must start with a letter.
                Return False
            ElseIf formatString.Length > 1 AndAlso Not Char.IsDigit(formatString, 1) Then
                ' If the first character is a letter, but the
                ' second is not a digit, then it is not a
                ' valid numeric format string.
                Return False
            ElseIf formatString.Length > 2 AndAlso Not Char.IsDigit(formatString, 2) Then
                ' If the first character is a letter, but the
                ' second or third are not digits, then it is not a
                ' valid numeric format string.
                Return False
            Else
                ' Only the shape is checked: a letter followed by at most two digits. A string
                ' such as "Q1" passes here and is rejected by the parse helpers' Else branch
                ' instead.
                Return True
            End If
        End Function 'IsStandardNumericFormat

        ''' <summary>
        ''' Returns <c>true</c> only if the Numeric Format String 
        ''' <paramref name="formatString"/> is a valid format string that
        ''' can be combined with an Integer.
        ''' </summary>
        ''' <param name="formatString">The Numeric Format String to be tested.</param>
        ''' <returns>
        ''' <c>true</c> only if <paramref name="formatString"/> is a valid format string
        ''' that can be combined with an Integer.
        ''' </returns>
        Public Shared Function IsValidIntegerFormat(ByVal formatString As String) As Boolean
            ' Custom formats may hold separate sections for positive, negative and zero values, so
            ' each sign is formatted to make sure every section is accepted.
            Return IsValidFormat(formatString, +123456L) _
            AndAlso IsValidFormat(formatString, -123456L) _
            AndAlso IsValidFormat(formatString, 0L)

        End Function 'IsValidIntegerFormat

        ''' <summary>
        ''' Returns <c>true</c> only if the Numeric Format String 
        ''' <paramref name="formatString"/> is a valid format string that
        ''' can be combined with a Double.
        ''' </summary>
        ''' <param name="formatString">The Numeric Format String to be tested.</param>
        ''' <returns>
        ''' <c>true</c> only if <paramref name="formatString"/> is a valid format string
        ''' that can be combined with a Double.
        ''' </returns>
        Public Shared Function IsValidDoubleFormat(ByVal formatString As String) As Boolean
            Return IsValidFormat(formatString, +123.456) _
            AndAlso IsValidFormat(formatString, -123.456) _
            AndAlso IsValidFormat(formatString, 0.0#)

        End Function 'IsValidDoubleFormat

        ''' <summary>
        ''' Returns <c>true</c> only if the Numeric Format String 
        ''' <paramref name="formatString"/> is a valid format string that
        ''' can be combined with a Decimal.
        ''' </summary>
        ''' <param name="formatString">The Numeric Format String to be tested.</param>
        ''' <returns>
        ''' <c>true</c> only if <paramref name="formatString"/> is a valid format string
        ''' that can be combined with a Decimal.
        ''' </returns>
        Public Shared Function IsValidDecimalFormat(ByVal formatString As String) As Boolean
            Return IsValidFormat(formatString, 123.456D) _
                AndAlso IsValidFormat(formatString, -123.456D) _
                AndAlso IsValidFormat(formatString, 0D)
        End Function 'IsValidDecimalFormat 

        ''' <summary>
        ''' Returns <c>true</c> only if the Numeric Format String 
        ''' <paramref name="formatString"/> is a valid format string that
        ''' can be combined with an Integer and round-tripped through a String value.
        ''' </summary>
        ''' <param name="formatString">The Numeric Format String to be tested.</param>
        ''' <returns>
        ''' <c>true</c> only if <paramref name="formatString"/> is a valid format string
        ''' that can be combined with an Integer and round-tripped through a String value.
        ''' </returns>
        Public Shared Function IsValidIntegerRoundTripFormat(ByVal formatString As String) As Boolean
            ' Each sample is formatted and then parsed back with the same format, and it must come
            ' back equal. "E2" fails because 123456 becomes "1.23E+005", which parses to 123000.
            Return IsValidRoundTripFormat(formatString, +123456L) _
            AndAlso IsValidRoundTripFormat(formatString, -123456L) _
            AndAlso IsValidRoundTripFormat(formatString, 0L)
        End Function 'IsValidIntegerRoundTripFormat

        ''' <summary>
        ''' Returns <c>true</c> only if the Numeric Format String 
        ''' <paramref name="formatString"/> is a valid format string that
        ''' can be combined with a Double and round-tripped through a String value.
        ''' </summary>
        ''' <param name="formatString">The Numeric Format String to be tested.</param>
        ''' <returns>
        ''' <c>true</c> only if <paramref name="formatString"/> is a valid format string
        ''' that can be combined with a Double and round-tripped through a String value.
        ''' </returns>
        Public Shared Function IsValidDoubleRoundTripFormat(ByVal formatString As String) As Boolean
            Return IsValidRoundTripFormat(formatString, +123.45) _
               AndAlso IsValidRoundTripFormat(formatString, -123.45) _
               AndAlso IsValidRoundTripFormat(formatString, 0.0#)
        End Function 'IsValidDoubleRoundTripFormat

        ''' <summary>
        ''' Returns <c>true</c> only if the Numeric Format String 
        ''' <paramref name="formatString"/> is a valid format string that
        ''' can be combined with a Decimal and round-tripped through a String value.
        ''' </summary>
        ''' <param name="formatString">The Numeric Format String to be tested.</param>
        ''' <returns>
        ''' <c>true</c> only if <paramref name="formatString"/> is a valid format string
        ''' that can be combined with a Decimal and round-tripped through a String value.
        ''' </returns>
        Public Shared Function IsValidDecimalRoundTripFormat(ByVal formatString As String) As Boolean

            ' The samples carry a fraction, so "F0" fails here: 123.45 formats as "123", which
            ' parses to 123.
            Return IsValidRoundTripFormat(formatString, 123.45D) _
                AndAlso IsValidRoundTripFormat(formatString, -123.45D) _
                AndAlso IsValidRoundTripFormat(formatString, 0D)
        End Function 'IsValidDecimalRoundTripFormat

        ''' <summary>
        ''' Returns <c>true</c> only if the Numeric Format String 
        ''' <paramref name="formatString"/> is a valid format string that
        ''' can be combined with a Decimal value and round-tripped 
        ''' through a String value.
        ''' </summary>
        ''' <param name="formatString">The Numeric Format String to be tested.</param>
        ''' <returns>
        ''' <c>true</c> only if <paramref name="formatString"/> is a valid format string
        ''' that can be combined with a Decimal value and round-tripped 
        ''' through a String value.
        ''' </returns>
        Public Shared Function IsValidNumberColumnRoundTripFormat(ByVal formatString As String) As Boolean
            ' The Decimal samples are whole numbers, so "F0" and "N0" pass here although they fail
            ' IsValidDecimalRoundTripFormat.
            Return IsValidNumberColumnRoundTripFormat(formatString, System.TypeCode.Decimal)
        End Function 'IsValidNumberColumnRoundTripFormat

        ''' <summary>
        ''' Returns <c>true</c> only if the Numeric Format String 
        ''' <paramref name="formatString"/> is a valid format string that
        ''' can be used with the specified numeric data type and round-tripped 
        ''' through a String value.
        ''' </summary>
        ''' <param name="formatString">The Numeric Format String to be tested.</param>
        ''' <param name="valueTypeCode">The TypeCode of the numeric data type parameter for which the format string should be tested.</param>
        ''' <returns>
        ''' <c>true</c> only if <paramref name="formatString"/> is a valid format string
        ''' that can be used with the specified numeric data type and round-tripped 
        ''' through a String value. Non-numeric type codes return <c>false</c>.
        ''' </returns>
        Public Shared Function IsValidNumberColumnRoundTripFormat(ByVal formatString As String, ByVal valueTypeCode As System.TypeCode) As Boolean
            ' Every exception, including the one raised for a non-numeric type code, is swallowed
            ' and reported as False.
            Try
                Select Case valueTypeCode
                    Case System.TypeCode.Decimal
                        Dim someDecimal As Decimal = 123D
                        Dim someOtherDecimal As Decimal = -123D
                        Dim zero As Decimal = 0D
                        Return IsValidRoundTripFormat(formatString, someDecimal) _
                        AndAlso IsValidRoundTripFormat(formatString, someOtherDecimal) _
                        AndAlso IsValidRoundTripFormat(formatString, zero)
                    Case TypeCode.Double, TypeCode.Single
                        Dim someFloat As Double = 123.0
                        Dim someOtherFloat As Double = -123.0
                        Dim zero As Double = 0.0
                        Return IsValidRoundTripFormat(formatString, someFloat) _
                        AndAlso IsValidRoundTripFormat(formatString, someOtherFloat) _
                        AndAlso IsValidRoundTripFormat(formatString, zero)
                    ' Unsigned types are tested with a negative sample as well, so the format must
                    ' also handle -123.
                    Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, _
                         TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64
                        ' All integral type codes share Int64 samples, and Single shares the
                        ' Double samples above.
                        Dim someInt As Int64 = 123L
                        Dim someOtherInt As Int64 = -123L
                        Dim zero As Int64 = 0L
                        Return IsValidRoundTripFormat(formatString, someInt) _
                        AndAlso IsValidRoundTripFormat(formatString, someOtherInt) _
                        AndAlso IsValidRoundTripFormat(formatString, zero)
                    Case Else
                        Throw New ArgumentOutOfRangeException("valueTypeCode", valueTypeCode, Nothing)
                End Select
            Catch e1 As FormatException
            Catch e2 As Exception
            End Try
            Return False
        End Function 'IsValidNumberColumnRoundTripFormat

        ''' <summary>
        ''' An empty format is valid without formatting anything. Otherwise the only test is that
        ''' ToString does not throw.
        ''' </summary>
        Private Shared Function IsValidFormat(ByVal formatString As String, ByVal n As Decimal) As Boolean
            If formatString = "" Then
                Return True
            End If

            Try
                Dim [string] As String = n.ToString(formatString)
                Return True
            Catch
            End Try

            Return False
        End Function 'IsValidFormat

        ''' <summary>
        ''' Len of Nothing is 0, so a Nothing format is not a percent format. Any "%" anywhere in
        ''' the string counts.
        ''' </summary>
        Private Shared Function IsCustomPercentageFormat(ByVal formatString As String) As Boolean
            If Len(formatString) < 1 Then
                Return False
            ElseIf formatString.IndexOf("%"c) >= 0 Then
                Return True
            End If

            Return False
        End Function 'IsCustomPercentageFormat

        Private Shared Function IsValidRoundTripFormat(ByVal formatString As String, ByVal n As Decimal) As Boolean
            If formatString = "" Then
                Return True
            End If

            Try
                ' Parse back to calcuate the round-trip
                If n = ParseDecimalHelper(n.ToString(formatString), formatString) Then
                    Return True
                End If
            Catch
            End Try

            Return False
        End Function 'IsValidRoundTripFormat

        Private Shared Function IsValidFormat(ByVal formatString As String, ByVal n As Double) As Boolean
            If formatString = "" Then
                Return True
            End If

            Try
                Dim [string] As String = n.ToString(formatString)
                Return True
            Catch
            End Try

            Return False
        End Function 'IsValidFormat

        Private Shared Function IsValidRoundTripFormat(ByVal formatString As String, ByVal n As Double) As Boolean
            If formatString = "" Then
                Return True
            End If

            Try
                ' Parse back to calcuate the round-trip
                If n = ParseDoubleHelper(n.ToString(formatString), formatString) Then
                    Return True
                End If
            Catch
            End Try

            Return False
        End Function 'IsValidRoundTripFormat

        Private Shared Function IsValidFormat(ByVal formatString As String, ByVal n As Int64) As Boolean
            If formatString = "" Then
                Return True
            End If

            Try
                Dim [string] As String = n.ToString(formatString)
                Return True
            Catch
            End Try

            Return False
        End Function 'IsValidFormat 

        Private Shared Function IsValidRoundTripFormat(ByVal formatString As String, ByVal n As Int64) As Boolean
            If formatString = "" Then
                Return True
            End If

            Try
                ' Parse back to calcuate the round-trip
                If n = ParseIntegerHelper(n.ToString(formatString), formatString) Then
                    Return True
                End If
            Catch
            End Try

            Return False
        End Function 'IsValidRoundTripFormat

        ''' <summary>
        ''' Returns <c>true</c> only if the value can be displayed using a
        ''' Fixed Point format, by implicitly constraining the precision and scale
        ''' of the type to the value being converted.
        ''' </summary>
        ''' <param name="value">The value to be evaluated.</param>
        ''' <param name="maxPrecision">The maximum number of decimal digits of unconstrained precision.</param>
        ''' <param name="maxScale">The maximum number of decimal places of scale.</param>
        ''' <returns>
        ''' <c>true</c> only if the value can be displayed using a
        ''' Fixed Point format, by implicitly constraining the precision and scale
        ''' of the type to the value being converted.
        ''' </returns>
        Public Shared Function IsValidFixedPoint(ByVal value As Int64, ByVal maxPrecision As Int32, ByVal maxScale As Int32) As Boolean
            If maxScale < 0 Then maxScale = 0
            ' Zero fits any precision and scale, including zero or negative ones.
            If value = 0 Then Return True
            If maxScale > 0 Then
                ' Maximum precision is given in unscaled digits, 
                ' so translate maxPrecision to unscaled precision.
                maxPrecision = maxPrecision - maxScale
            End If
            Dim sufficientPrecision As Int64 = Math.Abs(value)
            ' Nineteen "#" placeholders cover the 19 digits of Int64.MaxValue without a leading
            ' zero. Math.Abs throws OverflowException for Int64.MinValue.
            Dim valuePrecision As Int32 = sufficientPrecision.ToString("###################").Length

            ' A negative maxPrecision lets no nonzero value fit.
            Return valuePrecision <= maxPrecision
        End Function 'IsValidFixedPoint

        ''' <summary>
        ''' Returns <c>true</c> only if the value can be displayed using a
        ''' Fixed Point format, by implicitly constraining the precision and scale
        ''' of the type to the value being converted.
        ''' </summary>
        ''' <param name="value">The value to be evaluated.</param>
        ''' <param name="maxPrecision">The maximum number of decimal digits of unconstrained precision.</param>
        ''' <param name="maxScale">The maximum number of decimal places of scale.</param>
        ''' <returns>
        ''' <c>true</c> only if the value can be displayed using a
        ''' Fixed Point format, by implicitly constraining the precision and scale
        ''' of the type to the value being converted.
        ''' </returns>
        Public Shared Function IsValidFixedPoint(ByVal value As [Decimal], ByVal maxPrecision As Int32, ByVal maxScale As Int32) As Boolean
            ' A negative scale rounds to a whole number, half to even, so 2.5 is checked as 2, and
            ' the scale is then treated as 0.
            If (maxScale < 0) Then
                value = System.Math.Round(value, 0)
                maxScale = 0
            End If
            If value = 0D Then
                Return True
            End If

            If maxPrecision < 0 Then
                ' A negative precision means no limit below the SqlDecimal maximum.
                maxPrecision = System.Data.SqlTypes.SqlDecimal.MaxPrecision
            End If

            Try
                Dim s As New System.Data.SqlTypes.SqlDecimal(value)
                Dim t As System.Data.SqlTypes.SqlDecimal

                ' ConvertToPrecScale rounds to the target scale. If digits are lost, s and t
                ' differ and the value does not fit: 1.234 at scale 2 becomes 1.23, which is not
                ' equal.
                t = System.Data.SqlTypes.SqlDecimal.ConvertToPrecScale(s, maxPrecision, maxScale)
                If s.Equals(t) = False Then
                    Return False
                End If


            Catch sqex As System.Data.SqlTypes.SqlTruncateException
                Return False
            Catch ove As System.OverflowException
                Return False
            Catch ex As System.Exception
                Return False
            End Try

            Return True
        End Function 'IsValidFixedPoint

        ''' <summary>
        ''' Returns <c>true</c> only if the value can be displayed using a
        ''' Fixed Point format, by implicitly constraining the precision and scale
        ''' of the type to the value being converted, as well as evaluating the
        ''' exponent for values that are small.
        ''' </summary>
        ''' <param name="value">The value to be evaluated.</param>
        ''' <param name="maxPrecision">The maximum number of decimal digits of unconstrained precision.</param>
        ''' <param name="maxScale">The maximum number of decimal places of scale.</param>
        ''' <returns>
        ''' <c>true</c> only if the value can be displayed using a
        ''' Fixed Point format, by implicitly constraining the precision and scale
        ''' of the type to the value being converted, as well as evaluating the
        ''' exponent for values that are small.
        ''' </returns>
        Public Shared Function IsValidFixedPoint(ByVal value As [Double], ByVal maxPrecision As Int32, ByVal maxScale As Int32) As Boolean
            ' A negative scale truncates toward zero before checking: 2.7 becomes 2 and -2.7
            ' becomes -2.
            If (maxScale < 0) Then
                If value > 0D Then
                    value = System.Math.Floor(value)
                Else
                    value = System.Math.Ceiling(value)
                End If
                maxScale = 0
            End If
            ' A double that survives conversion to Decimal and back is checked with the Decimal
            ' rules. New Decimal throws OverflowException for values beyond the Decimal range,
            ' such as 1E30.
            If value = CDbl(New Decimal(value)) Then Return IsValidFixedPoint(New Decimal(value), maxPrecision, maxScale)
            If value = 0D Then Return True
            Dim fp As Double = System.Math.Abs(value)
            Dim ip As Double = System.Math.Floor(fp)
            Dim ap As Double = fp - ip

            ' "0.0E0" puts the mantissa in the first three characters, so the rest is the base-10
            ' exponent. For example, 12345 gives "1.2E4", so left is 4, and 0.05 gives "5.0E-2",
            ' so right is 2. A zero part gives "0.0E0" and an exponent of 0.
            Dim left As Integer = CInt(ip.ToString("0.0E0").Substring(4))
            Dim right As Integer = -1 * CInt(ap.ToString("0.0E0").Substring(4))

            If (maxScale < 0) Then ' Decimal places will be truncated by constraints
                If left > maxPrecision Then Return False
            Else
                ' Maximum precision is given in unscaled digits, however, exponents 
                ' consume scale first, which can introduce leading zeros after the
                ' decimal point. Translate maxPrecision to unscaled precision.
                maxPrecision = maxPrecision - maxScale
                If left > maxPrecision Then Return False
                If right > maxScale Then Return False
            End If
            Return True

        End Function 'IsValidFixedPoint

    End Class 'NumberParser
End Namespace 'BaseClasses.Data
