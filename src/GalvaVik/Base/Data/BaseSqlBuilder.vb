' Two filter types turn column comparisons into SQL fragments and round-trip through XML, and an
' abstract base for SQL builder parts renders join lists and picks the right XML reader. Both
' filters' ToSql first returns an empty FilterExpression when the filter is disabled, then asks
' Resolve for the form to render. A value filter on an expandable foreign key resolves into an OR
' compound, and that compound's SQL is emitted in place of the filter's own comparison. The
' compound holds a left outer join to the parent table plus value filters on the parent's
' displayable key columns. Property setters raise FilterChanged only when the value actually
' differs, except the one for ExpandForeignKey. Each SerializeToXml writes the tags its
' DeSerializeFromXml reads back.
Option Strict On
Option Explicit On 

Imports System.Xml

Imports System.Text

Imports GalvaVik.Base.Utils

Namespace GalvaVik.Base.Data
  ' <summary> 
  ' The ColumnValueFilter provides filtering of a table based on specific values for columns within the table. The 
  ' table row data is filtered on results where the column value matches the value provided. That is:
  '
  ' return all rows where: ([TableColumnValue] [Operator] [Value]) = true
  '	
  ' </summary> 
  <Serializable()> _
    Public Class ColumnValueFilter
    Inherits BaseFilter

#Region " ColumnValueFilter class IML constants"
    ''' <summary>
    ''' Element name under which SerializeToXml writes ExpandForeignKey as True or False;
    ''' DeSerializeFromXml passes that text to CBool, so the element must be present and hold a
    ''' Boolean-convertible value.
    ''' </summary>
    Public Const IML_TAG_EXPAND_FOREIGN_KEY As String = "ExpFK"
#End Region

#Region " Class Variables "
    ''' <summary>
    ''' Column being compared; ToSql, Resolve and IsFilterForTable all dereference it, so a filter
    ''' built with the parameterless constructor needs Column set before use.
    ''' </summary>
    Private _Column As BaseColumn
    ''' <summary>
    ''' Optional table and column aliases; Nothing means no alias, and SerializeToXml then writes
    ''' empty strings. The instance can be shared with other filters, see SetTableAlias.
    ''' </summary>
    Private _AliasInfo As IdentifierAliasInfo
    ''' <summary>
    ''' Raw comparison value as text; ToSql tries to parse it through Column.ParseValue and falls
    ''' back to this text when that fails.
    ''' </summary>
    Private _ColumnValue As String
    Private _ComparisonOperator As ComparisonOperator = ComparisonOperator.Equals
    Private _IsCaseSensitive As Boolean = False

    ' when true, replace the Foreign Key column with primary key columns of parent table that are displayable.
    Private _ExpandForeignKey As Boolean = False
#End Region

#Region " Public Properties "
    Public Property Column() As BaseColumn
      Get
        Return _Column
      End Get
      Set(ByVal Value As BaseColumn)
        ' Only types deriving from ClobColumn are rejected; IsSubclassOf is False for ClobColumn
        ' itself, so an instance of exactly that type passes, and Nothing is allowed.
        If Not IsNothing(Value) Then
          If Value.GetType.IsSubclassOf(GetType(ClobColumn)) Then
            Throw New ArgumentOutOfRangeException("value", Value, Nothing)
          End If
        End If
        ' FilterChanged fires when the current column is Nothing, even if Nothing is assigned
        ' again, and otherwise only when Equals reports a difference.
        If IsNothing(_Column) OrElse Not _Column.Equals(Value) Then
          _Column = Value
          RaiseFilterChanged()
        End If
      End Set
    End Property

    Public Property AliasInfo() As IdentifierAliasInfo
      Get
        Return _AliasInfo
      End Get
      Set(ByVal Value As IdentifierAliasInfo)
        ' Nothing to Nothing is a no-op; any change to or from Nothing counts as a change, and two
        ' non-null instances are compared with Equals.
        If IsNothing(_AliasInfo) AndAlso IsNothing(Value) Then
          Return
        End If
        If _AliasInfo Is Nothing OrElse Value Is Nothing OrElse _
            Not _AliasInfo.Equals(Value) Then
          _AliasInfo = Value
          RaiseFilterChanged()
        End If
      End Set
    End Property

    Public Property ColumnValue() As String
      Get
        Return _ColumnValue
      End Get
      Set(ByVal Value As String)
        ' Shared String.Equals treats Nothing and a non-null string as different, so clearing the
        ' value raises FilterChanged while Nothing to Nothing does not.
        If Not String.Equals(_ColumnValue, Value) Then
          _ColumnValue = Value
          RaiseFilterChanged()
        End If
      End Set
    End Property

    Public Property [Operator]() As ComparisonOperator
      Get
        Return _ComparisonOperator
      End Get
      Set(ByVal Value As ComparisonOperator)
        If _ComparisonOperator <> Value Then
          _ComparisonOperator = Value
          RaiseFilterChanged()
        End If
      End Set
    End Property

    Public Property IsCaseSensitive() As Boolean
      Get
        Return _IsCaseSensitive
      End Get
      Set(ByVal Value As Boolean)
        If _IsCaseSensitive <> Value Then
          _IsCaseSensitive = Value
          RaiseFilterChanged()
        End If
      End Set
    End Property

    Public Property ExpandForeignKey() As Boolean
      Get
        Return _ExpandForeignKey
      End Get
      Set(ByVal Value As Boolean)
        ' This setter assigns unconditionally and raises no FilterChanged, so listeners are not
        ' notified when only this flag changes.
        _ExpandForeignKey = Value
      End Set
    End Property
#End Region

#Region " Constructors "

    Public Sub New()
    End Sub

    Public Sub New(ByVal col As BaseColumn, ByVal val As String, ByVal op As ComparisonOperator, ByVal bExpandForeignKeyCol As Boolean)
      ' The explicitly typed Nothing makes the call bind to the IdentifierAliasInfo overload; an
      ' untyped Nothing would match the String overload equally well and be ambiguous.
      Me.New(col, val, op, bExpandForeignKeyCol, CType(Nothing, IdentifierAliasInfo))
    End Sub

    <Obsolete("This constructor will be removed from future versions. Use an overloaded version instead.", False)> _
    Public Sub New(ByVal col As BaseColumn, ByVal val As String, ByVal op As ComparisonOperator, ByVal bExpandForeignKeyCol As Boolean, ByVal columnTableAlias As String)
      ' Builds without an alias first, then wraps a non-null table alias in an IdentifierAliasInfo
      ' with no column alias; a Nothing alias leaves AliasInfo as Nothing.
      Me.New(col, val, op, bExpandForeignKeyCol, CType(Nothing, IdentifierAliasInfo))

      If Not IsNothing(columnTableAlias) Then
        AliasInfo = New IdentifierAliasInfo(columnTableAlias, Nothing)
      End If
    End Sub

    Public Sub New(ByVal col As BaseColumn, ByVal val As String, ByVal op As ComparisonOperator, ByVal bExpandForeignKeyCol As Boolean, ByVal aliasInfo As IdentifierAliasInfo)
      ' Assigns through the properties, so the Clob check on Column applies and FilterChanged may
      ' be raised during construction.
      Me.New()
      Me.Column = col
      Me.ColumnValue = val
      Me.Operator = op
      Me.ExpandForeignKey = bExpandForeignKeyCol
      Me.AliasInfo = aliasInfo
    End Sub

    Public Sub New(ByVal col As BaseColumn, ByVal val As String)
      ' Defaults to the Equals operator and no foreign key expansion.
      Me.New(col, val, ComparisonOperator.Equals, False)
    End Sub

    Public Sub New(ByVal col As BaseColumn, ByVal val As String, ByVal bExpandForeignKeyCol As Boolean)
      Me.New(col, val, ComparisonOperator.Equals, bExpandForeignKeyCol)
    End Sub

#End Region

#Region " Base class methods that need to be overridden "
    ''' <summary>
    ''' Whenever IsResolved is False the filter hands rendering to what Resolve returns, so a
    ''' foreign-key expansion is rendered as its compound form and this column is not compared
    ''' directly.
    ''' </summary>
    Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
      If Not Enabled Then
        Dim tempExpr As New FilterExpression()
        Return tempExpr
      End If
      Dim resolvedFilter As BaseFilter = Me.Resolve
      If Not Object.ReferenceEquals(Me, resolvedFilter) Then
        Return resolvedFilter.ToSql(generationArgs, joinList)
      End If

      ' The typed ColumnValue path is tried first; a Nothing result, a value rejected by
      ' IsValidValue, or any exception from parsing or validating sends the raw text to the other
      ' ToSqlClause overload with the extra True flag instead.
      Dim convertedValue As ColumnValue
      Dim columnValueIsConvertible As Boolean = True
      Try
        convertedValue = CType(Column.ParseValue(Me.ColumnValue), ColumnValue)
        If IsNothing(convertedValue) OrElse Not Column.IsValidValue(convertedValue) Then
          columnValueIsConvertible = False
        Else
          columnValueIsConvertible = True
        End If
      Catch ex As Exception
        columnValueIsConvertible = False
      End Try

      ' convertedValue is only read on this branch, where the Try has assigned it.
      If columnValueIsConvertible Then
        Return ToSqlClause(Me.Column, Me.AliasInfo, Me.Operator, _
            Me.IsCaseSensitive, convertedValue, generationArgs)
      Else
        Return ToSqlClause(Me.Column, Me.AliasInfo, Me.Operator, _
            Me.IsCaseSensitive, Me.ColumnValue, True, generationArgs)
      End If
    End Function

    ''' <summary>
    ''' Expands a foreign-key filter into an OR compound: a left outer join from this column to the
    ''' parent key column under a fresh table alias, plus one value filter per displayable parent
    ''' primary key column with the same value and operator. With display columns Name and Code the
    ''' compound holds the join, Name op value and Code op value.
    ''' </summary>
    Protected Friend Overrides Function Resolve() As BaseFilter
      If IsResolved() Then
        Return Me
      End If

      Dim resolvedFilter As New CompoundFilter(CompoundFilter.CompoundingOperators.Or_Operator)
      Dim primaryKeyDisplayColumns As BaseColumn()
      ' Reached only when IsResolved returned False, which means the table definition reported
      ' this column as an expandable non-composite foreign key; with a single key column,
      ' Columns(0) is the one whose parent column is needed.
      Dim expandableForeignKey As ForeignKey = Column.TableDefinition.GetExpandableNonCompositeForeignKey(Column)
      Dim parentKeyColumn As BaseColumn = expandableForeignKey.GetParentColumn(CType(expandableForeignKey.Columns(0), BaseColumn))
      primaryKeyDisplayColumns = expandableForeignKey.GetPrimaryKeyDisplayColumns()

      ' Possibly replace the column alias info of 
      Dim replacementTableAlias As String = TableAccess.GetUniqueTableAlias(Column)
      ' One alias instance is shared by the join filter and every child value filter, so they all
      ' name the same joined table; an in-place change to its table alias reaches all of them.
      Dim replacementAliasInfo As IdentifierAliasInfo = New IdentifierAliasInfo()
      replacementAliasInfo.CurrentTableAlias = replacementTableAlias

      ' The first side has no alias and the parent side uses the new alias, so
      ' ColumnJoinFilter.IsJoin sees a join whenever GetUniqueTableAlias returns a non-blank name;
      ' the join comparison is case-sensitive.
      Dim joinFilter As New ColumnJoinFilter(Column, Nothing, parentKeyColumn, replacementAliasInfo, ComparisonOperator.Equals, True)
      ' makes it a left outer join
      joinFilter.JoinMode = JoinType.LeftOuter
      resolvedFilter.AddFilter(joinFilter)

      ' Add filters on the primary key columns.
      Dim primaryKeyDisplayColumn As BaseColumn
      For Each primaryKeyDisplayColumn In primaryKeyDisplayColumns
        ' Children pass False for expansion, so their IsResolved is True and rendering them does
        ' not resolve again.
        Dim filter As New ColumnValueFilter(primaryKeyDisplayColumn, Me.ColumnValue, Me.Operator, False, replacementAliasInfo)
        resolvedFilter.AddFilter(filter)
      Next
      Return resolvedFilter
    End Function

    ''' <summary>
    ''' Resolved unless expansion is requested and the column really is an expandable non-composite
    ''' foreign key; with ExpandForeignKey False the table definition is not consulted.
    ''' </summary>
    Protected Friend Overrides Function IsResolved() As Boolean
      Dim retVal As Boolean = True
      If ExpandForeignKey Then
        If (Me.Column.TableDefinition.IsExpandableNonCompositeForeignKey(Me.Column)) Then
          retVal = False
        End If
      End If
      Return retVal
    End Function

    ''' <summary>
    ''' Compares the column's table name with the given one after InvariantUCase on both, so Orders
    ''' and ORDERS match; a Nothing table throws ArgumentNullException.
    ''' </summary>
    Protected Friend Overrides Function IsFilterForTable(ByVal table As TableDefinition) As Boolean
      If table Is Nothing Then
        Throw New ArgumentNullException("table")
      Else
        If StringUtils.InvariantUCase(Column.TableDefinition.Name).Equals(StringUtils.InvariantUCase(table.Name)) Then
          Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' Reads the element SerializeToXml writes. The enabled attribute and the ExpFK element go
    ''' through CBool, so each must hold a convertible value such as True; the operator name is
    ''' parsed case-sensitively by Enum.Parse and must match a ComparisonOperator member exactly.
    ''' </summary>
    Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As ColumnValueFilter
      Dim myElement As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
      Dim col As BaseColumn = XmlDataObjectDefinition.DeserializeColumnFromXmlElement(myElement.Item("Col"))

      Dim columnAlias As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_COLUMN_ALIAS)
      Dim columnTableAlias As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_COLUMN_TABLE_ALIAS)
      Dim colValue As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, "ColVal")
      Dim isEnabled As Boolean = CBool(myElement.GetAttribute("enabled"))

      ' begin added code to deserialize expand foreign key
      Dim bExpandForeignKeyCol As Boolean = CBool(XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_EXPAND_FOREIGN_KEY))
      ' end added code

      Dim comparisonOp As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_OPERATOR)

      ' Read in IsCaseSensitive if it exists (added since 211)
      Dim caseSensitiveText As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_CASE_SENSITIVE)

      ' The constructor supplies the Equals operator and no expansion; the flag, enabled state and
      ' operator are then written straight to the fields, bypassing their setters.
      Dim filter As New ColumnValueFilter(col, colValue)
      ' An IdentifierAliasInfo is always attached, so a filter serialized with AliasInfo Nothing
      ' comes back with a non-null AliasInfo.
      Dim idAliasInfo As New IdentifierAliasInfo
      idAliasInfo.CurrentColumnAlias = columnAlias
      idAliasInfo.CurrentTableAlias = columnTableAlias
      filter.AliasInfo = idAliasInfo
      filter._ExpandForeignKey = bExpandForeignKeyCol ' end added code
      filter._Enabled = isEnabled
      filter._ComparisonOperator = CType(System.Enum.Parse(GetType(ComparisonOperator), comparisonOp, False), ComparisonOperator)

      ' Read in IsCaseSensitive if it exists (added since 211)
      If Not caseSensitiveText Is Nothing AndAlso caseSensitiveText.Trim <> "" Then
        ' Missing or blank text keeps the default False; any other text must be accepted by
        ' Boolean.Parse or a FormatException is thrown.
        filter.IsCaseSensitive = Boolean.Parse(caseSensitiveText)
      End If

      Return filter
    End Function

    ''' <summary>
    ''' Writes the filter type and enabled state as attributes and seven child elements under the
    ''' tags DeSerializeFromXml reads; Booleans are written as True or False, which CBool and
    ''' Boolean.Parse read back.
    ''' </summary>
    Public Overrides Function SerializeToXml(ByVal name As String) As System.Xml.XmlElement
      Dim retNode As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
      retNode.SetAttribute(IML_ATTRIBUTE_FILTER_TYPE, _
          FILTER_TYPE_COLUMN_VALUE)
      retNode.SetAttribute("enabled", _
          CStr(_Enabled))

      ' Without AliasInfo both alias elements are still written, as empty strings.
      Dim columnAlias As String = ""
      Dim columnTableAlias As String = ""
      If Not AliasInfo Is Nothing Then
        columnAlias = AliasInfo.CurrentColumnAlias
        columnTableAlias = AliasInfo.CurrentTableAlias
      End If
      Dim columnNode As System.Xml.XmlElement = XmlDataObjectDefinition.SerializeColumnToXmlElement(_Column)
      Dim columnAliasNode As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COLUMN_ALIAS, columnAlias)
      Dim columnTableAliasNode As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COLUMN_TABLE_ALIAS, columnTableAlias)
      Dim columnValueNode As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode("ColVal", _ColumnValue)
      Dim expandForeignKeyNode As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_EXPAND_FOREIGN_KEY, CStr(_ExpandForeignKey))
      Dim comparisonOpNode As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_OPERATOR, _ComparisonOperator.ToString)

      Dim isCaseSensitiveNode As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_CASE_SENSITIVE, _IsCaseSensitive.ToString)

      retNode.AppendChild(columnNode)
      retNode.AppendChild(columnAliasNode)
      retNode.AppendChild(columnTableAliasNode)
      retNode.AppendChild(columnValueNode)
      retNode.AppendChild(expandForeignKeyNode)
      retNode.AppendChild(comparisonOpNode)
      retNode.AppendChild(isCaseSensitiveNode)
      Return retNode
    End Function

    ''' <summary>
    ''' An existing AliasInfo is changed in place, bypassing the AliasInfo setter, so no
    ''' FilterChanged is raised and every filter sharing the instance, such as the children built by
    ''' Resolve, sees the new alias; only when AliasInfo is Nothing is a new instance assigned
    ''' through the setter.
    ''' </summary>
    Protected Friend Overrides Sub SetTableAlias(ByVal tableALias As String)
      If Not AliasInfo Is Nothing Then
        AliasInfo.CurrentTableAlias = tableALias
      Else
        AliasInfo = New IdentifierAliasInfo
        AliasInfo.CurrentTableAlias = tableALias
      End If
    End Sub

#End Region

  End Class

  ' <summary>
  ' ColumnJoinFilter compares the value of to table to table columns. For example:
  ' if the App Instance Table's AppProgramID = the related Development Task Table.Development TaskID
  ' than return those records.
  ' </summary>
  <Serializable()> _
  Public Class ColumnJoinFilter
    Inherits BaseFilter

#Region "ColumnJoinFilter class IML constants"
    ''' <summary>
    ''' Tags for the second column's alias, its table alias and the join mode; the first column uses
    ''' IML_TAG_COLUMN_ALIAS and IML_TAG_COLUMN_TABLE_ALIAS.
    ''' </summary>
    Public Const IML_TAG_COLUMN_ALIAS_2 As String = "Ca2"
    Public Const IML_TAG_COLUMN_TABLE_ALIAS_2 As String = "Cta2"
    Public Const IML_TAG_JOIN_MODE As String = "JM"
#End Region

#Region "Class data"
    Private _Column As BaseColumn
    Private _AliasInfo As IdentifierAliasInfo
    Private _Column2 As BaseColumn
    Private _AliasInfo2 As IdentifierAliasInfo
    Private _ComparisonOperator As ComparisonOperator = ComparisonOperator.Equals
    ''' <summary>
    ''' Default Inner; ToSql replaces it with JoinType.None whenever IsJoin finds both sides under
    ''' the same table alias.
    ''' </summary>
    Private _JoinMode As JoinType = JoinType.Inner
    Private _IsCaseSensitive As Boolean = False
#End Region

#Region "Public Properties"
    Public Property Column() As BaseColumn
      Get
        Return _Column
      End Get
      Set(ByVal Value As BaseColumn)
        If Not IsNothing(Value) Then
          ' Same rule as the first column: strict ClobColumn subclasses are rejected, Nothing is
          ' allowed.
          If Value.GetType.IsSubclassOf(GetType(ClobColumn)) Then
            Throw New ArgumentOutOfRangeException("value", Value, Nothing)
          End If
        End If
        If IsNothing(_Column) OrElse Not _Column.Equals(Value) Then
          _Column = Value
          RaiseFilterChanged()
        End If
      End Set
    End Property

    Public Property AliasInfo() As IdentifierAliasInfo
      Get
        Return _AliasInfo
      End Get
      Set(ByVal Value As IdentifierAliasInfo)
        If IsNothing(_AliasInfo) AndAlso IsNothing(Value) Then
          Return
        End If
        If _AliasInfo Is Nothing OrElse Value Is Nothing OrElse _
           Not _AliasInfo.Equals(Value) Then
          _AliasInfo = Value
          RaiseFilterChanged()
        End If
      End Set
    End Property

    Public Property Column2() As BaseColumn
      Get
        Return _Column2
      End Get
      Set(ByVal Value As BaseColumn)
        If Not IsNothing(Value) Then
          If Value.GetType.IsSubclassOf(GetType(ClobColumn)) Then
            Throw New ArgumentOutOfRangeException("value", Value, Nothing)
          End If
        End If
        If IsNothing(_Column2) OrElse Not _Column2.Equals(Value) Then
          _Column2 = Value
          RaiseFilterChanged()
        End If
      End Set
    End Property

    Public Property AliasInfo2() As IdentifierAliasInfo
      Get
        Return _AliasInfo2
      End Get
      Set(ByVal Value As IdentifierAliasInfo)
        If IsNothing(_AliasInfo2) AndAlso IsNothing(Value) Then
          Return
        End If
        If _AliasInfo2 Is Nothing OrElse Value Is Nothing OrElse _
            Not _AliasInfo2.Equals(Value) Then
          _AliasInfo2 = Value
          RaiseFilterChanged()
        End If
      End Set
    End Property

    Public Property [Operator]() As ComparisonOperator
      Get
        Return _ComparisonOperator
      End Get
      Set(ByVal Value As ComparisonOperator)
        If _ComparisonOperator <> Value Then
          _ComparisonOperator = Value
          RaiseFilterChanged()
        End If
      End Set
    End Property

    Public Property JoinMode() As JoinType
      Get
        Return _JoinMode
      End Get
      Set(ByVal Value As JoinType)
        If _JoinMode <> Value Then
          _JoinMode = Value
          RaiseFilterChanged()
        End If
      End Set
    End Property

    Public Property IsCaseSensitive() As Boolean
      Get
        Return _IsCaseSensitive
      End Get
      Set(ByVal Value As Boolean)
        If _IsCaseSensitive <> Value Then
          _IsCaseSensitive = Value
          RaiseFilterChanged()
        End If
      End Set
    End Property

#End Region

#Region " Constructors "

    Public Sub New()
    End Sub

    <Obsolete("This constructor will be removed from future versions. Use an overloaded version instead.", False)> _
    Public Sub New(ByVal column As BaseColumn, ByVal columnTableAlias As String, ByVal column2 As BaseColumn, ByVal column2TableAlias As String, ByVal op As ComparisonOperator, ByVal bIsCaseSensitive As Boolean)
      ' Each table alias, even Nothing, is wrapped in a new IdentifierAliasInfo with no column
      ' alias, so both AliasInfo properties end up non-null.
      Me.New(column, New IdentifierAliasInfo(columnTableAlias, Nothing), _
          column2, New IdentifierAliasInfo(column2TableAlias, Nothing), op, bIsCaseSensitive)
    End Sub

    Public Sub New(ByVal column As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo, ByVal column2 As BaseColumn, ByVal aliasInfo2 As IdentifierAliasInfo, ByVal op As ComparisonOperator, ByVal bIsCaseSensitive As Boolean)
      ' Property assignments apply the Clob check to both columns; either alias may be Nothing,
      ' which IsJoin treats like a blank alias.
      Me.New()
      ' set properties
      Me.Column = column
      Me.AliasInfo = aliasInfo
      Me.Column2 = column2
      Me.AliasInfo2 = aliasInfo2
      Me.Operator = op
      Me.IsCaseSensitive = bIsCaseSensitive
    End Sub

#End Region

#Region "Base class methods that need to be overridden"
    ''' <summary>
    ''' Renders through the base ToSqlClause with the join list, passing JoinType.None instead of
    ''' the configured JoinMode when IsJoin is False.
    ''' </summary>
    Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
      If Not Enabled Then
        Dim tempExpr As New FilterExpression()
        Return tempExpr
      End If
      Dim resolvedFilter As ColumnJoinFilter = CType(Me.Resolve, ColumnJoinFilter)
      If Not Object.ReferenceEquals(Me, resolvedFilter) Then
        Return resolvedFilter.ToSql(generationArgs, joinList)
      End If

      Dim jmd As JoinType = resolvedFilter.JoinMode
      If Not IsJoin() Then
        jmd = JoinType.None
      End If

      Return resolvedFilter.ToSqlClause(resolvedFilter.Column, resolvedFilter.AliasInfo, resolvedFilter.Operator, resolvedFilter.IsCaseSensitive, resolvedFilter.Column2, resolvedFilter.AliasInfo2, jmd, generationArgs, joinList)
    End Function
    ''' <summary>
    ''' Nothing or whitespace-only table aliases count as empty, while non-blank aliases are
    ''' compared untrimmed, ordinally and case-sensitively. For example t1 against empty is a join,
    ''' empty against empty is not, and T1 against t1 is a join.
    ''' </summary>
    Protected Function IsJoin() As Boolean
      Dim tbAliasName1 As String = ""
      Dim tbAliasName2 As String = ""
      If Not AliasInfo Is Nothing AndAlso Not AliasInfo.CurrentTableAlias Is Nothing AndAlso AliasInfo.CurrentTableAlias.Trim <> "" Then
        tbAliasName1 = AliasInfo.CurrentTableAlias
      End If

      If Not AliasInfo2 Is Nothing AndAlso Not AliasInfo2.CurrentTableAlias Is Nothing AndAlso AliasInfo2.CurrentTableAlias.Trim <> "" Then
        tbAliasName2 = AliasInfo2.CurrentTableAlias
      End If

      Return Not String.Equals(tbAliasName1, tbAliasName2)
    End Function

    Protected Friend Overrides Function Resolve() As BaseFilter
      ' A join filter needs no expansion, so it is its own resolution.
      Return Me
    End Function

    Protected Friend Overrides Function IsResolved() As Boolean
      Return True
    End Function

    ''' <summary>
    ''' True only when both columns belong to the given table by case-insensitive name, that is, for
    ''' a comparison within one table; a Nothing table throws.
    ''' </summary>
    Protected Friend Overrides Function IsFilterForTable(ByVal table As TableDefinition) As Boolean
      If table Is Nothing Then
        Throw New ArgumentNullException("table")
      Else
        If StringUtils.InvariantUCase(Column.TableDefinition.Name).Equals(StringUtils.InvariantUCase(table.Name)) AndAlso StringUtils.InvariantUCase(Column2.TableDefinition.Name).Equals(StringUtils.InvariantUCase(table.Name)) Then
          Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' Expects the Cols element to hold at least two columns, in the order SerializeToXml writes
    ''' Column and Column2. The enabled attribute goes through CBool and the operator through
    ''' case-sensitive Enum.Parse, so both must be valid; the case-sensitivity and join mode
    ''' elements are optional.
    ''' </summary>
    Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As ColumnJoinFilter
      Dim myElement As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)

      Dim columns As BaseColumn() = XmlDataObjectDefinition.DeserializeColumnsFromXmlElement(myElement.Item("Cols"))
      Dim col As BaseColumn = columns(0)
      Dim col2 As BaseColumn = columns(1)

      Dim columnAlias As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_COLUMN_ALIAS)
      Dim columnAlias2 As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_COLUMN_ALIAS_2)
      Dim columnTableAlias As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_COLUMN_TABLE_ALIAS)
      Dim columnTableAlias2 As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_COLUMN_TABLE_ALIAS_2)
      Dim isEnabled As Boolean = CBool(myElement.GetAttribute("enabled"))
      Dim comparisonOp As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_OPERATOR)
      Dim joinModeText As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_JOIN_MODE)

      ' Read in IsCaseSensitive if it exists (added since 211)
      Dim caseSensitiveText As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_CASE_SENSITIVE)

      Dim idAliasInfo As New IdentifierAliasInfo
      idAliasInfo.CurrentColumnAlias = columnAlias
      idAliasInfo.CurrentTableAlias = columnTableAlias
      Dim idAliasInfo2 As New IdentifierAliasInfo
      idAliasInfo2.CurrentColumnAlias = columnAlias2
      idAliasInfo2.CurrentTableAlias = columnTableAlias2

      ' XML without the case-sensitive element, or with it empty, keeps the default False.
      Dim bIsCaseSensitive As Boolean = False
      ' Missing or blank text keeps False; other text must parse with Boolean.Parse.
      If Not caseSensitiveText Is Nothing AndAlso caseSensitiveText.Trim <> "" Then
        bIsCaseSensitive = Boolean.Parse(caseSensitiveText)
      End If
      Dim filter As New ColumnJoinFilter(col, idAliasInfo, col2, idAliasInfo2, CType(System.Enum.Parse(GetType(ComparisonOperator), comparisonOp, False), ComparisonOperator), bIsCaseSensitive)
      filter._Enabled = isEnabled
      ' A missing join mode, or one Enum.Parse rejects, leaves the default Inner because the
      ' exception is swallowed.
      Try
        If Len(joinModeText) > 0 Then
          filter.JoinMode = CType(System.Enum.Parse(GetType(JoinType), joinModeText, False), JoinType)
        End If
      Catch e As Exception
      End Try
      Return filter
    End Function

    Public Overrides Function SerializeToXml(ByVal name As String) As System.Xml.XmlElement
      Dim retNode As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
      retNode.SetAttribute(IML_ATTRIBUTE_FILTER_TYPE, _
          FILTER_TYPE_COLUMN_JOIN)
      retNode.SetAttribute("enabled", _
          CStr(_Enabled))

      ' Two-slot array whose order decides which column is read back as Column and which as
      ' Column2.
      Dim colList(1) As BaseColumn
      colList(0) = _Column
      colList(1) = _Column2
      Dim colsNode As System.Xml.XmlElement = XmlDataObjectDefinition.SerializeColumnsToXmlElement(colList)

      Dim columnAlias As String = ""
      Dim columnTableAlias As String = ""
      If Not AliasInfo Is Nothing Then
        columnAlias = AliasInfo.CurrentColumnAlias
        columnTableAlias = AliasInfo.CurrentTableAlias
      End If
      Dim columnAlias2 As String = ""
      Dim columnTableAlias2 As String = ""
      If Not AliasInfo2 Is Nothing Then
        columnAlias2 = AliasInfo2.CurrentColumnAlias
        columnTableAlias2 = AliasInfo2.CurrentTableAlias
      End If
      Dim columnAliasNode As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COLUMN_ALIAS, columnAlias)
      Dim columnAliasNode2 As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COLUMN_ALIAS_2, columnAlias2)
      Dim columnTableAliasNode As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COLUMN_TABLE_ALIAS, columnTableAlias)
      Dim columnTableAliasNode2 As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COLUMN_TABLE_ALIAS_2, columnTableAlias2)
      Dim comparisonOpNode As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_OPERATOR, _ComparisonOperator.ToString)
      Dim joinModeNode As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_JOIN_MODE, _JoinMode.ToString)

      Dim isCaseSensitiveNode As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_CASE_SENSITIVE, _IsCaseSensitive.ToString)

      retNode.AppendChild(colsNode)
      retNode.AppendChild(columnAliasNode)
      retNode.AppendChild(columnAliasNode2)
      retNode.AppendChild(columnTableAliasNode)
      retNode.AppendChild(columnTableAliasNode2)
      retNode.AppendChild(comparisonOpNode)
      retNode.AppendChild(joinModeNode)
      retNode.AppendChild(isCaseSensitiveNode)
      Return retNode
    End Function

    ''' <summary>
    ''' Gives both sides the same table alias, so IsJoin afterwards returns False and ToSql passes
    ''' JoinType.None; existing alias instances are changed in place without raising FilterChanged.
    ''' </summary>
    Protected Friend Overrides Sub SetTableAlias(ByVal tableALias As String)
      If Not AliasInfo Is Nothing Then
        AliasInfo.CurrentTableAlias = tableALias
      Else
        AliasInfo = New IdentifierAliasInfo
        AliasInfo.CurrentTableAlias = tableALias
      End If
      If Not AliasInfo2 Is Nothing Then
        AliasInfo2.CurrentTableAlias = tableALias
      Else
        AliasInfo2 = New IdentifierAliasInfo
        AliasInfo2.CurrentTableAlias = tableALias
      End If
    End Sub
#End Region

  End Class

  ''' <summary>
  ''' Base for SQL builder parts that render SQL, resolve themselves against the generation
  ''' arguments and serialize to XML; the shared helpers render join lists and choose the reader for
  ''' deserialization.
  ''' </summary>
  <Serializable()> _
  Public MustInherit Class BaseSqlBuilder

#Region " IML constants"
    ' This tag refers to the <SelctType> element
    ' in the IML
    Public Const IML_ATTRIBUTE_SELECT_TYPE As String = "SelctType"

    ' Tag names are in XML format
    Public Const SELECT_TYPE_ORDER_BY_COLUMNS As String = "OrdByCols"
    ''' <summary>
    ''' Values of the SelctType attribute that DeSerializeFromXml dispatches on.
    ''' </summary>
    Public Const SELECT_TYPE_SELECT_COLUMNS As String = "SelctCols"
#End Region

    ' For subclass to implement
    Protected Friend MustOverride Function ToSql(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByVal joinList As TableJoinList) As String

    ''' <summary>
    ''' Unlike the filters' parameterless Resolve, this one receives the generation arguments and
    ''' join list.
    ''' </summary>
    Protected Friend MustOverride Function Resolve(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByVal joinList As TableJoinList) As BaseSqlBuilder

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Visits each table alias key in the order GetTableAliasStatmentKeys returns and writes the
    ''' key as is. Its non-blank statements are each wrapped in parentheses, joined with AND, and
    ''' the whole group is wrapped again after on. Key K with a = b, a blank statement and c = d,
    ''' plus a key L with none, yields K on ((a = b) AND (c = d)) L. A Nothing or empty list yields
    ''' an empty string, and the ByRef list is not modified.
    ''' </summary>
    Protected Friend Shared Function ToJoinSql(ByRef joinList As TableJoinList) As String
      Dim sb As New System.Text.StringBuilder(100)
      If Not joinList Is Nothing AndAlso joinList.Count > 0 Then
        Dim tbAlias As String
        Dim statementList As System.Collections.ArrayList
        For Each tbAlias In joinList.GetTableAliasStatmentKeys()
          ' A single space separates consecutive keys.
          If sb.Length > 0 Then
            sb.Append(" ")
          End If
          Dim jdd As New System.Text.StringBuilder(100)
          statementList = joinList.GetJoinStatmentsList(tbAlias)
          If Not statementList Is Nothing Then
            For Each jFilter As String In statementList
              ' Empty or whitespace-only statements are skipped so they leave no empty parentheses
              ' or dangling AND.
              Dim filterLength As Integer = Len(Trim(jFilter))
              If filterLength > 0 Then
                If jdd.Length > 0 Then
                  jdd.Append(" AND ")
                End If
                jdd.Append("(")
                jdd.Append(jFilter)
                jdd.Append(")")
              End If
            Next
          End If

          sb.Append(tbAlias)
          Dim len2 As Integer = Len(Trim(jdd.ToString))
          ' A key whose statements were all blank or absent gets no on clause.
          If len2 > 0 Then
            sb.Append(" on ")
            sb.Append("(")

            sb.Append(jdd.ToString)
            sb.Append(")")
          End If
        Next
      End If
      Return sb.ToString
    End Function

    ''' <summary>
    ''' Dispatches on the SelctType attribute and hands the whole element's XML to the matching
    ''' reader; any other value, including a missing attribute, which GetAttribute returns as an
    ''' empty string, throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As BaseSqlBuilder
      Dim myElement As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
      Dim selectType As String = myElement.GetAttribute(IML_ATTRIBUTE_SELECT_TYPE)

      If selectType = SELECT_TYPE_ORDER_BY_COLUMNS Then
        Return SqlBuilderSortOrder.DeSerializeFromXml(myElement.OuterXml)

      ElseIf selectType = SELECT_TYPE_SELECT_COLUMNS Then
        Return SqlBuilderColumnSelection.DeSerializeFromXml(myElement.OuterXml)
      End If

      Throw New ArgumentOutOfRangeException("myElementStr", myElementStr, Nothing)
    End Function

    Public MustOverride Function SerializeToXml(ByVal name As String) As XmlElement

  End Class

End Namespace
