' Keeps an ordered list of column sort entries for an ORDER BY clause and renders it as SQL text.
' Columns go in as SqlBuilderSortDirection entries. When foreign-key expansion is on, Resolve
' returns a new builder in which each expandable non-composite foreign key column is replaced by
' the sortable display columns of its parent table, after a left outer join to that table is
' passed to the join list. ToSql then renders the list through GenSql, which skips repeated
' columns and wraps string columns in UPPER when sorting ignores case. The two flags and the
' entries are written to and read from XML, and Equals compares the flags and that XML.
#Region "Imports statements"

Option Strict On
Option Explicit On

Imports System.Data.Common
Imports System.Text
Imports System.Xml

#End Region

Namespace BaseClasses.Data

    <Serializable()> _
    Public Class SqlBuilderSortOrder
        Inherits BaseSqlBuilder
        Implements ICloneable

#Region "Constructors"

        Public Const IML_TAG_EXPAND_FOREIGN_KEY_COLUMNS As String = "ExpFKCols"
        ''' <summary>
        ''' The value written under this tag is the IsCaseInSensitive flag, so True here means
        ''' sorting ignores case.
        ''' </summary>
        Public Const IML_TAG_IS_CASE_SENSITIVE As String = "CaseSens"

        Shared Sub New()
            Try
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' The entry list starts empty; the two flags only steer Resolve and GenSql.
        ''' </summary>
        Public Sub New(ByVal bExpandForeignKeyColums As Boolean, ByVal bIsCaseInSensitive As Boolean)
            ExpandForeignKeyColums = bExpandForeignKeyColums
            IsCaseInSensitive = bIsCaseInSensitive
        End Sub

#End Region  'Constructors

#Region "Private fields"

        Private bExpandForeignKeyColums As Boolean
        Private bIsCaseInSensitive As Boolean

#End Region

#Region "Properties"

        Public Property ExpandForeignKeyColums() As Boolean
            Get
                Return bExpandForeignKeyColums
            End Get
            Set(ByVal Value As Boolean)
                bExpandForeignKeyColums = Value
            End Set
        End Property

        Public Property IsCaseInSensitive() As Boolean
            Get
                Return bIsCaseInSensitive
            End Get
            Set(ByVal Value As Boolean)
                bIsCaseInSensitive = Value
            End Set
        End Property

#End Region

#Region "Order column methods"

        ''' <summary>
        ''' SqlBuilderSortDirection entries in sort priority order, the first entry being the
        ''' primary sort key.
        ''' </summary>
        Private orderColumns As New ArrayList()

        Public ReadOnly Property Items() As SqlBuilderSortDirection()
            Get
                ' ArrayList.ToArray gives a new array, but its elements are the same entry
                ' objects, so calling Reverse on one of them changes this builder.
                Return DirectCast(orderColumns.ToArray(GetType(SqlBuilderSortDirection)), SqlBuilderSortDirection())
            End Get
        End Property

        Public Sub AddColumn(ByVal col As BaseColumn, ByVal orderDirection As SqlBuilderSortDirection.OrderDir)
            Dim OrderColumnDirection As SqlBuilderSortDirection
            OrderColumnDirection = New SqlBuilderSortDirection(col, orderDirection)
            'Add to list
            orderColumns.Add(OrderColumnDirection)
        End Sub

        Public Sub AddColumn(ByVal col As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo, ByVal orderDirection As SqlBuilderSortDirection.OrderDir)
            Dim sortBuilderDirection As SqlBuilderSortDirection
            sortBuilderDirection = New SqlBuilderSortDirection(col, aliasInfo, orderDirection)
            'Add to list
            orderColumns.Add(sortBuilderDirection)
        End Sub

        ''' <summary>
        ''' Returns the first entry whose column matches under BaseColumn.Equals, or Nothing when
        ''' col is Nothing or no entry matches.
        ''' </summary>
        Public Function GetColumn(ByVal col As BaseColumn) As SqlBuilderSortDirection
            If col Is Nothing Then
                Return Nothing
            End If
            For Each orderColumnDirection As SqlBuilderSortDirection In orderColumns
                If BaseColumn.Equals(orderColumnDirection.Column, col) Then
                    Return orderColumnDirection
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Flips each entry's direction in place; the column order stays the same.
        ''' </summary>
        Public Sub Reverse()
            Dim sortBuilderDirection As SqlBuilderSortDirection
            For Each sortBuilderDirection In orderColumns
                sortBuilderDirection.Reverse()
            Next
        End Sub

        ''' <summary>
        ''' Appends the other builder's entry objects themselves, not copies, so a later Reverse on
        ''' either builder flips the shared entries in both. cols must not be Nothing.
        ''' </summary>
        Public Sub AddColumns(ByVal cols As SqlBuilderSortOrder)
            Dim sortBuilderDirection As SqlBuilderSortDirection
            For Each sortBuilderDirection In cols.orderColumns
                orderColumns.Add(sortBuilderDirection)
            Next
        End Sub

        Public Sub RemoveAllColumns()
            orderColumns.Clear()
        End Sub

        ''' <summary>
        ''' GenSql reads neither the join list nor the expand flag, so foreign keys are expanded
        ''' only through Resolve, and the builder it returns is the one to render.
        ''' </summary>
        Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByVal joinList As TableJoinList) As String
            'note : we dont' add to join list as best to add the join 
            'based on the FK display column on the object, where we manufacture the columns and joins at once
            Return GenSql(generationArgs, joinList, orderColumns, bExpandForeignKeyColums, bIsCaseInSensitive)
        End Function

        ''' <summary>
        ''' Returns Me unchanged when expansion is off. Otherwise the caller gets a new builder and
        ''' this one is left as it was.
        ''' </summary>
        Protected Friend Overrides Function Resolve(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByVal joinList As TableJoinList) As BaseSqlBuilder
            'generate a new order by object here
            'because wil will be joining and will need to use ident aliases objects for columns.
            If Not Me.ExpandForeignKeyColums Then
                Return Me
            End If
            Dim orderColumnDirection As SqlBuilderSortDirection
            ' The new builder has expansion off, so calling Resolve on it again returns it as is
            ' and adds no second set of joins.
            Dim newOrderByClause As New SqlBuilderSortOrder(False, IsCaseInSensitive)
            Dim isExpandedFK As Boolean
            Dim curCol, displayCol As BaseColumn
            Dim ident As IdentifierAliasInfo
            Dim newTableAlias As String
            Dim curJoin As ColumnJoinFilter
            Dim fk As ForeignKey
            Dim joinToBaseColumn As BaseColumn
            For Each orderColumnDirection In orderColumns
                curCol = orderColumnDirection.Column
                isExpandedFK = curCol.TableDefinition.IsExpandableNonCompositeForeignKey(curCol)
                ' When joinList is Nothing, no join can be recorded, so foreign key columns are
                ' copied unchanged like any other column.
                If (Me.ExpandForeignKeyColums AndAlso isExpandedFK) AndAlso Not (joinList Is Nothing) Then
                    'perform ssearch for linked object.
                    fk = curCol.TableDefinition.GetExpandableNonCompositeForeignKey(curCol)
                    'get the column (in the parent/primary key table) under the FK
                    joinToBaseColumn = fk.GetParentColumn(curCol)

                    ' All display columns of this foreign key are qualified with this one alias,
                    ' so they refer to the joined parent table and not to the base table.
                    newTableAlias = BaseTable.GetUniqueTableAlias(curCol)
                    ident = New IdentifierAliasInfo()
                    ident.CurrentTableAlias = newTableAlias
                    curJoin = New ColumnJoinFilter(curCol, Nothing, joinToBaseColumn, ident, BaseFilter.ComparisonOperator.EqualsTo, True)
                    ' A left outer join keeps rows whose foreign key is null; they still appear in
                    ' the results, sorted by null display values.
                    curJoin.JoinMode = BaseFilter.JoinType.LeftOuter
                    ' The SQL text returned here is discarded; the call is made for what it
                    ' records in joinList.
                    Call curJoin.ToSql(generationArgs, joinList)
                    For Each displayCol In fk.GetPrimaryKeyDisplayColumns()
                        ' Display columns the adapter metadata marks as not sortable are left out.
                        ' If none is sortable, the foreign key column adds nothing to the
                        ' ordering.
                        If displayCol.IsValuesSortable(generationArgs.Adapter.AdapterMetaData) Then
                            ident = New IdentifierAliasInfo()
                            ident.CurrentTableAlias = newTableAlias
                            ' Each display column gets its own alias object and the original
                            ' direction; with two sortable display columns, one foreign key entry
                            ' becomes two entries.
                            newOrderByClause.AddColumn(displayCol, ident, orderColumnDirection.OrderDirection)
                        End If
                    Next
                Else
                    'just copy the clause and its direction
                    newOrderByClause.AddColumn(orderColumnDirection.Column, orderColumnDirection.AliasInfo, orderColumnDirection.OrderDirection)
                End If
            Next
            Return newOrderByClause
        End Function

        ''' <summary>
        ''' Builds a comma-separated list of "encodedColumn direction" pairs in list order. Example:
        ''' entries (A, asc), (B, desc), (A, desc) give two pairs, for A and B, because the second A
        ''' is skipped whatever its direction. An empty list gives an empty string. The direction
        ''' text comes from the OrderDir member's ToString.
        ''' </summary>
        Private Shared Function GenSql(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByVal joinLIst As TableJoinList, ByRef columns As ArrayList, ByRef bExpandForeignKeyColums As Boolean, ByRef bIsCaseInSensitive As Boolean) As String
            Dim sb As New StringBuilder("")
            Dim curStr As String
            Dim looseArrayLookForDups As New ArrayList(columns.Count)
            Dim orderColumnDirection As SqlBuilderSortDirection
            Dim curCol As BaseColumn
            Dim columnExistsAlready As Boolean
            Dim encodedCol As String
            Dim curOrderDir As String
            For Each orderColumnDirection In columns
                curCol = orderColumnDirection.Column
                ' ArrayList.Contains compares with Equals, so a column counts as a duplicate when
                ' an earlier one is equal to it, even if its alias info differs.
                columnExistsAlready = looseArrayLookForDups.Contains(curCol)
                If Not columnExistsAlready Then
                    looseArrayLookForDups.Add(curCol)
                    curOrderDir = SqlBuilderSortDirection.ToSqlOrderDir(orderColumnDirection.OrderDirection)
                    If sb.Length > 0 Then
                        sb.Append(", ")
                    End If
                    ' Only StringColumn values are wrapped in UPPER; other column types are sorted
                    ' as stored even when case is ignored.
                    If (bIsCaseInSensitive) AndAlso (TypeOf (curCol) Is StringColumn) Then
                        encodedCol = generationArgs.Encoder.Encode(curCol, orderColumnDirection.AliasInfo, SqlBuilderColumnOperation.OperationType.UPPER, generationArgs.Adapter)
                    Else
                        encodedCol = generationArgs.Encoder.Encode(curCol, orderColumnDirection.AliasInfo, SqlBuilderColumnOperation.OperationType.NONE, generationArgs.Adapter)
                    End If
                    sb.Append(String.Format("{0} {1}", New Object() {encodedCol, orderColumnDirection.OrderDirection.ToString()}))
                End If
            Next
            curStr = sb.ToString()
            Return curStr
        End Function

#End Region   '  Order column methods

#Region "Serialization"

        ''' <summary>
        ''' The flags are read back with CBool from the text that CStr wrote in SerializeToXml.
        ''' Entries come from the "OrdCols" child; Nothing items are skipped, and entries are
        ''' rebuilt without alias info.
        ''' </summary>
        Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As SqlBuilderSortOrder
            Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
            Dim EXPFKCOL As Boolean = CBool(XmlDataObjectDefinition.DeserializeElementNode(myElement, SqlBuilderSortOrder.IML_TAG_EXPAND_FOREIGN_KEY_COLUMNS))
            Dim bIsCaseInSensitive As Boolean = CBool(XmlDataObjectDefinition.DeserializeElementNode(myElement, SqlBuilderSortOrder.IML_TAG_IS_CASE_SENSITIVE))
            Dim orderClause As New SqlBuilderSortOrder(EXPFKCOL, bIsCaseInSensitive)
            Dim columnsInOrderByList As OrderByItem() = XmlDataObjectDefinition.DeserializeOrderColumnsFromXmlElement(myElement.Item("OrdCols"))
            Dim o As OrderByItem
            For Each o In columnsInOrderByList
                If Not IsNothing(o) Then
                    orderClause.AddColumn(o.Column, CType(o.OrderDirection, SqlBuilderSortDirection.OrderDir))
                End If
            Next

            Return orderClause
        End Function

        Public Overrides Function SerializeToXml(ByVal name As String) As XmlElement
            Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
            ' The select-type attribute identifies this element as an ORDER BY column list.
            myElement.SetAttribute(SqlBuilderSortOrder.IML_ATTRIBUTE_SELECT_TYPE, SqlBuilderSortOrder.SELECT_TYPE_ORDER_BY_COLUMNS)
            ' Children are written as the expand flag, then the case flag, then the columns;
            ' Equals compares this output, so changing the order changes equality.
            Dim EXPFKCOL As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(SqlBuilderSortOrder.IML_TAG_EXPAND_FOREIGN_KEY_COLUMNS, CStr(Me.bExpandForeignKeyColums))
            Dim curIsCaseInSensitive As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(SqlBuilderSortOrder.IML_TAG_IS_CASE_SENSITIVE, CStr(Me.bIsCaseInSensitive))
            Dim orderColumnsElement As XmlElement = XmlDataObjectDefinition.SerializeOrderColumnsToXmlElement(DirectCast(orderColumns.ToArray(GetType(SqlBuilderSortDirection)), SqlBuilderSortDirection()))
            myElement.AppendChild(EXPFKCOL)
            myElement.AppendChild(curIsCaseInSensitive)
            myElement.AppendChild(orderColumnsElement)
            Return myElement
        End Function

        Public Function Clone() As Object Implements System.ICloneable.Clone
            ' New entries are made, so Reverse on the clone leaves this list alone. Column objects
            ' are shared.
            Dim o As New SqlBuilderSortOrder(Me.ExpandForeignKeyColums, Me.IsCaseInSensitive)
            Dim sortBuilderDirection As SqlBuilderSortDirection
            For Each sortBuilderDirection In orderColumns
                ' The same AliasInfo objects are passed on as well, so the clone shares them with
                ' this builder.
                o.AddColumn(sortBuilderDirection.Column, sortBuilderDirection.AliasInfo, sortBuilderDirection.OrderDirection)
            Next
            Return o
        End Function

        Public Overloads Shared Function Equals(ByVal obj1 As SqlBuilderSortOrder, ByVal obj2 As SqlBuilderSortOrder) As Boolean
            ' Two Nothing values are equal; otherwise the first argument's Equals decides.
            If IsNothing(obj1) AndAlso IsNothing(obj2) Then Return True
            If IsNothing(obj1) Then Return False
            Return obj1.Equals(obj2)
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean

            Try
                If IsNothing(obj) Then Return False
                If Me Is obj Then Return True
                ' IsInstanceOfType also accepts subclasses of this builder's type.
                If Not Me.GetType().IsInstanceOfType(obj) Then Return False
                Dim o As SqlBuilderSortOrder = DirectCast(obj, SqlBuilderSortOrder)
                If Me.IsCaseInSensitive <> o.IsCaseInSensitive Then Return False
                If Me.ExpandForeignKeyColums <> o.ExpandForeignKeyColums Then Return False
                ' A quick rejection before serializing: a different entry count gives a different
                ' hash string.
                If Not Me.GetHashCode() = o.GetHashCode() Then Return False
                Dim xml1, xml2 As XmlElement
                ' Both sides use the same element name, so the XML can differ only in content.
                xml1 = SerializeToXml("abc")
                xml2 = o.SerializeToXml("abc")
                If Not xml1.OuterXml = xml2.OuterXml Then Return False
                Return True
            Catch
                ' Any exception during comparison counts as not equal.
                Return False
            End Try
        End Function

        Public Overrides Function GetHashCode() As Integer
            Try
                ' Example: IsCaseInSensitive True, ExpandForeignKeyColums False and 3 entries give
                ' the string "TrueFalse3". Builders with the same flags and count hash alike
                ' whatever their columns, and the hash changes as entries are added.
                Dim str As String = "" & Me.IsCaseInSensitive & Me.ExpandForeignKeyColums & Me.orderColumns.Count
                Return str.GetHashCode()
            Catch
                Return -1
            End Try
        End Function

#End Region 'Serialization

    End Class

End Namespace
