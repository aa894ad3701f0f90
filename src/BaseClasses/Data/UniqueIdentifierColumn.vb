' Holds Guid values for a column, accepting strings, SqlGuid and binary input and turning each
' into a System.Guid through ConvertToNativeFormat. IsValidValue, FormatValue and ToDatabaseValue
' all call that method first, and they read its Nothing result as "not a usable Guid" instead of
' catching exceptions. ParseValue turns user text into a Guid value. ToDatabaseString passes the
' result of ToDatabaseValue to the adapter's encoder.
Option Strict On
Option Explicit On

Imports System

Imports BaseClasses.Resources


Namespace BaseClasses.Data

	''' <summary>
	''' Provides the database representation for a Unique_Identifier column.
	''' </summary>

	<Serializable()> _
	Public Class UniqueIdentifierColumn
		Inherits BaseColumn
		''' <summary>
		''' This is a Shared field, not a constant, so reassigning it changes the display format of
		''' columns built afterwards and the extra case accepted by IsValidDisplayFormat.
		''' </summary>
		Public Shared DEFAULT_FORMAT As String = ""
		Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
			Get
				Return BaseColumn.ColumnTypes.Unique_Identifier
			End Get
		End Property

		Public Sub New(ByVal columnNumber As Short, ByVal internalName As String, ByVal columnName As String, ByVal tableDef As TableDefinition, ByVal labelText As String)
			MyBase.New(columnNumber, internalName, columnName, tableDef, labelText)

			' Guid has no TypeCode of its own, so values are typed as Object.
			Me.ColumnValueType = System.TypeCode.Object
			Me.DisplayFormat = UniqueIdentifierColumn.DEFAULT_FORMAT
		End Sub

		''' <summary>
		''' Gets a duplicate, unbound instance of the current UniqueIdentifierColumn.
		''' That instance can then be added to a Table object using the appropriate add method.
		''' <seealso cref="Table.Columns"></seealso>
		''' </summary>
		''' <returns>A new, unbound UniqueIdentifierColumn instance</returns>
		''' <remarks></remarks>
		Public Overrides Function Clone() As Object

			Dim newColumn As New UniqueIdentifierColumn(Me.Number, Me.InternalName, Me.Name, Me.TableDefinition, "")
			newColumn.InitializePropertiesFromColumn(Me)

			Return newColumn
		End Function


		Public Overrides Function IsValidDisplayFormat(ByVal format As String) As Boolean
			Select Case format
				' N, D, B and P are Guid.ToString specifiers; any other text, such as "X", returns
				' False.
				Case Nothing, "", "N", "D", "B", "P", DEFAULT_FORMAT
					Return True
				Case Else
					Return False
			End Select
		End Function

		Public Overrides Function IsColumnValueNativeFormat(ByVal value As ColumnValue) As Boolean
			' A null value counts as native, so ConvertToNativeFormat hands null values back
			' unchanged.
			If Not IsNothing(value) AndAlso (value.IsNull OrElse TypeOf (value.Value) Is System.Guid) Then
				Return True
			End If

			Return False
		End Function

		Public Overrides Function ConvertToNativeFormat(ByVal value As ColumnValue) As ColumnValue
			Dim result As System.Guid
			If IsNothing(value) Then
				Return Nothing
			End If

			If IsColumnValueNativeFormat(value) Then
				Return value
			End If

			Try
				' An empty string gives Nothing, so IsValidValue reports False and ToDatabaseValue
				' returns Nothing.
				If value.IsNull OrElse value.IsEmptyString Then
					Return Nothing
				End If

				If TypeOf (value.Value) Is System.Data.SqlTypes.SqlGuid Then
					Dim sqlGuid As System.Data.SqlTypes.SqlGuid = _
											CType(value.Value, System.Data.SqlTypes.SqlGuid)
					If sqlGuid.IsNull Then
						Return Nothing
					End If
					result = CType(sqlGuid, System.Guid)
				ElseIf value.IsValueTypeString() Then
					result = New System.Guid(value.ToString())
				ElseIf value.IsValueTypeBinary() Then
					' The Guid byte-array constructor needs exactly 16 bytes; any other length
					' throws and is caught below.
					result = New System.Guid(value.ToBinary())
				Else
					result = New System.Guid(value.ToString())
				End If

				' Tagging the result as Object lets later calls see a Guid and skip reconversion.
				Return New ColumnValue(result, System.TypeCode.Object)
			Catch
				Return Nothing
			End Try
		End Function

		Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean
			value = Me.ConvertToNativeFormat(value)
			If IsNothing(value) Then
				Return False
			ElseIf (value.IsNull) Then
				Return Not (Me.IsRequired)
			Else
				Try
					' The value is round-tripped through its 32-digit "N" text into SqlGuid, and
					' any exception means invalid.
					Dim guidValue As System.Guid = value.ToGuid()
					Dim sqlGuid As System.Data.SqlTypes.SqlGuid = _
											System.Data.SqlTypes.SqlGuid.Parse(guidValue.ToString("N"))
					Return True
				Catch
					Return False
				End Try
			End If
		End Function

		Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue
			Dim sLen As Integer
			Try
				sLen = Len(s)
				' Empty or missing text means "no value" and gives a null value, not an error.
				If sLen < 1 Then
					Return New ColumnValue(Nothing, System.TypeCode.Object)
				End If

				' The shortest text Guid accepts is 32 hex digits, so shorter input such as "1234"
				' returns Nothing without trying to parse.
				If sLen < 32 Then
					Return Nothing
				End If

				Try
					' A format error is swallowed here and gives Nothing at the end, so the outer
					' handler only sees other failures.
					Dim guidValue As New System.Guid(s)
					Return New ColumnValue(guidValue, System.TypeCode.Object)
				Catch ex As System.Exception
					' Either it's the wrong length, or the characters are out of range
				End Try
				Return Nothing
			Catch e As System.Exception
				Throw New Exception(BaseClasses.Resources.RU.GetErrMsg_InvalidColumnValue(Me))
			End Try
		End Function

		Public Overrides Function FormatValue(ByVal value As ColumnValue, ByVal format As String) As String
			If IsNothing(format) Then
				format = Me.DisplayFormat
			End If

			' If the value is null, bail out now
			If (IsNothing(value) OrElse value.IsNull()) Then
				Return Nothing
			End If

			Dim tvalue As ColumnValue = Me.ConvertToNativeFormat(value)
			If (IsNothing(tvalue) OrElse tvalue.IsNull) Then
				Return Nothing
			End If

			' This cast holds because ConvertToNativeFormat returns only Guid values or nulls, and
			' nulls were rejected above.
			Dim b As System.Guid = CType(tvalue.Value, System.Guid)
			' An empty format gives the hyphenated "D" form, while "N" gives 32 digits with no
			' hyphens.
			Dim formattedString As String = b.ToString(format)
			Return formattedString
		End Function


		Public Overrides Function ToDatabaseString(ByVal value As ColumnValue, ByVal generationArgs As BaseClasses.Data.SqlProvider.SqlGenerationArgs) As String
			If generationArgs Is Nothing Then
				Throw New ArgumentNullException("generationArgs")
			End If

			Dim adapter As IRelationalDataAdapter = generationArgs.Adapter
			If adapter Is Nothing Then
				Throw New ArgumentNullException("The adapter is nothing.")
			End If

			Dim encoder As IAdapterSqlFragmentEncoder = generationArgs.Encoder
			If (encoder Is Nothing) Then
				Throw New ArgumentNullException("The encoder is nothing.")
			End If

			Dim dbValue As Object = ToDatabaseValue(value)
			If IsNothing(dbValue) Then
				' Null or unconvertible input is written as a null string literal, encoded as
				' Unicode or not according to the column's DbDataType.
				Return encoder.Encode(CStr(Nothing), Data.DataTypes.IsDbTypeUnicodeString(Me.DbDataType), adapter)
			End If

			Return encoder.Encode(CType(dbValue, Guid), adapter)
		End Function

		Public Overrides Function ToDatabaseValue(ByVal value As ColumnValue) As Object
			value = Me.ConvertToNativeFormat(value)
			If IsNothing(value) Then
				Return Nothing
			End If
			Dim dbValue As Object = value.Value
			Return dbValue
		End Function

		Public Overrides Function ParseDatabaseValue(ByVal value As Object) As ColumnValue
			' Nothing and DBNull both become an Object-typed null value before base parsing runs.
			If IsNothing(value) OrElse IsDBNull(value) Then
				Return New ColumnValue(Nothing, System.TypeCode.Object)
			End If

			Return MyBase.ParseDatabaseValue(value)
		End Function

	End Class

End Namespace
