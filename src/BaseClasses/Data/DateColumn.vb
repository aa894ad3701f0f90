Imports BaseClasses.Utils
Imports BaseClasses.Resources

Namespace BaseClasses.Data

''' <summary>
''' Represents a Date database column.  A Date column contains a Date and Time value.
''' </summary>
''' <remarks>
''' </remarks>
<System.Serializable()> _
Public Class DateColumn
    Inherits BaseColumn

    Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
        Get
            Return BaseColumn.ColumnTypes.Date
        End Get
    End Property

    Public Overloads Overrides Function IsValidDisplayFormat(ByVal format As String) As Boolean
        ' DisplayFormat and ToDisplayStringFormat are checked with different flags of
        ' DateParser.IsValidDateFormat.
        Return DateParser.IsValidDateFormat(format, True)
    End Function

    Public Overloads Overrides Function IsValidToDisplayStringFormat(ByVal format As String) As Boolean
        Return DateParser.IsValidDateFormat(format, False)
    End Function

    ''' <summary>
    ''' "O" is the round-trip pattern, so the default display keeps the full date and time.
    ''' </summary>
    Public Const DEFAULT_FORMAT As String = "O"

    Private _Format As String = ""

    ''' <summary>
    ''' Creates a new instance of the DateColumn class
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
            Me.DisplayFormat = DateColumn.DEFAULT_FORMAT
            ' Read-only display uses the short date "d" and drops the time.
            Me.ToDisplayStringFormat = "d"
            Me.ColumnValueType = System.TypeCode.DateTime

    End Sub

    ''' <summary>
    ''' Returns a copy of this column
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Clone() As Object

        Dim cloneColumn As DateColumn

        cloneColumn = New DateColumn(Number, InternalName, Name, Me.TableDefinition, "")
        cloneColumn.InitializePropertiesFromColumn(Me)

        Return cloneColumn

    End Function

#Region "Value Accessors"

    ''' <summary>
    ''' Converts a ColumnValue into the native format of this column. The date is converted to
    ''' a DateTime value.
    ''' </summary>
    ''' <param name="value">The value to be converted</param>
    ''' <returns>The converted value</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function ConvertToNativeFormat(ByVal value As ColumnValue) As ColumnValue

        If IsNothing(value) Then
            Return Nothing
        End If
        ' Null and DateTime values pass through first, so the empty-text check below only sees
        ' values that are not native.
        If value.IsNull OrElse Me.IsColumnValueNativeFormat(value) Then
            Return value
        End If

        If value.IsEmptyString Then
            Return New ColumnValue(Nothing)
        End If

        Dim ret As DateTime
        ' Text is parsed with DbFormat first and then with DisplayFormat, so both stored text and
        ' entered text can convert.
        Try
            ret = DateParser.ParseDate(value.ToString, _
              Me.DbFormat)
            If Not IsNothing(ret) Then
                Return New ColumnValue(ret)
            End If
        Catch
            ' This is when the DB format fails...
            'we'll try to parse based on the display format
        End Try

        Try
            ret = DateParser.ParseDate(value.ToString, _
              Me.DisplayFormat)
            If Not IsNothing(ret) Then
                Return New ColumnValue(ret)
            End If
        Catch
            ' invalid string format
        End Try

        ' Both parses failed. Callers read Nothing as not convertible: IsValidValue returns False
        ' and FormatValue returns Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns true if the ColumnValue is a valid date
    ''' </summary>
    ''' <param name="value">The value to be validated</param>
    ''' <returns>True if the number is valid, false if not</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean
        ' First convert it to its native format
        Dim mungedValue As ColumnValue = Me.ConvertToNativeFormat(value)

        If (IsNothing(mungedValue)) Then
            ' The column value was not convertible then it must be invalid
            Return False
        End If

        ' Null passes only when the column is not required.
        If (mungedValue.IsNull) Then
            ' null is always true
            Return Not Me.IsRequired
        End If
        Dim dbType As TypeCode = Me.DbDataSystemType

        ' The SqlDateTime.MinValue lower bound applies only when the column is stored as a
        ' date/time type; text and numeric storage skip it.
        If DataTypes.IsTypeCodeDateTime(dbType) Then
            Dim dateValue As DateTime = mungedValue.ToDateTime()

            'Not allowed to be older than the smallest SQL date
            If dateValue < CType(System.Data.SqlTypes.SqlDateTime.MinValue, DateTime) Then
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Parses a string and returns a ColumnValue.  The DisplayFormat determines how the
    ''' date will be parsed
    ''' </summary>
    ''' <param name="s">The string to be parsed</param>
    ''' <param name="format"></param>
    ''' <returns>The date, in native format</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue
        Try
            ' Only Nothing falls back to DisplayFormat; an empty format string is passed on as
            ' given.
            If IsNothing(format) Then
                format = Me.DisplayFormat
            End If

            If IsNothing(s) OrElse s = "" Then
                Return New ColumnValue(Nothing)
            End If

            Dim val As DateTime = DateParser.ParseDate(s, format)
            Return New ColumnValue(val)
        Catch ex As Exception
            ' Any parse error is replaced by the column's invalid-value message, and the original
            ' exception is dropped.
            Throw New System.Exception(RU.GetErrMsg_InvalidColumnValue(Me))
        End Try
    End Function

    ''' <summary>
    ''' Format a value for display
    ''' </summary>
    ''' <param name="value">Value to be formatted</param>
    ''' <param name="format">Formatting information</param>
    ''' <returns>Formatted value</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function FormatValue(ByVal value As ColumnValue, ByVal format As String) As String
        If IsNothing(format) Then
            format = Me.DisplayFormat
        End If

        ' Null or empty input shows DefaultValue instead. Nothing is returned when that default is
        ' also empty or cannot be converted.
        If IsNothing(value) OrElse value.IsNull OrElse value.ToString = "" Then
            value = New ColumnValue(Me.DefaultValue)
        End If

        Dim dtValue As ColumnValue = Me.ConvertToNativeFormat(value)

        If IsNothing(dtValue) Then
            Return Nothing
        End If

        If dtValue.IsNull() Then
            Return Nothing
        End If

        ' Format date for display
        Dim dateValue As DateTime = CType(dtValue.Value, DateTime)

        Return dateValue.ToString(format)
    End Function

    ''' <summary>
    ''' Converts the value to a type to be passed to the database.
    ''' The date is converted to a DateTime value
    ''' If the column is only storing the Date portion in the database,
    ''' the Time value is set to zero.  If the column is only storing the
    ''' Time portion in the database, the Date value is set to "System default"
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function ToDatabaseValue(ByVal value As ColumnValue) As Object
        ' Null is replaced by DefaultValue before validation, so a required column that has a
        ' default still validates.
        If IsNothing(value) OrElse value.IsNull Then
            value = New ColumnValue(Me.DefaultValue)
        End If
        Dim mungedValue As ColumnValue = Me.ConvertToNativeFormat(value)

        If Not IsValidValue(mungedValue) Then
            Dim targetString As String = RU.GetErrMsg_InvalidColumnValue(Me)
            Throw New System.Exception(targetString)
        End If

        If IsNothing(mungedValue) OrElse mungedValue.IsNull() Then
            Return Nothing
        End If

        Try
            If DataTypes.IsTypeCodeDateTime(Me.DbDataSystemType) Then
                Return mungedValue.Value
            ElseIf DataTypes.IsTypeCodeString(Me.DbDataSystemType) Then
                Dim datevalue As Date = CType(mungedValue.Value, Date)
                Return datevalue.ToString(Me.DbFormat)
            ElseIf DataTypes.IsTypeCodeNumeric(Me.DbDataSystemType) Then
                Dim datevalue As Date = CType(mungedValue.Value, Date)

                ' Numeric storage needs a DbFormat that produces only digits, such as "yyyyMMdd";
                ' otherwise Long.Parse fails and the catch throws.
                Dim longvalue As Long = Long.Parse(datevalue.ToString(Me.DbFormat))

                Return System.Convert.ChangeType(longvalue, Me.DbDataSystemType)

            End If
        Catch
            Throw New System.Exception(RU.GetErrMsg_InvalidColumnValue(Me))
        End Try

        ' Storage types that are not date/time, string or numeric get Nothing.
        Return Nothing

    End Function

#End Region

#Region "Utility Methods"

    ''' <summary>
    ''' Parse the string value into an object of the specified type, using the default format string.
    ''' The default format string is DateColumn.DEFAULT_FORMAT ("O").
    ''' </summary>
    ''' <param name="columnName"></param>
    ''' <param name="value"></param>
    ''' <param name="outType"></param>
    ''' <returns></returns>
    Public Shared Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode) As Object
        Return ParseVal(columnName, value, outType, DateColumn.DEFAULT_FORMAT)
    End Function

    ''' <summary>
    ''' Parse the string value into an object of the specified type, using the given format string.
    ''' </summary>
    ''' <param name="columnName"></param>
    ''' <param name="value"></param>
    ''' <param name="outType"></param>
    ''' <param name="format"></param>
    ''' <returns></returns>
    Public Shared Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode, ByVal format As String) As Object
        Dim val As DateTime
        Try
            If IsNothing(value) OrElse value = "" Then
                Return Nothing
            End If

            val = DateParser.ParseDate(value, format)

            ' outType only chooses the return form: a DateTime, the culture's default string, or
            ' Nothing for any other type.
            If DataTypes.IsTypeCodeDateTime(outType) Then
                Return val
            ElseIf DataTypes.IsTypeCodeString(outType) Then
                Return val.ToString()
            Else
                Return Nothing
            End If

        Catch ex As Exception
            ' The parse error is replaced by a generic invalid-value message for the named column.
            Throw New System.Exception(RU.GetErrMsg_InvalidColumnValue(columnName))
        End Try
    End Function

    ''' <summary>
    ''' Formats the value for display, using the DEFAULT_FORMAT ("O").
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Public Overloads Shared Function FormatVal(ByVal value As Object) As String
        Return FormatVal(value, DateColumn.DEFAULT_FORMAT)
    End Function

    ''' <summary>
    ''' Formats the value for display, using the given format. This function should only be called
    ''' for string or date columns.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="format"></param>
    ''' <returns></returns>
    Public Overloads Shared Function FormatVal(ByVal value As Object, ByVal format As String) As String
        Return NumberColumn.FormatVal(value, format)
    End Function

#End Region

End Class

End Namespace
