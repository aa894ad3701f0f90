Imports System.Text
Imports System.Web.UI
Imports System.Data
Imports System.Data.OleDb
Imports System.ComponentModel
Imports GalvaVik.Base
Imports GalvaVik.Base.Resources
Imports GalvaVik.Base.Data.SqlProvider
Imports GalvaVik.Base.Utils

Namespace GalvaVik.Base.Data

''' <summary>
''' BaseColumn represents a Table Column.
''' </summary>
<Serializable()> Public MustInherit Class BaseColumn

#Region "Abstract methods that need to be supported by sub classes"

   ''' <summary>
   ''' This property represents the type of the column.
   ''' </summary>
   ''' <remarks>See list of column types in ColumnTypes enumeration.</remarks>
   Public MustOverride ReadOnly Property ColumnType() As BaseColumn.ColumnTypes

   ''' <summary>
   ''' Check whether the value is valid to be stored in a column
   ''' </summary>
   ''' <param name="value">Value to be checked</param>
   ''' <returns>True if valid, False otherwise</returns>
   ''' <remarks>This is based upon the code contraints properties like RequiredString, MinLength etc.</remarks>
   Public MustOverride Function IsValidValue(ByVal value As ColumnValue) As Boolean

   ''' Parse string literal to column value
   Public MustOverride Function ParseValue(ByVal s As String, _
        ByVal format As String) As ColumnValue

   ''' Format column value to string literal
   Public MustOverride Function FormatValue(ByVal value As ColumnValue, _
        ByVal format As String) As String

   ''' <summary>
   ''' Convert the specified column value to the equivalent database value.
   ''' </summary>
   ''' <param name="value">column value to be converted.</param>
   ''' <returns>Database value represented by the specified column value.</returns>
   Public MustOverride Function ToDatabaseValue(ByVal value As ColumnValue) As Object

#End Region

#Region "Properties"

   Public Shared Function ToColumnType(ByVal s As String) As ColumnTypes

      Try
         ' Spaces become underscores and case is ignored. For example, "credit card date" parses
         ' to Credit_Card_Date. Any failure, including a Nothing argument, is rethrown as
         ' ArgumentException with the original as inner exception.
         Dim myReturnValue As ColumnTypes = CType(System.Enum.Parse(GetType(ColumnTypes), s.Replace(" ", "_"), True), ColumnTypes)
         Return myReturnValue
      Catch ex As Exception
         Throw New ArgumentException(RU.GetErrMsg_InvalidEnumValueString(GetType(ColumnTypes)), "s", ex)
      End Try

   End Function

   Protected Const NOT_WRITABLE_MSG As String = _
     "This object's properties cannot be modified because it is ReadOnly."

   Private _IsReadOnly As Boolean = False

   ''' <summary>
   ''' Whether this class is ready only.  Read only classes cannot be modified, i.e.
   ''' calls tosetters will throw exceptions.  This makes the class suitable to be 
   ''' cached.
   ''' </summary>
   Public ReadOnly Property IsReadOnly() As Boolean
      Get
         Return _IsReadOnly
      End Get
   End Property

   ''' <remarks>
   ''' This should only be called by the table definitino 
   ''' </remarks>
   Protected Friend Sub SetReadOnly(ByVal b As Boolean)
      ' Passing False makes the column writable again.
      Me._IsReadOnly = b
   End Sub


   Private _DbDataType As String
   ''' <summary>
   ''' Represents the database data type for this column.
   ''' </summary>
   ''' <remarks>
   ''' This type stores information about the underlying type of a column in the database.
   ''' </remarks>
   Public Property DbDataType() As String
      Get
         Return _DbDataType
      End Get
      Set(ByVal Value As String)
         If Me.IsReadOnly Then
            Throw New InvalidOperationException(NOT_WRITABLE_MSG)
         End If
         _DbDataType = Value
      End Set
   End Property

   Private _DataType As System.Type

   Private _DbDataSystemType As TypeCode
   ''' <summary>
   ''' The underlying system type for this column.
   ''' </summary>
   ''' <remarks>
   ''' This has the same information as DbDataType, while expressed as a system type (ie a .NET Framework type).
   ''' </remarks>
   Public Property DbDataSystemType() As TypeCode
      Get
         ' The type code is derived lazily from DbDataType and the adapter type, then stored in
         ' the field. Writing the field directly, rather than through the setter, lets this work
         ' on a read-only column. If AdapterMetaData is Nothing, the result stays TypeCode.Empty
         ' and the lookup is tried again on the next read. TableDefinition must be set.
         If IsNothing(_DbDataSystemType) OrElse _DbDataSystemType = TypeCode.Empty Then
            If Not IsNothing(Me.TableDefinition.AdapterMetaData) Then
               _DbDataSystemType = DataTypes.DbTypeToSystemTypeCode(Me.DbDataType, Me.TableDefinition.AdapterMetaData.AdapterType)
            End If
         End If

         Return _DbDataSystemType
      End Get
      Set(ByVal Value As TypeCode)
         If Me.IsReadOnly Then
            Throw New InvalidOperationException(NOT_WRITABLE_MSG)
         End If
         _DbDataSystemType = Value
      End Set
   End Property


   ''' <summary>
   ''' The ConvertTo* methods branch on this type, not on DbDataSystemType.
   ''' </summary>
   Private _ColumnValueType As System.TypeCode

   ''' <summary>
   ''' Represents the type of the native format into which a column's value will be converted. 
   ''' </summary>
   ''' <remarks>
   ''' What the native format of the value in the application is, as opposed to how it is represented
   ''' in the database.  Not normally used by users who are generating code with this class, it is
   ''' used internally by the validation framework to store the native representation of a column's value.
   ''' For example, a DisplayAs Date string column would be a string.
   ''' </remarks>
   Public Property ColumnValueType() As System.TypeCode
      Get
         Return _ColumnValueType
      End Get
      Set(ByVal Value As System.TypeCode)
         If Me.IsReadOnly Then
            Throw New InvalidOperationException(NOT_WRITABLE_MSG)
         End If
         _ColumnValueType = Value
      End Set
   End Property


   Private _InternalName As String
   ''' <summary>
   ''' Needed in case we pass the Table Definition to the Framework later.
   ''' </summary>
   Public Property InternalName() As String
      Get
         Return _InternalName
      End Get
      Set(ByVal Value As String)

         If Me.IsReadOnly Then
            Throw New InvalidOperationException(NOT_WRITABLE_MSG)
         End If

         _InternalName = Value
         ' Clears the cached UniqueName so the next read picks up the new internal name.
         _UniqueName_Cached = Nothing
      End Set
   End Property


   Public ReadOnly Property UniqueName() As String
      Get
         If IsNothing(_UniqueName_Cached) Then
            ' Built on first read and kept until InternalName, PhysicalTableAlias or InnerColumn
            ' is set. For example, alias "O" and internal name "OrderID" give "O.OrderID".
            _UniqueName_Cached = Me.PhysicalTableAlias & "." & Me.InternalName
         End If
         Return _UniqueName_Cached
      End Get
   End Property
   ''' <summary>
   ''' The cache is not serialized. After deserialization it starts as Nothing and is rebuilt on the
   ''' first read of UniqueName.
   ''' </summary>
   <NonSerialized()> Private _UniqueName_Cached As String = Nothing

   Private _Number As Short
   ''' <summary>
   ''' Number of the column in the table.
   ''' </summary>
   ''' <remarks>
   ''' In databased terms, if a table has, say 3 columns, this is the ordinal column number, in this case 1-3
   ''' </remarks>
   ''' 
   Public Property Number() As Short
      Get
         Return _Number
      End Get
      Set(ByVal Value As Short)

         If Me.IsReadOnly Then
            Throw New InvalidOperationException(NOT_WRITABLE_MSG)
         End If

         ' Zero is accepted; only negative numbers are rejected.
         If Value < 0 Then
            Throw New ArgumentOutOfRangeException("Number", Value, RU.GetErrMsg(RU.ErrRes.MustBeNonNegative))
         End If

         _Number = Value
      End Set
   End Property

   Private _Name As String
   Public Property Name() As String
      Get
         Return _Name
      End Get
      Set(ByVal Value As String)
         If Me.IsReadOnly Then
            Throw New InvalidOperationException(NOT_WRITABLE_MSG)
         End If
         _Name = Value
      End Set
   End Property

   Private _TableDefinition As TableDefinition
   ''' <summary>
   ''' The TableDefinition to which this column belongs
   ''' </summary>
   Public Property TableDefinition() As TableDefinition
      Get
         Return _TableDefinition
      End Get
      Set(ByVal Value As TableDefinition)

         If Me.IsReadOnly Then
            Throw New InvalidOperationException(NOT_WRITABLE_MSG)
         End If

         _TableDefinition = Value
      End Set
   End Property

   Public ReadOnly Property PhysicalTableDefinition() As TableDefinition
      Get
         ' Uses the innermost column's table, which is this column's own TableDefinition when
         ' InnerColumn is Nothing.
         Return Me.PhysicalColumn.TableDefinition
      End Get
   End Property


   Private _PhysicalTableAlias As String
   Public Property PhysicalTableAlias() As String
      Get
         If IsNothing(_PhysicalTableAlias) Then
            ' Nothing means the alias is taken from the physical table each time. An empty string
            ' is not Nothing, so it is returned as is.
            Return Me.PhysicalTableDefinition.TableAliasName
         Else
            Return _PhysicalTableAlias
         End If
      End Get
      Set(ByVal Value As String)

         If Me.IsReadOnly Then
            Throw New InvalidOperationException(NOT_WRITABLE_MSG)
         End If

         _PhysicalTableAlias = Value
         ' Clears the cached UniqueName so the next read picks up the new alias.
         _UniqueName_Cached = Nothing
      End Set
   End Property

   Private _InnerColumn As BaseColumn
   Public Property InnerColumn() As BaseColumn
      Get
         Return _InnerColumn
      End Get
      Set(ByVal Value As BaseColumn)
         If Me.IsReadOnly Then
            Throw New InvalidOperationException(NOT_WRITABLE_MSG)
         End If

         _InnerColumn = Value
         ' UniqueName can fall back to the physical table's alias, which is found through the
         ' inner column chain. Changing the inner column therefore has to clear the cache.
         _UniqueName_Cached = Nothing
      End Set
   End Property

   Public ReadOnly Property PhysicalColumn() As BaseColumn
      Get
         Dim col As BaseColumn
         col = Me
         ' Follows InnerColumn down to the innermost column. The chain must end in a column with
         ' no InnerColumn, because the loop has no other exit. A column without an inner column is
         ' its own physical column.
         While Not IsNothing(col.InnerColumn)
            col = col.InnerColumn
         End While
         Return col
      End Get
   End Property

   ''' <summary>
   ''' The table definition for this row group.
   ''' </summary>
   Public ReadOnly Property InnerTableDefinition() As TableDefinition
      Get
         ' Uses only the immediate inner column, unlike PhysicalTableDefinition, which follows the
         ' whole chain.
         Dim col As BaseColumn = Me.InnerColumn
         If IsNothing(col) Then
            Return Nothing
         End If
         Return col.TableDefinition
      End Get
   End Property


   Private _DefaultValue As String
   ''' <summary>
   ''' The ColumnDefault text
   ''' </summary>
   Public Property DefaultValue() As String
      Get
         Return _DefaultValue
      End Get
      Set(ByVal Value As String)
         If Me.IsReadOnly Then
            Throw New InvalidOperationException(NOT_WRITABLE_MSG)
         End If
         _DefaultValue = Value
      End Set
   End Property

   Private _DbDefaultValue As String
   ''' <summary>
   ''' The ColumnDbDefault text
   ''' </summary>
   Public Property DatabaseDefaultValue() As String
      Get
         Return _DbDefaultValue
      End Get
      Set(ByVal Value As String)
         If Me.IsReadOnly Then
            Throw New InvalidOperationException(NOT_WRITABLE_MSG)
         End If
         _DbDefaultValue = Value
      End Set
   End Property

   Public Const DEFAULT_FORMAT As String = ""

   Private _DisplayFormat As String

   ''' <summary>
   ''' Represents the display format for the native format value.
   ''' </summary>
   ''' <remarks>
   ''' A db/d yyyy or just MMM, very necessary for columns with format properties (that have a date types or strings), otherwise, 
   '''   useless 
   ''' </remarks>
   Public Overridable Property DisplayFormat() As String
      Get
         Return _DisplayFormat
      End Get
      Set(ByVal Value As String)

         If Me.IsReadOnly Then
            Throw New InvalidOperationException(NOT_WRITABLE_MSG)
         End If

         ' The base check accepts any value. The ToDisplayStringFormat and DbFormat checks
         ' delegate to IsValidDisplayFormat, so overriding it alone tightens all three.
         If Not Me.IsValidDisplayFormat(Value) Then
            Throw New ArgumentOutOfRangeException("DisplayFormat", Value, Nothing)
         End If

         _DisplayFormat = Value
      End Set
   End Property

   Private _ToDisplayStringFormat As String
   ''' <summary>
   ''' The format for the ToDisplayString() method.
   ''' </summary>
   ''' <remarks>
   ''' Calls sub-object's formatting method
   '''  if value is set, use it, else try to use DisplayFormat for backward compatibility
   ''' </remarks>
   Public Overridable Property ToDisplayStringFormat() As String
      Get
         Return _ToDisplayStringFormat
      End Get
      Set(ByVal Value As String)
         If Me.IsReadOnly Then
            Throw New InvalidOperationException(NOT_WRITABLE_MSG)
         End If

         If Not Me.IsValidToDisplayStringFormat(Value) Then
            Throw New ArgumentOutOfRangeException("ToDisplayStringFormat", Value, Nothing)
         End If

         _ToDisplayStringFormat = Value
      End Set
   End Property

   Private _DbFormat As String

   ''' <summary>
   ''' Database Format
   ''' </summary>
   Public Overridable Property DbFormat() As String
      Get
         Return _DbFormat
      End Get
      Set(ByVal Value As String)
         If Me.IsReadOnly Then
            Throw New InvalidOperationException(NOT_WRITABLE_MSG)
         End If

         If Not Me.IsValidDbFormat(Value) Then
            Throw New ArgumentOutOfRangeException("DbFormat", Value, Nothing)
         End If

         _DbFormat = Value
      End Set
   End Property

   Private _IsIdentity As Boolean
   ''' <summary>
   ''' Whether this column is an Identity
   ''' </summary>
   Public Property IsIdentity() As Boolean
      Get
         Return _IsIdentity
      End Get
      Set(ByVal Value As Boolean)
         If Me.IsReadOnly Then
            Throw New InvalidOperationException(NOT_WRITABLE_MSG)
         End If
         _IsIdentity = Value
      End Set
   End Property

   Private _IsIndexed As Boolean
   Public Property IsIndexed() As Boolean
      Get
         Return _IsIndexed
      End Get
      Set(ByVal Value As Boolean)
         If Me.IsReadOnly Then
            Throw New InvalidOperationException(NOT_WRITABLE_MSG)
         End If
         _IsIndexed = Value
      End Set
   End Property

   Private _IsRequired As Boolean
   Public Property IsRequired() As Boolean
      Get
         Return _IsRequired
      End Get
      Set(ByVal Value As Boolean)
         If Me.IsReadOnly Then
            Throw New InvalidOperationException(NOT_WRITABLE_MSG)
         End If
         _IsRequired = Value
      End Set
   End Property

   Private _IsUnique As Boolean
   ''' <summary>
   ''' Keep it as a column attribute? No, seems to make more sense as an index attribute.
   ''' </summary>
   Public Property IsUnique() As Boolean
      Get
         Return _IsUnique
      End Get
      Set(ByVal Value As Boolean)
         If Me.IsReadOnly Then
            Throw New InvalidOperationException(NOT_WRITABLE_MSG)
         End If
         _IsUnique = Value
      End Set
   End Property

   Private _IsValuesComputed As Boolean
   Public Property IsValuesComputed() As Boolean
      Get
         Return _IsValuesComputed
      End Get
      Set(ByVal Value As Boolean)
         If Me.IsReadOnly Then
            Throw New InvalidOperationException(NOT_WRITABLE_MSG)
         End If
         _IsValuesComputed = Value
      End Set
   End Property

   Private _IsAllowsValueModification As Boolean

   ''' <summary>
   '''  ReadOnly attribute in the database (a column is ReadWrite by default)
   '''   this information will be used to determine whether setting this column value
   '''   will lead to a DBCmd Insert or Update statement
   ''' </summary>
   Public Property IsValuesReadOnly() As Boolean
      Get
         Return _IsAllowsValueModification
      End Get
      Set(ByVal Value As Boolean)
         If Me.IsReadOnly Then
            Throw New InvalidOperationException(NOT_WRITABLE_MSG)
         End If
         _IsAllowsValueModification = Value
      End Set
   End Property

   ''' <summary>
   ''' Indicates that a column is sortable.  This attribute is not exported in the schema
   ''' because the schema does not  distinguish between the native types of databases.  In general
   ''' boolean values are sortable.
   ''' </summary>
   ''' <param name="adapterData"></param>
   Default Public Overridable ReadOnly Property IsValuesSortable(ByVal adapterData As SqlProvider.AdapterMetaData) As Boolean
      Get
         ' adapterData must not be Nothing.
         Return DataTypes.IsValuesSortable(Me.DbDataType, adapterData.AdapterType)
      End Get
   End Property

   ''' <summary>
   ''' Indicates whether the database value can be summed
   ''' </summary>
   Public Overridable ReadOnly Property IsValuesSummable() As Boolean
      Get
         ' Depends on the application value type, not on the database type.
         Return Me.IsColumnValueTypeNumeric
      End Get
   End Property

   ''' <summary>
   ''' Indicates whether this data type supports exportable data.
   ''' </summary>
   Public Overridable ReadOnly Property IsValuesExportable(ByVal adapterData As AdapterMetaData) As Boolean
      Get
         ' adapterData must not be Nothing.
         Return BaseColumn.IsColumnValuesExportable(Me.ColumnType, Me.DbDataType, adapterData.AdapterType)
      End Get
   End Property

   Public Overridable ReadOnly Property IsDbValuesCaseSensitive() As Boolean
      Get
         Dim b As Boolean = False
         ' True for string database types and variant database types; every other type is treated
         ' as case-insensitive.
         If DataTypes.IsTypeCodeString(Me.DbDataSystemType) Then
            b = True
         ElseIf DataTypes.IsDbTypeVariant(Me.DbDataType) Then
            b = True
         End If
         Return b
      End Get
   End Property

   <EditorBrowsable(EditorBrowsableState.Never)> _
   Public Overridable Function IsValidDisplayFormat(ByVal format As String) As Boolean
      Return True
   End Function

   <EditorBrowsable(EditorBrowsableState.Never)> _
   Public Overridable Function IsValidToDisplayStringFormat(ByVal format As String) As Boolean
      Return Me.IsValidDisplayFormat(format)
   End Function

   <EditorBrowsable(EditorBrowsableState.Never)> _
   Public Overridable Function IsValidDbFormat(ByVal format As String) As Boolean
      Return Me.IsValidDisplayFormat(format)
   End Function

#End Region

#Region "Methods that are common to all columns"

   ''' <summary>
   '''  Is this column a Primary Key
   ''' </summary>
   Public Function IsPrimaryKeyElement() As Boolean
      ' Requires TableDefinition to be set. The same applies to the other key checks below.
      Return Me.TableDefinition.IsPrimaryKeyElement(Me)
   End Function

   ''' <summary>
   '''  Is this column a Foreign Key
   ''' </summary>
   Public Function IsForeignKeyElement() As Boolean
      Return Me.TableDefinition.IsForeignKeyElement(Me)
   End Function

   Public Function IsCompositeForeignKeyElement() As Boolean
      Return Me.TableDefinition.IsCompositeForeignKeyElement(Me)
   End Function

   Public Function IsNonCompositeForeignKeyElement() As Boolean
      Return Me.TableDefinition.IsNonCompositeForeignKeyElement(Me)
   End Function


   ''' <summary>
   ''' Indicates whether the column value type is a Binary TypeCode.
   ''' </summary>
   ''' <returns></returns>
   ''' <remarks>
   ''' Should check the value data type which is the type of the of the native format of the column value.
   ''' </remarks>
   Public Function IsColumnValueTypeBinary() As Boolean
      Return DataTypes.IsTypeCodeBinary(Me.ColumnValueType)
   End Function

   ''' <summary>
   ''' Indicates whether the column value type is a Boolean TypeCode.
   ''' </summary>
   Public Function IsColumnValueTypeBoolean() As Boolean
      Return DataTypes.IsTypeCodeBoolean(Me.ColumnValueType)
   End Function

   ''' <summary>
   ''' Indicates whether the column value of this type is a DateTime.
   ''' </summary>
   ''' <remarks>
   ''' Should check the value data type which is the type of the of the native format of the column value.
   ''' </remarks>
   Public Function IsColumnValueTypeDateTime() As Boolean
      Return DataTypes.IsTypeCodeDateTime(Me.ColumnValueType)
   End Function

   ''' <summary>
   ''' Indicates whether the column value of this type is numeric.
   ''' </summary>
   ''' <remarks>
   ''' Should check the value data type which is the type of the of the native format of the column value.
   ''' </remarks>
   Public Function IsColumnValueTypeNumeric() As Boolean
      Return DataTypes.IsTypeCodeNumeric(Me.ColumnValueType)
   End Function

   ''' <summary>
   ''' Indicates whether the column value of this type is a String.
   ''' </summary>
   ''' <remarks>
   ''' Should check the value data type which is the type of the of the native format of the column value.
   ''' </remarks>
   Public Function IsColumnValueTypeString() As Boolean
      Return DataTypes.IsTypeCodeString(Me.ColumnValueType)
   End Function

   Public Overridable Function IsColumnValueNativeFormat(ByVal value As ColumnValue) As Boolean
      ' Nothing is not native, but a null value counts as native for every column type.
      If IsNothing(value) Then
         Return False
      End If

      If value.IsNull Then
         Return True
      Else
         Return value.ValueType = Me.ColumnValueType
      End If
   End Function

   Protected Sub New(ByVal columnNumber As Short, _
                     ByVal internalColumnName As String, _
                     ByVal columnName As String, _
                     ByVal tableDef As TableDefinition)
      ' Goes through the property setters, so a negative column number throws here. _IsReadOnly is
      ' still False at this point, so the writes succeed.
      Me.Number = columnNumber
      Me.InternalName = internalColumnName
      Me.Name = columnName
      Me.TableDefinition = tableDef
   End Sub

   ''' <summary>
   ''' Check condition of two column object.
   ''' Empty safe
   ''' </summary>
   ''' 
   Public Overloads Shared Function Equals(ByVal obj1 As BaseColumn, _
                                 ByVal obj2 As BaseColumn) As Boolean
      ' Two Nothing arguments are equal. A Nothing first argument against any column is not equal,
      ' and a Nothing second argument is rejected by the instance Equals.
      If IsNothing(obj1) AndAlso IsNothing(obj2) Then
         Return True
      ElseIf IsNothing(obj1) Then
         Return False
      Else
         Return obj1.Equals(obj2)
      End If
   End Function

   Public Overrides Function Equals(ByVal obj As Object) As Boolean

      Try
         If IsNothing(obj) Then
            Return False
         End If
         If Me Is obj Then
            Return True
         End If
         If Not (TypeOf obj Is BaseColumn) Then
            Return False
         End If
         Dim c As BaseColumn = CType(obj, BaseColumn)
         ' Only ColumnType, Number, Name and InternalName are compared. Columns with these equal
         ' but in different tables or aliases count as equal.
         If Me.ColumnType <> c.ColumnType Then
            Return False
         End If
         If Me.Number <> c.Number Then
            Return False
         End If
         If Not String.Equals(Me.Name, c.Name) Then
            Return False
         End If
         If Not String.Equals(Me.InternalName, c.InternalName) Then
            Return False
         End If
         Return True

      Catch ex As Exception
         ' Any exception while comparing counts as not equal.
         Return False
      End Try

   End Function

   Public Overrides Function GetHashCode() As Integer
      Try
         ' Uses the same fields Equals compares, apart from ColumnType, so equal columns get equal
         ' hashes. A Nothing string concatenates as empty; for example, "ID", "Id" and 1 hash the
         ' text "IDId1".
         Return (Me.InternalName & Me.Name & Me.Number).GetHashCode
      Catch ex As Exception
         Return -1
      End Try
   End Function

   ''' <summary>
   ''' Return the name of a corresponding variable to be used in VB based
   ''' on a given column Name
   ''' </summary>
   ''' <remarks>
   ''' VB variable pattern: ALPHABETS + NUMERIC + _
   ''' </remarks>
   ''' <param name="columnName">columnName to be mapped to the VB name.</param>
   Public Overloads Shared Function GetVbName(ByVal columnName As String) As String
      If IsNothing(columnName) Then
         Throw New ArgumentNullException("columnName")
      End If
      ' Every character other than a letter or digit becomes "_". For example, "2nd Qty" becomes
      ' "2nd_Qty", then gets the leading "_" below, giving "_2nd_Qty". The name needs at least one
      ' non-blank character, because Chars(0) of an empty string throws IndexOutOfRangeException.
      Dim c As Char() = columnName.Trim.ToCharArray
      Dim j As Integer
      For j = 0 To c.Length - 1
         If Not Char.IsLetterOrDigit(c(j)) Then
            c(j) = "_"c
         End If
      Next
      Dim s As String = New String(c)
      If Char.IsDigit(s.Chars(0)) Then
         s = "_" & s
      End If
      ' A name made only of underscores gets "Field" appended, so "#" becomes "_Field".
      If StringUtils.RemoveCharsFromString(CType("_", Char()), s).Length < 1 Then
         s = s & "Field"
      End If
      Return s
   End Function

#End Region

#Region "Conversion methods"

   ''' <summary>
   ''' Convert the specified column value to its equivalent binary representation.
   ''' </summary>
   ''' <param name="value">Column value to convert.</param>
   ''' <returns>Byte array that represents the specified column value.</returns>
   ''' <remarks>
   ''' Invokes ConvertToNativeFormat(value) before converting to Binary format.
   ''' Numeric types are read right-to-left when converted to a byte array.
   ''' All other types are read left-to-right when converted to a byte string.
   ''' </remarks>
   Public Overridable Function ConvertToBinary(ByVal value As ColumnValue) As Byte()
      If IsColumnValueTypeNumeric() Then

         ' Read binary numbers right-to-left.
         Dim myByte As Byte = ConvertToByte(value)
         Dim myByteArray(0) As Byte
         myByteArray(0) = myByte
         Return myByteArray

      ElseIf IsColumnValueTypeBinary() Then

         value = ConvertToNativeFormat(value)
         Return CType(value.Value, Byte())

      ElseIf IsColumnValueTypeBoolean() Then

         Dim myByteArray(0) As Byte
         ' True gives {1} and False gives {0}.
         myByteArray(0) = ConvertToByte(value)
         Return myByteArray

      Else

         ' Read binary strings left-to-right.
         Dim myString As String = ConvertToString(value)
         ' An empty string or one starting with "0x" is read as hex text. Any other text becomes
         ' its UTF-8 bytes, so "AB" gives {65, 66}.
         If Len(myString) = 0 OrElse myString.StartsWith("0x") Then
            Return BinaryColumn.ParseHexString(myString)
         End If
         Dim myEncoding As Encoding = Encoding.UTF8
         Return myEncoding.GetBytes(myString)

      End If
   End Function

   ''' <summary>
   ''' Convert the specified column value to its equivalent boolean representation.
   ''' </summary>
   ''' <param name="value">Column value to convert.</param>
   ''' <returns>Boolean value that represents the specified column value.</returns>
   ''' <remarks>Invokes ConvertToNativeFormat(value) before converting to Boolean format.</remarks>
   Public Overridable Function ConvertToBoolean(ByVal value As ColumnValue) As Boolean
      If IsColumnValueTypeNumeric() Then

         value = ConvertToNativeFormat(value)
         If TypeOf value.Value Is Int64 Then
            Return Convert.ToBoolean(ConvertToInt64(value))
         ElseIf TypeOf value.Value Is Decimal Then
            Return Convert.ToBoolean(ConvertToDecimal(value))
         ElseIf TypeOf value.Value Is Double Then
            Return Convert.ToBoolean(ConvertToDouble(value))
         Else
            Return Convert.ToBoolean(ConvertToString(value))
         End If

      ElseIf IsColumnValueTypeBinary() Then

         Dim myArray() As Byte = ConvertToBinary(value)
         ' An empty or missing array counts as False, and a single byte counts as True when it is
         ' nonzero.
         If IsNothing(myArray) OrElse myArray.Length < 1 Then
            Return False
         ElseIf myArray.Length = 1 Then
            Return Convert.ToBoolean(myArray(0))
         Else
            Return Convert.ToBoolean(myArray)
         End If

      ElseIf IsColumnValueTypeBoolean() Then

         value = ConvertToNativeFormat(value)
         Return CType(value.Value, Boolean)

      ElseIf IsColumnValueTypeDateTime() Then

         Return Convert.ToBoolean(ConvertToDateTime(value))

      ElseIf IsColumnValueTypeString() Then

         ' Convert accepts only "True" or "False" in any case. Other text throws FormatException.
         Return Convert.ToBoolean(ConvertToString(value))

      Else

         Return Convert.ToBoolean(value.Value)

      End If
   End Function

   ''' <summary>
   ''' Convert the specified column value to its equivalent Byte representation.
   ''' </summary>
   ''' <param name="value">Column value to convert.</param>
   ''' <returns>Byte value that represents the specified column value.</returns>
   ''' <remarks>Invokes ConvertToNativeFormat(value) before converting to Byte format.</remarks>
   Public Overridable Function ConvertToByte(ByVal value As ColumnValue) As Byte
      If IsColumnValueTypeNumeric() Then

         value = ConvertToNativeFormat(value)
         If TypeOf value.Value Is Int64 Then
            Return Convert.ToByte(ConvertToInt64(value))
         ElseIf TypeOf value.Value Is Decimal Then
            Return Convert.ToByte(ConvertToDecimal(value))
         ElseIf TypeOf value.Value Is Double Then
            Return Convert.ToByte(ConvertToDouble(value))
         Else
            Return Convert.ToByte(ConvertToString(value))
         End If

      ElseIf IsColumnValueTypeBinary() Then

         Dim myArray() As Byte = ConvertToBinary(value)
         ' An empty or missing array yields 0, and a single byte is returned as is.
         If IsNothing(myArray) OrElse myArray.Length < 1 Then
            Return 0
         ElseIf myArray.Length = 1 Then
            Return myArray(0)
         Else
            Return Convert.ToByte(myArray)
         End If

      ElseIf IsColumnValueTypeBoolean() Then

         Return Convert.ToByte(ConvertToBoolean(value))

      ElseIf IsColumnValueTypeDateTime() Then

         Return Convert.ToByte(ConvertToDateTime(value))

      ElseIf IsColumnValueTypeString() Then

         Return Convert.ToByte(ConvertToString(value))

      Else

         Return Convert.ToByte(value.Value)

      End If
   End Function

   ''' <summary>
   ''' Convert the specified column value to its equivalent Char representation.
   ''' </summary>
   ''' <param name="value">Column value to convert.</param>
   ''' <returns>Char value that represents the specified column value.</returns>
   Public Overridable Function ConvertToChar(ByVal value As ColumnValue) As Char
      If IsColumnValueTypeNumeric() Then

         value = ConvertToNativeFormat(value)
         If TypeOf value.Value Is Int64 Then
            Return Convert.ToChar(ConvertToInt64(value))
         ElseIf TypeOf value.Value Is Decimal Then
            Return Convert.ToChar(ConvertToDecimal(value))
         ElseIf TypeOf value.Value Is Double Then
            Return Convert.ToChar(ConvertToDouble(value))
         Else
            Return Convert.ToChar(ConvertToString(value))
         End If

      ElseIf IsColumnValueTypeBoolean() Then

         Return Convert.ToChar(ConvertToBoolean(value))

      ElseIf IsColumnValueTypeDateTime() Then

         Return Convert.ToChar(ConvertToDateTime(value))

      Else

         Dim myString As String = ConvertToString(value)
         If Len(myString) < 1 Then
            ' An empty string gives Nothing, which is the character with code 0. Strings longer
            ' than one character throw.
            Return Nothing
         ElseIf Len(myString) = 1 Then
            Return Convert.ToChar(myString)
         Else
            Throw New ArgumentOutOfRangeException("value", value, Nothing)
         End If

      End If
   End Function

   ''' <summary>
   ''' Convert the specified column value to its equivalent DateTime representation.
   ''' </summary>
   ''' <param name="value">Column value to convert.</param>
   ''' <returns>DateTime that represents the specified column value.</returns>
   ''' <remarks>Invokes ConvertToNativeFormat(value) before converting to DateTime format.</remarks>
   Public Overridable Function ConvertToDateTime(ByVal value As ColumnValue) As Date
      If IsColumnValueTypeNumeric() Then

         value = ConvertToNativeFormat(value)
         If TypeOf value.Value Is Int64 Then
            Return Convert.ToDateTime(ConvertToInt64(value))
         ElseIf TypeOf value.Value Is Decimal Then
            Return Convert.ToDateTime(ConvertToDecimal(value))
         ElseIf TypeOf value.Value Is Double Then
            Return Convert.ToDateTime(ConvertToDouble(value))
         Else
            Return Convert.ToDateTime(ConvertToString(value))
         End If

      ElseIf IsColumnValueTypeBoolean() Then

         Return Convert.ToDateTime(ConvertToBoolean(value))

      ElseIf IsColumnValueTypeDateTime() Then

         value = ConvertToNativeFormat(value)
         Return CType(value.Value, DateTime)

      ElseIf IsColumnValueTypeBoolean() Then

         Return Convert.ToDateTime(ConvertToBoolean(value))

      Else

         Dim myString As String = ConvertToString(value)
         If Len(myString) < 1 Then
            ' An empty string gives Nothing, which is DateTime.MinValue, rather than throwing.
            Return Nothing
         End If
         Return Convert.ToDateTime(myString)

      End If
   End Function

   ''' <summary>
   ''' Convert the specified column value to its equivalent Decimal representation.
   ''' </summary>
   ''' <param name="value">Column value to convert.</param>
   ''' <returns>Decimal value that represents the specified column value.</returns>
   ''' <remarks>Invokes ConvertToNativeFormat(value) before converting to Decimal format.</remarks>
   Public Overridable Function ConvertToDecimal(ByVal value As ColumnValue) As Decimal
      If IsColumnValueTypeNumeric() Then

         value = ConvertToNativeFormat(value)
         If TypeOf value.Value Is Int64 Then
            Return Convert.ToDecimal(DirectCast(value.Value, Int64))
         ElseIf TypeOf value.Value Is Decimal Then
            Return DirectCast(value.Value, Decimal)
         ElseIf TypeOf value.Value Is Double Then
            Return Convert.ToDecimal(DirectCast(value.Value, Double))
         ElseIf TypeOf value.Value Is String Then
            Return Convert.ToDecimal(DirectCast(value.Value, String))
         Else
            Return Convert.ToDecimal(value.Value)
         End If

      ElseIf IsColumnValueTypeBoolean() Then

         Return Convert.ToDecimal(ConvertToBoolean(value))

      ElseIf IsColumnValueTypeDateTime() Then

         Return Convert.ToDecimal(ConvertToDateTime(value))

      ElseIf IsColumnValueTypeBoolean() Then

         Return Convert.ToDecimal(ConvertToBoolean(value))

      Else

         Dim myString As String = ConvertToString(value)
         If Len(myString) < 1 Then
            ' An empty string gives 0 rather than throwing.
            Return Nothing
         End If
         Return Convert.ToDecimal(myString)

      End If
   End Function

   ''' <summary>
   ''' Convert the specified column value to its equivalent Double representation.
   ''' </summary>
   ''' <param name="value">Column value to convert.</param>
   ''' <returns>Double value that represents the specified column value.</returns>
   ''' <remarks>Invokes ConvertToNativeFormat(value) before converting to Double format.</remarks>
   Public Overridable Function ConvertToDouble(ByVal value As ColumnValue) As Double
      If IsColumnValueTypeNumeric() Then

         value = ConvertToNativeFormat(value)
         If TypeOf value.Value Is Int64 Then
            Return Convert.ToDouble(DirectCast(value.Value, Int64))
         ElseIf TypeOf value.Value Is Decimal Then
            Return Convert.ToDouble(DirectCast(value.Value, Decimal))
         ElseIf TypeOf value.Value Is Double Then
            Return DirectCast(value.Value, Double)
         ElseIf TypeOf value.Value Is String Then
            Return Convert.ToDouble(DirectCast(value.Value, String))
         Else
            Return Convert.ToDouble(value.Value)
         End If

      ElseIf IsColumnValueTypeBoolean() Then

         Return Convert.ToDouble(ConvertToBoolean(value))

      ElseIf IsColumnValueTypeDateTime() Then

         Return Convert.ToDouble(ConvertToDecimal(value))

      ElseIf IsColumnValueTypeBoolean() Then

         Return Convert.ToDouble(ConvertToBoolean(value))

      Else

         Dim myString As String = ConvertToString(value)
         If Len(myString) < 1 Then
            ' An empty string gives 0 rather than throwing.
            Return Nothing
         End If
         Return Convert.ToDouble(myString)

      End If
   End Function

   ''' <summary>
   ''' Convert the specified column value to its equivalent Int16 representation.
   ''' </summary>
   ''' <param name="value">Column value to convert.</param>
   ''' <returns>Int16 value that represents the specified column value.</returns>
   ''' <remarks>Invokes ConvertToNativeFormat(value) before converting to Int16 format.</remarks>
   Public Overridable Function ConvertToInt16(ByVal value As ColumnValue) As Short

      ' Narrowed from Int64. Values outside -32768..32767, such as 40000, throw OverflowException.
      Return Convert.ToInt16(ConvertToInt64(value))

   End Function

   ''' <summary>
   ''' Convert the specified column value to its equivalent Int32 representation.
   ''' </summary>
   ''' <param name="value">Column value to convert.</param>
   ''' <returns>Int32 value that represents the specified column value.</returns>
   ''' <remarks>Invokes ConvertToNativeFormat(value) before converting to Int32 format.</remarks>
   Public Overridable Function ConvertToInt32(ByVal value As ColumnValue) As Integer

      ' Narrowed from Int64. Values outside the Int32 range throw OverflowException.
      Return Convert.ToInt32(ConvertToInt64(value))

   End Function

   ''' <summary>
   ''' Convert the specified column value to its equivalent Int64 representation.
   ''' </summary>
   ''' <param name="value">Column value to convert.</param>
   ''' <returns>Int64 value that represents the specified column value.</returns>
   ''' <remarks>Invokes ConvertToNativeFormat(value) before converting to Int64 format.</remarks>
   Public Overridable Function ConvertToInt64(ByVal value As ColumnValue) As Int64

      If IsColumnValueTypeNumeric() Then

         value = ConvertToNativeFormat(value)
         If TypeOf value.Value Is Int64 Then
            Return DirectCast(value.Value, Int64)
         ElseIf TypeOf value.Value Is Decimal Then
            Return Convert.ToInt64(DirectCast(value.Value, Decimal))
         ElseIf TypeOf value.Value Is Double Then
            ' Convert rounds half to even. For example, 2.5 becomes 2 and 3.5 becomes 4; the
            ' Decimal branch above rounds the same way.
            Return Convert.ToInt64(DirectCast(value.Value, Double))
         ElseIf TypeOf value.Value Is String Then
            Return Convert.ToInt64(DirectCast(value.Value, String))
         Else
            Return Convert.ToInt64(value.Value)
         End If

      ElseIf IsColumnValueTypeBoolean() Then

         Return Convert.ToInt64(ConvertToBoolean(value))

      ElseIf IsColumnValueTypeDateTime() Then

         Return Convert.ToInt64(ConvertToDecimal(value))

      ElseIf IsColumnValueTypeBoolean() Then

         Return Convert.ToInt64(ConvertToBoolean(value))

      Else

         Dim myString As String = ConvertToString(value)
         If Len(myString) < 1 Then
            ' An empty string gives 0 rather than throwing.
            Return Nothing
         End If
         Return Convert.ToInt64(myString)

      End If
   End Function

   ''' <summary>
   ''' Convert the specified column value to its equivalent SByte representation.
   ''' </summary>
   ''' <param name="value">Column value to convert.</param>
   ''' <returns>SByte value that represents the specified column value.</returns>
   ''' <remarks>Invokes ConvertToNativeFormat(value) before converting to SByte format.</remarks>
   Public Overridable Function ConvertToSByte(ByVal value As ColumnValue) As SByte

      ' Narrowed through Int16. Values outside -128..127 throw OverflowException.
      Return Convert.ToSByte(ConvertToInt16(value))

   End Function

   ''' <summary>
   ''' Convert the specified column value to its equivalent Single representation.
   ''' </summary>
   ''' <param name="value">Column value to convert.</param>
   ''' <returns>Single value that represents the specified column value.</returns>
   ''' <remarks>Invokes ConvertToNativeFormat(value) before converting to Single format.</remarks>
   Public Overridable Function ConvertToSingle(ByVal value As ColumnValue) As Single

      ' Goes through Double, so precision beyond Single is lost.
      Return Convert.ToSingle(ConvertToDouble(value))

   End Function

   ''' <summary>
   ''' Convert the specified column value to its equivalent String representation.
   ''' </summary>
   ''' <param name="value">Column value to convert.</param>
   ''' <returns>String value that represents the specified column value.</returns>
   Public Overridable Function ConvertToString(ByVal value As ColumnValue) As String

      ' Passes Nothing as the format, so the result depends on how the subclass's FormatValue
      ' treats a missing format.
      Return FormatValue(value)

   End Function

   ''' <summary>
   ''' Convert the specified column value to its equivalent UInt16 representation.
   ''' </summary>
   ''' <param name="value">Column value to convert.</param>
   ''' <returns>UInt16 value that represents the specified column value.</returns>
   ''' <remarks>Invokes ConvertToNativeFormat(value) before converting to UInt16 format.</remarks>
   Public Overridable Function ConvertToUInt16(ByVal value As ColumnValue) As UInt16

      ' Narrowed from UInt64. Values above 65535 throw OverflowException.
      Return Convert.ToUInt16(ConvertToUInt64(value))

   End Function

   ''' <summary>
   ''' Convert the specified column value to its equivalent UInt32 representation.
   ''' </summary>
   ''' <param name="value">Column value to convert.</param>
   ''' <returns>UInt32 value that represents the specified column value.</returns>
   ''' <remarks>Invokes ConvertToNativeFormat(value) before converting to UInt32 format.</remarks>
   Public Overridable Function ConvertToUInt32(ByVal value As ColumnValue) As UInt32

      ' Narrowed from UInt64. Values above the UInt32 range throw OverflowException.
      Return Convert.ToUInt32(ConvertToUInt64(value))

   End Function

   ''' <summary>
   ''' Convert the specified column value to its equivalent UInt64 representation.
   ''' </summary>
   ''' <param name="value">Column value to convert.</param>
   ''' <returns>UInt64 value that represents the specified column value.</returns>
   ''' <remarks>Invokes ConvertToNativeFormat(value) before converting to UInt64 format.</remarks>
   Public Overridable Function ConvertToUInt64(ByVal value As ColumnValue) As UInt64

      If IsColumnValueTypeNumeric() Then

         value = ConvertToNativeFormat(value)
         If TypeOf value.Value Is Int64 Then
            ' Negative values such as -1 throw OverflowException.
            Return Convert.ToUInt64(DirectCast(value.Value, Int64))
         ElseIf TypeOf value.Value Is Decimal Then
            Return Convert.ToUInt64(DirectCast(value.Value, Decimal))
         ElseIf TypeOf value.Value Is Double Then
            Return Convert.ToUInt64(DirectCast(value.Value, Double))
         ElseIf TypeOf value.Value Is String Then
            Return Convert.ToUInt64(DirectCast(value.Value, String))
         Else
            Return Convert.ToUInt64(value.Value)
         End If

      ElseIf IsColumnValueTypeBoolean() Then

         Return Convert.ToUInt64(ConvertToBoolean(value))

      ElseIf IsColumnValueTypeDateTime() Then

         Return Convert.ToUInt64(ConvertToDecimal(value))

      ElseIf IsColumnValueTypeBoolean() Then

         Return Convert.ToUInt64(ConvertToBoolean(value))

      Else

         Dim myString As String = ConvertToString(value)
         If Len(myString) < 1 Then
            ' An empty string gives 0 rather than throwing.
            Return Nothing
         End If
         Return Convert.ToUInt64(myString)

      End If
   End Function

   Public Overridable Function ConvertToNativeFormat(ByVal value As ColumnValue) As ColumnValue
      ' The base returns the same instance unchanged. The conversions above rely on overrides to
      ' coerce values into ColumnValueType.
      Return value
   End Function

   ''' <summary>
   ''' Convert the specified non-composite foreign key value to a key value for the
   ''' specified foreign key.  If the specified value is null, then this method returns null.
   ''' </summary>
   ''' <param name="fk">Non-composite foreign key.</param>
   ''' <param name="value">Value to convert.</param>
   ''' <returns>Foreign key value.</returns>
   Protected Friend Overridable Function ConvertToForeignKeyValue(ByVal fk As ForeignKey, ByVal value As ColumnValue) As KeyValue

      If IsNothing(fk) Then
         Throw New ArgumentNullException("fk")
      End If
      If IsNothing(value) Then
         Throw New ArgumentNullException("value")
      End If
      If fk.IsCompositeKey Then
         Throw New InvalidOperationException("The specified ForeignKey is a composite key.")
      End If

      If Not fk.Columns.Contains(Me) Then
         Throw New InvalidOperationException("This column is not a member of the specified ForeignKey.")
      End If

      ' A null value passes the native-format check for any column type, so nulls reach the IsNull
      ' test below only if IsValidValue accepts them.
      If Not IsColumnValueNativeFormat(value) OrElse _
         Not Me.IsValidValue(value) Then
         Throw New ArgumentOutOfRangeException("value", value, RU.GetErrMsg_InvalidColumnValue(Me))
      End If

      If value.IsNull Then
         Return Nothing
      End If

      ' The key element is keyed by the parent table's column, not by this column.
      Dim myPk As BaseColumn = fk.GetParentColumn(Me)
      Dim myKeyValue As New KeyValue
      myKeyValue.AddElement(myPk, value)
      If myKeyValue.IsNull Then
         Return Nothing
      End If

      Return myKeyValue

   End Function

#End Region

#Region "Serialization Methods"

   ''' <summary>
   ''' Parse a string value to a native value
   ''' </summary>
   ''' <param name="s">String to parse.</param>
   ''' <remarks>Uses the default DisplayFormat property for parsing.</remarks>
   Public Function ParseValue(ByVal s As String) As ColumnValue
      Return ParseValue(s, Me.DisplayFormat)
   End Function

   ''' <summary>
   ''' Format column value as string based on the specified DisplayFormat property
   ''' </summary>
   ''' <param name="value">Column value.</param>
   Public Function FormatValue(ByVal value As ColumnValue) As String
      Return FormatValue(value, Nothing)
   End Function


   ''' <summary>
   ''' Format column value to string literal for inserting into the database
   ''' </summary>
   ''' <param name="value">Column value to be formatted into database string.</param>
   Public Overridable Function ToDatabaseString( _
     ByVal value As ColumnValue, _
     ByVal generationArgs As SqlGenerationArgs) As String

      If IsNothing(generationArgs) Then
         Throw New ArgumentNullException("generationArgs")
      End If

      Dim adapter As IRelationalDataAdapter = generationArgs.Adapter
      If IsNothing(adapter) Then
         Throw New ArgumentNullException("The adapter is nothing.")
      End If

      Dim encoder As IAdapterSqlFragmentEncoder = generationArgs.Encoder
      If IsNothing(encoder) Then
         Throw New ArgumentNullException("The encoder is nothing.")
      End If

      ' Convert to native format before processing
      Dim nativeValue As ColumnValue = Me.ConvertToNativeFormat(value)

      ' Handle null value
      Dim v As Object = nativeValue.Value
      ' Casting Nothing to String selects the encoder's String overload, so nulls are always
      ' encoded as a null string.
      If IsNothing(v) Then
         Return encoder.Encode(CType(Nothing, String), adapter)
      End If

      If IsColumnValueTypeString() Then
         ' Only string columns go through ToDatabaseValue here. Numeric, date and binary values
         ' are encoded straight from the native value.
         Return encoder.Encode(CType(ToDatabaseValue(nativeValue), String), adapter)
      ElseIf IsColumnValueTypeNumeric() Then
         If TypeOf v Is Int64 Then
            Return encoder.Encode(CType(v, Int64), adapter)
         ElseIf TypeOf v Is Decimal Then
            Return encoder.Encode(CType(v, Decimal), adapter)
         ElseIf TypeOf v Is Double Then
            Return encoder.Encode(CType(v, Double), adapter)
         Else
            ' Any other numeric native value must be a String here. DirectCast throws
            ' InvalidCastException for other types.
            Return encoder.Encode(DirectCast(v, String), adapter)
         End If
      ElseIf IsColumnValueTypeDateTime() Then
         Return encoder.Encode(CType(v, DateTime), adapter)
      ElseIf IsColumnValueTypeBinary() Then
         Return encoder.Encode(CType(v, Byte()), adapter)
      End If

      ' Convert other types to string
      Dim s As Object = ToDatabaseValue(nativeValue)
      If IsNothing(s) Then
         Return encoder.Encode(CType(Nothing, String), adapter)
      End If
      Return encoder.Encode(s.ToString(), adapter)

   End Function

   ''' <summary>
   ''' Convert the specified database value to the equivalent column value.
   ''' </summary>
   ''' <param name="value">Database value to be converted to column value.</param>
   ''' <returns>Native column value equivalent to the specified database value.</returns>
   ''' <remarks>
   ''' Null safe.
   ''' No exceptions are thrown.
   ''' </remarks>
   Public Overridable Function ParseDatabaseValue( _
     ByVal value As Object) As ColumnValue

      Try

         ' Any exception while wrapping or converting gives Nothing, so callers must check for
         ' Nothing as well as IsNull.
         Dim myColumnValue As New ColumnValue(value)
         Return ConvertToNativeFormat(myColumnValue)

      Catch

         Return Nothing

      End Try
   End Function

   ''' <summary>
   ''' Format column value to string literal not for DB purpose.
   ''' This includes the case where the value is a Foreign Key, expand that and return a Display string from the underlying table.
   ''' </summary>
   ''' <param name="value">Column value to be formatted.</param>
   Public Function ToDisplayString(ByVal value As ColumnValue) As String
      Return ToDisplayString(value, Nothing)
   End Function

   Public Overridable Function ToDisplayString(ByVal value As ColumnValue, _
        ByVal format As String) As String
      ' convert to native format before processing
      Dim nativeValue As ColumnValue = Me.ConvertToNativeFormat(value)

      ' An expandable non-composite foreign key is shown as the related record's display value,
      ' unless a format is given or the value is null or empty.
      If Not IsNothing(nativeValue) AndAlso Not nativeValue.IsNull AndAlso Not nativeValue.IsEmptyString AndAlso _
              IsNothing(format) AndAlso _
          Me.TableDefinition.IsExpandableNonCompositeForeignKey(Me) Then
         ' Expansion happens only when format is Nothing. Passing any format, even an empty one,
         ' shows the raw value instead of the related record's display value.
         Return ConvertToDfkaString(nativeValue, format)
      Else
         If IsNothing(format) Then
            ' Nothing falls back to ToDisplayStringFormat. An empty string is kept as given.
            format = Me.ToDisplayStringFormat
         End If
         Return ConvertToDisplayString(nativeValue, format)
      End If
   End Function

   ''' <summary>
   ''' Convert the native value of an expandable non-composite foreign key to the equivalent display value.
   ''' </summary>
   ''' <param name="nativeValue"></param>
   ''' <param name="format"></param>
   ''' <remarks>
   ''' When the column is an expandable foreign key, this function will expand the foreign key value
   ''' and returns the value of the related object's display column.  Otherwise, an exception will
   ''' be thrown.
   ''' </remarks>
   Protected Overridable Function ConvertToDfkaString(ByVal nativeValue As ColumnValue, _
                                                      ByVal format As String) As String

      Dim myFk As ForeignKey = Me.TableDefinition.GetExpandableNonCompositeForeignKey(Me)
      If IsNothing(myFk) Then
         Throw New InvalidOperationException("The column is not an expandable noncomposite ForeignKey.")
      End If

      Dim myTa As TableAccess = myFk.PrimaryKeyTableDefinition.CreateTableAccess()
      Try
         Dim myKeyValue As KeyValue = ConvertToForeignKeyValue(myFk, nativeValue)
         ' Only the first returned record is used. If none is found, the function returns Nothing.
         Dim myList As ArrayList = myTa.GetList(myKeyValue, CType(Nothing, BaseFilter), CType(Nothing, SqlBuilderSortOrder), 0, 1)
         If myList.Count >= 1 Then
            Dim myRec As IRecordWithPrimaryKey = CType(myList.Item(0), IRecordWithPrimaryKey)
            Return myFk.ToDisplayString(myRec)
         End If
      Catch ex As Exception
         ' Any failure, including rejected key values from ConvertToForeignKeyValue, surfaces as
         ' InvalidOperationException.
         Throw New InvalidOperationException("Unable to expand DFKA value.", ex)
      End Try

   End Function

   ''' <summary>
   ''' Convert the native value to its string representation for display.
   ''' </summary>
   ''' <param name="nativeValue">Value to convert.</param>
   ''' <param name="format"></param>
   ''' <remarks>
   ''' By default, this invokes FormatValue(nativeValue, format).
   ''' Subclasses should override this method to provide custom string representations of their values.
   ''' </remarks>
   Protected Overridable Function ConvertToDisplayString(ByVal nativeValue As ColumnValue, _
        ByVal format As String) As String
      Return FormatValue(nativeValue, format)
   End Function

#End Region

#Region "ColumnValidations attributes getter"
   ''' <summary>
   ''' Gets constraint values for the column. For e.g. US state values.
   ''' </summary>
   ''' <returns>Constraint values.</returns>
   Public Overridable Function GetConstraintValues() As ArrayList
      ' The base returns Nothing rather than an empty list, so callers must handle Nothing.
      Return Nothing
   End Function
#End Region

#Region "Column Type enumeration"
   ''' <summary>
   ''' ToColumnType maps spaces to underscores, so the member names double as the accepted type
   ''' strings. Values follow declaration order, so inserting a member shifts the numbers of all
   ''' members after it.
   ''' </summary>
   <Serializable()> _
   Public Enum ColumnTypes
      Number
      Currency
      Percentage
      [Date]
      Credit_Card_Date
      Very_Large_String
      [String]
      Email
      Credit_Card_Number
      Web_Url
      USA_Zip_Code
      USA_State
      USA_Phone_Number
      Country
      [Boolean]
      [File]
      Password
      Binary
      Image
      Unique_Identifier
   End Enum


   ''' <summary>
   ''' Factory method which creates an instance of a column type 
   ''' passed by the calling code
   ''' </summary>
   Public Shared Function CreateInstance(ByVal columnType As BaseColumn.ColumnTypes, _
                                          ByVal number As Short, _
                                          ByVal dbDataType As String, _
                                          ByVal internalName As String, _
                                          ByVal name As String, _
                                          ByVal tableDef As TableDefinition, _
                                          ByVal isRequired As Boolean, _
                                          ByVal isIdentity As Boolean, _
                                          ByVal isIndexed As Boolean, _
                                          ByVal isUnique As Boolean, _
                                          ByVal isValuesReadOnly As Boolean, _
                                          ByVal isComputed As Boolean, _
                                          ByVal maxLength As String, _
                                          ByVal constraints As String, _
                                          ByVal columnDefault As String, _
                                          ByVal columnDbDefault As String, _
                                          ByVal columnFormat As String, _
                                          ByVal columnDbFormat As String, _
                                          ByVal functions As String, _
                                          ByVal isReadOnly As Boolean) As BaseColumn

      Dim displayToStringFormat As String
      If Len(columnFormat) > 0 Then
         Select Case columnType
            ' For these types the single format moves to ToDisplayStringFormat and DisplayFormat
            ' is left unset. For example, a Date column with format "d" gets only
            ' ToDisplayStringFormat = "d".
            Case ColumnTypes.Number, ColumnTypes.Currency, ColumnTypes.Percentage, _
               ColumnTypes.Date, ColumnTypes.Credit_Card_Number

               ' This is old code; we need to convert it to run on the new framework.
               ' In the new system the toDisplay attribute takes precedence, so any old
               ' apps the put the format in the display attribute need to be converted to put the 
               ' stuff in the display attribute.
               displayToStringFormat = columnFormat
               columnFormat = Nothing

            Case Else
               ' do nothing
         End Select
      End If

      ' Any type not listed above keeps the same format for both DisplayFormat and
      ' ToDisplayStringFormat.
      If Len(columnFormat) > 0 AndAlso Len(displayToStringFormat) < 1 Then
         displayToStringFormat = columnFormat
      End If

      Dim myColumnInstance As BaseColumn
      Select Case columnType
         Case ColumnTypes.Date
            myColumnInstance = New DateColumn(number, internalName, name, tableDef)

         Case ColumnTypes.Credit_Card_Date
            myColumnInstance = New CreditCardDateColumn(number, internalName, name, tableDef)

         Case ColumnTypes.Currency
            myColumnInstance = New CurrencyColumn(number, internalName, name, tableDef, maxLength, constraints)

         Case ColumnTypes.Percentage
            myColumnInstance = New PercentageColumn(number, internalName, name, tableDef, maxLength, constraints)

         Case ColumnTypes.Number
            myColumnInstance = New NumberColumn(number, internalName, name, tableDef, maxLength, constraints)

         Case ColumnTypes.String
            ' Only String defaults an empty maxLength. The other string-based types below convert
            ' maxLength with CShort, so they need a numeric string in Short range.
            If Len(maxLength) = 0 Then
               maxLength = StringColumn.MAX_SIZE.ToString(Globalization.CultureInfo.InvariantCulture)
            End If
            myColumnInstance = New StringColumn(number, internalName, name, tableDef, CShort(maxLength), constraints, StringColumn.ParseStringColumnOperators(functions))

         Case ColumnTypes.Password
            myColumnInstance = New PasswordColumn(number, internalName, name, tableDef, CShort(maxLength), constraints, StringColumn.ParseStringColumnOperators(functions))

         Case ColumnTypes.USA_Zip_Code
            myColumnInstance = New UsaZipCodeColumn(number, internalName, name, tableDef, CShort(maxLength), constraints, StringColumn.ParseStringColumnOperators(functions))

         Case ColumnTypes.Credit_Card_Number
            myColumnInstance = New CreditCardNumberColumn(number, internalName, name, tableDef, CShort(maxLength), constraints, StringColumn.ParseStringColumnOperators(functions))

         Case ColumnTypes.Email
            myColumnInstance = New EmailColumn(number, internalName, name, tableDef, CShort(maxLength), constraints, StringColumn.ParseStringColumnOperators(functions))

         Case ColumnTypes.Web_Url
            myColumnInstance = New UrlColumn(number, internalName, name, tableDef, CShort(maxLength), constraints, StringColumn.ParseStringColumnOperators(functions))

         Case ColumnTypes.File
            myColumnInstance = New FileColumn(number, internalName, name, tableDef, CShort(maxLength), constraints, StringColumn.ParseStringColumnOperators(functions))

         Case ColumnTypes.USA_State
            ' If no constraints were provided, then create default constraints.
            If Len(constraints) < 1 Then
               ' A USA_State column with no constraints is limited to the state abbreviations.
               Dim usStates As UsaStates = New UsaStates()
               Dim s As String()
               s = usStates.GetStateList(UsaStates.usstate_return_type.abbreviation)
               constraints = StringColumn.CreateConstraintString(s)
            End If
            myColumnInstance = New UsaStateColumn(number, internalName, name, tableDef, CShort(maxLength), constraints, StringColumn.ParseStringColumnOperators(functions))

         Case ColumnTypes.Country
            ' If no constraints were provided, then create default constraints.
            If Len(constraints) < 1 Then
               Dim countryList As Countries = New Countries()
               Dim s As String()
               s = countryList.GetCountryList()
               constraints = StringColumn.CreateConstraintString(s)
            End If
            myColumnInstance = New CountryColumn(number, internalName, name, tableDef, CShort(maxLength), constraints, StringColumn.ParseStringColumnOperators(functions))

         Case ColumnTypes.USA_Phone_Number
            myColumnInstance = New UsaPhoneNumberColumn(number, internalName, name, tableDef, CShort(maxLength), constraints, StringColumn.ParseStringColumnOperators(functions))

         Case ColumnTypes.Boolean
            ' If no constraints were provided, then create default constraints.
            If Len(constraints) < 1 Then
               ' A Boolean column with no constraints allows only "True" and "False".
               Dim booleanChoices() As String = {"True", "False"}
               constraints = StringColumn.CreateConstraintString(booleanChoices)
            End If
            ' Always replaces the maxLength passed by the caller.
            maxLength = "10"
            myColumnInstance = New BooleanColumn(number, internalName, name, tableDef, CShort(maxLength), constraints, StringColumn.ParseStringColumnOperators(functions))


         Case ColumnTypes.Unique_Identifier
            myColumnInstance = New UniqueIdentifierColumn(number, internalName, name, tableDef)

         Case ColumnTypes.Very_Large_String
            myColumnInstance = New ClobColumn(number, internalName, name, tableDef)

         Case ColumnTypes.Binary
            myColumnInstance = New BinaryColumn(number, internalName, name, tableDef)

         Case ColumnTypes.Image
            myColumnInstance = New ImageColumn(number, internalName, name, tableDef)

         Case Else
            ' Every ColumnTypes member has a case above, so only values outside the enum reach
            ' here. A new enum member needs its own case.
            Throw New ArgumentOutOfRangeException("columnType", columnType, Nothing)
      End Select
      myColumnInstance.IsIdentity = isIdentity
      myColumnInstance.DbDataType = dbDataType
      myColumnInstance.DefaultValue = columnDefault
      myColumnInstance.DatabaseDefaultValue = columnDbDefault

      ' A property is assigned only when a format was given, so an empty format leaves it as the
      ' subclass constructor left it. Assigning runs the subclass's IsValid*Format check, which
      ' can throw ArgumentOutOfRangeException here.
      If Len(columnFormat) > 0 Then
         myColumnInstance.DisplayFormat = columnFormat
      End If

      If Len(displayToStringFormat) > 0 Then
         myColumnInstance.ToDisplayStringFormat = displayToStringFormat
      End If

      If Len(columnDbFormat) > 0 Then
         myColumnInstance.DbFormat = columnDbFormat
      End If
      myColumnInstance.IsRequired = isRequired
      myColumnInstance.IsIndexed = isIndexed
      myColumnInstance.IsUnique = isUnique
      myColumnInstance.IsValuesReadOnly = isValuesReadOnly
      myColumnInstance.IsValuesComputed = isComputed

      ' This must stay the last step. Every setter above throws InvalidOperationException once the
      ' column is read-only.
      myColumnInstance.SetReadOnly(isReadOnly)

      Return myColumnInstance

   End Function

   ''' <summary>
   ''' Converts this column to SQL to be be used by stored procedures.
   ''' This column instance will act as a parameter to the stored procedure.
   ''' </summary>
   ''' <param name="aliasInfo">This is named based on 'alias' concept in SQL, 
   ''' since the name to in database is an alias. 
   ''' For example "field [as name] or for joins like "tbl2.field [as name]".
   ''' If the parameter is Nothing then the tableAlias of the column
   ''' will be used to generate the alias. 
   ''' If the aliasName is an empty string, then the column will show up without an alias.
   ''' If the parameter is not empty, the passed in aliasName will be used.
   ''' </param>
   ''' <returns>SQL string that represents this column.</returns>
   Public Overridable Function SQLIdentifierToSQLNVarchar(ByVal aliasInfo As IdentifierAliasInfo, ByVal generationArgs As SqlGenerationArgs) As String
      'Note to developers. This is a workaround for the NVARCHAR type.
      'The cast cannot be done by specifying OleDb specific fields.
      'Hence, this hack. 
      Dim sqlIdentifier As String = ""
      ' Without generation args, this returns an empty string instead of throwing. The encoder in
      ' the args must be set.
      If Not IsNothing(generationArgs) Then
         sqlIdentifier = Me.ToSQLIdentifier(aliasInfo, generationArgs)
         sqlIdentifier = generationArgs.Encoder.ExplicitlyCastExpression(sqlIdentifier, OleDbType.LongVarChar, generationArgs.Adapter)
      End If
      Return sqlIdentifier
   End Function

   ''' <summary>
   ''' Converts this column to SQL to be be used by stored procedures.
   ''' This column instance will act as a parameter to the stored procedure.
   ''' </summary>
   ''' <param name="aliasInfo">The name to be ascribed for this column.</param>
   ''' <returns>SQL string that represents this column.</returns>
   Public Overridable Function ToSQLIdentifier(ByVal aliasInfo As IdentifierAliasInfo, ByVal generationArgs As SqlGenerationArgs) As String
      Dim sqlIdentifier As String = ""
      'We need this check to cover the inumerable 'if(!IsNothing) end if' conditions.
      'all functions should ensure this condition before using these params.
      If Not IsNothing(generationArgs) Then
         Dim adapterData As IRelationalDataAdapter = generationArgs.Adapter
         Dim encoder As IAdapterSqlFragmentEncoder = generationArgs.Encoder
         sqlIdentifier = encoder.Encode( _
           Me, _
           aliasInfo, _
           SqlBuilderColumnOperation.OperationType.None, _
           adapterData)
      End If
      Return sqlIdentifier
   End Function

   ''' <summary>
   ''' Indicates whether this data type supports exportable data.
   ''' </summary>
   Public Shared Function IsColumnValuesExportable(ByVal columnType As BaseColumn.ColumnTypes, ByVal databaseType As String, ByVal adapterType As SqlProvider.AdapterMetaData.SQLAdapterType) As Boolean

      Select Case columnType
         ' These types are never exportable, whatever the database type is.
         Case _
          BaseColumn.ColumnTypes.Very_Large_String, _
           BaseColumn.ColumnTypes.Password, _
           BaseColumn.ColumnTypes.Binary, _
           BaseColumn.ColumnTypes.Image
            Return False

         Case Else
            If Not DataTypes.IsValuesExportable(databaseType, adapterType) Then
               Return False
            End If
      End Select

      Return True

   End Function

#End Region

End Class
End Namespace
