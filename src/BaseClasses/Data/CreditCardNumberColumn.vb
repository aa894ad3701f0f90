Imports BaseClasses
Imports BaseClasses.Utils
Imports BaseClasses.Resources

Namespace BaseClasses.Data

''' <summary>
''' Represents a Credit Card Number database column.  A Credit Card Number column contains text.
''' </summary>
''' <remarks>
''' </remarks>
<Serializable()> _
Public Class CreditCardNumberColumn
    Inherits StringColumn

#Region "Constants"

    Public Const DEFAULT_FORMAT As String = "####-####-####-####"
    Public Const DEFAULT_FORMAT_NODASH As String = "################"

    ''' <summary>
    ''' X marks a masked position. FormatValue and FormatVal only test whether a format contains "X"
    ''' and "-"; the exact pattern is then picked from the digit count.
    ''' </summary>
    Public Const FORMAT_LAST4 As String = "XXXX-XXXX-XXXX-####"
    Public Const FORMAT_LAST4_NODASH As String = "XXXXXXXXXXXX####"

    ''' <summary>
    ''' There is one pattern for each supported length, 13 to 16 digits, and each has as many digit
    ''' positions as its length.
    ''' </summary>
    Private Const FORMAT_16 As String = "####-####-####-####"
    Private Const FORMAT_15 As String = "####-######-#####"
    Private Const FORMAT_14 As String = "####-######-####"
    Private Const FORMAT_13 As String = "####-#####-####"

    Private Const FORMAT_16_LAST4 As String = FORMAT_LAST4
    ''' <summary>
    ''' Eleven X plus four # give 15 positions, so a 15-digit value ending in 0005 shows as
    ''' XXXX-XXXXXX-X0005.
    ''' </summary>
    Private Const FORMAT_15_LAST4 As String = "XXXX-XXXXXX-X####"
    Private Const FORMAT_14_LAST4 As String = "XXXX-XXXXXX-####"
    Private Const FORMAT_13_LAST4 As String = "XXXX-XXXXX-####"

#End Region

    Public Enum CardTypes
        Unknown = 0
        American_Express
        Diners_Club
        Carte_Blanche
        Discover
        EnRoute
        JCB
        Master_Card
        Visa
    End Enum

    Public Overloads Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
        Get
            Return BaseColumn.ColumnTypes.Credit_Card_Number
        End Get
    End Property

    ''' <summary>
    ''' Creates a new instance of the CreditCardNumberColumn class
    ''' </summary>
    ''' <param name="columnNumber">Database column number</param>
    ''' <param name="internalName">Column's internal name; must be unique in the table</param>
    ''' <param name="columnName">Actual column name</param>
    ''' <param name="tableDef">TableDefinition that defines the table that contains this column.</param>
    ''' <param name="size">Maximum number of characters that users can enter into the text box</param>
    ''' <param name="constraintString">String of characters that are allowed to be entered into the text box</param>
    ''' <param name="operators">Default value returned by the Operators property</param>
    ''' <param name="labelText">Default value to be returned by the Label property</param>
    ''' <remarks>
    ''' </remarks>
    Public Sub New(ByVal columnNumber As Short, ByVal internalName As String, ByVal columnName As String, ByVal tableDef As TableDefinition,
        ByVal size As Integer, ByVal constraintString As String, ByVal operators As StringColumn.StringOperators, ByVal labelText As String)

        MyBase.New(columnNumber, internalName, columnName, tableDef, size, constraintString, operators, labelText)

            Me.DisplayFormat = CreditCardNumberColumn.DEFAULT_FORMAT
            ' Read-only text is masked by default, while DisplayFormat shows every digit.
            Me.ToDisplayStringFormat = CreditCardNumberColumn.FORMAT_LAST4
            Me.ColumnValueType = System.TypeCode.String
    End Sub

    Public Overrides Function Clone() As Object

        Dim cloneColumn As CreditCardNumberColumn

        cloneColumn = New CreditCardNumberColumn(Number, InternalName, Name, Me.TableDefinition, Me.GetSize(), Me.GetConstraintString(), Me.GetOperators(), "")
        cloneColumn.InitializePropertiesFromColumn(Me)

        Return cloneColumn

    End Function

    ''' <summary>
    ''' Return true if the credit card template is valid for this credit card column type.
    ''' </summary>
    ''' <param name = "format"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
	Public Overrides Function IsValidDisplayFormat(ByVal format As String) As Boolean

		' An empty or Nothing format is accepted, because Len of Nothing is 0. A masked pattern is
		' refused for the display format, and any other pattern must contain "-" or "#".
		If Len(format) > 0 Then
			If format.IndexOf("X"c) >= 0 Then Return False
			If format.IndexOfAny("-#".ToCharArray()) < 0 Then Return False
		End If

		Return True

	End Function

    ''' <summary>
    ''' Return true if the credit card template is valid for this credit card column type.
    ''' </summary>
    ''' <param name = "format"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
	Public Overrides Function IsValidToDisplayStringFormat(ByVal format As String) As Boolean

		If Len(format) > 0 Then
			' Unlike the display format, masking with "X" is allowed here; the pattern only needs
			' one of X, - or #.
			If format.IndexOfAny("X-#".ToCharArray()) < 0 Then Return False
		End If

		Return True

	End Function

#Region "Value Accessors"

    ''' <summary>
    ''' Converts a ColumnValue into the native format of this column.
    ''' Throws an exception if the value is invalid.
    ''' </summary>
    ''' <param name="value">The value to be converted</param>
    ''' <returns>The converted value</returns>
    ''' <remarks>
    '''    Valid formats are ####-####-####-####, ####-######-#####, ####-######-####, ####-#####-####
    ''' </remarks>
    Public Overrides Function ConvertToNativeFormat(ByVal value As ColumnValue) As ColumnValue
        ' Empty text becomes null rather than an error.
        If IsNothing(value) OrElse value.IsEmptyString Then
            Return New ColumnValue(Nothing)
        End If

        ' Null, and values that are already 13 to 16 bare digits, pass through unchanged.
        If value.IsNull OrElse Me.IsColumnValueNativeFormat(value) Then
            Return value
        End If

        Try
            Dim stringValue As String = value.ToString()
            If Not IsNothing(stringValue) Then
                stringValue = BaseClasses.Utils.StringUtils.RemoveInvalidCharsFromString("0123456789".ToCharArray(), stringValue)
            End If

            ' Len - 13 in 0 to 3 accepts 13 to 16 characters; 16 digits gives 3. Any other length
            ' ends in the throw below.
            Select Case Len(stringValue) - 13
                Case 0, 1, 2, 3
                    Return New ColumnValue(stringValue)
            End Select
        Catch
            ' invalid string format
        End Try

        ' ParseValue catches this and raises the column's invalid-value message instead.
        Throw New System.Exception()
    End Function

    ''' <summary>
    ''' Determines whether the value is in this column's native format.  
    ''' </summary>
    ''' <param name="value">ColumnValue to examine</param>
    ''' <returns>True if ColumnValue is in the native format, false if not</returns>
    ''' <remarks>
    '''    Valid formats are 4 numeric digits followed by either 
    '''    12, 13, 14, or 15 numeric digits
    ''' </remarks>
    Public Overrides Function IsColumnValueNativeFormat(ByVal value As ColumnValue) As Boolean
        If Not MyBase.IsColumnValueNativeFormat(value) Then
            Return False
        End If

        If value.IsNull Then
            ' null is always true
            Return True
        End If

        Dim stringValue As String = value.ToString()

        ' The native form is 13 to 16 characters, all digits. A dashed value fails here and is
        ' handled by ConvertToNativeFormat instead.
        Select Case Len(stringValue) - 13
            Case 0, 1, 2, 3
                ' Good, do nothing
            Case Else
                Return False
        End Select

        ' remove all invalid characters
        Dim possibleString As String = BaseClasses.Utils.StringUtils.RemoveInvalidCharsFromString("0123456789".ToCharArray(), stringValue)

        ' If stripping removed anything, the value held something other than digits.
        If (stringValue <> possibleString) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns true if the ColumnValue is a valid credit card number
    ''' </summary>
    ''' <param name="value">The value to be validated</param>
    ''' <returns>True if the number is valid, false if not</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean
        ' First convert it to its native format
        Dim mungedValue As ColumnValue = Me.ConvertToNativeFormat(value)

        If (IsNothing(mungedValue)) Then
            ' The column value was not convertible then it must be invalid
            Return False
        End If

        ' The base check runs on the stripped digits, not on the text as entered.
        If Not MyBase.IsValidValue(mungedValue) Then
            Return False
        End If

        If (mungedValue.IsNull) Then
            ' null is always true
            Return True
        End If

        Dim stringValue As String = mungedValue.ToString()

        'validate the entered credit card number
        If Not CreditCardNumberColumn.IsValidCardNumber(stringValue) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Parses a string and returns a ColumnValue.
    ''' </summary>
    ''' <param name="s"></param>
    ''' <param name="format"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' All of which are converted to ################ format.
    ''' </remarks>
    Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue
        Try
            Dim colValue As New ColumnValue(s)

            ' Only the digit count is checked here and format is not used. Brand length and check
            ' digit are tested by IsValidValue.
            Dim val2 As ColumnValue = Me.ConvertToNativeFormat(colValue)

            Return val2

        Catch ex As Exception
            Throw New System.Exception(RU.GetErrMsg_InvalidColumnValue(Me))
        End Try
    End Function

    ''' <summary>
    ''' Format a value for display
    ''' </summary>
    ''' <param name="value">Value to be formatted</param>
    ''' <param name="format">Formatting information</param>
    ''' <returns>Formatted value</returns>
    ''' <remarks>
    ''' 
    ''' </remarks>
    Public Overrides Function FormatValue(ByVal value As ColumnValue, ByVal format As String) As String
        ' With no format both flags stay True, so the default is dashes with all but the last four
        ' digits masked. Only whether "-" and "X" appear matters; "################" gives no
        ' dashes and the full number.
        Dim bIncludeDashes As Boolean = True
        Dim bShowLastFourDigitsOnly As Boolean = True

        If Not IsNothing(format) Then
            bIncludeDashes = (format.IndexOf("-"c) >= 0)
            bShowLastFourDigitsOnly = (format.IndexOf("X"c) >= 0)
        End If

        Return FormatValue(value, bIncludeDashes, bShowLastFourDigitsOnly)
    End Function

    ' ''' <summary>
    ' ''' Format a value for display
    ' ''' </summary>
    ' ''' <param name="value">Value to be formatted</param>
    ' ''' <param name="bIncludeDashes">Should dashes be included in the formatted value</param>
    ' ''' <returns>Formatted value</returns>
    ' ''' <remarks>
    ' ''' 
    ' ''' </remarks>
    Protected Overloads Function FormatValue(ByVal value As ColumnValue, ByVal bIncludeDashes As Boolean, ByVal bShowLastFourDigitsOnly As Boolean) As String
        ' Conversion throws for anything that does not reduce to 13 to 16 digits.
        Dim mungedValue As ColumnValue = Me.ConvertToNativeFormat(value)

        If IsNothing(mungedValue) OrElse mungedValue.IsNull() Then
            Return Nothing
        End If

        Dim stringValue As String = mungedValue.ToString()

        Return FormatCreditCardNumber(stringValue, bIncludeDashes, bShowLastFourDigitsOnly)
    End Function

    ''' <summary>
    ''' Converts the value to a type to be passed to the database.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function ToDatabaseValue(ByVal value As ColumnValue) As Object
        ' Null is replaced by DefaultValue first; null reaches the database only if that default
        ' is null or empty as well.
        If IsNothing(value) OrElse value.IsNull Then
            value = New ColumnValue(DefaultValue)
        End If

        Dim mungedValue As ColumnValue = Me.ConvertToNativeFormat(value)

        If Not IsValidValue(mungedValue) Then
            Dim targetString As String = RU.GetErrMsg_InvalidColumnValue(Me)
            Throw New System.Exception(targetString)
        End If

        If IsNothing(mungedValue) OrElse mungedValue.IsNull() Then
            Return Nothing
        End If

        Try
            ' A numeric storage type receives the digits as a number, so leading zeros are not
            ' kept.
            If DataTypes.IsTypeCodeNumeric(Me.DbDataSystemType) Then
                Return System.Convert.ChangeType(mungedValue.Value, Me.DbDataSystemType)
            ElseIf DataTypes.IsTypeCodeString(Me.DbDataSystemType) Then
                ' Text storage always gets the full number, never masked, with dashes only when
                ' DbFormat contains "-".
                Dim bIncludeDashes As Boolean = False
                If Not IsNothing(Me.DbFormat) Then
                    bIncludeDashes = (Me.DbFormat.IndexOf("-"c) >= 0)
                End If
                Return FormatValue(mungedValue, bIncludeDashes, False)
            End If
        Catch ex As System.OverflowException
            Throw
        Catch
        End Try

        ' Overflow is raised to the caller; other conversion errors above are swallowed, so
        ' Nothing is returned both for them and for storage types that are neither numeric nor string.
        Return Nothing

    End Function

#End Region

    ' ''' <summary>
    ' ''' Checks the value entered for a valid "credit card number".  
    ' ''' </summary>
    ' ''' <returns>True or False indicating whether the value entered
    ' ''' is a valid credit card number</returns>
    ' ''' <remarks>
    ' ''' </remarks>
    Public Shared Function IsValidCardNumber(ByVal cardNumber As String) As Boolean

        If IsNothing(cardNumber) Then
            Return False
        End If
        'strip out spaces and dashes
        cardNumber = StringUtils.RemoveInvalidCharsFromString("0123456789".ToCharArray(), cardNumber)

        ' Fewer than four digits is rejected here, because ParseCardNumberPrefix throws below that
        ' length.
        If cardNumber.Length() < 4 Then
            Return False
        End If

        'the first four digits determine the card type
        Dim cardType As CardTypes = ParseCardNumberPrefix(cardNumber)

        'based on the card type check the length
        Select Case cardType
            Case CardTypes.Visa
                ' Visa accepts 13 or 16 digits.
                If cardNumber.Length() <> 16 AndAlso cardNumber.Length() <> 13 Then
                    Return False
                End If

            Case CardTypes.Master_Card, CardTypes.Discover
                If cardNumber.Length() <> 16 Then
                    Return False
                End If

            Case CardTypes.American_Express, CardTypes.EnRoute
                If cardNumber.Length() <> 15 Then
                    Return False
                End If

            Case CardTypes.Diners_Club, CardTypes.Carte_Blanche
                If cardNumber.Length() <> 14 Then
                    Return False
                End If

            Case CardTypes.JCB
                ' JCB numbers starting with 3 need 16 digits; those from the 2131 and 1800
                ' prefixes need 15.
                If CInt(Left(cardNumber, 1)) = 3 AndAlso cardNumber.Length() <> 16 Then
                    Return False
                End If

                If CInt(Left(cardNumber, 1)) <> 3 AndAlso cardNumber.Length() <> 15 Then
                    Return False
                End If

            ' An unrecognised prefix passes any length up to 19 and is then judged by the check
            ' digit alone.
            Case CardTypes.Unknown
                'is it a length that the cardprefix parser does not know about?
                If cardNumber.Length() > 19 Then
                    Return False
                End If
        End Select

        Select Case cardType
            ' EnRoute is accepted on length alone. Every other type, Unknown included, must give a
            ' check sum divisible by 10.
            Case CardTypes.EnRoute
                'do not run the checksum routine
            Case Else
                'run the checksum routine on the card number
                If GetCardChecksum(cardNumber) <> 0 Then
                    Return False
                End If
        End Select

        Return True

    End Function

    ''' <summary>
    ''' Call this function to find out what kind of credit card is in this column.
    ''' </summary>
    ''' <returns>The card type</returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function GetCardType(ByVal cardNumber As String) As CardTypes

        ' Invalid numbers raise rather than returning Unknown, so Unknown only comes back for a
        ' number that passed validation with an unrecognised prefix.
        If Not IsValidCardNumber(cardNumber) Then
            Throw New System.ArgumentOutOfRangeException("cardNumber", cardNumber, Nothing)
        End If

        cardNumber = StringUtils.RemoveInvalidCharsFromString("0123456789".ToCharArray(), cardNumber)

        Return ParseCardNumberPrefix(cardNumber)
    End Function

    Private Shared Function ParseCardNumberPrefix(ByVal cardNumber As String) As CardTypes
        Dim origCardNumber As String = cardNumber
        cardNumber = StringUtils.RemoveInvalidCharsFromString("0123456789".ToCharArray(), cardNumber)

        If cardNumber.Length() < 4 Then
            Throw New System.ArgumentOutOfRangeException("cardNumber", origCardNumber, Nothing)
        End If

        ' Subtracting 34 maps two-digit prefixes as follows. 51 to 55 give 17 to 21 (Master_Card),
        ' 34 and 37 give 0 and 3 (American_Express), 36 gives 2 (Diners_Club) and 38 gives 4
        ' (Carte_Blanche).
        Select Case CInt(Left(cardNumber, 2)) - 34
            Case 17, 18, 19, 20, 21
                Return CardTypes.Master_Card
            Case 0, 3
                Return CardTypes.American_Express
            Case 2
                Return CardTypes.Diners_Club
            Case 4
                Return CardTypes.Carte_Blanche

            Case Else

                ' Four-digit prefixes are tried only after the two-digit rules. 6011, 2014, 2149,
                ' 2131 and 1800 cannot clash with those rules, since their first two digits lie
                ' outside 34 to 55.
                Select Case CInt(Left(cardNumber, 4))
                    Case 6011
                        Return CardTypes.Discover
                    Case 2014, 2149
                        Return CardTypes.EnRoute
                    Case 2131, 1800
                        Return CardTypes.JCB
                    Case Else

                        ' 300 to 305 are tested before the first-digit rule, so 3012... is
                        ' Diners_Club, while other numbers starting with 3, such as 35..., fall
                        ' through to JCB.
                        Select Case CInt(Left(cardNumber, 3)) - 300
                            Case 0, 1, 2, 3, 4, 5
                                Return CardTypes.Diners_Club
                        End Select

                        ' First digit 4 is Visa and 3 is JCB; anything still unmatched is Unknown.
                        Select Case CInt(Left(cardNumber, 1)) - 3
                            Case 1
                                Return CardTypes.Visa
                            Case 0
                                Return CardTypes.JCB
                        End Select

                        Return CardTypes.Unknown

                End Select

        End Select

    End Function

    ''' <summary>
    ''' Returns the Luhn sum mod 10, where 0 means the check digit fits. Every character must be a
    ''' digit or CShort throws, which is why IsValidCardNumber strips the number first.
    ''' </summary>
    Private Shared Function GetCardChecksum(ByVal cardNumber As String) As Short
        Dim Sum As Integer
        Dim Digit As Short
        Dim chars As Char() = cardNumber.ToCharArray()
        Dim i As Integer

        'sum every other digit starting with the second last digit and working backwards
        'multiply by 2 then if digit is > 9 then add one to 
        'the number resulting from removing the first digit
        'from the new number else just add the new number 
        'if the new number <=9
        i = chars.Length - 2
        Do Until i < 0
            ' Doubling starts at the second-last digit and steps back two each time, so the last
            ' digit is never doubled, whatever the length.
            Digit = CShort(CStr(chars(i)))
            Digit = CShort(Digit * 2)
            ' A doubled digit above 9 adds its two decimal digits: 7 doubled is 14, which adds 1 +
            ' 4 = 5.
            If Digit > 9 Then
                Sum += 1 + (Digit Mod 10)
            Else
                Sum += Digit
            End If
            i += -2
        Loop

        'sum every other digit working backwards starting with
        'the last digit

        i = chars.Length - 1
        ' These are the undoubled digits: the last, the third-last and so on. For "18", 1 doubled
        ' gives 2, plus 8 makes 10, so the result is 0 and the number passes.
        Do Until i < 0
            Digit = CShort(CStr(chars(i)))
            Sum += Digit
            i += -2
        Loop

        'if 10, 20, 30, 40, 50, 60, 70, 80 or 90 then check sum = 0
        Return CShort(Sum Mod 10)

    End Function

    Private Shared Function GetCardChecksum2(ByVal cardNumber As String) As Short

        Dim SumTotal As Integer = 0
        Dim ProductOfDigit As Integer = 1
        Dim CardNumberLength As Integer = cardNumber.Length
        Dim CardDigitLocation As Integer = 0
        Dim CardDigit As String
        Dim MultipliedDigit As Integer

        'Check each digit, one at a time.
        Do Until CardDigitLocation > cardNumber.Length() - 1
            'Read the next digit.
            CardDigit = cardNumber.Substring(CardNumberLength - CardDigitLocation - 1, 1)

            'Multiply the digit by it's ProductOf.
            MultipliedDigit = Convert.ToInt32(CardDigit) * ProductOfDigit

            'Since the product of the digit may be more than
            'a single digit, total the digits of the multiplied value.
            'The one's digit of the multiplied value is added
            'to the ten's digit of the multiplied value.
            If MultipliedDigit >= 10 Then
                SumTotal += MultipliedDigit Mod 10 + 1
            Else
                SumTotal += MultipliedDigit
            End If

            'The ProductOfDigit shifts between 1 and 2.
            If ProductOfDigit = 1 Then
                ProductOfDigit += 1
            Else
                ProductOfDigit -= 1
            End If

            'Move on to the next digit.
            CardDigitLocation += 1
        Loop

        'If the final sum is divisible by 10, then the credit
        'card number is valid.  If it is not divisible by 10,
        'the number is invalid.
        Return CShort(SumTotal Mod 10)

    End Function

#Region "Utility Methods"

    ''' <summary>
    ''' Parse the string value into an object of the specified type, without a format string.
    ''' </summary>
    ''' <param name="columnName"></param>
    ''' <param name="value"></param>
    ''' <param name="outType"></param>
    ''' <returns></returns>
    Public Shared Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode) As Object

        Return ParseVal(columnName, value, outType, Nothing)

    End Function

    ''' <summary>
    ''' Parse the string value into an object of the specified type, using the given format string.
    ''' </summary>
    ''' <param name="columnName"></param>
    ''' <param name="value"></param>
    ''' <param name="outType"></param>
    ''' <param name="format"></param>
    ''' <returns></returns>
	Public Shared Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode, ByVal format As String) As Object

		' Only validity is checked. The value comes back exactly as passed, dashes included, and
		' outType and format have no effect.
		If Not IsValidCardNumber(value) Then
			Throw New System.Exception(RU.GetErrMsg_InvalidColumnValue(columnName))
		End If

		Return value

	End Function

    ''' <summary>
    ''' Formats the value for display with dashes, showing only the last four digits.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>

    Public Overloads Shared Function FormatVal(ByVal value As Object) As String
        ' A Nothing format means dashes and masking are both on.
        Return FormatVal(value, Nothing)
    End Function

    ''' <summary>
    ''' Formats the value for display, using the given format. This function should only be called
    ''' for string or date columns.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="format"></param>
    ''' <returns></returns>
    Public Overloads Shared Function FormatVal(ByVal value As Object, ByVal format As String) As String
        Dim bIncludeDashes As Boolean = True
        Dim bShowLastFourDigitsOnly As Boolean = True

        If value Is Nothing Then
            Return Nothing
        End If

        If Not IsNothing(format) Then
            bIncludeDashes = (format.IndexOf("-"c) >= 0)
            bShowLastFourDigitsOnly = (format.IndexOf("X"c) >= 0)
        End If

        ' The value is passed on unchanged, so it must already be 13 to 16 digits with no
        ' separators.
        If TypeOf value Is String Then
            Return FormatCreditCardNumber(CStr(value), bIncludeDashes, bShowLastFourDigitsOnly)
        Else
            Return FormatCreditCardNumber(value.ToString(), bIncludeDashes, bShowLastFourDigitsOnly)
        End If
    End Function

    ''' <summary>
    ''' Formats the value for display.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="bIncludeDashes"></param>
    ''' <param name="bShowLastFourDigitsOnly"></param>
    ''' <returns></returns>
    Public Shared Function FormatCreditCardNumber(ByVal value As String, ByVal bIncludeDashes As Boolean, ByVal bShowLastFourDigitsOnly As Boolean) As String
        ' Precondition: value holds only digits and is 13 to 16 characters long. Any other length
        ' leaves formatStr Nothing, and any non-digit fails the Long conversion.
        Dim cardNumberLength As Integer = value.Length
        Dim formatStr As String

        If (Not bShowLastFourDigitsOnly) Then
            Select Case cardNumberLength - 13
                Case 3
                    formatStr = CreditCardNumberColumn.FORMAT_16
                Case 2
                    formatStr = CreditCardNumberColumn.FORMAT_15
                Case 1
                    formatStr = CreditCardNumberColumn.FORMAT_14
                Case 0
                    formatStr = CreditCardNumberColumn.FORMAT_13
                Case Else
                    formatStr = Nothing
            End Select
        Else
            Select Case cardNumberLength - 13
                Case 3
                    formatStr = CreditCardNumberColumn.FORMAT_16_LAST4
                Case 2
                    formatStr = CreditCardNumberColumn.FORMAT_15_LAST4
                Case 1
                    formatStr = CreditCardNumberColumn.FORMAT_14_LAST4
                Case 0
                    formatStr = CreditCardNumberColumn.FORMAT_13_LAST4
                Case Else
                    formatStr = Nothing
            End Select
        End If

        'now strip dashes if required
        If Not bIncludeDashes Then
            formatStr = formatStr.Replace("-", "")
        End If

        'Replace "#" with "0" to show leading zeroes
        formatStr = formatStr.Replace("#", "0")

        'If required display only last four digits, mask the rest
        Dim ccNum As Long
        If bShowLastFourDigitsOnly Then
            ' Only the last four digits are converted, so the masked positions never carry any
            ' part of the real number.
            ccNum = CType(Right(value, 4), Long)
        Else
            ccNum = CType(value, Long)
        End If

        ' X and - are literal characters in a custom numeric format, and 0 pads with zeros. Last
        ' four "0042" become 42 and print as XXXX-XXXX-XXXX-0042. A Long holds up to 19 digits,
        ' enough for 16.
        Return ccNum.ToString(formatStr)
    End Function

#End Region

End Class

End Namespace
