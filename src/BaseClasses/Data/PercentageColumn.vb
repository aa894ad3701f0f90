Option Strict On
Option Explicit On

Imports System

Imports BaseClasses.Resources

Namespace BaseClasses.Data

	''' <summary>
	''' Provides the database representation for a Percentage column.
	''' </summary>


	<Serializable()> _
	Public Class PercentageColumn
		Inherits NumberColumn
		''' <summary>
		''' The backslash makes the percent sign a literal, so .NET custom numeric formatting
		''' appends it without scaling. Up to ten decimals are kept, so 12.5 formats as "12.5%".
		''' </summary>
		Public Const DEFAULT_FORMAT As String = "0.##########" + "\%" ' Default to 10 precision

		Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
			Get
				Return BaseColumn.ColumnTypes.Percentage
			End Get
		End Property

#Region "Constructors"

		Public Sub New(ByVal columnNumber As Short, ByVal internalName As String, ByVal columnName As String, ByVal tableDef As TableDefinition, ByVal precisionScale As String, ByVal constraintString As String, ByVal labelText As String)
      MyBase.New(columnNumber, internalName, columnName, tableDef, precisionScale, constraintString, labelText)

			Me.DisplayFormat = DEFAULT_FORMAT
			' Display strings show no decimal places.
			Me.ToDisplayStringFormat = "0" + "\%"
		End Sub

#End Region

		''' <summary>
		''' Gets a duplicate, unbound instance of the current PercentageColumn.
		''' That instance can then be added to a Table object using the appropriate add method.
		''' <seealso cref="Table.Columns"></seealso>
		''' </summary>
		''' <returns>A new, unbound PercentageColumn instance</returns>
		''' <remarks></remarks>
		Public Overrides Function Clone() As Object
			Dim newColumn As PercentageColumn
			Dim precisionScale As String = ""
			' For example, precision 18 and scale 2 give "18.2". Precision, Scale and EnforceScale
			' are also copied directly below.
			precisionScale = Me.Precision.ToString & "." & Me.Scale.ToString
			newColumn = New PercentageColumn(Me.Number, Me.InternalName, Me.Name, Me.TableDefinition, precisionScale, GetConstraintString, "")
			newColumn.Precision = Me.Precision
			newColumn.Scale = Me.Scale
			newColumn.EnforceScale = Me.EnforceScale
			newColumn.InitializePropertiesFromColumn(Me)
			Return newColumn

		End Function

		Public Overrides Function FormatValue(ByVal value As ColumnValue, ByVal format As String) As String
			' Modified this method not only for the percentage column but also for the ToDisplayString()

			If IsNothing(format) Then
				' Only Nothing falls back to DisplayFormat; an empty format is passed on
				' unchanged.
				format = DisplayFormat
			End If

			' Escaped percent signs are unescaped before the base formatter sees them, so "0\%"
			' becomes "0%".
			format = format.Replace("\%", "%")

			Return MyBase.FormatValue(value, format)
		End Function

		' Here we are doing some duplicate code because are
		' trying to optimize performance and using a shared method
		' causes needless object instantiation

		Public Shared Shadows Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode) As Object
			' Shared overloads have no instance, so they use DEFAULT_FORMAT rather than a column's
			' DisplayFormat.
			Return PercentageColumn.ParseVal(columnName, value, outType, DEFAULT_FORMAT)
		End Function

		Public Shared Shadows Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode, ByVal format As String) As Object
			Return NumberColumn.ParseVal(columnName, value, outType, format)
		End Function

		Public Shared Shadows Function FormatVal(ByVal value As Object) As String
			Return PercentageColumn.FormatVal(value, DEFAULT_FORMAT)
		End Function

		Public Shared Shadows Function FormatVal(ByVal value As Object, ByVal format As String) As String
			Return NumberColumn.FormatVal(value, format)
		End Function

		' End of duplicate code
	End Class
End Namespace
