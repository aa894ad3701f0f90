Imports BaseClasses.Utils

Namespace BaseClasses.Data

''' <summary>
''' Represents a Currency database column.  A Currency column contains monetary amounts.
''' </summary>
''' <remarks>
''' </remarks>
<System.Serializable()> _
Public Class CurrencyColumn
    Inherits NumberColumn

#Region "Constants"

    ''' <summary>
    ''' The display format is empty; read-only display uses "C", the culture's currency format,
    ''' which the constructor sets.
    ''' </summary>
    Public Const DEFAULT_FORMAT As String = ""
#End Region


    Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
        Get
            Return BaseColumn.ColumnTypes.Currency
        End Get
    End Property

    ''' <summary>
    ''' Creates a new instance of the CurrencyColumn class
    ''' </summary>
    ''' <param name="columnNumber"></param>
    ''' <param name="internalName"></param>
    ''' <param name="columnName"></param>
    ''' <param name="tableDef"></param>
    ''' <param name="precisionScale"></param>
    ''' <param name="constraintString"></param>
    ''' <param name="labelText"></param>
    ''' <remarks>
    ''' </remarks>
    Public Sub New(ByVal columnNumber As Short, ByVal internalName As String, ByVal columnName As String, ByVal tableDef As TableDefinition,
        ByVal precisionScale As String, ByVal constraintString As String, ByVal labelText As String)

        MyBase.New(columnNumber, internalName, columnName, tableDef, precisionScale, constraintString, labelText)

            'set defaults
            Me.DisplayFormat = CurrencyColumn.DEFAULT_FORMAT
            Me.ToDisplayStringFormat = "C"

    End Sub

    Public Overrides Function Clone() As Object

        Dim format As String = ""
            ' Precision and scale are rebuilt as "precision.scale", so 10 and 2 give "10.2", the
            ' string form the constructor takes.
            format = Me.Precision.ToString() & "." & Me.Scale.ToString()

            Dim cloneColumn As New CurrencyColumn(Number, InternalName, Name, Me.TableDefinition, format, GetConstraintString(), "")

            ' They are assigned again here together with EnforceScale, which the constructor does
            ' not take.
            cloneColumn.Precision = Precision
            cloneColumn.Scale = Scale
            cloneColumn.EnforceScale = EnforceScale

            cloneColumn.InitializePropertiesFromColumn(Me)

            Return cloneColumn

    End Function

#Region "Value Accessors"

    ''' <summary>
    ''' Parses a string to create a ColumnValue
    ''' </summary>
    ''' <param name="s">The string from which to create the value</param>
    ''' <param name="format"></param>
    ''' <returns>A ColumnValue instance</returns>
    ''' <remarks>
    ''' 
    ''' Expects strings of these arbitrary formats:
    ''' 
    ''' $(123.34)
    ''' (134.3)
    ''' (
    ''' (128.2$)
    ''' $(192.33)
    ''' 
    ''' All of which are amounts.
    ''' 
    ''' </remarks>
    Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue
        Dim multiple As Decimal = decimal.One

        ' Only text wrapped in parentheses at both ends is negated here, so "(134.3)" becomes
        ' -134.3. "$(123.34)" does not start with "(" and goes to the base parser as is.
        If (Not s Is Nothing) AndAlso (s.StartsWith("(", StringComparison.InvariantCulture) And s.EndsWith(")", StringComparison.InvariantCulture)) Then
            'If the string is (), then assume it's a negative value.
            ' Strip out the () to find the number value.
            s = s.Substring(1, s.Length - 2)
            multiple = decimal.MinusOne
        End If

        Dim value As ColumnValue = MyBase.ParseValue(s, format)
        If (multiple = Decimal.MinusOne) Then
            Try
                ' If the base parse gave null or a non-decimal value, negation fails and the value
                ' becomes Nothing rather than raising.
                value.Value = decimal.Multiply(multiple, CDec(value.Value))
            Catch ex As Exception
                value.Value = Nothing
            End Try
        End If

        Return value
    End Function

#End Region

#Region "Utility Methods"

    ''' <summary>
    ''' Parse the string value into an object of the specified type, using the default format string.
    ''' The default format string is "C".
    ''' </summary>
    ''' <param name="columnName"></param>
    ''' <param name="value"></param>
    ''' <param name="outType"></param>
    ''' <returns></returns>
    Public Shared Shadows Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode) As Object
        ' Shadows the base overload so that parsing through this class defaults to "C".
        Return ParseVal(columnName, value, outType, "C")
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
		Return NumberColumn.ParseVal(columnName, value, outType, format)
	End Function

    ''' <summary>
    ''' Formats the value for display, using the format "C".
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Public Overloads Shared Function FormatVal(ByVal value As Object) As String
        Return FormatVal(value, "C")
    End Function

    ''' <summary>
    ''' Formats the value for display, using the given format. This function should only be called
    ''' for numeric columns.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="format"></param>
    ''' <returns>The value, formatted for display</returns>
    Public Overloads Shared Function FormatVal(ByVal value As Object, ByVal format As String) As String
        Return NumberColumn.FormatVal(value, format)
    End Function

#End Region

End Class

End Namespace
