' Builds the sort and parameter-filter pieces of generated SQL queries. OrderBy keeps an ordered
' list of OrderByItem entries, each holding a column, optional alias info, a direction and an
' optional column operation. Resolve can swap foreign key columns for the parent table's display
' columns after adding a left outer join to the join list; ToSql then renders a comma-separated
' list of encoded columns with their directions. ParameterValueFilter looks up its value in
' DataAccessSettings each time it is resolved and hands SQL generation to a ColumnValueFilter
' built from that value. Both classes round-trip through XML using XmlDataObjectDefinition
' helpers.
Option Strict On
Option Explicit On

Imports BaseClasses.Resources
Imports BaseClasses.Utils
Imports BaseClasses.Web
Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Xml

Namespace BaseClasses.Data


    ''' <summary>
    ''' Represents list of Orderby objects.
    ''' </summary>
    <Serializable()> _
    Partial Public Class OrderBy
        Inherits BaseSqlBuilder
        Implements ICloneable

        ''' <summary>
        ''' Tag names for the two flag elements written by SerializeToXml and read back by
        ''' DeSerializeFromXml. XML already written under these names can only be read while they
        ''' stay the same.
        ''' </summary>
        Public Const IML_TAG_EXPAND_FOREIGN_KEY_COLUMNS As String = "ExpFKCols"
        Public Const IML_TAG_IS_CASE_SENSITIVE As String = "CaseSens"

        ''' <summary>
        ''' Backing field for ExpandForeignKeyColums. Resolve reads it to decide whether foreign key
        ''' columns are replaced by the parent table's display columns.
        ''' </summary>
        Private bExpandForeignKeyColums As Boolean
        ''' <summary>
        ''' When True, GenSql and ToSqlForAggregates wrap StringColumn entries in an Upper operation
        ''' so that text sorts without regard to case.
        ''' </summary>
        Private bIsCaseInSensitive As Boolean

        Private bIsReadOnly As Boolean = False

        ''' <summary>
        ''' OrderByItem entries in sort priority order, so the first entry is the primary key of the
        ''' sort. The same column may appear more than once; rendering keeps only its first
        ''' occurrence.
        ''' </summary>
        Protected orderColumns As ArrayList

        Shared Sub New()
            Try
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Starts with an empty list. The flags are set through their properties and can be changed
        ''' again later.
        ''' </summary>
        Public Sub New(ByVal bExpandForeignKeyColums As Boolean, ByVal bIsCaseInSensitive As Boolean)
            Me.orderColumns = New ArrayList
            Me.ExpandForeignKeyColums = bExpandForeignKeyColums
            Me.IsCaseInSensitive = bIsCaseInSensitive
        End Sub

        Public Property ExpandForeignKeyColums() As Boolean
            Get
                Return bExpandForeignKeyColums
            End Get
            Set(ByVal value As Boolean)
                bExpandForeignKeyColums = value
            End Set
        End Property

        Public Property IsCaseInSensitive() As Boolean
            Get
                Return Me.bIsCaseInSensitive
            End Get
            Set(ByVal Value As Boolean)
                Me.bIsCaseInSensitive = Value
            End Set
        End Property

        Public Property IsReadOnly() As Boolean
            Get
                Return bIsReadOnly
            End Get
            Set(ByVal value As Boolean)
                bIsReadOnly = value
            End Set
        End Property

        ''' <summary>
        ''' ToArray returns a new array each time, so adding to or removing from it leaves the list
        ''' unchanged. The array holds the same OrderByItem objects, though, so changing an item's
        ''' direction through the array changes this list.
        ''' </summary>
        Public ReadOnly Property Items() As OrderByItem()
            Get
                Return CType(orderColumns.ToArray(GetType(OrderByItem)), OrderByItem())
            End Get
        End Property

        ''' <summary>
        ''' AddColumn and Add do the same thing. Each wraps the column in a new OrderByItem with no
        ''' alias info and an operation of None, then appends it without checking for duplicates.
        ''' </summary>
        Public Overridable Sub AddColumn(ByVal col As BaseColumn, ByVal orderDirection As OrderByItem.OrderDir)
            Dim orderByItem As OrderByItem = New OrderByItem(col, orderDirection)
            orderColumns.Add(orderByItem)
        End Sub

        Public Overridable Sub Add(ByVal col As BaseColumn, ByVal orderDirection As OrderByItem.OrderDir)
            Dim orderByItem As OrderByItem = New OrderByItem(col, orderDirection)
            orderColumns.Add(orderByItem)
        End Sub

        ''' <summary>
        ''' Attaches alias info, which the encoder uses when it renders the column. Resolve uses
        ''' this overload to point display columns at the joined parent table's alias.
        ''' </summary>
        Public Overridable Sub AddColumn(ByVal col As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo, ByVal orderDirection As OrderByItem.OrderDir)
            Dim orderByItem As OrderByItem = New OrderByItem(col, aliasInfo, orderDirection)
            orderColumns.Add(orderByItem)
        End Sub

        Public Overridable Sub Add(ByVal col As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo, ByVal orderDirection As OrderByItem.OrderDir)
            Dim orderByItem As OrderByItem = New OrderByItem(col, aliasInfo, orderDirection)
            orderColumns.Add(orderByItem)
        End Sub

        ''' <summary>
        ''' Linear search using BaseColumn.Equals. Returns the first matching item, or Nothing when
        ''' col is Nothing or no entry matches.
        ''' </summary>
        Public Function GetColumn(ByVal col As BaseColumn) As OrderByItem

            If col Is Nothing Then Return Nothing

            For Each o As OrderByItem In Me.orderColumns
                If BaseColumn.Equals(o.Column, col) Then
                    Return o
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Same search as GetColumn: returns the first item whose column equals col, and Nothing
        ''' for a Nothing argument or no match.
        ''' </summary>
        Public Function Find(ByVal col As BaseColumn) As OrderByItem
            If col Is Nothing Then Return Nothing

            For Each o As OrderByItem In Me.orderColumns
                If BaseColumn.Equals(o.Column, col) Then
                    Return o
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Flips each item's direction in place. Items that AddColumns has shared with another
        ''' OrderBy flip there too.
        ''' </summary>
        Public Overridable Sub Reverse()
            For Each col As OrderByItem In Me.orderColumns
                col.Reverse()
            Next
        End Sub

        ''' <summary>
        ''' Appends the same OrderByItem objects held by cols rather than copies, so later changes
        ''' to an item show in both lists. cols must not be Nothing.
        ''' </summary>
        Public Sub AddColumns(ByVal cols As OrderBy)
            For Each o As OrderByItem In cols.orderColumns
                orderColumns.Add(o)
            Next
        End Sub

        ''' <summary>
        ''' Adds the given orderby item to the list
        ''' </summary>
        ''' <param name="orderbyItem">An instance of OrderByItem class</param>
        Public Sub AddOrderByItem(ByVal orderbyItem As OrderByItem)
            orderColumns.Add(orderbyItem)
        End Sub

        ''' <summary>
        ''' Empties the list but keeps both flags; Reset does the same.
        ''' </summary>
        Public Sub RemoveAllColumns()
            Me.orderColumns.Clear()
        End Sub


        ''' <summary>
        ''' Removes everything in this object
        ''' </summary>
        Public Sub Reset()
            Me.orderColumns.Clear()
        End Sub


        ''' <summary>
        ''' Renders the list as it stands. Foreign key expansion is not done here; a caller that
        ''' wants it must render the OrderBy returned by Resolve.
        ''' </summary>
        Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByVal joinList As TableJoinList) As String
            Return OrderBy.GenSql(generationArgs, joinList, Me.orderColumns, Me.bExpandForeignKeyColums, Me.bIsCaseInSensitive)
        End Function

        ''' <summary>
        ''' Same rendering as GenSql except that each item's OperationType is ignored. Only the
        ''' list-wide case-insensitive Upper wrapping can change a column here.
        ''' </summary>
        Protected Friend Function ToSqlForAggregates(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByVal joinList As TableJoinList) As String
            Dim sb As New System.Text.StringBuilder("")
            Dim existingColumns As ArrayList = New ArrayList(Me.orderColumns.Count)

            ' iterate through and add each column
            For Each oi As OrderByItem In Me.orderColumns
                Dim col As String
                Dim c As BaseColumn = oi.Column
                ' Contains relies on the column's Equals, so a repeated column is skipped and its
                ' first direction wins. For example, Name Asc, Id Desc, Name Desc renders as the
                ' encoded Name Asc, Id Desc.
                Dim bExists As Boolean = existingColumns.Contains(c)
                If Not bExists Then
                    existingColumns.Add(c)
                    Dim orderDir As String = OrderByItem.ToSqlOrderDir(oi.OrderDirection)
                    ' A separator is added only before the second and later columns, so the result
                    ' has no leading comma and is empty for an empty list.
                    If sb.Length > 0 Then sb.Append(", ")

                    If Me.bIsCaseInSensitive AndAlso TypeOf c Is StringColumn Then
                        col = generationArgs.Encoder.Encode(c, oi.AliasInfo, SqlBuilderColumnOperation.OperationType.Upper, generationArgs.Adapter)
                    Else
                        col = generationArgs.Encoder.Encode(c, oi.AliasInfo, SqlBuilderColumnOperation.OperationType.None, generationArgs.Adapter)
                    End If
                    ' Direction text comes from the enum's ToString, which gives Asc or Desc, the
                    ' same words ToSqlOrderDir returns.
                    sb.Append(String.Format("{0} {1}", col, oi.OrderDirection.ToString()))
                End If
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Returns this instance unchanged when expansion is off. Otherwise it builds a new OrderBy
        ''' with expansion turned off and the same case flag, so calling Resolve on the result just
        ''' returns that result.
        ''' </summary>
        Protected Friend Overrides Function Resolve(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByVal joinList As TableJoinList) As BaseSqlBuilder

            If Not Me.ExpandForeignKeyColums Then
                Return Me
            Else
                Dim colList As OrderBy = New OrderBy(False, Me.IsCaseInSensitive)

                For Each orderItem As OrderByItem In Me.orderColumns
                    Dim column As BaseColumn = orderItem.Column
                    ' A column is expanded only if its table reports it as an expandable
                    ' non-composite foreign key and the column has IsApplyDisplayAs set.
                    Dim isForeignKey As Boolean = column.TableDefinition.IsExpandableNonCompositeForeignKey(column)
                    If Not column.IsApplyDisplayAs Then isForeignKey = False

                    ' Without a join list the parent table cannot be joined, so the foreign key
                    ' column is kept as it is.
                    If (ExpandForeignKeyColums AndAlso isForeignKey AndAlso Not joinList Is Nothing) Then
                        Dim fKey As ForeignKey = column.TableDefinition.GetExpandableNonCompositeForeignKey(column)
                        Dim fKeyParentColumn As BaseColumn = fKey.GetParentColumn(column)

                        ' The same alias is used for the join and for every display column, so the
                        ' rendered sort refers to the joined parent table rather than the child
                        ' table.
                        Dim tableAlias As String = BaseTable.GetUniqueTableAlias(column)
                        Dim aliasName As IdentifierAliasInfo = New IdentifierAliasInfo

                        aliasName.CurrentTableAlias = tableAlias

                        ' A left outer join keeps child rows whose foreign key has no match in the
                        ' parent table. The expression returned by ToSql is discarded; the call is
                        ' made for its effect on joinList.
                        Dim cjf As ColumnJoinFilter = New ColumnJoinFilter(column, Nothing, fKeyParentColumn, aliasName, BaseFilter.ComparisonOperator.EqualsTo, True)

                        cjf.JoinMode = BaseFilter.JoinType.LeftOuter
                        cjf.ToSql(generationArgs, joinList)

                        ' Each sortable display column is added in the original item's direction
                        ' with its own new IdentifierAliasInfo, so the entries do not share one
                        ' mutable alias object. For example, a CustomerID key with FirstName and
                        ' LastName as display columns becomes two entries in CustomerID's
                        ' direction.
                        Dim fkPkDispCols() As BaseColumn = fKey.GetPrimaryKeyDisplayColumns()
                        Dim itemsBefore As Integer = colList.Items.Length
                        For ii As Integer = 0 To fkPkDispCols.Length - 1
                            Dim fKeyColumn As BaseColumn = fkPkDispCols(ii)
                            If fKeyColumn.IsValuesSortable(generationArgs.Adapter.AdapterMetaData) Then
                                aliasName = New IdentifierAliasInfo
                                aliasName.CurrentTableAlias = tableAlias
                                colList.AddColumn(fKeyColumn, aliasName, orderItem.OrderDirection)
                            End If
                        Next

                        ' If no display column was sortable, the count is unchanged and the
                        ' foreign key column itself is added, so that sort position is not lost.
                        ' For example, with three entries before and none added, Items.Length is
                        ' still 3 and the original column is appended.
                        If colList.Items.Length = itemsBefore Then
                            colList.AddColumn(orderItem.Column, orderItem.AliasInfo, orderItem.OrderDirection)
                        End If
                    Else
                        colList.AddColumn(orderItem.Column, orderItem.AliasInfo, orderItem.OrderDirection)
                    End If
                Next

                Return colList
            End If
        End Function

        ''' <summary>
        ''' Shared renderer behind ToSql. It builds the same comma-separated list as
        ''' ToSqlForAggregates, but also honours each item's own OperationType. The ByRef parameters
        ''' are only read here.
        ''' </summary>
        Private Shared Function GenSql(ByVal generationArgs As SqlProvider.SqlGenerationArgs,
                                       ByVal joinLIst As TableJoinList,
                                       ByRef columns As ArrayList,
                                       ByRef bExpandForeignKeyColums As Boolean,
                                       ByRef bIsCaseInSensitive As Boolean) As String
            Dim sb As New System.Text.StringBuilder("")

            ' iterate through and add each column
            Dim existingColumns As ArrayList = New ArrayList(columns.Count)
            For Each oi As OrderByItem In columns

                Dim col As String
                Dim c As BaseColumn = oi.Column
                Dim bExists As Boolean = existingColumns.Contains(c)

                If Not bExists Then
                    existingColumns.Add(c)
                    Dim orderDir As String = OrderByItem.ToSqlOrderDir(oi.OrderDirection)

                    If sb.Length > 0 Then sb.Append(", ")

                    ' An operation set on the item takes precedence over the list-wide case flag.
                    ' Upper wrapping is applied only when the item has no operation and the column
                    ' is a StringColumn.
                    If oi.OperationType <> SqlBuilderColumnOperation.OperationType.None Then
                        col = generationArgs.Encoder.Encode(c, oi.AliasInfo, oi.OperationType, generationArgs.Adapter)
                    ElseIf bIsCaseInSensitive AndAlso TypeOf c Is StringColumn Then
                        col = generationArgs.Encoder.Encode(c, oi.AliasInfo, SqlBuilderColumnOperation.OperationType.Upper, generationArgs.Adapter)
                    Else
                        col = generationArgs.Encoder.Encode(c, oi.AliasInfo, SqlBuilderColumnOperation.OperationType.None, generationArgs.Adapter)
                    End If

                    sb.Append(String.Format("{0} {1}", col, oi.OrderDirection.ToString()))
                End If
            Next
            Return sb.ToString()
        End Function


        ''' <summary>
        ''' The flags are stored as text such as True or False and converted back with CType.
        ''' Columns come from the OrdCols child element. Each entry that is not Nothing is re-added
        ''' with only its column and direction.
        ''' </summary>
        Public Overloads Shared Function DeSerializeFromXml(ByVal myElementStr As String) As OrderBy
            Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
            Dim bExpandForeignKeyColums As Boolean = CType(XmlDataObjectDefinition.DeserializeElementNode(myElement, Data.OrderBy.IML_TAG_EXPAND_FOREIGN_KEY_COLUMNS), Boolean)
            Dim bIsCaseInSensitive As Boolean = CType(XmlDataObjectDefinition.DeserializeElementNode(myElement, Data.OrderBy.IML_TAG_IS_CASE_SENSITIVE), Boolean)

            Dim oe As OrderBy = New OrderBy(bExpandForeignKeyColums, bIsCaseInSensitive)
            Dim cols As OrderByItem()
            cols = XmlDataObjectDefinition.DeserializeOrderColumnsFromXmlElement(myElement("OrdCols"))
            For Each o As OrderByItem In cols
                If Not IsNothing(o) Then
                    oe.AddColumn(o.Column, o.OrderDirection)
                End If
            Next
            Return oe
        End Function

        ''' <summary>
        ''' Chooses the GeoOrderBy parser when the text DestLat appears anywhere in the XML string.
        ''' The check is a plain substring test on the whole string, not a look at one particular
        ''' element.
        ''' </summary>
        Public Shared Function FromXmlString(ByVal myElementStr As String) As BaseClasses.Data.OrderBy
            If myElementStr.Contains("DestLat") Then
                Return GeoOrderBy.DeSerializeFromXml(myElementStr)
            Else
                Return DeSerializeFromXml(myElementStr)
            End If
        End Function

        ''' <summary>
        ''' Writes the select-type attribute, then the expand flag, the case flag and the column
        ''' list, in that order. CType of a Boolean to String gives True or False, which
        ''' DeSerializeFromXml converts back.
        ''' </summary>
        Public Overrides Function SerializeToXml(ByVal name As String) As XmlElement
            Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
            myElement.SetAttribute(BaseSqlBuilder.IML_ATTRIBUTE_SELECT_TYPE, OrderBy.SELECT_TYPE_ORDER_BY_COLUMNS)
            Dim myForKeyNode As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(Data.OrderBy.IML_TAG_EXPAND_FOREIGN_KEY_COLUMNS, CType(Me.bExpandForeignKeyColums, String))
            Dim myIsCaseInSensitiveNode As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(Data.OrderBy.IML_TAG_IS_CASE_SENSITIVE, CType(Me.bIsCaseInSensitive, String))

            Dim colsNode As XmlElement = XmlDataObjectDefinition.SerializeOrderColumnsToXmlElement(CType(Me.orderColumns.ToArray(GetType(OrderByItem)), OrderByItem()))
            myElement.AppendChild(myForKeyNode)
            myElement.AppendChild(myIsCaseInSensitiveNode)
            myElement.AppendChild(colsNode)
            Return myElement
        End Function

        Public Function ToXmlString() As String
            ' Uses the fixed root name Name. DeSerializeFromXml reads only the child elements and
            ' the flags, not the root name.
            Return SerializeToXml("Name").OuterXml
        End Function


        ''' <summary>
        ''' Builds fresh OrderByItem objects with the same flags, column and direction as the
        ''' originals, so Reverse on the clone leaves the original alone. The columns themselves are
        ''' shared, and alias info and operation type are not copied to the new items.
        ''' </summary>
        Public Overridable Function Clone() As Object Implements System.ICloneable.Clone
            Dim c As OrderBy
            c = New OrderBy(ExpandForeignKeyColums, IsCaseInSensitive)
            For Each o As OrderByItem In orderColumns
                c.AddColumn(o.Column, o.OrderDirection)
            Next
            Return c
        End Function


        ' Will check if one of them are empty.
        Public Overloads Shared Function Equals(obj1 As OrderBy, obj2 As OrderBy) As Boolean
            ' Two Nothing values are equal. Only the first argument is checked for Nothing here; a
            ' Nothing second argument reaches the instance Equals, which returns False.
            If IsNothing(obj1) AndAlso IsNothing(obj2) Then
                Return True
            End If
            If IsNothing(obj1) Then
                Return False
            End If
            Return obj1.Equals(obj2)
        End Function

        ' When a filter changes it might filter the same way, this determines if the sorts are the same and the filter should be set to changed
        Public Overrides Function Equals(obj As Object) As Boolean
            ' Checks go from cheap to costly: Nothing, same reference, type, both flags, the hash
            ' code (flags and item count), and finally the XML text. Any exception counts as not
            ' equal.
            Try
                'Check for the null
                If IsNothing(obj) Then Return False
                'Check for same obj
                If Me Is obj Then Return True
                'Check for same type
                If Not Me.[GetType]().IsInstanceOfType(obj) Then Return False
                Dim obj2 As OrderBy
                obj2 = DirectCast(obj, OrderBy)

                ' First checks would probably be the hash code and the case insensitive and expanded fields
                If IsCaseInSensitive <> obj2.IsCaseInSensitive Then Return False
                If ExpandForeignKeyColums <> obj2.ExpandForeignKeyColums Then Return False
                If Me.GetHashCode() <> obj2.GetHashCode() Then Return False

                ' Both sides are serialized under the same element name, so only their content
                ' decides the result. For example, lists holding Name Asc and Name Desc share the
                ' hash built from True, False and 1, but their XML differs in OrderDir, so they
                ' are not equal.
                Dim str1 = SerializeToXml("abc")
                Dim str2 = obj2.SerializeToXml("abc")
                If str1.OuterXml <> str2.OuterXml Then Return False

                Return True
            Catch
                Return False
            End Try

        End Function

        ' Quick hash code for the items in the list
        Public Overrides Function GetHashCode() As Integer
            Try
                ' Concatenating Booleans gives their text, so case-insensitive, not expanded, with
                ' two items hashes the string TrueFalse2. Equal lists always share these three
                ' values, which keeps this hash consistent with Equals. Lists that differ only in
                ' their columns collide, which is why Equals goes on to compare the XML.
                Dim str As String = "" & IsCaseInSensitive & ExpandForeignKeyColums & orderColumns.Count
                Return str.GetHashCode()

            Catch
                ' Any exception yields -1 instead of being thrown out of a hash lookup.
                Return -1
            End Try
        End Function
    End Class

    ''' <summary>
    ''' This class represents an Order By Item with associated direction
    ''' </summary>
    <Serializable()> _
    Public Class OrderByItem

        ' The type of the orderby item - Descending  or Ascending.
        Public Enum OrderDir
            ''' <summary>
            ''' With no explicit values, Desc is 0 and Asc is 1, so an OrderDir field left at its
            ''' default holds Desc.
            ''' </summary>
            Desc
            Asc
        End Enum

        Public Shared Function ToOrderDir(ByVal s As String) As OrderDir
            Try
                ' Parsing ignores case, so asc and DESC both work. A Nothing or unknown string is
                ' caught and rethrown as an ArgumentException for parameter s, with the original
                ' exception kept as the inner exception.
                Return DirectCast([Enum].Parse(GetType(OrderDir), s, True), OrderDir)
            Catch ex As Exception
                Throw New ArgumentException(RU.GetErrMsg_InvalidEnumValueString(GetType(OrderDir)), "s", ex)
            End Try
        End Function

        Public Shared Function ToSqlOrderDir(ByVal d As OrderDir) As String
            ' Maps the enum to its SQL keyword. Any value other than the two defined members
            ' throws ArgumentOutOfRangeException.
            Select Case d
                Case OrderDir.Asc
                    Return "Asc"
                Case OrderDir.Desc
                    Return "Desc"
                Case Else
                    Throw New ArgumentOutOfRangeException("d")
            End Select
        End Function

        Private _col As BaseColumn
        Private _AliasInfo As IdentifierAliasInfo
        Private _orderDir As OrderDir
        ''' <summary>
        ''' Defaults to None, so GenSql falls back to the list's case flag unless a caller sets an
        ''' operation on the item.
        ''' </summary>
        Private _operationType As SqlBuilderColumnOperation.OperationType = SqlBuilderColumnOperation.OperationType.None

        Public Sub New(ByVal col As BaseColumn, ByVal orderDirection As OrderDir)
            ' Passes Nothing for alias info, so the encoder renders the column without table alias
            ' information from this item.
            Me.New(col, Nothing, orderDirection)
        End Sub

        Public Sub New(ByVal col As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo, ByVal orderDirection As OrderDir)
            Me.Column = col
            Me.AliasInfo = aliasInfo
            Me.OrderDirection = orderDirection
        End Sub


        Public Sub Reverse()
            ' Swaps Asc and Desc. A value outside the two members is left as it is.
            If Me.OrderDirection = OrderDir.Asc Then
                Me.OrderDirection = OrderDir.Desc
            ElseIf Me.OrderDirection = OrderDir.Desc Then
                Me.OrderDirection = OrderDir.Asc
            End If
        End Sub

        Public Property Column() As BaseColumn
            Get
                Return _col
            End Get
            Set(ByVal Value As BaseColumn)
                _col = Value
            End Set
        End Property

        Public Property AliasInfo() As IdentifierAliasInfo
            Get
                Return _AliasInfo
            End Get
            Set(ByVal Value As IdentifierAliasInfo)
                _AliasInfo = Value
            End Set
        End Property

        Public Property OperationType() As SqlBuilderColumnOperation.OperationType
            Get
                Return _operationType
            End Get
            Set(ByVal Value As SqlBuilderColumnOperation.OperationType)
                _operationType = Value
            End Set
        End Property

        Public Property OrderDirection() As OrderDir
            Get
                Return _orderDir
            End Get
            Set(ByVal Value As OrderDir)
                _orderDir = Value
            End Set
        End Property

        Public Const IML_TAG_ORDER_DIR As String = "OrderDir"

        ''' <summary>
        ''' Reads the OrderDir text and the Col child element. The direction goes through
        ''' ToOrderDir, so bad text raises ArgumentException. Alias info and operation type are not
        ''' read.
        ''' </summary>
        Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As OrderByItem
            Dim col As BaseColumn
            Dim dir As String

            Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
            dir = XmlDataObjectDefinition.DeserializeElementNode(myElement, Data.OrderByItem.IML_TAG_ORDER_DIR)
            col = XmlDataObjectDefinition.DeserializeColumnFromXmlElement(myElement("Col"))

            Dim oi As OrderByItem = New OrderByItem(col, Data.OrderByItem.ToOrderDir(dir))

            Return oi
        End Function


        Public Function SerializeToXml(ByVal name As String) As XmlElement
            Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
            Dim dirNode As XmlElement
            ' The direction is written as the enum member name, which ToOrderDir parses back.
            dirNode = XmlDataObjectDefinition.MakeXmlElementNode(Data.OrderByItem.IML_TAG_ORDER_DIR, Me._orderDir.ToString())
            Dim colNode As XmlElement
            colNode = XmlDataObjectDefinition.SerializeColumnToXmlElement(Me._col)
            myElement.AppendChild(dirNode)
            myElement.AppendChild(colNode)
            Return (myElement)
        End Function
    End Class


    ''' <summary>
    ''' Represents a value filter comparison based on a parameter name defined in the DataAccessSettings object.
    ''' </summary>
    <Serializable()> _
    Public Class ParameterValueFilter
        Inherits BaseFilter

        ''' <summary>
        ''' Used as the first step of the main constructor. The fields keep their initial values:
        ''' EqualsTo, not case-sensitive and no expansion.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal col As BaseColumn, ByVal param As String, ByVal op As ComparisonOperator, ByVal bExpandForeignKeyCol As Boolean)
            ' Nothing fits both the String and the IdentifierAliasInfo overloads; the CType makes
            ' the call pick the IdentifierAliasInfo overload.
            Me.New(col, param, op, bExpandForeignKeyCol, CType(Nothing, IdentifierAliasInfo))
        End Sub

        <Obsolete("This constructor will be removed from future versions. Use an overloaded version instead.")>
        Public Sub New(ByVal col As BaseColumn, ByVal param As String, ByVal op As ComparisonOperator, ByVal bExpandForeignKeyCol As Boolean, ByVal columnTableAlias As String)
            ' Alias info is set only when a table alias string is given, by building an
            ' IdentifierAliasInfo from that string.
            Me.New(col, param, op, bExpandForeignKeyCol, CType(Nothing, IdentifierAliasInfo))
            If Not IsNothing(columnTableAlias) Then
                Me.AliasInfo = New IdentifierAliasInfo(columnTableAlias, Nothing)
            End If
        End Sub


        Public Sub New(ByVal col As BaseColumn, ByVal param As String, ByVal op As ComparisonOperator, ByVal bExpandForeignKeyCol As Boolean,
                       ByVal aliasInfo As IdentifierAliasInfo)
            ' Values are assigned through the properties, so each one may raise FilterChanged, and
            ' the Column setter's ClobColumn check applies.
            Me.New()
            Me.Column = col
            Me.Parameter = param
            Me.FilterOperator = op
            Me.ExpandForeignKey = bExpandForeignKeyCol
            Me.AliasInfo = aliasInfo
        End Sub

        Public Sub New(ByVal col As BaseColumn, ByVal param As String)
            ' Uses EqualsTo with no foreign key expansion.
            Me.New(col, param, ComparisonOperator.EqualsTo, False)
        End Sub

        Public Sub New(ByVal col As BaseColumn, ByVal param As String, ByVal bExpandForeignKeyCol As Boolean)
            ' Uses EqualsTo with the given expansion flag.
            Me.New(col, param, BaseFilter.ComparisonOperator.EqualsTo, bExpandForeignKeyCol)
        End Sub

        Private _Column As BaseColumn
        Private _AliasInfo As IdentifierAliasInfo
        Private _Parameter As String
        Private _ComparisonOperator As BaseFilter.ComparisonOperator = BaseFilter.ComparisonOperator.EqualsTo
        Private _IsCaseSensitive As Boolean = False

        Private _ExpandForeignKey As Boolean = False

        ''' <summary>
        ''' The column that we are filtering on.
        ''' </summary>
        Public Property Column() As BaseColumn
            Get
                Return _Column
            End Get
            Set(ByVal value As BaseColumn)
                ' Throws ArgumentOutOfRangeException for any type derived from ClobColumn.
                ' IsSubclassOf is False for the type itself.
                If (Not value Is Nothing AndAlso value.[GetType]().IsSubclassOf(GetType(ClobColumn))) Then
                    Throw New ArgumentOutOfRangeException("value", value, Nothing)
                End If

                ' While no column has been set, any assignment is stored and raises FilterChanged,
                ' even an assignment of Nothing. After that, a change is detected with the stored
                ' column's Equals.
                If IsNothing(_Column) OrElse Not _Column.Equals(value) Then
                    _Column = value
                    RaiseFilterChanged()
                End If
            End Set
        End Property


        Public Property AliasInfo() As IdentifierAliasInfo
            Get
                Return _AliasInfo
            End Get
            Set(ByVal value As IdentifierAliasInfo)
                ' Nothing replacing Nothing and an equal object replacing an equal object are both
                ' ignored. Any other assignment stores the value and raises FilterChanged.
                If IsNothing(_AliasInfo) AndAlso IsNothing(value) Then
                    ' don't do anything
                ElseIf Not _AliasInfo Is Nothing AndAlso Not value Is Nothing AndAlso _AliasInfo.Equals(value) Then
                    ' don't do anything
                Else
                    _AliasInfo = value
                    RaiseFilterChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Name of a Parameter used in this filter.
        ''' </summary>
        Public Property Parameter() As String
            Get
                Return _Parameter
            End Get
            Set(ByVal value As String)
                ' The shared String.Equals accepts Nothing on either side and compares ordinally,
                ' so a change in letter case alone counts as a change.
                If Not String.Equals(_Parameter, value) Then
                    _Parameter = value
                    RaiseFilterChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' The operator used in the filter.
        ''' </summary>
        Public Property FilterOperator() As ComparisonOperator
            Get
                Return _ComparisonOperator
            End Get
            Set(ByVal value As ComparisonOperator)
                If _ComparisonOperator <> value Then
                    _ComparisonOperator = value
                    RaiseFilterChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Indicates if the filter is case-sensitive. Relevant for string columns.
        ''' </summary>
        ''' <remarks>When IsCaseSensitive value is changed 'FilterChanged' event is fired.</remarks>
        Public Property IsCaseSensitive() As Boolean
            Get
                Return _IsCaseSensitive
            End Get
            Set(ByVal value As Boolean)
                If _IsCaseSensitive <> value Then
                    _IsCaseSensitive = value
                    RaiseFilterChanged()
                End If
            End Set
        End Property


        Public Property ExpandForeignKey() As Boolean
            Get
                Return _ExpandForeignKey
            End Get
            Set(ByVal value As Boolean)
                ' Unlike the other setters, this stores the value without raising FilterChanged.
                _ExpandForeignKey = value
            End Set
        End Property

        Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
            ' Replace with the resolved filter
            If Not Me.Enabled Then Return New FilterExpression
            Dim f As BaseFilter = Resolve()
            Return f.ToSql(generationArgs, joinList)
        End Function

        Protected Friend Overrides Function Resolve() As BaseFilter
            Const IN_CSE = StringComparison.InvariantCulture

            ' The parameter value is read from DataAccessSettings.Current on every call, so the
            ' generated SQL uses the settings in effect at that moment. If the parameter is
            ' missing, the resulting filter compares against Nothing.
            If Not Me.Enabled Then Return Me
            Dim cp As DataAccessSettings = DataAccessSettings.Current
            Dim relevant As String = Nothing

            If cp.ContainsKey(Me.Parameter) Then
                ' The stored value must be a String or Nothing; any other type makes DirectCast
                ' throw InvalidCastException.
                relevant = DirectCast(cp.Item(Me.Parameter), String)
            End If
            Dim retStr As String = relevant
            ' A value that starts with <key, with letter case significant, and is not exactly <key
            ' /> is read as serialized key XML. The filter then uses that key's value for this
            ' filter's column. For example, for a key holding ID and Region values, a filter on
            ' Region takes the Region value's text. If the key has no value for the column, the
            ' filter compares against Nothing.
            If retStr IsNot Nothing AndAlso retStr.StartsWith("<key", IN_CSE) AndAlso "<key />" <> retStr Then
                ' Here, we create a value filter instead of a parameter value filter
                Dim generatedKey As KeyValue = KeyValue.XmlToKey(retStr)

                Dim colValue As ColumnValue = generatedKey.GetColumnValue(Me.Column)


                If (colValue Is Nothing) Then
                    retStr = Nothing
                Else
                    retStr = colValue.ToString()
                End If
            End If
            ' Carries over the operator, expansion flag and alias info; case sensitivity is copied
            ' on the next line.
            Dim fil As ColumnValueFilter = New ColumnValueFilter(Me.Column, retStr, Me.FilterOperator, Me.ExpandForeignKey, Me.AliasInfo)
            fil.IsCaseSensitive = Me.IsCaseSensitive
            Return fil
        End Function

        Protected Friend Overrides Function IsResolved() As Boolean
            ' Always reports unresolved, so callers call Resolve again and pick up the current
            ' parameter value each time.
            Return False
        End Function

        ''' <summary>
        ''' Compares table names after invariant upper-casing, so names that differ only in case
        ''' match. A Nothing table throws ArgumentNullException.
        ''' </summary>
        Protected Friend Overrides Function IsFilterForTable(ByVal table As TableDefinition) As Boolean
            If table Is Nothing Then
                Throw New ArgumentNullException("table")
            End If

            If StringUtils.InvariantUCase(Me.Column.TableDefinition.Name).Equals(StringUtils.InvariantUCase(table.Name)) Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Const IML_TAG_EXPAND_FOREIGN_KEY As String = "ExpFK"

        Public Overloads Shared Function DeSerializeFromXml(ByVal myElementStr As String) As ParameterValueFilter
            Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
            Dim col As BaseColumn = XmlDataObjectDefinition.DeserializeColumnFromXmlElement(myElement("Col"))
            ' Aliases, parameter name, operator and case flag are found by their tag names under
            ' the root element.
            Dim [alias] As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_COLUMN_ALIAS)
            Dim tableAlias As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_COLUMN_TABLE_ALIAS)
            Dim colParam As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, "ColParam")
            ' Reads the enabled attribute written by SerializeToXml, which holds True or False,
            ' and converts it with CType.
            Dim isEnabled As Boolean = CType(myElement.GetAttribute("enabled"), Boolean)
            Dim bExpandForeignKey As Boolean = CType(XmlDataObjectDefinition.DeserializeElementNode(myElement, Data.ParameterValueFilter.IML_TAG_EXPAND_FOREIGN_KEY), Boolean)
            Dim op As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_OPERATOR)
            Dim caseSensitiveText As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_CASE_SENSITIVE)

            Dim c As ParameterValueFilter = New ParameterValueFilter(col, colParam)
            ' An IdentifierAliasInfo is always attached, even when both aliases were written as
            ' empty strings.
            Dim filterAliasInfo As New IdentifierAliasInfo
            filterAliasInfo.CurrentColumnAlias = [alias]
            filterAliasInfo.CurrentTableAlias = tableAlias
            c.AliasInfo = filterAliasInfo
            ' The expansion flag, enabled state and operator are set on fields directly rather
            ' than through setters.
            c._ExpandForeignKey = bExpandForeignKey
            c._Enabled = isEnabled
            ' Parsing is case-sensitive, so the text must match the member name exactly as
            ' SerializeToXml writes it with ToString.
            c._ComparisonOperator = CType([Enum].Parse(GetType(BaseFilter.ComparisonOperator), op, False), BaseFilter.ComparisonOperator)
            ' A missing or blank case element leaves IsCaseSensitive at its default of False.
            If caseSensitiveText IsNot Nothing AndAlso caseSensitiveText.Trim() <> "" Then
                c.IsCaseSensitive = Boolean.Parse(caseSensitiveText)
            End If
            Return c
        End Function

        Public Overrides Function SerializeToXml(ByVal name As String) As XmlElement
            Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
            ' The filter-type attribute marks the element as this filter type; the enabled
            ' attribute stores the state as True or False.
            myElement.SetAttribute(BaseFilter.IML_ATTRIBUTE_FILTER_TYPE, BaseFilter.FILTER_TYPE_PARAMETER_VALUE)
            myElement.SetAttribute("enabled", CType(Me._Enabled, String))
            Dim tableAlias As String = ""
            Dim columnAlias As String = ""

            ' Without alias info, both alias elements are written as empty strings.
            If Not Me.AliasInfo Is Nothing Then
                columnAlias = Me.AliasInfo.CurrentColumnAlias
                tableAlias = Me.AliasInfo.CurrentTableAlias
            End If

            Dim colNode As XmlElement
            colNode = XmlDataObjectDefinition.SerializeColumnToXmlElement(Me._Column)
            Dim aliasNode As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COLUMN_ALIAS, columnAlias)
            Dim tableAliasNode As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COLUMN_TABLE_ALIAS, tableAlias)
            Dim colParamNode As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode("ColParam", Me._Parameter)
            Dim expandForeignKeyNode As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(Data.ParameterValueFilter.IML_TAG_EXPAND_FOREIGN_KEY, CType(Me._ExpandForeignKey, String))
            Dim opNode As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_OPERATOR, Me._ComparisonOperator.ToString())
            Dim bIsCaseInSenitive As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_CASE_SENSITIVE, Me._IsCaseSensitive.ToString())
            myElement.AppendChild(colNode)
            myElement.AppendChild(aliasNode)
            myElement.AppendChild(tableAliasNode)
            myElement.AppendChild(colParamNode)
            myElement.AppendChild(expandForeignKeyNode)
            myElement.AppendChild(opNode)
            myElement.AppendChild(bIsCaseInSenitive)
            Return myElement
        End Function

        Protected Friend Overrides Sub SetTableAlias(ByVal tableALias As String)
            ' Existing alias info is changed in place, which does not go through the AliasInfo
            ' setter and raises no FilterChanged. When there is none, the new object is assigned
            ' through the setter, which raises FilterChanged before the table alias is set.
            If Me.AliasInfo IsNot Nothing Then
                Me.AliasInfo.CurrentTableAlias = tableALias
            Else
                Me.AliasInfo = New IdentifierAliasInfo
                Me.AliasInfo.CurrentTableAlias = tableALias
            End If
        End Sub


    End Class

End Namespace
