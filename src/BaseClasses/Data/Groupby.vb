Imports System.Text
Imports System.Xml
Imports System.Collections
Imports System.Collections.Generic
Imports BaseClasses.Data.SqlProvider

Namespace BaseClasses.Data
	'IML Copy start
	''' <summary>
	''' GroupBy implemented the SqlBuilder class
	''' Represents one or more Group By columns
	''' </summary>
	<Serializable()> _
	Public Class GroupBy
		Inherits BaseSqlBuilder
		Implements ICloneable

		Public Const IML_TAG_EXPAND_FOREIGN_KEY_COLUMNS As String = "ExpFKCols"
		Public Const IML_TAG_IS_CASE_SENSITIVE As String = "CaseSens"

		Private bExpandForeignKeyColums As Boolean = False
		Private bIsCaseInSensitive As Boolean = False
		''' <summary>
		''' Get/Set the boolean flag which indicates if the group by columns should be expanded
		''' </summary>
		Public Property ExpandForeignKeyColums() As Boolean
			Get

				Return Me.bExpandForeignKeyColums

			End Get
			Set(ByVal value As Boolean)

				Me.bExpandForeignKeyColums = value

			End Set
		End Property

		''' <summary>
		''' Get/Set the boolean flag which indicates if the group by column string value comparisons should be case insensitive
		''' </summary>
		Public Property IsCaseInSensitive() As Boolean
			Get

				Return Me.bIsCaseInSensitive

			End Get
			Set(ByVal value As Boolean)

				Me.bIsCaseInSensitive = value

			End Set
		End Property

		''' <summary>
		''' Internal use so we can sort the collection of columns
		''' </summary>
		Private groupColumns As New ArrayList()

		''' <summary>
		''' Return the group by columns as an array.  This is a copy of the live list,
		''' so changing it will not affect this object.
		''' </summary>
		Public ReadOnly Property Items() As GroupByItem()
			Get
				' The array is new, but its elements are the same GroupByItem instances held here.
				Dim arr As GroupByItem() = CType(groupColumns.ToArray(GetType(Global.BaseClasses.Data.GroupByItem)), GroupByItem())
				Return arr
			End Get
		End Property

		''' <summary>
		''' Constructor for GroupBy
		''' </summary>
		Public Sub New(ByVal bExpandForeignKeyColums As Boolean, ByVal bIsCaseInSensitive As Boolean)
			MyBase.New()

			Me.ExpandForeignKeyColums = bExpandForeignKeyColums
			Me.IsCaseInSensitive = bIsCaseInSensitive
		End Sub

		''' <summary>
		''' Adds a column to the list of group by columns.
		''' </summary>
		Public Sub AddColumn(ByVal col As BaseColumn)
			Dim item As New GroupByItem(col)
			groupColumns.Add(item)
		End Sub

		''' <summary>
		''' Adds a column to the list of group by columns.  This command is the same as AddColumn.
		''' </summary>
		Public Sub Add(ByVal col As BaseColumn)
			Dim item As New GroupByItem(col)
			groupColumns.Add(item)
		End Sub

		''' <summary>
		''' Adds a column to the list of group by columns.
		''' </summary>
		Public Sub AddColumn(ByVal col As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo)
			Dim item As New GroupByItem(col, aliasInfo)
			groupColumns.Add(item)
		End Sub

		''' <summary>
		''' Adds a column to the list of group by columns.  This command is the same as AddColumn.
		''' </summary>
		Public Sub Add(ByVal col As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo)
			Dim item As New GroupByItem(col, aliasInfo)
			groupColumns.Add(item)
		End Sub

		''' <summary>
		''' Search the list, return the GroupByItem object whose column matches the argument.
		''' </summary>
		Public Overloads Function GetColumn(ByVal col As BaseColumn, ByVal tableAlias As String) As GroupByItem
			If (col Is Nothing) Then
				Return Nothing
			End If

			For Each item As GroupByItem In groupColumns
				If (BaseColumn.Equals(item.Column, col)) Then
					' An empty tableAlias matches an item with no alias info or an empty
					' CurrentTableAlias. A non-empty tableAlias needs an exact alias match. The
					' first item that fits wins.
					If (String.IsNullOrEmpty(tableAlias) AndAlso (item.AliasInfo Is Nothing OrElse String.IsNullOrEmpty(item.AliasInfo.CurrentTableAlias))) Then
						Return item
					End If
					If (item.AliasInfo IsNot Nothing AndAlso item.AliasInfo.CurrentTableAlias = tableAlias) Then
						Return item
					End If
				End If
			Next
			Return Nothing
		End Function

		''' <summary>
		''' Search the list, return the GroupByItem object whose column matches the argument.
		''' </summary>
		Public Overloads Function GetColumn(ByVal col As BaseColumn) As GroupByItem
			If (col Is Nothing) Then
				Return Nothing
			End If

			For Each item As GroupByItem In groupColumns
				' Alias info is ignored, so the first entry for the column is returned even when
				' it was added under several table aliases.
				If (BaseColumn.Equals(item.Column, col)) Then
					Return item
				End If
			Next
			Return Nothing
		End Function

		''' <summary>
		''' Search the list for the column, return the matching item if it is in the list.
		''' </summary>
		Public Function Find(ByVal col As BaseColumn) As GroupByItem
			If (col Is Nothing) Then
				Return Nothing
			End If

			For Each item As GroupByItem In groupColumns
				If (BaseColumn.Equals(item.Column, col)) Then
					Return item
				End If
			Next
			Return Nothing
		End Function

		''' <summary>
		''' Add all columns from a passed in GroupBy object to this GroupBy object
		''' </summary>
		Public Sub AddColumns(ByVal cols As GroupBy)
			For Each item As GroupByItem In cols.groupColumns
				' The same GroupByItem instances are now held by both objects, so changing an
				' item's alias info affects both.
				groupColumns.Add(item)
			Next
		End Sub

		''' <summary>
		''' Remove all of the group columns
		''' </summary>
		Public Sub RemoveAllColumns()
			groupColumns.Clear()
		End Sub

		''' <summary>
		''' Reset the GroupBy.  Remove all of the columns in the list.
		''' </summary>
		Public Sub Reset()
			groupColumns.Clear()
		End Sub

		''' <summary>
		''' Returns the sql for this group by object.
		''' </summary>
		Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByVal joinList As TableJoinList) As String
			Return GenSql(generationArgs, joinList, groupColumns, bExpandForeignKeyColums, bIsCaseInSensitive)
		End Function

		''' <summary>
		''' Resolves a GroupBy object to another group by object. In the case of GroupBy using FK column which expands
		''' to all the display columns, it will add all those columns.
		''' </summary>
		Protected Friend Overrides Function Resolve(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByVal joinList As TableJoinList) As BaseSqlBuilder
			' The resolved object has ExpandForeignKeyColums False, so resolving it again returns
			' it unchanged.
			If Me.ExpandForeignKeyColums = False Then
				' Nothing to be done
				Return Me
			End If

			Dim resolvedGroupBy As New GroupBy(False, Me.IsCaseInSensitive)

			For Each grpBy As GroupByItem In groupColumns
				Dim col As BaseColumn = grpBy.Column
				' Expansion needs an expandable single-column foreign key and IsApplyDisplayAs on
				' the column. Without a joinList nothing is expanded and the column is kept as is.
				Dim bExpandsToDisplayColumns As Boolean = col.TableDefinition.IsExpandableNonCompositeForeignKey(col)
				If Not (col.IsApplyDisplayAs) Then
					bExpandsToDisplayColumns = False
				End If

				If (ExpandForeignKeyColums AndAlso bExpandsToDisplayColumns AndAlso joinList IsNot Nothing) Then
					Dim fk As ForeignKey = col.TableDefinition.GetExpandableNonCompositeForeignKey(col)
					Dim parentCol As BaseColumn = fk.GetParentColumn(col)

					' We need to set aliasInfo.CurrentTableAlias to fkTableAlias. To make Null Display column to work right.
					Dim fkTableAlias As String = BaseTable.GetUniqueTableAlias(col)
					Dim aliasInfo As New IdentifierAliasInfo
					aliasInfo.CurrentTableAlias = fkTableAlias
					Dim join As New ColumnJoinFilter(col, Nothing, parentCol, aliasInfo, BaseFilter.ComparisonOperator.EqualsTo, True)
					join.JoinMode = BaseFilter.JoinType.LeftOuter
					' Called for its effect on joinList, which gets the left outer join to the
					' parent table; the returned text is discarded.
					join.ToSql(generationArgs, joinList)

					Dim displayCols() As BaseColumn = fk.GetPrimaryKeyDisplayColumns()

					'Add full expand groupby
					For i As Integer = 0 To displayCols.Length - 1
						Dim dc As BaseColumn = displayCols(i)

						' IsValuesSortable takes care of the case of CLOB columns or foreign key lookups to tables which contain LOB fields.
						If (dc.IsValuesSortable(generationArgs.Adapter.AdapterMetaData)) Then
							aliasInfo = New IdentifierAliasInfo
							aliasInfo.CurrentTableAlias = fkTableAlias
							resolvedGroupBy.AddColumn(dc, aliasInfo)
						End If
					Next
				Else
					' Columns that are not expanded keep their original alias info.
					resolvedGroupBy.AddColumn(grpBy.Column, grpBy.AliasInfo)
				End If
			Next

			Return resolvedGroupBy
		End Function

		''' <summary>
		''' Returns the sql used for the Group By statement.
		''' </summary>
		Private Shared Function GenSql(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByVal joinLIst As TableJoinList, ByRef columns As ArrayList, ByRef bExpandForeignKeyColums As Boolean, ByRef bIsCaseInSensitive As Boolean) As String
			Dim GroupBycode As New StringBuilder("")

			Dim processedColumns As New ArrayList(columns.Count)
			For Each grpBy As GroupByItem In columns
				Dim col As BaseColumn = grpBy.Column
				' Contains compares columns with Equals and ignores alias info, so a column added
				' twice, even under different table aliases, is written only once, at its first
				' position.
				Dim bColHasBeenProcessedAlready As Boolean = processedColumns.Contains(col)
				If (Not (bColHasBeenProcessedAlready)) Then
					processedColumns.Add(col)
					' The separator goes before every column but the first, so an empty list gives
					' an empty string.
					If (GroupBycode.Length > 0) Then
						GroupBycode.Append(", ")
					End If

					Dim encoded As String
					' Only StringColumn values get the upper-case operation; other column types
					' group unchanged.
					If (bIsCaseInSensitive AndAlso TypeOf col Is StringColumn) Then
						encoded = generationArgs.Encoder.Encode(col, grpBy.AliasInfo, SqlBuilderColumnOperation.OperationType.Upper, generationArgs.Adapter)
					Else
						encoded = generationArgs.Encoder.Encode(col, grpBy.AliasInfo, SqlBuilderColumnOperation.OperationType.None, generationArgs.Adapter)
					End If
					GroupBycode.Append(String.Format("{0}", encoded))
				End If
			Next

			Return GroupBycode.ToString

		End Function


		''' <summary>
		''' Converts an xml string into a Group By object.
		''' </summary>
		Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As GroupBy
			Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)

			Dim bExpandForeignKeyColums As Boolean = CBool(XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_EXPAND_FOREIGN_KEY_COLUMNS))
			' The CaseSens element carries the IsCaseInSensitive value, the same way
			' SerializeToXml writes it.
			Dim bIsCaseInSensitive As Boolean = CBool(XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_IS_CASE_SENSITIVE))

			Dim myGroupBy As New GroupBy(bExpandForeignKeyColums, bIsCaseInSensitive)

			Dim col As GroupByItem()
			col = XmlDataObjectDefinition.DeserializeGroupByColumnsFromXmlElement(myElement.Item("GrpCols"))

			' Only the column is copied into the new object, so alias info is lost. Nothing
			' entries are skipped.
			For Each item As GroupByItem In col
				If Not (IsNothing(item)) Then
					myGroupBy.AddColumn(item.Column)
				End If
			Next
			Return myGroupBy
		End Function

		''' <summary>
		''' Convert an xml string to a groupby object.
		''' </summary>
		Public Shared Function FromXmlString(ByVal myElementStr As String) As GroupBy
			Return GroupBy.DeSerializeFromXml(myElementStr)
		End Function

		''' <summary>
		''' Produces an xml representation of this object, uses the standard serialization format.
		''' </summary>
		Public Overrides Function SerializeToXml(ByVal name As String) As XmlElement
			' <GRPBY>
			'   <GRPCOL>
			'     <COL tbl="" var=""/>
			'   </GRPCOL>
			' </GRPBY>
			'
			Dim groupBy As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
			groupBy.SetAttribute(IML_ATTRIBUTE_SELECT_TYPE, SELECT_TYPE_GROUP_BY_COLUMNS)
			' CStr writes True or False, which CBool reads back in DeSerializeFromXml.
			Dim childElement1 As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_EXPAND_FOREIGN_KEY_COLUMNS, CStr(bExpandForeignKeyColums))
			Dim childElement2 As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_IS_CASE_SENSITIVE, CStr(bIsCaseInSensitive))
			Dim groupByCols As XmlElement = XmlDataObjectDefinition.SerializeGroupByColumnsToXmlElement(CType(groupColumns.ToArray(GetType(GroupByItem)), GroupByItem()))
			groupBy.AppendChild(childElement1)
			groupBy.AppendChild(childElement2)
			groupBy.AppendChild(groupByCols)
			Return groupBy
		End Function

		''' <summary>
		''' Produces a string from this object.  Uses the standard serialization format.
		''' </summary>
		Public Function ToXmlString() As String
			' DeSerializeFromXml reads only the child elements, so this fixed element name is
			' never checked.
			Return Me.SerializeToXml("Name").OuterXml
		End Function

		''' <summary>
		''' Creates a copy of this object.
		''' </summary>
		Public Function Clone() As Object Implements ICloneable.Clone
			Dim groupBy As New GroupBy(Me.ExpandForeignKeyColums, Me.IsCaseInSensitive)

			Dim item As GroupByItem
			For Each item In Me.groupColumns
				' Only the column is copied, so the clone's items have no alias info.
				groupBy.AddColumn(item.Column)
			Next
			Return groupBy
		End Function

		''' <summary>
		''' Test this Group By for equality against another Group By (Obj1=Obj2)
		''' </summary>
		Public Overloads Shared Function Equals(ByVal obj1 As GroupBy, ByVal obj2 As GroupBy) As Boolean
			' Two Nothing values are equal, and a Nothing obj1 never equals an instance. When obj1
			' exists, the instance Equals returns False for a Nothing obj2.
			If (IsNothing(obj1) AndAlso IsNothing(obj2)) Then
				Return True
			End If

			If IsNothing(obj1) Then
				Return False
			End If

			Return obj1.Equals(obj2)
		End Function

		''' <summary>
		''' Test this Group By for equality against another object
		''' </summary>
		Public Overrides Overloads Function Equals(ByVal obj As Object) As Boolean
			Try

				If (IsNothing(obj)) Then
					Return False
				End If

				If (Me Is obj) Then
					Return True
				End If

				If Not (Me.GetType.IsInstanceOfType(obj)) Then
					Return False
				End If

				Dim compareTo As GroupBy = CType(obj, GroupBy)

				If Not (Me.IsCaseInSensitive = compareTo.IsCaseInSensitive) Then
					Return False
				End If

				If Not (Me.ExpandForeignKeyColums = compareTo.ExpandForeignKeyColums) Then
					Return False
				End If

				' The hash covers only the two flags and the column count, so this is a quick
				' reject; the XML comparison below decides.
				If Not (Me.GetHashCode = compareTo.GetHashCode) Then
					Return False
				End If

				Dim myXmlElement As XmlElement = Me.SerializeToXml("abc")
				Dim otherXmlElement As XmlElement = compareTo.SerializeToXml("abc")

				If Not (myXmlElement.OuterXml = otherXmlElement.OuterXml) Then
					Return False
				End If

				Return True
			Catch
				' Any exception during the comparison counts as not equal.
				Return False
			End Try

		End Function

		''' <summary>
		''' Returns a hashcode for this Group By.
		''' </summary>
		Public Overrides Overloads Function GetHashCode() As Integer
			Try

				' VB turns the Booleans into text, so False, True and 3 columns give "FalseTrue3".
				' Equal objects always share a hash, but so does any list of the same length with
				' the same flags.
				Dim keyString As String = "" & IsCaseInSensitive & ExpandForeignKeyColums & groupColumns.Count
				Return keyString.GetHashCode()
			Catch
				Return -1 ' If GetHashCode fails, return -1
			End Try

		End Function

	End Class

	''' <summary>
	''' This class represents a column in a Group By object.
	''' </summary>
	<Serializable()> _
	Public Class GroupByItem

		''' <summary>
		''' Creates this object with the passed in column.
		''' </summary>
		Public Sub New(ByVal col As BaseColumn)
			' Items made this way carry no alias info.
			Me.New(col, Nothing)
		End Sub

		Public Sub New(ByVal col As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo)
			MyBase.New()
			Me.Column = col
			Me.AliasInfo = aliasInfo
		End Sub

		Private _col As BaseColumn

		''' <summary>
		''' Gets/Sets the column associated with this Group By item.
		''' </summary>
		Public Property Column() As BaseColumn
			Get
				Return _col
			End Get
			Set(ByVal Value As BaseColumn)
				_col = Value
			End Set
		End Property

		Private _AliasInfo As IdentifierAliasInfo
		Public Property AliasInfo() As IdentifierAliasInfo
			Get
				Return _AliasInfo
			End Get
			Set(ByVal Value As IdentifierAliasInfo)
				_AliasInfo = Value
			End Set
		End Property

		''' <summary>
		''' Converts an xml string into a GroupByItem object.
		''' </summary>
		Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As GroupByItem
			Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)

			' Only the Col child is read, so the item has no alias info.
			Dim col As BaseColumn = XmlDataObjectDefinition.DeserializeColumnFromXmlElement(myElement.Item("Col"))

			Dim myItem As New GroupByItem(col)

			Return myItem
		End Function

		''' <summary>
		''' Produces an xml representation of this object, uses the standard serialization format.
		''' </summary>
		Public Function SerializeToXml(ByVal name As String) As XmlElement
			' <GRPCOL>
			'     <COL tbl="" var=""/>
			' </GRPCOL>
			'
			Dim groupByItem As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
			' Only the column is written; alias info is not.
			Dim columnElement As XmlElement = XmlDataObjectDefinition.SerializeColumnToXmlElement(_col)
			groupByItem.AppendChild(columnElement)

			Return groupByItem
		End Function

	End Class
	'IML Copy end

	''' <summary>
	''' Identifier Alias info:
	''' Alias info structure to contain the information about the occurance of a particular column
	''' in the final sql.
	''' </summary>
	Public Class IdentifierAliasInfo
		Implements ICloneable

		Private _CurrentColumnAlias As String
		Private _CurrentTableAlias As String
		Private _ColumnOutputAlias As String

		Public Property CurrentColumnAlias() As String
			Get
				Return Me._CurrentColumnAlias
			End Get
			Set(ByVal value As String)
				Me._CurrentColumnAlias = value
			End Set
		End Property

		Public Property CurrentTableAlias() As String
			Get
				Return Me._CurrentTableAlias
			End Get
			Set(ByVal value As String)
				Me._CurrentTableAlias = value
			End Set
		End Property

		Public Property ColumnOutputAlias() As String
			Get
				Return Me._ColumnOutputAlias
			End Get
			Set(ByVal value As String)
				Me._ColumnOutputAlias = value
			End Set
		End Property

		Public Sub New()
		End Sub

		Public Sub New(ByVal currentTableAlias As String, ByVal currentColumnAlias As String)
			Me.New()

			Me.CurrentTableAlias = currentTableAlias
			Me.CurrentColumnAlias = currentColumnAlias
		End Sub

		''' <summary>
		''' Test this IdentifierAliasInfo for equality against another object
		''' </summary>
		Public Overrides Overloads Function Equals(ByVal obj As Object) As Boolean
			Try

				If (IsNothing(obj)) Then
					Return False
				End If

				If Not (Me.GetType.IsInstanceOfType(obj)) Then
					Return False
				End If

				Dim compareTo As IdentifierAliasInfo = CType(obj, IdentifierAliasInfo)

				' Check the table alias
				If Not (((IsNothing(Me.CurrentTableAlias) AndAlso IsNothing(compareTo.CurrentTableAlias)) OrElse Me.CurrentTableAlias = compareTo.CurrentTableAlias)) Then
					Return False
				End If

				' Check the column alias
				If Not (((IsNothing(Me.CurrentColumnAlias) AndAlso IsNothing(compareTo.CurrentColumnAlias)) OrElse Me.CurrentColumnAlias = compareTo.CurrentColumnAlias)) Then
					Return False
				End If

				' Check the output alias
				If Not (((IsNothing(Me.ColumnOutputAlias) AndAlso IsNothing(compareTo.ColumnOutputAlias)) OrElse Me.ColumnOutputAlias = compareTo.ColumnOutputAlias)) Then
					Return False
				End If

				Return True
			Catch
				Return False
			End Try

		End Function

		''' <summary>
		''' Returns a hashcode for this IdentifierAliasInfo.
		''' </summary>
		Public Overrides Overloads Function GetHashCode() As Integer
			Try
				' String + treats Nothing as empty, so Nothing and empty aliases hash alike, as
				' Equals requires. The values are joined without a separator, so "a","bc" and
				' "ab","c" collide; Equals tells them apart.
				Return (Me.CurrentTableAlias + Me.CurrentColumnAlias + Me.ColumnOutputAlias).GetHashCode()
			Catch
				Return -1 ' If GetHashCode fails, return -1
			End Try
		End Function

		''' <summary>
		''' Implements ICloneable
		''' </summary>
		Public Function Clone() As Object Implements System.ICloneable.Clone
			Dim res As New IdentifierAliasInfo
			res.CurrentTableAlias = Me.CurrentTableAlias
			res.CurrentColumnAlias = Me.CurrentColumnAlias
			res.ColumnOutputAlias = Me.ColumnOutputAlias
			Return res
		End Function
	End Class

End Namespace
