' Restricts rows by comparing one column with a value held as text. ToSql converts that text with
' the column's own parser, except that pattern operators may fall back to the raw string, then
' hands the result to the inherited ToSqlClause. When ExpandForeignKey is on and the column is an
' expandable non-composite foreign key with display-as applied, Resolve replaces this filter with
' an OR compound. That compound left-outer-joins the parent table under a fresh alias and tests
' the parent's display columns against the same text. SerializeToXml and DeSerializeFromXml carry
' the settings through XML.
Imports BaseClasses.Data.SqlProvider
Imports BaseClasses.Utils.StringUtils

Namespace BaseClasses.Data
	<Serializable()> _
	Public Class ColumnValueFilter
		Inherits BaseFilter

#Region " Constants "
		''' <summary>
		''' XML tag for the ExpandForeignKey flag; the other tag names come from BaseFilter.
		''' </summary>
		Public Const IML_TAG_EXPAND_FOREIGN_KEY As String = "ExpFK"
#End Region

#Region " Member Variables "
		Private _Column As BaseColumn
		Private _AliasInfo As IdentifierAliasInfo
		Private _ColumnValue As String
		Private _ComparisonOperator As ComparisonOperator = ComparisonOperator.EqualsTo
		Private _IsCaseSensitive As Boolean = False
		''' <summary>
		''' When True and the column qualifies, Resolve matches the text against the parent table's
		''' display columns instead of the key column itself.
		''' </summary>
		Private _ExpandForeignKey As Boolean = False
#End Region

#Region " Properties "
		Public Property Column() As BaseColumn
			Get
				Return _Column
			End Get
			Set(ByVal Value As BaseColumn)
				' Column types derived from ClobColumn are refused with
				' ArgumentOutOfRangeException.
				If Not IsNothing(Value) AndAlso Value.GetType().IsSubclassOf(GetType(ClobColumn)) Then
					Throw New ArgumentOutOfRangeException("value", Value, Nothing)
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
				' Assigns only when exactly one side is Nothing, or when both are set and Equals
				' says they differ.
				If Not (IsNothing(_AliasInfo) AndAlso IsNothing(Value)) _
					AndAlso Not (Not _AliasInfo Is Nothing AndAlso Not Value Is Nothing AndAlso _AliasInfo.Equals(Value)) Then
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
				' String.Equals treats Nothing and "" as different, so switching between them
				' raises FilterChanged.
				If Not String.Equals(_ColumnValue, Value) Then
					_ColumnValue = Value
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
				' Unlike the other setters, this one never raises FilterChanged.
				_ExpandForeignKey = Value
			End Set
		End Property
#End Region

#Region " Constructors "
		Public Sub New()
		End Sub
		Public Sub New(ByVal col As BaseColumn, ByVal val As String, ByVal op As ComparisonOperator, ByVal bExpandForeignKeyCol As Boolean)
			' The typed Nothing selects the IdentifierAliasInfo overload; a bare Nothing would
			' also match the String overload.
			Me.New(col, val, op, bExpandForeignKeyCol, DirectCast(Nothing, IdentifierAliasInfo))
		End Sub
		<Obsolete("This constructor will be removed from future versions. Use an overloaded version instead.")>
		Public Sub New(ByVal col As BaseColumn, ByVal val As String, ByVal op As ComparisonOperator, ByVal bExpandForeignKeyCol As Boolean, ByVal columnTableAlias As String)
			' An empty string still produces alias info; only Nothing leaves AliasInfo unset.
			Me.New(col, val, op, bExpandForeignKeyCol, DirectCast(Nothing, IdentifierAliasInfo))
			If Not IsNothing(columnTableAlias) Then
				Me.AliasInfo = New IdentifierAliasInfo(columnTableAlias, Nothing)
			End If
		End Sub
		Public Sub New(ByVal col As BaseColumn, ByVal val As String, ByVal op As ComparisonOperator, ByVal bExpandForeignKeyCol As Boolean, ByVal aliasInfo As IdentifierAliasInfo)
			' Case sensitivity is not a parameter, so every constructed filter starts
			' case-insensitive.
			Me.New()
			Me.Column = col
			Me.ColumnValue = val
			Me.FilterOperator = op
			Me.ExpandForeignKey = bExpandForeignKeyCol
			Me.AliasInfo = aliasInfo
		End Sub
		Public Sub New(ByVal col As BaseColumn, ByVal val As String)
			Me.New(col, val, ComparisonOperator.EqualsTo, False)
		End Sub
		Public Sub New(ByVal col As BaseColumn, ByVal val As String, ByVal bExpandForeignKeyCol As Boolean)
			Me.New(col, val, ComparisonOperator.EqualsTo, bExpandForeignKeyCol)
		End Sub
#End Region

#Region " Public Methods "
		Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
			If Not Enabled Then
				Return New FilterExpression()
			End If

			' Resolve returns a different object, typically the foreign-key compound, only when
			' expansion applies; ToSql then lets that object build the clause.
			Dim filter As BaseFilter = Resolve()
			If filter IsNot Me Then
				' IsResolved was false - let the resolved filter create the where clause
				Return filter.ToSql(generationArgs, joinList)
			End If

			Dim parsedValue As ColumnValue
			Try
				' Like and Not_Like always keep the raw text. Contains, Not_Contains, Starts_With
				' and Not_Starts_With keep it only on full-text searchable columns. Every other
				' case goes through Column.ParseValue.
				If (Column.IsFullTextSearchable() AndAlso (FilterOperator = ComparisonOperator.Contains Or FilterOperator = ComparisonOperator.Not_Contains Or FilterOperator = ComparisonOperator.Starts_With Or FilterOperator = ComparisonOperator.Not_Starts_With)) Or _
				   FilterOperator = ComparisonOperator.Like_ Or FilterOperator = ComparisonOperator.Not_Like Then
					parsedValue = New ColumnValue(Me.ColumnValue)
				Else
					parsedValue = Column.ParseValue(Me.ColumnValue)
				End If
			Catch ex As Exception
				'not a valid value for this column.
				'most probably, the filter is in Contains mode. In this case,
				'we handle the filter as a string filter:
				If Column.DbDataSystemType <> TypeCode.DateTime AndAlso _
				   FilterOperator <> ComparisonOperator.Starts_With AndAlso _
				   FilterOperator <> ComparisonOperator.Contains AndAlso _
				   FilterOperator <> ComparisonOperator.Ends_With AndAlso _
				   FilterOperator <> ComparisonOperator.Not_Starts_With AndAlso _
				   FilterOperator <> ComparisonOperator.Not_Contains AndAlso _
				   FilterOperator <> ComparisonOperator.Not_Ends_With AndAlso _
				   FilterOperator <> ComparisonOperator.Like_ AndAlso _
				   FilterOperator <> ComparisonOperator.Not_Like Then

					' A parse failure is rethrown for DateTime columns and for any operator other
					' than the eight pattern operators. Example: "abc" against an integer column
					' throws with EqualsTo, but with Ends_With it is compared as the string "abc".
					Throw ex
				End If
				parsedValue = New ColumnValue(Me.ColumnValue)
			End Try

			Return ToSqlClause(Column, AliasInfo, FilterOperator, IsCaseSensitive, parsedValue, generationArgs)

		End Function
#End Region

#Region " Filter Interface "
		Protected Friend Overrides Function Resolve() As BaseFilter
			' Returns this instance when the filter is resolved, is disabled, has ExpandForeignKey
			' off, or its column does not apply display-as. Or does not short-circuit, so Column
			' must be set even on the early paths.
			If (IsResolved() OrElse Not Enabled) Or Not ExpandForeignKey Or Not Column.IsApplyDisplayAs Then
				Return Me
			End If

			Dim filter As New CompoundFilter(CompoundFilter.CompoundingOperators.Or_Operator)
			' Reached only for a column that IsResolved reported as an expandable non-composite
			' foreign key, so the key has a single column and a single parent column to join on.
			Dim fKey As ForeignKey = Column.TableDefinition.GetExpandableNonCompositeForeignKey(Column)
			Dim pColumn As BaseColumn = fKey.GetParentColumn(CType(fKey.Columns(0), BaseColumn))	'In a non compopsite key, there is only one connected column
			Dim pkColumns As BaseColumn() = fKey.GetPrimaryKeyDisplayColumns()
			' since we are using this alias twice (once for the column join filter and then again to specify the column's alias)
			' we will grab a unique table alias now:
			Dim uniqueAlias As String = BaseTable.GetUniqueTableAlias(Column)
			Dim joinAliasInfo As New IdentifierAliasInfo
			joinAliasInfo.CurrentTableAlias = uniqueAlias

			' The child side has no alias and the parent side has the unique alias.
			' ColumnJoinFilter.IsJoin therefore sees two different aliases whenever the unique
			' alias is not blank, and the LeftOuter mode is kept.
			Dim op As New ColumnJoinFilter(Column, DirectCast(Nothing, IdentifierAliasInfo), pColumn, joinAliasInfo, ComparisonOperator.EqualsTo, True)
			op.JoinMode = JoinType.LeftOuter
			filter.AddFilter(op)

			' Each display column gets a plain value filter with the same text and operator under
			' the shared alias. Passing False for ExpandForeignKey stops these filters from
			' expanding again, and they keep the default case-insensitive setting.
			For Each col As BaseColumn In pkColumns
				Dim f As New ColumnValueFilter(col, ColumnValue, Me.FilterOperator, False, joinAliasInfo)
				filter.AddFilter(f)
			Next col
			Return filter
		End Function

		''' <summary>
		''' Returns False only when all three conditions hold: ExpandForeignKey is on, the table
		''' reports the column as an expandable non-composite foreign key, and the column applies
		''' display-as.
		''' </summary>
		Protected Friend Overrides Function IsResolved() As Boolean
			Dim resolved As Boolean = True

			If ExpandForeignKey AndAlso Column.TableDefinition.IsExpandableNonCompositeForeignKey(Column) AndAlso Column.IsApplyDisplayAs Then
				resolved = False
			End If

			Return resolved
		End Function

		''' <summary>
		''' Compares the column's table name with the given table name case-insensitively through
		''' InvariantUCase.
		''' </summary>
		Protected Friend Overrides Function IsFilterForTable(ByVal table As TableDefinition) As Boolean
			If table Is Nothing Then
				Throw New ArgumentNullException("table")
			End If
			If InvariantUCase(Column.TableDefinition.Name).Equals(InvariantUCase(table.Name)) Then
				Return True
			End If
			Return False
		End Function

		Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As ColumnValueFilter
			Dim myElement As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)

			' Deserialize column
			Dim filterColumn As BaseColumn = XmlDataObjectDefinition.DeserializeColumnFromXmlElement(myElement("Col"))

			' Deserialize alias
			Dim aliasName As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_COLUMN_ALIAS)
			Dim aliasTableName As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_COLUMN_TABLE_ALIAS)

			' Deserialize remaining values
			Dim colVal As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, "ColVal")
			' Enabled
			Dim isEnabled As Boolean = CType(myElement.GetAttribute("enabled"), Boolean)
			' The flag is converted from text with CType, so a missing or non-Boolean element
			' throws InvalidCastException. The "enabled" attribute above behaves the same way.
			Dim bExpandForeignKeyCol As Boolean = CType(XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_EXPAND_FOREIGN_KEY), Boolean)
			Dim op As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_OPERATOR)
			Dim caseSensitiveText As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_CASE_SENSITIVE)

			' Built with the two-argument constructor. The expand flag, enabled state and operator
			' are then written straight to fields, so no FilterChanged is raised. The operator
			' name must match a member exactly, with case, or Enum.Parse throws.
			Dim result As New ColumnValueFilter(filterColumn, colVal)
			Dim identAliasInfo As New IdentifierAliasInfo
			identAliasInfo.CurrentColumnAlias = aliasName
			identAliasInfo.CurrentTableAlias = aliasTableName
			result.AliasInfo = identAliasInfo
			result._ExpandForeignKey = bExpandForeignKeyCol
			result._Enabled = isEnabled
			result._ComparisonOperator = CType([Enum].Parse(GetType(BaseFilter.ComparisonOperator), op, False), BaseFilter.ComparisonOperator)
			' Blank or missing case-sensitivity text leaves the default False.
			If Not caseSensitiveText Is Nothing AndAlso caseSensitiveText.Trim() <> "" Then
				result.IsCaseSensitive = System.Boolean.Parse(caseSensitiveText)
			End If

			Return result
		End Function

		Public Overrides Function SerializeToXml(ByVal name As String) As Xml.XmlElement
			Dim MyElement As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
			MyElement.SetAttribute(IML_ATTRIBUTE_FILTER_TYPE, FILTER_TYPE_COLUMN_VALUE)

			' Enabled
			MyElement.SetAttribute("enabled", CStr(_Enabled))

			' Column Info Node contains
			' Table, Column and Alias information
			Dim aliasString As String = ""
			Dim columnInfoNode As Xml.XmlElement
			Dim aliasTableName As String = ""
			' Without alias info, both alias elements are written as empty strings.
			If AliasInfo IsNot Nothing Then
				aliasString = AliasInfo.CurrentColumnAlias
				aliasTableName = AliasInfo.CurrentTableAlias
			End If
			columnInfoNode = XmlDataObjectDefinition.SerializeColumnToXmlElement(_Column)

			' Alias
			Dim element_alias As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COLUMN_ALIAS, aliasString)
			Dim element_alias_tbl As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COLUMN_TABLE_ALIAS, aliasTableName)

			' Column Value node is for the specific column value
			Dim columnValueNode As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode("ColVal", _ColumnValue)
			' CType of a Boolean to String gives "True" or "False", which the CType back to
			' Boolean in DeSerializeFromXml accepts.
			Dim element_expand_fk As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_EXPAND_FOREIGN_KEY, CType(_ExpandForeignKey, String))

			' Operator
			Dim element_op As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_OPERATOR, _ComparisonOperator.ToString())

			' IsCaseSensitive
			Dim element_casesens As Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_CASE_SENSITIVE, _IsCaseSensitive.ToString())

			' Children are appended in a fixed order: the column, the column alias, the table
			' alias, the value, the expand flag, the operator and case sensitivity.
			MyElement.AppendChild(columnInfoNode)
			MyElement.AppendChild(element_alias)
			MyElement.AppendChild(element_alias_tbl)
			MyElement.AppendChild(columnValueNode)
			MyElement.AppendChild(element_expand_fk)
			MyElement.AppendChild(element_op)
			MyElement.AppendChild(element_casesens)

			Return MyElement
		End Function
#End Region

		''' <summary>
		''' Only the one alias exists here. An existing alias info is changed in place without the
		''' setter; a missing one is created through the setter, which raises FilterChanged.
		''' </summary>
		Protected Friend Overrides Sub SetTableAlias(ByVal tableALias As String)
			If Not AliasInfo Is Nothing Then
				AliasInfo.CurrentTableAlias = tableALias
			Else
				AliasInfo = New IdentifierAliasInfo()
				AliasInfo.CurrentTableAlias = tableALias
			End If
		End Sub
	End Class
End Namespace
