' Defines column types for a data layer: a numeric column, image, file and e-mail columns, and a
' shared date-parsing helper. NumberColumn picks Int64, Decimal or Double from the scale it is
' built with. Values then move from strings or other types through ConvertToNativeFormat, are
' checked by IsValidValue against the constraint list, the precision and the scale, and become
' database objects through ToDatabaseValueHelper. FormatValue goes back to display text. The
' image, file and e-mail columns reuse their base conversion and add their own checks. DateParser
' keeps a process-wide cache of date-format verdicts that every caller shares.
Option Strict On
Option Explicit On 

Imports System.ComponentModel
Imports System.Data
Imports System.Data.Common
Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Web.UI.WebControls
Imports GalvaVik.Base
Imports GalvaVik.Base.Utils
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization


Namespace GalvaVik.Base.Data
    ''' <summary>
    ''' Numeric column whose native type is chosen once, in the constructor, from the scale: 0 gives
    ''' Int64, a positive scale gives Decimal, and -1 gives Double.
    ''' </summary>
    <Serializable()> Public Class NumberColumn
        Inherits BaseColumn

        Public Shared ReadOnly MAX_PRECISION As Short = SqlTypes.SqlDecimal.MaxPrecision
        Public Shared ReadOnly MIN_PRECISION As Short = 1
        Public Shared ReadOnly MAX_SCALE As Short = SqlTypes.SqlDecimal.MaxScale
        Public Shared ReadOnly MIN_SCALE As Short = -1
        Public Shared DEFAULT_FORMAT As String = ""

        ''' <summary>
        ''' Raw comma-separated list of allowed values, kept so the parsed list can be rebuilt after
        ''' deserialization.
        ''' </summary>
        Private _ConstraintString As String

        'the better way of handling constraintValues would be store XML and use XML deserialization to
        'reconstitute the ArrayList.  But for now, just declare the constraints field to be NonSerialized
        <NonSerialized()> _
        Private _ConstraintValues As ArrayList

        ''' <summary>
        ''' Total digit allowance; IsValidValue subtracts Scale from it to get the count it passes
        ''' to NumberParser.
        ''' </summary>
        Private _Precision As Short

        ''' <summary>
        ''' Digits after the decimal point, or -1 for no fixed scale.
        ''' </summary>
        Private _Scale As Short

        ''' <summary>
        ''' Only stored and exposed here; none of the validation in this class reads it.
        ''' </summary>
        Private _EnforceScale As Boolean = False

        Public Overrides ReadOnly Property ColumnType() As ColumnTypes
            Get
                Return ColumnTypes.Number
            End Get
        End Property

        Protected Overridable Function GetConstraintString() As String
            Return _ConstraintString
        End Function 'GetConstraintString

        ''' <summary>
        ''' The new string is parsed before either field is assigned, so a malformed string throws
        ''' and leaves the previous constraint in place. Any parse error is rethrown as
        ''' ArgumentOutOfRangeException for the "value" argument.
        ''' </summary>
        Protected Overridable Sub SetConstraintString(ByVal value As String)
            If IsReadOnly Then
                Throw New InvalidOperationException(BaseColumn.NOT_WRITABLE_MSG)
            End If
            ' Nothing or an empty string removes the constraint entirely, so IsValidValue then
            ' skips the membership check.
            If Len(value) < 1 Then
                _ConstraintString = Nothing
                _ConstraintValues = Nothing
            Else
                Try
                    'validate it, and store the processed set of values which were
                    'parsed from it at startup.
                    _ConstraintValues = ParseConstraintString(value)
                    _ConstraintString = value
                Catch e As Exception
                    Throw New ArgumentOutOfRangeException("value", value, Nothing)
                End Try
            End If
        End Sub 'SetConstraintString

        ''' <summary>
        ''' Rebuilds the list lazily from _ConstraintString, because _ConstraintValues is not
        ''' serialized and comes back as Nothing after deserialization. The result is still Nothing
        ''' when no constraint string is set.
        ''' </summary>
        Public Overrides Function GetConstraintValues() As ArrayList
            If IsNothing(_ConstraintValues) Then
                _ConstraintValues = ParseConstraintString(_ConstraintString)
            End If
            Return _ConstraintValues
        End Function

        ''' <summary>
        ''' Fast-paths the known formats, then rejects a bare "P" or "p" outright. A remaining
        ''' format must round-trip for the column's value type, and also for Decimal when Scale &gt;
        ''' 0 or for Double when Scale &lt; 0.
        ''' </summary>
        Public Overrides Function IsValidDisplayFormat(ByVal format As String) As Boolean
            Dim b As String = format
            'handle the common/easy cases fast
            Select Case b
                Case NumberColumn.DEFAULT_FORMAT, "", "0.##########\%"

                Case Else

                    ' For the number (not currency) column handle percentage numeric format separately.
                    ' Disallow general percent numeric format for DB but allow all other percent formats.
                    If b = "P" OrElse _
                                                                        b = "p" Then
                        Return False
                    Else
                        If (Not NumberParser.IsValidNumberColumnRoundTripFormat(format, ColumnValueType)) Then
                            Return False
                        End If

                        If (Scale > 0 AndAlso Not NumberParser.IsValidDecimalRoundTripFormat(format)) Then
                            Return False
                        End If

                        If (Scale < 0 AndAlso Not NumberParser.IsValidDoubleRoundTripFormat(format)) Then
                            Return False
                        End If

                        ' Rejects multi-character standard percent formats such as "P2" whenever
                        ' NumberParser reports the string as a standard numeric format starting
                        ' with P or p.
                        If Len(format) > 1 AndAlso NumberParser.IsStandardNumericFormat(format) AndAlso _
                            format.IndexOfAny("Pp".ToCharArray()) = 0 Then
                            Return False
                        End If
                    End If


            End Select
            Return True
        End Function

        ''' <summary>
        ''' Looser than IsValidDisplayFormat: anything accepted there passes, and otherwise any
        ''' format NumberParser accepts as a Decimal or Double format is allowed, without the
        ''' round-trip checks.
        ''' </summary>
        Public Overrides Function IsValidToDisplayStringFormat(ByVal format As String) As Boolean
            If (IsValidDisplayFormat(format)) Then Return True
            Select Case format
                Case NumberColumn.DEFAULT_FORMAT, "", "0.##########\%"
                Case Else
                    If Not (NumberParser.IsValidDecimalFormat(format) OrElse NumberParser.IsValidDoubleFormat(format)) Then
                        Return False
                    End If
            End Select
            Return True
        End Function

        ''' <summary>
        ''' The setter does not check IsReadOnly, unlike Scale and EnforceScale.
        ''' </summary>
        Protected Friend Overridable Property Precision() As Short
            Get
                Return _Precision
            End Get
            Set(ByVal value As Short)
                If value <= NumberColumn.MAX_PRECISION AndAlso value < NumberColumn.MIN_PRECISION Then
                    Throw New ArgumentOutOfRangeException("value", value, CStr(value) & " < " & CStr(NumberColumn.MIN_PRECISION))
                End If
                _Precision = value
            End Set
        End Property

        ''' <summary>
        ''' Accepts MIN_SCALE (-1) up to MAX_SCALE. Changing it after construction does not change
        ''' ColumnValueType, which only the constructor assigns.
        ''' </summary>
        Protected Friend Overridable Property Scale() As Short
            Get
                Return _Scale
            End Get
            Set(ByVal value As Short)
                If IsReadOnly Then
                    Throw New InvalidOperationException(BaseColumn.NOT_WRITABLE_MSG)
                End If
                If value > NumberColumn.MAX_SCALE Then
                    Throw New ArgumentOutOfRangeException("value", value, CStr(value) & " > " & CStr(NumberColumn.MAX_SCALE))
                End If
                If value < NumberColumn.MIN_SCALE Then
                    Throw New ArgumentOutOfRangeException("value", value, CStr(value) & " < " & CStr(NumberColumn.MIN_SCALE))
                End If
                _Scale = value
            End Set
        End Property

        Protected Friend Overridable Property EnforceScale() As Boolean
            Get
                Return _EnforceScale
            End Get
            Set(ByVal value As Boolean)
                If IsReadOnly Then
                    Throw New InvalidOperationException(BaseColumn.NOT_WRITABLE_MSG)
                End If
                _EnforceScale = value
            End Set
        End Property

        ''' <summary>
        ''' precisionScale is "precision.scale". For example, "10.2" gives Precision 10 and Scale 2,
        ''' so the column holds Decimal. "10.0" gives Int64, and "18" gives Precision 18 with Scale
        ''' -1, so the column holds Double. A non-numeric part makes CType throw.
        ''' </summary>
        Public Sub New(ByVal columnNumber As Short, ByVal internalName As String, ByVal columnName As String, ByVal tableDef As TableDefinition, ByVal precisionScale As String, ByVal constraintString As String)
            MyBase.New(columnNumber, internalName, columnName, tableDef)
            ' Defaults apply when precisionScale is Nothing or empty: the maximum precision and
            ' scale -1, which makes the column a Double column.
            Precision = NumberColumn.MAX_PRECISION
            Scale = NumberColumn.MIN_SCALE

            Dim precisionScaleParsed() As String
            If (Not IsNothing(precisionScale) AndAlso precisionScale.Length > 0) Then
                ' Splitting "10.2.3" yields three parts, so only the precision is taken and Scale
                ' falls back to MIN_SCALE.
                precisionScaleParsed = Microsoft.VisualBasic.Split(precisionScale, CStr("."))
                If (precisionScaleParsed.Length > 0) Then
                    Precision = CType(precisionScaleParsed(0), Short)
                    If (precisionScaleParsed.Length = 2) Then
                        Scale = CType(precisionScaleParsed(1), Short)
                    Else
                        Scale = NumberColumn.MIN_SCALE
                    End If
                End If
            End If

            If Scale = 0 Then
                ColumnValueType = TypeCode.Int64
            ElseIf Scale > 0 Then
                ColumnValueType = TypeCode.Decimal
            ElseIf Scale < 0 Then
                ColumnValueType = TypeCode.Double
            End If

            ' ColumnValueType is settled before the constraint string is parsed, so each listed
            ' value is parsed on a column whose native type is already known.
            SetConstraintString(constraintString)

            ' Double columns display with the round-trip "R" format so no digits are lost; the
            ' other types use DEFAULT_FORMAT.
            Select Case ColumnValueType
                Case TypeCode.Double
                    DisplayFormat = "R"
                    ToDisplayStringFormat = NumberColumn.DEFAULT_FORMAT
                Case Else
                    DisplayFormat = NumberColumn.DEFAULT_FORMAT
            End Select
        End Sub 'New

        'parses the constraintString and returns an ArrayList containing the legal values.
        'throws an exception is the string is not well formed or contains illegal values.
        Protected Function ParseConstraintString(ByVal constraintString As String) As ArrayList
            ' Each comma-separated entry goes through ParseDatabaseValue, and the first entry that
            ' fails throws to the caller, which SetConstraintString wraps. An empty or Nothing
            ' string returns Nothing, meaning no constraint.
            If Len(constraintString) > 0 Then
                Try
                    'so parse the constraint string into comma-seperated values
                    'loop through this array and transform the values into legal values for
                    'storing in our field
                    Dim arr() As String = Split(constraintString, ",")
                    Dim constraint As String
                    Dim value As Object

                    Dim rString As New ArrayList(arr.Length)

                    For Each constraint In arr
                        'parse the value into our native representation
                        value = ParseDatabaseValue(constraint)

                        'put it in the return string in its native representation
                        rString.Add(value)
                    Next constraint
                    Return rString
                Catch e As Exception
                    Throw e
                End Try
            Else
                Return Nothing
            End If

        End Function 'ParseConstraintString

        ''' <summary>
        ''' Returns Nothing when the input is Nothing or cannot be converted, so callers treat
        ''' Nothing as "invalid" and a null ColumnValue as "no value".
        ''' </summary>
        Public Overrides Function ConvertToNativeFormat( _
            ByVal value As ColumnValue) _
            As ColumnValue

            If IsNothing(value) Then
                Return Nothing
            End If

            If value.IsNull OrElse IsColumnValueNativeFormat(value) Then
                Return value
            End If

            ' An empty string is treated as a database null rather than as a parse failure.
            If value.IsEmptyString Then
                Return New ColumnValue(Nothing)
            Else
                Dim nv As ColumnValue
                If value.IsValueTypeNumeric Then
                    Dim ovalue As Object
                    Try
                        ' Numeric inputs are converted directly to the column's type. An overflow,
                        ' such as a large Double into Int64, lands in the Catch and yields
                        ' Nothing.
                        ovalue = System.Convert.ChangeType(value.Value, ColumnValueType)
                        nv = New ColumnValue(ovalue, ColumnValueType)
                    Catch
                        nv = Nothing
                    End Try
                Else
                    'string, bool, date, binary
                    nv = ParseValue(value.ToString, DbFormat)
                End If
                Return nv
            End If
        End Function

        'column value is already formatted according to the database
        Public Overrides Function IsValidValue( _
            ByVal value As ColumnValue _
            ) As Boolean

            Dim nativeValue As ColumnValue
            ' Checks run in order: conversion, null against IsRequired, the constraint list,
            ' precision and scale, and finally a trial database conversion. The first failure
            ' returns False.
            nativeValue = ConvertToNativeFormat(value)
            If IsNothing(nativeValue) Then
                Return False
            ElseIf nativeValue.IsNull Then
                Return Not IsRequired
            End If

            Dim constraintValues As ArrayList
            constraintValues = GetConstraintValues()
            ' Membership is tested on the converted value, and the constraint entries were parsed
            ' into native form too, so both sides of Contains share a representation.
            If Not IsNothing(constraintValues) Then
                If Not constraintValues.Contains(nativeValue) Then
                    Return False
                End If
            End If

            'see if the value matches the precision and scale
            Dim aValue As ColumnValue = nativeValue

            ' Double columns (Scale -1) skip the digit check. For Scale 2 and Precision 10,
            ' NumberParser is given p = 8 and s = -1.
            If Me.Scale >= 0 Then
                Try
                    Dim p As Integer = Me.Precision
                    Dim s As Integer = Me.Scale
                    If s >= 0 Then
                        p = p - s
                        s = -1  'by convention, negative scale means "ignore scale".  In this case
                        'scale means max number of decimals the column can hold.
                    End If
                    If TypeOf aValue.Value Is Decimal Then
                        If Not NumberParser.IsValidFixedPoint(CType(aValue.Value, Decimal), p, s) Then
                            Return False
                        End If
                    ElseIf TypeOf aValue.Value Is Double Then
                        If Not NumberParser.IsValidFixedPoint(CType(aValue.Value, Double), p, s) Then
                            Return False
                        End If
                    ElseIf TypeOf aValue.Value Is Long Then
                        If Not NumberParser.IsValidFixedPoint(CType(aValue.Value, Long), p, s) Then
                            Return False
                        End If
                    End If
                Catch ex As Exception
                    Return False
                End Try
            End If

            'then try converting it to the database representation
            'to see if we've got a legal value
            If Not nativeValue.IsNull Then
                Try
                    ' ToDatabaseValueHelper returns Nothing, rather than throwing, when the value
                    ' cannot be stored, so Nothing here marks the value invalid.
                    Dim test As Object = ToDatabaseValueHelper(nativeValue)
                    If IsNothing(test) Then
                        Return False
                    End If
                Catch ex As Exception
                    Return False
                End Try
            End If

            Return True
        End Function

        'expects a string, returns a column value
        Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue
            ' A Nothing format falls back to DisplayFormat, while an empty format skips the
            ' formatted attempt and goes straight to the standard conversions below.
            If IsNothing(format) Then
                format = Me.DisplayFormat
            End If
            ' Empty input is a null value, but non-empty input without any digit returns Nothing,
            ' which callers read as unparseable.
            If IsNothing(s) OrElse s = "" Then
                Return New ColumnValue(Nothing)
            End If
            Dim useDefaults As Boolean = True
            If useDefaults Then
                'note, this is apparently for the old, lazy user who doesn't really
                'thight about their data entry masks.
                If StringUtils.IndexOfDigit(s) < 0 Then
                    'by the way, if there aren't any digits in the string, then
                    'this is clearly not a legal number.
                    Return Nothing
                End If
            End If

            If Len(format) > 0 Then
                'goal here is to get a string parseable by Convert.ToDecimal, ToDouble, ToInt64
                Try
                    ' The formatted attempt is tried first. Any exception, or a type that matches
                    ' no branch, drops through to the culture-based CType conversions below.
                    If Me.ColumnValueType = TypeCode.Int64 Then
                        Dim d As Decimal = NumberParser.ParseDecimal(s, format)
                        If IsNothing(d) Then
                            GoTo FailedParseWithFormat
                        End If
                        ' Integer columns accept fractional input and round it. Decimal.Round uses
                        ' round-half-to-even, so "2.5" stores 2 and "3.5" stores 4.
                        Dim l As Long = decimal.ToInt64(Decimal.Round(d, 0))
                        Return New ColumnValue(CType(l, Object), TypeCode.Int64)
                    ElseIf Me.ColumnValueType = TypeCode.Decimal Then
                        Dim d As Decimal = NumberParser.ParseDecimal(s, format)
                        Return New ColumnValue(CType(d, Object), TypeCode.Decimal)
                    ElseIf Me.ColumnValueType = TypeCode.Double Then
                        Dim d As Double = NumberParser.ParseDouble(s, format)
                        Return New ColumnValue(CType(d, Object), TypeCode.Double)
                    End If
' Reached when no type branch returned, letting control leave the Try and continue with the
' standard parsing.
FailedParseWithFormat:
                Catch
                    'And now fall through as normal.
                End Try
            End If

            'otherwise, pass it through the standard parsing methods
            Try
                ' These conversions use the current culture's number rules; any failure returns
                ' Nothing.
                If Me.ColumnValueType = TypeCode.Int64 Then
                    Dim d As Decimal = CType(s, Decimal)
                    Dim l As Long = decimal.ToInt64(Decimal.Round(d, 0))
                    Return New ColumnValue(CType(l, Object), TypeCode.Int64)
                ElseIf Me.ColumnValueType = TypeCode.Decimal Then
                    Dim d As Decimal = CType(s, Decimal)
                    Return New ColumnValue(CType(d, Object), TypeCode.Decimal)
                ElseIf Me.ColumnValueType = TypeCode.Double Then
                    Dim d As Double = CType(s, Double)
                    Return New ColumnValue(CType(d, Object), TypeCode.Double)
                Else
                    Return Nothing
                End If
            Catch
FailedParse:
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' A Nothing format means DisplayFormat. The result is Nothing when the value, even after
        ''' substituting DefaultValue, is still null or cannot be converted.
        ''' </summary>
        Public Overrides Function FormatValue( _
            ByVal value As ColumnValue, _
            ByVal format As String) _
            As String
            If IsNothing(format) Then
                format = Me.DisplayFormat
            End If

            ' DefaultValue is a string, so ConvertToNativeFormat parses it with DbFormat rather
            ' than with the display format.
            If IsNothing(value) OrElse value.IsNull OrElse value.ToString() = "" Then
                ' note that the DefaultValue (a String) is formatted according to the DbValue, not the DisplayFormat
                value = New ColumnValue(DefaultValue)
            End If

            Dim nativeValue As ColumnValue = ConvertToNativeFormat(value)
            If IsNothing(nativeValue) Then
                Return Nothing
            ElseIf nativeValue.IsNull Then
                Return Nothing
            Else
                If Me.ColumnValueType = TypeCode.Int64 Then
                    Dim d As Long = CType(nativeValue.Value, Long)
                    Return d.ToString(format)
                ElseIf Me.ColumnValueType = TypeCode.Decimal Then
                    Dim d As Decimal = CType(nativeValue.Value, Decimal)
                    Return d.ToString(format) 'note how easy it is!
                ElseIf Me.ColumnValueType = TypeCode.Double Then
                    Dim d As Double = CType(nativeValue.Value, Double)
                    Return d.ToString(format) 'note how easy it is!
                Else
                    Return Nothing
                End If
            End If
        End Function

        ''' <summary>
        ''' A null input is replaced by DefaultValue before validation. An invalid value throws
        ''' ArgumentOutOfRangeException carrying the resource message for this column instead of
        ''' returning Nothing.
        ''' </summary>
        Public Overrides Function ToDatabaseValue( _
           ByVal value As ColumnValue _
           ) As Object

            If IsNothing(value) OrElse value.IsNull Then
                ' note that the DefaultValue (a String) is formatted according to the DbValue, not the DisplayFormat 
                value = New ColumnValue(DefaultValue)
            End If

            Dim nativeValue As ColumnValue = ConvertToNativeFormat(value)

            If Not IsValidValue(nativeValue) Then
                Dim s1 As String
                s1 = Resources.RU.GetErrMsg_InvalidColumnValue(Me)
                Throw New ArgumentOutOfRangeException("value", value, s1)
            Else
                Return ToDatabaseValueHelper(nativeValue)
            End If
        End Function

        ''' <summary>
        ''' Builds the object written to the database from an already-native value. Numeric database
        ''' types go through Convert.ChangeType, and string database types receive the value
        ''' formatted with DbFormat. Any other type, or any exception, yields Nothing, which
        ''' IsValidValue relies on to reject the value.
        ''' </summary>
        Private Function ToDatabaseValueHelper(ByVal nativeValue As ColumnValue) As Object
            If nativeValue.IsNull Then
                Return Nothing
            Else
                Try
                    If DataTypes.IsTypeCodeNumeric(Me.DbDataSystemType) Then
                        'at this point, any data type conversion happens natively
                        Return System.Convert.ChangeType(nativeValue.Value, Me.DbDataSystemType)
                    ElseIf DataTypes.IsTypeCodeString(Me.DbDataSystemType) Then 'can move this case up pretty easy
                        Select Case nativeValue.ValueType
                            Case TypeCode.Int64
                                Dim l As Long = CType(nativeValue.Value, Long)
                                Return l.ToString(DbFormat) 'note how easy it is!
                            Case TypeCode.Decimal
                                Dim d As Decimal = CType(nativeValue.Value, Decimal)
                                Return d.ToString(DbFormat) 'note how easy it is!
                            Case TypeCode.Double
                                Dim d As Double = CType(nativeValue.Value, Double)
                                Return d.ToString(DbFormat) 'note how easy it is!
                            Case Else
                                Return Nothing
                        End Select
                    Else
                        Return Nothing
                    End If
                Catch
                End Try
                Return Nothing
            End If
        End Function
    End Class

    ''' <summary>
    ''' Binary column for pictures; it adds a default file extension and header stripping to its
    ''' base.
    ''' </summary>
    <Serializable()> Public Class ImageColumn
        Inherits BinaryColumn

        Public Overrides ReadOnly Property ColumnType() As ColumnTypes
            Get
                Return ColumnTypes.Image
            End Get
        End Property

        Public Sub New(ByVal columnNumber As Short, ByVal internalName As String, ByVal columnName As String, ByVal tableDef As TableDefinition)
            MyBase.New(columnNumber, internalName, columnName, tableDef)
        End Sub 'New

        ''' <summary>
        ''' Offered as the file extension when a stored image carries no other hint.
        ''' </summary>
        Public Overrides Function GetDefaultFileExtension() As String
            Dim defaultExt As String = "jpg"
            Return defaultExt
        End Function

        ''' <summary>
        ''' Unlike NumberColumn, a Nothing input returns a null ColumnValue here. Only a failure in
        ''' ToBinary or StripHeader produces Nothing.
        ''' </summary>
        Public Overrides Function ConvertToNativeFormat( _
            ByVal value As ColumnValue) _
            As ColumnValue
            If IsNothing(value) Then
                Dim nullCV As ColumnValue = New ColumnValue(Nothing)
                Return nullCV
            End If

            If value.IsNull Then
                Return value
            End If

            If value.IsEmptyString Then
                Return New ColumnValue(Nothing)
            End If

            Dim nv As ColumnValue
            Try
                Dim bytes() As Byte = value.ToBinary()
                ' Note: for some "image" storage types, the column value has a header
                ' on the binary data.  If the header is present, strip it off
                bytes = StripHeader(bytes)
                nv = New ColumnValue(bytes)
            Catch
                nv = Nothing
            End Try
            Return nv

        End Function

        ''' <summary>
        ''' Looks for the text "PBrush" in the first bytes. If it is found, drops everything before
        ''' the first "BM" pair, so the result starts with the bitmap data. Without the marker, or
        ''' when "BM" is at index 0 or absent, the same array is returned.
        ''' </summary>
        Private Function StripHeader(ByVal bytes() As Byte) As Byte()
            ' Note: for some "image" storage types, the column value has a header
            ' on the binary data.  If the header is present, strip it off

            ' Always send back the bytes if so short that header couldn't be present.
            If IsNothing(bytes) OrElse bytes.Length = 0 Then Return bytes

            ' Check whether "PBrush" header could be present, and if so strip it.
            Dim encoder As System.Text.Encoding = System.Text.Encoding.UTF8
            ' Decodes at most 100 bytes, and one fewer than the array length when the array is
            ' shorter, so a 50-byte array decodes 49 bytes.
            Dim bytesAsString As String = New String(encoder.GetChars(bytes, 0, System.Math.Min(bytes.Length - 1, 100)))
            ' If we find the word PBrush in the first 100 bytes, and "BM" in the next few bytes, 
            ' we assume that the first word of BM in the bitmap image refers to the bytes object
            ' and we strip off the bitmap header.
            If bytesAsString.IndexOf("PBrush") >= 0 Then
                Dim start As Integer = 0
                ' Stops at bytes.Length - 2 so that bytes(i + 1) stays inside the array, for
                ' example i runs 0..8 for a 10-byte array.
                For i As Integer = 0 To System.Math.Min(bytes.Length - 2, 100)
                    If Chr(bytes(i)) = "B"c AndAlso Chr(bytes(i + 1)) = "M"c Then
                        start = i
                        Exit For
                    End If
                Next
                ' A start of 0 means either no "BM" was found or it is already first; in both
                ' cases nothing is copied.
                If start > 0 Then
                    ' There is a header to be stripped off, so create a new byte array. 
                    Dim ms As New System.IO.MemoryStream
                    ms.Write(bytes, start, bytes.Length - start)
                    bytes = ms.ToArray()
                End If
            End If

            Return bytes

        End Function
    End Class

    ''' <summary>
    ''' String column whose values must be plain file names.
    ''' </summary>
    <Serializable()> Public Class FileColumn
        Inherits StringColumn

        Public Overrides ReadOnly Property ColumnType() As ColumnTypes
            Get
                Return ColumnTypes.File
            End Get
        End Property

        Public Sub New(ByVal columnNumber As Short, ByVal internalName As String, ByVal columnName As String, ByVal tableDef As TableDefinition, ByVal size As Short, ByVal constraintString As String, ByVal operators As StringColumn.StringOperators)
            MyBase.New(columnNumber, internalName, columnName, tableDef, size, constraintString, operators)
        End Sub 'New

        ''' <summary>
        ''' The base string checks run first and a null value passes. A non-null value must then
        ''' contain none of the characters \ / : * ? " &lt; &gt; |, so a value holding any path
        ''' separator fails.
        ''' </summary>
        Public Overrides Function IsValidValue( _
            ByVal value As ColumnValue _
        ) As Boolean
            Dim nativeValue As ColumnValue
            nativeValue = ConvertToNativeFormat(value)
            If IsNothing(nativeValue) Then
                Return False
            ElseIf Not MyBase.IsValidValue(nativeValue) Then
                Return False
            ElseIf nativeValue.IsNull Then
                Return True
            End If

            Dim strValue As String = CStr(nativeValue.ToString())

            ' The anchors and * cover the whole string, so an empty string also matches. The regex
            ' is built anew on each call.
            Const filePattern As String = _
               "^[^\\\/\:\*\?\""\<\>\|]*$"

            Dim reFile As Regex = New Regex( _
               filePattern, RegexOptions.IgnoreCase)
            Return reFile.Match(strValue).Success
        End Function

    End Class

    ''' <summary>
    ''' String column whose non-null values must pass EmailValidator after the base string checks.
    ''' </summary>
    <Serializable()> Public Class EmailColumn
        Inherits StringColumn

        Public Overrides ReadOnly Property ColumnType() As ColumnTypes
            Get
                Return ColumnTypes.Email
            End Get
        End Property

        Public Sub New(ByVal columnNumber As Short, ByVal internalName As String, ByVal columnName As String, ByVal tableDef As TableDefinition, ByVal size As Short, ByVal constraintString As String, ByVal operators As StringColumn.StringOperators)
            MyBase.New(columnNumber, internalName, columnName, tableDef, size, constraintString, operators)
        End Sub 'New

        Public Overrides Function IsValidValue( _
            ByVal value As ColumnValue _
        ) As Boolean

            Dim nativeValue As ColumnValue
            nativeValue = ConvertToNativeFormat(value)
            If IsNothing(nativeValue) Then
                Return False
            ElseIf Not MyBase.IsValidValue(nativeValue) Then
                Return False
            ElseIf nativeValue.IsNull Then
                Return True
            End If

            Dim strValue As String = CStr(nativeValue.ToString)
            ' Trailing spaces are trimmed first, so padded values from fixed-width storage still
            ' validate.
            If Not EmailValidator.IsValidValue(RTrim(strValue), False) Then
                Return False
            End If
            Return True
        End Function
    End Class

End Namespace

Namespace GalvaVik.Base.Data
    ''' <summary>
    ''' Shared-only helpers; the private constructor prevents instances.
    ''' </summary>
    Public Class DateParser

        'Prevent creation of instance of class
        Private Sub New()
            'does not need explicit implementation
        End Sub

        ''' <summary>
        ''' Throws for a Nothing date or a format that fails IsValidDateFormat with reparse
        ''' checking. A failed exact parse with a non-empty format falls back to DateTime.Parse at
        ''' the end, which may throw.
        ''' </summary>
        Public Shared Function ParseDate(ByVal formattedDate As String, ByVal formatString As String) As DateTime
            If IsNothing(formattedDate) Then Throw New ArgumentNullException("formattedDate")
            If Not IsValidDateFormat(formatString, True) Then
                Throw New ArgumentOutOfRangeException("formatString", formatString, Nothing)
            Else
                ' In VB, Nothing = "" is True, so a Nothing format also takes this free-form
                ' branch.
                If formatString = "" Then
                    Try
                        Return DateTime.Parse(formattedDate)
                        'conversion succeeded
                    Catch
                        '#######################################################
                        'have to iterate thru the valid formats here because 
                        'atleast one of the formats we expect(md-yy) is not
                        'parsed by DateTime.Parse("1-12-03") method.
                        '#########################################################
                        Dim dateFormats() As String = {"D", "d", "T", "t", "F", "f", "G", "g", _
                        "M", "m", "R", "r", "s", "U", "u", "Y", "y", "M-d-yy"}
                        ' The list adds "M-d-yy", so an input such as "1-12-03" is read as month
                        ' 1, day 12, two-digit year 03. A null provider means the current culture.
                        Return DateTime.ParseExact(formattedDate, dateFormats, Nothing, DateTimeStyles.AllowWhiteSpaces)
                    End Try
                ElseIf Len(formatString) > 0 Then
                    Try
                        Return DateTime.ParseExact(formattedDate, formatString, Nothing)
                        'conversion succeeded
                    Catch
                        'Perhaps there was a bug in DB, but probably innocuous
                    End Try
                End If
            End If
            Return DateTime.Parse(formattedDate)
        End Function 'ParseDate

        ''' <summary>
        ''' Nothing or empty counts as standard. With bValidateLengthOnly any single character is
        ''' accepted; otherwise it must be one of the listed .NET standard date pattern letters.
        ''' Longer strings always return False.
        ''' </summary>
        Public Shared Function IsStandardDateFormat(ByVal formatString As String, ByVal bValidateLengthOnly As Boolean) As Boolean
            Dim nLen As Integer = Len(formatString)
            If nLen < 1 Then Return True
            If nLen = 1 Then
                If Not bValidateLengthOnly Then
                    Dim ch As Char = CChar(formatString.Chars(0))
                    Select Case ch
                        ' The list omits "o" and "O", so those single letters return False here.
                        Case "D"c, "F"c, "G"c, "M"c, "R"c, "T"c, "U"c, "Y"c, "d"c, "f"c, "g"c, "m"c, "r"c, "s"c, "t"c, "u"c, "y"c
                            Return True
                        Case Else
                            Return False
                    End Select
                Else
                    Return True
                End If
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Maps each cache key to its Boolean verdict for the life of the process and is shared
        ''' across threads.
        ''' </summary>
        Private Shared _ValidDateFormats As New Hashtable

        ''' <summary>
        ''' Nothing or empty is valid without any caching. Otherwise the verdict comes from
        ''' formatting the current time and, when reparse checking is requested, parsing the result
        ''' back with ParseExact. The format is valid exactly when those steps throw no exception.
        ''' </summary>
        Public Shared Function IsValidDateFormat(ByVal formatString As String, ByVal bValidateReparseability As Boolean) As Boolean
            Dim bValid As Boolean
            If formatString Is Nothing Then Return True
            If formatString.Length = 0 Then Return True
            ' The key is the format prefixed with "y" or "n" chosen by MiscUtils.IIff from the
            ' flag, so "MM/dd" is cached separately for each mode.
            Dim key As String = MiscUtils.IIff(bValidateReparseability, "y", "n") & formatString
            If _ValidDateFormats.ContainsKey(key) Then
                Return CBool(_ValidDateFormats(key))
            Else
                bValid = False
            End If
            Dim nowT As DateTime
            Dim strDate As String
            Dim reparsedDate As DateTime
            Try
                nowT = Now
                strDate = nowT.ToString(formatString)
                If bValidateReparseability Then
                    reparsedDate = DateTime.ParseExact(strDate, formatString, Nothing)
                    If DateTime.Equals(nowT, reparsedDate) Then
                        bValid = True
                    Else
                        If DateTime.Equals(reparsedDate, _
                        DateTime.ParseExact(nowT.ToString("d"), "d", Nothing)) Then
                            bValid = True
                            'Dates only are OK, since they will upon serialization and reserialization take the time of midnight.
                        End If
                    End If
                End If
                ' Reaching this line means no step above threw, so the format is recorded as
                ' valid.
                bValid = True
            Catch
                '############################################
                'Once again we fall through - this time actually assuming the default value of 
                'false for bValid ayhway
                '############################################
            End Try
            ' The add rechecks the key under the lock, so two threads that computed the same key
            ' do not both call Add. The read above is not locked.
            SyncLock _ValidDateFormats
                Try
                    If _ValidDateFormats.ContainsKey(key) = False Then
                        _ValidDateFormats.Add(key, bValid)
                    End If
                Catch ex As System.Exception
                End Try
            End SyncLock

            ' The computed verdict is returned even if another thread stored its own first.
            Return bValid
        End Function

    End Class
End Namespace
