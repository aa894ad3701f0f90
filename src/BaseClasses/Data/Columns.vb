' Three column kinds (binary, boolean and very large text) share one conversion pipeline.
' ConvertToNativeFormat turns an incoming value into the column's own type, returning Nothing when
' it cannot. IsValidValue treats that Nothing as invalid and checks nulls against IsRequired.
' ParseValue, FormatValue and ToDatabaseValue are all built on these two methods. The database and
' format paths first replace a null or missing value with the column's DefaultValue, then convert
' it, and ToDatabaseValue throws when the result is invalid.
Option Strict On

Imports System
Imports System.Globalization
Imports System.Text
Imports BaseClasses
Imports BaseClasses.Data
Imports BaseClasses.Data.SqlProvider
Imports BaseClasses.Resources
Imports BaseClasses.Utils
Namespace BaseClasses.Data


#Region "BinaryColumn"
' BinaryColumn
'
<Serializable()> _
Public Class BinaryColumn
	Inherits BaseColumn
	
	Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
		Get
			Return BaseColumn.ColumnTypes.Binary
		End Get
	End Property
	
	Public Sub New(ByVal columnNumber As Int16, ByVal internalName As String, ByVal columnName As String, ByVal tableDef As TableDefinition, ByVal labelText As String)
		MyBase.New(columnNumber, internalName, columnName, tableDef, labelText)
		' There is no TypeCode for byte arrays, so binary values are typed as Object.
		Me.ColumnValueType = TypeCode.Object
	End Sub
    
	Public Overrides Function Clone() As Object
		' The label passed here is empty, and InitializePropertiesFromColumn then copies the
		' remaining settings from this column.
		Dim c As BinaryColumn = New BinaryColumn(Me.Number, Me.InternalName, Me.Name, Me.TableDefinition, "")
		c.InitializePropertiesFromColumn(Me)
		Return c
	End Function
	
	Public Overridable Function GetDefaultFileExtension() As String
		Dim defaultFileExtension As String = "bin"
		Return defaultFileExtension
	End Function
	
	''' <summary>
	''' The checks run in order: Nothing becomes a null value, null or already-native values are
	''' returned unchanged, and an empty string becomes null. Anything else goes through ToBinary,
	''' and a failure there yields Nothing, which callers read as an invalid value.
	''' </summary>
	Public Overrides Function ConvertToNativeFormat(ByVal value As ColumnValue) As ColumnValue
		If IsNothing(value) Then
			Return New ColumnValue(Nothing)
		End If
		
		If value.IsNull OrElse Me.IsColumnValueNativeFormat(value) Then
			Return value
		End If
		
		If value.IsEmptyString Then
			Return New ColumnValue(Nothing)
		End If
		
		Try
			Return New ColumnValue(value.ToBinary)
		Catch
			Return Nothing
		End Try
	End Function
	
	''' <summary>
	''' A non-null value that converts is always accepted, because binary data has no size or
	''' content limit here.
	''' </summary>
	Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean
		Dim v As ColumnValue = ConvertToNativeFormat(value)
		
		' If the conversion failed, then the original value was invalid.
		If IsNothing(v) Then
			Return False
		End If
		
		If v.IsNull Then
			' Value is Null
			' Return True if Null is OK, otherwise return False
			Return Not Me.IsRequired
		Else
			Return True
		End If
	End Function
	
	''' <summary>
	''' Empty or missing text parses to null. An exception from conversion is rethrown with a
	''' column-specific message.
	''' </summary>
	Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue
		If IsNothing(s) OrElse s = "" Then
			Return New ColumnValue(Nothing)
		End If
		
		Try
			Return ConvertToNativeFormat(New ColumnValue(s))
		Catch
			Throw New Exception(Resources.RU.GetErrMsg_InvalidColumnValue(Me))
		End Try
	End Function
	
	''' <summary>
	''' A hierarchyid column is shown with the original value's ToString. Other binary data is shown
	''' as hex, for example bytes {10, 255} become "0x0AFF". Null and unconvertible values give
	''' Nothing.
	''' </summary>
	Public Overrides Function FormatValue(ByVal value As ColumnValue, ByVal format As String) As String
		Dim v As ColumnValue = ConvertToNativeFormat(value)
		If Not IsNothing(v) AndAlso Not v.IsNull Then

			If Me.DbDataType = "hierarchyid" Then
				Return value.Value.ToString
			Else
				Return ToHexString(CType(v.Value, Byte()))
			End If

		End If
		Return Nothing
	End Function
	
	''' <summary>
	''' A hierarchyid value is sent as a string decoded with the system default encoding. Other
	''' values are sent as a byte array, and a value that is still null after DefaultValue is
	''' substituted is sent as Nothing.
	''' </summary>
	Public Overrides Function ToDatabaseValue(ByVal value As ColumnValue) As Object
		If IsNothing(value) OrElse value.IsNull Then
			value = New ColumnValue(Me.DefaultValue)
		End If
		Dim v As ColumnValue = ConvertToNativeFormat(value)
		If Not IsValidValue(v) Then
			Dim errMessage As String = RU.GetErrMsg_InvalidColumnValue(Me)
			Throw New Exception(errMessage)
		End If
				
		If IsNothing(v) OrElse v.IsNull Then
			Return Nothing
		End If
		
		If Me.DbDataType = "hierarchyid" Then
			Return System.Text.Encoding.Default.GetString(CType(v.ToBinary, Byte()))
		End If
		
		Return CType(v.ToBinary, Byte())

	End Function

	''' <summary>
	''' The builder is sized for two characters per byte plus the prefix. For example {1, 171} gives
	''' "0x01AB", and an empty array gives "0x".
	''' </summary>
	Shared Function ToHexString(ByVal bytes() As Byte) As String
		If IsNothing(bytes) Then
			Return Nothing
		End If
		Dim s As StringBuilder = New StringBuilder("0x", bytes.Length * 2 + 2)
		Dim i As Integer
		For i = 0 To bytes.Length - 1
			s.Append(ToByteString(bytes(i)))
		Next
		Return s.ToString
	End Function
	
	''' <summary>
	''' The even-length check runs after trimming but before the prefix is removed, which is fine
	''' because "0x" is two characters. For example "0x1f2A" becomes "1f2A", which gives {31, 42}. A
	''' non-hex pair makes Byte.Parse throw.
	''' </summary>
	Shared Function ParseHexString(ByVal s As String) As Byte()
		If Len(s) < 1 Then
			Return Nothing
		End If
		
		s = s.Trim()
		If Len(s) Mod 2 <> 0 Then
			Throw New System.ArgumentOutOfRangeException("s", s, Nothing)
		End If
		
		If s.StartsWith("0x", StringComparison.InvariantCulture) Then
			s = s.Substring(2)
		End If
		' The division is floating-point, but the even-length check above makes it exact.
		Dim b() As Byte = CType(System.Array.CreateInstance(GetType(Byte), CInt((s.Length / 2))), Byte())
		Dim i As Integer
		for i = 0 To b.Length - 1
			Dim ss As String = s.Substring(i *2, 2)
			b(i) = ParseByteString(ss)
		Next
		Return b
	End Function
	
	Private Shared Function ToByteString(ByVal b As Byte) As String
		Return b.ToString("X2", System.Globalization.CultureInfo.InvariantCulture)
	End Function
	
	Private Shared Function ParseByteString(ByVal s As String) As Byte
		Return Byte.Parse(s, System.Globalization.NumberStyles.AllowHexSpecifier)
	End Function

	Public Shared Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As TypeCode) As Object
		Return ParseVal(columnName, value, outType, Nothing)
	End Function

	''' <summary>
	''' Empty text or text starting with "0x" is parsed as hex, and empty text gives Nothing. Any
	''' other text is encoded as UTF-8, for example "AB" gives {65, 66]. Any exception gives
	''' Nothing.
	''' </summary>
	Public Shared Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As TypeCode, ByVal format As String) As Object
		If value Is Nothing Then
			Return Nothing
		End If
		
		Try
			If Len(value) = 0 OrElse value.StartsWith("0x", StringComparison.InvariantCulture) Then
				Return BinaryColumn.ParseHexString(value)
			Else
				Dim enc As System.Text.Encoding = System.Text.Encoding.UTF8
				Return enc.GetBytes(value)
			End If
		Catch
			Return Nothing
		End Try
	End Function
	
	Public Shared Function FormatVal(ByVal value As Object) As String
		Return FormatVal(value, Nothing)
	End Function
	
	''' <summary>
	''' A value that is not a byte array makes the cast throw, and Nothing gives Nothing.
	''' </summary>
	Public Shared Function FormatVal(ByVal value As Object, ByVal format As String) As String
		Return ToHexString(CType(value, Byte()))
	End Function
End Class
#End Region ' BinaryColumn

#Region "BooleanColumn"
'
' BooleanColumn
'
<Serializable()> _
Public Class BooleanColumn
	Inherits StringColumn
#region "Format Constants"
	''' <summary>
	''' The first comma-separated field is the text shown for True, and the second is the text for
	''' False.
	''' </summary>
	Public Const DEFAULT_FORMAT As String = "Yes,No"
#End Region ' Format Constants
#region "Value strings"
	''' <summary>
	''' These tokens are compared after upper-casing, so matching ignores case. They are checked
	''' before the format's own words.
	''' </summary>
	Private Shared TrueValues() As String = {"1", "TRUE", "T", "YES", "Y", "ON"}
	Private Shared FalseValues() As String = {"0", "FALSE", "F", "NO", "N", "OFF"}
#End Region 'Value strings
#region "Class Implementation"	

	Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
		Get
			Return BaseColumn.ColumnTypes.Boolean
		End Get
	End Property
	
	Public Sub New(ByVal columnNumber As Int16, ByVal internalName As String, ByVal columnName As String, ByVal tableDef As TableDefinition, ByVal size As Integer, ByVal constraintString As String, ByVal operators As StringColumn.StringOperators, ByVal labelText As String)
		MyBase.New(columnNumber, internalName, columnName, tableDef, size, constraintString, operators, labelText)
		Me.DisplayFormat = BooleanColumn.DEFAULT_FORMAT
		Me.ColumnValueType = TypeCode.Boolean
	End Sub

	Public Overrides Function Clone() As Object
		Dim c As BooleanColumn = New BooleanColumn(Me.Number, Me.InternalName, Me.Name, Me.TableDefinition, Me.GetSize, Me.GetConstraintString, Me.GetOperators, "")
		c.InitializePropertiesFromColumn(Me)
		Return c
	End Function

	''' <summary>
	''' With "Yes,No" this returns "Yes".
	''' </summary>
	Private Function TrueValueOfFormat(ByVal formatString As String) As String
		Dim Fields() As String = Split(formatString, ",")
		If Fields.Length >= 1 Then
			Return Fields(0)
		End If
		Return ""
	End Function
	
	''' <summary>
	''' A format with no comma, such as "Yes", gives an empty string here.
	''' </summary>
	Private Function FalseValueOfFormat(ByVal formatString As String) As String
		Dim Fields() As String = Split(formatString, ",")
		If Fields.Length > 1 Then
			Return Fields(1)
		End If
		Return ""
	End Function
	
	''' <summary>
	''' Numeric values map zero to False and any other number to True, for example -1 or 2 give
	''' True. Other values are upper-cased and parsed with DbFormat. Unrecognised text gives Nothing
	''' from ParseValue, and exceptions are swallowed, so both cases report a failed conversion.
	''' </summary>
	Public Overrides Function ConvertToNativeFormat(ByVal value As ColumnValue) As ColumnValue
		If IsNothing(value) OrElse value.IsEmptyString Then
			Return New ColumnValue(Nothing)
		End If
		
		If value.IsNull OrElse Me.IsColumnValueNativeFormat(value) Then
			Return value
		End If

		Try
			If value.IsValueTypeNumeric() Then
				' Treat -1, 0 and 1 as True, False and True respectively
				If CType(value.Value, Double) = 0.0 Then
					Return New ColumnValue(False)
				Else
					Return New ColumnValue(True)
				End If
			End If

			Dim valueString As String = value.ToString.ToUpper(CultureInfo.InvariantCulture)
			Return ParseValue(valueString, Me.DbFormat)
		Catch
		End Try
		Return Nothing
	End Function
	
	Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean
		Dim v As ColumnValue = ConvertToNativeFormat(value)
		
		' If the conversion failed, then the original value was invalid.
		If IsNothing(v) Then
			Return False
		End If
		
		If v.IsNull Then
			' Value is Null
			' Return True if Null is OK, otherwise return False
			Return Not Me.IsRequired
		Else
			Return True
		End If
	End Function
	
	''' <summary>
	''' A missing format falls back to DisplayFormat. The text is first normalised by the
	''' StringColumn parser and then upper-cased. For example, with format "Active,Inactive" the
	''' input "inactive" is not a fixed token, so it matches the false field and gives False. Text
	''' that matches nothing returns Nothing.
	''' </summary>
	Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue
		If IsNothing(format) Then
			format = Me.DisplayFormat
		End If
		s = MyBase.ParseValue(s, format).ToString
		
		If Not IsNothing(s) Then
			Try
				If Not IsNothing(s) Then
					s = StringUtils.InvariantUCase(s)
					If Array.IndexOf(TrueValues, s) >= 0 Then
						Return New ColumnValue(True)
					ElseIf Array.IndexOf(FalseValues, s) >= 0 Then
						Return New ColumnValue(False)
					End If
					
					If Len(format) > 0 Then
						If s = StringUtils.InvariantUCase(Me.TrueValueOfFormat(format)) Then
							Return New ColumnValue(True)
						ElseIf s = StringUtils.InvariantUCase(Me.FalseValueOfFormat(format)) Then
							Return New ColumnValue(False)
						End If
					End If
				End If
			Catch
				Throw New Exception(Resources.RU.GetErrMsg_InvalidColumnValue(Me))
			End Try
			Return Nothing
		Else
			Return New ColumnValue(Nothing)
		End If
	End Function
	
	''' <summary>
	''' With a non-blank format, the matching field is returned, for example True with "Yes,No"
	''' gives "Yes". A blank format gives "True" or "False".
	''' </summary>
	Public Overrides Function FormatValue(ByVal value As ColumnValue, ByVal format As String) As String
		If IsNothing(format) Then
			format = Me.DisplayFormat
		End If
		If IsNothing(value) OrElse value.IsNull Then
			value = New ColumnValue(Me.DefaultValue)
		End If
		
		Dim v As ColumnValue = ConvertToNativeFormat(value)
		If IsNothing(v) OrElse v.IsNull Then
			Return Nothing
		End If
		
		If Len(Trim(format)) > 0 Then
			If CType(v.Value, Boolean) Then
				Return Me.TrueValueOfFormat(format)
			Else
				Return Me.FalseValueOfFormat(format)
			End If
		Else
			Return CType((v.Value), [Boolean]).ToString
		End If
	End Function

	''' <summary>
	''' The representation follows DbDataSystemType. Boolean targets get the value unchanged,
	''' numeric targets get Convert.ChangeType (True becomes 1), and string targets get the DbFormat
	''' text, for example "Y,N" gives "Y". Other target types and conversion errors give Nothing.
	''' </summary>
	Public Overrides Function ToDatabaseValue(ByVal value As ColumnValue) As Object
		If IsNothing(value) OrElse value.IsNull Then
			value = New ColumnValue(Me.DefaultValue)
		End If
		Dim v As ColumnValue = ConvertToNativeFormat(value)
		If Not IsValidValue(v) Then
			Dim errMessage As String = RU.GetErrMsg_InvalidColumnValue(Me)
			Throw New Exception(errMessage)
		End If

		If IsNothing(v) OrElse v.IsNull Then
			Return Nothing
		End If
		
		Try
			If DataTypes.IsTypeCodeBoolean(Me.DbDataSystemType) Then
				Return v.Value
			ElseIf DataTypes.IsTypeCodeNumeric(Me.DbDataSystemType) Then
				Return Convert.ChangeType(v.Value, Me.DbDataSystemType)
			ElseIf DataTypes.IsTypeCodeString(Me.DbDataSystemType) Then
				Return Me.FormatValue(v, Me.DbFormat)
			Else
				Return Nothing
			End If
		Catch
			Return Nothing
		End Try
	End Function
	
	''' <summary>
	''' Generation args, adapter and encoder are all required before any work is done. For Access
	''' adapters a non-null literal is returned as built, while every other case goes through the
	''' encoder.
	''' </summary>
	Public Overrides Function ToDatabaseString(ByVal value As ColumnValue, ByVal generationArgs As SqlProvider.SqlGenerationArgs) As String
		If generationArgs Is Nothing Then
			Throw New ArgumentNullException("generationArgs")
		End If
		Dim adapter As IRelationalDataAdapter = generationArgs.Adapter
		If adapter Is Nothing Then
			Throw New ArgumentNullException("The adapter is nothing.")
		End If

		Dim encoder As IAdapterSqlFragmentEncoder = generationArgs.Encoder
		If encoder Is Nothing Then
			Throw New ArgumentNullException("The adapter encoder is nothing.")
		End If

		Dim result As String = ToDatabaseStringHelper(value, generationArgs)
		If result Is Nothing OrElse adapter.AdapterMetaData.AdapterType <> AdapterMetaData.SQLAdapterType.Access Then
			result = encoder.Encode(result, DataTypes.IsDbTypeUnicodeString(Me.DbDataType), adapter)
		End If

		Return result
	End Function

	
	''' <summary>
	''' For boolean or numeric targets, the converted value's text is compared with the true tokens.
	''' A native True gives "TRUE", so the encoder's true literal is used, and anything else falls
	''' to the false literal.
	''' </summary>
	Private Function ToDatabaseStringHelper(ByVal value As ColumnValue, ByVal generationArgs As SqlProvider.SqlGenerationArgs) As String
		If IsNothing(value) OrElse value.IsNull Then
			value = New ColumnValue(Me.DefaultValue)
		End If
		Dim v As ColumnValue = ConvertToNativeFormat(value)
		If Not IsValidValue(v) Then
			Dim errMessage As String = RU.GetErrMsg_InvalidColumnValue(Me)
			Throw New Exception(errMessage)
		End If

		If IsNothing(v) OrElse v.IsNull Then
			Return Nothing
		End If

		Try
			If DataTypes.IsTypeCodeBoolean(Me.DbDataSystemType) Or DataTypes.IsTypeCodeNumeric(Me.DbDataSystemType) Then
				Dim adapter As IRelationalDataAdapter = generationArgs.Adapter
				Dim encoder As IAdapterSqlFragmentEncoder = generationArgs.Encoder
				For Each trueValue As String In TrueValues
					If trueValue.ToUpper(CultureInfo.InvariantCulture).Equals(v.ToString().ToUpper(CultureInfo.InvariantCulture)) Then
					    Return encoder.GetTrueValue(adapter)
					End If
				Next
				Return encoder.GetFalseValue(adapter)
			ElseIf DataTypes.IsTypeCodeString(Me.DbDataSystemType) Then
				Return Me.FormatValue(v, Me.DbFormat)
			Else
				Return Nothing
			End If
		Catch
			Return Nothing
		End Try
	End Function
	
#End Region ' Class Implementation
End Class
#End Region ' BooleanColumn

#Region "ClobColumn"
'
' ClobColumn
'
<Serializable()> _
Public Class ClobColumn
	Inherits BaseColumn
	''' <summary>
	''' This is the upper bound on character count checked by IsValidValue.
	''' </summary>
	Public Shared ReadOnly MAX_SIZE As Long = 4000000000
	
	Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
		Get
			Return BaseColumn.ColumnTypes.Very_Large_String
		End Get
	End Property
	
	Public Sub New(ByVal columnNumber As Int16, ByVal internalName As String, ByVal columnName As String, ByVal tableDef As TableDefinition, ByVal labelText As String)
		MyBase.New(columnNumber, internalName, columnName, tableDef, labelText)
		Me.ColumnValueType = TypeCode.String
	End Sub

	Public Overrides Function Clone() As Object
		Dim c As ClobColumn = New ClobColumn(Me.Number, Me.InternalName, Me.Name, Me.TableDefinition, "")
		c.InitializePropertiesFromColumn(Me)
		Return c
	End Function
	
	Public Overridable Function GetDefaultFileExtension() As String
		Dim defaultFileExtension As String = "txt"
		Return defaultFileExtension
	End Function

	''' <summary>
	''' Non-native values are replaced by their string form, and a failure in that conversion gives
	''' Nothing.
	''' </summary>
	Public Overrides Function ConvertToNativeFormat(ByVal value As ColumnValue) As ColumnValue
		If IsNothing(value) Then
			Return New ColumnValue(Nothing)
		End If
		
		If value.IsNull OrElse Me.IsColumnValueNativeFormat(value) Then
			Return value
		End If

		Try
			Dim sval As String = value.ToString
			Dim vval As New ColumnValue(sval)
			Return vval
		Catch
		End Try
		Return Nothing
	End Function
	
	''' <summary>
	''' Beyond the null and required rule, a string longer than MAX_SIZE is rejected.
	''' </summary>
	Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean
		Dim v As ColumnValue = ConvertToNativeFormat(value)

		' If the conversion failed, then the original value was invalid.
		If IsNothing(v) Then
			Return False
		End If
		
		If v.IsNull Then
			' Value is Null
			' Return True if Null is OK, otherwise return False
			Return Not Me.IsRequired
		Else
			Dim s As String = v.ToString
			If s.Length > ClobColumn.MAX_SIZE Then
				Return False
			End If
			Return True
		End If
	End Function
	
	''' <summary>
	''' Empty or missing text becomes null, and any other text is kept unchanged.
	''' </summary>
	Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue
		If IsNothing(s) OrElse s = "" Then
			Return New ColumnValue(Nothing)
		End If

		Return New ColumnValue(s)
	End Function
	
	''' <summary>
	''' The converted value's text is returned unchanged, and only a failed conversion gives
	''' Nothing.
	''' </summary>
	Public Overrides Function FormatValue(ByVal value As ColumnValue, ByVal format As String) As String
		If IsNothing(value) OrElse value.IsNull Then
			value = New ColumnValue(Me.DefaultValue)
		End If
		Dim v As ColumnValue = ConvertToNativeFormat(value)
		If IsNothing(v) Then
			Return Nothing
		End If
		
		Return v.ToString()
	End Function
	
	''' <summary>
	''' A value that is still null after DefaultValue is substituted goes to the database as
	''' Nothing. Otherwise its string form is sent.
	''' </summary>
	Public Overrides Function ToDatabaseValue(ByVal value As ColumnValue) As Object
		If IsNothing(value) OrElse value.IsNull Then
			value = New ColumnValue(Me.DefaultValue)
		End If
		Dim v As ColumnValue = ConvertToNativeFormat(value)
		If Not IsValidValue(v) Then
			Dim errMessage As String = RU.GetErrMsg_InvalidColumnValue(Me)
			Throw New Exception(errMessage)
		End If
		
		If IsNothing(v) OrElse v.IsNull Then
			Return Nothing
		End If
		
		Return v.ToString()
	End Function
End Class
#End Region ' ClobColumn


End Namespace
