Imports System
Imports System.Text.RegularExpressions
Imports GalvaVik.Base.Utils
Imports GalvaVik.Base.Exceptions
Imports GalvaVik.Base.Resources
Imports GalvaVik.Base.Data.SqlProvider

Namespace GalvaVik.Base.Data

	''' <summary>
  ''' There are some business logic in the support of this and associated 
  ''' classes for application to establish formatting and modify logic that 
  ''' matches expectations for handling that type of data. 
  ''' </summary>
	''' <remarks> 
  ''' This file defines several special classes that process data input and 
  ''' output for a column based upon the actual field type. 
  ''' </remarks>
	<Serializable()> _
	Public Class UsaZipCodeColumn
		Inherits StringColumn

		Public Sub New(ByVal columnNumber As Short, _
                   ByVal internalName As String, _
                   ByVal columnName As String, _
                   ByVal tableDef As TableDefinition, _
                   ByVal size As Short, _
                   ByVal constraintString As String, _
                   ByVal operators As StringOperators)

			MyBase.New(columnNumber, _
                internalName, _
                columnName, _
                tableDef, _
                size, _
                constraintString, _
                operators)

		End Sub


		''' <summary>
		''' Get the column type.
		''' </summary>
		''' <value> One of the <see cref="Base.Data.BaseColumn.ColumnTypes">
		''' ColumnTypes</see> values.</value>
		''' <seealso cref="BaseColumn.ColumnType"></seealso>
		Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
			Get
				Return Base.Data.BaseColumn.ColumnTypes.USA_Zip_Code
			End Get
		End Property

		Public Overrides Function ConvertToNativeFormat(ByVal value As ColumnValue) As ColumnValue

			' Nothing or an empty string becomes a null value rather than Nothing, so blank input
			' counts as valid and is stored as null.
			If IsNothing(value) OrElse value.IsEmptyString Then Return New ColumnValue(Nothing)
			If value.IsNull OrElse IsColumnValueNativeFormat(value) Then Return value

			Try
				Dim valueString As String = value.ToString

				If Not IsNothing(valueString) Then
					' Everything except digits is removed, so "12345-6789" becomes "123456789".
					' The length is checked later in IsValidValue.
					valueString = StringUtils.RemoveInvalidCharsFromString("0123456789".ToCharArray, valueString)
				End If

				Return New ColumnValue(valueString)
			Catch
				' Returning Nothing on failure makes IsValidValue report the value as invalid.
				Return Nothing
			End Try
		End Function

		Public Overrides Function IsColumnValueNativeFormat(ByVal value As ColumnValue) As Boolean

			If Not MyBase.IsColumnValueNativeFormat(value) Then Return False
			If value.IsNull Then Return True

			Dim sVal As String = value.ToString
			Dim nLen As Integer = Len(sVal)

			' Different amount of chars for valid value
			Select Case nLen
				' Only five or nine characters count as native. Any other length is reconverted by
				' stripping non-digits.
				Case 5, 9
				Case Else
					Return False
			End Select

			Dim sClean As String = StringUtils.RemoveInvalidCharsFromString("0123456789".ToCharArray, sVal)
			If sVal <> sClean Then
				Return False
			End If

      Return True
    End Function

		Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean

			Dim cv As ColumnValue = Me.ConvertToNativeFormat(value)
			If IsNothing(cv) Then Return False
			If Not MyBase.IsValidValue(cv) Then Return False
			If cv.IsNull Then Return True

			' The reason 5 or 9 digit requirement is added in
			' isValidValue instead of convertToNativeFormat: This
			' allows us adding the dash in formatValue into clean
			' number for database.
			Dim sZip As String = cv.ToString
			If Not IsValidZipValue(sZip) Then Return False

			Return True
		End Function

		Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue
			Try
				Dim cv As New ColumnValue(s)
				Dim str As ColumnValue = Me.ConvertToNativeFormat(cv)
				Return str
			Catch
				Return New ColumnValue(Nothing)
			End Try
		End Function

		Public Overrides Function FormatValue(ByVal value As ColumnValue, ByVal format As String) As String

			If IsNothing(value) OrElse value.IsNull OrElse value.ToString = "" Then
				' An empty value falls back to the column default before formatting.
				value = New ColumnValue(Me.DefaultValue)
			End If

			Dim nativeFormatValue As ColumnValue = Me.ConvertToNativeFormat(value)
			If Not IsNothing(nativeFormatValue) AndAlso Not nativeFormatValue.IsNull Then

				Dim sVal As String = nativeFormatValue.ToString
				' A nine-digit value is shown with a dash, so "123456789" becomes "12345-6789". A
				' five-digit value is unchanged.
				If Len(sVal) = 9 Then
					sVal = sVal.Substring(0, 5) & "-" & sVal.Substring(5)
				End If

				Return sVal
			Else
				Return Nothing
			End If
		End Function

		''' <summary>
		''' Conversion of value into what the database expects for this column.
		''' </summary>
		Public Overrides Function ToDatabaseValue(ByVal value As ColumnValue) As Object

			' If you insert a Nothing into any field, we will replace it with the
			' default value. If that happens to be nothing, it means your 
			' value will be nothing if it gets in the database.
			If IsNothing(value) OrElse value.IsNull() Then
				value = New ColumnValue(Me.DefaultValue)
			End If

			Dim cv As ColumnValue = Me.ConvertToNativeFormat(value)
			If Not Me.IsValidValue(cv) Then
				Dim msg As String = RU.GetErrMsg_InvalidColumnValue(Me)
				' This is raised only when the value is still invalid after the default has been
				' substituted.
				Throw New ArgumentOutOfRangeException("value", value, msg)
			End If

			If IsNothing(cv) OrElse cv.IsNull Then
				Return Nothing
			End If

			Try
				' A numeric database column receives the digits as a number, so "02134" is stored
				' as 2134.
				If DataTypes.IsTypeCodeNumeric(Me.DbDataSystemType) Then

					Return Convert.ChangeType(cv.Value, Me.DbDataSystemType)

				ElseIf DataTypes.IsTypeCodeString(Me.DbDataSystemType) Then

					' A string database column receives the digits, as checked, without the dash.
					Return cv.ToString()

				Else

					Return Nothing

				End If

			Catch
				' A conversion failure stores Nothing instead of raising an error.
				Return Nothing
			End Try
		End Function

		' 5 digit or 9 digit.
		Const REGEX_NINE_DIGIT As String = "^(\d{5}(\d{4})?)$"

		Private Shared Function IsValidZipValue(ByVal usaZipCode As String) As Boolean

			' Allow 0 length and nothing.
			If Len(usaZipCode) <= 0 Then Return True

			Return Regex.IsMatch(usaZipCode, REGEX_NINE_DIGIT, RegexOptions.Singleline)
		End Function

	End Class

  ''' <summary>
  ''' There are some business logic in the support of this and associated 
  ''' classes for application to establish formatting and modify logic that 
  ''' matches expectations for handling that type of data. 
  ''' </summary>
  ''' <remarks> 
  ''' This file defines several special classes that process data input and 
  ''' output for a column based upon the actual field type. 
  ''' </remarks>
  <Serializable()> _
  Public Class UsaStateColumn
    Inherits StringColumn

    Public Const DEFAULT_FORMAT = "" ' State abbreviation
    Public Const STATE_FORMAT_SHORT = "s" ' Abbreviation
    Public Const STATE_FORMAT_LONG = "S" ' Full Name

    Private Shared ReadOnly Property LongFormatColumnSizeBoundary() As Integer
      Get
        ' "mississippi" has 11 characters, so any column narrower than 11 is treated as too small
        ' to store a full state name in the database.
        Return "mississippi".Length
      End Get
    End Property

    Private _OriginalSize As Integer = -1
    Private Shared ReadOnly usaStatesObj As New UsaStates

    Public Sub New(ByVal columnNumber As Short, _
                   ByVal internalName As String, _
                   ByVal columnName As String, _
                   ByVal tableDef As TableDefinition, _
                   ByVal size As Short, _
                   ByVal constraintString As String, _
                   ByVal operators As StringOperators)

      MyBase.New(columnNumber, _
                 internalName, _
                 columnName, _
                 tableDef, _
                 size, _
                 constraintString, _
                 operators)

      Me.DisplayFormat = STATE_FORMAT_LONG
      ' A column narrower than 11 characters stores the abbreviation. Its real width is kept in
      ' OriginalSize, and the working size is raised to 50 so that full names entered or displayed
      ' still pass the base length checks. For example, a size-2 column keeps OriginalSize 2 but
      ' works with size 50.
      If size < LongFormatColumnSizeBoundary Then
        Me.DbFormat = STATE_FORMAT_SHORT
        ' 2 characters in Database
        Me.OriginalSize = Me.GetSize()
        ' set it to be able to accommodate the full name
        SetSize(50)
      Else
        Me.DbFormat = STATE_FORMAT_LONG
      End If
    End Sub

    Private Property OriginalSize() As Integer
      Get
        ' If no width was ever recorded (values below 1 are stored as -1), this falls back to the
        ' current size. That is the constructor size for columns of 11 or more.
        If _OriginalSize < 1 Then Return GetSize()
        Return _OriginalSize
      End Get
      Set(ByVal Value As Integer)
        If (Value < 1) Then Value = -1
        _OriginalSize = Value
      End Set
    End Property

    ''' <summary>
    ''' Get the column type.
    ''' </summary>
    ''' <value> One of the <see cref="Base.Data.BaseColumn.ColumnTypes">
    ''' ColumnTypes</see> values.</value>
    ''' <seealso cref="BaseColumn.ColumnType"></seealso>
    Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
      Get
        Return Base.Data.BaseColumn.ColumnTypes.USA_State
      End Get
    End Property
    Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean

      Dim cv As ColumnValue = Me.ConvertToNativeFormat(value)
      If IsNothing(cv) Then Return False
      If Not MyBase.IsValidValue(cv) Then Return False
      If cv.IsNull Then Return True


      Dim statestring As String = cv.ToString
      Dim states() As String

      ' The lookup is repeated here because ConvertToNativeFormat accepts any two-character string
      ' as already native.
      states = usaStatesObj.GetStateList(StringUtils.InvariantUCase(Trim(statestring)), _
                      UsaStates.usstate_search_type.abbreviation, UsaStates.usstate_return_type.abbreviation)

      If IsNothing(states) OrElse states.Length <> 1 Then
        Return False
      End If

      Return True

    End Function

    Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue

      If IsNothing(s) Then Return New ColumnValue(Nothing)

      s = StringUtils.InvariantUCase(Trim(s))

      Dim st As String
      Dim states() As String = Nothing

      If s.Length = 0 Then Return New ColumnValue(Nothing)

      If s.Length = 2 Then
        ' Short form. Check for abbreviation.
        states = usaStatesObj.GetStateList(s, UsaStates.usstate_search_type.abbreviation, UsaStates.usstate_return_type.abbreviation)
        If Not IsNothing(states) AndAlso states.Length = 1 Then
          st = CStr(states(0))
        End If
      Else
        ' Long form. Check for full name.
        states = usaStatesObj.GetStateList(s, UsaStates.usstate_search_type.full_name, UsaStates.usstate_return_type.abbreviation)
        If Not IsNothing(states) AndAlso states.Length = 1 Then
          st = CStr(states(0))
        End If
      End If

      If Not IsNothing(st) Then
        Return Me.ConvertToNativeFormat(New ColumnValue(st))
      Else
        ' Unmatched input goes to the base parser as the trimmed upper-case string, and later
        ' validation rejects it.
        Return MyBase.ParseValue(s, format)
      End If

    End Function

    Public Overrides Function FormatValue(ByVal value As ColumnValue, ByVal format As String) As String

      If IsNothing(format) Then format = Me.DisplayFormat

      If IsNothing(value) OrElse value.IsNull OrElse value.ToString = "" Then
        value = New ColumnValue(Me.DefaultValue)
      End If

      Dim nativeFormatValue As ColumnValue = Me.ConvertToNativeFormat(value)

      If IsNothing(nativeFormatValue) OrElse nativeFormatValue.IsNull Then
        Return MyBase.FormatValue(nativeFormatValue, format)
      End If

      Dim s As String
      Dim states() As String = Nothing

      s = StringUtils.InvariantUCase(Trim(nativeFormatValue.ToString))

      ' Only "s" (abbreviation) and "S" (full name) are looked up. Any other format, including the
      ' empty default, leaves states as Nothing and falls back to the base formatting.
      Select Case format
        Case STATE_FORMAT_SHORT
          states = usaStatesObj.GetStateList(s, UsaStates.usstate_search_type.abbreviation, UsaStates.usstate_return_type.abbreviation)
        Case STATE_FORMAT_LONG
          states = usaStatesObj.GetStateList(s, UsaStates.usstate_search_type.abbreviation, UsaStates.usstate_return_type.full_name)
      End Select

      If Not IsNothing(states) AndAlso states.Length = 1 Then
        Return Me.PerformStringOperations(CStr(states(0)))
      Else
        Return MyBase.FormatValue(nativeFormatValue, format)
      End If

    End Function

    ''' <summary>
    ''' Conversion of value into what the database expects for this column.
    ''' </summary>
    Public Overrides Function ToDatabaseValue(ByVal value As ColumnValue) As Object
      ' If you insert a Nothing into any field, we will replace it with the
      ' default value. If that happens to be nothing, it means your 
      ' value will be nothing if it gets in the database.
      If IsNothing(value) OrElse value.IsNull() Then
        value = New ColumnValue(Me.DefaultValue)
      End If

      Dim cv As ColumnValue = Me.ConvertToNativeFormat(value)
      If Not Me.IsValidValue(cv) Then
        Dim msg As String = RU.GetErrMsg_InvalidColumnValue(Me)
        Throw New ArgumentOutOfRangeException("value", value, msg)
      End If

      If IsNothing(cv) OrElse cv.IsNull Then
        Return Nothing
      End If
      ' The stored text is either the abbreviation or the full name, depending on the DbFormat
      ' chosen in the constructor.
      Return Me.FormatValue(cv, Me.DbFormat)
    End Function
    Public Overrides Function ParseDatabaseValue(ByVal value As Object) As ColumnValue
      Dim databaseString As ColumnValue = MyBase.ParseDatabaseValue(value)
      If Not IsNothing(databaseString) Then
        ' Full names read from the database are turned back into abbreviations by parsing.
        Return Me.ParseValue(databaseString.ToString)
      End If
      Return Nothing
    End Function

    Public Overrides Function ConvertToNativeFormat(ByVal value As ColumnValue) As ColumnValue
      Dim cv As ColumnValue = MyBase.ConvertToNativeFormat(value)
      If IsNothing(cv) Then Return Nothing
      ' Any two-character value passes through here without a lookup, so "ZZ" is returned
      ' unchanged. IsValidValue does the list lookup that rejects it.
      If IsColumnValueNativeFormat(cv) Then Return cv


      Dim s As String = cv.ToString

      If Trim(s).Length < 1 Then
        cv = New ColumnValue(Nothing)
      Else

        Dim search_type As UsaStates.usstate_search_type
        ' Trimmed input of one or two characters is searched as an abbreviation, and three or more
        ' as a full name. ParseValue instead uses an exact length of 2 for abbreviations.
        If Len(Trim(s)) < 3 Then
          search_type = UsaStates.usstate_search_type.abbreviation
        Else
          search_type = UsaStates.usstate_search_type.full_name
        End If

        Dim states() As String = usaStatesObj.GetStateList(StringUtils.InvariantUCase(Trim(s)), _
                        search_type, UsaStates.usstate_return_type.abbreviation)

        ' Zero matches or more than one match make the result Nothing, which IsValidValue reports
        ' as invalid. Blank input instead becomes a null value, which is valid.
        If IsNothing(states) OrElse states.Length <> 1 Then
          cv = Nothing
        Else
          Dim statestring As String = CStr(states(0))
          statestring = StringUtils.InvariantUCase(Trim(statestring))
          cv = New ColumnValue(CType(statestring, String))
        End If
      End If

      ' The result must be exactly two characters, or the conversion fails with Nothing.
      If Not IsNothing(cv) Then
        If Not IsColumnValueNativeFormat(cv) Then
          Return Nothing
        End If
        Return cv
      Else
        Return Nothing
      End If
    End Function
    Public Overrides Function IsColumnValueNativeFormat(ByVal value As ColumnValue) As Boolean

      ' First run the base check
      If Not MyBase.IsColumnValueNativeFormat(value) Then Return False

      If value.IsNull Then Return True

      Dim s As String = value.ToString
      If Len(s) <> 2 Then Return False

      Return True
    End Function
    Public Overrides Function IsValidDbFormat(ByVal format As String) As Boolean

      Select Case format
        Case STATE_FORMAT_LONG
          ' The check uses the width recorded before widening. A size-2 column therefore still
          ' refuses the full-name format, even though GetSize now reports 50.
          If Me.OriginalSize < LongFormatColumnSizeBoundary Then Return False
      End Select

      Return MyBase.IsValidDbFormat(format)
    End Function
  End Class

	''' <summary>
	''' This allows the system to properly treat USA phone numbers in table
	''' structures, including format for data input and display.
	''' </summary>
	<Serializable()> _
	Public Class UsaPhoneNumberColumn
		Inherits StringColumn

		' A divider and any amount of spaces and dots...
    Private ReadOnly DIVIDER_STR As String = "[\.\ \-]*"
    Public Sub New(ByVal columnNumber As Short, _
                   ByVal internalName As String, _
                   ByVal columnName As String, _
                   ByVal tableDef As TableDefinition, _
                   ByVal size As Short, _
                   ByVal constraintString As String, _
                   ByVal operators As StringOperators)

      MyBase.New(columnNumber, _
                 internalName, _
                 columnName, _
                 tableDef, _
                 size, _
                 constraintString, _
                 operators)
    End Sub


		''' <summary>
		''' Get the column type.
		''' </summary>
		''' <value> One of the <see cref="Base.Data.BaseColumn.ColumnTypes">
		''' ColumnTypes</see> values.</value>
		''' <seealso cref="BaseColumn.ColumnType"></seealso>
		Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
			Get
				Return Base.Data.BaseColumn.ColumnTypes.USA_Phone_Number
			End Get
		End Property

    Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean

      Dim cv As ColumnValue = MyBase.ConvertToNativeFormat(value)
      If IsNothing(cv) Then Return False
      If Not MyBase.IsValidValue(cv) Then Return False
      If cv.IsNull Then Return True


      ' This field is not very permissive with regard to
      ' values that a user enters.
      ' Standard USA phone numbers, area code is optional.
      Dim pattern As String = "" _
                            & "^" _
                            & "(\([2-9][0-9]{2}\) )?" _
                            & "[a-z2-9][a-z0-9]{2}-[a-z0-9]{4}" _
                            & ""
      Dim value_string As String = cv.ToString
      Dim phoneRegex As Regex = New Regex(pattern, RegexOptions.IgnoreCase)
      Dim valueMatch As Match = phoneRegex.Match(value_string)
      If Not valueMatch.Success Then
        Return False
      End If

      Return True
    End Function

		Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue
			Dim myValue As String = ""
			If s Is Nothing Then
				Return MyBase.ParseValue(s, format)
			End If
			' Phone number has following parts:
			' Area code (include parenthesis)
			' Number exchange
			' Rest of number
			' Extentsion (other than the 1 or +1 at the front)
			Dim match As Match
      Dim myMatch As String
      Dim phoneRegex As Regex
			' Group 1 is an optional three-digit area code after an optional 1 or +1 and an
			' optional parenthesis. Group 2 is seven characters, and group 3 is whatever follows.
			' Spaces, dots and dashes may appear between characters. For example, "1-212.555.1234
			' x5" yields "212", "5551234" and "x5", which become "(212) 555-1234 x5".
			phoneRegex = New Regex( _
		   "^" _
				 & "(?:((\+1)|(1))?" _
				 & DIVIDER_STR & "[\(]?" & DIVIDER_STR & ")" _
				 & "(?<1>[2-9]" & DIVIDER_STR & "([0-9]" & DIVIDER_STR & "){2})?" _
				 & "(?:[\)]?" & DIVIDER_STR & ")" _
				 & "(?<2>[a-zA-Z-2-9]" & DIVIDER_STR & "([a-z-A-Z-0-9]" & DIVIDER_STR & "){6})" _
				 & "(?<3>.*)")
			match = phoneRegex.Match(s.Trim)
			If match.Success Then
        myMatch = CleanUpStr(match.Groups(1).ToString)
				If Not myMatch Is Nothing AndAlso _
				 myMatch.Length > 0 Then
					myValue &= "(" & myMatch & ") "
				End If
				myMatch = CleanUpStr(match.Groups(2).ToString)
				If Not myMatch Is Nothing AndAlso _
				 myMatch.Length > 0 Then
					' Number, needs a dash after the first 3 characters:
					myValue &= myMatch.Insert(3, "-")
				End If
				myMatch = CleanUpStr(match.Groups(3).ToString)
				If Not myMatch Is Nothing AndAlso _
				 myMatch.Length > 0 Then
					' Extension number
					myValue &= " " & myMatch
				End If
        ' When the column value is not a string, only digits are kept. For example, "(212)
        ' 555-1234" becomes "2125551234".
        If ColumnValueType <> TypeCode.String Then
          myValue = StringUtils.RemoveInvalidCharsFromString("1234567890".ToCharArray, myValue)
        End If
				Return MyBase.ParseValue(myValue, format)
			Else
				' Input that does not match is passed on unchanged, so validation decides whether
				' it is accepted.
				Return MyBase.ParseValue(s, format)
			End If

		End Function

		''' <summary>
		''' Dots, dashes, spaces and parentheses are removed, so the matched groups keep only their
		''' digits or letters.
		''' </summary>
		Private Function CleanUpStr(ByVal parsedStr As String) As String
			' Check if string is blank
			If parsedStr Is Nothing AndAlso _
			 parsedStr.Trim.Length = 0 Then
				Return Nothing
			End If
			Dim mySb As System.Text.StringBuilder
			mySb = New System.Text.StringBuilder(parsedStr)
			mySb.Replace(".", "")
			mySb.Replace("-", "")
			mySb.Replace(" ", "")
			mySb.Replace("(", "")
			mySb.Replace(")", "")
			Return mySb.ToString
		End Function

  End Class

  ''' <summary>
  ''' This allows the system to properly treat web addresses in table
  ''' structures, including format for data input and display.
  ''' </summary>
  <Serializable()> _
  Public Class UrlColumn
    Inherits StringColumn

    Public Sub New(ByVal columnNumber As Short, _
                   ByVal internalName As String, _
                   ByVal columnName As String, _
                   ByVal tableDef As TableDefinition, _
                   ByVal size As Short, _
                   ByVal constraintString As String, _
                   ByVal operators As StringOperators)

      MyBase.New(columnNumber, _
                 internalName, _
                 columnName, _
                 tableDef, _
                 size, _
                 constraintString, _
                 operators)
    End Sub


    ''' <summary>
    ''' Get the column type.
    ''' </summary>
    ''' <value> One of the <see cref="Base.Data.BaseColumn.ColumnTypes">
    ''' ColumnTypes</see> values.</value>
    ''' <seealso cref="BaseColumn.ColumnType"></seealso>
    Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
      Get
        Return Base.Data.BaseColumn.ColumnTypes.Web_Url
      End Get
    End Property

    Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean

      Dim cv As ColumnValue = Me.ConvertToNativeFormat(value)
      If IsNothing(cv) Then Return False
      If Not MyBase.IsValidValue(cv) Then Return False
      If cv.IsNull Then Return True

      Dim value_string As String = cv.ToString
      ' Validation is delegated to the URL validator, with every protocol it knows allowed.
      If Not Web.UI.WebControls.UrlValidator.IsValidValue(value_string, Web.UI.WebControls.UrlValidator.ALL_PROTOCOLS) Then
        Return False
      End If

      Return True
    End Function

    ''' <summary>
    ''' Utility function for formatting a value for an URL column.
    ''' </summary>
    ''' <param name="s">Value to be parsed.</param>
    ''' <param name="format">Format string to be used to do the formatting.</param>
    ''' <returns>ColumnValue created from the parsed string.</returns>
    Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue

      ' The base parse runs first, and an empty result is returned without a prefix.
      s = MyBase.ParseValue(s, format).ToString()

      If IsNothing(s) OrElse s = "" Then
        Return New ColumnValue(s)
      End If

      If Not s.ToLower(System.Globalization.CultureInfo.InvariantCulture).StartsWith("http://") AndAlso _
         Not s.ToLower(System.Globalization.CultureInfo.InvariantCulture).StartsWith("https://") AndAlso _
         Not s.ToLower(System.Globalization.CultureInfo.InvariantCulture).StartsWith("ftp://") AndAlso _
         Not s.ToLower(System.Globalization.CultureInfo.InvariantCulture).StartsWith("mailto:") AndAlso _
         Not s.ToLower(System.Globalization.CultureInfo.InvariantCulture).StartsWith("news:") Then
        ' The prefix goes through the same base parse as the value itself.
        s = MyBase.ParseValue("http://", format).ToString() + s
      End If
      ParseValue = New ColumnValue(s)
    End Function

  End Class

  ''' <summary>
  ''' Defines a new class of data type for a rowguid field 
  ''' </summary>
  ''' <remarks></remarks>
  <Serializable()> _
  Public Class UniqueIdentifierColumn
    Inherits BaseColumn

    Public Shared DEFAULT_FORMAT As String = ""
    ''' <summary>
    ''' Get the column type.
    ''' </summary>
    ''' <value> One of the <see cref="Base.Data.BaseColumn.ColumnTypes">
    ''' ColumnTypes</see> values.</value>
    ''' <seealso cref="BaseColumn.ColumnType"></seealso>
      Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
        Get
          Return Base.Data.BaseColumn.ColumnTypes.Unique_Identifier
        End Get
      End Property

    Public Sub New(ByVal columnNumber As Short, _
                   ByVal internalName As String, _
                   ByVal columnName As String, _
                   ByVal tableDef As TableDefinition)

      MyBase.New(columnNumber, _
                 internalName, _
                 columnName, _
                 tableDef)
      ' Guid has no TypeCode of its own, so values are held as Object.
      Me.ColumnValueType = TypeCode.Object
      Me.DisplayFormat = DEFAULT_FORMAT

    End Sub
    Public Overrides Function IsValidDisplayFormat(ByVal format As String) As Boolean
      Select Case format
        ' "N", "D", "B" and "P" are Guid.ToString formats. Nothing and "" both give the default
        ' hyphenated form.
        Case Nothing, "", "N", "D", "B", "P", DEFAULT_FORMAT
          Return True
      End Select
      Return False
    End Function
    Public Overrides Function IsColumnValueNativeFormat(ByVal value As ColumnValue) As Boolean
      If Not IsNothing(value) Then
        If value.IsNull OrElse TypeOf value.Value Is Guid Then Return True
      End If
      Return False
    End Function

    Public Overrides Function ConvertToNativeFormat(ByVal value As ColumnValue) As ColumnValue
      If IsNothing(value) Then
        Return Nothing
      End If

      If IsColumnValueNativeFormat(value) Then
        System.Diagnostics.Debug.Assert(Not value Is Nothing)
        Return value
      End If

      Dim cv As ColumnValue
      Try
        Dim myGuid As Guid
        ' A null value is returned earlier as already native, so in practice only an empty string
        ' reaches this branch and becomes Guid.Empty.
        If value.IsNull OrElse value.IsEmptyString Then
          myGuid = New Guid()
        ElseIf TypeOf value.Value Is System.Data.SqlTypes.SqlGuid Then
          Dim myGuidS As System.Data.SqlTypes.SqlGuid = CType(value.Value, System.Data.SqlTypes.SqlGuid)
          If myGuidS.IsNull Then
            myGuid = New Guid()
          Else
            myGuid = myGuidS.Value
          End If
        ElseIf value.IsValueTypeString Then
          ' A badly formed string makes the Guid constructor throw. The Catch turns that into
          ' Nothing.
          myGuid = New Guid(value.ToString)
        ElseIf value.IsValueTypeBinary Then
          ' Binary input must be exactly 16 bytes, or the constructor throws and the result is
          ' Nothing.
          myGuid = New Guid(value.ToBinary)
        Else
          ' Default case where value's internally stored is anything else, try 
          ' to convert it to a string representation of a guid
          myGuid = New Guid(value.ToString)
        End If
        cv = New ColumnValue(CType(myGuid, Object), TypeCode.Object)
      Catch
        cv = Nothing
      End Try

      System.Diagnostics.Debug.Assert(Not cv Is Nothing)

      Return cv
    End Function
    ''' <summary>
    ''' Verify if a the raw value of column can be used as a unique identifier.
    ''' </summary>
    Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean
      Dim cv As ColumnValue = Me.ConvertToNativeFormat(value)

      If IsNothing(cv) Then Return False
      ' Null is valid only when the column is not required.
      If cv.IsNull Then Return Not (Me.IsRequired)

      Dim myGuid As Guid
      Dim mySqlGuid As System.Data.SqlTypes.SqlGuid
      Try
        myGuid = cv.ToGuid
        ' The value must also survive a round trip through SqlGuid from its 32-digit "N" form.
        mySqlGuid = System.Data.SqlTypes.SqlGuid.Parse(myGuid.ToString("N"))
      Catch
        Return False
      End Try
      Return True
    End Function

    Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue
      Dim nLen As Integer = Len(s)
      ' Empty or Nothing input gives a null value typed as Object.
      If nLen < 1 Then Return New ColumnValue(Nothing, TypeCode.Object)
      ' Check value
      If nLen < 32 Then Return Nothing

      Dim rowguid As Guid
      Try
        rowguid = New Guid(s)
      Catch e As Exception
        Return Nothing
      End Try

      Return New ColumnValue(CType(rowguid, Object), TypeCode.Object)
    End Function
    Public Overrides Function FormatValue(ByVal value As ColumnValue, ByVal format As String) As String
      If IsNothing(format) Then format = Me.DisplayFormat

      If IsNothing(value) OrElse value.IsNull Then
        Return Nothing
      End If

      Dim cv As ColumnValue = Me.ConvertToNativeFormat(value)
      If IsNothing(cv) OrElse cv.IsNull Then
        Return Nothing
      End If

      Dim rowguid As Guid = CType(cv.Value, Guid)

      Return rowguid.ToString(format)
    End Function

    Public Overrides Function ToDatabaseString(ByVal value As ColumnValue, ByVal generationArgs As SqlProvider.SqlGenerationArgs) As String
      If generationArgs Is Nothing Then Throw New ArgumentNullException("generationArgs")
      Dim adapter As IRelationalDataAdapter = generationArgs.Adapter
      If adapter Is Nothing Then Throw New ArgumentNullException("The adapter is nothing.")
      Dim encoder As IAdapterSqlFragmentEncoder = generationArgs.Encoder
      If encoder Is Nothing Then Throw New ArgumentNullException("The encoder is nothing.")

      Dim dbval As Object
      dbval = Me.ToDatabaseValue(value)
      If IsNothing(dbval) Then
        Return encoder.Encode(CType(Nothing, String), adapter)
      Else
        System.Diagnostics.Debug.Assert(Me.DbDataSystemType Is GetType(Guid), "I was wrong (System.Data.SqlType.guid does not exist in the database)!")
        ' A value that is not Nothing must be a Guid, or this cast throws.
        Return encoder.Encode(CType(dbval, Guid), adapter)
      End If
    End Function

    Public Overrides Function ToDatabaseValue(ByVal value As ColumnValue) As Object

      Dim cv As ColumnValue = Me.ConvertToNativeFormat(value)
      If IsNothing(cv) Then
        Return Nothing
      End If

      Dim rtrn As Object = cv.Value
      Return rtrn
    End Function

    Public Overrides Function ParseDatabaseValue(ByVal value As Object) As ColumnValue
      If IsNothing(value) OrElse IsDBNull(value) Then
        Return New ColumnValue(Nothing, TypeCode.Object)
      End If

      If TypeOf value Is Guid Then
        Dim empty As Guid = Guid.Empty
        ' Guid.Empty read from the database is treated as null, so an empty-string input that was
        ' stored as Guid.Empty reads back as null.
        If empty.Equals(value) Then
          Return New ColumnValue(Nothing, TypeCode.Object)
        End If
      End If

      Return MyBase.ParseDatabaseValue(value)
    End Function

  End Class

End Namespace
