' Three query-building pieces that each turn their settings into SQL and round-trip through XML: a
' list of columns to select, a filter that matches a column against the signed-in user, and a
' free-text search filter over several columns. The column list stores SqlBuilderColumnOperation
' entries, each pairing a column with an optional alias and an operation. When foreign-key
' expansion is on, Resolve and GenSql add left outer joins to the parent table through the shared
' TableJoinList. Neither filter writes SQL itself: ToSql calls Resolve, which rebuilds the
' condition as an OR CompoundFilter of ColumnValueFilter objects and lets that produce the
' expression. Filter property setters call RaiseFilterChanged only when the stored value differs.
Imports System.Text
Imports System.Xml
Imports GalvaVik.Base.Data.SqlProvider
Imports GalvaVik.Base.Utils

Namespace GalvaVik.Base.Data

#Region " SqlBuilderColumnSelection "

	''' <summary>
	''' Ordered list of selected columns; the order of AddColumn calls is the order of the generated
	''' column list. ExpandForeignKeyColums pulls in the parent table's display columns through
	''' joins, and IsDistinct is carried through Resolve, Clone and XML.
	''' </summary>
	<Serializable()> _
	Public Class SqlBuilderColumnSelection
		Inherits BaseSqlBuilder
		Implements ICloneable

		''' <summary>
		''' Child element names used by both SerializeToXml and DeSerializeFromXml; renaming either
		''' stops saved XML from being read back.
		''' </summary>
		Public Const IML_TAG_EXPAND_FOREIGN_KEY_COLUMNS As String = "ExpFKCols"
		Public Const IML_TAG_IS_DISTINCT As String = "Dstnct"

		''' <summary>
		''' Entries in insertion order, duplicates allowed; 15 is only the initial capacity.
		''' </summary>
		Dim selColumns As ArrayList = New ArrayList(15)

		Public Sub New(ByVal bExpandForeignKeyColums As Boolean, ByVal bIsDistinct As Boolean)
			Me.ExpandForeignKeyColums = bExpandForeignKeyColums
			Me.IsDistinct = bIsDistinct
		End Sub

		Private _ExpandForeignKeyColums As Boolean
		Public Property ExpandForeignKeyColums() As Boolean
			Get
				Return _ExpandForeignKeyColums
			End Get
			Set(ByVal Value As Boolean)
				_ExpandForeignKeyColums = Value
			End Set
		End Property

		Private _IsDistinct As Boolean
		Public Property IsDistinct() As Boolean
			Get
				Return _IsDistinct
			End Get
			Set(ByVal Value As Boolean)
				_IsDistinct = Value
			End Set
		End Property

		''' <summary>
		''' Builds a new array on each call, so changing the array leaves the list alone, though the
		''' operation objects inside are the same ones the list holds.
		''' </summary>
		Public ReadOnly Property Items() As SqlBuilderColumnOperation()
			Get
				Return CType(selColumns.ToArray(GetType(SqlBuilderColumnOperation)), SqlBuilderColumnOperation())
			End Get
		End Property

		''' <summary>
		''' No null or duplicate check, so one column may appear twice, for example once plain and
		''' once with Sum.
		''' </summary>
		Public Overloads Sub AddColumn(ByVal col As BaseColumn, ByVal operation As SqlBuilderColumnOperation.OperationType)
			Dim coldef As SqlBuilderColumnOperation = New SqlBuilderColumnOperation(col, operation)
			selColumns.Add(coldef)
		End Sub

		''' <summary>
		''' Shorthand for a column with no alias and OperationType.None.
		''' </summary>
		Public Overloads Sub AddColumn(ByVal col As BaseColumn)
			Me.AddColumn(col, SqlBuilderColumnOperation.OperationType.None)
		End Sub

		Public Overloads Sub AddColumn(ByVal col As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo, ByVal operation As SqlBuilderColumnOperation.OperationType)
			Dim coldef As SqlBuilderColumnOperation = New SqlBuilderColumnOperation(col, aliasInfo, operation)
			selColumns.Add(coldef)
		End Sub

		Public Overloads Sub AddColumn(ByVal col As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo)
			Me.AddColumn(col, aliasInfo, SqlBuilderColumnOperation.OperationType.None)
		End Sub

		Public Sub RemoveAllColumns()
			selColumns.Clear()
		End Sub

		''' <summary>
		''' Linear search using the shared BaseColumn.Equals; returns the first match, so for a
		''' column added twice only the earliest entry is found. A null argument returns Nothing.
		''' </summary>
		Public Function GetColumn(ByVal col As BaseColumn) As SqlBuilderColumnOperation
			Dim column As SqlBuilderColumnOperation
			If col Is Nothing Then
				Return Nothing
			End If
			For Each column In selColumns
				If BaseColumn.Equals(column.Column, col) Then
					Return column
				End If
			Next
			Return Nothing
		End Function

		''' <summary>
		''' True when at least one entry is Sum, Count, Average, Min or Max; Upper, Lower, Negate,
		''' EmptyStrToNull and None are not counted.
		''' </summary>
		Public Function IsHasStatisticsOperations() As Boolean
			Dim c As SqlBuilderColumnOperation
			For Each c In selColumns
				If c.IsStatisticsOperation Then
					Return True
				End If
			Next
			Return False
		End Function

		''' <summary>
		''' Changes only entries whose operation is an aggregate, mutating the stored objects in
		''' place; passing a non-aggregate value such as None makes IsHasStatisticsOperations return
		''' False afterwards.
		''' </summary>
		Public Sub SetAllStatisticsOperations(ByVal operation As SqlBuilderColumnOperation.OperationType)
			Dim c As SqlBuilderColumnOperation
			For Each c In selColumns
				If c.IsStatisticsOperation Then
					c.Operation = operation
				End If
			Next
		End Sub

		''' <summary>
		''' Emits the comma-separated column list; for expanded foreign keys, joins go into joinList
		''' as a side effect of GenSql.
		''' </summary>
		Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByVal joinList As TableJoinList) As String
			Return GenSql(generationArgs, joinList, selColumns, Me.ExpandForeignKeyColums, Me.IsDistinct)
		End Function

		''' <summary>
		''' With expansion on, returns a new selection with expansion off that lists each original
		''' column followed by its parent table's display columns, each tagged with the joined
		''' table's alias and the original operation. Example: a foreign-key column whose parent has
		''' two display columns becomes three entries. Because the result has expansion off, calling
		''' ToSql on it does not add the join a second time.
		''' </summary>
		Protected Friend Overrides Function Resolve(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByVal joinList As TableJoinList) As BaseSqlBuilder
			If Not Me.ExpandForeignKeyColums Then
				Return Me
			End If

			Dim col As BaseColumn
			Dim coldef As SqlBuilderColumnOperation
			' False here stops the resolved copy from expanding again.
			Dim newSelect As SqlBuilderColumnSelection = New SqlBuilderColumnSelection(False, Me.IsDistinct)
			For Each coldef In selColumns
				col = coldef.Column
				newSelect.AddColumn(coldef.Column, coldef.AliasInfo, coldef.Operation)

				' Requires col.TableDefinition to be set for every entry.
				Dim isExpandableNonCompositeForeignKey As Boolean = col.TableDefinition.IsExpandableNonCompositeForeignKey(col)
				If Me.ExpandForeignKeyColums Then
					If isExpandableNonCompositeForeignKey Then
						' Without a join list no parent columns are added, because they could not
						' be reached; the key column itself is still kept.
						If joinList IsNot Nothing Then
							Dim fk As ForeignKey = col.TableDefinition.GetExpandableNonCompositeForeignKey(col)
							Dim parent As BaseColumn = fk.GetParentColumn(col)
							' One alias is used for the join and for every display column below,
							' so the columns point at the joined copy of the parent table.
							Dim fkTableAlias = TableAccess.GetUniqueTableAlias(col)
							Dim aliasInfo = New IdentifierAliasInfo
							aliasInfo.CurrentTableAlias = fkTableAlias
							' Equality join from the key column to the parent column; LeftOuter
							' keeps rows whose key is null or has no match.
							Dim j As ColumnJoinFilter = New ColumnJoinFilter(col, Nothing, parent, aliasInfo, BaseFilter.ComparisonOperator.Equals, True)
							j.JoinMode = BaseFilter.JoinType.LeftOuter
							' The return value is ignored; only the effect on joinList is relied
							' on.
							j.ToSql(generationArgs, joinList)

							Dim parentCol As BaseColumn = Nothing
							Dim displayCols As BaseColumn() = fk.GetPrimaryKeyDisplayColumns
							For index As Integer = 0 To displayCols.Length - 1
								parentCol = displayCols(index)
								' A fresh alias object for each column keeps the entries from
								' sharing one IdentifierAliasInfo, so editing one entry's alias
								' does not change the others.
								aliasInfo = New IdentifierAliasInfo
								aliasInfo.CurrentTableAlias = fkTableAlias
								newSelect.AddColumn(parentCol, aliasInfo, coldef.Operation)
							Next
						End If
					End If
				End If
			Next
			Return newSelect
		End Function

		''' <summary>
		''' Encodes each entry with generationArgs.Encoder, separated by " , ". With expansion on it
		''' also registers the left outer join for each expandable key column but emits only that
		''' column; parent display columns come only from Resolve. An empty list gives an empty
		''' string.
		''' </summary>
		Private Shared Function GenSql(ByVal generationArgs As SqlGenerationArgs, ByVal joinList As TableJoinList, ByVal selColumns As ArrayList, ByVal bExpandForeignKeyColums As Boolean, ByVal bIsDistinct As Boolean) As String
			Dim colNames As ArrayList = New ArrayList(5)
			Dim coldef As SqlBuilderColumnOperation
			Dim sql As New StringBuilder("")

			Dim col As BaseColumn
			For Each coldef In selColumns
				col = coldef.Column
				Dim isExpandableNonCompositeForeignKey As Boolean = col.TableDefinition.IsExpandableNonCompositeForeignKey(col)
				If bExpandForeignKeyColums Then
					If isExpandableNonCompositeForeignKey Then
						' *** Treat as expandable foreign key....
						If joinList IsNot Nothing Then

							Dim fk As ForeignKey = col.TableDefinition.GetExpandableNonCompositeForeignKey(col)
							Dim parentCol As BaseColumn = fk.GetParentColumn(col)
							Dim displayCols As BaseColumn() = fk.GetPrimaryKeyDisplayColumns

							Dim fkTableAlias = TableAccess.GetUniqueTableAlias(col)
							Dim aliasInfo = New IdentifierAliasInfo
							aliasInfo.CurrentTableAlias = fkTableAlias
							Dim join = New ColumnJoinFilter(coldef.Column, Nothing, parentCol, aliasInfo, BaseFilter.ComparisonOperator.Equals, True)
							join.JoinMode = BaseFilter.JoinType.LeftOuter
							join.ToSql(generationArgs, joinList)
						End If
					End If
				End If

				' The separator goes before every entry except the first, so three entries give "a
				' , b , c".
				If sql.Length > 0 Then
					sql.Append(" , ")
				End If
				sql.Append(generationArgs.Encoder.Encode(coldef.Column, coldef.AliasInfo, coldef.Operation, generationArgs.Adapter))
			Next
			Return sql.ToString
		End Function

		''' <summary>
		''' Reverse of SerializeToXml. Both flags are parsed with CBool, so they must be text CBool
		''' accepts, such as the True or False that SerializeToXml writes.
		''' </summary>
		Shared Function DeSerializeFromXml(ByVal myElementStr As String) As SqlBuilderColumnSelection
			Dim myElement As XmlElement
			myElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)

			Dim sExpandFkCols As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_EXPAND_FOREIGN_KEY_COLUMNS)
			Dim bExpandFkCols As Boolean = CBool(sExpandFkCols)

			Dim sIsDistinct As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_IS_DISTINCT)
			Dim bIsDistinct As Boolean = CBool(sIsDistinct)

			Dim sqlbld As SqlBuilderColumnSelection = New SqlBuilderColumnSelection(bExpandFkCols, bIsDistinct)

			Dim lstColOps As SqlBuilderColumnOperation()
			Dim colOp As SqlBuilderColumnOperation

			' Null entries in the deserialized list are skipped rather than added.
			lstColOps = XmlDataObjectDefinition.DeserializeSqlColumnOperationsFromXmlElement(myElement("Cols"))
			For Each colOp In lstColOps
				If Not IsNothing(colOp) Then
					sqlbld.AddColumn(colOp.Column, colOp.AliasInfo, colOp.Operation)
				End If
			Next
			Return sqlbld
		End Function

		''' <summary>
		''' Tags the element with the select-type attribute, then appends the two flags and the
		''' column list in that order.
		''' </summary>
		Public Overrides Function SerializeToXml(ByVal name As String) As System.Xml.XmlElement
			Dim retElem As XmlElement
			retElem = XmlDataObjectDefinition.MakeXmlElementNode(name)
			retElem.SetAttribute(IML_ATTRIBUTE_SELECT_TYPE, SELECT_TYPE_SELECT_COLUMNS)

			' CType of a Boolean to String gives "True" or "False", which CBool reads back in
			' DeSerializeFromXml.
			Dim expFKColElem As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_EXPAND_FOREIGN_KEY_COLUMNS, CType(Me.ExpandForeignKeyColums, String))
			Dim isDistinctElem As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_IS_DISTINCT, CType(Me.IsDistinct, String))
			Dim colsElem As XmlElement = XmlDataObjectDefinition.SerializeSqlColumnOperationsToXmlElement(CType(selColumns.ToArray(GetType(SqlBuilderColumnOperation)), SqlBuilderColumnOperation()))

			retElem.AppendChild(expFKColElem)
			retElem.AppendChild(isDistinctElem)
			retElem.AppendChild(colsElem)
			Return retElem
		End Function

		''' <summary>
		''' Builds new operation entries and clones each non-null alias, while the BaseColumn
		''' objects stay shared; SetAllStatisticsOperations on the clone therefore leaves the
		''' original untouched.
		''' </summary>
		Public Function Clone() As Object Implements System.ICloneable.Clone
			Dim newSelectFilter As SqlBuilderColumnSelection = New SqlBuilderColumnSelection(Me.ExpandForeignKeyColums, Me.IsDistinct)
			Dim co As SqlBuilderColumnOperation
			Dim aliasInfo As IdentifierAliasInfo
			For Each co In Items
				aliasInfo = Nothing
				If co.AliasInfo IsNot Nothing Then
					aliasInfo = CType(co.AliasInfo.Clone(), IdentifierAliasInfo)
				End If
				newSelectFilter.AddColumn(co.Column, aliasInfo, co.Operation)
			Next
			Return newSelectFilter
		End Function

	End Class

	''' <summary>
	''' Mutable pairing of one selected column with its alias and the operation the encoder applies
	''' to it.
	''' </summary>
	Public Class SqlBuilderColumnOperation

		Private _Column As BaseColumn
		Private _Operation As OperationType
		Private _AliasInfo As IdentifierAliasInfo

		Sub New(ByVal col As BaseColumn, ByVal oper As OperationType)
			Me.New(col, Nothing, oper)
		End Sub

		Sub New(ByVal col As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo, ByVal oper As OperationType)
			Me.Column = col
			Me.AliasInfo = aliasInfo
			Me.Operation = oper
		End Sub

		''' <summary>
		''' None is declared last, so its value is 9; a default OperationType value of 0 is Sum.
		''' </summary>
		Public Enum OperationType
			Sum
			Count
			Average
			Min
			Max
			Upper
			Lower
			Negate
			EmptyStrToNull
			None
		End Enum

		Public Property Column() As BaseColumn
			Get
				Return Me._Column
			End Get
			Set(ByVal Value As BaseColumn)
				Me._Column = Value
			End Set
		End Property

		Public Property AliasInfo() As IdentifierAliasInfo
			Get
				Return Me._AliasInfo
			End Get
			Set(ByVal Value As IdentifierAliasInfo)
				Me._AliasInfo = Value
			End Set
		End Property

		Public Property Operation() As OperationType
			Get
				Return Me._Operation
			End Get
			Set(ByVal Value As OperationType)
				Me._Operation = Value

			End Set
		End Property

		''' <summary>
		''' Only these five members count as aggregates; every other member returns False.
		''' </summary>
		Public Function IsStatisticsOperation() As Boolean
			Select Case Me.Operation
				Case SqlBuilderColumnOperation.OperationType.Average, _
				SqlBuilderColumnOperation.OperationType.Count, _
				SqlBuilderColumnOperation.OperationType.Max, _
				SqlBuilderColumnOperation.OperationType.Min, _
				SqlBuilderColumnOperation.OperationType.Sum
					Return True
				Case Else
					Return False
			End Select
		End Function
	End Class

#End Region

#Region " SignedInUserFilter "

	''' <summary>
	''' Matches a column against the user reported by DataAccessSettings.Current, checking both the
	''' id and the name; the user is read each time Resolve runs, not when the filter is built.
	''' </summary>
	<Serializable()> _
	Public Class SignedInUserFilter
		Inherits BaseFilter

		Public Sub New()
		End Sub
		''' <summary>
		''' A non-null table alias is wrapped in an IdentifierAliasInfo with only the table part
		''' set; Nothing leaves AliasInfo as Nothing.
		''' </summary>
		<Obsolete("This constructor will be removed from future versions. Use an overloaded version instead.")> _
		Public Sub New(ByVal column As BaseColumn, ByVal columnTableAlias As String, ByVal op As ComparisonOperator, ByVal bIsCaseSensitive As Boolean)
			Me.New(column, CType(Nothing, IdentifierAliasInfo), op, bIsCaseSensitive)
			If Not IsNothing(columnTableAlias) Then
				Me.AliasInfo = New IdentifierAliasInfo(columnTableAlias, Nothing)
			End If
		End Sub

		''' <summary>
		''' Assigns through the property setters, so the column check applies and change events fire
		''' for any value that differs from the defaults.
		''' </summary>
		Public Sub New(ByVal column As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo, ByVal op As ComparisonOperator, ByVal bIsCaseSensitive As Boolean)
			MyClass.New()
			Me.Column = column
			Me.AliasInfo = aliasInfo
			Me.Operator = op
			Me.IsCaseSensitive = bIsCaseSensitive
		End Sub

		Private _Column As BaseColumn
		Public Property Column() As BaseColumn
			Get
				Return _Column
			End Get
			Set(ByVal Value As BaseColumn)
				' Rejects subclasses of ClobColumn; IsSubclassOf is False for the type itself, so
				' an instance of exactly ClobColumn passes.
				If Not IsNothing(Value) AndAlso Value.GetType.IsSubclassOf(GetType(ClobColumn)) Then
					Throw New ArgumentOutOfRangeException("value", Value, Nothing)
				End If
				' While the stored column is Nothing any assignment raises the event, even another
				' Nothing; otherwise the event fires only when Equals reports a different column.
				If IsNothing(Me._Column) OrElse Not Me._Column.Equals(Value) Then
					Me._Column = Value
					RaiseFilterChanged()
				End If
			End Set
		End Property

		Private _AliasInfo As IdentifierAliasInfo
		Public Property AliasInfo() As IdentifierAliasInfo
			Get
				Return Me._AliasInfo
			End Get
			Set(ByVal Value As IdentifierAliasInfo)
				' Nothing replacing Nothing is the only null case that does nothing; switching to
				' or from Nothing always raises FilterChanged.
				If IsNothing(Me._AliasInfo) AndAlso IsNothing(Value) Then
					Exit Property
				End If
				If Me._AliasInfo Is Nothing OrElse Value Is Nothing OrElse Not Me._AliasInfo.Equals(Value) Then
					Me._AliasInfo = Value
					RaiseFilterChanged()
				End If
			End Set
		End Property

		Private _ComparisonOperator As ComparisonOperator = ComparisonOperator.Equals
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

		Private _IsCaseSensitive As Boolean = False
		Public Property IsCaseSensitive() As Boolean
			Get
				Return Me._IsCaseSensitive
			End Get
			Set(ByVal Value As Boolean)
				If _IsCaseSensitive <> Value Then
					_IsCaseSensitive = Value
					RaiseFilterChanged()
				End If
			End Set
		End Property

		''' <summary>
		''' A disabled filter returns an empty FilterExpression; otherwise the resolved compound
		''' filter produces the SQL.
		''' </summary>
		Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
			If Not Me.Enabled Then
				Return New FilterExpression
			End If

			Dim filter As BaseFilter = Me.Resolve
			Return filter.ToSql(generationArgs, joinList)
		End Function

		''' <summary>
		''' Builds an OR of two ColumnValueFilter conditions with the same column, operator and
		''' alias object: column compared with the signed-in id, or column compared with the
		''' signed-in name. Both branches share this filter's AliasInfo instance instead of copies.
		''' </summary>
		Protected Friend Overrides Function Resolve() As BaseFilter
			Dim settings As DataAccessSettings = DataAccessSettings.Current
			Dim userID As String = settings.SignedInUserId
			Dim userName As String = settings.SignedInUserName

			'create an OR filter , such that 
			'given any column, IF its value equals the signed in user
			'"OR'ed with", IF value equals the signed in user NAME.
			Dim compound As CompoundFilter = New CompoundFilter(CompoundFilter.CompoundingOperators.Or_Operator)

			Dim cvFilterId As ColumnValueFilter = New ColumnValueFilter(Me.Column, userID, Me.Operator, False, AliasInfo)
			compound.AddFilter(cvFilterId)

			Dim cvFilterName As ColumnValueFilter = New ColumnValueFilter(Me.Column, userName, Me.Operator, False, AliasInfo)
			compound.AddFilter(cvFilterName)

			Return compound.Resolve
		End Function

		''' <summary>
		''' Returns False unconditionally; the concrete condition exists only after Resolve.
		''' </summary>
		Protected Friend Overrides Function IsResolved() As Boolean
			Return False
		End Function

		''' <summary>
		''' Compares table names through invariant uppercase, so case is ignored; Column must be
		''' set, or reading its TableDefinition throws a NullReferenceException.
		''' </summary>
		Protected Friend Overrides Function IsFilterForTable(ByVal table As TableDefinition) As Boolean
			If table Is Nothing Then
				Throw New ArgumentNullException("table")
			End If

			If Not StringUtils.InvariantUCase(Me.Column.TableDefinition.Name).Equals(StringUtils.InvariantUCase(table.Name)) Then
				Return False
			Else
				Return True
			End If
		End Function

		''' <summary>
		''' Rebuilds the filter from the element that SerializeToXml writes. Enum.Parse is called
		''' with ignoreCase False, so the operator text must match a ComparisonOperator member
		''' exactly, while Boolean.Parse accepts True or False in any case. Enabled is written
		''' straight to the field, so no change event fires for it.
		''' </summary>
		Shared Function DeSerializeFromXml(ByVal myElementStr As String) As SignedInUserFilter
			Dim myElement As XmlElement
			myElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)

			Dim col As BaseColumn
			Dim cAlias As IdentifierAliasInfo
			col = XmlDataObjectDefinition.DeserializeColumnFromXmlElement(myElement("Col"))

			Dim sColAliasName As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_COLUMN_ALIAS)
			Dim sColTableAliasName As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_COLUMN_TABLE_ALIAS)

			Dim sEnabled As String = myElement.GetAttribute("enabled")
			Dim bEnabled As Boolean = CBool(sEnabled)
			Dim sOperator As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_OPERATOR)
			Dim sIsCaseSensitive As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_CASE_SENSITIVE)
			' An alias object is always created, even when both alias strings are empty, so a
			' deserialized filter never has AliasInfo Nothing.
			cAlias = New IdentifierAliasInfo
			cAlias.CurrentColumnAlias = sColAliasName
			cAlias.CurrentTableAlias = sColTableAliasName
			Dim filter = New SignedInUserFilter(col, cAlias, CType([Enum].Parse(GetType(ComparisonOperator), sOperator, False), ComparisonOperator), Boolean.Parse(sIsCaseSensitive))
			filter._Enabled = bEnabled
			Return filter

		End Function

		''' <summary>
		''' Writes the filter-type and enabled attributes, then the column, column alias, table
		''' alias, operator name and case flag as children; a Nothing AliasInfo is written as two
		''' empty strings.
		''' </summary>
		Public Overrides Function SerializeToXml(ByVal name As String) As System.Xml.XmlElement
			Dim columnElem As XmlElement
			Dim colAliasElem As XmlElement
			Dim colTableAliasElem As XmlElement
			Dim operatorElem As XmlElement
			Dim isCaseSensitiveElem As XmlElement

			Dim retElem As XmlElement
			retElem = XmlDataObjectDefinition.MakeXmlElementNode(name)
			retElem.SetAttribute(IML_ATTRIBUTE_FILTER_TYPE, FILTER_TYPE_SIGNED_ID_USER)
			' The Boolean becomes "True" or "False" here, which CBool reads back on
			' deserialization.
			retElem.SetAttribute("enabled", _Enabled)

			Dim colAliasName As String = ""    ' current column
			Dim colTableAliasName As String = ""    ' current table
			If Me.AliasInfo IsNot Nothing Then
				colAliasName = Me.AliasInfo.CurrentColumnAlias
				colTableAliasName = Me.AliasInfo.CurrentTableAlias
			End If
			columnElem = XmlDataObjectDefinition.SerializeColumnToXmlElement(Me._Column)
			colAliasElem = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COLUMN_ALIAS, colAliasName)
			colTableAliasElem = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COLUMN_TABLE_ALIAS, colTableAliasName)
			operatorElem = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_OPERATOR, Me._ComparisonOperator.ToString)
			isCaseSensitiveElem = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_CASE_SENSITIVE, Me._IsCaseSensitive.ToString)

			retElem.AppendChild(columnElem)
			retElem.AppendChild(colAliasElem)
			retElem.AppendChild(colTableAliasElem)
			retElem.AppendChild(operatorElem)
			retElem.AppendChild(isCaseSensitiveElem)

			Return retElem
		End Function

		''' <summary>
		''' Updates an existing alias object in place, so anything else holding that same
		''' IdentifierAliasInfo sees the change and no FilterChanged fires; the Else path raises it
		''' through the AliasInfo setter.
		''' </summary>
		Protected Friend Overrides Sub SetTableAlias(ByVal tableALias As String)
			If Me.AliasInfo IsNot Nothing Then
				Me.AliasInfo.CurrentTableAlias = tableALias
			Else
				Me.AliasInfo = New IdentifierAliasInfo
				Me.AliasInfo.CurrentTableAlias = tableALias
			End If
		End Sub

	End Class

#End Region

#Region " SearchFilter "

	''' <summary>
	''' Free-text search: each search string is tried against each column, and a row matches when
	''' any pair matches. The two Must flags choose the comparison used in Resolve.
	''' </summary>
	<Serializable()> _
	Public Class SearchFilter
		Inherits BaseFilter

		''' <summary>
		''' Element names for the three flags and the search-string list in XML.
		''' </summary>
		Public Const IML_IS_CASE_SENSITIVE As String = "CaseSens"
		Public Const IML_IS_MUST_START_WITH As String = "MustStrtW"
		Public Const IML_IS_MUST_END_WITH As String = "MustEndW"
		Public Const IML_TAG_SEARCH_STRINGS As String = "SrchStrs"
		Public Const IML_TAG_SEARCH_STRING As String = "SrchStr"

		Private _IsCaseSensitive As Boolean = False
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
		Private _IsMustStartWith As Boolean = False
		Public Property IsMustStartWith() As Boolean
			Get
				Return _IsMustStartWith
			End Get
			Set(ByVal Value As Boolean)
				If _IsMustStartWith <> Value Then
					_IsMustStartWith = Value
					RaiseFilterChanged()
				End If
			End Set
		End Property
		Private _IsMustEndWith As Boolean = False
		Public Property IsMustEndWith() As Boolean
			Get
				Return _IsMustEndWith
			End Get
			Set(ByVal Value As Boolean)
				If _IsMustEndWith <> Value Then
					_IsMustEndWith = Value
					RaiseFilterChanged()
				End If
			End Set
		End Property

		''' <summary>
		''' Sets the flags through the properties, so FilterChanged fires for each flag passed as
		''' True.
		''' </summary>
		Public Sub New(ByVal bIsCaseSensitive As Boolean, ByVal bIsMustStartWith As Boolean, ByVal bIsMustEndWith As Boolean)
			Me.IsCaseSensitive = bIsCaseSensitive
			Me.IsMustStartWith = bIsMustStartWith
			Me.IsMustEndWith = bIsMustEndWith
		End Sub

		''' <summary>
		''' Null arrays are ignored, but each element passes through AddColumn or AddSearchStr and
		''' their checks, so a null column, a ClobColumn or DateColumn subclass, or a null string
		''' throws.
		''' </summary>
		Public Sub New(ByVal bIsCaseSensitive As Boolean, ByVal bIsMustStartWith As Boolean, ByVal bIsMustEndWith As Boolean, ByVal columns As BaseColumn(), ByVal searchStrings As String())
			Me.New(bIsCaseSensitive, bIsMustStartWith, bIsMustEndWith)

			If Not IsNothing(columns) Then
				For Each col As BaseColumn In columns
					Me.AddColumn(col)
				Next
			End If
			If Not IsNothing(searchStrings) Then
				For Each searchStr As String In searchStrings
					Me.AddSearchStr(searchStr)
				Next
			End If
		End Sub

		Public Sub New()
			MyClass.New(False, False, False)
		End Sub

		''' <summary>
		''' Search strings and columns in insertion order; duplicates are kept and each one adds
		''' more OR branches in Resolve.
		''' </summary>
		Dim _SearchStrings As ArrayList = New ArrayList
		Dim _Columns As ArrayList = New ArrayList

		''' <summary>
		''' Nothing is rejected but an empty string is accepted.
		''' </summary>
		Public Sub AddSearchStr(ByVal searchStr As String)
			If IsNothing(searchStr) Then
				Throw New ArgumentNullException()
			End If
			_SearchStrings.Add(searchStr)
			RaiseFilterChanged()
		End Sub

		Public Sub RemoveAllSearchStrings()
			_SearchStrings.Clear()
			RaiseFilterChanged()
		End Sub

		''' <summary>
		''' Returns a new array on each call; Resolve and SerializeToXml iterate these copies.
		''' </summary>
		Public Function GetSearchStrings() As String()
			Return CType(_SearchStrings.ToArray(GetType(String)), String())
		End Function

		Public Function GetSearchStringsCount() As Integer
			Return _SearchStrings.Count
		End Function

		''' <summary>
		''' Rejects Nothing and subclasses of ClobColumn or DateColumn; each accepted column raises
		''' FilterChanged.
		''' </summary>
		Public Sub AddColumn(ByVal column As BaseColumn)
			If IsNothing(column) Then
				Throw New ArgumentNullException()
			End If
			' if it's a CLOB column, don't add it
			If column.GetType.IsSubclassOf(GetType(ClobColumn)) OrElse column.GetType.IsSubclassOf(GetType(DateColumn)) Then
				Throw New ArgumentOutOfRangeException("column", column, Nothing)
			End If

			_Columns.Add(column)
			RaiseFilterChanged()
		End Sub

		''' <summary>
		''' Returns a new array on each call; Resolve and IsFilterForTable iterate these copies.
		''' </summary>
		Public Function GetColumns() As BaseColumn()
			Return CType(_Columns.ToArray(GetType(BaseColumn)), BaseColumn())
		End Function

		Public Function GetColumnCount() As Integer
			Return _Columns.Count
		End Function

		''' <summary>
		''' A disabled filter returns an empty FilterExpression; otherwise the OR filter built by
		''' Resolve produces the SQL.
		''' </summary>
		Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
			If Not Enabled Then
				Return New FilterExpression
			End If

			Dim filter As BaseFilter = Me.Resolve
			Return filter.ToSql(generationArgs, joinList)
		End Function

		''' <summary>
		''' Produces one ColumnValueFilter branch per column and string pair, joined by OR; 2
		''' columns and 3 strings give 6 branches. With no columns or no strings the compound filter
		''' is resolved with no branches.
		''' </summary>
		Protected Friend Overrides Function Resolve() As BaseFilter

			Dim filter As CompoundFilter
			Dim column As BaseColumn
			Dim cvFilter As ColumnValueFilter

			Dim columnOp As BaseFilter.ComparisonOperator
			' Both flags give Equals and neither gives Contains. For example, with only
			' IsMustStartWith and the string "ab", values must begin with "ab"; with both flags
			' the whole value must equal "ab".
			If Me.IsMustStartWith AndAlso Me.IsMustEndWith Then
				columnOp = BaseFilter.ComparisonOperator.Equals
			ElseIf Me.IsMustStartWith Then
				columnOp = BaseFilter.ComparisonOperator.Starts_With
			ElseIf Me.IsMustEndWith Then
				columnOp = BaseFilter.ComparisonOperator.Ends_With
			Else
				columnOp = BaseFilter.ComparisonOperator.Contains
			End If

			' One template is reused: its column and value are overwritten on each pass, which is
			' why each branch is added as a clone rather than as the template itself.
			cvFilter = New ColumnValueFilter(Nothing, Nothing, columnOp, True)
			cvFilter.IsCaseSensitive = Me.IsCaseSensitive

			filter = New CompoundFilter(CompoundFilter.CompoundingOperators.Or_Operator)
			Dim searchString As String
			Dim i As Integer = 0
			For Each column In Me.GetColumns
				cvFilter.Column = column
				For Each searchString In Me.GetSearchStrings
					cvFilter.ColumnValue = searchString
					filter.AddFilter(CType(cvFilter.Clone, BaseFilter))
				Next
			Next
			Return filter.Resolve
		End Function

		Protected Friend Overrides Function IsResolved() As Boolean
			Return False
		End Function

		''' <summary>
		''' True only when every search column belongs to the given table, comparing names without
		''' regard to case; with no columns it returns True.
		''' </summary>
		Protected Friend Overrides Function IsFilterForTable(ByVal table As TableDefinition) As Boolean
			If table Is Nothing Then
				Throw New ArgumentNullException("table")
			End If

			Dim column As BaseColumn
			For Each column In Me.GetColumns
				If Not StringUtils.InvariantUCase(column.TableDefinition.Name).Equals(StringUtils.InvariantUCase(table.Name)) Then
					Return False
				End If
			Next
			Return True
		End Function

		''' <summary>
		''' Flags are written to the backing fields, bypassing the setters, so they raise no events;
		''' columns and strings go through AddColumn and AddSearchStr, which apply their checks and
		''' raise FilterChanged. Null columns are skipped first.
		''' </summary>
		Shared Function DeSerializeFromXml(ByVal myElementStr As String) As SearchFilter
			Dim myElement As XmlElement
			myElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)

			Dim sEnabled As String = myElement.GetAttribute("enabled")
			Dim bEnabled As Boolean = CBool(sEnabled)

			Dim filter As SearchFilter = New SearchFilter
			filter._IsCaseSensitive = CBool(XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_IS_CASE_SENSITIVE))
			filter._IsMustStartWith = CBool(XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_IS_MUST_START_WITH))
			filter._IsMustEndWith = CBool(XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_IS_MUST_END_WITH))
			filter._Enabled = bEnabled

			Dim lstcolumns As BaseColumn()
			Dim column As BaseColumn
			lstcolumns = XmlDataObjectDefinition.DeserializeColumnsFromXmlElement(myElement("Cols"))
			For Each column In lstcolumns
				If Not IsNothing(column) Then
					filter.AddColumn(column)
				End If
			Next

			Dim vals As String() = XmlDataObjectDefinition.DeserializeStringsFromXmlElement(myElement, IML_TAG_SEARCH_STRINGS, IML_TAG_SEARCH_STRING)
			Dim val As String
			For Each val In vals
				filter.AddSearchStr(val)
			Next
			Return filter
		End Function

		''' <summary>
		''' Writes the filter-type and enabled attributes, then the three flags, the columns and the
		''' search strings as children in that order.
		''' </summary>
		Public Overrides Function SerializeToXml(ByVal name As String) As System.Xml.XmlElement
			Dim retElem As XmlElement
			retElem = XmlDataObjectDefinition.MakeXmlElementNode(name)
			retElem.SetAttribute(IML_ATTRIBUTE_FILTER_TYPE, FILTER_TYPE_SEARCH)
			retElem.SetAttribute("enabled", _Enabled)

			Dim isCaseSensitiveElem As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_IS_CASE_SENSITIVE, Me._IsCaseSensitive)
			Dim isMustStartWithElem As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_IS_MUST_START_WITH, Me._IsMustStartWith)
			Dim isMustEndWithElem As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_IS_MUST_END_WITH, Me._IsMustEndWith)

			Dim colsElem As XmlElement = XmlDataObjectDefinition.SerializeColumnsToXmlElement(Me.GetColumns())
			Dim valsElem As XmlElement = XmlDataObjectDefinition.SerializeStringsToXmlElement(GetSearchStrings, IML_TAG_SEARCH_STRINGS, IML_TAG_SEARCH_STRING)

			retElem.AppendChild(isCaseSensitiveElem)
			retElem.AppendChild(isMustStartWithElem)
			retElem.AppendChild(isMustEndWithElem)
			retElem.AppendChild(colsElem)
			retElem.AppendChild(valsElem)
			Return retElem
		End Function

		Protected Friend Overrides Sub SetTableAlias(ByVal tableALias As String)
			' no change -- there is no info about table alias in this filter
		End Sub

	End Class

#End Region

End Namespace
