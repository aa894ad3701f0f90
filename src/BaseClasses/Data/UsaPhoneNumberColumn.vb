' Describes a string column holding US phone numbers, normalised to the form "(AAA) NNN-NNNN" with
' any extra text kept after a space. ParseValue sends non-null input through the shared ParseVal.
' ParseVal matches the text with a pattern built from DIVIDER_STR, strips separators from each
' captured group with CleanUpStr, and rebuilds the number. IsValidValue then checks stored text
' against a separate pattern that accepts the form ParseVal produces. Letters are allowed in the
' exchange and line digits, matching either case.
Option Strict On
Option Explicit On

Imports BaseClasses.Resources
Imports BaseClasses.Utils

Namespace BaseClasses.Data

	<Serializable()> _
	Public Class UsaPhoneNumberColumn
		Inherits StringColumn

		''' <summary>
		''' Matches any run of dots, spaces or hyphens. It is placed between every digit in the
		''' parse pattern, so "555.234.5678" and "555 234 5678" both parse.
		''' </summary>
		Private Shared ReadOnly DIVIDER_STR As String = "[\.\ \-]*"

		Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
			Get
				Return ColumnTypes.USA_Phone_Number
			End Get
		End Property

		Public Sub New(ByVal columnNumber As Short, ByVal internalName As String, ByVal columnName As String, ByVal tableDef As TableDefinition, ByVal size As Integer, ByVal constraintString As String, ByVal operators As StringColumn.StringOperators, ByVal labelText As String)
			MyBase.New(columnNumber, internalName, columnName, tableDef, size, constraintString, operators, labelText)
		End Sub

		Public Overrides Function Clone() As Object
			Dim newPhoneColumn As New UsaPhoneNumberColumn(Me.Number, Me.InternalName, Me.Name, Me.TableDefinition, Me.GetSize(), Me.GetConstraintString(), Me.GetOperators(), "")
			newPhoneColumn.InitializePropertiesFromColumn(Me)
			Return newPhoneColumn
		End Function

		Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean
			Dim re As Text.RegularExpressions.Regex
			Dim phoneNumStr As String
			' Has no end anchor, so trailing text such as an extension left by ParseVal still
			' passes. The area code is optional, but if present it must be parenthesised and
			' followed by one space.
			Const usaPhoneRegExpStr As String = "^(\([2-9][0-9]{2}\) )?[a-z2-9][a-z0-9]{2}-[a-z0-9]{4}"
			' For more info check out 
			' http://www.codeproject.com/KB/library/Regular_Expression_Date.aspx
			' http://regexlib.com/

			value = Me.ConvertToNativeFormat(value)

			If IsNothing(value) Then
				Return False
			End If

			If Not MyBase.IsValidValue(value) Then
				Return False
			End If

			If value.IsNull Then
				' value is null, so issue no warning
				Return True
			End If

			phoneNumStr = value.ToString()
			' now check if it can be parsed :
			re = New Text.RegularExpressions.Regex(usaPhoneRegExpStr, Text.RegularExpressions.RegexOptions.IgnoreCase)

			If Not re.Match(phoneNumStr).Success Then
				Return False
			End If

			Return True

		End Function

		Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue
			Dim phoneNumberStr As String

			Try
				' the parse val check for USA phone number
				If s Is Nothing Then
					' Null input skips normalisation and is handled entirely by the base parse.
					Return MyBase.ParseValue(s, format)
				End If

				' ColumnValueType decides the output. For string columns the formatted number is
				' kept, and for other types ParseVal reduces it to digits and parses it as a
				' number.
				phoneNumberStr = CType(ParseVal(Me.Name, s, Me.ColumnValueType), String)

				Return MyBase.ParseValue(phoneNumberStr, format)
			Catch ex As Exception
				Throw New Exception(RU.GetErrMsg_InvalidColumnValue(Me))
			End Try
		End Function

		Private Shared Function CleanUpStr(ByVal parsedStr As String) As String
			Dim workStr As System.Text.StringBuilder

			If Not (Not parsedStr Is Nothing OrElse parsedStr.Trim().Length <> 0) Then
				Return Nothing
			End If
			workStr = New System.Text.StringBuilder(parsedStr)
			' Strips separators and parentheses so each captured group is left as bare characters.
			workStr.Replace(".", "")
			workStr.Replace("-", "")
			workStr.Replace(" ", "")
			workStr.Replace("(", "")
			workStr.Replace(")", "")
			Return workStr.ToString()
		End Function

		Public Shared Shadows Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode) As Object
			Return ParseVal(columnName, value, outType, Nothing)
		End Function

		Public Shared Shadows Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode, ByVal format As String) As Object
			Try
				Dim m As System.Text.RegularExpressions.Match
				Dim regexp As System.Text.RegularExpressions.Regex
				Dim t As String = ""
				Dim tmpfield As String
				' Optional leading "1" or "+1", then group 1, an optional three-digit area code
				' whose first digit is 2-9. Group 2 is seven characters, the first not 0 or 1, and
				' group 3 is whatever remains.
				Dim RE_STR_ARRAY As String() = {"^(?:((\+1)|(1))?", DIVIDER_STR, "[\(]?", _
												DIVIDER_STR, ")(?<1>[2-9]", DIVIDER_STR, "([0-9]", _
												DIVIDER_STR, "){2})?(?:[\)]?", DIVIDER_STR, ")(?<2>[a-zA-Z-2-9]", _
												DIVIDER_STR, "([a-z-A-Z-0-9]", DIVIDER_STR, "){6})(?<3>.*)"}

				If value Is Nothing Then
					Return Nothing
				End If
				' MARK : the following regexp needs to be maintained/checked against IsValidValue function.
				Dim RE_STR_PAR As String = String.Concat(RE_STR_ARRAY)
				regexp = New System.Text.RegularExpressions.Regex(RE_STR_PAR)
				' For "2345678", the greedy area-code group first takes "234", leaving too few
				' characters for group 2. The match then backtracks to no area code, giving
				' "234-5678".
				m = regexp.Match(value.Trim())

				If m.Success Then
					' this data record is parsed properly.
					' so let use these to construct the targetValue.
					tmpfield = CleanUpStr(m.Groups(1).ToString())
					If (Not tmpfield Is Nothing AndAlso tmpfield.Length > 0) Then
						t += ("(" + tmpfield + ") ")
					End If
					tmpfield = CleanUpStr(m.Groups(2).ToString())
					If (Not tmpfield Is Nothing AndAlso tmpfield.Length > 0) Then
						' Group 2 always holds seven characters after cleanup, so the hyphen goes
						' after the third. For example, "5552345678" yields "(555) 234-5678".
						t += tmpfield.Insert(3, "-")
					End If
					tmpfield = CleanUpStr(m.Groups(3).ToString())
					If (Not tmpfield Is Nothing AndAlso tmpfield.Length > 0) Then
						t += (" " + tmpfield)
					End If
					If (outType <> System.TypeCode.String) Then
						' Digits only: "(555) 234-5678" becomes "5552345678" before numeric
						' parsing.
						t = StringUtils.RemoveInvalidCharsFromString(New Char() {"1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c, "0"c}, t)

						Return NumberColumn.ParseVal(columnName, t, outType)
					Else
						Return t
					End If
				Else
					' this data record is not parsable.
					Return value
				End If
			Catch ex As Exception
				Throw New Exception(RU.GetErrMsg_InvalidColumnValue(columnName))
			End Try
		End Function

		Public Shared Shadows Function FormatVal(ByVal value As Object) As String
			Return FormatVal(value, Nothing)
		End Function

		Public Shared Shadows Function FormatVal(ByVal value As Object, ByVal format As String) As String
			Return CType(value, String)
		End Function

	End Class


End Namespace
