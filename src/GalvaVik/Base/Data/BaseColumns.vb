' Defines column types for dates, currency amounts, card numbers and card dates, each overriding a
' shared base column to convert, validate, parse, format and store values. IsValidValue,
' FormatValue and ToDatabaseValue all start with ConvertToNativeFormat. That call returns Nothing
' when the input cannot be converted, and a ColumnValue wrapping Nothing when the input is null,
' and callers treat these two results differently. ToDatabaseValue replaces null input with
' DefaultValue, validates it, and then shapes it to the database type reported by
' DbDataSystemType. Card numbers are held as digit-only strings of 13 to 16 characters and checked
' by prefix, length and a modulus-10 checksum.
Option Strict On

Imports System.Data.SqlTypes
Imports GalvaVik.Base.Utils

Namespace GalvaVik.Base.Data


  '==============================================================================
  'DateColumn - Represents a simple SQL column
  '==============================================================================
  <Serializable()> _
  Public Class DateColumn : Inherits BaseColumn

    ''' <summary>
    ''' Month/day/year with a 24-hour time and milliseconds; the constructor sets it as the display
    ''' format, and ConvertToNativeFormat tries the display format after DbFormat.
    ''' </summary>
    Public Const DEFAULT_FORMAT As String = "M/d/yyyy H:mm:ss.fff"

    Private _Format As String = ""

    Public Overrides ReadOnly Property ColumnType() As ColumnTypes
      Get
        Return ColumnTypes.Date
      End Get
    End Property

    ''' <summary>
    ''' Display formats and display-string formats are both checked by DateParser.IsValidDateFormat,
    ''' with a different flag for each.
    ''' </summary>
    Public Overrides Function IsValidDisplayFormat(ByVal format As String) As Boolean
      Return DateParser.IsValidDateFormat(format, True)
    End Function

    Public Overrides Function IsValidToDisplayStringFormat(ByVal format As String) As Boolean
      Return DateParser.IsValidDateFormat(format, False)
    End Function

    Public Sub New(ByVal columnNumber As Short, _
                   ByVal internalName As String, _
                   ByVal columnName As String, _
                   ByVal tableDef As TableDefinition)
      MyBase.New(columnNumber, internalName, columnName, tableDef)
      DisplayFormat = DEFAULT_FORMAT
      ' The standard "d" specifier, so display strings show the short date only, without the time.
      ToDisplayStringFormat = "d"
      ColumnValueType = TypeCode.DateTime
    End Sub

    ''' <summary>
    ''' A native or null value is returned as it is, and an empty string becomes a null ColumnValue.
    ''' Otherwise the text is parsed with DbFormat first and DisplayFormat second, and parse
    ''' exceptions are swallowed. Returning Nothing, not a null ColumnValue, tells callers the text
    ''' matched neither format.
    ''' </summary>
    Public Overrides Function ConvertToNativeFormat(ByVal value As ColumnValue) As ColumnValue
      If IsNothing(value) Then Return Nothing
      If value.IsNull OrElse Me.IsColumnValueNativeFormat(value) Then
        Return value
      ElseIf value.IsEmptyString Then
        Return New ColumnValue(Nothing)
      Else
        ' First try the db format.
        Dim dateValue As DateTime
        Try
          dateValue = DateParser.ParseDate(value.ToString, Me.DbFormat)
          If Not IsNothing(dateValue) Then
            Return New ColumnValue(dateValue)
          End If
        Catch ex As Exception
          'Parse error, ignore.
        End Try
        ' Now try the display format
        Try
          dateValue = DateParser.ParseDate(value.ToString, Me.DisplayFormat)
          If Not IsNothing(dateValue) Then
            Return New ColumnValue(dateValue)
          End If
        Catch ex As Exception
          ' Parse error, ignore.
        End Try
      End If
      ' If we get here, couldn't convert the value to native format.
      Return Nothing
    End Function

    ''' <summary>
    ''' An unconvertible value is invalid. A null value is valid only when the column is not
    ''' required.
    ''' </summary>
    Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean
      Dim newValue As ColumnValue = ConvertToNativeFormat(value)

      If IsNothing(newValue) Then
        Return False
      End If

      If newValue.IsNull Then
        Return Not Me.IsRequired
      End If

      Dim typeCode As TypeCode = DbDataSystemType

      ' For date-typed database columns, dates earlier than SqlDateTime.MinValue are rejected
      ' because the SQL datetime type cannot store them.
      If DataTypes.IsTypeCodeDateTime(typeCode) Then
        Dim ts As DateTime = newValue.ToDateTime
        If ts < CType(SqlDateTime.MinValue, DateTime) Then
          Return False
        End If
      End If

      Return True
    End Function

    Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue

      ' When no format is given, the column's DisplayFormat is used. Null or empty text gives a
      ' null ColumnValue rather than an error.
      If IsNothing(format) Then format = DisplayFormat
      If IsNothing(s) OrElse s = "" Then Return New ColumnValue(Nothing)

      Dim testForNumbers As Boolean = True

      ' Text with no digit at all returns Nothing, meaning it is not a date. Text that has digits
      ' but fails to parse throws ArgumentOutOfRangeException instead.
      If testForNumbers AndAlso StringUtils.IndexOfDigit(s) < 0 Then
        Return Nothing
      Else
        Try
          Dim d As DateTime = DateParser.ParseDate(s, format)
          Return New ColumnValue(d)
        Catch ex As Exception
          Throw New ArgumentOutOfRangeException("s", s, "Invalid column value.")
        End Try
      End If
    End Function

    Public Overrides Function FormatValue(ByVal value As ColumnValue, ByVal format As String) As String
      If IsNothing(format) Then format = DisplayFormat

      ' Null, missing or empty input is formatted as DefaultValue. If that default is also null,
      ' the method returns Nothing.
      If IsNothing(value) OrElse value.IsNull OrElse (Not IsNothing(value.ToString) AndAlso value.ToString = "") Then
        value = New ColumnValue(DefaultValue)
      End If

      Dim newValue As ColumnValue = ConvertToNativeFormat(value)
      If IsNothing(newValue) Then Return Nothing
      If newValue.IsNull Then
        Return Nothing
      Else
        ' Use regular FW dateTime formatting to generate a format string.
        Return CType(newValue.Value, Date).ToString(format)
      End If
    End Function

    ''' <summary>
    ''' Null input is replaced by DefaultValue before validation, so a required column with a
    ''' non-null default still produces a stored value.
    ''' </summary>
    Public Overrides Function ToDatabaseValue(ByVal value As ColumnValue) As Object
      If IsNothing(value) OrElse value.IsNull Then
        value = New ColumnValue(Me.DefaultValue)
      End If

      Dim newValue As ColumnValue = ConvertToNativeFormat(value)

      ' IsValidValue runs ConvertToNativeFormat again on an already-native value; a native value
      ' is returned unchanged, so the second pass has no effect.
      If Not IsValidValue(newValue) Then
        Dim msg As String = GalvaVik.Base.Resources.RU.GetErrMsg_InvalidColumnValue(Me)
        Throw New ArgumentOutOfRangeException("value", value, msg)
      End If

      If IsNothing(newValue) OrElse newValue.IsNull Then Return Nothing

      Try
        ' A datetime database type gets the DateTime itself, and a string type gets the date
        ' rendered with DbFormat.
        If DataTypes.IsTypeCodeDateTime(Me.DbDataSystemType) Then
          Return newValue.Value
        ElseIf DataTypes.IsTypeCodeString(Me.DbDataSystemType) Then
          Return CType(newValue.Value, Date).ToString(Me.DbFormat)
        ElseIf DataTypes.IsTypeCodeNumeric(Me.DbDataSystemType) Then
          ' A numeric database type needs a DbFormat made only of digit fields, such as
          ' "yyyyMMdd", which renders as eight digits that Long.Parse accepts. A format with
          ' separators makes Long.Parse fail, and the Catch below turns that into
          ' ArgumentOutOfRangeException.
          Dim numValue As Long = Long.Parse(CType(newValue.Value, Date).ToString(Me.DbFormat))
          Return System.Convert.ChangeType(numValue, DbDataSystemType)
        Else
          Return Nothing
        End If
      Catch
        ' Any conversion failure throws instead of storing a null value.
        Dim msg As String = GalvaVik.Base.Resources.RU.GetErrMsg_InvalidColumnValue(Me)
        Throw New ArgumentOutOfRangeException("value", value, msg)
      End Try

    End Function

  End Class

  '==============================================================================
  'CurrencyColumn - Represents a simple SQL column
  '==============================================================================
  <Serializable()> _
  Public Class CurrencyColumn : Inherits NumberColumn

    ''' <summary>
    ''' An empty display format; display strings use the standard "C" currency specifier set in the
    ''' constructor.
    ''' </summary>
    Public Const DEFAULT_FORMAT As String = ""

    Public Overrides ReadOnly Property ColumnType() As ColumnTypes
      Get
        Return ColumnTypes.Currency
      End Get
    End Property

    Public Sub New(ByVal columnNumber As Short, _
                   ByVal internalName As String, _
                   ByVal columnName As String, _
                   ByVal tableDef As TableDefinition, _
                   ByVal precisionScale As String, _
                   ByVal constraintString As String)
      MyBase.New(columnNumber, internalName, columnName, tableDef, precisionScale, constraintString)
      DisplayFormat = DEFAULT_FORMAT
      ToDisplayStringFormat = "C"
    End Sub

  End Class

  '==============================================================================
  'CreditCardNumberColumn - Represents a simple SQL column
  '==============================================================================
  <Serializable()> _
  Public Class CreditCardNumberColumn : Inherits StringColumn

    Public Enum CardTypes
      Unknown
      [American_Express]
      [Diners_Club]
      [Carte_Blanche]
      [Discover]
      [EnRoute]
      [JCB]
      [Master_Card]
      [Visa]
    End Enum

    ''' <summary>
    ''' Public format strings a caller may pass to FormatValue. Only the presence of '-' and 'X' is
    ''' read from them, not their layout.
    ''' </summary>
    Public Const DEFAULT_FORMAT As String = "####-####-####-####"
    Public Const DEFAULT_FORMAT_NODASH As String = "################"

    Public Const FORMAT_LAST4 As String = "XXXX-XXXX-XXXX-####"
    Public Const FORMAT_LAST4_NODASH As String = "XXXXXXXXXXXX####"

    ''' <summary>
    ''' Per-length digit groupings. FormatValue turns '#' into the numeric placeholder '0', and
    ''' copies 'X' and '-' through as literal characters.
    ''' </summary>
    Private Const FORMAT_16 As String = "####-####-####-####"
    Private Const FORMAT_15 As String = "####-######-#####"
    Private Const FORMAT_14 As String = "####-######-####"
    Private Const FORMAT_13 As String = "####-#####-####"

    Private Const FORMAT_16_LAST4 As String = "XXXX-XXXX-XXXX-####"
    Private Const FORMAT_15_LAST4 As String = "XXXX-XXXXXX-X####"
    Private Const FORMAT_14_LAST4 As String = "XXXX-XXXXXX-####"
    Private Const FORMAT_13_LAST4 As String = "XXXX-XXXXX-####"

    Public Overrides ReadOnly Property ColumnType() As ColumnTypes
      Get
        Return ColumnTypes.Credit_Card_Number
      End Get
    End Property

    Public Sub New(ByVal columnNumber As Short, _
                   ByVal internalName As String, _
                   ByVal columnName As String, _
                   ByVal tableDef As TableDefinition, _
                   ByVal size As Short, _
                   ByVal constraintString As String, _
                   ByVal operators As StringOperators)
      MyBase.New(columnNumber, internalName, columnName, tableDef, size, constraintString, operators)
      DisplayFormat = DEFAULT_FORMAT
      ToDisplayStringFormat = FORMAT_LAST4
      ' Native values are digit strings, so leading zeros in a card number are kept.
      ColumnValueType = TypeCode.Int64
    End Sub

    ''' <summary>
    ''' A non-empty display format must not mask digits with 'X' and must contain '-' or '#'. An
    ''' empty format is accepted.
    ''' </summary>
    Public Overrides Function IsValidDisplayFormat(ByVal format As String) As Boolean
      If Len(format) > 0 Then
        If format.IndexOf("X"c) >= 0 Then Return False
        If format.IndexOfAny("-#".ToCharArray()) < 0 Then Return False
      End If
      Return True
    End Function

    ''' <summary>
    ''' A non-empty display-string format must contain at least one of 'X', '-' or '#'.
    ''' </summary>
    Public Overrides Function IsValidToDisplayStringFormat(ByVal format As String) As Boolean
      If Len(format) > 0 AndAlso format.IndexOfAny("X-#".ToCharArray()) < 0 Then Return False
      Return True
    End Function

    Public Overrides Function ConvertToNativeFormat(ByVal value As ColumnValue) As ColumnValue
      ' Unlike DateColumn, a missing or empty input becomes a null ColumnValue here rather than
      ' Nothing.
      If IsNothing(value) OrElse value.IsEmptyString Then Return New ColumnValue(Nothing)
      If value.IsNull OrElse Me.IsColumnValueNativeFormat(value) Then
        Return value
      Else
        Try
          Dim s As String = value.ToString
          If Not IsNothing(s) Then
            ' Every non-digit is stripped, so "1234 5678-9012 3456" becomes sixteen digits. Only
            ' lengths 13 to 16 convert; any other length returns Nothing.
            s = StringUtils.RemoveInvalidCharsFromString("0123456789".ToCharArray(), s)
          End If
          Select Case Len(s)
            Case 13, 14, 15, 16 : Return New ColumnValue(s)
          End Select
        Catch
        End Try
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' Native means the base check passes and the value is null, or a string of 13 to 16 characters
    ''' that are all digits.
    ''' </summary>
    Public Overrides Function IsColumnValueNativeFormat(ByVal value As ColumnValue) As Boolean
      If Not MyBase.IsColumnValueNativeFormat(value) Then Return False
      If value.IsNull Then Return True
      Dim s As String = value.ToString
      Select Case Len(s)
        Case 13, 14, 15, 16
        Case Else : Return False
      End Select
      Dim NativeS As String = StringUtils.RemoveInvalidCharsFromString("0123456789".ToCharArray(), s)
      If s <> NativeS Then Return False
      Return True
    End Function

    ''' <summary>
    ''' Beyond the length check in ConvertToNativeFormat, a non-null value must also pass the base
    ''' validation and IsValidCardNumber's prefix, length and checksum rules.
    ''' </summary>
    Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean
      Dim newValue As ColumnValue = ConvertToNativeFormat(value)
      If IsNothing(newValue) Then Return False
      If Not MyBase.IsValidValue(newValue) Then Return False
      If newValue.IsNull Then Return True
      Dim s As String = newValue.ToString
      If Not IsValidCardNumber(s) Then Return False
      Return True
    End Function

    ''' <summary>
    ''' The format argument is ignored here. Text that converts becomes digits, text that cannot
    ''' convert returns Nothing, and an exception during conversion gives a null ColumnValue.
    ''' </summary>
    Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue
      Try
        Return ConvertToNativeFormat(New ColumnValue(s))
      Catch
        Return New ColumnValue(Nothing)
      End Try
    End Function

    ''' <summary>
    ''' With no format, output is dashed and masked. Otherwise dashes appear only if the format
    ''' contains '-', and masking applies only if it contains 'X'.
    ''' </summary>
    Public Overrides Function FormatValue(ByVal value As ColumnValue, ByVal format As String) As String
      Dim hasDashes As Boolean = True
      Dim showLastFourDigitsOnly As Boolean = True
      If Not IsNothing(format) Then
        hasDashes = format.IndexOf("-"c) >= 0
        showLastFourDigitsOnly = format.IndexOf("X"c) >= 0
      End If
      Return FormatValue(value, hasDashes, showLastFourDigitsOnly)
    End Function

    ''' <summary>
    ''' A masked value formats only the last four digits as a number. For example, a 16-digit value
    ''' ending "0042" gives "XXXX-XXXX-XXXX-0042", because the four '0' placeholders pad 42 back to
    ''' four digits. Unmasked output formats the whole digit string as one Long, and the
    ''' placeholders preserve any leading zeros.
    ''' </summary>
    Protected Function FormatValue(ByVal value As ColumnValue, ByVal bIncludeDashes As Boolean, ByVal bShowLastFourDigitsOnly As Boolean) As String
      Dim newValue As ColumnValue = ConvertToNativeFormat(value)
      If IsNothing(newValue) OrElse newValue.IsNull Then Return Nothing
      Dim numValue As Long
      Dim s As String = newValue.ToString
      Dim digitCount As Integer = s.Length
      Dim format As String
      If Not bShowLastFourDigitsOnly Then
        Select Case digitCount
          Case 16 : format = FORMAT_16
          Case 15 : format = FORMAT_15
          Case 14 : format = FORMAT_14
          Case 13 : format = FORMAT_13
          Case Else : format = Nothing
        End Select
      Else
        Select Case digitCount
          Case 16 : format = FORMAT_16_LAST4
          Case 15 : format = FORMAT_15_LAST4
          Case 14 : format = FORMAT_14_LAST4
          Case 13 : format = FORMAT_13_LAST4
          Case Else : format = Nothing
        End Select
      End If
      If Not bIncludeDashes Then format = format.Replace("-", "")
      format = format.Replace("#", "0")
      If bShowLastFourDigitsOnly Then
        ' Right(s, 4) is used because the masked pattern has exactly four digit placeholders.
        numValue = CType(Right(s, 4), Long)
      Else
        numValue = CType(s, Long)
      End If
      Return numValue.ToString(format)
    End Function

    ''' <summary>
    ''' Null input falls back to DefaultValue, and an invalid value throws. After that, a numeric
    ''' database type gets the digits converted with ChangeType. A string type gets the full
    ''' unmasked number, with dashes only if DbFormat contains '-'. Other types, and any conversion
    ''' exception, return Nothing.
    ''' </summary>
    Public Overrides Function ToDatabaseValue(ByVal value As ColumnValue) As Object
      If IsNothing(value) OrElse value.IsNull Then
        value = New ColumnValue(DefaultValue)
      End If

      Dim newValue As ColumnValue = ConvertToNativeFormat(value)

      If Not IsValidValue(newValue) Then
        Dim msg As String = GalvaVik.Base.Resources.RU.GetErrMsg_InvalidColumnValue(Me)
        Throw New ArgumentOutOfRangeException("value", value, msg)
      End If

      If IsNothing(newValue) OrElse newValue.IsNull Then Return Nothing

      Try
        If DataTypes.IsTypeCodeNumeric(Me.DbDataSystemType) Then
          Return System.Convert.ChangeType(newValue.Value, Me.DbDataSystemType)
        ElseIf DataTypes.IsTypeCodeString(Me.DbDataSystemType) Then
          Dim includeDashes As Boolean = False
          If Not IsNothing(Me.DbFormat) Then includeDashes = Me.DbFormat.IndexOf("-"c) >= 0
          Return FormatValue(newValue, includeDashes, False)
        End If
      Catch
      End Try
      Return Nothing
    End Function


    ''' <summary>
    ''' Non-digits are stripped first. The prefix decides the allowed lengths, and a prefix with no
    ''' known type passes if it has 19 digits or fewer. Every type except the one matched by 4-digit
    ''' prefixes 2014 or 2149 must then pass the checksum.
    ''' </summary>
    Public Shared Function IsValidCardNumber(ByVal cardNumber As String) As Boolean
      If IsNothing(cardNumber) Then Return False
      cardNumber = StringUtils.RemoveInvalidCharsFromString("0123456789".ToCharArray(), cardNumber)
      ' The length check runs before ParseCardNumberPrefix, which throws on fewer than four
      ' digits.
      If cardNumber.Length < 4 Then Return False 'must have atleast a 4 digit Issuer ID
      Dim cardType As CardTypes = ParseCardNumberPrefix(cardNumber)
      ' MOD 10 check for all cards except enRoute, which doesn't return mod 10 zero
      Select Case cardType
        Case CardTypes.Visa : If Not (cardNumber.Length = 16 OrElse cardNumber.Length = 13) Then Return False
        Case CardTypes.Master_Card, CardTypes.Discover : If Not cardNumber.Length = 16 Then Return False
        Case CardTypes.American_Express, CardTypes.EnRoute : If Not cardNumber.Length = 15 Then Return False
        Case CardTypes.Diners_Club, CardTypes.Carte_Blanche : If Not cardNumber.Length = 14 Then Return False
        Case CardTypes.JCB
          ' For this type the allowed length depends on the first digit: a leading 3 needs 16
          ' digits, and any other first digit needs 15.
          If CInt(Left(cardNumber, 1)) = 3 AndAlso Not cardNumber.Length = 16 Then Return False
          If CInt(Left(cardNumber, 1)) <> 3 AndAlso Not cardNumber.Length = 15 Then Return False
          ' case cardTypes.Unknown is valid under the Luhn formula, so we allow it
        Case CardTypes.Unknown : If cardNumber.Length > 19 Then Return False
      End Select
      ' Run modulus-10 checksum for selected cards
      Select Case cardType
        Case CardTypes.EnRoute ' No checksum for enroute cards
        Case Else : If GetCardChecksum(cardNumber) <> 0 Then Return False
      End Select
      Return True
    End Function

    ''' <summary>
    ''' Invalid numbers throw ArgumentOutOfRangeException, so callers should check IsValidCardNumber
    ''' first if they need a result without an exception.
    ''' </summary>
    Public Shared Function GetCardType(ByVal cardNumber As String) As CardTypes
      If Not IsValidCardNumber(cardNumber) Then Throw New ArgumentOutOfRangeException("cardNumber", cardNumber, Nothing)
      cardNumber = StringUtils.RemoveInvalidCharsFromString("0123456789".ToCharArray(), cardNumber)
      Return ParseCardNumberPrefix(cardNumber)
    End Function

    ''' <summary>
    ''' The order of the checks matters. Two-digit prefixes are tested first, then 4-digit prefixes,
    ''' then 3-digit, then 1-digit. For example, "3012..." misses 30 and 3012, then matches 301. Any
    ''' other number starting with 3 that misses every earlier check falls to the 1-digit case.
    ''' </summary>
    Private Shared Function ParseCardNumberPrefix(ByVal cardNumber As String) As CardTypes
      Dim cardNum As String = cardNumber
      cardNumber = StringUtils.RemoveInvalidCharsFromString("0123456789".ToCharArray(), cardNumber)
      If cardNumber.Length < 4 Then Throw New ArgumentOutOfRangeException("cardNumber", cardNum, Nothing)
      ' 2 digit prefixes
      Select Case CType(Left(cardNumber, 2), Integer)
        Case 51, 52, 53, 54, 55 : Return CardTypes.Master_Card
        Case 34, 37 : Return CardTypes.American_Express
        Case 36 : Return CardTypes.Diners_Club
        Case 38 : Return CardTypes.Carte_Blanche
        Case Else
          Dim digits4 As Integer = CType(Left(cardNumber, 4), Integer)
          If digits4 = 6011 Then Return CardTypes.Discover
          If digits4 = 2014 OrElse digits4 = 2149 Then Return CardTypes.EnRoute
          If digits4 = 2131 OrElse digits4 = 1800 Then Return CardTypes.JCB
      End Select
      ' 3 digit prefixes
      Select Case CType(Left(cardNumber, 3), Integer)
        Case 300, 301, 302, 303, 304, 305 : Return CardTypes.Diners_Club
      End Select
      ' 1 digit prefixes
      Select Case CType(Left(cardNumber, 1), Integer)
        Case 4 : Return CardTypes.Visa
        Case 3 : Return CardTypes.JCB
        Case Else : Return CardTypes.Unknown
      End Select
    End Function

    ' This algorithm uses the Luhn formula for credit-card validation.
    ' It's used by most credit card verification systems.
    Private Shared Function GetCardChecksum(ByVal cardNumber As String) As Short
      Dim digit As Short
      Dim cardNumArray As Char() = cardNumber.ToCharArray()

      ' Starting with length - 2, right to left, double every other digit.
      '  If the double is > 9, add together its two digits.

      Dim i As Integer
      Dim checkSum As Integer
      ' Worked example for "79927398713" (11 digits). Doubling positions 9, 7, 5, 3 and 1 (digits
      ' 1, 8, 3, 2, 9) gives 2, 16→7, 6, 4, 18→9, which sums to 28. The remaining digits sum to
      ' 42. The total is 70, and 70 Mod 10 = 0, so the number is valid.
      For i = cardNumArray.Length - 2 To 0 Step -2
        digit = CShort(CStr(cardNumArray(i)))
        digit = CShort(digit * 2)
        If digit > 9 Then
          ' A doubled digit is at most 18, so 1 + digit Mod 10 equals the sum of its two decimal
          ' digits.
          checkSum += 1 + (digit Mod 10)
        Else
          checkSum += digit
        End If
      Next

      ' Take the running total. Add in first last digit and every other
      ' digit to the left of that.
      For i = cardNumArray.Length - 1 To 0 Step -2
        digit = CShort(CStr(cardNumArray(i)))
        checkSum += digit
      Next

      ' Result: checkSum Mod 10 = 0 if this is a valid credit card
      Return CShort(checkSum Mod 10)
    End Function

    ''' <summary>
    ''' Computes the same modulus-10 result by walking the digits from the right and alternating the
    ''' multiplier between 1 and 2.
    ''' </summary>
    Private Shared Function GetCardChecksum2(ByVal cardNumber As String) As Short
      ' new version of above, for testing
      Dim sum As Integer = 0
      Dim mulval As Integer = 1
      Dim len_cardnumber As Integer = cardNumber.Length
      Dim i As Integer = 0
      Dim tproduct As Integer
      Dim digit As String

      For i = 0 To cardNumber.Length - 1
        digit = cardNumber.Substring(len_cardnumber - i - 1, 1)
        tproduct = Convert.ToInt32(digit) * mulval
        If (tproduct >= 10) Then
          sum += (tproduct Mod 10) + 1
        Else
          sum += tproduct
        End If

        ' Toggles mulval between 1 and 2, so every second digit from the right is doubled.
        If (mulval = 1) Then mulval += 1 Else mulval -= 1
      Next
      Return CShort(sum Mod 10)
    End Function

  End Class

  '==============================================================================
  'CreditCardDateColumn - Represents a simple SQL column
  '==============================================================================
  <Serializable()> _
  Public Class CreditCardDateColumn : Inherits DateColumn

    ''' <summary>
    ''' Display uses the standard short-date "d" specifier instead of the full timestamp that
    ''' DateColumn uses. Parsing still tries DbFormat first and then this display format.
    ''' </summary>
    Public Const DEFAULT_FORMAT As String = "d"

    Public Overrides ReadOnly Property ColumnType() As ColumnTypes
      Get
        Return ColumnTypes.Credit_Card_Date
      End Get
    End Property

    Public Sub New(ByVal columnNumber As Short, _
                   ByVal internalName As String, _
                   ByVal columnName As String, _
                   ByVal tableDef As TableDefinition)
      MyBase.New(columnNumber, internalName, columnName, tableDef)
      DisplayFormat = DEFAULT_FORMAT
      ' Display strings show only the two-digit month and four-digit year.
      ToDisplayStringFormat = "MM/yyyy"
    End Sub

  End Class

End Namespace
