' Represents a column holding Boolean values, built on the string column, that accepts numbers,
' fixed yes/no style tokens, or the words of a two-part "true text,false text" format.
' ConvertToNativeFormat maps zero to False and other numbers to True, and routes text through
' ParseValue. IsValidValue, FormatValue and the database conversions all start from its result. On
' the way to the database, DbDataSystemType decides whether the value goes out as a Boolean, a
' number or formatted text. ToDatabaseString also swaps Booleans for the encoder's true and false
' literals and encodes the text for every adapter except Access.
#Region "Import statements"

Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Data.SqlProvider
Imports GalvaVik.Base.Utils
Imports GalvaVik.Base.Resources

Imports System
Imports System.Text

#End Region

Namespace GalvaVik.Base.Data

<Serializable()> _
Public Class BooleanColumn
    Inherits StringColumn

#Region " Public members "

#Region " Public constants "

    ''' <summary>
    ''' The format is the text for True, a comma, then the text for False. FormatValue writes these
    ''' words and ParseValue accepts them.
    ''' </summary>
    Public Const DEFAULT_FORMAT As String = "Yes,No"

#End Region

#Region " Public properties "

    Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
        Get
            Return ColumnTypes.Boolean
        End Get
    End Property

#End Region

#Region " Constructor "

    Public Sub New(ByVal columnNumber As Int16, _
                   ByVal internalName As String, _
                   ByVal columnName As String, _
                   ByVal tableDef As TableDefinition, _
                   ByVal size As Int16, _
                   ByVal constraintString As String, _
                   ByVal operators As StringOperators)

        MyBase.New(columnNumber, internalName, columnName, tableDef, size, constraintString, operators)
        DisplayFormat = DEFAULT_FORMAT
        ' ParseValue and FormatValue fall back to this DisplayFormat when they are given a Nothing
        ' format.
        ColumnValueType = TypeCode.Boolean
    End Sub

#End Region

#End Region

#Region " Private members "

    ''' <summary>
    ''' The tokens are stored in upper case and matched against upper-cased input, so matching
    ''' ignores case. They are recognized whatever the column's format is.
    ''' </summary>
    Private Shared TrueValues As String() = New String() {"1", "TRUE", "T", "YES", "Y", "ON"}
    Private Shared FalseValues As String() = New String() {"0", "FALSE", "F", "NO", "N", "OFF"}

    Private Function TrueValueOfFormat(ByVal formatString As String) As String
        ' For "Yes,No" this returns "Yes"; any text after a second comma is ignored.
        Dim formatStringArray As String() = Split(formatString, ",")
        If formatStringArray.Length >= 1 Then
            Return formatStringArray(0)
        Else
            Return ""
        End If
    End Function

    Private Function FalseValueOfFormat(ByVal formatString As String) As String
        Dim formatStringArray As String() = Split(formatString, ",")
        ' A format with no comma, such as "Yes", has no false text, so the empty string is
        ' returned.
        If formatStringArray.Length > 1 Then
            Return formatStringArray(1)
        Else
            Return ""
        End If
    End Function

#End Region

#Region " Base Column overrides "

    Public Overrides Function ConvertToNativeFormat(ByVal value As ColumnValue) As ColumnValue
        ' Empty strings are counted as missing before any parsing, so they become a null value
        ' rather than a parse failure.
        If IsNothing(value) OrElse value.IsEmptyString Then
            Return New ColumnValue(Nothing)

        ElseIf value.IsNull OrElse IsColumnValueNativeFormat(value) Then
            Return value

        Else
            Try
                If value.IsValueTypeNumeric Then
                    ' Any nonzero number is True, so 2.5 and -1 both give True, and only 0 gives
                    ' False.
                    If CDbl(value.Value) = 0 Then
                        Return New ColumnValue(False)
                    Else
                        Return New ColumnValue(True)
                    End If
                Else
                    Dim stringValue As String = value.ToString().ToUpper(Globalization.CultureInfo.InvariantCulture)
                    ' Text is parsed against DbFormat; if DbFormat is Nothing, ParseValue falls
                    ' back to DisplayFormat.
                    Return ParseValue(stringValue, DbFormat)
                End If
            Catch
            End Try
        End If
        ' Nothing means the value could not be converted, including when conversion threw.
        ' IsValidValue reports such values as invalid.
        Return Nothing
    End Function

    Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean
        Dim nativeValue As ColumnValue = Me.ConvertToNativeFormat(value)
        If IsNothing(nativeValue) Then
            Return False
        Else
            Return Not (nativeValue.IsNull AndAlso Me.IsRequired)
        End If
    End Function

    Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue
        If IsNothing(format) Then format = Me.DisplayFormat
        ' Converting the input to the Value of the Resources Object format specifier for proper parsing.
        s = MyBase.ParseValue(s, format).ToString()

        If Not IsNothing(s) Then
            Try
                If Not IsNothing(s) Then
                    s = StringUtils.InvariantUCase(s)

                    ' The fixed tokens are tried before the format words. So "yes" is True even
                    ' under a format such as "Ja,Nein", where "ja" is True only through the
                    ' format's true text.
                    If Array.IndexOf(TrueValues, s) >= 0 Then
                        Return New ColumnValue(True)
                    ElseIf Array.IndexOf(FalseValues, s) >= 0 Then
                        Return New ColumnValue(False)
                    ElseIf Len(format) > 0 Then
                        If s = StringUtils.InvariantUCase(TrueValueOfFormat(format)) Then
                            Return New ColumnValue(True)
                        ElseIf s = StringUtils.InvariantUCase(FalseValueOfFormat(format)) Then
                            Return New ColumnValue(False)
                        End If
                    End If
                End If
            Catch
            End Try
            ' Unrecognized text, for example "MAYBE", yields Nothing rather than a null value,
            ' which marks it as unparseable.
            Return Nothing
        Else
            Return New ColumnValue(Nothing)
        End If
    End Function

    Public Overrides Function FormatValue(ByVal value As ColumnValue, ByVal format As String) As String
        If IsNothing(format) Then format = Me.DisplayFormat

        If IsNothing(value) OrElse value.IsNull Then
            ' A missing value is replaced by the column default, so the default's text is shown.
            ' If the default is itself null, Nothing is returned.
            value = New ColumnValue(Me.DefaultValue)
        End If

        Dim nativeValue As ColumnValue = Me.ConvertToNativeFormat(value)
        If IsNothing(nativeValue) Then
            Return Nothing
        End If

        If nativeValue.IsNull Then
            Return Nothing
        ElseIf Len(Trim(format)) > 0 Then
            If CBool(nativeValue.Value) = True Then
                Return TrueValueOfFormat(format)
            Else
                Return FalseValueOfFormat(format)
            End If
        Else
            Return CBool(nativeValue.Value).ToString()
        End If
    End Function

    Public Overrides Function ToDatabaseValue(ByVal value As ColumnValue) As Object
        If IsNothing(value) OrElse value.IsNull Then
            value = New ColumnValue(Me.DefaultValue)
        End If

        Dim nativeValue As ColumnValue = Me.ConvertToNativeFormat(value)
        ' Validation runs after defaulting. An unconvertible value, or a null value in a required
        ' column whose default is also null, raises ArgumentOutOfRangeException.
        If Not Me.IsValidValue(nativeValue) Then
            Dim errorMessage As String = RU.GetErrMsg_InvalidColumnValue(Me)
            Throw New ArgumentOutOfRangeException("value", value, errorMessage)
        End If

        If IsNothing(nativeValue) OrElse nativeValue.IsNull Then
            Return Nothing
        End If

        Try
            If DataTypes.IsTypeCodeBoolean(Me.DbDataSystemType) Then
                Return nativeValue.Value
            ElseIf DataTypes.IsTypeCodeNumeric(Me.DbDataSystemType) Then
                ' Numeric storage gets the Boolean converted to the database type; for example,
                ' True becomes 1 for an Int32 column.
                Return Convert.ChangeType(nativeValue.Value, Me.DbDataSystemType)
            ElseIf DataTypes.IsTypeCodeString(Me.DbDataSystemType) Then
                ' Text storage writes the DbFormat words, so with DbFormat "Y,N" True is stored as
                ' "Y".
                Return Me.FormatValue(nativeValue, Me.DbFormat)
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        End Try
    End Function

    Public Overrides Function ToDatabaseString(ByVal value As ColumnValue, ByVal generationArgs As GalvaVik.Base.Data.SqlProvider.SqlGenerationArgs) As String
        If generationArgs Is Nothing Then Throw New ArgumentNullException("generationArgs")

        Dim adapter As IRelationalDataAdapter = generationArgs.Adapter
        If adapter Is Nothing Then Throw New ArgumentNullException("The adapter is nothing.")

        Dim encoder As IAdapterSqlFragmentEncoder = generationArgs.Encoder
        If encoder Is Nothing Then Throw New ArgumentNullException("The adapter encoder is nothing.")

        Dim result As String = Me.ToDatabaseStringHelper(value, generationArgs)

        Dim adapterType As GalvaVik.Base.Data.SqlProvider.AdapterMetaData.SQLAdapterType = adapter.AdapterMetaData.AdapterType
        ' Access is the only adapter type whose result skips the encoder's Encode step.
        If adapterType <> GalvaVik.Base.Data.SqlProvider.AdapterMetaData.SQLAdapterType.Access Then
            result = encoder.Encode(result, adapter)
        End If

        Return result
    End Function

    Private Function ToDatabaseStringHelper(ByVal value As ColumnValue, ByVal generationArgs As SqlGenerationArgs) As String
        If IsNothing(value) OrElse value.IsNull Then
            value = New ColumnValue(Me.DefaultValue)
        End If

        Dim nativeValue As ColumnValue = Me.ConvertToNativeFormat(value)
        If Not Me.IsValidValue(nativeValue) Then
            Dim errorMessage As String = RU.GetErrMsg_InvalidColumnValue(Me)
            ' The same defaulting and validation as in ToDatabaseValue apply here, so both outputs
            ' reject the same inputs.
            Throw New ArgumentOutOfRangeException("value", value, errorMessage)
        End If

        If IsNothing(nativeValue) OrElse nativeValue.IsNull Then
            Return Nothing
        End If

        Try
            If DataTypes.IsTypeCodeBoolean(Me.DbDataSystemType) Then
                Dim adapter As IRelationalDataAdapter = generationArgs.Adapter
                Dim encoder As IAdapterSqlFragmentEncoder = generationArgs.Encoder

                ' The native value's text is compared case-insensitively with the fixed true
                ' tokens. A match emits the encoder's true literal for this adapter, and anything
                ' else emits the false literal.
                For Each trueValue As String In BooleanColumn.TrueValues
                    If trueValue.ToUpper(Globalization.CultureInfo.InvariantCulture).Equals(nativeValue.ToString().ToUpper(Globalization.CultureInfo.InvariantCulture)) Then
                        Return encoder.GetTrueValue(adapter)
                    End If
                Next

                Return encoder.GetFalseValue(adapter)
            ElseIf DataTypes.IsTypeCodeNumeric(Me.DbDataSystemType) Then
                Return nativeValue.ToString()
            ElseIf DataTypes.IsTypeCodeString(Me.DbDataSystemType) Then
                Return Me.FormatValue(nativeValue, Me.DbFormat)
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        End Try
    End Function

#End Region

End Class

End Namespace
