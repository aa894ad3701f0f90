' Describes a string column for US ZIP codes, whose native value is digits only: five digits, or
' nine for ZIP+4. ConvertToNativeFormat strips every non-digit, and parsing, validation,
' formatting and database conversion all go through it first. IsValidZipValue accepts either 5 or
' 9 digits, or an empty string. FormatValue adds the hyphen back to nine-digit values.
' ToDatabaseValue writes digits either as a number or as text, depending on the database type.
Option Strict On
Option Explicit On

Imports System.Text.RegularExpressions
Imports BaseClasses.Resources
Imports BaseClasses.Utils

Namespace BaseClasses.Data

	<Serializable()> _
	Public Class UsaZipCodeColumn
		Inherits StringColumn

		Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
			Get
				Return ColumnTypes.USA_Zip_Code
			End Get
		End Property

		Public Sub New(ByVal columnNumber As Short, ByVal internalName As String, ByVal columnName As String, ByVal tableDef As TableDefinition, ByVal size As Integer, ByVal constraintString As String, ByVal operators As StringColumn.StringOperators, ByVal labelText As String)
			MyBase.New(columnNumber, internalName, columnName, tableDef, size, constraintString, operators, labelText)
		End Sub

		Public Overrides Function Clone() As Object
			Dim newColumn As New UsaZipCodeColumn(Me.Number, Me.InternalName, Me.Name, Me.TableDefinition, Me.GetSize(), Me.GetConstraintString(), Me.GetOperators(), "")
			newColumn.InitializePropertiesFromColumn(Me)
			Return newColumn
		End Function

		Public Overrides Function ConvertToNativeFormat(ByVal value As ColumnValue) As ColumnValue
			If IsNothing(value) Then
				' null values are always valid
				Return New ColumnValue(Nothing)
			End If
			' Stores the digits only, so "12345-6789" becomes "123456789".
			If value.IsNull Then Return value
			' Non-digit text collapses to an empty string. For example, "abc" becomes "", which
			' IsValidZipValue treats as valid.
			Return New ColumnValue(StringUtils.RemoveInvalidCharsFromString("0123456789".ToCharArray(), value.ToString()))
		End Function

		Public Overrides Function IsColumnValueNativeFormat(ByVal value As ColumnValue) As Boolean
			Dim s As String, s1 As String

			If Not MyBase.IsColumnValueNativeFormat(value) Then
				Return False
			End If
			If value.IsNull Then
				Return True
			End If

			s = CType(value.ToString(), String)

			' Only lengths 5 and 9 count as native, so the empty string produced by stripping is
			' not native even though it validates.
			Select Case Len(s)
				Case 5, 9
					' ok
				Case Else
					Return False
			End Select

			' must contain only digits
			s1 = StringUtils.RemoveInvalidCharsFromString(New Char() {"1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c, "0"c}, s)

			If s1 <> s Then
				Return False
			End If

			Return True
		End Function

		Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean
			Dim valueStr As String

			value = Me.ConvertToNativeFormat(value)
			If IsNothing(value) Then
				Return False
			End If

			' BaseClasses.Data.StringColumn.IsValidValue
			If Not MyBase.IsValidValue(value) Then
				Return False
			End If

			If value.IsNull Then
				' value is null, so issue no warning
				Return True
			End If

			valueStr = value.ToString()

			' "1234" and "1234567" both fail here, because only exactly 5 or 9 digits pass.
			If Not IsValidZipValue(valueStr) Then
				Return False
			End If

			Return True

		End Function

		Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue
			Dim cv As ColumnValue

			Try
				cv = New ColumnValue(s)
				' Parsing never fails on content, since any text is reduced to its digits.
				' Checking the result is left to IsValidValue.
				Return Me.ConvertToNativeFormat(cv)
			Catch ex As Exception
				Throw New Exception(RU.GetErrMsg_InvalidColumnValue(Me))
			End Try
		End Function

		''' <summary>
		''' The format argument is ignored.
		''' </summary>
		Public Overrides Function FormatValue(ByVal value As ColumnValue, ByVal format As String) As String

			If IsNothing(value) OrElse value.IsNull OrElse value.ToString() = "" Then
				value = New ColumnValue(Me.DefaultValue)
			End If

			' convert value to native format
			value = Me.ConvertToNativeFormat(value)

			' Null values are formatted as nothing
			If Not IsNothing(value) AndAlso Not value.IsNull Then
				Dim valueStr As String = value.ToString()
				' "123456789" is shown as "12345-6789". Other lengths are returned as bare digits.
				If Len(valueStr) = 9 Then
					' Put the dash for them
					valueStr = valueStr.Substring(0, 5) & "-" & valueStr.Substring(5)
				End If

				Return valueStr

			End If

			Return Nothing ' -- null values are always formatted as null
		End Function

		Public Overrides Function ToDatabaseValue(ByVal value As ColumnValue) As Object
			Dim nvalue As ColumnValue
			Dim message As String
			If IsNothing(value) OrElse value.IsNull Then
				value = New ColumnValue(Me.DefaultValue)
			End If
			nvalue = Me.ConvertToNativeFormat(value)
			If Not Me.IsValidValue(nvalue) Then
				message = RU.GetErrMsg_InvalidColumnValue(Me)
				Throw New Exception(message)
			End If
			If IsNothing(nvalue) OrElse nvalue.IsNull Then
				Return Nothing
			Else
				Try
					' The digit string is converted to the database's numeric type when that type
					' is numeric. A failed conversion, or a type that is neither numeric nor
					' string, writes Nothing.
					If DataTypes.IsTypeCodeNumeric(Me.DbDataSystemType) Then
						Return Convert.ChangeType(nvalue.Value, Me.DbDataSystemType)
					ElseIf DataTypes.IsTypeCodeString(Me.DbDataSystemType) Then
						Return nvalue.ToString()
					Else
						Return Nothing
					End If
				Catch
					Return Nothing
				End Try
			End If

		End Function

#Region " Parsing and Formatting Methods "

		Private Shared Function IsValidZipValue(ByVal usaZipCode As String) As Boolean
			If Len(usaZipCode) > 0 Then
				' Matches either 5 digits or 9 digits, and nothing else.
				Return Regex.IsMatch(usaZipCode, "^(\d{5}(\d{4})?)$", RegexOptions.Singleline)
			Else
				Return True
			End If
		End Function

		Public Shared Shadows Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode) As Object
			Return ParseVal(columnName, value, outType, Nothing)
		End Function

		''' <summary>
		''' Checks the raw text without stripping it first. That means "12345-6789" throws here,
		''' even though ParseValue accepts it.
		''' </summary>
		Public Shared Shadows Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode, ByVal format As String) As Object
			If Not IsValidZipValue(value) Then
				Throw New Exception(RU.GetErrMsg_InvalidColumnValue(columnName))
			Else
				Return value
			End If
		End Function

		Public Shared Shadows Function FormatVal(ByVal value As Object) As String
			Return FormatVal(value, Nothing)
		End Function

		Public Shared Shadows Function FormatVal(ByVal value As Object, ByVal format As String) As String
			' Casts without formatting, so no hyphen is added here, unlike FormatValue.
			Return CType(value, String)
		End Function

#End Region

	End Class

End Namespace
