' ImageColumn is a binary column for images with "jpg" as its default file extension.
' ConvertToNativeFormat turns null and empty input into a null value and converts anything else to
' bytes. Along the way, StripHeader removes a leading wrapper header, marked by the text "PBrush",
' so that the data starts at the bitmap "BM" signature. Parsing and formatting are passed straight
' to the BinaryColumn versions.
Imports System
Imports System.Text

Namespace BaseClasses.Data

''' <summary>
''' Summary of ImageColumn.
''' </summary>
<Serializable()> _
Public Class ImageColumn
    Inherits BinaryColumn

#Region "Ctors"

    Public Sub New(ByVal columnNumber As Int16, ByVal internalName As String, ByVal columnName As String, ByVal tableDef As TableDefinition, ByVal labelText As String)
        MyBase.New(columnNumber, internalName, columnName, tableDef, labelText)
    End Sub

#End Region

#Region "Custom Clone Function"

    Public Overrides Function Clone() As Object
        
        ' Built with an empty label, then filled from this column through
        ' InitializePropertiesFromColumn.
        Dim newobj As New ImageColumn( _
            Me.Number, _
            Me.InternalName, _
            Me.Name, _
            Me.TableDefinition, _
            "")

        newobj.InitializePropertiesFromColumn(Me)

        Return newobj
    
    End Function
    
#End Region

#Region "Column Type"
    
    Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
        Get
            Return BaseColumn.ColumnTypes.Image
        End Get
    End Property
    
#End Region

#Region "Get Default File Extension"

    Public Overrides Function GetDefaultFileExtension() As String

        Dim s As String = "jpg"
        Return s

    End Function
    
#End Region

#Region "Convert To Native Format"

    ''' <summary>
    ''' Nothing and empty strings both become a null ColumnValue, and an existing null value is
    ''' returned as is. Any other value is converted with ToBinary and then passed through
    ''' StripHeader.
    ''' </summary>
    Public Overrides Function ConvertToNativeFormat(ByVal value As ColumnValue) As ColumnValue

        Dim newValue As ColumnValue

        If IsNothing(value) Then
            newValue = New ColumnValue(Nothing)
        Else
            If value.IsNull Then
                newValue = value
            ElseIf value.IsEmptyString Then
                newValue = New ColumnValue(Nothing)
            Else
                Try

                    Dim byteStream() As Byte = value.ToBinary()

                    byteStream = StripHeader(byteStream)

                    newValue = New ColumnValue(byteStream)

                Catch
                    ' If the conversion throws, the method returns Nothing instead of rethrowing,
                    ' which signals a value that could not be converted.
                    newValue = Nothing
                End Try
            End If
        End If

        Return newValue

    End Function
    
#End Region

#Region "StripHeader"

    ''' <summary>
    ''' Null or empty arrays are returned unchanged. Otherwise the bytes before the first "BM" are
    ''' dropped, but only when "PBrush" appears near the start.
    ''' </summary>
    Private Function StripHeader(ByVal bytes() As Byte) As Byte()

        If IsNothing(bytes) OrElse bytes.Length = 0 Then
            Return bytes
        End If

        Dim byteEncoding As Encoding = Encoding.UTF8
        ' Decodes at most 100 bytes as UTF-8, and only bytes.Length - 1 bytes when the array is
        ' shorter, just to search for the marker text.
        Dim sHeader As String = New String(byteEncoding.GetChars(bytes, 0, Math.Min(bytes.Length - 1, 100)))
        Dim nStartOfHEader As Integer = -1

        If sHeader.IndexOf("PBrush", StringComparison.InvariantCulture) >= 0 Then
            Dim i As Integer
            nStartOfHEader = 0

            ' The upper bound bytes.Length - 2 keeps bytes(i + 1) inside the array. At most the
            ' first 102 bytes are scanned.
            For i = 0 To Math.Min(bytes.Length - 2, 100)
                If Chr(bytes(i)) = "B"c AndAlso Chr(bytes(i + 1)) = "M"c Then
                    nStartOfHEader = i
                    Exit For
                End If
            Next

            ' If "BM" is at index 0 or is not found, the start stays at 0 and the bytes are kept.
            ' If "BM" is at 78, bytes 78 to the end are copied, giving Length - 78 bytes.
            If nStartOfHEader > 0 Then
                Dim bs As New System.IO.MemoryStream
                bs.Write(bytes, nStartOfHEader, bytes.Length - nStartOfHEader)
                bytes = bs.ToArray()
            End If
        End If

        Return bytes

    End Function
    
#End Region

#Region "Parse/Format Value"

    Public Overloads Shared Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode) As Object

        Return ParseVal(columnName, value, outType, Nothing)

    End Function

    Public Overloads Shared Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode, ByVal format As String) As Object

        Return BinaryColumn.ParseVal(columnName, value, outType, format)

    End Function

    Public Overloads Shared Function FormatVal(ByVal value As Object) As String

        ' Passes Nothing as the format to the two-argument overload.
        Return FormatVal(value, Nothing)

    End Function

    Public Overloads Shared Function FormatVal(ByVal value As Object, ByVal format As String) As String

        Return BinaryColumn.FormatVal(value, format)

    End Function

#End Region

End Class
End Namespace
