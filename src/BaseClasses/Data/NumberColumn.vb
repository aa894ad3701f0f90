' Describes a numeric table column and converts its values between typed form, display text and
' database values. The constructor reads a "precision.scale" string to choose Int64, Decimal or
' Double as the value type, then parses an optional comma-separated list of allowed values and
' picks default display formats. ParseValue and ConvertToNativeFormat turn input into typed
' ColumnValue objects. IsValidValue checks those objects against the allowed list and against
' precision and scale. ToDatabaseValue runs that check before ToDatabaseValueHelper converts the
' value to the database type. The shared ParseVal and FormatVal do the text parsing and
' formatting, and they can also be called without a column instance.
Imports BaseClasses.Data.SqlHelpers
Imports System.Text

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BaseClasses
Imports BaseClasses.Utils
Imports BaseClasses.Resources
Imports BaseClasses.Data
Imports System.Text.RegularExpressions

Namespace BaseClasses.Data

    ''' <summary>
    ''' Represents an columnvalue that holds decimal data.
    ''' </summary>
    <Serializable()> _
    Public Class NumberColumn
        Inherits BaseColumn

#Region "Constructor"

        ''' <summary>
        ''' Constructor
        ''' </summary>
        Public Sub New(ByVal columnNumber As Int16, ByVal internalName As String, ByVal columnName As String, ByVal tableDef As TableDefinition, ByVal precisionScale As String, ByVal constraintString As String, ByVal labelText As String)
            ' The base constructor must run first, because the setters below read IsReadOnly and
            ' later steps read base properties such as DbFormat.
            MyBase.new(columnNumber, internalName, columnName, tableDef, labelText)
            ' These defaults hold when no precisionScale is given. Scale -1 then makes the column
            ' a Double column.
            Me.Precision = Me.MAX_PRECISION
            Me.Scale = Me.MIN_SCALE
            If Not IsNothing(precisionScale) AndAlso precisionScale.Length > 0 Then
                ' Splits on ".", so "10.2" gives precision 10 and scale 2 (Decimal), "18.0" gives
                ' scale 0 (Int64), and "19" leaves scale -1 (Double). Each part goes through the
                ' Int16 setters, so a non-numeric part throws.
                Dim precisionScaleArray As String() = Split(precisionScale, ".")
                ' Split returns at least one element for any non-empty string, so this branch
                ' always runs when precisionScale has text.
                If precisionScaleArray.Length > 0 Then
                    Me.Precision = precisionScaleArray(0)
                    ' Any count other than two parts, such as "10.2.1", leaves the scale at -1.
                    If precisionScaleArray.Length = 2 Then
                        Me.Scale = precisionScaleArray(1)
                    Else
                        Me.Scale = Me.MIN_SCALE
                    End If
                End If
            End If
            ' The scale alone decides the value type. Every later conversion, format check and
            ' database conversion branches on ColumnValueType.
            If Me.Scale = 0 Then
                ' Integer
                ColumnValueType = Global.System.TypeCode.Int64
            ElseIf Me.Scale > 0 Then
                ' Decimal
                ColumnValueType = Global.System.TypeCode.Decimal
            Else
                ' Me.Scale < 0 (float, real, double precision etc.)
                ColumnValueType = Global.System.TypeCode.Double
            End If

            ' Runs only after the value type is fixed, so the allowed values are parsed for the
            ' final type.
            Me.SetConstraintString(constraintString)

            ' Double columns display with "R", the round-trip format, so shown text parses back to
            ' the same Double. Their ToDisplayStringFormat is set to the default. Integer and
            ' Decimal columns display with the default format.
            Select Case Me.ColumnValueType
                Case Global.System.TypeCode.Double
                    Me.DisplayFormat = "R"
                    Me.ToDisplayStringFormat = DEFAULT_FORMAT
                Case Else
                    Me.DisplayFormat = DEFAULT_FORMAT
            End Select

        End Sub ' New

#End Region

#Region "Shared Constant Variable"

        ''' <summary>
        ''' Specifies the maximum value for the Precision property.
        ''' </summary>
        Public Shared ReadOnly MAX_PRECISION As Int16 = System.Data.SqlTypes.SqlDecimal.MaxPrecision
        ''' <summary>
        ''' Specifies the minimum value for the Precision property.
        ''' </summary>
        Public Shared ReadOnly MIN_PRECISION As Int16 = 1
        ''' <summary>
        ''' Specifies the maximum value for the Scale property.
        ''' </summary>
        Public Shared ReadOnly MAX_SCALE As Int16 = SqlTypes.SqlDecimal.MaxScale
        ''' <summary>
        ''' Specifies the minimum value for the Scale property.
        ''' A value of -1 indicates that the scale is not enforced.
        ''' </summary>
        Public Shared ReadOnly MIN_SCALE As Int16 = -1

        ''' <summary>
        ''' Specifies the format string used by the default implementation of the ToString() method.
        ''' When initializing column, you should set only when the format is different from the default format.
        ''' </summary>
        Public Shared DEFAULT_FORMAT As String = ""

#End Region

        Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
            Get
                ' Always reports Number, whichever of the three value types the scale selected.
                Return ColumnTypes.Number
            End Get
        End Property

#Region "ConstraintString"

        Protected Overridable Function GetConstraintString() As String
            ' Holds the raw comma-separated text as it was given, or Nothing when there is no
            ' constraint. Clone passes it on to the new column.
            Return _ConstraintString
        End Function

        Protected Overridable Sub SetConstraintString(ByVal value As String)

            ' Changes are refused once the column is read-only, because the cached value list
            ' would change with them.
            If IsReadOnly Then
                Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
            End If

            ' Len treats Nothing and "" the same, so either one clears both the text and the
            ' parsed list.
            If Len(value) < 1 Then
                _ConstraintString = Nothing
                _ConstraintValues = Nothing
            Else
                ' The text is stored only after it parses. This keeps _ConstraintString and
                ' _ConstraintValues in step when parsing fails.
                Try
                    ' Parse the string making sure it complies to the model format for the entry
                    Me._ConstraintValues = Me.ParseConstraintString(value)
                    Me._ConstraintString = value
                Catch ex As Exception
                    ' Any parse error, whatever its type, becomes an ArgumentOutOfRangeException
                    ' that carries the rejected string.
                    Throw New ArgumentOutOfRangeException("value", value, Nothing)
                End Try
            End If

        End Sub ' SetConstraintString

        ''' <summary>
        ''' Returns the list of acceptable values for this column. It will return Nothing if there is no such constraint. You can use this for validation.
        ''' </summary>
        Public Overrides Function GetConstraintValues() As ArrayList
            ' _ConstraintValues is not serialized, so after deserialization it starts as Nothing
            ' and is rebuilt here from the stored text. With no constraint, the parse returns
            ' Nothing again, and the work repeats on every call.
            If IsNothing(_ConstraintValues) Then
                ' Parse the string making sure it complies to the model format for the entry
                _ConstraintValues = ParseConstraintString(_ConstraintString)
            End If
            Return _ConstraintValues
        End Function

#End Region

#Region "v10.4 Display Format Methods"

        ''' <summary>
        ''' Accepts the default format, "", and a pattern that shows the number as-is followed by an
        ''' escaped literal percent sign. Other formats must pass the round-trip check for the
        ''' column type, plus the Decimal check when the scale is positive or the Double check when
        ''' it is negative. Standard percent formats, which multiply by 100, are rejected.
        ''' </summary>
        Public Overrides Function IsValidDisplayFormat(format As String) As Boolean
            If format = DEFAULT_FORMAT OrElse format = "" OrElse format = "0.##########\%" Then
                ' OK!
            ElseIf format = "P" OrElse format = "p" Then
                Return False
            ElseIf Not NumberParser.IsValidNumberColumnRoundTripFormat(format, Me.ColumnValueType) Then
                Return False
            ElseIf Scale > 0 AndAlso Not NumberParser.IsValidDecimalRoundTripFormat(format) Then
                Return False
            ElseIf Scale < 0 AndAlso Not NumberParser.IsValidDoubleRoundTripFormat(format) Then
                Return False
            ElseIf Len(format) > 1 AndAlso NumberParser.IsStandardNumericFormat(format) AndAlso format.IndexOfAny("Pp".ToCharArray) = 0 Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' A looser test than IsValidDisplayFormat. Any format that NumberParser accepts as a
        ''' Decimal or Double format passes here, even when it would not round-trip, because the
        ''' result is only shown and never parsed back.
        ''' </summary>
        Public Overrides Function IsValidToDisplayStringFormat(format As String) As Boolean
            If IsValidDisplayFormat(format) Then
                Return True
            End If

            Select Case format
                Case DEFAULT_FORMAT, ""
                    ' OK!
                Case "0.##########\%"
                    ' OK!
                Case Else
                    If NumberParser.IsValidDecimalFormat(format) OrElse NumberParser.IsValidDoubleFormat(format) Then
                        ' OK!
                    Else
                        Return False
                    End If
            End Select
            Return True
        End Function

#End Region

#Region "Properties"

        ' '''<summary>
        ' ''' Specifies the maximum length allowed for the data
        '''</summary>
        Protected Friend Overridable Property Precision() As Int16
            Get
                Return _Precision
            End Get
            Set(ByVal value As Int16)
                If value > MAX_PRECISION Then
                ElseIf value < MIN_PRECISION Then
                    ' A precision below 1 is rejected, so a precisionScale such as "0.2" makes the
                    ' constructor throw.
                    Throw New ArgumentOutOfRangeException("value", value, value & " < " & Me.MIN_PRECISION)
                End If
                Me._Precision = value
            End Set
        End Property

        ' '''<summary>
        ' ''' Specifies the number of decimals allowed for the data
        '''</summary>
        Protected Friend Overridable Property Scale() As Int16
            Get
                Return _Scale
            End Get
            Set(ByVal value As Int16)
                ' The scale is locked once read-only, because it decides the value type and the
                ' validation rules.
                If Me.IsReadOnly Then
                    Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
                End If

                ' The valid range runs from -1 (scale not enforced, Double column) to MAX_SCALE.
                ' Anything outside it throws before the field changes.
                If value > MAX_SCALE Then
                    Throw New ArgumentOutOfRangeException("value", value, value & " > " & Me.MAX_SCALE)
                ElseIf value < MIN_SCALE Then
                    Throw New ArgumentOutOfRangeException("value", value, value & " < " & Me.MIN_SCALE)
                End If
                Me._Scale = value
            End Set
        End Property

        Protected Friend Overridable Property EnforceScale() As Boolean
            Get
                Return _EnforceScale
            End Get
            Set(ByVal value As Boolean)
                ' Guarded like Scale. Clone copies this flag to the new column.
                If Me.IsReadOnly Then
                    Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
                End If

                Me._EnforceScale = Value
            End Set
        End Property

        Private _Precision As Int16 ' Specifies the max length used for the column
        Private _Scale As Int16 ' Specifies the max decimals used for the column
        Private _EnforceScale As Boolean = False ' Specifies whether the scale will be enforced
        Private _ConstraintString As String
        ''' <summary>
        ''' Excluded from serialization and rebuilt on demand by GetConstraintValues.
        ''' </summary>
        <NonSerialized()> Private _ConstraintValues As System.Collections.ArrayList

#End Region

#Region "Cloning"

        Public Overrides Function Clone() As Object
            Dim column As NumberColumn

            Dim precisionScale As String = ""
            ' Rebuilds the constructor's input from the current values. For example, a Double
            ' column gives "19.-1", which Split turns back into scale -1, so the clone gets the
            ' same value type.
            precisionScale = Precision.ToString() & "." & Scale.ToString()
            ' The constructor also re-parses the constraint text, so the clone gets its own value
            ' list.
            column = New NumberColumn(Number, Me.InternalName, Name, Me.TableDefinition, precisionScale, GetConstraintString, "")
            column.Precision = Precision
            column.Scale = Scale
            column.EnforceScale = EnforceScale
            ' Base-class properties are copied last, after the number-specific settings are in
            ' place.
            column.InitializePropertiesFromColumn(Me)
            Return column
        End Function

#End Region

#Region "Parsing and Formatting methods"

        ''' <summary>
        ''' Returns Nothing for empty text, which callers treat as "no constraint". Otherwise it
        ''' returns one entry per comma-separated part, so "1,2,3" yields three values. An entry
        ''' therefore cannot contain a comma itself.
        ''' </summary>
        Protected Function ParseConstraintString(ByVal constraintString As String) As System.Collections.ArrayList
            Dim presetValues As System.Collections.ArrayList

            If Len(constraintString) > 0 Then
                Try
                    Dim s As String
                    Dim parts As String() = Split(constraintString, ",")
                    presetValues = New System.Collections.ArrayList(parts.Length)
                    For Each s In parts
                        Dim v As Object
                        ' Each part is converted by the base-class database parser, and any
                        ' failure propagates to the caller. SetConstraintString turns such
                        ' failures into ArgumentOutOfRangeException.
                        v = ParseDatabaseValue(s)
                        presetValues.Add(v)
                    Next s

                    Return presetValues
                Catch ex As Exception
                    Throw ex
                End Try
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Parse the value and returns the value in the native format.
        ''' </summary>
        Public Overrides Function ConvertToNativeFormat(ByVal value As ColumnValue) As ColumnValue
            ' The order of the tests matters. Nothing stays Nothing. Null or already-native values
            ' are returned unchanged, and empty text becomes a null ColumnValue. Numbers and
            ' Booleans are converted by type, and all other input is parsed as text.
            If IsNothing(value) Then
                Return Nothing
            ElseIf (value.IsNull OrElse IsColumnValueNativeFormat(value)) Then
                Return value
            ElseIf value.IsEmptyString Then
                Return New ColumnValue(Nothing)
            ElseIf value.IsValueTypeNumeric() Or value.IsValueTypeBoolean() Then
                Dim convertedValue As Object
                Try
                    ' For example, an Int32 5 in a Decimal column becomes 5D, and True in an Int64
                    ' column becomes 1. A Double too large for Decimal overflows, and the method
                    ' then returns Nothing rather than throwing.
                    convertedValue = Convert.ChangeType(value.Value, Me.ColumnValueType)
                    Return New ColumnValue(convertedValue, Me.ColumnValueType)
                Catch
                    Return Nothing
                End Try
            Else
                ' Text is read with DbFormat, not the display format. ParseValue throws when the
                ' text is not a number.
                Return ParseValue(value.ToString(), Me.DbFormat)
            End If
        End Function

        ''' <summary>
        ''' Returns False instead of throwing. Nothing, or a conversion failure, is invalid. A null
        ''' value is valid only when the column is not required. Otherwise the value must be in the
        ''' allowed list, fit the precision and scale, and convert to a database value.
        ''' </summary>
        Public Overrides Function IsValidValue(value As ColumnValue) As Boolean
            Dim tempValue As ColumnValue = Nothing

            Try
                tempValue = Me.ConvertToNativeFormat(value)
            Catch
                Return False
            End Try

            If IsNothing(tempValue) Then
                Return False
            ElseIf tempValue.IsNull Then
                Return Not Me.IsRequired
            Else
                Dim columnValues As ArrayList = GetConstraintValues()
                ' Membership is tested with ArrayList.Contains, which compares through ColumnValue
                ' equality against the entries parsed from the constraint text.
                If Not IsNothing(columnValues) AndAlso Not columnValues.Contains(tempValue) Then
                    Return False
                End If

                ' Validate precision and scale
                Dim nativeValue As ColumnValue = tempValue

                ' Only Integer and Decimal columns check digits. Double columns, with scale -1,
                ' skip this step.
                If Scale >= 0 Then
                    Try
                        Dim valuePrecision, valueScale As Integer
                        valuePrecision = Me.Precision
                        valueScale = Me.Scale
                        ' When the value is integer, remove scale digits from
                        ' precision so that calculates the integer part only.
                        If valueScale >= 0 Then
                            ' A 10.2 column passes 8 and -1 to IsValidFixedPoint, so only the
                            ' integer digits are limited. A scale of 0 passes the full precision.
                            valuePrecision -= valueScale
                            valueScale = -1
                        End If

                        ' Dispatch uses the runtime type of the stored value. Any other type
                        ' passes this step unchecked.
                        If TypeOf nativeValue.Value Is Decimal Then
                            If Not NumberParser.IsValidFixedPoint(DirectCast(nativeValue.Value, Decimal), valuePrecision, valueScale) Then
                                Return False
                            End If
                        ElseIf TypeOf nativeValue.Value Is Double Then
                            If Not NumberParser.IsValidFixedPoint(DirectCast(nativeValue.Value, Double), valuePrecision, valueScale) Then
                                Return False
                            End If
                        ElseIf TypeOf nativeValue.Value Is Int64 Then
                            If Not NumberParser.IsValidFixedPoint(DirectCast(nativeValue.Value, Int64), valuePrecision, valueScale) Then
                                Return False
                            End If
                        End If

                    Catch
                        Return False

                    End Try

                End If
                ' The last check converts the value with ToDatabaseValueHelper, which returns
                ' Nothing on failure. For example, a very large Double headed for a Decimal
                ' database column fails here.
                If Not tempValue.IsNull Then
                    ' Make sure that the value can be represented
                    ' in a way acceptable by the database (there is a problem with very
                    ' large double values)
                    Try
                        Dim dbValue As Object
                        dbValue = ToDatabaseValueHelper(tempValue)
                        If IsNothing(dbValue) Then
                            Return False
                        End If
                    Catch
                        Return False
                    End Try
                End If

            End If

            Return True

        End Function


        ''' <summary>
        ''' A Nothing format falls back to DisplayFormat, and empty text gives a null ColumnValue.
        ''' The object ParseVal returns is mapped to a TypeCode by its runtime type, and any other
        ''' type gives Nothing. Every exception is replaced by one carrying the column's
        ''' invalid-value message.
        ''' </summary>
        Public Overrides Function ParseValue(s As String, format As String) As ColumnValue
            Dim o As Object
            Try
                If IsNothing(format) Then
                    format = Me.DisplayFormat
                End If
                If IsNothing(s) OrElse s = "" Then
                    Return New ColumnValue(Nothing)
                End If
                o = ParseVal(Me.InternalName, s, Me.ColumnValueType, format)
                If o Is Nothing Then
                    Return Nothing
                ElseIf TypeOf o Is Long Then
                    Return New ColumnValue(o, Global.System.TypeCode.Int64)
                ElseIf TypeOf o Is Decimal Then
                    Return New ColumnValue(o, Global.System.TypeCode.Decimal)
                ElseIf TypeOf o Is Double Then
                    Return New ColumnValue(o, Global.System.TypeCode.Double)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw New Exception(Resources.RU.GetErrMsg_InvalidColumnValue(Me))
            End Try
        End Function

        ''' <summary>
        ''' Missing, null or empty values are replaced by the column's DefaultValue before
        ''' conversion. If that is still null, the result is Nothing. For example, Decimal 3.5 with
        ''' the format "0.00" gives "3.50".
        ''' </summary>
        Public Overrides Function FormatValue(value As ColumnValue, format As String) As String
            If IsNothing(format) Then
                format = DisplayFormat
            End If
            If IsNothing(value) OrElse value.IsNull OrElse value.ToString() = "" Then
                value = New ColumnValue(DefaultValue)
            End If
            Dim nativeValue As ColumnValue = ConvertToNativeFormat(value)
            If IsNothing(nativeValue) Then
                Return Nothing
            ElseIf nativeValue.IsNull Then
                Return Nothing
            ElseIf Me.ColumnValueType = Global.System.TypeCode.Int64 Then
                ' Each branch converts the stored object to the column's own type before
                ' formatting, so the format string is applied to a Long, Decimal or Double.
                Dim lValue As Long = nativeValue.Value
                Return lValue.ToString(format)
            ElseIf Me.ColumnValueType = Global.System.TypeCode.Decimal Then
                Dim nValue As Decimal = nativeValue.Value
                Return nValue.ToString(format)
            ElseIf Me.ColumnValueType = Global.System.TypeCode.Double Then
                Dim fValue As Double = nativeValue.Value
                Return fValue.ToString(format)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Converts the column value to a value that can be sent directly to the database. 
        ''' This value should be a value that the database driver can handle (for example in the SqlClient or MySql data adaptera)
        ''' </summary>
        Public Overrides Function ToDatabaseValue(value As ColumnValue) As Object
            ' Null input is replaced by DefaultValue, then converted and validated. An invalid
            ' value throws with the column's message, so ToDatabaseValueHelper is never given
            ' Nothing from here.
            Dim nativeValue As ColumnValue

            If IsNothing(value) OrElse value.IsNull Then
                value = New ColumnValue(DefaultValue)
            End If
            nativeValue = ConvertToNativeFormat(value)

            If Not IsValidValue(nativeValue) Then
                Dim msg As String = Resources.RU.GetErrMsg_InvalidColumnValue(Me)
                Throw New Exception(msg)
            End If

            Return ToDatabaseValueHelper(nativeValue)

        End Function

        ''' <summary>
        ''' Expects a non-Nothing value. A numeric database type gets Convert.ChangeType, and a
        ''' string database type gets the value formatted with DbFormat. Any other database type, or
        ''' any conversion error, gives Nothing.
        ''' </summary>
        Private Function ToDatabaseValueHelper(ByVal nativeValue As ColumnValue) As Object
            If nativeValue.IsNull Then
                Return Nothing
            End If

            Try
                If DataTypes.IsTypeCodeNumeric(Me.DbDataSystemType) Then
                    Return Convert.ChangeType(nativeValue.Value, Me.DbDataSystemType)
                ElseIf DataTypes.IsTypeCodeString(Me.DbDataSystemType) Then
                    Select Case nativeValue.ValueType
                        Case Global.System.TypeCode.Int64
                            Dim lValue As Long = nativeValue.Value
                            Return lValue.ToString(DbFormat)
                        Case Global.System.TypeCode.Decimal
                            Dim nValue As Decimal = nativeValue.Value
                            Return nValue.ToString(DbFormat)
                        Case Global.System.TypeCode.Double
                            Dim fValue As Double = nativeValue.Value
                            Return fValue.ToString(DbFormat)
                        Case Else
                            Return Nothing
                    End Select
                Else
                    Return Nothing
                End If
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Parse the string as a number and return a value of type outType
        ''' </summary>
        ''' <returns>Returns one of the allowed database serializable types.</returns>
        Public Shared Function ParseVal(columnName As String, value As String, outType As TypeCode) As Object
            ' With no format, ParseVal skips the format-based parse and uses only the plain
            ' conversion.
            Return ParseVal(columnName, value, outType, Nothing)
        End Function

        ''' <summary>
        ''' The steps run in order: reject stray characters, strip the text down to a number, apply
        ''' any percent sign, try the format-based parse, then fall back to culture-aware CDec or
        ''' CDbl.
        ''' </summary>
        Public Shared Function ParseVal(columnName As String, value As String, outType As TypeCode, format As String) As Object
            Dim isPercentVal As Boolean
            ' Parse any value samples used to suggest formats.  For now, we ignore these and
            ' just parse what appears to be a number out of the response.  If we can't find a number,
            ' we throw an exception.
            Try
                ' Allows only currency symbols, %, backslash, spaces, "*", digits, "+", "-", "."
                ' and ",". For example, "$1,234.50" passes, while "12abc" throws with the column's
                ' message.
                If Regex.IsMatch(value, "[^\p{Sc}%\\  *0-9\+\-\.\,]") Then
                    Throw New Exception(Resources.RU.GetErrMsg_InvalidColumnValue(columnName))
                End If

                ' A percent sign counts only after the first character, so "50%" is a percentage
                ' and "%50" is not.
                isPercentVal = value.IndexOf("%") > 0

                Dim parts() As String = Split(value, " ")
                For Each part As String In parts
                    Dim sb As New StringBuilder

                    For i As Integer = 0 To value.Length - 1
                        ' Keeps only digits, ".", "," and "-". For example, "$1,234.50" becomes
                        ' "1,234.50", which Decimal.Parse accepts under a culture that uses ","
                        ' for thousands. If the parse fails, value is left as it was.
                        If Char.IsDigit(value(i)) OrElse value(i) = "." OrElse value(i) = "," OrElse value(i) = "-" Then
                            sb.Append(value(i))
                        End If
                    Next i
                    Try
                        decimal.Parse(sb.ToString)
                        value = sb.ToString
                        Exit For
                    Catch ex As Exception
                        sb.Remove(0, sb.Length)
                    End Try

                Next part
                ' remove % formatting if provided - we don't handle % well with formats in all cases
                If isPercentVal Then
                    If Not format Is Nothing Then
                        ' Percent signs are taken out of the format because the value is already
                        ' divided by 100 below.
                        format = format.Replace("\%", "")
                        format = format.Replace("%", "")
                    End If
                    If Not value Is Nothing AndAlso value.Length > 0 Then
                        Dim decVal As Decimal
                        ' For example, "50%" has been reduced to "50" and becomes "0.5".
                        decVal = decimal.Divide(decimal.Parse(value), 100)
                        value = decVal.ToString()
                    End If
                End If

                ' Any failure inside the format-based parse is swallowed, and control falls
                ' through to the plain conversion below.
                If Len(format) > 0 Then
                    Try
                        Select Case outType
                            Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, _
                                 TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64, _
                                 TypeCode.String
                                Dim d As Decimal = NumberParser.ParseDecimal(value, format)
                                If Not IsNothing(d) Then
                                    ' Decimal.Round rounds to even by default, so 2.5 becomes 2
                                    ' and 3.5 becomes 4. A String out-type returns that rounded
                                    ' integer as text.
                                    Dim l As Int64 = Decimal.Round(d, 0)
                                    If outType = TypeCode.Int64 Then
                                        Return l
                                    ElseIf outType = TypeCode.String Then
                                        Return l.ToString()
                                    Else
                                        Return Convert.ChangeType(l, outType)
                                    End If
                                End If
                            Case TypeCode.Decimal
                                Dim d As Decimal = NumberParser.ParseDecimal(value, format)
                                Return d
                            Case TypeCode.Double
                                Dim r As Double = NumberParser.ParseDouble(value, format)
                                Return r
                            Case TypeCode.Single
                                Dim r As Double = NumberParser.ParseDouble(value, format)
                                Return CType(r, Single)
                        End Select
                    Catch
                    End Try
                End If

                ' This is the fallback path, or the only path when there is no format. Out-types
                ' outside these cases give Nothing, and conversion errors raise the column's
                ' invalid-value message.
                Select Case outType
                    Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, _
                         TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64, _
                         TypeCode.String
                        Dim d As Decimal = CDec(value)
                        Dim l As Int64 = Decimal.Round(d, 0)
                        If outType = TypeCode.Int64 Then
                            Return l
                        ElseIf outType = TypeCode.String Then
                            Return l.ToString()
                        Else
                            Return Convert.ChangeType(l, outType)
                        End If
                    Case TypeCode.Decimal
                        Dim d As Decimal = CDec(value)
                        Return d
                    Case TypeCode.Double
                        Dim r As Double = CDbl(value)
                        Return r
                    Case TypeCode.Single
                        Dim r As Double = CDbl(value)
                        Return CType(r, Single)
                    Case Else
                        Return Nothing
                End Select
            Catch ex As Exception
                Throw New Exception(Resources.RU.GetErrMsg_InvalidColumnValue(columnName))
            End Try
        End Function

        Public Shared Function FormatVal(value As Object) As String
            ' With no format, the value is written with the composite "{0}" format.
            Return FormatVal(value, Nothing)
        End Function

        Public Shared Function FormatVal(value As Object, format As String) As String
            If value Is Nothing Then
                Return Nothing
            End If
            Dim dotnetFormat As String = Nothing
            If Not format Is Nothing Then
                ' Double quotes are removed from the format, so "\"#,##0\"" is used as #,##0.
                dotnetFormat = format.Replace("""", "")
            End If

            Dim formatForNullableTypes As Object = Nothing

            If TypeOf value Is String Then
                Try
                    ' String input is first parsed to a Decimal with the format. If that fails,
                    ' the original string is returned unchanged.
                    formatForNullableTypes = StringUtils.ParseDecimal(value, dotnetFormat)
                Catch ex As Exception
                End Try
                If formatForNullableTypes Is Nothing Then
                    Return value
                End If
            Else
                formatForNullableTypes = value
            End If
            If dotnetFormat Is Nothing Then
                Return String.Format("{0}", formatForNullableTypes)
            Else
                ' Non-string values are formatted as they are. For example, 1234.5D with "N2"
                ' gives "1,234.50" under a culture using "," for thousands.
                Return String.Format("{0:" & dotnetFormat & "}", formatForNullableTypes)
            End If
        End Function

#End Region

    End Class

End Namespace
