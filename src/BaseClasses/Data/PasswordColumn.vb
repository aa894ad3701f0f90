Option Strict On
Option Explicit On

Imports System

Imports BaseClasses.Resources

Namespace BaseClasses.Data

	''' <summary>
	''' Provides the database representation for a Password column.
	''' </summary>

	<Serializable()> _
	Public Class PasswordColumn
		Inherits BaseClasses.Data.StringColumn


		Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
			Get
				Return BaseColumn.ColumnTypes.Password
			End Get
		End Property

#Region "Constructors"

		''' <summary>
		''' Size must lie between StringColumn.MIN_SIZE and MAX_SIZE, and the constraint string must
		''' parse, or the base constructor throws.
		''' </summary>
		Public Sub New(ByVal columnNumber As Short, ByVal internalName As String, ByVal columnName As String, ByVal tableDef As TableDefinition, ByVal size As Integer, ByVal constraintString As String, ByVal operators As StringColumn.StringOperators, ByVal labelText As String)
			MyBase.New(columnNumber, internalName, columnName, tableDef, size, constraintString, operators, labelText)
		End Sub

#End Region

		''' <summary>
		''' Gets a duplicate, unbound instance of the current PasswordColumn.
		''' That instance can then be added to a Table object using the appropriate add method.
		''' <seealso cref="Table.Columns"></seealso>
		''' </summary>
		''' <returns>A new, unbound PasswordColumn instance</returns>
		''' <remarks></remarks>
		Public Overrides Function Clone() As Object
			Dim newColumn As New PasswordColumn(Me.Number, Me.InternalName, Me.Name, Me.TableDefinition, Me.GetSize, Me.GetConstraintString, Me.GetOperators, "")
			newColumn.InitializePropertiesFromColumn(Me)

			Return newColumn
		End Function

		''' <summary>
		''' Whatever the value or format, the result comes from FormatVal, so it is always the
		''' masked password text.
		''' </summary>
		Public Overrides Function ToDisplayString(ByVal value As ColumnValue, ByVal format As String) As String

			Dim val As String = value.ToString()
			Return FormatVal(val, format)

		End Function

		' Here we are doing some duplicate code because are
		' trying to optimize performance and using a shared method
		' causes needless object instantiation

		Public Shared Shadows Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode) As Object
			Return PasswordColumn.ParseVal(columnName, value, outType, Nothing)
		End Function

		''' <summary>
		''' The text is returned unchanged; outType and format are not used.
		''' </summary>
		Public Shared Shadows Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode, ByVal format As String) As Object

			Return value

		End Function

		Public Shared Shadows Function FormatVal(ByVal value As Object) As String
			Return PasswordColumn.FormatVal(value, Nothing)
		End Function

		Public Shared Shadows Function FormatVal(ByVal value As Object, ByVal format As String) As String
			' The value is never read, so no stored password can appear in display output.
			Return BaseClasses.Resources.RU.GetStdMsg(RU.StdMsg.MaskedPasswordText)
		End Function

		' End of duplicate code
	End Class
End Namespace
