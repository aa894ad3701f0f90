Imports System.Text.RegularExpressions
Imports BaseClasses.Resources
Imports BaseClasses.Data.SqlProvider
Imports BaseClasses.Data.DataProvider
Imports BaseClasses.Utils
Imports System.ComponentModel


Namespace BaseClasses.Data

#Region "BaseColumn class"

''' <summary>
'''   Abstract base class for column classes.
''' </summary>
<Serializable()> _
Public MustInherit Class BaseColumn

  ''' <summary>
  '''  Default column format. The format is locale specific and means "format as appropriate to the column type and locale"
  ''' </summary>
  Public Const DEFAULT_FORMAT As String = ""

#Region "Abstract members"

  ''' <summary>
  '''   "Abstract" classes should override this and return a value
  '''   from the <see cref="ColumnTypes"/> enumeration
  '''   that uniquely identifies the ("virtual") type of the column.
  ''' </summary>
  Public MustOverride ReadOnly Property ColumnType() As ColumnTypes

  ''' <summary>
  '''   Indicates whether a given value can be legally stored in this column.
  ''' </summary>
  Public MustOverride Function IsValidValue(ByVal value As ColumnValue) As Boolean


  ''' <summary>
  '''   Creates a copy of the current object.
  ''' </summary>
  Public MustOverride Function Clone() As Object

  ''' <summary>
  ''' The single-argument ParseValue shortcut supplies DisplayFormat as format.
  ''' </summary>
  Public MustOverride Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue


  ''' <summary>
  '''   Formats a ColumnValue according to a display format string.
  ''' </summary>
  ''' <param name="value">The column value to be formatted.</param>
  ''' <param name="format">The format string.  If no format string is specified, the value is formatted using the <see cref="DefaultValue"/> property.  
  ''' If the <see cref="DefaultValue"/> property is null or empty string, the default representation is returned as appropriate for the column type and locale.
  ''' </param>
  ''' <remarks>
  '''   <p>Usage of this function is equivalent to calling <see cref="System.Object.ToString"/> on the value of the <see cref="ColumnValue.Value"/>
  ''' property, with the possible exception of locale-specific conversions (in which cases the string returned by the Value property alone 
  ''' is considered to be unlocalized or simply invalid).</p>
  '''   <p>Derived column classes play a particular role in the way formatting
  '''   is applied.  Different column types have different default formats,
  '''   but more specialized column types within a family of column classes
  '''   (family of virtual types) might provide formatting that "overrides"
  '''   the behavior of base column types.  To facilitate this kind of design,
  '''   that is, without subclassing every column type, column classes can
  '''   be related in an inheritance chain with the base, most generalized
  '''   column classes at the start (the root position) of the hierarchy.</p>
  ''' </remarks>
  Public MustOverride Function FormatValue(ByVal value As ColumnValue, ByVal format As String) As String


  ''' <summary>
  ''' ToDatabaseString calls this for string-typed columns and for value types it has no direct
  ''' encoding for, and turns the result into text before encoding.
  ''' </summary>
  Public MustOverride Function ToDatabaseValue(ByVal value As ColumnValue) As Object

#End Region

#Region "Column properties"

  ''' <summary>
  '''   Enumerates all defined virtual column types.
  ''' </summary>
  <Serializable()> _
  Public Enum ColumnTypes
    ''' <summary>
    ''' Members from String onward take implicit values by position, 9 through 22, so inserting or
    ''' reordering a member changes the number of every later one.
    ''' </summary>
    Star = 0
    Number = 1
    Currency = 2
    Percentage = 3
    Latitude = 4
    Longitude = 5
    [Date] = 6
    Credit_Card_Date = 7
    Very_Large_String = 8
    [String]
    Email
    Credit_Card_Number
    Web_Url
    USA_Zip_Code
    USA_State
    USA_Phone_Number
    Country
    [Boolean]
    File
    [Password]
    Binary
    Image
    Unique_Identifier
  End Enum

  Public Shared Function ToColumnType(ByVal s As String) As ColumnTypes
    Try
      ' A Nothing argument fails in Trim, and that exception is wrapped into the ArgumentException
      ' below like any parse failure. "*" with surrounding spaces still means Star.
      If s.Trim() = "*" Then
        Return ColumnTypes.Star
      End If
      ' Spaces become underscores and case is ignored, so "web url" parses as Web_Url. Enum.Parse
      ' also accepts a numeric string, so "3" gives Percentage.
      Dim c As ColumnTypes = CType([Enum].Parse(GetType(ColumnTypes), s.Replace(" ", "_"), True), ColumnTypes)
      Return c
    Catch ex As Exception
      Throw New ArgumentException(RU.GetErrMsg_InvalidEnumValueString(GetType(ColumnTypes)), "s", ex)
    End Try
  End Function

  Private _IsReadOnly As Boolean = False

  ''' <summary>
  ''' Once True, the guarded setters throw InvalidOperationException. SetDistinct and the IsApply*
  ''' flags have no such guard and stay writable.
  ''' </summary>
  Public ReadOnly Property IsReadOnly() As Boolean
    Get
      Return _IsReadOnly
    End Get
  End Property

  ''' <summary>
  ''' CreateInstance calls this as its final step.
  ''' </summary>
  Protected Friend Sub SetReadOnly(ByVal b As Boolean)
    _IsReadOnly = b
  End Sub

  Private _DataType As Type
  Private _DbDataType As String
  Private _DbDataSystemType As TypeCode
  Private _ColumnValueType As TypeCode
  Private _InternalName As String
  Private _Number As Short
  Private _Name As String
  Private _CodeName As String
  Private _TableDefinition As TableDefinition
  Private _InnerColumn As BaseColumn
  Private _PhysicalTableAlias As String
  Private _DefaultValue As String
  Private _InitializeWhenInsertingRecordFormula As String
  Private _InitializeWhenUpdatingRecordFormula As String
  Private _InitializeWhenReadingRecordFormula As String
  Private _ValidateWhenInsertingRecordFormula As String
  Private _ValidateWhenUpdatingRecordFormula As String
  Private _DbDefaultValue As String
  Private _DisplayFormat As String
  Private _ToDisplayStringFormat As String
  Private _DbFormat As String
  Private _IsIdentity As Boolean
  Private _IsIndexed As Boolean
  Private _IsRequired As Boolean
  Private _IsUnique As Boolean
  Private _IsAllowsValueModification As Boolean
  Private _IsValuesComputed As Boolean
  Private _IsValuesCaseSensitive As Boolean
  Private _Collation As String
  Private _IsFullTextSearchable As Boolean
  Private _IsApplyDefaultValue As Boolean
  Private _IsApplyInitializeWhenInsertingRecordFormula As Boolean
  Private _IsApplyInitializeWhenUpdatingRecordFormula As Boolean
  Private _IsApplyValidateWhenInsertingRecordFormula As Boolean
  Private _IsApplyValidateWhenUpdatingRecordFormula As Boolean
  Private _IsApplyInitializeWhenReadingRecordFormula As Boolean
  Private _IsApplyLabelText As Boolean
  Private _IsApplyDisplayAs As Boolean

  ''' <summary>
  '''   The database data type used to store values for the
  '''   column.
  ''' </summary>
  Public Property DbDataType() As String
    Get
      Return _DbDataType
    End Get
    Set(ByVal value As String)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _DbDataType = value
    End Set
  End Property

  Public Property DbDataSystemType() As TypeCode
    Get
      ' IsNothing on a TypeCode value is never true, so only TypeCode.Empty triggers derivation.
      ' The type is worked out from DbDataType and the adapter type and written straight into the
      ' field, bypassing the IsReadOnly check, so the first read caches it even on a frozen
      ' column. Once a non-Empty value is cached, later DbDataType changes are not reflected.
      ' Reading while Empty needs TableDefinition to be set.
      If (IsNothing(_DbDataSystemType) OrElse _DbDataSystemType = TypeCode.Empty) _
          AndAlso Not IsNothing(TableDefinition.AdapterMetaData) Then
        _DbDataSystemType = DataTypes.DbTypeToSystemTypeCode(DbDataType, TableDefinition.AdapterMetaData.AdapterType)
      End If
      Return _DbDataSystemType
    End Get
    Set(ByVal value As TypeCode)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _DbDataSystemType = value
    End Set
  End Property

  Public Property ColumnValueType() As TypeCode
    Get
      Return _ColumnValueType
    End Get
    Set(ByVal value As TypeCode)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _ColumnValueType = value
    End Set
  End Property

  Private _SetDistinct As Boolean = False
  Public Property SetDistinct() As Boolean
    Get
      Return _SetDistinct
    End Get
    Set(ByVal value As Boolean)
      _SetDistinct = value
    End Set
  End Property

  Public Property InternalName() As String
    Get
      Return _InternalName
    End Get
    Set(ByVal value As String)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _InternalName = value
      _UniqueName_Cached = Nothing
    End Set
  End Property

  <NonSerialized()> _
  Private _UniqueName_Cached As String = Nothing

  Public ReadOnly Property UniqueName() As String
    Get
      ' The cache holds alias & "." & InternalName, so alias "t1" and InternalName "Id" give
      ' "t1.Id". The field is not serialized, so the value is rebuilt after deserialization. The
      ' InternalName, PhysicalTableAlias and InnerColumn setters clear it, because each feeds the
      ' result.
      If IsNothing(_UniqueName_Cached) Then
        _UniqueName_Cached = PhysicalTableAlias & "." & InternalName
      End If
      Return _UniqueName_Cached
    End Get
  End Property

  Public Property Number() As Short
    Get
      Return _Number
    End Get
    Set(ByVal value As Short)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      ' Negative numbers are rejected. The message placeholders are filled by plain text
      ' replacement, so -1 puts "-1" in {Value}.
      If value < 0 Then
        Throw New ArgumentOutOfRangeException(Nothing, RU.GetErrMsg(RU.ErrRes.MustBeNonNegative).Replace("{Parameter}", "Number").Replace("{Value}", value.ToString()))
      End If
      _Number = value
    End Set
  End Property

  Public Property Name() As String
    Get
      Return _Name
    End Get
    Set(ByVal value As String)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _Name = value
    End Set
  End Property

  Public Property CodeName() As String
    Get
      Return _CodeName
    End Get
    Set(ByVal value As String)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _CodeName = value
    End Set
  End Property

  Public Property TableDefinition() As TableDefinition
    Get
      Return _TableDefinition
    End Get
    Set(ByVal value As TableDefinition)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _TableDefinition = value
    End Set
  End Property

  Public ReadOnly Property PhysicalTableDefinition() As TableDefinition
    Get
      Return PhysicalColumn.TableDefinition
    End Get
  End Property

  Public Property PhysicalTableAlias() As String
    Get
      ' Without an explicit alias, the alias comes from the physical column's table and so depends
      ' on InnerColumn. This is why setting InnerColumn clears the UniqueName cache.
      If IsNothing(_PhysicalTableAlias) Then
        Return PhysicalTableDefinition.TableAliasName
      Else
        Return (_PhysicalTableAlias)
      End If
    End Get
    Set(ByVal value As String)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _PhysicalTableAlias = value
      _UniqueName_Cached = Nothing
    End Set
  End Property

  Public Property InnerColumn() As BaseColumn
    Get
      Return _InnerColumn
    End Get
    Set(ByVal value As BaseColumn)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _InnerColumn = value
      _UniqueName_Cached = Nothing
    End Set
  End Property

  Public ReadOnly Property PhysicalColumn() As BaseColumn
    Get
      Dim c As BaseColumn = Me
      While Not (IsNothing(c.InnerColumn))
        c = c.InnerColumn
      End While
      Return (c)
    End Get
  End Property

  Public ReadOnly Property InnerTableDefinition() As TableDefinition
    Get
      Dim c As BaseColumn = InnerColumn
      If (IsNothing(c)) Then
        Return Nothing
      Else
        Return (c.TableDefinition)
      End If
    End Get
  End Property

  Public Property DefaultValue() As String
    Get
      Return _DefaultValue
    End Get
    Set(ByVal value As String)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _DefaultValue = value
    End Set
  End Property

  Public Property InitializeWhenInsertingRecordFormula() As String
    Get
      Return _InitializeWhenInsertingRecordFormula
    End Get
    Set(ByVal Value As String)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _InitializeWhenInsertingRecordFormula = Value
    End Set
  End Property

  Public Property InitializeWhenUpdatingRecordFormula() As String
    Get
      Return _InitializeWhenUpdatingRecordFormula
    End Get
    Set(ByVal Value As String)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _InitializeWhenUpdatingRecordFormula = Value
    End Set
  End Property

  Public Property InitializeWhenReadingRecordFormula() As String
    Get
      Return _InitializeWhenReadingRecordFormula
    End Get
    Set(ByVal Value As String)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _InitializeWhenReadingRecordFormula = Value
    End Set
  End Property

  Public Property ValidateWhenInsertingRecordFormula() As String
    Get
      Return _ValidateWhenInsertingRecordFormula
    End Get
    Set(ByVal Value As String)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _ValidateWhenInsertingRecordFormula = Value
    End Set
  End Property

  Public Property ValidateWhenUpdatingRecordFormula() As String
    Get
      Return _ValidateWhenUpdatingRecordFormula
    End Get
    Set(ByVal Value As String)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _ValidateWhenUpdatingRecordFormula = Value
    End Set
  End Property

  Public Property DatabaseDefaultValue() As String
    Get
      Return _DbDefaultValue
    End Get
    Set(ByVal Value As String)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _DbDefaultValue = Value
    End Set
  End Property

  Public Overridable Property DisplayFormat() As String
    Get
      Return _DisplayFormat
    End Get
    Set(ByVal value As String)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      ' Validation runs after the read-only check and goes through the overridable
      ' IsValidDisplayFormat.
      If Not IsValidDisplayFormat(value) Then
        Throw New ArgumentOutOfRangeException("DisplayFormat", value, Nothing)
      End If
      _DisplayFormat = value
    End Set
  End Property

  Public Overridable Property ToDisplayStringFormat() As String
    Get
      Return _ToDisplayStringFormat
    End Get
    Set(ByVal value As String)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      If Not IsValidToDisplayStringFormat(value) Then
        Throw New ArgumentOutOfRangeException("ToDisplayStringFormat", value, Nothing)
      End If
      _ToDisplayStringFormat = value
    End Set
  End Property

  Public Overridable Property DbFormat() As String
    Get
      Return _DbFormat
    End Get
    Set(ByVal value As String)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      If Not IsValidDbFormat(value) Then
        Throw New ArgumentOutOfRangeException("DbFormat", value, Nothing)
      End If
      _DbFormat = value
    End Set
  End Property

  Public Property IsIdentity() As Boolean
    Get
      Return _IsIdentity
    End Get
    Set(ByVal value As Boolean)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _IsIdentity = value
    End Set
  End Property

  Public Property IsIndexed() As Boolean
    Get
      Return _IsIndexed
    End Get
    Set(ByVal value As Boolean)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _IsIndexed = value
    End Set
  End Property

  Public Property IsRequired() As Boolean
    Get
      Return _IsRequired
    End Get
    Set(ByVal value As Boolean)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _IsRequired = value
    End Set
  End Property

  Public Property IsUnique() As Boolean
    Get
      Return _IsUnique
    End Get
    Set(ByVal value As Boolean)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _IsUnique = value
    End Set
  End Property

  Public Property IsValuesComputed() As Boolean
    Get
      Return _IsValuesComputed
    End Get
    Set(ByVal value As Boolean)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _IsValuesComputed = value
    End Set
  End Property

  Public Property IsValuesReadOnly() As Boolean
    Get
      Return _IsAllowsValueModification
    End Get
    Set(ByVal value As Boolean)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _IsAllowsValueModification = value
    End Set
  End Property

  Public Overridable Function IsValuesSortable(ByVal adapterData As SqlProvider.AdapterMetaData) As Boolean
    ' adapterData must not be Nothing. Sortability depends on the database type and adapter, not
    ' on ColumnType.
    Return DataTypes.IsValuesSortable(DbDataType, adapterData.AdapterType)
  End Function

  Public Overridable ReadOnly Property IsValuesSummable() As Boolean
    Get
      ' Depends only on ColumnValueType being a numeric type code, not on ColumnType.
      Return IsColumnValueTypeNumeric()
    End Get
  End Property

  Public Overridable Function IsValuesExportable(ByVal adapterData As SqlProvider.AdapterMetaData) As Boolean
    Return IsColumnValuesExportable(ColumnType, DbDataType, adapterData.AdapterType)
  End Function

  Public Overridable Property IsDbValuesCaseSensitive() As Boolean
    Get
      Dim sensitive As Boolean = False
      ' The result is not simply the stored flag. hierarchyid is always False, string system types
      ' report the stored flag, variant database types are always True, and everything else is
      ' False. Reading this can trigger the lazy DbDataSystemType derivation.
      If String.Equals(DbDataType, "hierarchyid", StringComparison.InvariantCultureIgnoreCase) Then
        'for hierarchyid not expecting string type sorting of data values.
        sensitive = False
      ElseIf DataTypes.IsTypeCodeString(DbDataSystemType) Then
        sensitive = _IsValuesCaseSensitive
      ElseIf DataTypes.IsDbTypeVariant(DbDataType) Then
        sensitive = True
      End If
      Return sensitive
    End Get
    Set(ByVal Value As Boolean)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _IsValuesCaseSensitive = Value
    End Set
  End Property

  Public Property Collation() As String
    Get
      Return _Collation
    End Get
    Set(ByVal Value As String)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _Collation = Value
    End Set
  End Property

  Public Property IsFullTextSearchable() As Boolean
    Get
      Return _IsFullTextSearchable
    End Get
    Set(ByVal Value As Boolean)
      If IsReadOnly Then
        Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
      End If
      _IsFullTextSearchable = Value
    End Set
  End Property

  ''' <summary>
  ''' Like the other IsApply* flags, this has no IsReadOnly check and can be changed on a frozen
  ''' column.
  ''' </summary>
  Public Property IsApplyInitializeWhenInsertingRecordFormula() As Boolean
    Get
      Return _IsApplyInitializeWhenInsertingRecordFormula
    End Get
    Set(ByVal value As Boolean)
      _IsApplyInitializeWhenInsertingRecordFormula = value
    End Set
  End Property

  Public Property IsApplyInitializeWhenUpdatingRecordFormula() As Boolean
    Get
      Return _IsApplyInitializeWhenUpdatingRecordFormula
    End Get
    Set(ByVal value As Boolean)
      _IsApplyInitializeWhenUpdatingRecordFormula = value
    End Set
  End Property

  Public Property IsApplyValidateWhenInsertingRecordFormula() As Boolean
    Get
      Return _IsApplyValidateWhenInsertingRecordFormula
    End Get
    Set(ByVal value As Boolean)
      _IsApplyValidateWhenInsertingRecordFormula = value
    End Set
  End Property

  Public Property IsApplyInitializeWhenReadingRecodFormula() As Boolean
    Get
      Return _IsApplyInitializeWhenReadingRecordFormula
    End Get
    Set(ByVal value As Boolean)
      _IsApplyInitializeWhenReadingRecordFormula = value
    End Set
  End Property

  Public Property IsApplyValidateWhenUpdatingRecordFormula() As Boolean
    Get
      Return _IsApplyValidateWhenUpdatingRecordFormula
    End Get
    Set(ByVal value As Boolean)
      _IsApplyValidateWhenUpdatingRecordFormula = value
    End Set
  End Property

  Public Property IsApplyDefaultValue() As Boolean
    Get
      Return _IsApplyDefaultValue
    End Get
    Set(ByVal value As Boolean)
      _IsApplyDefaultValue = value
    End Set
  End Property

  Public Property IsApplyLabeltext() As Boolean
    Get
      Return _IsApplyLabelText
    End Get
    Set(ByVal value As Boolean)
      _IsApplyLabelText = value
    End Set
  End Property

  Public Property IsApplyDisplayAs() As Boolean
    Get
      Return _IsApplyDisplayAs
    End Get
    Set(ByVal value As Boolean)
      _IsApplyDisplayAs = value
    End Set
  End Property

  <EditorBrowsable(EditorBrowsableState.Advanced)> _
  Public Overridable Function IsValidDisplayFormat(ByVal format As String) As Boolean
    Return True
  End Function

  <EditorBrowsable(EditorBrowsableState.Advanced)> _
  Public Overridable Function IsValidToDisplayStringFormat(ByVal format As String) As Boolean
    Return IsValidDisplayFormat(format)
  End Function

  <EditorBrowsable(EditorBrowsableState.Advanced)> _
  Public Overridable Function IsValidDbFormat(ByVal format As String) As Boolean
    Return IsValidDisplayFormat(format)
  End Function

#End Region

#Region "Key and value type checks"

  ''' <summary>
  '''   Indicates whether the column is an element of the primary key
  '''   of its table.
  ''' </summary>
  Public Function IsPrimaryKeyElement() As Boolean
    ' Needs TableDefinition to be set; the key checks in this region all delegate to it.
    Return TableDefinition.IsPrimaryKeyElement(Me)
  End Function

  ''' <summary>
  '''   Indicates whether the column is part of the single- or composite-column foreign key
  '''   of the underlying table definition.
  ''' </summary>
  Public Function IsForeignKeyElement() As Boolean
    Return TableDefinition.IsForeignKeyElement(Me)
  End Function

  Public Function IsCompositeForeignKeyElement() As Boolean
    Return TableDefinition.IsCompositeForeignKeyElement(Me)
  End Function

  Public Function IsNonCompositeForeignKeyElement() As Boolean
    Return TableDefinition.IsNonCompositeForeignKeyElement(Me)
  End Function

  ''' <summary>
  '''   Indicates whether the column value type is a binary type.
  ''' </summary>
  ''' <remarks>Use this method to check if the column type is binary.</remarks>
  Public Function IsColumnValueTypeBinary() As Boolean
    Return DataTypes.IsTypeCodeBinary(ColumnValueType)
  End Function
  ''' <summary>
  '''   Indicates whether the column value type is a bool type.
  ''' </summary>
  ''' <remarks>Use this method to check if the column type is bool.</remarks>
  Public Function IsColumnValueTypeBoolean() As Boolean
    Return DataTypes.IsTypeCodeBoolean(ColumnValueType)
  End Function
  ''' <summary>
  '''   Indicates whether the column value type is a DateTime type.
  ''' </summary>
  ''' <remarks>Use this method to check if the column type is DateTime.</remarks>
  Public Function IsColumnValueTypeDateTime() As Boolean
    Return DataTypes.IsTypeCodeDateTime(ColumnValueType)
  End Function
  ''' <summary>
  '''   Indicates whether the column value type is a numeric type.
  ''' </summary>
  ''' <remarks>Use this method to check if the column type is numeric.</remarks>
  Public Function IsColumnValueTypeNumeric() As Boolean
    Return DataTypes.IsTypeCodeNumeric(ColumnValueType)
  End Function
  ''' <summary>
  '''   Indicates whether the column value type is a string type.
  ''' </summary>
  ''' <remarks>Use this method to check if the column type is String.</remarks>
  Public Function IsColumnValueTypeString() As Boolean
    Return DataTypes.IsTypeCodeString(ColumnValueType)
  End Function

  Public Overridable Function IsColumnValueNativeFormat(ByVal value As ColumnValue) As Boolean
    ' A missing ColumnValue object is not native, unlike one that holds null. Otherwise the type
    ' codes must match exactly, so an Int32 value is not native to an Int64 column.
    If IsNothing(value) Then
      Return False
    ElseIf value.IsNull Then
      ' Null values have no type, so we consider them native to all columns.
      Return True
    Else
      Return (value.ValueType = ColumnValueType)
    End If
  End Function

#End Region

#Region "Constructors"

  ''' <summary>
  '''   The first-level constructor for column objects.  
  '''   No instances of the base column class should be created--only subclasses.
  ''' </summary>
  ''' <param name="columnNumber">The ordinal position of the column.
  '''   For single-table selects, this is the ordinal position of the column
  '''   in the table in the schema definition (schema-ordinal).
  '''   For other queries that join tables, this ordinal position is the
  '''   position in the select list (SELECT-list ordinal)--the actual position of the column in the
  '''   list of columns that are part of the <c>SELECT</c> clause.
  ''' </param>
  ''' <param name="internalName">The internal .NET column name.</param>
  ''' <param name="columnName">The column name used in server-side code.</param>
  ''' <param name="tableDef">The TableDefinition object that will own this column object.</param>
  Protected Sub New(ByVal columnNumber As Short, _
          ByVal internalName As String, _
          ByVal columnName As String, _
          ByVal tableDef As TableDefinition, ByVal labelText As String)
    MyBase.New()

    ' Number is assigned first, so a negative columnNumber throws before anything else is set. The
    ' guarded setters are usable here because a new column is not yet read-only.
    Me.Number = columnNumber
    Me.InternalName = internalName
    Me.Name = columnName
    Me.TableDefinition = tableDef

  End Sub

#End Region

#Region "Clone, Equals/GetHashCode, CompareTo functions"

  ''' <summary>
  ''' Two Nothing arguments count as equal. A Nothing obj2 against a real obj1 is left to the
  ''' instance Equals, which returns False.
  ''' </summary>
  Public Shared Overloads Function Equals(ByVal obj1 As BaseColumn, ByVal obj2 As BaseColumn) As Boolean
    If (IsNothing(obj1) AndAlso IsNothing(obj2)) Then
      Return True
    ElseIf IsNothing(obj1) Then
      Return False
    Else
      Return obj1.Equals(obj2)
    End If
  End Function

  ''' <summary>
  '''   Compares this column object with another column object to determine equality.
  ''' </summary>
  ''' <param name="obj">The column object to compare to this column object.</param>
  ''' <returns>True if the objects are equal.</returns>
  ''' <remarks>The column type, number, name, internal name and unique name
  '''   of both objects are compared.  If any one of them does not match, then 
  '''   false is returned.
  ''' </remarks>
  Public Overrides Function Equals(ByVal obj As Object) As Boolean

    ' Any exception during the comparison yields False instead of propagating; for example,
    ' UniqueName can fail when the alias has to come from a missing TableDefinition. The cheap
    ' field checks come first, so UniqueName, which may walk the InnerColumn chain, is evaluated
    ' only when everything else matches.
    Try
      If IsNothing(obj) Then
        Return False
      End If
      If Me Is obj Then
        Return True
      End If
      ' Columns of different concrete classes pass this check; they are told apart by ColumnType
      ' below.
      If GetType(BaseColumn).IsInstanceOfType(obj) = False Then
        Return False
      End If
      Dim compareTo As BaseColumn = DirectCast(obj, BaseColumn)

      If ColumnType <> compareTo.ColumnType Then
        Return False
      End If

      If Me.Number <> compareTo.Number Then
        Return False
      End If
      If System.String.Equals(Me.Name, compareTo.Name) = False Then
        Return False
      End If
      If System.String.Equals(Me.InternalName, compareTo.InternalName) = False Then
        Return False
      End If
      If System.String.Equals(Me.UniqueName, compareTo.UniqueName) = False Then
        Return False
      End If

      Return True

    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  '''   Gets a hash value for the column.
  ''' </summary>
  ''' <returns>An integer hash value for the column.</returns>
  Public Overrides Function GetHashCode() As Integer

    Try
      ' Hashes only InternalName, Name and Number, all of which Equals also compares, so equal
      ' columns always hash alike. Nothing strings concatenate as empty: InternalName "Id", Name
      ' Nothing and Number 3 hash the text "Id3". The hash changes when any of the three changes,
      ' so a column should not be altered while it is a key in a hashed collection.
      Return (Me.InternalName & Me.Name & CStr(CInt(Me.Number))).GetHashCode()
    Catch ex As Exception
      Return -1
    End Try
  End Function

#End Region

#Region "Public methods"

  ''' <summary>
  '''   Returns the column name as a valid Visual Basic identifier and usable field name for Web pages and IDEs that generate fields or controls for Web pages, such as
  ''' ASP.NET Visual Studio by Microsoft.
  ''' </summary>
  ''' <returns>A valid identifier, using only letter, digit and underscore characters, suitable for use
  '''   as a field name or control name.
  ''' </returns>
  Public Shared Function GetVbName(ByVal suggestedIdentifier As String) As String

    ' Len of Nothing is 0, so both Nothing and "" raise ArgumentNullException.
    If Len(suggestedIdentifier) < 1 Then
      Throw New ArgumentNullException("suggestedIdentifier")
    End If

    Dim str As String = suggestedIdentifier
    ' Replace "illegal" identifier characters with underscores:
    str = SubstituteNonAlphaNumeric(str, "_"c)

    ' Identifiers cannot begin with digits, nor underscore:
    If Char.IsDigit(str.Chars(0)) OrElse str(0) = "_" Then
      ' "2nd Name" becomes "2nd_Name" and then "Field2nd_Name"; "#id" becomes "_id" and then
      ' "Field_id".
      str = "Field" & str
    End If

    ' Only the comparison uses the lower-cased copy. str keeps its original casing unless it
    ' matches one of the five user names, as "USERID" becoming "UserId". A name already prefixed
    ' with Field never matches.
    Dim str2 As String = StringUtils.InvariantLCase(str)

    If str2 = "userid" Then
      str = "UserId"
    ElseIf str2 = "username" Then
      str = "UserName"
    ElseIf str2 = "useremail" Then
      str = "UserEmail"
    ElseIf str2 = "userpassword" Then
      str = "UserPassword"
    ElseIf str2 = "userrole" Then
      str = "UserRole"
    End If
    Return str
  End Function

  Public Shared Function SubstituteNonAlphaNumeric(ByVal name As String, ByVal substituteChar As Char) As String
    ' The name is trimmed, then every remaining character that is not a Unicode letter or digit is
    ' replaced one for one. The result keeps the trimmed length: " Unit Price($) " gives
    ' "Unit_Price___". Accented letters such as é count as letters and are kept.
    Dim cs As Char() = name.Trim().ToCharArray()
    Dim c As Integer
    For c = 0 To cs.Length - 1
      If (Not Char.IsLetterOrDigit(cs(c))) Then
        cs(c) = substituteChar
      End If
    Next
    Return New String(cs)
  End Function

  ''' <summary>
  '''   If possible, converts the column value to a byte array.
  '''   Derived classes should override this method to provide conversion logic
  '''   as appropriate.
  ''' </summary>
  ''' <param name="value">The value to convert.</param>
  ''' <returns>The value as a byte array.</returns>
  ''' <exception cref="ArrayTypeMismatchException">If the
  '''   value cannot be converted to the byte array type.
  ''' </exception>
  ''' <exception cref="InvalidCastException">If the
  '''   value cannot be converted to the byte array type.
  ''' </exception>
  ''' <remarks>
  '''   <p><see cref="System.ArrayTypeMismatchException" /> is thrown by .NET
  '''   column classes (including UntypedColumn) that cannot convert the value.
  '''   This is the case for BinaryColumn, for instance, which is a COLUMN of type 
  ''' <a href="http://msdn.microsoft.com/en-us/library/system.data.oledb.oledbtype.aspx" target="_blank">Binary</a>.
  '''    Column classes will return <see cref="System.ArrayTypeMismatchException" /> if the user or developer attempts to convert to a COLUMN of type 
  ''' <a href="http://msdn.microsoft.com/en-us/library/system.data.oledb.oledbtype.aspx" target="_blank">Binary</a> from a COLUMN of a type other than 
  ''' <a href="http://msdn.microsoft.com/en-us/library/system.data.oledb.oledbtype.aspx" target="_blank">Binary</a>.</p>
  '''   <p><see cref="System.InvalidCastException" /> is thrown by .NET
  '''   column classes when the user or developer attempts to convert from a COLUMN of type 
  ''' <a href="http://msdn.microsoft.com/en-us/library/system.data.oledb.oledbtype.aspx" target="_blank">Binary</a> to a
  '''   different COLUMN type and the particular conversion can not be achieved.
  '''   This is the case with all .NET column classes where converting from a <i>Binary</i> COLUMN to any COLUMN type other than 
  ''' <a href="http://msdn.microsoft.com/en-us/library/system.data.oledb.oledbtype.aspx" target="_blank">Binary</a> is not practically possible.</p> 
  '''   <p>The BinaryColumn .NET class (like other .NET column classes) will try
  '''   to return a <i>Binary</i> array from the <i>Value</i> property of the column
  '''   if possible in order to help mitigate the difficulty of extracting a valid
  '''   binary value from the column.</p>
  ''' </remarks>
  Public Overridable Function ConvertToBinary(ByVal value As ColumnValue) As Byte()

    Dim b As Byte
    ' A numeric value becomes exactly one byte, so it must lie between 0 and 255; Convert.ToByte
    ' throws OverflowException otherwise, for example for 300.
    If IsColumnValueTypeNumeric() Then
      b = ConvertToByte(value)
      Dim bytearray(0) As Byte
      bytearray(0) = b
      Return (bytearray)
    ElseIf IsColumnValueTypeBinary() Then
      value = ConvertToNativeFormat(value)
      Return (CType(value.Value, Byte()))
    ElseIf IsColumnValueTypeBoolean() Then
      ' A Boolean becomes a single byte, 1 for True and 0 for False.
      Dim bytearray(0) As Byte
      bytearray(0) = ConvertToByte(value)
      Return (bytearray)
    Else
      Dim s As String = ConvertToString(value)
      ' An empty string, or text starting with a lower-case "0x", is read as hex by
      ' BinaryColumn.ParseHexString. "0X..." and any other text become their UTF-8 bytes, so "abc"
      ' gives three bytes.
      If Len(s) = 0 OrElse s.StartsWith("0x", System.StringComparison.InvariantCulture) Then
        Return (BinaryColumn.ParseHexString(s))
      Else
        Dim enc As System.Text.Encoding = System.Text.Encoding.UTF8
        Return (enc.GetBytes(s))
      End If
    End If
  End Function

  ''' <summary>
  '''   Converts the column value to a boolean value.
  ''' </summary>
  ''' <param name="value">The column value to convert.</param>
  ''' <remarks>Specialized columns will override this method.</remarks>
  Public Overridable Function ConvertToBoolean(ByVal value As ColumnValue) As Boolean

    If IsColumnValueTypeNumeric() Then
      value = ConvertToNativeFormat(value)
      If TypeOf value.Value Is Int64 Then
        Return Convert.ToBoolean(ConvertToInt64(value))
      ElseIf TypeOf value.Value Is [Decimal] Then
        Return Convert.ToBoolean(ConvertToDecimal(value))
      ElseIf TypeOf value.Value Is Double Then
        Return Convert.ToBoolean(ConvertToDouble(value))
      Else
        Return Convert.ToBoolean(ConvertToString(value))
      End If
    ElseIf IsColumnValueTypeBinary() Then
      Dim bytes As Byte() = ConvertToBinary(value)
      ' A missing or empty array is False, and a single byte is True when non-zero. A longer array
      ' reaches Convert.ToBoolean as an Object, which throws InvalidCastException because an array
      ' does not implement IConvertible.
      If IsNothing(bytes) OrElse bytes.Length < 1 Then
        Return False
      ElseIf bytes.Length = 1 Then
        Return Convert.ToBoolean(bytes(0))
      Else
        Return Convert.ToBoolean(CType(bytes, System.Object))
      End If
    ElseIf IsColumnValueTypeBoolean() Then
      value = ConvertToNativeFormat(value)
      Return (CType(value.Value, Boolean))
    ElseIf IsColumnValueTypeDateTime() Then
      Return Convert.ToBoolean(ConvertToDateTime(value))
    ElseIf IsColumnValueTypeString Then
      ' Convert.ToBoolean on a string accepts only "True" or "False" in any case, so "1" or "yes"
      ' throws FormatException.
      Return Convert.ToBoolean(ConvertToString(value))
    Else
      Return Convert.ToBoolean(value.Value)
    End If
  End Function

  ''' <summary>
  '''   Converts the column value to a byte representation.
  ''' </summary>
  ''' <param name="value">The column value to convert.</param>
  ''' <remarks>Specialized columns will override this method.</remarks>
  Public Overridable Function ConvertToByte(ByVal value As ColumnValue) As Byte

    If IsColumnValueTypeNumeric() Then
      value = ConvertToNativeFormat(value)
      If TypeOf value.Value Is Int64 Then
        Return Convert.ToByte(ConvertToInt64(value))
      ElseIf TypeOf value.Value Is [Decimal] Then
        Return Convert.ToByte(ConvertToDecimal(value))
      ElseIf TypeOf value.Value Is Double Then
        Return Convert.ToByte(ConvertToDouble(value))
      Else
        Return Convert.ToByte(ConvertToString(value))
      End If
    ElseIf IsColumnValueTypeBinary() Then
      Dim bytes As Byte() = ConvertToBinary(value)
      ' A missing or empty array gives 0, and a single byte is returned as is. A longer array
      ' throws InvalidCastException, because an array does not implement IConvertible.
      If IsNothing(bytes) OrElse bytes.Length < 1 Then
        Return 0
      ElseIf bytes.Length = 1 Then
        Return bytes(0)
      Else
        Return Convert.ToByte(CType(bytes, System.Object))
      End If
    ElseIf IsColumnValueTypeBoolean() Then
      Return Convert.ToByte(ConvertToBoolean(value))
    ElseIf IsColumnValueTypeDateTime() Then
      Return Convert.ToByte(ConvertToDateTime(value))
    ElseIf IsColumnValueTypeString Then
      Return Convert.ToByte(ConvertToString(value))
    Else
      Return Convert.ToByte(value.Value)
    End If
  End Function

  ''' <summary>
  '''   Converts the column value to a character representation.
  ''' </summary>
  ''' <param name="value">The column value to convert.</param>
  Public Overridable Function ConvertToChar(ByVal value As ColumnValue) As Char

    If IsColumnValueTypeNumeric() Then
      value = ConvertToNativeFormat(value)
      If TypeOf value.Value Is Int64 Then
        Return Convert.ToChar(ConvertToInt64(value))
      ElseIf TypeOf value.Value Is [Decimal] Then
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
      Dim s As String = ConvertToString(value)
      ' An empty string yields Nothing, which for Char is Chr(0); more than one character throws
      ' ArgumentOutOfRangeException.
      If Len(s) < 1 Then
        Return Nothing
      ElseIf Len(s) = 1 Then
        Return Convert.ToChar(s)
      Else
        Throw New ArgumentOutOfRangeException("value", value, Nothing)
      End If
    End If
  End Function

  ''' <summary>
  '''   Converts the column value to a DateTime representation.
  ''' </summary>
  ''' <param name="value">The column value to convert.</param>
  Public Overridable Function ConvertToDateTime(ByVal value As ColumnValue) As System.DateTime

    If IsColumnValueTypeNumeric() Then
      value = ConvertToNativeFormat(value)
      If TypeOf value.Value Is Int64 Then
        Return Convert.ToDateTime(ConvertToInt64(value))
      ElseIf TypeOf value.Value Is [Decimal] Then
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
      Return (CType(value.Value, DateTime))
    ElseIf IsColumnValueTypeBoolean() Then
      Return Convert.ToDateTime(ConvertToBoolean(value))
    Else
      Dim s As String = ConvertToString(value)
      ' An empty string yields Nothing, which is DateTime.MinValue. Other text is parsed with the
      ' current culture, so "03/04" can mean March 4 or April 3.
      If Len(s) < 1 Then
        Return Nothing
      Else
        Return Convert.ToDateTime(s)
      End If
    End If
  End Function

  ''' <summary>
  '''   Converts the column value to a decimal representation.
  ''' </summary>
  ''' <param name="value">The column value to convert.</param>
  Public Overridable Function ConvertToDecimal(ByVal value As ColumnValue) As Decimal

    If IsColumnValueTypeNumeric() Then
      value = ConvertToNativeFormat(value)
      If TypeOf value.Value Is Int64 Then
        Return Convert.ToDecimal(CType(value.Value, Int64))
      ElseIf TypeOf value.Value Is Decimal Then
        Return CType(value.Value, [Decimal])
      ElseIf TypeOf value.Value Is Double Then
        Return Convert.ToDecimal(CType(value.Value, Double))
      ElseIf TypeOf value.Value Is String Then
        Return Convert.ToDecimal(CType(value.Value, String))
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
      Dim s As String = ConvertToString(value)
      ' An empty string returns 0, so callers cannot tell it from "0"; other text is parsed with
      ' the current culture.
      If Len(s) < 1 Then
        Return Nothing
      Else
        Return Convert.ToDecimal(s)
      End If
    End If
  End Function

  ''' <summary>
  '''   Converts the column value to a double representation.
  ''' </summary>
  ''' <param name="value">The column value to convert.</param>
  Public Overridable Function ConvertToDouble(ByVal value As ColumnValue) As Double

    If IsColumnValueTypeNumeric() Then
      value = ConvertToNativeFormat(value)
      If TypeOf value.Value Is Int64 Then
        Return Convert.ToDouble(CType(value.Value, Int64))
      ElseIf TypeOf value.Value Is [Decimal] Then
        Return Convert.ToDouble(CType(value.Value, [Decimal]))
      ElseIf TypeOf value.Value Is Double Then
        Return CType(value.Value, Double)
      ElseIf TypeOf value.Value Is String Then
        Return Convert.ToDouble(CType(value.Value, String))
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
      Dim s As String = ConvertToString(value)
      ' An empty string returns 0; other text is parsed with the current culture.
      If Len(s) < 1 Then
        Return Nothing
      Else
        Return Convert.ToDouble(s)
      End If
    End If
  End Function

  ''' <summary>
  '''   Converts the column value to a short (Int16) representation.
  ''' </summary>
  ''' <param name="value">The column value to convert.</param>
  Public Overridable Function ConvertToInt16(ByVal value As ColumnValue) As Short

    ' Narrows through Int64, so rounding happens first, and a value outside Int16 range, such as
    ' 40000, throws OverflowException.
    Return Convert.ToInt16(ConvertToInt64(value))
  End Function

  ''' <summary>
  '''   Converts the column value to a int (Int32) representation.
  ''' </summary>
  ''' <param name="value">The column value to convert.</param>
  Public Overridable Function ConvertToInt32(ByVal value As ColumnValue) As Int32

    ' Narrows through Int64; values outside Int32 range throw OverflowException.
    Return Convert.ToInt32(ConvertToInt64(value))
  End Function

  ''' <summary>
  '''   Converts the column value to a long (Int64) representation.
  ''' </summary>
  ''' <param name="value">The column value to convert.</param>
  Public Overridable Function ConvertToInt64(ByVal value As ColumnValue) As Int64

    If IsColumnValueTypeNumeric() Then
      value = ConvertToNativeFormat(value)
      If TypeOf value.Value Is Int64 Then
        Return (CType(value.Value, Int64))
      ElseIf TypeOf value.Value Is [Decimal] Then
        ' Convert.ToInt64 rounds Decimal and Double to the nearest even integer, so 2.5 gives 2
        ' and 3.5 gives 4. Out-of-range values throw OverflowException.
        Return Convert.ToInt64(CType(value.Value, [Decimal]))
      ElseIf TypeOf value.Value Is Double Then
        Return Convert.ToInt64(CType(value.Value, Double))
      ElseIf TypeOf value.Value Is String Then
        Return Convert.ToInt64(CType(value.Value, String))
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
      Dim s As String = ConvertToString(value)
      ' An empty string returns 0; other text is parsed with the current culture.
      If Len(s) < 1 Then
        Return Nothing
      Else
        Return Convert.ToInt64(s)
      End If
    End If
  End Function

  ''' <summary>
  '''   Converts the column value to a signed byte (SByte) representation.
  ''' </summary>
  ''' <param name="value">The column value to convert.</param>
  <CLSCompliant(False)> _
  Public Overridable Function ConvertToSByte(ByVal value As ColumnValue) As SByte

    ' Goes through Int16, so 200 passes the first step but overflows SByte.
    Return Convert.ToSByte(ConvertToInt16(value))
  End Function

  ''' <summary>
  '''   Converts the column value to a single (Single) representation.
  ''' </summary>
  ''' <param name="value">The column value to convert.</param>
  Public Overridable Function ConvertToSingle(ByVal value As ColumnValue) As Single

    ' Goes through Double; digits beyond the roughly seven that Single holds are lost.
    Return Convert.ToSingle(ConvertToDouble(value))
  End Function

  ''' <summary>
  '''   Converts the column value to a string representation.
  ''' </summary>
  ''' <param name="value">The column value to convert.</param>
  Public Overridable Function ConvertToString(ByVal value As ColumnValue) As String

    ' Uses FormatValue with no explicit format, so the text follows the subclass default
    ' formatting. The string branches of the other conversions parse this text.
    Return FormatValue(value)
  End Function

  ''' <summary>
  '''   Converts the column value to an unsigned short (UInt16) representation.
  ''' </summary>
  ''' <param name="value">The column value to convert.</param>
  <CLSCompliant(False)> _
  Public Overridable Function ConvertToUInt16(ByVal value As ColumnValue) As UShort

    ' Goes through UInt64, so any negative value, such as -1, throws OverflowException before the
    ' narrowing step.
    Return Convert.ToUInt16(ConvertToUInt64(value))
  End Function

  ''' <summary>
  '''   Converts the column value to an unsigned int (UInt32) representation.
  ''' </summary>
  ''' <param name="value">The column value to convert.</param>
  <CLSCompliant(False)> _
  Public Overridable Function ConvertToUInt32(ByVal value As ColumnValue) As UInt32

    Return Convert.ToUInt32(ConvertToUInt64(value))
  End Function
  ''' <summary>
  '''   Converts the column value to an unsigned long (UInt64) representation.
  ''' </summary>
  ''' <param name="value">The column value to convert.</param>
  <CLSCompliant(False)> _
  Public Overridable Function ConvertToUInt64(ByVal value As ColumnValue) As UInt64

    If IsColumnValueTypeNumeric() Then
      value = ConvertToNativeFormat(value)
      If TypeOf value.Value Is Int64 Then
        ' Negative values throw OverflowException.
        Return Convert.ToUInt64(CType(value.Value, Int64))
      ElseIf TypeOf value.Value Is [Decimal] Then
        Return Convert.ToUInt64(CType(value.Value, [Decimal]))
      ElseIf TypeOf value.Value Is Double Then
        Return Convert.ToUInt64(CType(value.Value, Double))
      ElseIf TypeOf value.Value Is String Then
        Return Convert.ToUInt64(CType(value.Value, String))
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
      Dim s As String = ConvertToString(value)
      ' An empty string returns 0; text holding a negative number throws OverflowException.
      If Len(s) < 1 Then
        Return Nothing
      Else
        Return Convert.ToUInt64(s)
      End If
    End If
  End Function

  ''' <summary>
  ''' The base class returns the value unchanged. Every conversion above calls this first, so a
  ''' subclass override decides which runtime type the TypeOf checks see.
  ''' </summary>
  Public Overridable Function ConvertToNativeFormat(ByVal value As ColumnValue) As ColumnValue
    Return value
  End Function

  Protected Overridable Function ConvertToForeignKeyValue(ByVal fk As ForeignKey, ByVal value As ColumnValue) As KeyValue
    ' NOTE: Null values are not actually converted, but handled directly.
    If IsNothing(fk) Then
      Throw New ArgumentNullException("fk")
    End If
    If IsNothing(value) Then
      Throw New ArgumentNullException("value")
    End If
    If fk.IsCompositeKey Then
      Throw New InvalidOperationException("The specified ForeignKey is a composite key.")
    End If
    If Not (fk.Columns.Contains(Me)) Then
      Throw New InvalidOperationException("This column is not a member of the specified ForeignKey.")
    End If
    ' The argument checks above run first, so bad arguments throw even for a null value. A null
    ' value then returns Nothing without building a key.
    If value.IsNull Then
      Return Nothing
    End If
    ' The value is keyed by the parent column rather than this one, so it can be matched against
    ' the parent table's primary key.
    Dim parentColumn As BaseColumn = fk.GetParentColumn(Me)
    Dim key As New KeyValue()
    key.AddElement(parentColumn, value)

    If key.IsNull Then
      Return Nothing
    Else
      Return (key)
    End If
  End Function


#End Region

#Region "Shortcut Methods"

  Public Function ParseValue(ByVal s As String) As ColumnValue
    ' Parses with DisplayFormat, whereas the FormatValue shortcut below passes Nothing and leaves
    ' the choice of format to the subclass.
    Return ParseValue(s, DisplayFormat)
  End Function

  Public Function FormatValue(ByVal value As ColumnValue) As String
    Return FormatValue(value, Nothing)
  End Function

#End Region

#Region "Database conversion methods"

  ''' <summary>
  '''   Converts the argument value to a string representation as expected for values
  '''   of the column type in database statements.
  ''' </summary>
  ''' <param name="value">The column value to convert.</param>
  ''' <param name="generationArgs">Contains information key to generating the SQL statement.  May not be null.</param>
  ''' <returns>The string representation of the column value as expected in a database statement, 
  '''   with special characters suitably encoded.
  ''' </returns>
  Public Overridable Function ToDatabaseString(ByVal value As ColumnValue, ByVal generationArgs As SqlGenerationArgs) As String
    ' Missing args, adapter or encoder throw here, whereas ToSQLIdentifier returns "" when
    ' generationArgs is missing.
    If generationArgs Is Nothing Then
      Throw New ArgumentNullException("generationArgs")
    End If
    Dim IRDA As IRelationalDataAdapter = generationArgs.Adapter
    If IRDA Is Nothing Then
      Throw New ArgumentNullException("The adapter is nothing.")
    End If
    Dim encoder As IAdapterSqlFragmentEncoder = generationArgs.Encoder
    If encoder Is Nothing Then
      Throw New ArgumentNullException("The encoder is nothing.")
    End If

    Dim v As ColumnValue = ConvertToNativeFormat(value)
    Dim o As Object = v.Value

    ' A null native value is encoded as a Nothing string, with the Unicode flag taken from
    ' DbDataType.
    If IsNothing(o) Then
      Return (encoder.Encode(CType(Nothing, String), DataTypes.IsDbTypeUnicodeString(DbDataType), IRDA))
    ElseIf IsColumnValueTypeString() Then
      ' String columns pass through ToDatabaseValue and then CStr, so a subclass can rewrite the
      ' value before it is encoded as text.
      Return (encoder.Encode(CStr(ToDatabaseValue(v)), DataTypes.IsDbTypeUnicodeString(DbDataType), IRDA))
    ElseIf IsColumnValueTypeNumeric() Then
      If TypeOf o Is Int64 Then
        Return (encoder.Encode(CType(o, Int64), IRDA))
      ElseIf TypeOf o Is [Decimal] Then
        Return (encoder.Encode(CType(o, [Decimal]), IRDA))
      ElseIf TypeOf o Is Double Then
        Return (encoder.Encode(CType(o, Double), IRDA))
      Else
        ' Native numeric values other than Int64, Decimal and Double must be Strings; DirectCast
        ' throws InvalidCastException for anything else, such as an Int32.
        Return (encoder.Encode(DirectCast(o, String), DataTypes.IsDbTypeUnicodeString(DbDataType), IRDA))
      End If
    ElseIf IsColumnValueTypeDateTime() Then
      ' Time-only database types set the encoder's time flag; all other date types are encoded as
      ' full date-times.
      If DataTypes.IsDbTypeTime(DbDataType) Then
        Return (encoder.Encode(CType(o, DateTime), IRDA, True))
      Else
        Return (encoder.Encode(CType(o, DateTime), IRDA, False))
      End If
    ElseIf (IsColumnValueTypeBinary() And Not (DbDataType = "hierarchyid")) Then
      ' hierarchyid values are not encoded as raw bytes; they fall through to the ToDatabaseValue
      ' text path below.
      Return (encoder.Encode(CType(o, Byte()), IRDA))
    Else
      Dim ov As Object = ToDatabaseValue(v)
      If IsNothing(ov) Then
        Return (encoder.Encode(CType(Nothing, String), DataTypes.IsDbTypeUnicodeString(DbDataType), IRDA))
      Else
        Return (encoder.Encode(ov.ToString(), DataTypes.IsDbTypeUnicodeString(DbDataType), IRDA))
      End If
    End If
  End Function

  ''' <summary>
  '''   Converts a value from the database into a column value that belongs to the column.
  ''' </summary>
  ''' <param name="value">The database value to convert.</param>
  ''' <remarks>Designed to convert a value returned from a database into a column value
  '''   of this column.  The value can be null, among other data values.
  '''   <p>The default implementation wraps the value in a ColumnValue and converts it to the native format.
  '''   Nothing is returned if the conversion fails.</p>
  ''' </remarks>
  Public Overridable Function ParseDatabaseValue(ByVal value As Object) As ColumnValue
    Try
      ' Any failure, including one in a subclass ConvertToNativeFormat, returns Nothing instead of
      ' throwing, so callers must check for Nothing.
      Dim cv As New ColumnValue(value)
      Dim c As ColumnValue = ConvertToNativeFormat(cv)
      Return c

    Catch ex As Exception
      Return (Nothing)
    End Try
  End Function

#End Region

#Region "Shortcut ToDisplayString methods"

  Public Function ToDisplayString(ByVal value As ColumnValue) As String
    ' Passes Nothing rather than an empty string, so the foreign-key display lookup in the
    ' overload is still possible.
    Return ToDisplayString(value, Nothing)
  End Function

  ''' <summary> Given a string representation of the column value, convert it to a string format that can be plugged into text box or text area control.</summary>
  ''' <param name="value">The value to convert.</param>
  ''' <returns>The string value.
  ''' </returns>
  ''' <remarks>This function is an "alternate format" mechanism to <see cref="FormatValue(ColumnValue, String)"/>.</remarks>
  Public Function Format(ByVal value As String) As String
    Return ToDisplayString(New ColumnValue(value, ColumnValueType))
  End Function

  ''' <summary> Given a string representation of the column value, convert it to a string format that can be plugged into text box or text area control, by formating it according to a format string.</summary>
  ''' <param name="formatPattern">The format for converting the value.</param>
  ''' <returns>The string value.
  ''' </returns>
  ''' <remarks>This function is an "alternate format" mechanism to <see cref="FormatValue(ColumnValue, String)"/>.  </remarks>
  Public Function Format(ByVal value As String, ByVal formatPattern As String) As String
    Return ToDisplayString(New ColumnValue(value, ColumnValueType), formatPattern)
  End Function

#End Region

#Region "ToDisplayString"

  ''' <summary> Formats a column value text for display in a text box or text area control.</summary>
  ''' <param name="value">The column value to format.</param>
  ''' <param name="format">The format string.  If no format string is specified, the value is formatted according to the <see cref="ToDisplayStringFormat"/> property.
  ''' </param>
  ''' <returns>The string value ready to be assigned to a text box control, for example.</returns>
  ''' <remarks>
  ''' <p>The function is aware of how to convert the native column type to a display string for a particular column type.  For columns representing 
  ''' "simple" native types such as DateTime, <see cref="Int64">Int64</see>, <see cref="String">String</see>, etc. no additional effort takes place.  
  ''' However, for columns whose values are defined as Foreign Key References, there is additional processing to extract a more meaningful
  ''' representation of the value <i>other than the key value</i>.
  '''   <p>This extra parsing is achieved with the cooperation of the Primary Key table that the column value is related to via the defined
  '''	  foreign key constraint.  This additional parsing to transform a DB value into a user-meaningful value is referred to as the "Display As"
  '''	    function (when accessing fields) or the Display As Foreign Key (DFKA) function when referring to parsing of the Record Name in the 
  ''' 	    related Primary Key table.</p>
  ''' </p></remarks>
  Public Overridable Function ToDisplayString(ByVal value As ColumnValue, ByVal format As String) As String
    Dim nativeValue As ColumnValue = ConvertToNativeFormat(value)

    ' The foreign-key display lookup runs only when format is Nothing. Any explicit format, even
    ' an empty string, bypasses it and formats the raw key value. Because format is tested first,
    ' TableDefinition is not touched when a format is supplied.
    If IsNothing(nativeValue) OrElse nativeValue.IsNull OrElse nativeValue.IsEmptyString Then
      ' Null and empty values are formatted as they are; empty strings are left to the derived columns.
    ElseIf IsNothing(format) AndAlso TableDefinition.IsExpandableNonCompositeForeignKey(Me) AndAlso IsApplyDisplayAs Then
      Return (ConvertToDfkaString(nativeValue, format))
    End If

    ' The missing format is filled in only after the lookup decision above, so
    ' ToDisplayStringFormat never suppresses the foreign-key display.
    If IsNothing(format) Then
      format = ToDisplayStringFormat()
    End If

    Return (ConvertToDisplayString(nativeValue, format))
  End Function

  ''' <summary>
  '''   If the column is an expandable non-composite foreign key, and the ColumnValue object passed in doesn't represent a null or empty value, it returns the DFKA String
  '''   of the Foreign Key.
  '''   </summary>
  '''   <param name="nativeValue">The column value----must be in the native format.</param>
  '''   <param name="format">the format string.</param>
  ''' <returns>If the column is an expandable non-composite foreign key, and the ColumnValue object passed in doesn't represent a null or empty value, it returns the DFKA String
  '''   of the Foreign Key.</returns>
  ''' <remarks>
  '''   <p>This function assumes that the nativeValue object passed in is not null, or represents a null or empty value.  </p>
  '''  </remarks>
  Protected Friend Overridable Function ConvertToDfkaString(ByVal nativeValue As ColumnValue, ByVal format As String) As String
    Dim fk As ForeignKey = TableDefinition.GetExpandableNonCompositeForeignKey(Me)
    If IsNothing(fk) Then
      Throw New InvalidOperationException("The column is not an expandable noncomposite ForeignKey.")
    End If
    ' The parent table object is created outside the Try. A failure here propagates instead of
    ' yielding an empty string, like the missing-foreign-key check above.
    Dim t As BaseTable = fk.PrimaryKeyTableDefinition.CreateBaseTable
    Try
      Dim key As KeyValue = Me.ConvertToForeignKeyValue(fk, nativeValue)
      Dim filter As BaseFilter = Nothing
      Dim join As BaseFilter = Nothing
      ' Only the first returned record is used. If none matches, or the lookup throws, the method
      ' falls through to an empty string rather than the raw key, so a dangling reference displays
      ' as blank.
      Dim recList As System.Collections.ArrayList = t.GetRecordList(key, filter, join, CType(Nothing, GroupBy), CType(Nothing, OrderBy), 0, 1)
      If recList.Count >= 1 Then
        Dim rec As IPrimaryKeyRecord = CType(recList(0), IPrimaryKeyRecord)
        Return (fk.ToDisplayString(rec))
      End If
    Catch ex As Exception
      ' suppress exception; return empty string instead.
    End Try

    Return ("")

  End Function

  ''' <summary>
  '''   Implementation-specific method to convert a native format column value
  '''   to a display string based on a format string.  Derived classes
  '''   should override this method to provider formatting logic as
  '''   appropriate.
  ''' </summary>
  ''' <param name="nativeValue">The column value to convert----must be in the native format.</param>
  ''' <param name="format">A (type-specific) format string to use for
  '''   interpreting the format parameter.</param>
  ''' <remarks>
  '''   <p>The default implementation simply calls FormatValue (as implemented
  '''   by derived classes) and returns the resulting string.  Derived classes
  '''   that understand the particular format (and the particular column value)
  '''   should override this method to perform any necessary formatting.</p>
  ''' </remarks>
  Protected Overridable Function ConvertToDisplayString(ByVal nativeValue As ColumnValue, ByVal format As String) As String
    Return (FormatValue(nativeValue, format))
  End Function

  Public Overridable Function GetConstraintValues() As ArrayList
    ' The base class returns Nothing, meaning no list of allowed values; callers must handle
    ' Nothing.
    Return Nothing
  End Function


#End Region

#Region "Column creation and SQL identifiers"

  ''' <summary>
  ''' Copies through the public setters, so Me must not be read-only, and each format is
  ''' re-validated by Me's own validators. A failure partway leaves a partial copy. ColumnType and
  ''' IsReadOnly are not copied, and InnerColumn and TableDefinition are shared references.
  ''' </summary>
  Public Sub InitializePropertiesFromColumn(ByVal col As BaseColumn)
    Me.CodeName = col.CodeName
    Me.ColumnValueType = col.ColumnValueType
    Me.DatabaseDefaultValue = col.DatabaseDefaultValue
    ' Reading col.DbDataSystemType may first derive and cache the value on col.
    Me.DbDataSystemType = col.DbDataSystemType
    Me.DbDataType = col.DbDataType
    Me.DbFormat = col.DbFormat
    Me.DefaultValue = col.DefaultValue
    Me.DisplayFormat = col.DisplayFormat
    Me.InitializeWhenInsertingRecordFormula = col.InitializeWhenInsertingRecordFormula
    Me.InitializeWhenReadingRecordFormula = col.InitializeWhenReadingRecordFormula
    Me.InitializeWhenUpdatingRecordFormula = col.InitializeWhenUpdatingRecordFormula
    Me.InnerColumn = col.InnerColumn
    Me.InternalName = col.InternalName
    Me.IsApplyDisplayAs = col.IsApplyDisplayAs
    Me.IsApplyDefaultValue = col.IsApplyDefaultValue
    Me.IsApplyInitializeWhenInsertingRecordFormula = col.IsApplyInitializeWhenInsertingRecordFormula
    Me.IsApplyInitializeWhenReadingRecodFormula = col.IsApplyInitializeWhenReadingRecodFormula
    Me.IsApplyInitializeWhenUpdatingRecordFormula = col.IsApplyInitializeWhenUpdatingRecordFormula
    Me.IsApplyLabeltext = col.IsApplyLabeltext
    Me.IsApplyValidateWhenInsertingRecordFormula = col.IsApplyValidateWhenInsertingRecordFormula
    Me.IsApplyValidateWhenUpdatingRecordFormula = col.IsApplyValidateWhenUpdatingRecordFormula
    ' Copies the effective value from the getter, not col's stored flag, so a hierarchyid source
    ' always copies False.
    Me.IsDbValuesCaseSensitive = col.IsDbValuesCaseSensitive
    Me.Collation = col.Collation
    Me.IsFullTextSearchable = col.IsFullTextSearchable
    Me.IsIdentity = col.IsIdentity
    Me.IsIndexed = col.IsIndexed
    Me.IsRequired = col.IsRequired
    Me.IsUnique = col.IsUnique
    Me.IsValuesComputed = col.IsValuesComputed
    Me.IsValuesReadOnly = col.IsValuesReadOnly
    Me.Name = col.Name
    Me.Number = col.Number
    ' The getter value is copied, so an alias that col was deriving from its table becomes a fixed
    ' alias on Me.
    Me.PhysicalTableAlias = col.PhysicalTableAlias
    Me.TableDefinition = col.TableDefinition
    Me.ToDisplayStringFormat = col.ToDisplayStringFormat
    Me.ValidateWhenInsertingRecordFormula = col.ValidateWhenInsertingRecordFormula
    Me.ValidateWhenUpdatingRecordFormula = col.ValidateWhenUpdatingRecordFormula
    Me.SetDistinct = col.SetDistinct
  End Sub

  ''' <summary>
  ''' Builds the concrete column class for columnType and applies the stored settings to it. The
  ''' column is frozen only when isReadOnly is True.
  ''' </summary>
  Public Shared Function CreateInstance(ByVal columnType As BaseColumn.ColumnTypes, ByVal number As Short, _
        ByVal dbDataType As String, ByVal internalName As String, ByVal name As String, _
        ByVal tableDef As TableDefinition, _
        ByVal isRequired As Boolean, ByVal isIdentity As Boolean, _
        ByVal isIndexed As Boolean, ByVal isUnique As Boolean, _
        ByVal isValuesReadOnly As Boolean, ByVal isComputed As Boolean, _
        ByVal isCaseSensitive As Boolean, _
        ByVal collation As String, ByVal isFullTextSearchable As Boolean, _
        ByVal maxLength As String, ByVal constraints As String, _
        ByVal columnDefault As String, ByVal columnDbDefault As String, _
        ByVal columnFormat As String, ByVal columnDbFormat As String, _
        ByVal functions As String, _
        ByVal isReadOnly As Boolean, ByVal applyDefaultValue As Boolean, _
        ByVal applyLabelText As Boolean, ByVal applyDFKA As Boolean, _
        ByVal applyInitializeWhenInsertingRecordFormula As Boolean, _
        ByVal applyInitializeWhenUpdatingRecordFormula As Boolean, _
        ByVal applyValidateWhenInsertingRecordFormula As Boolean, _
        ByVal applyValidateWhenUpdatingRecordFormula As Boolean, _
        ByVal applyInitializeWhenReadingRecordFormula As Boolean, _
        ByVal colInitializeWhenInsertingRecordFormula As String, _
        ByVal colInitializeWhenUpdatingRecordFormula As String, _
        ByVal colValidateWhenInsertingRecordFormula As String, _
        ByVal colValidateWhenUpdatingRecordFormula As String, _
        ByVal colInitializeWhenReadingRecordFormula As String, _
        ByVal labelText As String) As BaseColumn
    Dim col As BaseColumn
    Dim displayFormat As String = ""
    'the following code should make certain that the 
    'column object's DisplayFormat property is not empty/invalid
    'for these column types, columnFormat is used as the ToDisplayStringFormat instead of the DisplayFormat
    If Len(columnFormat) > 0 Then
      ' The seven types listed send a non-empty columnFormat only into the local displayFormat and
      ' then clear columnFormat. They end up with ToDisplayStringFormat set and DisplayFormat left
      ' at the subclass default. Every other type keeps columnFormat, and the next statement also
      ' copies it into displayFormat, so DisplayFormat and ToDisplayStringFormat get the same
      ' string. For example, a Currency column given "C2" gets only ToDisplayStringFormat = "C2",
      ' while a String column given the same text gets it in both.
      Select Case columnType
        Case BaseColumn.ColumnTypes.Number, _
            BaseColumn.ColumnTypes.Currency, _
            BaseColumn.ColumnTypes.Percentage, _
            BaseColumn.ColumnTypes.Latitude, _
            BaseColumn.ColumnTypes.Longitude, _
            BaseColumn.ColumnTypes.Date, _
            BaseColumn.ColumnTypes.Credit_Card_Number
          displayFormat = columnFormat
          columnFormat = Nothing
      End Select
    End If
    'also, if columnType can not use columnFormat, then use columnFormat as its ToDisplayStringFormat as well
    If Len(columnFormat) > 0 AndAlso Len(displayFormat) < 1 Then displayFormat = columnFormat
    Select Case columnType
      Case BaseColumn.ColumnTypes.Date
        col = New DateColumn(number, internalName, name, tableDef, labelText)

      Case BaseColumn.ColumnTypes.Credit_Card_Date
        col = New CreditCardDateColumn(number, internalName, name, tableDef, labelText)

      Case BaseColumn.ColumnTypes.Currency
        col = New CurrencyColumn(number, _
          internalName, name, tableDef, _
          maxLength, constraints, labelText)

      Case BaseColumn.ColumnTypes.Percentage
        col = New PercentageColumn(number, _
          internalName, name, tableDef, _
          maxLength, constraints, labelText)
      ' Latitude and Longitude have no class of their own here and are built as NumberColumn.
      Case BaseColumn.ColumnTypes.Number, BaseColumn.ColumnTypes.Latitude, BaseColumn.ColumnTypes.Longitude
        col = New NumberColumn(number, _
          internalName, name, tableDef, _
          maxLength, constraints, labelText)

      Case BaseColumn.ColumnTypes.String
        ' Only String columns get a default length: an empty maxLength becomes
        ' StringColumn.MAX_SIZE written with invariant digits. The other string-based cases
        ' convert maxLength with CType directly, so for them it must hold an integer literal; an
        ' empty or non-numeric string throws InvalidCastException.
        If Len(maxLength) = 0 Then maxLength = StringColumn.MAX_SIZE.ToString(System.Globalization.CultureInfo.InvariantCulture)

        col = New StringColumn(number, _
          internalName, name, tableDef, _
          CType(maxLength, Int32), constraints, StringColumn.ParseStringColumnOperators(functions), labelText)

      Case BaseColumn.ColumnTypes.Password
        col = New PasswordColumn(number, _
          internalName, name, tableDef, _
          CType(maxLength, Int32), constraints, StringColumn.ParseStringColumnOperators(functions), labelText)

      Case BaseColumn.ColumnTypes.USA_Zip_Code
        col = New UsaZipCodeColumn(number, _
          internalName, name, tableDef, _
          CType(maxLength, Int32), constraints, StringColumn.ParseStringColumnOperators(functions), labelText)

      Case BaseColumn.ColumnTypes.Credit_Card_Number
        col = New CreditCardNumberColumn(number, _
          internalName, name, tableDef, _
          CType(maxLength, Int32), constraints, StringColumn.ParseStringColumnOperators(functions), labelText)

      Case BaseColumn.ColumnTypes.Email
        col = New EmailColumn(number, _
          internalName, name, tableDef, _
          CType(maxLength, Int32), constraints, StringColumn.ParseStringColumnOperators(functions), labelText)

      Case BaseColumn.ColumnTypes.Web_Url
        col = New UrlColumn(number, _
          internalName, name, tableDef, _
          CType(maxLength, Int32), constraints, StringColumn.ParseStringColumnOperators(functions), labelText)
      Case BaseColumn.ColumnTypes.File
        col = New FileColumn(number, _
          internalName, name, tableDef, _
          CType(maxLength, Int32), constraints, StringColumn.ParseStringColumnOperators(functions), labelText)

      Case BaseColumn.ColumnTypes.USA_State
        ' When no constraints are given, the allowed values default to the state abbreviation
        ' list, encoded as Unicode or not according to dbDataType.
        If Len(constraints) < 1 Then
          Dim cs As String() = New UsaStates().GetStateList(UsaStates.usstate_return_type.abbreviation)
          constraints = StringColumn.CreateConstraintString(DataTypes.IsDbTypeUnicodeString(dbDataType), cs)
        End If
        col = New UsaStateColumn(number, _
          internalName, name, tableDef, _
          CType(maxLength, Int32), constraints, StringColumn.ParseStringColumnOperators(functions), labelText)

      Case BaseColumn.ColumnTypes.Country
        ' When no constraints are given, the allowed values default to the country list, encoded
        ' according to dbDataType.
        If Len(constraints) < 1 Then
          Dim cons As String() = New Countries().GetCountryList()
          constraints = StringColumn.CreateConstraintString(DataTypes.IsDbTypeUnicodeString(dbDataType), cons)
        End If
        col = New CountryColumn(number, _
          internalName, name, tableDef, _
          CType(maxLength, Int32), constraints, StringColumn.ParseStringColumnOperators(functions), labelText)

      Case BaseColumn.ColumnTypes.USA_Phone_Number
        col = New UsaPhoneNumberColumn(number, _
          internalName, name, tableDef, _
          CType(maxLength, Int32), constraints, StringColumn.ParseStringColumnOperators(functions), labelText)

      Case BaseColumn.ColumnTypes.Boolean
        If Len(constraints) < 1 Then
          Dim cs As String() = {"True", "False"}
          constraints = StringColumn.CreateConstraintString(DataTypes.IsDbTypeUnicodeString(dbDataType), cs)
        End If
        ' Boolean columns always get length 10, whatever maxLength was passed. The "True"/"False"
        ' constraint above is built only when none was supplied.
        maxLength = "10"
        col = New BooleanColumn(number, _
          internalName, name, tableDef, _
          CType(maxLength, Int32), constraints, StringColumn.ParseStringColumnOperators(functions), labelText)

      Case BaseColumn.ColumnTypes.Unique_Identifier
        col = New UniqueIdentifierColumn(number, internalName, name, tableDef, labelText)

      Case BaseColumn.ColumnTypes.Very_Large_String
        col = New ClobColumn(number, internalName, name, tableDef, labelText)

      Case BaseColumn.ColumnTypes.Binary
        col = New BinaryColumn(number, internalName, name, tableDef, labelText)

      Case BaseColumn.ColumnTypes.Image
        col = New ImageColumn(number, internalName, name, tableDef, labelText)

      ' Star ends here with ArgumentOutOfRangeException, as does any value without a case above,
      ' such as a number Enum.Parse accepted in ToColumnType.
      Case Else
        Throw New ArgumentOutOfRangeException("columnType", columnType, Nothing)
    End Select
    ' DbDataType is assigned here, after construction. None of the constructor calls above receive
    ' dbDataType; it reaches them only through the constraint strings built for USA_State, Country
    ' and Boolean.
    col.IsIdentity = isIdentity
    col.DbDataType = dbDataType

    col.DefaultValue = columnDefault
    col.DatabaseDefaultValue = columnDbDefault
    col.IsApplyDefaultValue = applyDefaultValue
    col.IsApplyDisplayAs = applyDFKA

    col.InitializeWhenInsertingRecordFormula = colInitializeWhenInsertingRecordFormula
    col.InitializeWhenUpdatingRecordFormula = colInitializeWhenUpdatingRecordFormula
    col.InitializeWhenReadingRecordFormula = colInitializeWhenReadingRecordFormula
    col.ValidateWhenInsertingRecordFormula = colValidateWhenInsertingRecordFormula
    col.ValidateWhenUpdatingRecordFormula = colValidateWhenUpdatingRecordFormula

    col.IsApplyInitializeWhenInsertingRecordFormula = applyInitializeWhenInsertingRecordFormula
    col.IsApplyInitializeWhenUpdatingRecordFormula = applyInitializeWhenUpdatingRecordFormula
    col.IsApplyValidateWhenInsertingRecordFormula = applyValidateWhenInsertingRecordFormula
    col.IsApplyValidateWhenUpdatingRecordFormula = applyValidateWhenUpdatingRecordFormula
    col.IsApplyInitializeWhenReadingRecodFormula = applyInitializeWhenReadingRecordFormula
    col.IsApplyLabeltext = applyLabelText

    ' Each format assignment swallows the validator's ArgumentOutOfRangeException, and any other
    ' exception. A format the subclass rejects is dropped, and the column keeps its constructor
    ' default instead of failing the whole creation.
    If (Len(columnFormat) > 0) Then
      Try
        col.DisplayFormat = columnFormat
      Catch ex As Exception
        ' Don't fail on invalid formats.
      End Try
    End If
    If Len(displayFormat) > 0 Then
      Try
        col.ToDisplayStringFormat = displayFormat
      Catch ex As Exception
        ' Don't fail on invalid formats.
      End Try
    End If

    If (Len(columnDbFormat) > 0) Then
      Try
        col.DbFormat = columnDbFormat
      Catch ex As Exception
        ' Don't fail on invalid formats.
      End Try
    End If

    col.IsRequired = isRequired
    col.IsIndexed = isIndexed
    col.IsUnique = isUnique

    col.IsValuesReadOnly = isValuesReadOnly
    col.IsValuesComputed = isComputed
    ' The flag is stored as given, but the IsDbValuesCaseSensitive getter reports it only for
    ' string system types.
    col.IsDbValuesCaseSensitive = isCaseSensitive

    col.Collation = collation
    col.IsFullTextSearchable = isFullTextSearchable

    ' Freezing has to be the last step, because every guarded setter above throws
    ' InvalidOperationException once IsReadOnly is True.
    col.SetReadOnly(isReadOnly)

    Return (col)
  End Function

  Public Overridable Function SQLIdentifierToSQLNVarchar(ByVal aliasInfo As IdentifierAliasInfo, ByVal generationArgs As SqlGenerationArgs) As String
    Dim result As String = ""
    If generationArgs IsNot Nothing Then
      result = Me.ToSQLIdentifier(aliasInfo, generationArgs)
      ' Casts the identifier expression to a long varchar type. Without generationArgs, this and
      ' ToSQLIdentifier both return "" instead of throwing.
      result = generationArgs.Encoder.ExplicitlyCastExpression(result, System.Data.OleDb.OleDbType.LongVarChar, generationArgs.Adapter)
    End If
    Return (result)
  End Function

  Public Overridable Function ToSQLIdentifier(ByVal aliasInfo As IdentifierAliasInfo, ByVal generationArgs As SqlGenerationArgs) As String
    Dim result As String = ""
    If generationArgs IsNot Nothing Then
      Dim aIRDA As IRelationalDataAdapter = generationArgs.Adapter
      Dim encoder As IAdapterSqlFragmentEncoder = generationArgs.Encoder
      result = encoder.Encode(Me, aliasInfo, SqlBuilderColumnOperation.OperationType.None, aIRDA)
    End If
    Return (result)
  End Function

  Public Shared Function IsColumnValuesExportable(ByVal columnType As BaseColumn.ColumnTypes, ByVal databaseType As String, ByVal adapterType As AdapterMetaData.SQLAdapterType) As Boolean
    ' Very large string, password, binary and image columns are never exportable, whatever the
    ' database type; all other types defer to DataTypes.
    Select Case columnType
      Case BaseColumn.ColumnTypes.Very_Large_String, _
          BaseColumn.ColumnTypes.Password, _
          BaseColumn.ColumnTypes.Binary, _
          BaseColumn.ColumnTypes.Image
        Return (False)

      Case Else
        If Not (DataTypes.IsValuesExportable(databaseType, adapterType)) Then
          Return (False)
        End If

        Return (True)
    End Select
  End Function

#End Region

End Class 'BaseColumn

#End Region
End Namespace 'BaseClasses.Data
