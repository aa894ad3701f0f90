' Models a string-typed table column with a size limit, optional text transforms and an optional
' list of allowed values. The constructor stores the size, transforms and constraint string in
' that order. ParseValue and FormatValue apply the transforms (trim, then one case change).
' IsValidValue checks length and membership in the parsed allowed values, and ToDatabaseValue
' relies on it before handing the value on. PasswordColumn reuses all of this but masks display
' text, and PercentageColumn is a NumberColumn with percent-sign formats.
Option Strict On

Imports System.Text.RegularExpressions
Imports System.Globalization
Imports GalvaVik.Base.Data.SqlProvider

Namespace GalvaVik.Base.Data

	#Region "StringColumn class"

	<Serializable()> _
	Public Class StringColumn
		Inherits BaseColumn

		Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
			Get
				Return BaseColumn.ColumnTypes.String
			End Get
		End Property

		<Serializable(), Flags()> _
		Public Enum StringOperators As Integer
			None = 0
			Trim = 1
			ToLower = 2
			ToUpper = 4
			ToTitle = 8
			TrimToLower = Trim Or ToLower
			TrimToUpper = Trim Or ToUpper
			TrimToTitle = Trim Or ToTitle
		End Enum

		#Region "Private static funcions"

		''' <summary>
		''' Trim is on unless "notrim" occurs, and at most one case change is set, with upper
		''' winning over lower and lower over title. Matching is case-sensitive, so "notrim,lower"
		''' gives ToLower (2) and "upper lower" gives TrimToUpper (5). A Nothing input gives None,
		''' which means no trimming either.
		''' </summary>
		Friend Shared Function ParseStringColumnOperators(ByVal s As String) As StringOperators
			If IsNothing(s) Then Return StringOperators.None
			Dim result As StringOperators = StringOperators.None
			If s.IndexOf("notrim") >= 0 Then
				result = result And Not StringOperators.Trim
			Else
				result = result Or StringOperators.Trim
			End If
			If s.IndexOf("upper") >= 0 Then
				result = result Or StringOperators.ToUpper
			ElseIf s.IndexOf("lower") >= 0 Then
				result = result Or StringOperators.ToLower
			ElseIf s.IndexOf("title") >= 0 Then
				result = result Or StringOperators.ToTitle
			End If
			Return result
		End Function

		''' <summary>
		''' Each entry is replaced in the caller's array by its SQL Server encoding, and the entries
		''' are then joined with commas. An empty array yields an empty string; a Nothing array
		''' throws on Length.
		''' </summary>
		Friend Shared Function CreateConstraintString(ByVal constraints() As String) As String
			Dim i As Integer
			For i = 0 To constraints.Length - 1
				constraints(i) = RDbAdapterUtils.Encode(constraints(i), AdapterMetaData.SQLAdapterType.SQLServer)
			Next i
			Return Join(constraints, Global.Microsoft.VisualBasic.ChrW(44))
		End Function

		#End Region

		#Region "Private members"

		''' <summary>
		''' _ConstraintValues is not serialized, so after deserialization it is Nothing and
		''' GetConstraintValues rebuilds it from this string.
		''' </summary>
		Private _ConstraintString As String

		<NonSerialized()> _
		Private _ConstraintValues As ArrayList

		Private _Size As Short

		Private _Operators As StringOperators

		#End Region

		#Region "Public const values"

		''' <summary>
		''' SetSize enforces these bounds inclusively, so sizes run from 1 to 8000.
		''' </summary>
		Public Shared ReadOnly MAX_SIZE As Short = 8000
		Public Shared ReadOnly MIN_SIZE As Short = 1

		#End Region

		#Region "Protected member access functions"

		Protected Overridable Function GetConstraintString() As String
			Return _ConstraintString
		End Function

		''' <summary>
		''' An empty or Nothing value clears both fields, meaning no restriction. Otherwise the
		''' string is parsed before anything is stored, so a failed parse leaves the previous
		''' constraint intact and surfaces as ArgumentOutOfRangeException.
		''' </summary>
		Protected Overridable Sub SetConstraintString(ByVal value As String)
			If IsReadOnly Then Throw New InvalidOperationException(NOT_WRITABLE_MSG)
			If Len(value) < 1 Then
				_ConstraintString = Nothing
				_ConstraintValues = Nothing
			Else
				Try
					_ConstraintValues = ParseConstraintString(value)
					_ConstraintString = value
				Catch ae As Exception
					Throw New ArgumentOutOfRangeException("value", value, Nothing)
				End Try
			End If
		End Sub

		''' <summary>
		''' The list is rebuilt lazily. When no constraint string is set it stays Nothing, and
		''' IsValidValue reads Nothing as "any value allowed".
		''' </summary>
		Public Overrides Function GetConstraintValues() As ArrayList
			If IsNothing(_ConstraintValues) Then
				_ConstraintValues = ParseConstraintString(_ConstraintString)
			End If
			Return _ConstraintValues
		End Function

		Protected Friend Overridable Function GetSize() As Short
			Return _Size
		End Function

		''' <summary>
		''' The range is checked before assignment, so a rejected size keeps the old value. A value
		''' of 0 fails the MIN_SIZE test.
		''' </summary>
		Protected Overridable Sub SetSize(ByVal value As Short)
			If IsReadOnly Then Throw New InvalidOperationException(NOT_WRITABLE_MSG)
			If value > MAX_SIZE Then
				Throw New ArgumentOutOfRangeException("Size", value, value & " > " & MAX_SIZE)
			ElseIf value < MIN_SIZE Then
				Throw New ArgumentOutOfRangeException("Size", value, value & " < " & MIN_SIZE)
			End If
			_Size = value
		End Sub

		Protected Overridable Function GetOperators() As StringOperators
			Return _Operators
		End Function

		Protected Overridable Sub SetOperators(ByVal value As StringOperators)
			If IsReadOnly Then Throw New InvalidOperationException(NOT_WRITABLE_MSG)
			_Operators = value
		End Sub

		#End Region

		#Region "Protected member access Functions"

		''' <summary>
		''' These shared helpers let derived classes call the overridable getters on another
		''' StringColumn instance.
		''' </summary>
		Protected Shared Function GetSize(ByVal col As StringColumn) As Short
			Return col.GetSize()
		End Function

		Protected Shared Function GetConstraintString(ByVal col As StringColumn) As String
			Return col.GetConstraintString()
		End Function

		Protected Shared Function GetDefaultValue(ByVal col As StringColumn) As String
			Return col.DefaultValue
		End Function

		Protected Shared Function GetOperators(ByVal col As StringColumn) As StringOperators
			Return col.GetOperators()
		End Function

		#End Region

		#Region "Constructor"

		Public Sub New(ByVal columnNumber As Short, _
						ByVal internalName As String, _
					   ByVal columnName As String, _
					   ByVal tableDef As TableDefinition, _
					   ByVal size As Short, _
					   ByVal constraintString As String, _
					   ByVal operators As StringOperators)
			' The size, operators and constraint are set through setters that throw when
			' IsReadOnly is true, so they run while the column is still writable. An invalid size
			' or constraint string makes construction fail.
			MyBase.New(columnNumber, internalName, columnName, tableDef)
			ColumnValueType = CType(TypeCode.String, Global.System.TypeCode)
			SetSize(size)
			SetOperators(operators)
			SetConstraintString(constraintString)
			DisplayFormat = ""
		End Sub

		#End Region

		#Region "Protected methods"

		''' <summary>
		''' Iterate through the constraint string, filling in the Constraint values member.
		''' </summary>
		''' <param name="constraintString"></param>
		''' <remarks></remarks>
		Protected Function ParseConstraintString(ByVal constraintString As String) As ArrayList

			' The outer quotes are stripped and the list is split on quote-comma-quote separators,
			' with an optional space or N. For example, "N'a','b''c', N'd'" becomes "'a','b''c',
			' N'd'", then the inner text "a','b''c', N'd", split into a, b''c and d. Doubled
			' quotes are then collapsed to give b'c. A string shorter than two characters makes
			' Substring throw.
			If Len(constraintString) > 0 Then
				Dim constraintValues As ArrayList
				Try
					' Following code assumes that the constraint string starts with N.  This may not always
					' be true.
					If constraintString.StartsWith("N'") Then constraintString = constraintString.Substring(1)
					Dim constraints() As String = Regex.Split(constraintString.Substring(1, constraintString.Length - 2), "(?<=('')*)', ?N?'(?=('')*)")
					constraintValues = New ArrayList(constraints.Length)
					Dim s As String
					Dim objVal As Object
					Dim i As Integer
					For i = 0 To constraints.Length - 1
						s = constraints(i)
						objVal = ParseDatabaseValue(s.Replace("''", "'"))
						constraintValues.Add(objVal)
					Next i
					Return constraintValues
				Catch ex As Exception
					Throw ex
				End Try
			Else
				Return Nothing
			End If
		End Function

		''' <summary>
		''' The result is trimmed first, then gets at most one case change, chosen in the order
		''' upper, lower, title. Upper and lower use the invariant culture, while title case uses
		''' the current culture. With TrimToUpper, "  ab c " becomes "AB C". Nothing is returned
		''' unchanged.
		''' </summary>
		Protected Function PerformStringOperations(ByVal s As String) As String

			If Not (IsNothing(s)) Then
				If (GetOperators() And StringOperators.Trim) > 0 Then
					s = s.Trim()
				End If

				If (GetOperators() And StringOperators.ToUpper) > 0 Then
					s = s.ToUpper(CultureInfo.InvariantCulture)
				ElseIf (GetOperators() And StringOperators.ToLower) > 0 Then
					s = s.ToLower(CultureInfo.InvariantCulture)
				ElseIf (GetOperators() And StringOperators.ToTitle) > 0 Then
					s = CultureInfo.CurrentCulture.TextInfo.ToTitleCase(s)
				End If
			End If

			return s
		End Function

		#End Region

		#Region "Methods overriden from BaseColumn which are left abstract here"

		''' <summary>
		''' Nothing or an empty string becomes a null ColumnValue. Null or already-native values
		''' pass through unchanged, and anything else is wrapped as its ToString text. Nothing is
		''' returned if that conversion throws, and callers treat it as unconvertible.
		''' </summary>
		Public Overrides Function ConvertToNativeFormat(ByVal value As ColumnValue) As ColumnValue
			If IsNothing(value) OrElse value.IsEmptyString Then Return New ColumnValue(Nothing)

			If Not (value.IsNull OrElse IsColumnValueNativeFormat(value)) Then
				Try
					Dim s As String = value.ToString
					Return New ColumnValue(s)
				Catch
					Return Nothing
				End Try
			Else
				Return value
			End If
		End Function

		''' <summary>
		''' The value is valid only if it converts, and a null is accepted only when the column is
		''' not required. Otherwise the text must fit the size (size 3 rejects "abcd"), and when an
		''' allowed list exists the converted value must be found in it via ArrayList.Contains.
		''' </summary>
		Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean
			Dim preValue As ColumnValue = ConvertToNativeFormat(value)
			' We don't throw the exception here because we need the caller to be able to figure out the
			' format of the value it needs to provide.
			If IsNothing(preValue) Then Return False
			If preValue.IsNull Then
				Return Not IsRequired
			Else
				Dim s As String = preValue.ToString
				If s.Length > GetSize() Then Return False
				Dim values As ArrayList = GetConstraintValues()
				If Not IsNothing(values) AndAlso Not values.Contains(preValue) Then Return False
			End If
			Return True
		End Function

		''' <summary>
		''' The format is ignored. The empty check happens before the transforms, so with trimming
		''' on "   " yields an empty string rather than a null value.
		''' </summary>
		Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue
			If IsNothing(s) OrElse s = "" Then Return New ColumnValue(Nothing)
			s = PerformStringOperations(s)
			Return New ColumnValue(s)
		End Function

		''' <summary>
		''' A null or empty value is replaced by DefaultValue before conversion. The transforms are
		''' applied to the result, and the format argument is unused.
		''' </summary>
		Public Overrides Function FormatValue(ByVal value As ColumnValue, ByVal format As String) As String

			If IsNothing(value) OrElse value.IsNull OrElse value.ToString = "" Then value = New ColumnValue(DefaultValue)

			Dim newValue As ColumnValue = ConvertToNativeFormat(value)
			If IsNothing(newValue) Then Return Nothing
			Dim s As String = newValue.ToString
			s = PerformStringOperations(s)

			Return s
		End Function

		''' <summary>
		''' Null or empty input falls back to DefaultValue, and invalid input throws with a
		''' column-specific message. The transforms are not applied here. The value is returned as
		''' is when it is null or already DbDataSystemType; otherwise it is converted with
		''' ChangeType, and Nothing is returned if that fails.
		''' </summary>
		Public Overrides Function ToDatabaseValue(ByVal value As ColumnValue) As Object

			if IsNothing(value) OrElse (value.IsNull Or value.ToString = "") Then value = New ColumnValue(DefaultValue)

			Dim newValue As ColumnValue = ConvertToNativeFormat(value)
			If IsNothing(newValue) Then Return Nothing

			If Not IsValidValue(newValue) Then
				Dim msg As String = Base.Resources.RU.GetErrMsg_InvalidColumnValue(Me)
				Throw New ArgumentOutOfRangeException("value", value, msg)
			Else
				If newValue.IsNull OrElse newValue.ValueType Is DbDataSystemType Then
					Return newValue.Value
				Else
					Try
						Return Convert.ChangeType(newValue.Value, DbDataSystemType)
					Catch
						Return Nothing
					End Try
				End If
			End If

		End Function

		#End Region

	End Class

	#End Region ' END StringColumn class

	#Region "PasswordColumn class"

	''' <summary>
	''' Storage, parsing and validation are inherited from StringColumn. ToDisplayString ignores
	''' both value and format and always returns the masked-password resource text.
	''' </summary>
	<Serializable()> _
	Public Class PasswordColumn
		Inherits StringColumn

		Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
			Get
				Return BaseColumn.ColumnTypes.Password
			End Get
		End Property

		Public Sub New(ByVal columnNumber As Short, _
						ByVal internalName As String, _
					   ByVal columnName As String, _
					   ByVal tableDef As TableDefinition, _
					   ByVal size As Short, _
					   ByVal constraintString As String, _
					   ByVal operators As StringColumn.StringOperators)
			MyBase.New(columnNumber, internalName, columnName, tableDef, _
						size, constraintString, operators)
		End Sub

		Public Overrides Function ToDisplayString(ByVal value As ColumnValue, ByVal format As String) As String
			Return Base.Resources.RU.GetStdMsg(Base.Resources.RU.StdMsg.MaskedPasswordText)
		End Function

	End Class

	#End Region ' End PasswordColumn class

	#Region "PercentageColumn class"

	''' <summary>
	''' The escaped percent sign is a literal suffix, so the number is not multiplied by 100.
	''' DEFAULT_FORMAT shows 12.5 as "12.5%" with up to ten decimals, and the "0\%" display format
	''' shows 12.4 as "12%".
	''' </summary>
	<Serializable()> _
	Public Class PercentageColumn
		Inherits NumberColumn

		Public Const DEFAULT_FORMAT As String = "0.##########\%"

		Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
			Get
				Return BaseColumn.ColumnTypes.Percentage
			End Get
		End Property

		Public Sub New(ByVal columnNumber As Short, _
						ByVal internalName As String, _
					   ByVal columnName As String, _
					   ByVal tableDef As TableDefinition, _
					   ByVal precisionScale As String, _
					   ByVal constraintString As String)
			MyBase.New(columnNumber, internalName, columnName, tableDef, _
				precisionScale, constraintString)
			DisplayFormat = DEFAULT_FORMAT
			ToDisplayStringFormat = "0\%"
		End Sub

	End Class

	#End Region ' END PercentageColumn class

End Namespace
