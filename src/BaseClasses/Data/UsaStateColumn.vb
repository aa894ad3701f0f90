' Describes a string column for US states, whose native value is a two-letter uppercase
' abbreviation resolved through a shared UsaStates lookup. ConvertToNativeFormat is used by the
' validation, parsing, formatting and database methods. It searches by abbreviation for inputs
' under three characters and by full name otherwise, and accepts a result only when exactly one
' state matches. Display uses the full name by default. What the database stores depends on the
' declared size: columns narrower than "mississippi" store the abbreviation and are widened to 50,
' while OriginalSize remembers the declared size for IsValidDbFormat.
Option Strict On
Option Explicit On

Imports BaseClasses.Resources
Imports BaseClasses.Utils

Namespace BaseClasses.Data

	<Serializable()> _
	Public Class UsaStateColumn
		Inherits StringColumn

		''' <summary>
		''' Remains -1 unless the constructor widens a short column. The OriginalSize getter then
		''' falls back to the current size.
		''' </summary>
		Private _OriginalSize As Integer = -1
		''' <summary>
		''' A single lookup object shared by every instance and used for all state searches.
		''' </summary>
		Private Shared ReadOnly usaStatesObj As New UsaStates

		Public Const DEFAULT_FORMAT As String = ""
		Public Const STATE_FORMAT_SHORT As String = "s"
		Public Const STATE_FORMAT_LONG As String = "S"

		' If the column size is less than this length, the state
		' is stored in Short Format.
		Private Shared ReadOnly Property LongFormatColumnSizeBoundary() As Integer
			Get
				' Evaluates to 11. The constructor and IsValidDbFormat compare the declared size
				' with this value.
				Return "mississippi".Length
			End Get
		End Property

		Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
			Get
				Return ColumnTypes.USA_State
			End Get
		End Property

		Private Property OriginalSize() As Integer
			Get
				' Any value below 1, which the setter stores as -1, means the size was never
				' changed, so the current size is reported.
				If _OriginalSize < 1 Then
					Return Me.GetSize()
				End If
				Return _OriginalSize
			End Get
			Set(ByVal Value As Integer)
				If Value < 1 Then
					Value = -1
				End If
				Me._OriginalSize = Value
			End Set
		End Property

		Public Sub New(ByVal columnNumber As Short, ByVal internalName As String, ByVal columnName As String, ByVal tableDef As TableDefinition, ByVal size As Integer, ByVal constraintString As String, ByVal operators As StringColumn.StringOperators, ByVal labelText As String)
			MyBase.New(columnNumber, internalName, columnName, tableDef, size, constraintString, operators, labelText)
			Me.DisplayFormat = STATE_FORMAT_LONG
			' Check if Size is less than 'LongFormatColumnSizeBoundary'
			If size < LongFormatColumnSizeBoundary Then
				' A column declared at size 2, for example, gets DbFormat "s", OriginalSize 2 and
				' size 50.
				Me.DbFormat = STATE_FORMAT_SHORT
				Me.OriginalSize = Me.GetSize()
				' Therefore the Column Size will be set to 50.
				Me.SetSize(50)
			Else
				Me.DbFormat = STATE_FORMAT_LONG
			End If
		End Sub

		Public Overrides Function Clone() As Object
			Dim newColumn As New UsaStateColumn(Me.Number, Me.InternalName, Me.Name, Me.TableDefinition, Me.GetSize(), Me.GetConstraintString(), Me.GetOperators(), "")
			' The clone's constructor receives the already widened size of 50, which is not below
			' 11, so the declared size has to be copied over explicitly.
			newColumn.OriginalSize = Me.OriginalSize
			newColumn.InitializePropertiesFromColumn(Me)
			Return newColumn
		End Function

		Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean
			Dim valueStr As String
			Dim states As String()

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

			valueStr = value.ToString()
			' Get a list of states matching input value.
			states = usaStatesObj.GetStateList(StringUtils.InvariantUCase(Trim(valueStr)), UsaStates.usstate_search_type.abbreviation, UsaStates.usstate_return_type.abbreviation)

			' Check if a validate list is returned and only one state was returned
			If Not IsNothing(states) AndAlso states.Length = 1 Then
				Return True
			End If

			Return False

		End Function

		Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue
			Dim states As String()
			Dim state As String

			Try
				If IsNothing(s) Then
					Return New ColumnValue(Nothing)
				End If

				s = StringUtils.InvariantUCase(Trim(s))
				states = Nothing
				state = Nothing
				If s.Length = 0 Then
					Return New ColumnValue(Nothing)
				End If

				' Only exactly two characters triggers an abbreviation search here.
				' ConvertToNativeFormat uses fewer than three characters, so a one-letter input is
				' searched by full name in this method.
				If s.Length = 2 Then
					states = usaStatesObj.GetStateList(s, UsaStates.usstate_search_type.abbreviation, UsaStates.usstate_return_type.abbreviation)

					If Not IsNothing(states) AndAlso states.Length = 1 Then
						state = states(0)
					End If
				Else
					states = usaStatesObj.GetStateList(s, UsaStates.usstate_search_type.full_name, UsaStates.usstate_return_type.abbreviation)
					If Not IsNothing(states) AndAlso states.Length = 1 Then
						state = states(0)
					End If
				End If

				If Not IsNothing(state) Then
					Return Me.ConvertToNativeFormat(New ColumnValue(state))
				End If

				' If no single state matches, the uppercased text goes to the base parse
				' unchanged, and validation rejects it later.
				Return MyBase.ParseValue(s, format)
			Catch ex As Exception
				Throw New Exception(RU.GetErrMsg_InvalidColumnValue(Me))
			End Try
		End Function

		Public Overrides Function FormatValue(ByVal value As ColumnValue, ByVal format As String) As String
			Dim internalState As String
			Dim outputStates As String()

			If IsNothing(format) Then
				' A Nothing format means DisplayFormat, which the constructor sets to the
				' full-name format "S".
				format = Me.DisplayFormat
			End If

			If IsNothing(value) OrElse value.IsNull OrElse value.ToString() = "" Then
				' Empty or null values are shown as the column's default value instead.
				value = New ColumnValue(Me.DefaultValue)
			End If

			' convert value to native format
			value = Me.ConvertToNativeFormat(value)

			If IsNothing(value) OrElse value.IsNull Then
				Return MyBase.FormatValue(value, format)
			End If

			internalState = StringUtils.InvariantUCase(Trim(value.ToString()))
			outputStates = Nothing

			' The comparison is case-sensitive: "s" returns the abbreviation and "S" the full
			' name. Any other format, including the empty DEFAULT_FORMAT, falls through to the
			' base formatter.
			Select Case format
				Case STATE_FORMAT_SHORT
					outputStates = usaStatesObj.GetStateList(internalState, UsaStates.usstate_search_type.abbreviation, UsaStates.usstate_return_type.abbreviation)
				Case STATE_FORMAT_LONG
					outputStates = usaStatesObj.GetStateList(internalState, UsaStates.usstate_search_type.abbreviation, UsaStates.usstate_return_type.full_name)
				Case Else
					Exit Select
			End Select

			If Not outputStates Is Nothing AndAlso outputStates.Length = 1 Then
				Return Me.PerformStringOperations(outputStates(0))
			End If

			Return MyBase.FormatValue(value, format)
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
			End If

			' Formatting with DbFormat stores the abbreviation for short columns and the full name
			' for the others.
			Return Me.FormatValue(nvalue, Me.DbFormat)

		End Function

		Public Overrides Function ParseDatabaseValue(ByVal value As Object) As ColumnValue
			Dim tempVal As ColumnValue = MyBase.ParseDatabaseValue(value)
			If Not IsNothing(tempVal) Then
				' Database text goes through the same abbreviation-or-name resolution as user
				' input.
				Return Me.ParseValue(tempVal.ToString())
			End If
			Return Nothing
		End Function

		Public Overrides Function ConvertToNativeFormat(ByVal value As ColumnValue) As ColumnValue
			Dim internalValue As String
			Dim states As String()
			Dim st As String

			value = MyBase.ConvertToNativeFormat(value)

			' Check if Column value is nothing
			If IsNothing(value) Then
				Return Nothing
			End If

			' Check if column value is in native format
			If Not IsColumnValueNativeFormat(value) Then
				internalValue = value.ToString()

				If Trim(internalValue).Length < 1 Then
					value = New ColumnValue(Nothing)
				Else
					' Matches Text to State
					Dim searchType As UsaStates.usstate_search_type
					' For example, "tx" is searched as an abbreviation and "Texas" as a full name.
					' Both are uppercased first.
					If Len(Trim(internalValue)) < 3 Then
						searchType = UsaStates.usstate_search_type.abbreviation
					Else
						searchType = UsaStates.usstate_search_type.full_name
					End If

					states = usaStatesObj.GetStateList(StringUtils.InvariantUCase(Trim(internalValue)), searchType, UsaStates.usstate_return_type.abbreviation)

					' An ambiguous or unknown name gives Nothing, which callers treat as invalid.
					If IsNothing(states) OrElse states.Length <> 1 Then
						value = Nothing
					Else
						st = StringUtils.InvariantUCase(Trim(states(0)))
						value = New ColumnValue(st)
					End If
				End If
				' Makes sure whatever came back from the lookup really is two characters before it
				' is accepted as native.
				If Not IsNothing(value) AndAlso Not Me.IsColumnValueNativeFormat(value) Then
					Return Nothing
				End If
			End If
			Return value
		End Function

		Public Overrides Function IsColumnValueNativeFormat(ByVal value As ColumnValue) As Boolean
			Dim s As String
			If Not MyBase.IsColumnValueNativeFormat(value) Then
				Return False
			End If
			If value.IsNull Then
				Return True
			End If
			s = CType(value.ToString(), String)
			' Any two-character string counts as native without a lookup, so an unknown code such
			' as "ZZ" only fails later, in IsValidValue.
			If Not Len(s) = 2 Then ' 2-letter state abbreviations only for now
				Return False
			End If
			Return True
		End Function

		Public Overrides Function IsValidDbFormat(ByVal format As String) As Boolean
			Select Case format
				Case STATE_FORMAT_LONG
					' Not enough room in database to support FullName -- this is a display-only format.
					If Me.OriginalSize < LongFormatColumnSizeBoundary Then
						Return False
					End If
			End Select
			Return MyBase.IsValidDbFormat(format)
		End Function
	End Class

End Namespace
