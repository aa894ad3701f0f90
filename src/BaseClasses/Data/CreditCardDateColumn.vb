Namespace BaseClasses.Data

''' <summary>
''' Represents a Credit Card Date database column.  A Credit Card Date column contains a Date.
''' </summary>
''' <remarks>
''' </remarks>
<System.Serializable()> _
Public Class CreditCardDateColumn
	Inherits DateColumn

	''' <summary>
	''' "d" is the culture's short date pattern and is used for entry and parsing; the constructor
	''' sets "MM/yyyy" separately for read-only display.
	''' </summary>
	Public Const DEFAULT_FORMAT As String = "d"

    Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
        Get
            Return BaseColumn.ColumnTypes.Credit_Card_Date
        End Get
    End Property

	''' <summary>
    ''' Creates a new instance of the CreditCardDateColumn class
    ''' </summary>
    ''' <param name="columnNumber">Database column number</param>
    ''' <param name="internalName">Column's internal name; must be unique in the table</param>
    ''' <param name="columnName">Actual column name</param>
    ''' <param name="labelText">Default value to be returned by the Label property</param>
	''' <param name="tableDef">TableDefinition that defines the table that contains this column.</param>
	''' <remarks>
	''' </remarks>
	Public Sub New(ByVal columnNumber As Short, ByVal internalName As String, ByVal columnName As String, _
	  ByVal tableDef As TableDefinition, ByVal labelText As String)

        MyBase.New(columnNumber, internalName, columnName, tableDef, labelText)
            'set defaults
            Me.DisplayFormat = CreditCardDateColumn.DEFAULT_FORMAT
            ' Read-only text shows only month and year, so the day and time held in the stored
            ' value are not shown.
            Me.ToDisplayStringFormat = "MM/yyyy"

    End Sub

    ''' <summary>
    ''' Returns a copy of this column
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Clone() As Object

        Dim cloneColumn As CreditCardDateColumn

        cloneColumn = New CreditCardDateColumn(Number, InternalName, Name, Me.TableDefinition, "")
        ' This runs after the constructor has set the "d" and "MM/yyyy" defaults, so anything it
        ' assigns from this column replaces those defaults.
        cloneColumn.InitializePropertiesFromColumn(Me)

        Return cloneColumn

    End Function

#Region "Utility Methods"

    ''' <summary>
    ''' Parse the string value into an object of the specified type, using the default format string.
    ''' The default format string is CreditCardDateColumn.DEFAULT_FORMAT ("d").
    ''' </summary>
    ''' <param name="columnName"></param>
    ''' <param name="value"></param>
    ''' <param name="outType"></param>
    ''' <returns></returns>
    Public Shared Shadows Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode) As Object
        ' Shadows DateColumn's overload of the same signature, so a call made through this class
        ' parses with "d" instead of DateColumn's "O".
        Return ParseVal(columnName, value, outType, CreditCardDateColumn.DEFAULT_FORMAT)
    End Function

    ''' <summary>
    ''' Parse the string value into an object of the specified type, using the given format string.
    ''' </summary>
    ''' <param name="columnName"></param>
    ''' <param name="value"></param>
    ''' <param name="outType"></param>
    ''' <param name="format"></param>
    ''' <returns></returns>
    Public Shared Shadows Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode, ByVal format As String) As Object
        Return DateColumn.ParseVal(columnName, value, outType, format)
    End Function

    ''' <summary>
    ''' Formats the value for display, using the DEFAULT_FORMAT ("d").
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Public Overloads Shared Function FormatVal(ByVal value As Object) As String
        ' The same applies to display: "d" is used here, where DateColumn.FormatVal(value) uses
        ' "O".
        Return FormatVal(value, CreditCardDateColumn.DEFAULT_FORMAT)
    End Function

    ''' <summary>
    ''' Formats the value for display, using the given format. This function should only be called
    ''' for string or date columns.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="format"></param>
    ''' <returns></returns>
    Public Overloads Shared Function FormatVal(ByVal value As Object, ByVal format As String) As String
        Return DateColumn.FormatVal(value, format)
    End Function

#End Region

End Class

End Namespace
