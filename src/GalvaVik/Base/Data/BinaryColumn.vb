' Stores column values as byte arrays and converts them to and from hexadecimal text and database
' values. The instance conversions all start from ConvertToNativeFormat, which maps null and empty
' input to a null value and sends anything else through ToBinary. IsValidValue, FormatValue and
' ToDatabaseValue each build on that result. The shared hex helpers write and read bytes as a "0x"
' prefixed string of two uppercase hex digits per byte.
#Region "Import statements"

Imports System.Text
Imports GalvaVik.Base.Utils
Imports GalvaVik.Base.Resources

#End Region

Namespace GalvaVik.Base.Data

<Serializable()> _
Public Class BinaryColumn
    Inherits BaseColumn

    Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
        Get
            Return ColumnTypes.Binary
        End Get
    End Property

    Public Sub New(ByVal columnNumber As Int16, _
                   ByVal internalName As String, _
                   ByVal columnName As String, _
                   ByVal tableDef As TableDefinition)

        MyBase.New(columnNumber, internalName, columnName, tableDef)
        ' Byte arrays have no TypeCode of their own, so the native value type is recorded as
        ' Object.
        ColumnValueType = TypeCode.Object
    End Sub

    Public Overridable Function GetDefaultFileExtension() As String
        Dim result As String = "bin"
        Return result
    End Function

    ''' <summary>
    ''' A returned Nothing, as opposed to a null ColumnValue, signals input that ToBinary could not
    ''' convert. IsValidValue treats Nothing as invalid, while a null ColumnValue stands for a
    ''' missing value.
    ''' </summary>
    Public Overrides Function ConvertToNativeFormat(ByVal value As ColumnValue) As ColumnValue
        If IsNothing(value) Then
            Return New ColumnValue(Nothing)

        ElseIf value.IsNull OrElse Me.IsColumnValueNativeFormat(value) Then
            Return value

        ElseIf value.IsEmptyString Then
            Return New ColumnValue(Nothing)
        Else
            Try
                Return New ColumnValue(value.ToBinary())
            Catch
                Return Nothing
            End Try
        End If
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
        If IsNothing(s) OrElse s = "" Then
            Return New ColumnValue(Nothing)
        End If

        Try
            Return ConvertToNativeFormat(New ColumnValue(s))
        Catch
            Return New ColumnValue(Nothing)
        End Try
    End Function

    Public Overrides Function FormatValue(ByVal value As ColumnValue, ByVal format As String) As String
        Dim nativeValue As ColumnValue = Me.ConvertToNativeFormat(value)
        If Not IsNothing(nativeValue) AndAlso Not (nativeValue.IsNull) Then
            Dim result As String = BinaryColumn.ToHexString(CType(nativeValue.Value, Byte()))
            Return result
        Else
            Return Nothing
        End If
    End Function

    Public Overrides Function ToDatabaseValue(ByVal value As ColumnValue) As Object
        If IsNothing(value) OrElse value.IsNull Then
            ' A missing value falls back to the column default before validation, so a required
            ' column with a non-null default still accepts null input.
            value = New ColumnValue(Me.DefaultValue)
        End If

        Dim nativeValue As ColumnValue = Me.ConvertToNativeFormat(value)
        If Not Me.IsValidValue(nativeValue) Then
            Dim errorMessage As String = RU.GetErrMsg_InvalidColumnValue(Me)
            Throw New ArgumentOutOfRangeException("value", value, errorMessage)
        End If

        If IsNothing(nativeValue) OrElse nativeValue.IsNull Then
            Return Nothing
        End If

        Return nativeValue.ToBinary()
    End Function

    Public Shared Function ToHexString(ByVal bytes() As Byte) As String
        If IsNothing(bytes) Then
            Return Nothing
        End If

        ' The capacity covers the two-character prefix plus two digits per byte. For example, {10,
        ' 255} yields "0x0AFF", and an empty array yields just "0x".
        Dim builder As StringBuilder = New StringBuilder("0x", 2 * bytes.Length + 2)
        Dim i As Integer

        For i = 0 To bytes.Length - 1
            builder.Append(BinaryColumn.ToByteString(bytes(i)))
        Next i

        Return builder.ToString()
    End Function

    Public Shared Function ParseHexString(ByVal s As String) As Byte()
        ' Len returns 0 for Nothing as well as for an empty string, so both give Nothing rather
        ' than an exception.
        If Len(s) < 1 Then Return Nothing

        s = s.Trim()
        ' Parity is checked before the prefix is removed, which gives the same answer because "0x"
        ' is two characters. So "0x0AF" is rejected, while "0x0AFF" becomes {10, 255}.
        If (Len(s) Mod 2 <> 0) Then Throw New ArgumentOutOfRangeException("s", s, Nothing)

        ' Only a lowercase "0x" prefix is stripped; without one, the whole string is read as digit
        ' pairs.
        If s.StartsWith("0x") Then s = s.Substring(2)

        Dim result As Byte() = Array.CreateInstance(GetType(Byte), s.Length \ 2)

        Dim i As Integer
        Dim currentStr As String

        For i = 0 To result.Length - 1
            currentStr = s.Substring(i * 2, 2)
            result(i) = BinaryColumn.ParseByteString(currentStr)
        Next i

        Return result
    End Function

    Private Shared Function ToByteString(ByVal b As Byte) As String
        ' X2 pads to two uppercase digits, so 10 becomes "0A" rather than "A". This fixed width
        ' per byte is what ParseHexString's pairing relies on.
        Dim result As String = b.ToString("X2", Globalization.CultureInfo.InvariantCulture)
        Return result
    End Function

    Private Shared Function ParseByteString(ByVal s As String) As Byte
        ' AllowHexSpecifier accepts bare hex digits in either case but not a "0x" prefix, so the
        ' caller must strip it first.
        Dim result As Byte = Byte.Parse(s, Globalization.NumberStyles.AllowHexSpecifier)
        Return result
    End Function

End Class

End Namespace
