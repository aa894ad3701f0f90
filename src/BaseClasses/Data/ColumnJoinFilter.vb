' Describes a condition that links a column of one table to a column of another table, or to the
' same table under a second alias, so that SQL generation can treat the pair as a join. Each
' property setter raises FilterChanged only when the value actually changes. ToSql passes both
' columns, their alias infos, the operator and an effective join mode to the inherited
' ToSqlClause. The join mode drops to None whenever IsJoin finds the two current table aliases
' equal, which is always so after SetTableAlias. SerializeToXml and DeSerializeFromXml carry every
' setting through tagged child elements.
Imports BaseClasses.Data.SqlProvider
Imports BaseClasses.Utils.StringUtils

Namespace BaseClasses.Data
	''' <summary>
	''' Creates a Filter that supports joining two tables.
	''' </summary>
	''' <remarks>
	''' This filter is used to join 2 tables - it does not create a sql condition!
	''' </remarks>
	<Serializable()> _
	Public Class ColumnJoinFilter
		Inherits BaseFilter

#Region " Constants "
		''' <summary>
		''' XML tag names for the second column alias, the second table alias and the join mode; the
		''' tags for the first column, the operator and case sensitivity come from BaseFilter.
		''' </summary>
		Public Const IML_TAG_COLUMN_ALIAS_2 As String = "Ca2"
		Public Const IML_TAG_COLUMN_TABLE_ALIAS_2 As String = "Cta2"
		Public Const IML_TAG_JOIN_MODE As String = "JM"
#End Region

#Region " Member Variables "
		Private _Column As BaseColumn
		Private _AliasInfo As IdentifierAliasInfo
		Private _Column2 As BaseColumn
		Private _AliasInfo2 As IdentifierAliasInfo
		''' <summary>
		''' These defaults apply when a constructor or the XML leaves a setting unset: equality
		''' comparison, inner join and case-insensitive matching.
		''' </summary>
		Private _ComparisonOperator As ComparisonOperator = ComparisonOperator.EqualsTo
		Private _JoinMode As JoinType = JoinType.Inner
		Private _IsCaseSensitive As Boolean = False
#End Region

#Region " Properties "
		Public Property Column() As BaseColumn
			Get
				Return _Column
			End Get
			Set(ByVal Value As BaseColumn)
				' Types derived from ClobColumn are refused with ArgumentOutOfRangeException.
				' IsSubclassOf does not count a type as its own subclass, so this test passes
				' ClobColumn itself.
				If Not IsNothing(Value) AndAlso Value.GetType().IsSubclassOf(GetType(ClobColumn)) Then
					Throw New ArgumentOutOfRangeException("value", Value, Nothing)
				End If
				' When no column is stored yet, the assignment always happens and raises
				' FilterChanged, even for Nothing. Otherwise Equals must report a difference.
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
				' Assigns only when exactly one side is Nothing, or when both are set and Equals
				' says they differ. Two Nothing values or two equal infos leave both the field and
				' the event alone.
				If Not (IsNothing(_AliasInfo) AndAlso IsNothing(Value)) _
					AndAlso Not (Not _AliasInfo Is Nothing AndAlso Not Value Is Nothing AndAlso _AliasInfo.Equals(Value)) Then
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
				If Not IsNothing(Value) AndAlso Value.GetType().IsSubclassOf(GetType(ClobColumn)) Then
					Throw New ArgumentOutOfRangeException("value", Value, Nothing)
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
				If Not (IsNothing(_AliasInfo2) AndAlso IsNothing(Value)) _
					AndAlso Not (Not _AliasInfo2 Is Nothing AndAlso Not Value Is Nothing AndAlso _AliasInfo2.Equals(Value)) Then
					_AliasInfo2 = Value
					RaiseFilterChanged()
				End If
			End Set
		End Property
		Public Property FilterOperator() As ComparisonOperator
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
		<Obsolete("This constructor will be removed from future versions. Use an overloaded version instead.")> _
		Public Sub New(ByVal column As BaseColumn, ByVal columnTableAlias As String, ByVal column2 As BaseColumn,
						ByVal column2TableAlias As String, ByVal op As ComparisonOperator, ByVal bIsCaseSensitive As Boolean)
			' Wraps each plain table alias string in an IdentifierAliasInfo with no column alias,
			' then forwards to the alias-info overload.
			Me.New(column, New IdentifierAliasInfo(columnTableAlias, Nothing), column2, New IdentifierAliasInfo(column2TableAlias, Nothing), op, bIsCaseSensitive)
		End Sub
		Public Sub New(ByVal column As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo, ByVal column2 As BaseColumn,
						ByVal aliasInfo2 As IdentifierAliasInfo, ByVal op As ComparisonOperator, ByVal bIsCaseSensitive As Boolean)
			' Runs through the property setters, so each argument gets the ClobColumn check and
			' may raise FilterChanged during construction.
			Me.New()
			Me.Column = column
			Me.AliasInfo = aliasInfo
			Me.Column2 = column2
			Me.AliasInfo2 = aliasInfo2
			Me.FilterOperator = op
			Me.IsCaseSensitive = bIsCaseSensitive
		End Sub
		''' <summary>
		''' Takes each alias from the column's own table definition, so neither column may be
		''' Nothing. The join mode stays Inner.
		''' </summary>
		Public Sub New(ByVal column As BaseColumn, ByVal column2 As BaseColumn, ByVal op As ComparisonOperator, ByVal bIsCaseSensitive As Boolean)
			Me.New()
			Me.Column = column
			Me.AliasInfo = New IdentifierAliasInfo(column.TableDefinition.TableAliasName, Nothing)
			Me.Column2 = column2
			Me.AliasInfo2 = New IdentifierAliasInfo(column2.TableDefinition.TableAliasName, Nothing)
			Me.FilterOperator = op
			Me.IsCaseSensitive = bIsCaseSensitive
		End Sub
		''' <summary>
		''' Example: passing JoinType.LeftOuter makes ToSql hand LeftOuter to ToSqlClause as long as
		''' the two aliases differ.
		''' </summary>
		Public Sub New(ByVal column As BaseColumn, ByVal column2 As BaseColumn, ByVal op As ComparisonOperator, ByVal bIsCaseSensitive As Boolean, ByVal joinMode As JoinType)
			Me.New()
			Me.Column = column
			Me.AliasInfo = New IdentifierAliasInfo(column.TableDefinition.TableAliasName, Nothing)
			Me.Column2 = column2
			Me.AliasInfo2 = New IdentifierAliasInfo(column2.TableDefinition.TableAliasName, Nothing)
			Me.FilterOperator = op
			Me.IsCaseSensitive = bIsCaseSensitive
			If Not IsNothing(joinMode) Then
				Me.JoinMode = joinMode
			End If
		End Sub
#End Region

#Region " Public Methods "
		''' <summary>
		''' A disabled filter yields an empty FilterExpression. Resolve always returns this
		''' instance, so the delegation branch is not taken here, and the clause is built by
		''' ToSqlClause with Column2 in place of a value.
		''' </summary>
		Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
			If Not Enabled Then
				Return New FilterExpression()
			End If
			Dim filter As ColumnJoinFilter = CType(Resolve(), ColumnJoinFilter)
			If filter IsNot Me Then
				' IsResolved was false - let the resolved filter create the where clause
				Return filter.ToSql(generationArgs, joinList)
			End If
			' Example: aliases "O" and "C" keep the configured mode. Aliases "O" and "O", or two
			' blank aliases, pass JoinType.None to ToSqlClause instead.
			Dim effectiveJoinMode As JoinType = filter.JoinMode
			If Not IsJoin() Then
				effectiveJoinMode = JoinType.None
			End If
			Return filter.ToSqlClause(filter.Column, filter.AliasInfo, filter.FilterOperator, filter.IsCaseSensitive, filter.Column2, filter.AliasInfo2, effectiveJoinMode, generationArgs, joinList)
		End Function
#End Region

#Region " Public Methods "
		''' <summary>
		''' A missing AliasInfo, a Nothing alias and a whitespace-only alias all count as "". The
		''' untrimmed aliases are then compared ordinally with case, so "T1" against "t1" counts as
		''' a join.
		''' </summary>
		Protected Function IsJoin() As Boolean
			Dim table1 As String = ""
			Dim table2 As String = ""
			If AliasInfo IsNot Nothing AndAlso AliasInfo.CurrentTableAlias IsNot Nothing _
				AndAlso AliasInfo.CurrentTableAlias.Trim() <> "" Then
				table1 = CType(AliasInfo.CurrentTableAlias, String)
			End If
			If AliasInfo2 IsNot Nothing AndAlso AliasInfo2.CurrentTableAlias IsNot Nothing _
				AndAlso AliasInfo2.CurrentTableAlias.Trim() <> "" Then
				table2 = CType(AliasInfo2.CurrentTableAlias, String)
			End If
			Return Not String.Equals(table1, table2)
		End Function
#End Region

#Region " Filter Interface "
		Protected Friend Overrides Function Resolve() As BaseFilter
			'A join column filter is always resolved
			Return Me
		End Function

		Protected Friend Overrides Function IsResolved() As Boolean
			'A join column filter is always resolved
			Return True
		End Function

		''' <summary>
		''' Table names are matched case-insensitively through InvariantUCase, and both columns must
		''' belong to the given table. If either column is Nothing, a NullReferenceException
		''' results.
		''' </summary>
		Protected Friend Overrides Function IsFilterForTable(ByVal table As TableDefinition) As Boolean
			If table Is Nothing Then
				Throw New ArgumentNullException("table")
			End If
			If InvariantUCase(Column.TableDefinition.Name).Equals(InvariantUCase(table.Name)) AndAlso _
			   InvariantUCase(Column2.TableDefinition.Name).Equals(InvariantUCase(table.Name)) Then
				'This is possible only if this table participates in a self join
				Return True
			End If
			Return False
		End Function

		''' <summary>
		''' Rebuilds a filter written by SerializeToXml. The "Cols" element must hold at least two
		''' columns; the first becomes Column and the second Column2. The operator must match a
		''' ComparisonOperator name exactly, with case, and a non-empty case-sensitive value must parse as a
		''' Boolean, or this throws.
		''' </summary>
		Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As ColumnJoinFilter
			Dim myElement As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)

			' Deserialize columns
			Dim columns As BaseColumn() = XmlDataObjectDefinition.DeserializeColumnsFromXmlElement(myElement("Cols"))
			Dim firstColumn As BaseColumn = columns(0)
			Dim secondColumn As BaseColumn = columns(1)

			' Deserialize aliases
			Dim aliasName As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_COLUMN_ALIAS)
			Dim aliasName2 As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_COLUMN_ALIAS_2)

			Dim aliasTableName As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_COLUMN_TABLE_ALIAS)
			Dim aliasTableName2 As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_COLUMN_TABLE_ALIAS_2)

			' Enabled
			Dim isEnabled As Boolean = CType(myElement.GetAttribute("enabled"), Boolean)

			' Deserialize remaining values
			Dim op As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_OPERATOR)
			' Join mode and case sensitivity are read as text and converted later, so a missing
			' element can fall back to a default.
			Dim joinModeText As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_JOIN_MODE)
			Dim caseSensitiveText As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_CASE_SENSITIVE)

			Dim identAliasInfo As New IdentifierAliasInfo()
			identAliasInfo.CurrentColumnAlias = aliasName
			identAliasInfo.CurrentTableAlias = aliasTableName
			Dim identAliasInfo2 As New IdentifierAliasInfo()
			identAliasInfo2.CurrentColumnAlias = aliasName2
			identAliasInfo2.CurrentTableAlias = aliasTableName2
			' Both alias infos are always created, even when their stored strings are empty. The
			' constructor runs the property setters. An operator name that is not an exact
			' ComparisonOperator member makes Enum.Parse throw ArgumentException.
			Dim result As New ColumnJoinFilter(firstColumn, identAliasInfo, secondColumn, identAliasInfo2, CType(System.Enum.Parse(GetType(BaseFilter.ComparisonOperator), op, False), BaseFilter.ComparisonOperator), (Not caseSensitiveText Is Nothing AndAlso caseSensitiveText.Trim() <> "" AndAlso System.Boolean.Parse(caseSensitiveText)))
			' Missing join mode text keeps Inner, because Len of Nothing is zero. Text that fails
			' to parse is dropped by the empty Catch and also leaves Inner.
			Try
				If Len(joinModeText) > 0 Then
					result.JoinMode = CType(System.Enum.Parse(GetType(BaseFilter.JoinType), joinModeText, False), BaseFilter.JoinType)
				End If
			Catch ex As Exception
			End Try

			' Enabled is written straight to the field after construction. An "enabled" attribute
			' that is absent (GetAttribute gives "") or is not a Boolean string makes the earlier
			' CType throw InvalidCastException.
			result._Enabled = isEnabled

			Return result
		End Function

		Public Overrides Function SerializeToXml(ByVal name As String) As Xml.XmlElement
			Dim MyElement As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
			' Marks the element as a column join filter through the BaseFilter type attribute.
			' Enabled is written with CStr as "True" or "False", which the Boolean CType in
			' DeSerializeFromXml reads back.
			MyElement.SetAttribute(IML_ATTRIBUTE_FILTER_TYPE, FILTER_TYPE_COLUMN_JOIN)

			' Enabled
			MyElement.SetAttribute("enabled", CStr(_Enabled))

			' Columns
			Dim columns As BaseColumn() = New BaseColumn(1) {}
			' Column goes first and Column2 second, which is the order DeSerializeFromXml relies
			' on when it reads columns(0) and columns(1).
			columns(0) = _Column
			columns(1) = _Column2
			Dim element_col As Xml.XmlElement = XmlDataObjectDefinition.SerializeColumnsToXmlElement(columns)

			' Aliases
			Dim alias_str As String = ""
			Dim aliasTableName As String = ""
			' Without alias info, both the column alias and the table alias are written as empty
			' strings.
			If AliasInfo IsNot Nothing Then
				alias_str = AliasInfo.CurrentColumnAlias
				aliasTableName = AliasInfo.CurrentTableAlias
			End If
			Dim alias2_str As String = ""
			Dim aliasTableName2 As String = ""
			If AliasInfo2 IsNot Nothing Then
				alias2_str = AliasInfo2.CurrentColumnAlias
				aliasTableName2 = AliasInfo2.CurrentTableAlias
			End If
			Dim element_alias_col As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COLUMN_ALIAS, alias_str)
			Dim element_alias2_col As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COLUMN_ALIAS_2, alias2_str)
			Dim element_alias_tbl As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COLUMN_TABLE_ALIAS, aliasTableName)
			Dim element_alias2_tbl As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COLUMN_TABLE_ALIAS_2, aliasTableName2)

			' Operator
			Dim element_op As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_OPERATOR, _ComparisonOperator.ToString())

			' Join Mode
			Dim element_join As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_JOIN_MODE, _JoinMode.ToString())

			' IsCaseSensitive
			Dim element_casesens As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_CASE_SENSITIVE, _IsCaseSensitive.ToString())

			' Children are appended in a fixed order: the columns, the two column aliases, the two
			' table aliases, the operator, the join mode and case sensitivity.
			MyElement.AppendChild(element_col)
			MyElement.AppendChild(element_alias_col)
			MyElement.AppendChild(element_alias2_col)
			MyElement.AppendChild(element_alias_tbl)
			MyElement.AppendChild(element_alias2_tbl)
			MyElement.AppendChild(element_op)
			MyElement.AppendChild(element_join)
			MyElement.AppendChild(element_casesens)
			Return MyElement
		End Function
#End Region

		''' <summary>
		''' Points both sides at the same table alias, so IsJoin returns False afterwards and ToSql
		''' passes JoinType.None. An existing alias info is changed in place without going through
		''' the AliasInfo setter. A missing one is created through the setter, which raises
		''' FilterChanged.
		''' </summary>
		Protected Friend Overrides Sub SetTableAlias(ByVal tableALias As String)
			If Not AliasInfo Is Nothing Then
				AliasInfo.CurrentTableAlias = tableALias
			Else
				AliasInfo = New IdentifierAliasInfo()
				AliasInfo.CurrentTableAlias = tableALias
			End If
			If Not AliasInfo2 Is Nothing Then
				AliasInfo2.CurrentTableAlias = tableALias
			Else
				AliasInfo2 = New IdentifierAliasInfo()
				AliasInfo2.CurrentTableAlias = tableALias
			End If
		End Sub
	End Class
End Namespace
