' Holds an ordered list of column operations for the select list of a query, and turns that list
' into SQL text, an expanded copy, XML or a clone. Callers fill the list through the AddColumn
' overloads or AddColumns, and may remove entries or change their statistics operations. Resolve
' and GenSql share the same foreign-key step: for each expandable non-composite foreign-key
' column, each registers a left outer join to the parent table in the shared TableJoinList. GenSql
' joins the encoded columns with " , " and can append a BINARY_CHECKSUM column when the table
' defines one.
Imports System.Xml
Imports BaseClasses.Data.SqlProvider

Namespace BaseClasses.Data
<Serializable()> _
Public Class SqlBuilderColumnSelection
	Inherits BaseSqlBuilder
	Implements ICloneable

	Public Sub New(ByVal bExpandForeignKeyColums As Boolean, ByVal bIsDistinct As Boolean)
		MyBase.New()
		Me.ExpandForeignKeyColums = bExpandForeignKeyColums
		Me.IsDistinct = bIsDistinct
	End Sub

#Region "Serialization Constants"

    Public Const IML_TAG_EXPAND_FOREIGN_KEY_COLUMNS As String = "ExpFKCols"
    Public Const IML_TAG_IS_DISTINCT As String = "Dstnct"

#End Region

#Region "Class Data Members"
	''' <summary>
	''' Backing field for ExpandForeignKeyColums; when True, Resolve builds an expanded copy and
	''' GenSql registers foreign-key joins.
	''' </summary>
	Private _ExpandForeignKeyColums As Boolean
	Private _IsDistinct As Boolean
	''' <summary>
	''' Entries are SqlBuilderColumnOperation objects, kept in the order they were added, and that
	''' order is the order of the generated select list; the initial capacity of 15 is only a sizing
	''' hint.
	''' </summary>
	Private selColumns As New ArrayList(15)
#End Region

#Region "Properties"

	Public Property ExpandForeignKeyColums() As Boolean
		Get
			Return _ExpandForeignKeyColums
		End Get
		Set(ByVal Value As Boolean)
            _ExpandForeignKeyColums = Value
		End Set
	End Property

	Public Property IsDistinct() As Boolean
		Get
			Return _IsDistinct
		End Get
		Set(ByVal Value As Boolean)
			_IsDistinct = Value
		End Set
	End Property


    Public ReadOnly Property Items() As SqlBuilderColumnOperation()
        Get
            ' ToArray copies the entries into a new typed array, so adding to or removing from
            ' that array leaves the selection unchanged, though the entries themselves are shared.
            Return DirectCast(selColumns.ToArray(GetType(SqlBuilderColumnOperation)), SqlBuilderColumnOperation())
        End Get
    End Property


#End Region

#Region "Methods"
    ' Additional ColumnSelection methods to select and access columns
    ' quick ADD column to selection
	Public Sub AddColumn(ByVal col As BaseColumn, ByVal operation As SqlBuilderColumnOperation.OperationType)
        Dim colOp As New SqlBuilderColumnOperation(col, operation)
        selColumns.Add(colOp)
    End Sub

    ''' <summary>
    ''' Appends the given entries as they are, without copying them and without checking for
    ''' duplicates.
    ''' </summary>
    Public Sub AddColumns(ByVal cols() As SqlBuilderColumnOperation)
        Dim colOp As SqlBuilderColumnOperation

        For Each colOp In cols
            selColumns.Add(colOp)
        Next
    End Sub

    ''' <summary>
    ''' Uses OperationType.None, so the column is selected plainly with no statistics operation.
    ''' </summary>
    Public Sub AddColumn(ByVal col As BaseColumn)
        AddColumn(col, SqlBuilderColumnOperation.OperationType.None)
    End Sub

    ' remove ALL columns from selection
    Public Sub RemoveAllColumns()
        selColumns.Clear()
    End Sub


	Public Sub AddColumn(ByVal col As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo, ByVal operation As SqlBuilderColumnOperation.OperationType)
        Dim colOp As New SqlBuilderColumnOperation(col, aliasInfo, operation)
        selColumns.Add(colOp)
    End Sub

	Public Sub AddColumn(ByVal col As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo)
		AddColumn(col, aliasInfo, SqlBuilderColumnOperation.OperationType.None)
    End Sub

    ''' <summary>
    ''' Returns the first entry whose column equals col, or Nothing when col is Nothing or no entry
    ''' matches.
    ''' </summary>
    Public Function GetColumn(ByVal col As BaseColumn) As SqlBuilderColumnOperation
        If col Is Nothing Then
            Return Nothing
        End If
		Dim colStatistic As SqlBuilderColumnOperation
        For Each colStatistic In selColumns
			If (BaseColumn.Equals(colStatistic.Column, col)) Then
				Return colStatistic
			End If
        Next
		Return Nothing
    End Function

    ''' <summary>
    ''' Returns only the columns, in selection order, so aliases and operations are not included.
    ''' </summary>
    Public Function GetColumnList() As ColumnList
        Dim myColumnList As New ColumnList

		Dim opSelList As SqlBuilderColumnOperation
		For Each opSelList In selColumns
            myColumnList.Add(opSelList.Column)
        Next
        Return myColumnList
    End Function


    ' remove from selection
    Public Sub RemoveColumn(ByVal col As BaseColumn)
        If col Is Nothing Then
            Return
        End If

		Dim colStatistic As SqlBuilderColumnOperation
		' Only the first matching entry is removed; Exit Sub right after Remove is needed because
		' the ArrayList enumerator would throw if the loop moved on after the list changed.
		For Each colStatistic In selColumns
			If (BaseColumn.Equals(colStatistic.Column, col)) Then
				selColumns.Remove(colStatistic)
                Exit Sub
            End If
        Next

    End Sub

	''' <summary>
	''' True as soon as any entry reports a statistics operation; an empty selection gives False.
	''' </summary>
	Public Function IsHasStatisticsOperations() As Boolean

		Dim colStatistic As SqlBuilderColumnOperation
		For Each colStatistic In selColumns
            If colStatistic.IsStatisticsOperation() = True Then
                Return True
            End If
        Next
        Return False
    End Function

	''' <summary>
	''' Only entries that already have a statistics operation are changed, so plain columns stay
	''' plain.
	''' </summary>
	Public Sub SetAllStatisticsOperations(ByVal operation As SqlBuilderColumnOperation.OperationType)
		Dim colStatistic As SqlBuilderColumnOperation
		For Each colStatistic In selColumns
			If (colStatistic.IsStatisticsOperation() = True) Then
				colStatistic.Operation = operation
			End If
		Next
	End Sub
#End Region

#Region "Serialization Methods"

    Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlGenerationArgs, ByVal joinList As TableJoinList) As String
        Return GenSql(generationArgs, joinList, selColumns, Me.ExpandForeignKeyColums, Me.IsDistinct)
    End Function

	''' <summary>
	''' True only when every entry is on a SQL Server adapter, has no operation and is not computed,
	''' and at least one column is sortable; any other entry returns False at once, and an empty
	''' selection returns False.
	''' </summary>
	Public Function CheckSumApplicable() As Boolean
		Dim bHasCheckSum As Boolean = False
		Dim col As SqlBuilderColumnOperation
		For Each col In Me.selColumns
            If col.Column.TableDefinition.AdapterMetaData.AdapterType <> AdapterMetaData.SQLAdapterType.SQLServer Then
                Return False
            End If
            If col.Operation <> SqlBuilderColumnOperation.OperationType.None Then
                Return False
            End If
            If col.Column.IsValuesComputed Then
                Return False
            End If
            If col.Column.IsValuesSortable(col.Column.TableDefinition.AdapterMetaData) Then
                bHasCheckSum = True
            End If
        Next
        If bHasCheckSum Then
            Return True
        End If

        Return False

    End Function


	''' <summary>
	''' With expansion off the builder is returned unchanged; otherwise a new selection is returned
	''' with expansion turned off, so generating SQL from it does not register the foreign-key joins
	''' a second time.
	''' </summary>
	Protected Friend Overrides Function Resolve(ByVal generationArgs As SqlGenerationArgs, ByVal joinList As TableJoinList) As BaseSqlBuilder
		If (Me.ExpandForeignKeyColums = False) Then
			Return Me
        End If

		Dim resolvedColSel As New SqlBuilderColumnSelection(False, Me.IsDistinct)
		Dim col As SqlBuilderColumnOperation
		For Each col In Me.selColumns
			Dim column As BaseColumn = col.Column
			' Each original entry is copied first, so the parent's display columns appear right
			' after their foreign key, e.g. [OrderCustId] becomes [OrderCustId, Cust.Name].
			resolvedColSel.AddColumn(col.Column, col.AliasInfo, col.Operation)

			'Check to see if column is a Foreign key
			Dim isExpandableFK As Boolean = column.TableDefinition.IsExpandableNonCompositeForeignKey(column)
			If (Me.ExpandForeignKeyColums AndAlso isExpandableFK AndAlso (Not joinList Is Nothing)) Then
				Dim currentFK As ForeignKey = column.TableDefinition.GetExpandableNonCompositeForeignKey(column)
				Dim parentColumn As BaseColumn = currentFK.GetParentColumn(column)
                ' The parent display columns are aliased to this unique alias, which is also the
                ' alias given to the join filter, so both refer to the same joined table.
                Dim tableAlias As String = BaseTable.GetUniqueTableAlias(column)
				Dim aliasInfo As New IdentifierAliasInfo()
				aliasInfo.CurrentTableAlias = tableAlias

				Dim fkJoinFilter As New ColumnJoinFilter(column, Nothing, parentColumn, aliasInfo, BaseFilter.ComparisonOperator.EqualsTo, True)
				fkJoinFilter.JoinMode = BaseFilter.JoinType.LeftOuter
				' Generating SQL for the join filter registers the left outer join in joinList;
				' its result is not used here.
				fkJoinFilter.ToSql(generationArgs, joinList)

				Dim pkColumns As BaseColumn() = currentFK.GetPrimaryKeyDisplayColumns()
				Dim pkCol As BaseColumn
				Dim nIndex As Integer = 0
				While (nIndex < pkColumns.Length)
					pkCol = pkColumns(nIndex)
					Dim pkAliasInfo As New IdentifierAliasInfo()
					pkAliasInfo.CurrentTableAlias = tableAlias
                    ' Each display column takes the operation of the foreign-key entry it came
                    ' from.
                    resolvedColSel.AddColumn(pkCol, pkAliasInfo, col.Operation)
					nIndex += 1
				End While
			End If

		Next
        Return resolvedColSel
    End Function

	''' <summary>
	''' Builds the comma-separated select list; as a side effect it may add foreign-key joins to
	''' joinList, and with checksums enabled it appends the checksum column.
	''' </summary>
	Private Shared Function GenSql(ByVal generationArgs As SqlGenerationArgs, ByVal joinList As TableJoinList, ByVal selColumns As ArrayList, ByVal bExpandForeignKeyColums As Boolean, ByVal bIsDistinct As Boolean) As String
		Dim retColList As String
		Dim colArrary As New ArrayList(5)
		Dim col As SqlBuilderColumnOperation
		Dim retSelectColList As New System.Text.StringBuilder("")
		Dim retColumnSortChecklist As New System.Text.StringBuilder
        Dim retChecksumClause As String = ""

        Dim bCheckSumCreated As Boolean = False
        For Each col In selColumns
            Dim bIsFK As Boolean
            Dim column As BaseColumn = col.Column

            ' The checksum flag turns on at the first column whose table has a BinaryChecksum
            ' CheckSum and then stays on for later columns.
            If (Not bCheckSumCreated) AndAlso (Not col.Column.TableDefinition.CheckSum Is Nothing) AndAlso (column.TableDefinition.CheckSum.CheckSumMethod = CheckSum.CheckSumMethods.BinaryChecksum) Then
                bCheckSumCreated = True
            End If

            bIsFK = column.TableDefinition.IsExpandableNonCompositeForeignKey(column)

            ' Same join registration as in Resolve, but no display columns are added, so only the
            ' join is recorded.
            If (bExpandForeignKeyColums AndAlso bIsFK AndAlso (Not joinList Is Nothing)) Then
                Dim currentFK As ForeignKey = column.TableDefinition.GetExpandableNonCompositeForeignKey(column)
                Dim parentColumn As BaseColumn = currentFK.GetParentColumn(column)

                Dim pkColumns As BaseColumn() = currentFK.GetPrimaryKeyDisplayColumns()

                Dim tableAlias As String = BaseTable.GetUniqueTableAlias(column)
                Dim aliasInfo As New IdentifierAliasInfo()
                aliasInfo.CurrentTableAlias = tableAlias

                Dim fkJoinFilter As New ColumnJoinFilter(column, Nothing, parentColumn, aliasInfo, BaseFilter.ComparisonOperator.EqualsTo, True)
                fkJoinFilter.JoinMode = BaseFilter.JoinType.LeftOuter
                fkJoinFilter.ToSql(generationArgs, joinList)
            End If

            ' The separator is written before every entry except the first, e.g. two columns give
            ' "A , B".
            If (retSelectColList.Length > 0) Then
                retSelectColList.Append(" , ")
            End If

            Dim colElem As String = generationArgs.Encoder.Encode(col.Column, col.AliasInfo, col.Operation, generationArgs.Adapter)

            retSelectColList.Append(colElem)

            'This code will add columns to the checksum clause.

            If (generationArgs.GenerateCheckSum = False) Then
                ' With GenerateCheckSum off the flag is cleared on every pass, so no checksum
                ' column is produced.
                bCheckSumCreated = False
            End If
            If (bCheckSumCreated) Then
                ' Non-computed columns and identity columns go into the checksum; other computed
                ' columns are left out.
                If (Not col.Column.IsValuesComputed) OrElse (col.Column.IsIdentity) Then
                    If (retColumnSortChecklist.Length > 0) Then
                        retColumnSortChecklist.Append(",")
                    End If
                    If (generationArgs.Internal) Then
                        ' A fresh alias object with the output alias cleared is used so the column
                        ' inside BINARY_CHECKSUM is encoded without its output alias.
                        Dim aliasInfoChkSum As New IdentifierAliasInfo(col.AliasInfo.CurrentTableAlias, col.AliasInfo.CurrentColumnAlias)
                        aliasInfoChkSum.ColumnOutputAlias = ""
                        Dim colElemChkSum As String = generationArgs.Encoder.Encode(col.Column, aliasInfoChkSum, col.Operation, generationArgs.Adapter)
                        retColumnSortChecklist.Append(colElemChkSum)
                    End If

                End If

            End If

        Next

        ' Internal generation writes the full CAST(BINARY_CHECKSUM(...)) expression under the name
        ' IS_CHECKSUM_COLUMN_12345; otherwise only that column name is selected.
        If (bCheckSumCreated And generationArgs.Internal) Then
            retChecksumClause = ", CAST(BINARY_CHECKSUM(" & retColumnSortChecklist.ToString & ") AS nvarchar(4000)) AS IS_CHECKSUM_COLUMN_12345"
            retSelectColList.Append(retChecksumClause)
        ElseIf (bCheckSumCreated And Not generationArgs.Internal) Then
            retSelectColList.Append(", IS_CHECKSUM_COLUMN_12345")
        End If

        Return retSelectColList.ToString
    End Function

#Region "Serialization Methods"

	''' <summary>
	''' Deserializes an XML element representation into this object
	''' </summary>
	Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As SqlBuilderColumnSelection
		' Both flags are read from their child elements before the selection is built.
		Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
		Dim bExpandForeignKeyColums As Boolean = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_EXPAND_FOREIGN_KEY_COLUMNS)
		Dim bIsDistinct As Boolean = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_IS_DISTINCT)

        Dim newColSel As New SqlBuilderColumnSelection(bExpandForeignKeyColums, bIsDistinct)
        Dim selArray() As SqlBuilderColumnOperation = XmlDataObjectDefinition.DeserializeSqlColumnOperationsFromXmlElement(myElement.Item("Cols"))
		Dim newCol As SqlBuilderColumnOperation
        ' Empty entries are skipped, and only the column and operation of each remaining entry are
        ' added.
        For Each newCol In selArray
            If (Not IsNothing(newCol)) Then
				newColSel.AddColumn(newCol.Column, newCol.Operation)
			End If
        Next
        Return newColSel

    End Function

	''' <summary>
	''' Writes the select-type attribute, the two flags and the column operations as child elements,
	''' in that order.
	''' </summary>
	Public Overrides Function SerializeToXml(ByVal name As String) As XmlElement
		Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
		myElement.SetAttribute(IML_ATTRIBUTE_SELECT_TYPE, SELECT_TYPE_SELECT_COLUMNS)

		Dim bExpandForeignKeyColums As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_EXPAND_FOREIGN_KEY_COLUMNS, Me.ExpandForeignKeyColums)
		Dim bIsDistinct As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_IS_DISTINCT, Me.IsDistinct)

        Dim myselFiltersElement As XmlElement = XmlDataObjectDefinition.SerializeSqlColumnOperationsToXmlElement(DirectCast(selColumns.ToArray(GetType(SqlBuilderColumnOperation)), SqlBuilderColumnOperation()))

        myElement.AppendChild(bExpandForeignKeyColums)
        myElement.AppendChild(bIsDistinct)
        myElement.AppendChild(myselFiltersElement)

		Return myElement
	End Function

#End Region

#Region "Clone"

	''' <summary>
	''' Alias info is cloned for each entry that has one, while the columns themselves are shared
	''' with the original.
	''' </summary>
	Public Overloads Function Clone() As Object Implements System.ICloneable.Clone
		Dim cloneObj As New SqlBuilderColumnSelection(Me.ExpandForeignKeyColums, Me.IsDistinct)
		Dim selCol As SqlBuilderColumnOperation
		For Each selCol In Me.Items
			Dim aliasInfo As IdentifierAliasInfo = Nothing
			If ((Not (selCol.AliasInfo) Is Nothing)) Then
				aliasInfo = DirectCast(selCol.AliasInfo.Clone, IdentifierAliasInfo)
			End If
			cloneObj.AddColumn(selCol.Column, aliasInfo, selCol.Operation)
		Next
		Return cloneObj
	End Function

#End Region

#End Region

End Class
End Namespace
