Option Strict On
Option Explicit On

Imports System
Imports System.Drawing

Imports BaseClasses.Resources


Namespace BaseClasses.Data

	''' <summary>
	''' Column for the select-all wildcard. It carries no data: every value is valid, parsing yields
	''' Nothing, formatting yields "" and the database value is Nothing.
	''' </summary>
	<Serializable()> _
	Public Class StarColumn
		Inherits BaseColumn

		Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
			Get
				Return BaseColumn.ColumnTypes.Star
			End Get
		End Property

#Region "Constructors"


		Public Sub New(ByVal columnNumber As Short, ByVal internalName As String, ByVal columnName As String, ByVal tableDef As TableDefinition, ByVal labelText As String)
			MyBase.New(columnNumber, internalName, columnName, tableDef, labelText)

			Me.ColumnValueType = System.TypeCode.Char
			Me.CodeName = internalName
			' The display format is the literal "*".
			Me.DisplayFormat = "*"
		End Sub

#End Region

		''' <summary>
		''' Gets a duplicate, unbound instance of the current StarColumn.
		''' That instance can then be added to a Table object using the appropriate add method.
		''' <seealso cref="Table.Columns"></seealso>
		''' </summary>
		''' <returns>A new, unbound StarColumn instance</returns>
		''' <remarks></remarks>
		Public Overrides Function Clone() As Object
			Dim newColumn As New StarColumn(Me.Number, Me.InternalName, Me.Name, Me.TableDefinition, "")
			newColumn.InitializePropertiesFromColumn(Me)

			Return newColumn
		End Function

		Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean
			Return True
		End Function

		Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue
			' Returns Nothing, not a null ColumnValue, so callers must allow for that.
			Return Nothing
		End Function

		Public Overrides Function FormatValue(ByVal value As ColumnValue, ByVal format As String) As String
			Return ""
		End Function
		Public Overrides Function ToDatabaseValue(ByVal value As ColumnValue) As Object
			Return Nothing
		End Function

	End Class

End Namespace
