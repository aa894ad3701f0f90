' Describes a column holding very large strings: every incoming value is normalized to a
' string-based ColumnValue by ConvertToNativeFormat before it is validated, formatted or sent to
' the database. IsValidValue, FormatValue and ToDatabaseValue all go through that conversion. An
' empty string becomes a null value, so it passes validation only when the column is not required.
' FormatValue and ToDatabaseValue put DefaultValue in place of a missing or null value before
' converting.
Imports GalvaVik.Base.Metadata

Namespace GalvaVik.Base.Data
    ''' <summary>
    ''' Metadata class for a very large string (CLOB) data type column.
    ''' </summary>
    <Serializable()> _
    Public Class ClobColumn
        Inherits BaseColumn

#Region " Public Constants "

        ''' <summary>
        ''' Upper bound that IsValidValue compares against the character count of the converted
        ''' string.
        ''' </summary>
        Public Shared ReadOnly MAX_SIZE As Int64 = 4000000000

#End Region

#Region " Constructors "
#End Region

#Region " Public Properties "
#End Region

#Region " Simple Properties "

        Public Overrides ReadOnly Property ColumnType() As ColumnTypes
            Get
                Return ColumnTypes.Very_Large_String
            End Get
        End Property

#End Region

        Public Sub New(ByVal columnNumber As Int16, _
                        ByVal internalName As String, _
                        ByVal columnName As String, _
                        ByVal tableDef As TableDefinition)
            MyBase.New(columnNumber, internalName, columnName, tableDef)
            Me.ColumnValueType = TypeCode.String
        End Sub

        Public Overridable Function GetDefaultFileExtension() As String
            Dim ext As String = "txt"
            Return ext
        End Function

        Public Overrides Function ConvertToNativeFormat(ByVal value As ColumnValue) As ColumnValue
            ' An empty string is folded into a null value, so "" and Nothing are handled the same
            ' way by every caller.
            If (IsNothing(value) OrElse value.IsEmptyString) Then
                Return New ColumnValue(CType(Nothing, String))
            End If
            ' Null or already-native values are returned as the same instance rather than a copy.
            If (value.IsNull OrElse IsColumnValueNativeFormat(value)) Then
                Return value
            End If
            Try
                Dim str As String = value.ToString()
                Return New ColumnValue(str)
            Catch
                ' A failed conversion returns Nothing, which IsValidValue reports as invalid.
                Return CType(Nothing, ColumnValue)
            End Try
        End Function

        Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean
            Dim theVal As ColumnValue = ConvertToNativeFormat(value)
            If (IsNothing(theVal)) Then
                Return False
            End If
            ' A null value is valid only for an optional column.
            If (theVal.IsNull) Then
                Return (Not Me.IsRequired)
            End If
            Dim str As String = theVal.ToString()
            If (str.Length > MAX_SIZE) Then Return False
            Return True
        End Function

        Public Overrides Function ParseValue(ByVal s As _
                                        String, ByVal format As String) As ColumnValue
            ' Mirrors ConvertToNativeFormat so that parsed empty text is stored as null; format is
            ' not used.
            If (IsNothing(s) OrElse _
                s = "") Then
                Return New ColumnValue(CType(Nothing, String))
            End If
            Return New ColumnValue(s)
        End Function

        Public Overrides Function FormatValue(ByVal value As ColumnValue, _
                                    ByVal format As String) As String
            ' If DefaultValue is itself null, the final ToString returns Nothing.
            If (IsNothing(value) OrElse value.IsNull) Then
                ' use the column's default value when no value is given
                value = New ColumnValue(Me.DefaultValue)
            End If
            Dim theVal As ColumnValue = Me.ConvertToNativeFormat(value)
            If (IsNothing(theVal)) Then
                Return Nothing
            End If
            Return theVal.ToString()
        End Function

        Public Overrides Function ToDatabaseValue(ByVal value As ColumnValue) As Object
            If (IsNothing(value) OrElse value.IsNull) Then
                ' use the column's default value when no value is given
                value = New ColumnValue(Me.DefaultValue)
            End If
            Dim theVal As ColumnValue = ConvertToNativeFormat(value)
            ' Validation runs after defaulting. For example, with IsRequired true, value Nothing
            ' and DefaultValue Nothing, the value converts to null, fails validation and throws.
            If (Not IsValidValue(theVal)) Then
                Dim errMsg As String = Resources.RU.GetErrMsg_InvalidColumnValue(Me)
                Throw New ArgumentOutOfRangeException("value", value, errMsg)
            End If
            ' Only an optional column reaches this point with a null value, and it yields Nothing.
            If (IsNothing(theVal) OrElse theVal.IsNull) Then
                Return Nothing
            End If
            Return theVal.ToString()
        End Function

    End Class              ' ClobColumn
End Namespace 'GalvaVik.Base.Data
