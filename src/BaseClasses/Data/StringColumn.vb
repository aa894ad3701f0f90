Option Strict On
Option Explicit On

Imports System
Imports System.Drawing
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Imports BaseClasses.Resources


Namespace BaseClasses.Data


	''' <summary>
	''' Provides the database representation for a column of string data.
	''' </summary>

	<Serializable()> _
	Public Class StringColumn
		Inherits BaseColumn

#Region "Constants"
		''' <summary>
		''' SetSize accepts sizes from MIN_SIZE to MAX_SIZE inclusive and throws outside that range.
		''' </summary>
		Public Shared ReadOnly MAX_SIZE As Integer = 65535
		Public Shared ReadOnly MIN_SIZE As Integer = 1
#End Region

		Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
			Get
				Return BaseColumn.ColumnTypes.String
			End Get
		End Property

#Region "StringOperators"

		''' <summary>
		''' Flags can be combined, but only one case operator takes effect. PerformStringOperations
		''' checks ToUpper first, then ToLower, then ToTitle.
		''' </summary>
		<Serializable()> _
		<Flags()> _
		Public Enum StringOperators
			None = 0
			Trim = 1
			ToLower = 2
			ToUpper = 4
			ToTitle = 8

			' Composite values
			TrimToLower = Trim Or ToLower
			TrimToUpper = Trim Or ToUpper
			TrimToTitle = Trim Or ToTitle
		End Enum

		''' <summary>
		''' Parses the specified string, creating a new instance of a StringOperators
		''' enumeration that characterizes the string.
		''' </summary>
		''' <param name="s">The String enumeration string to parse</param>
		''' <returns>A new instance of a StringOperators that represents the input string</returns>
		''' <remarks></remarks>
		Friend Shared Function ParseStringColumnOperators(ByVal s As String) As StringColumn.StringOperators
			' Nothing yields None, so not even trimming applies. Any other string, including "",
			' turns Trim on unless it contains "notrim". Matching is case-sensitive and by
			' substring, so "notrim lower" gives ToLower alone and "upper,lower" gives
			' TrimToUpper.
			If IsNothing(s) Then
				Return StringColumn.StringOperators.None
			End If

			Dim operators As StringColumn.StringOperators = StringColumn.StringOperators.None

			If (s.IndexOf("notrim", StringComparison.InvariantCulture) >= 0) Then
				operators = operators And Not StringColumn.StringOperators.Trim
			Else
				operators = operators Or StringColumn.StringOperators.Trim
			End If

			If (s.IndexOf("upper", StringComparison.InvariantCulture) >= 0) Then
				operators = operators Or StringColumn.StringOperators.ToUpper
			ElseIf (s.IndexOf("lower", StringComparison.InvariantCulture) >= 0) Then
				operators = operators Or StringColumn.StringOperators.ToLower
			ElseIf (s.IndexOf("title", StringComparison.InvariantCulture) >= 0) Then
				operators = operators Or StringColumn.StringOperators.ToTitle
			End If

			Return operators
		End Function

#End Region

		''' <summary>
		''' Each entry is encoded in place, which changes the caller's array. The entries are then
		''' joined with commas as SQL Server literals, and an empty array gives "".
		''' </summary>
		Friend Shared Function CreateConstraintString(ByVal encodeAsUnicode As Boolean, ByVal constraints() As String) As String
			Dim i As Integer
			For i = 0 To constraints.Length - 1
				constraints(i) = SqlProvider.RDbAdapterUtils.Encode(constraints(i), encodeAsUnicode, BaseClasses.Data.SqlProvider.AdapterMetaData.SQLAdapterType.SQLServer)
			Next i
			Return Join(constraints, ",")
		End Function

		''' <summary>
		''' Gets the string constraint expression for the StringColumn object.
		''' </summary>
		''' <returns>
		''' A string with the constraint expression for the StringColumn object.
		''' </returns>
		''' <remarks>
		''' This method is provided for use by derived classes.
		''' </remarks>

		Protected Overridable Function GetConstraintString() As String
			Return _ConstraintString
		End Function

		''' <summary>
		''' Sets the string constraint expression for the StringColumn object.
		''' </summary>
		''' <param name="value">The constraint expression</param>
		''' <remarks>
		''' This method is provided for use by derived classes.
		''' </remarks>
		Protected Overridable Sub SetConstraintString(ByVal value As String)
			If IsReadOnly Then
				Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
			End If
			' Nothing or "" removes the constraint string.
			If Len(value) < 1 Then
				_ConstraintString = Nothing
				_ConstraintValues = Nothing
			Else
				Try
					' Values are parsed before the string is stored, so a string that fails to
					' parse is never kept. Any parse failure surfaces as
					' ArgumentOutOfRangeException.
					_ConstraintValues = ParseConstraintString(value)
					_ConstraintString = value
				Catch ex As Exception
					' The passed value must be invalid
					Throw New ArgumentOutOfRangeException("value", value, Nothing)
				End Try
			End If
		End Sub

		Public Overrides Function GetConstraintValues() As System.Collections.ArrayList
			' _ConstraintValues is not serialized, so after deserialization it is rebuilt here
			' from _ConstraintString. With no constraint string it stays Nothing and no
			' allowed-value list applies.
			If IsNothing(_ConstraintValues) Then
				_ConstraintValues = ParseConstraintString(_ConstraintString)
			End If
			Return _ConstraintValues
		End Function

		''' <summary>
		''' Gets the size (maximum length) permitted for the string value.
		''' </summary>
		''' <returns>The size permitted for the string value</returns>
		''' <remarks>
		''' This method is provided for use by derived classes.
		''' </remarks>
		Protected Friend Overridable Function GetSize() As Integer
			Return _Size
		End Function

		''' <summary>
		''' Sets the size (maximum length) permitted for the string value.
		''' </summary>
		''' <param name="value">The length to allow for the value</param>
		''' <remarks>
		''' This method is provided for use by derived classes.
		''' </remarks>
		Protected Overridable Sub SetSize(ByVal value As Integer)
			If IsReadOnly Then
				Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
			End If
			If value > MAX_SIZE Then
				Throw New ArgumentOutOfRangeException("Size", value, CStr(value) & " > " & CStr(MAX_SIZE))
			ElseIf value < MIN_SIZE Then
				Throw New ArgumentOutOfRangeException("Size", value, CStr(value) & " < " & CStr(MIN_SIZE))
			Else
				_Size = value
			End If
		End Sub

		''' <summary>
		''' Gets the group of string operators that apply to the current StringColumn.
		''' </summary>
		''' <returns>A group of string operators</returns>
		''' <remarks>
		''' This method is provided for use by derived classes.
		''' </remarks>
		Protected Overridable Function GetOperators() As StringColumn.StringOperators
			Return _Operators
		End Function

		Protected Overridable Sub SetOperators(ByVal value As StringColumn.StringOperators)
			If IsReadOnly Then
				Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
			End If
			_Operators = value
		End Sub

		''' <summary>
		''' These shared accessors let derived classes read the protected members of another
		''' StringColumn instance.
		''' </summary>
		Protected Shared Function GetSize(ByVal col As StringColumn) As Integer
			Return col.GetSize
		End Function

		Protected Shared Function GetConstraintString(ByVal col As StringColumn) As String
			Return col.GetConstraintString
		End Function

		Protected Shared Function GetDefaultValue(ByVal col As StringColumn) As String
			Return col.DefaultValue
		End Function

		Protected Shared Function GetOperators(ByVal col As StringColumn) As StringColumn.StringOperators
			Return col.GetOperators
		End Function

#Region "Constructors"

		Public Sub New(ByVal columnNumber As Short, ByVal internalName As String, ByVal columnName As String, ByVal tableDef As TableDefinition, ByVal size As Integer, ByVal constraintString As String, ByVal operators As StringOperators, ByVal labelText As String)
			MyBase.New(columnNumber, internalName, columnName, tableDef, labelText)

			Me.ColumnValueType = System.TypeCode.String
			' Value type and size are set before the constraint string, because its parts are
			' converted by this column's ParseDatabaseValue.
			Me.SetSize(size)
			Me.SetOperators(operators)
			Me.SetConstraintString(constraintString)
			Me.DisplayFormat = ""
		End Sub

#End Region
		''' <summary>
		''' Gets a duplicate, unbound instance of the current StringColumn.
		''' That instance can then be added to a Table object using the appropriate add method.
		''' <seealso cref="Table.Columns"></seealso>
		''' </summary>
		''' <returns>A new, unbound StringColumn instance</returns>
		''' <remarks></remarks>
		Public Overrides Function Clone() As Object
			Dim newColumn As New StringColumn(Me.Number, Me.InternalName, Me.Name, Me.TableDefinition, Me.GetSize, Me.GetConstraintString, Me.GetOperators, "")
			newColumn.InitializePropertiesFromColumn(Me)

			Return newColumn
		End Function


#Region " Member Variables "

		Dim _ConstraintString As String
		<NonSerialized()> Private _ConstraintValues As ArrayList

		Private _Size As Integer
		Private _Operators As StringOperators

#End Region

		' Splits the constraint string into its component parts
		' and converts them to an array of objects
		'
		Protected Function ParseConstraintString(ByVal constraintString As String) As ArrayList
			Dim part As String
			Dim parts() As String
			Dim dbValue As Object
			Dim values As ArrayList

			If Len(constraintString) > 0 Then
				Try
					' The expected form is a quoted, comma-separated list, with an optional N
					' prefix per item and quotes doubled inside items. For example, N'a',N'it''s'
					' loses its leading N and outer quotes, splits on "',N'" into a and it''s, and
					' yields "a" and "it's". A string shorter than two characters throws.
					Dim containsUnicodeConstraint As Boolean = constraintString.StartsWith("N'", StringComparison.InvariantCulture)
					If (containsUnicodeConstraint) Then
						constraintString = constraintString.Substring(1) ' Remove the "N"
					End If
					parts = System.Text.RegularExpressions.Regex.Split(constraintString.Substring(1, constraintString.Length - 2), "(?<=('')*)', ?N?'(?=('')*)")
					values = New ArrayList(parts.Length)
					For Each part In parts
						dbValue = Me.ParseDatabaseValue(part.Replace("''", "'"))
						values.Add(dbValue)
					Next part
					Return values
				Catch ex As Exception
					Throw ex
				End Try
			Else
				Return Nothing
			End If

		End Function

		Protected Function PerformStringOperations(ByVal s As String) As String
			If Not IsNothing(s) Then
				' Trimming runs before case changes. ToUpper and ToLower use the invariant
				' culture. ToTitle uses the current culture, so its result can vary by thread, and
				' .NET leaves all-capital words unchanged.
				If (Me.GetOperators And StringColumn.StringOperators.Trim) > 0 Then
					s = s.Trim()
				End If

				If (Me.GetOperators And StringColumn.StringOperators.ToUpper) > 0 Then
					s = s.ToUpper(CultureInfo.InvariantCulture)
				ElseIf (Me.GetOperators And StringColumn.StringOperators.ToLower) > 0 Then
					s = s.ToLower(CultureInfo.InvariantCulture)
				ElseIf (Me.GetOperators And StringColumn.StringOperators.ToTitle) <> 0 Then
					s = CultureInfo.CurrentCulture.TextInfo.ToTitleCase(s)
				End If
			End If

			Return s
		End Function

		Public Overrides Function ConvertToNativeFormat(ByVal value As ColumnValue) As ColumnValue
			' Nothing becomes a null ColumnValue. A value whose ToString fails becomes Nothing,
			' which IsValidValue treats as invalid.
			If IsNothing(value) Then
				Return New ColumnValue(Nothing)
			ElseIf value.IsNull OrElse IsColumnValueNativeFormat(value) Then
				Return value
			Else
				Try
					Dim s As String = value.ToString()
					Return New ColumnValue(s)
				Catch
					Return Nothing
				End Try
			End If
		End Function

		Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean
			value = Me.ConvertToNativeFormat(value)
			If IsNothing(value) Then
				Return False
			ElseIf (value.IsNull) Then
				Return Not (Me.IsRequired)
			Else
				Dim stringValue As String = value.ToString()
				' Length is counted in characters of the value as given; string operators are not
				' applied before this check.
				If stringValue.Length > Me.GetSize() Then
					Return False
				Else
					' Check if the value is allowed (if it's constrained)
					Dim allowedValues As ArrayList = GetConstraintValues()
					If Not IsNothing(allowedValues) AndAlso Not allowedValues.Contains(value) Then
						Return False
					Else
						Return True
					End If
				End If
			End If
		End Function

		Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue
			Try
				' Empty input is stored as null, not "". The check runs before trimming, so "   "
				' under Trim becomes "" rather than null.
				If IsNothing(s) OrElse s = "" Then
					Return New ColumnValue(Nothing)
				End If
				s = Me.PerformStringOperations(s)
				Return New ColumnValue(s)
			Catch e As System.Exception
				Throw New Exception(BaseClasses.Resources.RU.GetErrMsg_InvalidColumnValue(Me))
			End Try
		End Function

		Public Overrides Function FormatValue(ByVal value As ColumnValue, ByVal format As String) As String
			' Null or empty values show the column's DefaultValue, and the string operators are
			' applied to the output as well.
			If IsNothing(value) OrElse value.IsNull OrElse value.ToString() = "" Then
				value = New ColumnValue(Me.DefaultValue)
			End If
			value = Me.ConvertToNativeFormat(value)
			If IsNothing(value) Then
				Return Nothing
			Else
				Dim s As String = value.ToString
				s = Me.PerformStringOperations(s)
				Return s
			End If
		End Function

		Public Overrides Function ToDatabaseValue(ByVal value As ColumnValue) As Object
			' Null or empty values are replaced by DefaultValue, so the default is what gets
			' validated and stored.
			If IsNothing(value) OrElse (value.IsNull Or value.ToString() = "") Then
				value = New ColumnValue(Me.DefaultValue)
			End If
			value = Me.ConvertToNativeFormat(value)

			Dim errorMessage As String = ""
			If IsNothing(value) Then
				Return Nothing
			ElseIf Not (Me.IsValidValue(value)) Then
				errorMessage = BaseClasses.Resources.RU.GetErrMsg_InvalidColumnValue(Me)
				Dim cval As ColumnValue = Me.ConvertToNativeFormat(value)
				Dim tempString As String = cval.ToString()
				If Not (IsNothing(tempString)) AndAlso tempString.Length > Me.GetSize Then
					errorMessage = BaseClasses.Resources.RU.GetErrMsg_InvalidColumnSize(Me, Me.GetSize)
				End If
				Throw New System.Exception(errorMessage)
			ElseIf value.IsNull OrElse value.ValueType = Me.DbDataSystemType Then
				Return value.Value
			Else
				' A value that cannot be converted to DbDataSystemType returns Nothing rather than
				' throwing.
				Try
					Dim dbValue As Object = Convert.ChangeType(value.Value, Me.DbDataSystemType)
					Return dbValue
				Catch
					Return Nothing
				End Try
			End If
		End Function



		' Here we are doing some duplicate code because are
		' trying to optimize performance and using a shared method
		' causes needless object instantiation

		Public Shared Shadows Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode) As Object
			Return StringColumn.ParseVal(columnName, value, outType, Nothing)
		End Function

		''' <summary>
		''' Returns the text as given, without string operators, size checks or constraint checks.
		''' </summary>
		Public Shared Shadows Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode, ByVal format As String) As Object

			Return value

		End Function

		Public Shared Shadows Function FormatVal(ByVal value As Object) As String
			Return StringColumn.FormatVal(value, Nothing)
		End Function

		Public Shared Shadows Function FormatVal(ByVal value As Object, ByVal format As String) As String
			Return CType(value, String)
		End Function

		' End of duplicate code
	End Class

End Namespace
