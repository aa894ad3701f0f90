' Describes a query over one table as a select list, joins, a where clause, grouping, ordering and
' optional date clusters, runs it through KeylessVirtualTable.GetRecordList, and caches the
' resulting records in aa. LoadData is the hub. It expands custom-query joins, validates the
' select list, and builds the column selections, group-by and join filters. It then runs one query
' per cluster interval, merges the rows, and can append a remainder record computed from a
' separate total query. The Lookup and Get…Column methods call LoadData first and then read values
' out of aa by column index or name, dropping the remainder record or padding the result as asked.
' Cached records stay in place until PageSize, PageIndex, GenerateTotal, DataChanged or an
' enforced load clears them, and a stored ErrorMessage blocks reloads until it is cleared.
Imports System.Collections
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data
Imports System.Data.Common
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports BaseClasses.Data
Imports Microsoft.VisualBasic
Imports System.Globalization

Namespace BaseClasses.Data
    ''' <summary>
    ''' Holds two kinds of state: the mutable query description (select items, joins, filters,
    ''' ordering, clusters) and the last load result (aa, TotalRecordArray, ErrorMessage,
    ''' _ClusterDate, Dimention). Callers build the description first and then read results through
    ''' the accessors, which trigger LoadData themselves. A non-forced LoadData reuses aa when it is
    ''' non-Nothing, so any change to the description that should alter the result must also clear
    ''' aa, or set DataChanged to True.
    ''' </summary>
    Public Class DataSource
        Inherits System.Object

#Region "Private Members"
        ''' <summary>
        ''' Backing flag for DataChanged. Setting the property to True also clears ErrorMessage and
        ''' the cached records; setting it to False only stores the flag.
        ''' </summary>
        Private _DataChanged As Boolean
        Private Const MISC As String = "Misc"
        ''' <summary>
        ''' Holds the KeylessVirtualTable built by CreateNewTableInstance rather than the table
        ''' passed in. ProcessCustomQuery may replace this table's TableDefinition during loading;
        ''' the caller's parent table object is not touched by that replacement.
        ''' </summary>
        Private _TableInstance As BaseTable
        Private _Name As String

        ''' <summary>
        ''' Public field next to the WhereClause property. LoadData and ProcessWhereClause read this
        ''' field directly, so they see exactly what is stored here, without the lazy creation the
        ''' property getter performs.
        ''' </summary>
        <CLSCompliant(False)> _
        Public _WhereClause As WhereClause

        ''' <summary>
        ''' Page size used by LoadData. Zero means no paging, and TopCount then falls back to
        ''' pageIndex + 1.
        ''' </summary>
        Private _PageSize As Integer
        ''' <summary>
        ''' Zero-based page index passed to GetRecordList. A change through the property clears the
        ''' cached records.
        ''' </summary>
        Private _PageIndex As Integer
        ''' <summary>
        ''' Set at the end of each successful load to the column count of the query table, or to 0
        ''' when no records were produced.
        ''' </summary>
        Private _Dimention As Integer
        ''' <summary>
        ''' Join list. AddJoin drops entries that equal an existing one. ProcessCustomQuery and
        ''' CreateCompoundFilter sort it, expand it and prune it in place during loading, so its
        ''' contents after a load may differ from what callers added.
        ''' </summary>
        Private _Joins As List(Of TableJoin)
        ''' <summary>
        ''' Stays Nothing until the OrderBy property is first read. At that moment it is created
        ''' with the ExpandForeignKeyColumns and IsCaseInSensitive values current at that time.
        ''' </summary>
        Private _OrderBy As OrderBy
        ''' <summary>
        ''' Maps a column name (code, display, unique or internal name) to an OrderByItem.OrderDir.
        ''' UpdateOrderBy turns entries into real OrderBy items only once the query columns exist.
        ''' </summary>
        Private _OrderByCandidates As Hashtable
        Private _GroupBy As GroupBy
        Private _IsDistinct As Boolean = False
        ''' <summary>
        ''' Select list in the order items were added. LoadData builds the query table's columns
        ''' from it in that order, so integer column arguments to Lookup and the Get…Column methods
        ''' refer to positions in that column list.
        ''' </summary>
        Private _Select As List(Of SelectItem)
        Private _DataSet As DataSet
        ''' <summary>
        ''' Backing store for aa. Nothing means no valid load result. The PageSize, PageIndex,
        ''' GenerateTotal and DataChanged setters, Reset and an enforced LoadData set it back to
        ''' Nothing.
        ''' </summary>
        Private _DataSource As ArrayList
        Private _ThreeDimDataSource As List(Of ArrayList) = New List(Of ArrayList)()
        ''' <summary>
        ''' Passed to every SqlBuilderColumnSelection and to the OrderBy and GroupBy objects when
        ''' they are created.
        ''' </summary>
        Private _ExpandForeignKeyColumns As Boolean = False
        ''' <summary>
        ''' When True, LoadData runs a second, ungrouped total query and appends a remainder record
        ''' to aa. Several accessors switch it on themselves before loading.
        ''' </summary>
        Private _GenerateTotal As Boolean = False
        ''' <summary>
        ''' Holds the single record returned by the total query. It is set to Nothing when that
        ''' query returns no record or more than one, and CreateMiscRecord and the percentage
        ''' methods then fall back.
        ''' </summary>
        Private _TotalRecordArray As ArrayList
        ''' <summary>
        ''' Aggregate columns whose operation is Average. CreateColumnSelectionsForTotal clears and
        ''' refills this list on each total pass, and CreateMiscRecord gives these columns the grand
        ''' value instead of a remainder.
        ''' </summary>
        Private _AverageColumns As ArrayList
        ''' <summary>
        ''' Controls string comparison in CompareObjects, the join filters built by
        ''' CreateCompoundFilter, and the OrderBy and GroupBy objects created afterwards.
        ''' </summary>
        Private _IsCaseInSensitive As Boolean = False
        ''' <summary>
        ''' Holds the message of the last exception caught in LoadData. While it is non-empty, a
        ''' non-forced LoadData returns at once without querying, and the Lookup methods rethrow it
        ''' when aa is empty.
        ''' </summary>
        Private _ErrorMessage As String = ""
        ''' <summary>
        ''' True after any constructor that takes arguments or after Initialize. The parameterless
        ''' constructor leaves it False and leaves the select list, the joins and the table as
        ''' Nothing.
        ''' </summary>
        Private _Initialized As Boolean = False
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Leaves the query members unset. Initialize must run before AddSelectItem, LoadData or
        ''' the accessors are used; GetFirstStartDate relies on exactly this sequence.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Sets up an empty query over a private copy of table. pageSize and pageIndex seed the
        ''' paging state, and generateTotal decides whether a remainder record is produced.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal table As BaseTable, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByVal generateTotal As Boolean)
            MyBase.New()
            _GenerateTotal = generateTotal
            ' initialize the members
            _WhereClause = New WhereClause()
            _Select = New List(Of SelectItem)()
            _Joins = New List(Of TableJoin)()
            _Name = name
            _PageIndex = pageIndex
            _PageSize = pageSize
            ' The query runs against a new KeylessVirtualTable whose definition and adapter are
            ' derived from table, so later definition swaps during loading stay local to this
            ' instance.
            _TableInstance = CreateNewTableInstance(table)
            _OrderBy = Nothing
            ' Assigned through the property, so an empty candidate table exists before
            ' AddAggregateOrderBy or UpdateOrderBy read it.
            OrderByCandidates = New Hashtable()
            _Initialized = True
        End Sub

        ''' <summary>
        ''' Same as the full constructor with GenerateTotal False, so no total query runs unless an
        ''' accessor turns it on later.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal table As BaseTable, ByVal pageSize As Integer, ByVal pageIndex As Integer)
            MyBase.New()
            _GenerateTotal = False
            ' initialize the members
            _WhereClause = New WhereClause()
            _Select = New List(Of SelectItem)()
            _Joins = New List(Of TableJoin)()
            _Name = name
            _PageIndex = pageIndex
            _PageSize = pageSize
            _TableInstance = CreateNewTableInstance(table)
            _OrderBy = Nothing
            OrderByCandidates = New Hashtable()
            _Initialized = True
        End Sub

        ''' <summary>
        ''' Page size and page index both start at 0, which means LoadData computes TopCount as 1
        ''' unless a later call passes other paging values.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal table As BaseTable)
            MyBase.New()
            _GenerateTotal = False
            ' initialize the members
            _WhereClause = New WhereClause()
            _Select = New List(Of SelectItem)()
            _Joins = New List(Of TableJoin)()
            _Name = name
            _PageIndex = 0
            _PageSize = 0
            _TableInstance = CreateNewTableInstance(table)
            _OrderBy = Nothing
            OrderByCandidates = New Hashtable()
            _Initialized = True
        End Sub

        ''' <summary>
        ''' Reinitialises an existing instance exactly as the matching constructor would. It leaves
        ''' _GroupBy, the cluster settings, IndexField, ErrorMessage and the cached records in
        ''' place; callers that reuse an instance should clear those separately if needed.
        ''' </summary>
        Public Sub Initialize(ByVal name As String, ByVal table As BaseTable, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByVal generateTotal As Boolean)
            _GenerateTotal = generateTotal
            ' initialize the members
            _WhereClause = New WhereClause()
            _Select = New List(Of SelectItem)()
            _Joins = New List(Of TableJoin)()
            _Name = name
            _PageIndex = pageIndex
            _PageSize = pageSize
            _TableInstance = CreateNewTableInstance(table)
            _OrderBy = Nothing
            OrderByCandidates = New Hashtable()
            _Initialized = True
        End Sub

        ''' <summary>
        ''' Same as the five-argument Initialize with GenerateTotal False.
        ''' </summary>
        Public Sub Initialize(ByVal name As String, ByVal table As BaseTable, ByVal pageSize As Integer, ByVal pageIndex As Integer)
            _GenerateTotal = False
            ' initialize the members
            _WhereClause = New WhereClause()
            _Select = New List(Of SelectItem)()
            _Joins = New List(Of TableJoin)()
            _Name = name
            _PageIndex = pageIndex
            _PageSize = pageSize
            _TableInstance = CreateNewTableInstance(table)
            _OrderBy = Nothing
            OrderByCandidates = New Hashtable()
            _Initialized = True
        End Sub

        ''' <summary>
        ''' Same as the page-based Initialize with page size and page index 0.
        ''' </summary>
        Public Sub Initialize(ByVal name As String, ByVal table As BaseTable)
            _GenerateTotal = False
            ' initialize the members
            _WhereClause = New WhereClause()
            _Select = New List(Of SelectItem)()
            _Joins = New List(Of TableJoin)()
            _Name = name
            _PageIndex = 0
            _PageSize = 0
            _TableInstance = CreateNewTableInstance(table)
            _OrderBy = Nothing
            OrderByCandidates = New Hashtable()
            _Initialized = True
        End Sub
#End Region

#Region "Public Properties"
        ''' <summary>
        ''' Flag that callers set when the underlying data has changed, so the next load queries
        ''' again.
        ''' </summary>
        Public Property DataChanged() As Boolean
            Get
                Return _DataChanged
            End Get
            Set(ByVal value As Boolean)
                ' Clearing the stored error matters because LoadData refuses to run while
                ' ErrorMessage is non-empty. Clearing aa makes the next non-forced LoadData query
                ' instead of returning the cache.
                If value = True Then
                    Me.ErrorMessage = ""
                    Me.aa = Nothing
                End If
                _DataChanged = value
            End Set
        End Property

        Public Property TableInstance() As BaseTable
            Get
                Return _TableInstance
            End Get
            Set(ByVal Value As BaseTable)
                _TableInstance = Value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal Value As String)
                _Name = Value
            End Set
        End Property

        ''' <summary>
        ''' Recreates an empty WhereClause when the field is Nothing, so callers can chain AddFilter
        ''' or iAND calls without a null check.
        ''' </summary>
        Public Property WhereClause() As WhereClause
            Get
                If _WhereClause Is Nothing Then
                    _WhereClause = New WhereClause()
                End If
                Return _WhereClause
            End Get
            Set(ByVal Value As WhereClause)
                _WhereClause = Value
            End Set
        End Property

        Public Property PageSize() As Integer
            Get
                Return _PageSize
            End Get
            Set(ByVal Value As Integer)
                ' A different page size invalidates the cached records. Assigning the same value
                ' keeps them.
                If _PageSize <> Value Then
                    _DataSource = Nothing
                End If
                _PageSize = Value
            End Set
        End Property

        Public Property PageIndex() As Integer
            Get
                Return _PageIndex
            End Get
            Set(ByVal Value As Integer)
                ' A different page index invalidates the cached records. Assigning the same value
                ' keeps them.
                If _PageIndex <> Value Then
                    _DataSource = Nothing
                End If
                _PageIndex = Value
            End Set
        End Property

        ''' <summary>
        ''' Column count of the last load, or 0 when the load produced no records.
        ''' </summary>
        Protected Property Dimention() As Integer
            Get
                Return _Dimention
            End Get
            Set(ByVal Value As Integer)
                _Dimention = Value
            End Set
        End Property

        ''' <summary>
        ''' Lazily creates the order list with the flags current at first access. UpdateOrderBy
        ''' copies the current flags onto it again on each load.
        ''' </summary>
        Public Property OrderBy() As OrderBy
            Get
                If _OrderBy Is Nothing Then
                    _OrderBy = New OrderBy(_ExpandForeignKeyColumns, _IsCaseInSensitive)
                End If
                Return _OrderBy
            End Get
            Set(ByVal Value As OrderBy)
                _OrderBy = Value
            End Set
        End Property

        ''' <summary>
        ''' Aggregate order by candidates (column name and direction)
        ''' </summary>
        Public Property OrderByCandidates() As Hashtable
            Get
                Return _OrderByCandidates
            End Get
            Set(ByVal Value As Hashtable)
                _OrderByCandidates = Value
            End Set
        End Property

        ''' <summary>
        ''' Lazily created through the setter. Unlike OrderBy, its flags are not re-synced later, so
        ''' they stay as they were at first access.
        ''' </summary>
        Public Property GroupBy() As GroupBy
            Get
                If _GroupBy Is Nothing Then
                    Me.GroupBy = New GroupBy(_ExpandForeignKeyColumns, _IsCaseInSensitive)
                End If
                Return _GroupBy
            End Get
            Set(ByVal Value As GroupBy)
                _GroupBy = Value
            End Set
        End Property

        ''' <summary>
        ''' The list reference itself cannot be replaced, but its contents can change:
        ''' GetFirstStartDate appends to another instance's list directly, bypassing the duplicate
        ''' check in AddJoin.
        ''' </summary>
        Public ReadOnly Property Joins() As List(Of TableJoin)
            Get
                Return _Joins
            End Get
        End Property

        Public Property IsDistinct() As Boolean
            Get
                Return _IsDistinct
            End Get
            Set(ByVal Value As Boolean)
                _IsDistinct = Value
            End Set
        End Property

        ''' <summary>
        ''' Items in this list are altered during loading, because CreateColumnSelections and
        ''' CreateMultipDimColumn replace each item's Column or LeftItem.Column with a renamed
        ''' clone.
        ''' </summary>
        Public ReadOnly Property SelectItems() As List(Of SelectItem)
            Get
                Return _Select
            End Get
        End Property

        ''' <summary>
        ''' This object will store the first dimention of the internal data source
        ''' so that we can prevent DS to be initailized every time it is called
        ''' </summary>
        Public Property aa() As ArrayList
            Get
                ' Returns the cached rows. After a load, aa holds one KeylessVirtualRecord per
                ' query row (or per distinct IndexField value), followed by the remainder record
                ' when GenerateTotal produced one.
                Return _DataSource
            End Get
            Set(ByVal Value As ArrayList)
                _DataSource = Value
            End Set
        End Property

        ''' <summary>
        ''' In order to support 3 dimention DataSource, We expand our original arrayList to a List of A double polarity
        ''' with the help of generic List, this property allows encapsulating and extending our original idea on this object
        ''' dimention. 
        ''' </summary>
        ''' <remarks></remarks>
        Public Property ThreeDimDataSource() As Generic.List(Of ArrayList)
            Get
                Return _ThreeDimDataSource
            End Get
            Set(ByVal Value As Generic.List(Of ArrayList))
                _ThreeDimDataSource = Value
            End Set
        End Property


        ''' <summary>
        ''' as all data are loaded internal this is to save the way of saving those data when they are loaded...
        ''' </summary>
        Public Property DataSet() As DataSet
            Get
                Return _DataSet
            End Get
            Set(ByVal Value As DataSet)
                _DataSet = Value
            End Set
        End Property

        ''' <summary>
        ''' Copied into new column selections on every load, but into OrderBy and GroupBy only when
        ''' those objects are first created. UpdateOrderBy later refreshes the OrderBy copy.
        ''' </summary>
        Public Property ExpandForeignKeyColumns() As Boolean
            Get
                Return _ExpandForeignKeyColumns
            End Get
            Set(ByVal Value As Boolean)
                _ExpandForeignKeyColumns = Value
            End Set
        End Property

        Public Property GenerateTotal() As Boolean
            Get
                Return _GenerateTotal
            End Get
            Set(ByVal Value As Boolean)
                ' Changing the flag clears the cached records. Accessors depend on this: they set
                ' GenerateTotal and then call LoadData(False), which then queries again with or
                ' without the remainder record.
                If Value <> _GenerateTotal Then
                    Me.aa = Nothing
                End If
                _GenerateTotal = Value
            End Set
        End Property

        ''' <summary>
        ''' total record contains total values in normal DataSource
        ''' </summary>
        ''' <remarks></remarks>
        Public Property TotalRecordArray() As ArrayList
            Get
                ' Filled by LoadData when GenerateTotal is on. Otherwise it keeps whatever value
                ' an earlier load left.
                Return _TotalRecordArray
            End Get
            Set(ByVal Value As ArrayList)
                _TotalRecordArray = Value
            End Set
        End Property
        ''' <summary>
        ''' These are columns that hold average values for eat clusters
        ''' any other value will be set to 0 
        ''' </summary>
        ''' <remarks></remarks>
        Public Property AverageColumns() As ArrayList
            Get
                ' Created on first read so CreateColumnSelectionsForTotal can call Clear without a
                ' null check.
                If _AverageColumns Is Nothing Then
                    _AverageColumns = New ArrayList()
                End If
                Return _AverageColumns
            End Get
            Set(ByVal Value As ArrayList)
                _AverageColumns = Value
            End Set
        End Property

        ''' <summary>
        ''' Read when new OrderBy and GroupBy objects are created, pushed onto OrderBy by
        ''' UpdateOrderBy, and used directly by CompareObjects and the join filters.
        ''' </summary>
        Public Property IsCaseInSensitive() As Boolean
            Get
                Return _IsCaseInSensitive
            End Get
            Set(ByVal Value As Boolean)
                _IsCaseInSensitive = Value
            End Set
        End Property

        ''' <summary>
        ''' Written by LoadData's catch block and cleared by an enforced LoadData or by setting
        ''' DataChanged to True.
        ''' </summary>
        Public Property ErrorMessage() As String
            Get
                Return _ErrorMessage
            End Get
            Set(ByVal Value As String)
                _ErrorMessage = Value
            End Set
        End Property

        ''' <summary>
        ''' Lets callers tell an instance made by the parameterless constructor from one that has
        ''' been set up.
        ''' </summary>
        Public ReadOnly Property Initialized() As Boolean
            Get
                Return _Initialized
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Convenience overload that joins without table aliases and, unless another type is given,
        ''' uses an inner join.
        ''' </summary>
        Public Sub AddJoin(ByVal column1 As BaseColumn, ByVal tableInstance1 As BaseTable, ByVal column2 As BaseColumn, ByVal tableInstance2 As BaseTable, Optional ByVal joinType As BaseFilter.JoinType = BaseFilter.JoinType.Inner)
            AddJoin(column1, tableInstance1, "", column2, tableInstance2, "", joinType)
        End Sub

        ''' <summary>
        ''' Wraps each non-empty alias string in an IdentifierAliasInfo and leaves an empty alias as
        ''' Nothing. The join uses an equality comparison with bIsCaseSensitive False, so the
        ''' duplicate check ignores case.
        ''' </summary>
        Public Sub AddJoin(ByVal column1 As BaseColumn, ByVal tableInstance1 As BaseTable, ByVal column1TableAlias As String, ByVal column2 As BaseColumn, ByVal tableInstance2 As BaseTable, ByVal column2TableAlias As String, ByVal joinType As BaseFilter.JoinType)
            Dim leftAlias As IdentifierAliasInfo = Nothing
            Dim rightAlias As IdentifierAliasInfo = Nothing

            If Not String.IsNullOrEmpty(column1TableAlias) Then
                leftAlias = New IdentifierAliasInfo(column1TableAlias, "")
            End If

            If Not String.IsNullOrEmpty(column2TableAlias) Then
                rightAlias = New IdentifierAliasInfo(column2TableAlias, "")
            End If

            Me.AddJoin(column1, tableInstance1, leftAlias, column2, tableInstance2, rightAlias, BaseFilter.ComparisonOperator.EqualsTo, False, joinType)
        End Sub

        ''' <summary>
        ''' Inner-join variant of the alias overload.
        ''' </summary>
        Public Sub AddJoin(ByVal column1 As BaseColumn, ByVal tableInstance1 As BaseTable, ByVal column1TableAlias As String, ByVal column2 As BaseColumn, ByVal tableInstance2 As BaseTable, ByVal column2TableAlias As String)
            AddJoin(column1, tableInstance1, column1TableAlias, column2, tableInstance2, column2TableAlias, BaseFilter.JoinType.Inner)
        End Sub

        ''' <summary>
        ''' This method adds join condition to data source, it wrraps to a more robust method than itself
        ''' </summary>
        ''' <param name="column1"></param>
        ''' <param name="tableInstance1"></param>
        ''' <param name="op"></param>
        ''' <param name="bIsCaseSensitive"></param>
        ''' <param name="column2"></param>
        ''' <param name="tableInstance2"></param>
        ''' <param name="joinType"></param>
        ''' <remarks></remarks>
        Public Sub AddJoin(ByVal column1 As BaseColumn, ByVal tableInstance1 As BaseTable, ByVal column2 As BaseColumn, ByVal tableInstance2 As BaseTable, ByVal op As BaseFilter.ComparisonOperator, ByVal bIsCaseSensitive As Boolean, ByVal joinType As BaseFilter.JoinType)
            ' Passes one blank IdentifierAliasInfo object to both sides of the join, so the left
            ' and right alias references point to the same instance.
            Dim aliasInfo As IdentifierAliasInfo = New IdentifierAliasInfo("", "")
            Me.AddJoin(column1, tableInstance1, aliasInfo, column2, tableInstance2, aliasInfo, op, bIsCaseSensitive, joinType)
        End Sub

        ''' <summary>
        ''' Builds the TableJoin and appends it unless an existing join is Equal to it. The
        ''' comparison ignores case when bIsCaseSensitive is False, so adding the same join twice
        ''' leaves one entry.
        ''' </summary>
        Public Sub AddJoin(ByVal column1 As BaseColumn, ByVal tableInstance1 As BaseTable, ByVal aliasInfo1 As IdentifierAliasInfo, ByVal column2 As BaseColumn, ByVal tableInstance2 As BaseTable, ByVal aliasInfo2 As IdentifierAliasInfo, ByVal op As BaseFilter.ComparisonOperator, ByVal bIsCaseSensitive As Boolean, ByVal joinType As BaseFilter.JoinType)
            Dim temp As New TableJoin()

            temp.JoinType = joinType
            temp.LeftColumn = column1
            temp.LeftTableInstance = tableInstance1
            temp.LeftAlias = aliasInfo1
            temp.RightColumn = column2
            temp.RightTableInstance = tableInstance2
            temp.RightAlias = aliasInfo2
            temp.JoinOperation = op
            temp.bIsCaseSensitive = bIsCaseSensitive

            ' The first Equal match discards the new join entirely, including its join type and
            ' operator, and returns without adding anything.
            If Me._Joins.Count > 0 Then
                For Each tempJoin As TableJoin In Me._Joins
                    If tempJoin.Equal(temp, Not bIsCaseSensitive) Then
                        Return
                    End If
                Next
            End If
            _Joins.Add(temp)
        End Sub

        ''' <summary>
        ''' Skips an item that the list already Contains, so adding the same SelectItem object twice
        ''' leaves one entry.
        ''' </summary>
        Public Sub AddSelectItem(ByVal item As SelectItem)
            If Not _Select.Contains(item) Then
                _Select.Add(item)
            End If
        End Sub

        ''' <summary>
        ''' The first direction registered for a name wins, and later calls with the same name are
        ''' ignored. The entry is matched to a column only inside UpdateOrderBy during LoadData.
        ''' </summary>
        Public Sub AddAggregateOrderBy(ByVal columnName As String, ByVal direction As OrderByItem.OrderDir)
            If Not OrderByCandidates.ContainsKey(columnName) Then
                OrderByCandidates.Add(columnName, direction)
            End If
        End Sub

        ''' <summary>
        ''' This method resets the properties of the DataSource if the DS is used in the DSDynamic List
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Reset()
            ' Clears grouping, ordering, joins, filters, the select list and the cached rows.
            ' Paging, OrderByCandidates, cluster settings, IndexField and GenerateTotal are left
            ' as they are.
            Me.GroupBy.Reset()
            Me.OrderBy.Reset()
            _Joins.Clear()
            Me.WhereClause = New WhereClause()
            _Select.Clear()
            ' Dropping the cache makes the next LoadData query with whatever new definition the
            ' caller builds.
            Me.aa = Nothing
        End Sub

#Region "DataSource Cluster Logic"
        ''' <summary>
        ''' Cluster start date stored as a short date string in the current culture. LoadData parses
        ''' it back with DateTime.Parse, so it must round-trip under the same culture.
        ''' </summary>
        <CLSCompliant(False)> _
        Protected _FirstStartDate As String = ""
        ''' <summary>
        ''' Represent the firstDate reminder associated to the listing
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property FirstStartDate() As String
            Get
                Return _FirstStartDate
            End Get
        End Property

        ''' <summary>
        ''' in case we have a cluster, we needd to know the item to cluster by...
        ''' </summary>
        ''' <remarks></remarks>
        <CLSCompliant(False)> _
        Protected _clusterItem As SelectItem

        <CLSCompliant(False)> _
        Protected _clusterDirection As OrderByItem.OrderDir

        ''' <summary>
        ''' Interval name matched case-sensitively against "Year", "Quarter", "Month", "Week" and
        ''' "Day". The alignment steps in LoadData have no "Day" case, so a day cluster starts on
        ''' the given date itself.
        ''' </summary>
        <CLSCompliant(False)> _
        Protected _clusterInterval As String

        ''' <summary>
        ''' Number of cluster intervals, and therefore the number of queries LoadData runs. The
        ''' default of 1 gives one pass with no date filter when no cluster is set.
        ''' </summary>
        <CLSCompliant(False)> _
        Protected _clusterSize As Integer = 1

        ''' <summary>
        ''' Set only by SetClusters. While it is False, LoadData adds no date range filter and fills
        ''' no label columns.
        ''' </summary>
        <CLSCompliant(False)> _
        Protected _HasCluster As Boolean = False
        Public ReadOnly Property HasCluster() As Boolean
            Get
                Return _HasCluster
            End Get
        End Property

        ''' <summary>
        ''' Start date of each cluster in query order, written by LoadData and read by
        ''' FormatByPagination through _EvaluatingDataSourceIndex.
        ''' </summary>
        <CLSCompliant(False)> _
        Private _ClusterDate As DateTime()

        ''' <summary>
        ''' create an instance for the cluster in order to have the suitable instance to the datasource
        ''' </summary>
        ''' <param name="clusterItem">Select Item allowing the cluster generation</param>
        ''' <param name="clusterSize">size of the cluster</param>
        ''' <param name="firstStartDate">first start date of the interval</param>
        ''' <param name="interval">interval of the cluster (day, week , month, year)</param>
        ''' <remarks></remarks>
        Public Sub SetClusters(ByVal clusterItem As BaseClasses.Data.SelectItem, ByVal clusterSize As Integer, ByVal firstStartDate As String, ByVal interval As String)
            ' Turns on clustering. A first start date that parses as a Long is treated as a
            ' Windows file time, for example the value from DateTime.ToFileTime; otherwise it is
            ' parsed as a date. When neither parse succeeds the previous _FirstStartDate is kept,
            ' and if that is empty, LoadData derives one through GetFirstStartDate.
            _clusterItem = clusterItem
            Dim startDate As DateTime
            Dim firstStartDateInt As Long = Nothing
            If (Long.TryParse(firstStartDate, firstStartDateInt)) Then
                Me._FirstStartDate = (DateTime.FromFileTime(Long.Parse(firstStartDate))).ToShortDateString()
            ElseIf (DateTime.TryParse(firstStartDate, startDate)) Then
                Me._FirstStartDate = DateTime.Parse(firstStartDate).ToShortDateString()
            End If
            _clusterInterval = interval
            _clusterSize = clusterSize
            _HasCluster = True
        End Sub

        ''' <summary>
        ''' Builds the two label columns for the cluster item, "_To" first and then "_From", cloned
        ''' from the inner column when the item's table is virtual. For an item with code name
        ''' OrderDate and no alias the columns are OrderDate_To and OrderDate_From; with an alias
        ''' such as Period they become Period_To and Period_From. No columns are returned when the
        ''' cluster item is missing or is not a plain column.
        ''' </summary>
        Protected Function CreateClusterLabelColumn() As List(Of BaseColumn)
            Dim columnList As List(Of BaseColumn) = New List(Of BaseColumn)()
            Dim col As BaseColumn = Nothing

            If (Not _clusterItem Is Nothing AndAlso _clusterItem.Type = SelectItem.ItemType.Column) Then

                If (_clusterItem.Column.TableDefinition.TableType = TableDefinition.TableTypes.Virtual) Then
                    col = CType(_clusterItem.Column.InnerColumn.Clone(), BaseColumn)
                    col.CodeName = _clusterItem.Column.CodeName
                Else
                    col = CType(_clusterItem.Column.Clone(), BaseColumn)
                    col.CodeName = _clusterItem.Column.CodeName
                End If

                If (Not String.IsNullOrEmpty(_clusterItem.GetAs)) Then
                    col.Name = _clusterItem.GetAs
                    col.CodeName = _clusterItem.GetAs
                End If

                ' Falls back to the display name so the suffix is never appended to an empty code
                ' name.
                If (String.IsNullOrEmpty(col.CodeName)) Then
                    col.CodeName = col.Name
                End If
                col.CodeName += "_To"
                col.Name += "_To"
                columnList.Add(col)


                If (_clusterItem.Column.TableDefinition.TableType = TableDefinition.TableTypes.Virtual) Then
                    col = CType(_clusterItem.Column.InnerColumn.Clone(), BaseColumn)
                    col.CodeName = _clusterItem.Column.CodeName
                Else
                    col = CType(_clusterItem.Column.Clone(), BaseColumn)
                    col.CodeName = _clusterItem.Column.CodeName
                End If

                If (Not String.IsNullOrEmpty(_clusterItem.GetAs)) Then
                    col.Name = _clusterItem.GetAs
                    col.CodeName = _clusterItem.GetAs
                End If

                If (String.IsNullOrEmpty(col.CodeName)) Then
                    col.CodeName = col.Name
                End If
                col.CodeName += "_From"
                col.Name += "_From"
                columnList.Add(col)

            End If

            Return columnList
        End Function

        ''' <summary>
        ''' Builds the columns of the merged record table (keyfulTab) from the select list. A plain
        ''' column contributes one clone. A unary aggregate over a column contributes one clone plus
        ''' _clusterSize - 1 numbered copies. COUNT(*) contributes a StarColumn typed Int32, and
        ''' binary operations contribute nothing. For SUM(Sales) AS Total with three clusters, the
        ''' columns are Total, Total1 and Total2, one slot per cluster, which LoadData fills by
        ''' matching code name plus cluster index.
        ''' </summary>
        Protected Function CreateMultipDimColumn() As List(Of BaseColumn)
            Dim columnList As List(Of BaseColumn)
            columnList = New List(Of BaseColumn)()
            Dim aliasInfo As IdentifierAliasInfo
            Dim col As BaseColumn
            Dim sCol As StarColumn

            For Each i As SelectItem In Me.SelectItems
                aliasInfo = New IdentifierAliasInfo()
                col = Nothing

                If (i.Type = SelectItem.ItemType.Column) Then
                    ' Virtual table columns are replaced by their inner column so the merged
                    ' record carries the physical column, while keeping the virtual column's code
                    ' name for lookups.
                    If (i.Column.TableDefinition.TableType = TableDefinition.TableTypes.Virtual) Then
                        col = CType(i.Column.InnerColumn.Clone(), BaseColumn)
                        col.CodeName = i.Column.CodeName
                    Else
                        col = CType(i.Column.Clone(), BaseColumn)
                    End If

                    If (Not String.IsNullOrEmpty(i.GetAs)) Then
                        col.Name = i.GetAs
                        col.CodeName = i.GetAs
                    End If

                    If (Not String.IsNullOrEmpty(i.TableAlias)) Then
                        aliasInfo.CurrentTableAlias = i.TableAlias
                        aliasInfo.CurrentColumnAlias = col.InternalName
                    End If

                    If (String.IsNullOrEmpty(col.CodeName)) Then
                        col.CodeName = col.Name
                    End If
                    aliasInfo.ColumnOutputAlias = col.CodeName
                    columnList.Add(col)
                    ' Replaces the select item's column with the renamed clone. Later passes over
                    ' the select list therefore see the alias-renamed column.
                    i.Column = col
                Else
                    If (SelectItem.IsUnaryOperation(i.GetOperation)) Then
                        If (i.LeftItem.Type = SelectItem.ItemType.Column) Then
                            If (i.LeftItem.Column.TableDefinition.TableType = TableDefinition.TableTypes.Virtual) Then
                                col = CType(i.LeftItem.Column.InnerColumn.Clone(), BaseColumn)
                                col.CodeName = i.LeftItem.Column.CodeName
                            Else
                                col = CType(i.LeftItem.Column.Clone(), BaseColumn)
                            End If

                            If (Not String.IsNullOrEmpty(i.GetAs)) Then
                                col.Name = i.GetAs
                                col.CodeName = i.GetAs
                            End If

                            If (Not String.IsNullOrEmpty(i.LeftItem.TableAlias)) Then
                                aliasInfo.CurrentTableAlias = i.LeftItem.TableAlias
                                aliasInfo.CurrentColumnAlias = col.InternalName
                            End If

                            If (String.IsNullOrEmpty(col.CodeName)) Then
                                col.CodeName = col.Name
                            End If

                            aliasInfo.ColumnOutputAlias = col.CodeName
                            columnList.Add(col)
                            i.LeftItem.Column = col

                            'support for multi columns datasource...
                            If _clusterSize > 0 Then

                                If (String.IsNullOrEmpty(col.CodeName)) Then
                                    col.CodeName = col.Name + "0"
                                End If

                                ' Adds the extra per-cluster copies numbered 1 to _clusterSize -
                                ' 1. Cluster 0 keeps the unnumbered base column added above.
                                For j As Integer = 1 To _clusterSize - 1

                                    If (i.LeftItem.Column.TableDefinition.TableType = TableDefinition.TableTypes.Virtual) Then
                                        col = CType(i.LeftItem.Column.InnerColumn.Clone(), BaseColumn)
                                        col.CodeName = i.LeftItem.Column.CodeName + j.ToString()
                                    Else
                                        col = CType(i.LeftItem.Column.Clone(), BaseColumn)
                                    End If

                                    If (Not String.IsNullOrEmpty(i.GetAs)) Then
                                        col.Name = i.GetAs + j.ToString()
                                        col.InternalName = col.InternalName
                                        col.CodeName = i.GetAs + j.ToString()
                                    End If

                                    columnList.Add(col)
                                Next

                            End If ' end of datasource with more than 1 column

                        Else
                            ' COUNT(*) has no source column, so a StarColumn named after the alias
                            ' stands in. Its output alias must be the item's alias for the query
                            ' result to line up with it.
                            If (i.LeftItem.Type = SelectItem.ItemType.AllColumns AndAlso i.GetOperation = SelectItem.Operation.COUNT) Then

                                sCol = New StarColumn(1, i.GetAs, i.GetAs, i.LeftItem.TableInstance.TableDefinition, i.GetAs)
                                sCol.ColumnValueType = TypeCode.Int32
                                aliasInfo.ColumnOutputAlias = i.GetAs
                                If (Not String.IsNullOrEmpty(i.LeftItem.TableAlias)) Then
                                    aliasInfo.CurrentTableAlias = i.LeftItem.TableAlias
                                End If
                                columnList.Add(sCol)
                            End If
                        End If ' add the left most column
                    Else
                        'the binary operation will not be allowed in the query generation since there are multiples columns...
                    End If
                End If
            Next
            Return columnList
        End Function
#End Region

        ''' <summary>
        ''' When set, rows whose value in this column is equal are merged into one record across
        ''' clusters. Without it, every returned row becomes its own record.
        ''' </summary>
        Private _indexField As SelectItem
        Public Property IndexField() As SelectItem
            Get
                Return _indexField
            End Get
            Set(ByVal value As SelectItem)
                _indexField = value
            End Set
        End Property

        ''' <summary>
        ''' Row index currently being formatted. GetFormatedCluster and GetComposedStringColumn set
        ''' it before each row so FormatByPagination can pick that row's cluster date.
        ''' </summary>
        Private _EvaluatingDataSourceIndex As Integer

#Region "Data Loading"
        ''' <summary>
        ''' Delegate allowing for function that return a string to be evaluated and returned
        ''' </summary>
        ''' <remarks></remarks>
        Delegate Function EvaluateFormulaDelegate(ByVal formula As String, ByVal dataSourceForEvaluate As BaseRecord, ByVal format As String, ByVal variables As IDictionary(Of String, Object)) As String

#Region "LoadDataSource"
        ''' <summary>
        ''' load the data from the dataBase :=> The grand reading method...
        ''' !!!!!!!!!!!!!!! This is the only big task for this object Presentation object...
        ''' </summary>
        ''' <param name="enforce"></param>
        ''' <param name="pageSize"></param>
        ''' <param name="pageIndex"></param>
        ''' <remarks></remarks>
        <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")> _
        Public Overridable Sub LoadData(ByVal enforce As Boolean, Optional ByVal pageSize As Integer = 0, Optional ByVal pageIndex As Integer = 0)
            ' Paging arguments default to 0. A call like LoadData(False) on an instance with
            ' PageSize 10 therefore resets PageSize to 0 and forces a reload.
            If pageSize <> Me.PageSize Then
                enforce = True
                Me.PageSize = pageSize
            End If

            If pageIndex <> Me.PageIndex Then
                enforce = True
                Me.PageIndex = pageIndex
            End If

            ' A forced load discards both the stored error and the cached rows before anything
            ' else is checked.
            If enforce Then
                Me.ErrorMessage = ""
                Me.aa = Nothing
            End If

            ' Cache hit: the paging values matched and the caller did not force a reload, so the
            ' existing rows are reused.
            If (Not enforce) AndAlso Me.aa IsNot Nothing Then
                Return
            End If

            ' A previous failure that no one cleared blocks the load and leaves aa as it was,
            ' which is Nothing after the failed run.
            If (Not String.IsNullOrEmpty(Me.ErrorMessage)) Then
                Return
            End If

            Try
                Me.ErrorMessage = ""
                ' Must run before Validate, because it can add joins from inner filters and
                ' replace the table definition that Validate checks the select tables against.
                Me.ProcessCustomQuery() 'to find out if there are any custom queries, if there's then process them....

                ' Throws when the select list is empty or a selected table is neither in FROM nor
                ' joined. The outer catch turns that into ErrorMessage.
                Me.Validate()
                ' Runs before CreateGroupBy so that order-by columns promoted to select items are
                ' also grouped.
                Me.AddColumnsIfNecessary()

                ' Groups by every plain column in the select list, which lets aggregate items be
                ' computed per group.
                Me.CreateGroupBy()

                ' Built before the column selections. Its join filters are reused for both the
                ' cluster queries and the total query.
                Dim cf As CompoundFilter = Me.CreateCompoundFilter()

                ' The page size is capped at BaseTable.MAX_BATCH_SIZE (2^30) before it is multiplied into
                ' TopCount. The stored PageSize keeps the value that was passed in.
                If pageSize > BaseTable.MAX_BATCH_SIZE Then
                    pageSize = BaseTable.MAX_BATCH_SIZE
                End If

                ' With paging, the fetch limit is the larger of one page and pageIndex pages. For
                ' example, pageSize 10 and pageIndex 2 give Max(10, 20) = 20; pageSize 10 and
                ' pageIndex 0 give 10. Without paging it is pageIndex + 1.
                Dim TopCount As Integer = (pageIndex + 1)
                If pageSize > 0 Then
                    TopCount = Math.Max(pageSize, (pageIndex * pageSize))
                End If
                ' Three parallel selections are filled by CreateColumnSelections: the select list,
                ' the aggregate working columns, and the plain columns used for DISTINCT handling.
                Dim selectColumns As BaseClasses.Data.SqlBuilderColumnSelection = New BaseClasses.Data.SqlBuilderColumnSelection(Me.ExpandForeignKeyColumns, Me.IsDistinct)
                Dim workingColumns As BaseClasses.Data.SqlBuilderColumnSelection = New BaseClasses.Data.SqlBuilderColumnSelection(Me.ExpandForeignKeyColumns, Me.IsDistinct)
                Dim distinctColumns As BaseClasses.Data.SqlBuilderColumnSelection = New BaseClasses.Data.SqlBuilderColumnSelection(Me.ExpandForeignKeyColumns, Me.IsDistinct)

                ' Also replaces the select items' columns with renamed clones, which the later
                ' steps match on by code name.
                Dim columnsList As List(Of BaseColumn) = Me.CreateColumnSelections(selectColumns, workingColumns, distinctColumns)

                ' Aligns table aliases in where-clause columns with the aliases used by selected
                ' or joined columns of the same physical table.
                Me.ProcessWhereClause(columnsList)

                ' Query table holding exactly the selected columns. Rows returned by GetRecordList
                ' are read through its definition.
                Dim limitedTab As KeylessVirtualTable = Me.CreateVirtualTable(columnsList.ToArray())

                'create the new column list including the cluster
                Dim newColumnList As List(Of BaseColumn) = Me.CreateMultipDimColumn()
                newColumnList.AddRange(CreateClusterLabelColumn().ToArray())

                Dim keyfulTab As KeylessVirtualTable = Me.CreateVirtualTable(newColumnList.ToArray())

                Dim KeylessRecords As Dictionary(Of String, KeylessVirtualRecord)
                ' Key of IndexField value to merged record, so rows from later clusters land in
                ' the record created for the same key.
                KeylessRecords = New Dictionary(Of String, KeylessVirtualRecord)()

                Dim limitedFilter2 As BaseFilter
                ' Base filter for every cluster query. It is cloned per cluster, except for the
                ' helper instance created by GetFirstStartDate, which uses it as is.
                limitedFilter2 = Me._WhereClause.GetFilter()

                ' Without an explicit start date, one is derived from the data by
                ' GetFirstStartDate, which runs its own helper query.
                If Me._FirstStartDate = "" AndAlso Me._HasCluster Then
                    Me._FirstStartDate = Me.GetFirstStartDate().ToShortDateString()
                End If

                Dim endCluster As DateTime
                Dim startCluster As DateTime
                If (Me._HasCluster) Then

                    ' Parses the stored short date string. This step assumes _FirstStartDate holds
                    ' a date in the current culture's format.
                    startCluster = DateTime.Parse(Me._FirstStartDate)

                    'here we need to adjust startDate to the size of interval
                    'ex : startDate = "2/6/2008" , interval = "year" ==> startDate = "1/1/2008"
                    If (startCluster <> DateTime.MinValue) Then
                        ' Moves the start back to the beginning of its interval. For example,
                        ' 2/6/2008 with Month becomes 2/1/2008, and with Quarter becomes 1/1/2008.
                        Select Case _clusterInterval
                            Case "Year"
                                startCluster = Me.StartOfYear(startCluster)
                            Case "Quarter"
                                startCluster = Me.StartOfQuarter(startCluster)
                            Case "Month"
                                startCluster = Me.StartOfMonth(startCluster)
                            Case "Week"
                                startCluster = Me.StartOfWeek(startCluster)
                        End Select
                    End If

                    'Here we re-calculate the new interval
                    ' For startDate 1/1/2008 interval is 1/1/2008 to 12/31/2008
                    Select Case _clusterInterval
                        ' Repeats the alignment without the MinValue guard. A start that is
                        ' already aligned is returned unchanged by these helpers.
                        Case "Year"
                            startCluster = Me.StartOfYear(startCluster)
                        Case "Quarter"
                            startCluster = Me.StartOfQuarter(startCluster)
                        Case "Month"
                            startCluster = Me.StartOfMonth(startCluster)
                        Case "Week"
                            startCluster = Me.StartOfWeek(startCluster)
                    End Select

                    ' End of the first cluster is the day before the next interval starts. For
                    ' example, a Month cluster starting 2/1/2008 ends 2/29/2008, and a Day cluster
                    ' starting 3/5 ends 3/5.
                    endCluster = Me.GetNextInterval(startCluster)
                    endCluster = endCluster.AddDays(-1)

                End If

                ' Runs after the column selections so candidate names can be matched against the
                ' final, alias-renamed columns.
                Me.UpdateOrderBy(columnsList)

                'Now we need to bind data to the ArrayList cluster
                Me.aa = New ArrayList()
                ' Collects the start date of each cluster in order, for FormatByPagination.
                Dim clusterDateList As List(Of DateTime) = New List(Of DateTime)()

                ' One query per cluster. Without clusters _clusterSize is 1, so this loop runs
                ' once with no date filter.
                For index As Integer = 0 To _clusterSize - 1

                    Dim compoundFilter1 As CompoundFilter = Nothing
                    ' The helper instance from GetFirstStartDate filters directly on its own base
                    ' filter. Other instances clone it so the per-cluster additions do not pile up
                    ' across iterations.
                    If (Me.Name = "StartDateDataSource") Then
                        compoundFilter1 = CType(limitedFilter2, BaseClasses.Data.CompoundFilter)
                    Else
                        compoundFilter1 = CType(limitedFilter2.Clone(), CompoundFilter)
                    End If

                    ' Fresh clause per iteration: the base filter ANDed with this cluster's date
                    ' range.
                    Dim whereClause2 As WhereClause = New WhereClause()
                    whereClause2.AddFilter(compoundFilter1, CompoundFilter.CompoundingOperators.And_Operator)
                    'If we have interval we need to update filter
                    If (Me._HasCluster = True) Then

                        ' Restricts this query to the inclusive range startCluster to endCluster
                        ' on the cluster item's column, with both bounds passed as short date
                        ' strings.
                        Dim clusterDateFilter As WhereClause = New WhereClause()

                        'updating date interval
                        clusterDateFilter.iAND(_clusterItem.Column, BaseFilter.ComparisonOperator.Greater_Than_Or_Equal, startCluster.ToShortDateString())
                        clusterDateFilter.iAND(_clusterItem.Column, BaseFilter.ComparisonOperator.Less_Than_Or_Equal, endCluster.ToShortDateString())

                        'adding the cluster start date to the record date...
                        clusterDateList.Add(startCluster)

                        ' The date range is ANDed onto the base filter for this iteration only.
                        whereClause2.AddFilter(clusterDateFilter.GetFilter(), CompoundFilter.CompoundingOperators.And_Operator)

                    End If

                    ' Runs the query for this cluster with the prepared selections, join filters,
                    ' grouping, ordering and paging. The rows come back as records of the query
                    ' table.
                    Dim tempList As ArrayList = limitedTab.GetRecordList(selectColumns, workingColumns, distinctColumns, cf, whereClause2.GetFilter(), Me.GroupBy, Me.OrderBy, pageIndex, pageSize, TopCount, True)

                    For i As Integer = 0 To tempList.Count - 1

                        If tempList(i) IsNot Nothing Then
                            Dim rec As BaseRecord = DirectCast(tempList(i), BaseRecord)
                            Dim dimentionKey As String = ""

                            ' The merge key is read through the query table's column with the same
                            ' code name as IndexField. A missing column or a null value leaves the
                            ' key empty, and the row then gets its own record.
                            If IndexField IsNot Nothing AndAlso IndexField.Column IsNot Nothing Then
                                Dim keyColumn As BaseColumn = limitedTab.TableDefinition.ColumnList.GetByCodeName(IndexField.Column.CodeName)
                                If keyColumn IsNot Nothing Then
                                    Dim keyValue As ColumnValue = rec.GetValue(keyColumn)
                                    If keyValue IsNot Nothing AndAlso keyValue.Value IsNot Nothing Then
                                        dimentionKey = keyValue.ToString()
                                    End If
                                End If
                            End If

                            Dim currentRecord As KeylessVirtualRecord

                            ' Rows with no key are never merged. Each becomes a new record
                            ' appended in the order returned.
                            If dimentionKey = "" Then
                                currentRecord = New KeylessVirtualRecord(keyfulTab)
                                Me.aa.Add(currentRecord)
                            Else
                                ' A key seen in an earlier cluster reuses that record, so one
                                ' record ends up holding values for every cluster in its numbered
                                ' columns.
                                If KeylessRecords.ContainsKey(dimentionKey.ToString()) Then
                                    currentRecord = KeylessRecords.Item(dimentionKey.ToString())
                                Else
                                    currentRecord = New KeylessVirtualRecord(keyfulTab)
                                    KeylessRecords.Add(dimentionKey.ToString(), currentRecord)
                                    Me.aa.Add(currentRecord)
                                End If
                            End If

                            ' Columns of the merged table are made writable before SetValue,
                            ' because the clones may carry read-only flags.
                            For Each col1 As BaseColumn In keyfulTab.TableDefinition.Columns
                                col1.SetReadOnly(False)
                                col1.IsValuesReadOnly = False

                                For Each col2 As BaseColumn In limitedTab.TableDefinition.Columns
                                    ' Matches a query column to its per-cluster slot by code name
                                    ' plus cluster index, for example Total in cluster 1 to
                                    ' Total1. The next test also copies any column whose code name
                                    ' is identical.
                                    If col2.CodeName & index.ToString() = col1.CodeName Then
                                        currentRecord.SetValue(rec.GetValue(col2), col1)
                                    End If
                                    If col2.CodeName = col1.CodeName Then
                                        currentRecord.SetValue(rec.GetValue(col2), col1)
                                    End If
                                Next col2

                                'cluster label columns
                                If _HasCluster Then
                                    ' Fills the label columns with the bounds of the current
                                    ' cluster, matched against the cluster item's own code name
                                    ' plus the suffix.
                                    If (col1.CodeName) = _clusterItem.Column.CodeName.ToString() & "_From" Then
                                        currentRecord.SetValue(New ColumnValue(startCluster), col1)
                                    End If

                                    If (col1.CodeName) = _clusterItem.Column.CodeName.ToString() & "_To" Then
                                        currentRecord.SetValue(New ColumnValue(endCluster), col1)
                                    End If
                                End If
                            Next col1
                        End If
                    Next i


                    'for the next interval
                    If Me._HasCluster = True Then
                        ' Steps to the next interval. The next start is the day after this end,
                        ' and its end is again the day before the following interval. For example,
                        ' a February cluster ending 2/29/2008 is followed by 3/1/2008 to
                        ' 3/31/2008.
                        startCluster = endCluster.AddDays(1)
                        endCluster = Me.GetNextInterval(startCluster)
                        endCluster = endCluster.AddDays(-1)
                    End If

                Next index

                ' save the cluster dates list
                Me._ClusterDate = clusterDateList.ToArray()

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ' Generate 1 Total record and add it to the ArrayList
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                If GenerateTotal AndAlso Me.aa IsNot Nothing AndAlso Me.aa.Count > 0 Then
                    ' Get the Total Record
                    Dim totalColumns As List(Of BaseColumn) = Me.CreateColumnSelectionsForTotal(selectColumns, workingColumns, distinctColumns)

                    ' Without aggregate columns there is nothing to total, so no remainder record
                    ' is added.
                    If totalColumns.Count = 0 Then
                        Me.TotalRecordArray = Nothing
                    Else
                        ' The total query selects only aggregate columns, with empty GroupBy and
                        ' OrderBy objects, no paging and a limit of 1, giving one grand-total row
                        ' for the whole filter.
                        Dim DstotTab As KeylessVirtualTable = Me.CreateVirtualTable(totalColumns.ToArray())
                        ' Uses the unclustered where clause, so the grand total spans every row
                        ' the filter matches, not just the clusters or the current page.
                        Me.TotalRecordArray = DstotTab.GetRecordList(selectColumns, workingColumns, distinctColumns, cf, Me.WhereClause.GetFilter(), New GroupBy(Me.ExpandForeignKeyColumns, Me.IsCaseInSensitive), New OrderBy(Me.ExpandForeignKeyColumns, Me.IsCaseInSensitive), 0, 0, 1, True)
                        ' Anything other than exactly one row means there is no usable total.
                        If TotalRecordArray Is Nothing OrElse TotalRecordArray.Count <> 1 Then
                            TotalRecordArray = Nothing
                        End If
                        If TotalRecordArray IsNot Nothing Then
                            Dim miscRecord As BaseRecord
                            ' The remainder record is appended last. The accessors that exclude it
                            ' drop the final element of aa.
                            miscRecord = Me.CreateMiscRecord(limitedTab, DstotTab)
                            If miscRecord IsNot Nothing Then
                                Me.aa.Add(miscRecord)
                            End If
                        Else
                            ' A missing total record discards every row loaded in this pass, so
                            ' the accessors then see an empty source.
                            Me.aa = Nothing
                        End If
                    End If
                End If

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ' set the dimention of this datasource
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                If Me.aa IsNot Nothing AndAlso Me.aa.Count > 0 Then
                    ' Dimension is the number of query columns, not the number of rows.
                    Me.Dimention = limitedTab.TableDefinition.Columns.Length
                Else
                    Me.Dimention = 0
                End If

            Catch ex As Exception
                ' Swallows the exception, keeping only its message. Until it is cleared,
                ' non-forced loads return immediately.
                Me.ErrorMessage = ex.Message
            End Try
        End Sub
#End Region

        Private Function GetDataSourceSubSet(ByVal colsToInclude As BaseColumn(), ByVal record As BaseRecord, ByVal cols As BaseColumn()) As BaseRecord

            Dim table As KeylessVirtualTable = Me.CreateVirtualTable(colsToInclude)
            Dim rec As KeylessVirtualRecord = New KeylessVirtualRecord(table)

            For Each col As BaseColumn In cols
                For Each col2 As BaseColumn In colsToInclude
                    If col.CodeName = col2.CodeName Then
                        rec.SetValue(record.GetValue(col), col2)
                    End If
                Next
            Next

            Return rec
        End Function


#Region "Interval Needs"
        ''' <summary>
        ''' Adds one interval to d: a year, three months, one month, seven days or one day. An
        ''' unrecognised interval yields DateTime.MinValue.
        ''' </summary>
        Private Function GetNextInterval(ByVal d As DateTime) As DateTime
            Select Case _clusterInterval
                Case "Year"
                    Dim date1 = Convert.ToDateTime(d)
                    Return date1.AddYears(1)

                Case "Quarter"
                    Dim date1 = Convert.ToDateTime(d)
                    Return date1.AddMonths(3)

                Case "Month"
                    Dim date1 = Convert.ToDateTime(d)
                    Return date1.AddMonths(1)

                Case "Week"
                    Dim date1 = Convert.ToDateTime(d)
                    Return date1.AddDays(7)

                Case "Day"
                    Dim date1 = Convert.ToDateTime(d)
                    Return date1.AddDays(1)

                Case Else
                    Return DateTime.MinValue
            End Select
        End Function

        Private Function GetPreviousInterval(ByVal d As DateTime) As DateTime
            Select Case _clusterInterval
                Case "Year"
                    Dim date1 = Convert.ToDateTime(d)
                    Return date1.AddYears(-1)

                Case "Quarter"
                    Dim date1 = Convert.ToDateTime(d)
                    Return date1.AddMonths(-3)

                Case "Month"
                    Dim date1 = Convert.ToDateTime(d)
                    Return date1.AddMonths(-1)

                Case "Week"
                    Dim date1 = Convert.ToDateTime(d)
                    Return date1.AddDays(-7)

                Case "Day"
                    Dim date1 = Convert.ToDateTime(d)
                    Return date1.AddDays(-1)

                Case Else
                    Return DateTime.MinValue
            End Select
        End Function

        ''' <summary>
        ''' Finds where the clusters should start. A one-row helper DataSource selects the cluster
        ''' column with this instance's select items, joins and filter, excludes null cluster
        ''' values, asks for the cluster column in descending order, and takes the first row's date
        ''' as the latest date, or today when there is none. It then steps back _clusterSize - 1
        ''' intervals. For example, a latest date of 5/15/2008 with Month and 3 clusters gives
        ''' 3/15/2008, which LoadData aligns to 3/1/2008, producing March, April and May clusters.
        ''' </summary>
        Private Function GetFirstStartDate() As DateTime
            Dim beginInterval As DateTime
            Dim ds As New DataSource()
            ' The name StartDateDataSource makes the helper's LoadData use the base filter without
            ' cloning it.
            ds.Initialize("StartDateDataSource", Me.TableInstance, 1, 0, False)

            ds.AddSelectItem(_clusterItem)

            If (Me._Select IsNot Nothing) Then
                For Each item As SelectItem In Me._Select
                    ds.AddSelectItem(item)
                Next
            End If

            ' Copies the join objects in directly, skipping AddJoin's duplicate check.
            ds.Joins.AddRange(Me.Joins)
            ds.WhereClause.AddFilter(Me.WhereClause.GetFilter(), CompoundFilter.CompoundingOperators.And_Operator)

            Dim nullFilter As CompoundFilter = New CompoundFilter(CompoundFilter.CompoundingOperators.And_Operator, Nothing)
            ' A Not_Equals comparison against Nothing keeps rows with a null cluster value out of
            ' the search for the latest date.
            nullFilter.AddFilter(New ColumnValueFilter(_clusterItem.Column, Nothing, BaseFilter.ComparisonOperator.Not_Equals, False))
            ds.WhereClause.AddFilter(nullFilter, CompoundFilter.CompoundingOperators.And_Operator)
            ' Keyed by UniqueName so UpdateOrderBy can match it against the helper's query
            ' columns.
            ds.AddAggregateOrderBy(_clusterItem.Column.UniqueName, OrderByItem.OrderDir.Desc)
            ds.LoadData(True, 1, 0)

            If (ds.aa.Count > 0) Then
                Dim rec As BaseRecord = CType(ds.aa.Item(0), BaseClasses.Data.BaseRecord)
                ' Round-trips the value through its string form, so it must be parseable as a date
                ' in the current culture.
                beginInterval = DateTime.Parse(rec.GetValue(Me._clusterItem.Column).Value.ToString())
            Else
                beginInterval = DateTime.Now
            End If

            ' Steps back clusterSize - 1 whole intervals so the last cluster contains the latest
            ' date. With a cluster size of 1 the date itself is returned.
            Select Case _clusterInterval
                Case "Year"
                    Dim date1 = Convert.ToDateTime(beginInterval)
                    Return date1.AddYears(-1 * (Me._clusterSize - 1))

                Case "Quarter"
                    Dim date1 = Convert.ToDateTime(beginInterval)
                    Return date1.AddMonths(-3 * (Me._clusterSize - 1))

                Case "Month"
                    Dim date1 = Convert.ToDateTime(beginInterval)
                    Return date1.AddMonths(-1 * (Me._clusterSize - 1))

                Case "Week"
                    Dim date1 = Convert.ToDateTime(beginInterval)
                    Return date1.AddDays(-7 * (Me._clusterSize - 1))

                Case "Day"
                    Dim date1 = Convert.ToDateTime(beginInterval)
                    Return date1.AddDays(-1 * (Me._clusterSize - 1))

                Case Else
                    Return DateTime.MinValue
            End Select
        End Function

#Region "DateTime Helper"
        Private Function EndOfMonth(ByVal valDate As DateTime) As DateTime

            Dim result As DateTime = valDate.AddMonths(1)
            Dim firstDate As DateTime = New DateTime(result.Year, result.Month, 1, 23, 59, 59)
            result = firstDate.AddDays(-1)

            Return result
        End Function
#End Region
#End Region
#End Region

#Region "DataSource Helper Functions"

        ''' <summary>
        ''' find a value under the given id
        ''' useful mostly to get a value of a datasource after having the join key value
        ''' => Eg, we have the Product code we want to get the ProductName
        ''' </summary>
        ''' <param name="id">Key of the value that we will look into</param>
        ''' <returns>the value under the id idColumn=1 , valueColumn=2</returns>
        ''' <remarks>
        ''' 1 ==> the SQL Return at least 2 Columns, this method is useful in the case of joint table developpement
        ''' or when we have an output of a single column, for instance( SELECT Code, Name FROM Product)
        ''' </remarks>
        Public Function Lookup(ByVal id As Object) As Object
            ' Looks up id in column 0 and returns column 1 of the matching row.
            Return Lookup(id, 1)
        End Function

        Public Function Lookup(ByVal id As Object, ByVal valueColumn As Integer) As Object
            ' Looks up id in column 0 and returns the given value column.
            Return Lookup(id, 0, valueColumn)
        End Function

        ''' <summary>
        ''' Calling the DataSource to be loaded, This Method should be used with thematic caution
        ''' as we are not checking if the DataSource has already been loaded...
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Lookup(ByVal id As Object, ByVal idC As Object, ByVal valueC As Object) As Object
            Dim sb As New System.Text.StringBuilder()

            ' Missing column arguments default to the first column as key and the second as value.
            If idC Is Nothing Then
                idC = 0
            End If
            If valueC Is Nothing Then
                valueC = 1
            End If

            ' Without an id the caller wants an overall value. With only aggregates selected, the
            ' single row already holds it, so column 0 of that row is used. Otherwise the total
            ' record is requested.
            If id Is Nothing OrElse String.IsNullOrEmpty(id.ToString()) Then
                'check if only aggregates are part of the select clause (no group by)
                Dim onlyAggregates As Boolean = Me.IsOnlyAggregtates()

                If onlyAggregates Then
                    Me.LoadData(False, 0, 0)
                    valueC = 0
                Else
                    If Not GenerateTotal Then
                        ' Changing GenerateTotal clears the cache, so the following non-forced
                        ' load runs again and fills TotalRecordArray.
                        GenerateTotal = True
                    End If
                    Me.LoadData(False, Me._PageSize, Me._PageIndex)
                End If
            Else
                Me.LoadData(False, Me._PageSize, Me._PageIndex)
            End If

            If Me.aa IsNot Nothing AndAlso Me.aa.Count > 0 Then
                Dim retVal As Object = Nothing
                Dim record As BaseRecord
                ' there are elements in the list.
                Try
                    ' Both columns are checked against the first record before any searching.
                    ' Missing columns are collected into one message and thrown with the data
                    ' source name as a prefix.
                    record = DirectCast(Me.aa(0), BaseRecord)
                    Dim col As BaseColumn
                    If TypeOf idC Is Integer Then
                        col = record.TableAccess.TableDefinition.ColumnList.Item(CInt(Fix(idC)))
                    Else
                        col = record.TableAccess.TableDefinition.ColumnList.GetByCodeName(idC.ToString())
                    End If
                    If col Is Nothing Then
                        sb.AppendLine("Id column index " & idC.ToString() & " is out of range.")
                    End If
                    If TypeOf valueC Is Integer Then
                        col = record.TableAccess.TableDefinition.ColumnList.Item(CInt(Fix(valueC)))
                    Else
                        col = record.TableAccess.TableDefinition.ColumnList.GetByCodeName(valueC.ToString)
                    End If
                    If col Is Nothing Then
                        sb.AppendLine("Value column index " & valueC.ToString() & " is out of range.")
                    Else
                        ' Fallback result for when no row matches: 0 for numeric, the column
                        ' default for strings, and an empty DateTime for dates.
                        retVal = GetEmptyValueForColumn(col)
                    End If
                Catch ex As Exception
                    sb.AppendLine(ex.Message)
                    sb.Insert(0, "DataSource " & Me.Name & ": " & vbCrLf)
                    Throw New Exception(sb.ToString)
                End Try

                If sb.Length > 0 Then
                    sb.Insert(0, "DataSource " & Me.Name & ": " & vbCrLf)
                    Throw New Exception(sb.ToString)
                End If

                Dim data As ArrayList = Me.aa
                ' A Nothing id always searches TotalRecordArray. An empty-string id does so only
                ' when the select list contains plain columns. When that array is Nothing, the
                ' fallback value is returned.
                If id Is Nothing OrElse (String.IsNullOrEmpty(id.ToString()) AndAlso Not Me.IsOnlyAggregtates()) Then
                    data = Me.TotalRecordArray
                End If
                If data Is Nothing Then
                    Return retVal
                End If


                ' Column positions and names are resolved again for each record. A record missing
                ' either column ends the search with Nothing.
                For Each tempRecord As BaseRecord In data
                    Dim idColumn As BaseColumn
                    If TypeOf idC Is Integer Then
                        idColumn = tempRecord.TableAccess.TableDefinition.ColumnList.Item(CInt(Fix(idC)))
                    Else
                        idColumn = tempRecord.TableAccess.TableDefinition.ColumnList.GetByCodeName(idC.ToString())
                    End If
                    If idColumn Is Nothing Then
                        Return Nothing
                    End If
                    Dim val As ColumnValue = tempRecord.GetValue(idColumn)
                    If val IsNot Nothing Then
                        ' without an id the first record in the set is used.
                        If ((id Is Nothing OrElse String.IsNullOrEmpty(id.ToString)) OrElse CompareObjects(val.Value, id)) Then
                            Dim valColumn As BaseColumn
                            If TypeOf valueC Is Integer Then
                                valColumn = tempRecord.TableAccess.TableDefinition.ColumnList.Item(CInt(Fix(valueC)))
                            Else
                                valColumn = tempRecord.TableAccess.TableDefinition.ColumnList.GetByCodeName(valueC.ToString())
                            End If
                            If valColumn Is Nothing Then
                                Return Nothing
                            End If
                            val = tempRecord.GetValue(valColumn)
                            If val Is Nothing Then
                                Return retVal
                            Else
                                Return val.Value
                            End If
                        End If
                    End If
                Next tempRecord
                Return retVal

            ElseIf Not String.IsNullOrEmpty(Me.ErrorMessage) Then
                ' check to see if there is an error.
                Throw New Exception(Me.ErrorMessage)
            Else
                ' empty datasource.
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Row number specifies the record number to return.
        ''' </summary>
        ''' <param name="rowNumber">The record number to return (0 based)</param>
        ''' <param name="valueC">The column to select (index or code name)</param>
        ''' <returns>the value of the cell or nothing if the value not found</returns>
        ''' <remarks></remarks>
        Public Function Lookup(ByVal rowNumber As Integer, ByVal valueC As Object) As Object
            ' Returns the value in row rowNumber (zero-based) and column valueC, an Integer
            ' position or a code name, defaulting to column 0. With three rows, row 5 is out of
            ' range: the column is still resolved on row 0, but the empty value for that column is
            ' returned, 0 for a numeric column. An unknown column throws.
            Me.LoadData(False, Me._PageSize, Me._PageIndex)
            If Me.aa IsNot Nothing AndAlso Me.aa.Count > 0 Then
                Dim retVal As ColumnValue
                Dim valueColumn As BaseColumn
                Dim record As BaseRecord
                If valueC Is Nothing Then
                    valueC = 0
                End If
                Dim rowNumberOutOfRange As Boolean = False
                ' An out-of-range row still resolves the column on the first record so the
                ' matching empty value can be produced.
                If rowNumber > Me.aa.Count - 1 Then
                    record = DirectCast(Me.aa(0), BaseRecord)
                    rowNumberOutOfRange = True
                Else
                    record = DirectCast(Me.aa(rowNumber), BaseRecord)
                End If
                If TypeOf valueC Is Integer Then
                    valueColumn = record.TableAccess.TableDefinition.ColumnList.Item(CInt(Fix(valueC)))
                Else
                    valueColumn = record.TableAccess.TableDefinition.ColumnList.GetByCodeName(valueC.ToString)
                End If
                If Not (valueColumn Is Nothing) Then
                    retVal = record.GetValue(valueColumn)
                Else
                    Throw New Exception("DataSource " & Me.Name & ": Column name or index" & valueC.ToString & " is out of bound.")
                End If
                ' Null or missing cell values come back as the column's empty value rather than
                ' Nothing.
                If rowNumberOutOfRange OrElse retVal Is Nothing OrElse retVal.Value Is Nothing Then
                    ' return empty value for the column
                    Return Me.GetEmptyValueForColumn(valueColumn)
                Else
                    Return retVal.Value
                End If
            ElseIf Not String.IsNullOrEmpty(Me.ErrorMessage) Then
                ' check to see if there is an error.
                Throw New Exception(Me.ErrorMessage)
            Else
                ' empty datasource.
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Search the DataSource for a value and return the value of another column. 
        ''' If rowNumber is not nothing then the value will be searched at zero based row number 
        ''' rowNumber in the DataSource. The column name or index idColumn will be used to 
        ''' find the value-to-be-searched. Once the value is found, the column valueColumn
        ''' specifies the column whose value needs to be returned as the result for the function. 
        ''' </summary>
        ''' <param name="rowNumber">If nothing use id to locate the row. Else specifying the row number of the datasource to search the value</param>
        ''' <param name="id">Specifies the value to search for, this is used only when rowNumber is Nothing</param>
        ''' <param name="idColumn">Specifies the column whose value needs to be matched (only used when rowNumber is nothing)</param>
        ''' <param name="valueColumn">Specifies the column whose value needs to be returned as the result for the function</param>
        ''' <returns></returns>
        ''' <remarks>
        ''' If rowNumber is not nothing them this function is identical to: Datasource.Lookup(rowNumber, valueColumn)
        ''' Otherwise, this function is identical to: Datasource.Lookup(id, idColumn, valueColumn)
        ''' </remarks>
        Public Function Lookup(ByVal rowNumber As Object, ByVal id As Object, ByVal idColumn As Object, ByVal valueColumn As Object) As Object
            ' Selects the lookup mode. A rowNumber that parses as an integer of 0 or more, such as
            ' 2 or "2", reads that row. Nothing, a negative number or unparsable text falls back
            ' to the id search.
            Dim rowNumberInt As Integer = -1
            If rowNumber IsNot Nothing AndAlso Integer.TryParse(rowNumber.ToString(), rowNumberInt) AndAlso rowNumberInt >= 0 Then
                Return Lookup(rowNumberInt, valueColumn)
            Else
                Return Lookup(id, idColumn, valueColumn)
            End If
        End Function


        ''' <summary>
        ''' return the column values of the columnName
        ''' and return as objects
        ''' </summary>
        ''' <param name="column"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetColumn(ByVal column As Object, ByRef returnedType As Type, Optional ByVal includeReminder As Boolean = False, Optional ByVal dimention As Integer = 0) As Object()
            If (Not GenerateTotal AndAlso Not includeReminder) Then
                ' Turning totals on clears the cache, so the load below runs again and appends the
                ' remainder record.
                GenerateTotal = True
            End If
            LoadData(False, Me._PageSize, Me._PageIndex)
            'If there's any record in the list, set totalColumnName with the first ' column in select list
            If Me.aa IsNot Nothing AndAlso Me.aa.Count > 0 Then
                Dim retVal As Object
                Dim record As BaseRecord
                Dim column1 As BaseColumn
                Dim val As ColumnValue
                Dim temp As ArrayList

                Try
                    record = DirectCast(Me.aa(0), BaseRecord)
                    If TypeOf column Is Integer Then
                        column1 = record.TableAccess.TableDefinition.ColumnList.Item(CInt(Fix(column)))
                    Else
                        column1 = record.TableAccess.TableDefinition.ColumnList.GetByCodeName(column.ToString())
                    End If
                    If column1 Is Nothing Then
                        Return Nothing
                    End If
                    ' Computed once from the first record's column and reused for both null cells
                    ' and padding.
                    retVal = GetEmptyValueForColumn(column1)

                    val = record.GetValue(column1)
                    If val IsNot Nothing AndAlso val.Value IsNot Nothing Then
                        returnedType = val.Value.GetType()
                    End If
                Catch ex As Exception
                    Return Nothing
                End Try

                temp = New ArrayList()
                Dim size As Integer = Me.aa.Count - 1
                ' Drops the last record, taken to be the remainder record, when totals are on, the
                ' caller did not ask for it and a total record exists.
                If GenerateTotal AndAlso Not includeReminder AndAlso Me.TotalRecordArray IsNot Nothing Then
                    size = size - 1
                End If
                For i As Integer = 0 To size
                    If TypeOf column Is Integer Then
                        column1 = DirectCast(Me.aa(i), BaseRecord).TableAccess.TableDefinition.ColumnList.Item(CInt(Fix(column)))
                    Else
                        column1 = DirectCast(Me.aa(i), BaseRecord).TableAccess.TableDefinition.ColumnList.GetByCodeName(column.ToString())
                    End If
                    If column1 Is Nothing Then
                        Return Nothing
                    End If
                    val = (DirectCast(Me.aa(i), BaseRecord)).GetValue(column1)
                    If val Is Nothing Then
                        temp.Add((retVal))
                    Else
                        temp.Add((val.Value))
                    End If
                Next i

                ' Pads only when dimention exceeds the count. A larger result is never truncated.
                If dimention > 0 AndAlso temp.Count < dimention Then
                    ' adjust dimention by adding missing numbers
                    Dim length As Integer = dimention - temp.Count
                    For i As Integer = 1 To length
                        temp.Add(retVal)
                    Next
                End If

                Return temp.ToArray()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' return the column values of the columnName
        ''' and return as objects
        ''' </summary>
        ''' <param name="column"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetPercentageColumn(ByVal column As Object, ByVal includeReminder As Boolean, ByVal dimention As Integer) As Decimal()
            ' If GenerateTotal AndAlso generatetotal is set to true, then
            ' we have to reload the datasource and those property are set
            ' to show the total value, so make sure that we set them back here.
            Me.GenerateTotal = True
            ' GenerateTotal was just forced on, so a load that previously ran without totals runs
            ' again here.
            LoadData(False, Me._PageSize, Me._PageIndex)
            'If there's any record in the list, set totalColumnName with the first ' column in select list
            If Me.aa IsNot Nothing AndAlso Me.aa.Count > 0 Then
                Dim record As BaseRecord
                Dim totalRecord As BaseRecord
                Dim column1 As BaseColumn
                Dim column2 As BaseColumn
                Dim total As ColumnValue
                Dim val As ColumnValue
                Dim temp As List(Of Decimal)
                Dim totoalDecimalValue As Decimal
                Dim valDecimalValue As Decimal
                If (Me.TotalRecordArray Is Nothing) Then
                    Return Me.GetDecimalColumn(column, False, dimention)
                Else

                    Try
                        record = DirectCast(Me.aa(0), BaseRecord)
                        totalRecord = DirectCast(Me.TotalRecordArray(0), BaseRecord)
                        If TypeOf column Is Integer Then
                            column1 = record.TableAccess.TableDefinition.ColumnList.Item(CInt(Fix(column)))
                        Else
                            column1 = record.TableAccess.TableDefinition.ColumnList.GetByAnyName(column.ToString())
                        End If
                        ' The same column is found in the total record by matching the first
                        ' record column's code name against any of the total column's names.
                        column2 = totalRecord.TableAccess.TableDefinition.ColumnList.GetByAnyName(column1.CodeName)
                        If column1 Is Nothing OrElse column2 Is Nothing Then
                            Return Nothing
                        End If
                    Catch ex As Exception
                        Return Nothing
                    End Try

                    temp = New List(Of Decimal)()

                    total = totalRecord.GetValue(column2)
                    totoalDecimalValue = New Decimal()

                    ' A null total leaves the divisor at 0.
                    If total IsNot Nothing AndAlso IsNothing(total.ToDecimal()) = False Then
                        totoalDecimalValue = total.ToDecimal()
                    End If

                    Dim size As Integer = Me.aa.Count - 1
                    If (Not includeReminder) Then
                        size = size - 1
                    End If
                    For i As Integer = 0 To size
                        If TypeOf column Is Integer Then
                            column1 = DirectCast(Me.aa(i), BaseRecord).TableAccess.TableDefinition.ColumnList.Item(CInt(Fix(column)))
                        Else
                            column1 = DirectCast(Me.aa(i), BaseRecord).TableAccess.TableDefinition.ColumnList.GetByAnyName(column.ToString())
                        End If
                        If column1 Is Nothing OrElse column2 Is Nothing Then
                            Return Nothing
                        End If

                        val = DirectCast(Me.aa(i), BaseRecord).GetValue(column1)
                        valDecimalValue = New Decimal()

                        If val IsNot Nothing AndAlso IsNothing(val.ToDecimal()) = False Then
                            valDecimalValue = val.ToDecimal()
                        End If

                        ' With a positive total each row contributes value divided by total. With
                        ' a zero total only zero values contribute, as 0, and other rows add
                        ' nothing. The array can therefore be shorter than the row count before
                        ' padding.
                        If (totoalDecimalValue > 0) Then
                            temp.Add(valDecimalValue / totoalDecimalValue)
                        ElseIf (valDecimalValue = 0 And totoalDecimalValue = 0) Then
                            temp.Add(0)
                        End If
                    Next i

                    If dimention > 0 AndAlso temp.Count < dimention Then
                        ' adjust dimention by adding missing numbers
                        Dim length As Integer = dimention - temp.Count
                        For i As Integer = 1 To length
                            temp.Add(0)
                        Next
                    End If

                    Return temp.ToArray()
                End If
            End If

            Return Nothing

        End Function
        Public Function GetPercentageColumn(ByVal column As Object, ByVal includeReminder As Boolean) As Decimal()
            Return (Me.GetPercentageColumn(column, includeReminder, 0))
        End Function

        ''' <summary>
        ''' return the column values of the columnName
        ''' and return as objects
        ''' </summary>
        ''' <param name="column"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetDecimalColumn(ByVal column As Object, Optional ByVal includeReminder As Boolean = False, Optional ByVal dimention As Integer = 0) As Decimal()
            ' Returns one column as decimals, with null or non-numeric cells as 0. Unless
            ' includeReminder is True it turns on totals and drops the remainder record, and it
            ' pads with zeros up to dimention.
            If Me.GenerateTotal = False AndAlso includeReminder = False Then
                Me.GenerateTotal = True
            End If
            LoadData(False, Me._PageSize, Me._PageIndex)
            'If there's any record in the list, set totalColumnName with the first ' column in select list
            If Me.aa IsNot Nothing AndAlso Me.aa.Count > 0 Then
                Dim record As BaseRecord
                Dim column1 As BaseColumn
                Dim val As ColumnValue
                Dim temp As List(Of Decimal)
                Try
                    record = DirectCast(Me.aa(0), BaseRecord)
                    If TypeOf column Is Integer Then
                        column1 = record.TableAccess.TableDefinition.ColumnList.Item(CInt(Fix(column)))
                    Else
                        column1 = record.TableAccess.TableDefinition.ColumnList.GetByCodeName(column.ToString())
                    End If
                    If column1 Is Nothing Then
                        Return Nothing
                    End If
                Catch ex As Exception
                    Return Nothing
                End Try

                temp = New List(Of Decimal)()
                Dim size As Integer = Me.aa.Count - 1
                ' The last record is skipped only when a total record actually exists.
                If Me.GenerateTotal AndAlso Not includeReminder AndAlso Not Me.TotalRecordArray Is Nothing Then
                    size = size - 1
                End If
                For i As Integer = 0 To size
                    If TypeOf column Is Integer Then
                        column1 = DirectCast(Me.aa(i), BaseRecord).TableAccess.TableDefinition.ColumnList.Item(CInt(Fix(column)))
                    Else
                        column1 = DirectCast(Me.aa(i), BaseRecord).TableAccess.TableDefinition.ColumnList.GetByCodeName(column.ToString())
                    End If
                    If column1 Is Nothing Then
                        Return Nothing
                    End If
                    val = DirectCast(Me.aa(i), BaseRecord).GetValue(column1)
                    If val Is Nothing OrElse IsNothing(val.ToDecimal()) Then
                        temp.Add((0))
                    Else
                        temp.Add((val.ToDecimal()))
                    End If
                Next i


                If dimention > 0 AndAlso temp.Count < dimention Then
                    ' if the number of column of decimals is less than dimention then 
                    ' padd some zero values to the end.
                    Dim length As Integer = dimention - temp.Count
                    For i As Integer = 1 To length
                        temp.Add(0)
                    Next
                End If

                Return temp.ToArray()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Get the FormatedCluster With a special forma also used as a foundation
        ''' for sub results, for instance a cluster by month can contain 1 year and the associated months
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetFormatedCluster() As String()
            ' Produces one label per loaded record from that record's cluster start date. Examples
            ' are "2008" for Year and "Q2 2008" for a Quarter cluster starting 4/1/2008, with the
            ' week format carrying the week number in place of W. Records beyond the number of
            ' clusters, such as the remainder record, are labelled from the current date.
            LoadData(False, Me._PageSize, Me._PageIndex)
            'If there's any record in the list, set totalColumnName with the first ' column in select list
            If Me.aa IsNot Nothing AndAlso Me.aa.Count > 0 Then
                Dim temp As List(Of String) = New List(Of String)()
                Dim i As Integer

                For i = 0 To Me.aa.Count - 1
                    Dim val As String = ""
                    ' Sets the shared cursor that FormatByPagination uses to pick this record's
                    ' cluster date.
                    Me._EvaluatingDataSourceIndex = i
                    val = (Me.FormatByPagination("yyyy", "\QQ yyyy", "M/yyyy", "\WW o\f yyyy", "M/d/yyyy"))
                    temp.Add((val))
                Next i
                Return temp.ToArray()
            Else
                Return Nothing
            End If
        End Function


        ''' <summary>
        ''' return the column values of the columnName
        ''' and return as strings
        ''' It's possible to specify a dimention as the minimum return result or a miscName as miscellaneous column
        ''' Develloper can also include the miscName in the element
        ''' </summary>
        ''' <param name="column"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetStringColumn(ByVal column As Object, Optional ByVal dimention As Integer = 0, Optional ByVal miscName As String = "") As String()
            ' Returns one column as strings, with null cells as empty strings, resolving a name
            ' against any of the column's names. An empty miscName turns on totals and drops the
            ' remainder record. A non-empty miscName keeps every record and, when a total record
            ' exists, replaces the last string with miscName. Padding up to dimention adds empty
            ' strings.
            If Me.GenerateTotal = False AndAlso String.IsNullOrEmpty(miscName) Then
                Me.GenerateTotal = True
            End If
            LoadData(False, Me._PageSize, Me._PageIndex)
            'If There's any record in the list, set totalColumnName With the first ' column In select list
            If Me.aa IsNot Nothing AndAlso Me.aa.Count > 0 Then
                Dim record As BaseRecord
                Dim column1 As BaseColumn
                Dim val As ColumnValue
                Dim temp As List(Of String)
                Try
                    record = DirectCast(Me.aa(0), BaseRecord)
                    If TypeOf column Is Integer Then
                        column1 = record.TableAccess.TableDefinition.ColumnList.Item(CInt(Fix(column)))
                    Else
                        column1 = record.TableAccess.TableDefinition.ColumnList.GetByAnyName(column.ToString())
                    End If
                    If column1 Is Nothing Then
                        Return Nothing
                    End If
                Catch ex As Exception
                    Return Nothing
                End Try

                temp = New List(Of String)()
                Dim size As Integer = Me.aa.Count - 1
                If Me.GenerateTotal AndAlso String.IsNullOrEmpty(miscName) AndAlso Not Me.TotalRecordArray Is Nothing Then
                    size = size - 1
                End If
                For i As Integer = 0 To size
                    If TypeOf column Is Integer Then
                        column1 = DirectCast(Me.aa(i), BaseRecord).TableAccess.TableDefinition.ColumnList.Item(CInt(Fix(column)))
                    Else
                        column1 = DirectCast(Me.aa(i), BaseRecord).TableAccess.TableDefinition.ColumnList.GetByAnyName(column.ToString())
                    End If
                    If column1 Is Nothing Then
                        Return Nothing
                    End If
                    val = DirectCast(Me.aa(i), BaseRecord).GetValue(column1)
                    If val Is Nothing OrElse IsNothing(val.ToString()) Then
                        ' return empty string.
                        temp.Add((""))
                    Else
                        temp.Add((val.ToString()))

                    End If
                Next i

                If dimention > 0 AndAlso temp.Count < dimention Then
                    Dim length As Integer = dimention - temp.Count
                    For i As Integer = 1 To length
                        temp.Add("")
                    Next
                End If

                ' Only the final entry is relabelled, on the assumption that it is the remainder
                ' record.
                If Not [TotalRecordArray] Is Nothing AndAlso Not [String].IsNullOrEmpty(miscName) AndAlso GenerateTotal AndAlso temp.Count > 0 Then
                    'We want to change the total label from _Misc to the setting in misc 
                    temp(temp.Count - 1) = miscName
                End If

                Return temp.ToArray()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Evaluates composedString against each loaded record through the supplied delegate and
        ''' returns the results. Here miscName is tested against Nothing rather than empty: Nothing
        ''' means drop the remainder record, and any string, including "", means keep it and relabel
        ''' it with miscName. Setting _EvaluatingDataSourceIndex before each call lets formulas that
        ''' use FormatByPagination get the matching cluster date.
        ''' </summary>
        Public Function GetComposedStringColumn(ByVal composedString As String, ByVal evaluateFormula As EvaluateFormulaDelegate, ByVal miscName As String, ByVal format As String, ByVal variables As IDictionary(Of String, Object)) As String()
            If Me.GenerateTotal = False AndAlso miscName IsNot Nothing Then
                Me.GenerateTotal = True
            End If
            LoadData(False, Me._PageSize, Me._PageIndex)
            'If there's any record in the list, set totalColumnName with the first ' column in select list
            If Me.aa IsNot Nothing AndAlso Me.aa.Count > 0 Then
                Dim temp As List(Of String)
                temp = New List(Of String)()
                Dim val As String
                Try
                    ' Trial evaluation on the first record. If the formula throws there, the
                    ' method returns Nothing instead of a partial result.
                    val = evaluateFormula(composedString, DirectCast(Me.aa(0), BaseRecord), format, variables)
                Catch ex As Exception
                    Return Nothing
                End Try

                Dim size As Integer = Me.aa.Count - 1
                ' Excludes the remainder record only when no miscName was supplied.
                If Me.GenerateTotal AndAlso miscName Is Nothing AndAlso Not Me.TotalRecordArray Is Nothing Then
                    size = size - 1
                End If

                For i As Integer = 0 To size
                    Dim strVal As String = ""
                    Me._EvaluatingDataSourceIndex = i
                    strVal = evaluateFormula(composedString, DirectCast(Me.aa(i), BaseRecord), format, variables)
                    temp.Add((strVal))
                Next i

                If miscName IsNot Nothing AndAlso GenerateTotal AndAlso temp.Count > 0 AndAlso Not Me.TotalRecordArray Is Nothing Then
                    ' We want to change the total label from _Misc to the setting in misc 
                    temp(temp.Count - 1) = miscName
                End If
                Return temp.ToArray()
            Else
                Return Nothing
            End If
        End Function

        Public Function GetComposedStringColumn(ByVal composedString As String, ByVal evaluateFormula As EvaluateFormulaDelegate, ByVal miscName As String) As String()
            Return GetComposedStringColumn(composedString, evaluateFormula, miscName, "", Nothing)
        End Function

        ''' <summary>
        ''' Computes the formula's share of the total for each record. The formula is evaluated on
        ''' the total record and on each row, and every result is parsed as a decimal. For example,
        ''' a row value of 30 against a total of 120 gives 0.25. A zero or negative value, an
        ''' unparsable string or a non-positive total gives 0. Without a total record it returns
        ''' GetComposedDecimalColumn instead.
        ''' </summary>
        Public Function GetComposedPercentageColumn(ByVal composedString As String, ByVal evaluateFormula As EvaluateFormulaDelegate, ByVal includeReminder As Boolean, ByVal format As String, ByVal variables As IDictionary(Of String, Object)) As Decimal()
            ' If GenerateTotal AndAlso generatetotal is set to true, then
            ' we have to reload the datasource and those property are set
            ' to show the total value, so make sure that we set them back here.
            Me.GenerateTotal = True
            LoadData(False, Me._PageSize, Me._PageIndex)
            'If there's any record in the list, set totalColumnName with the first ' column in select list
            If Me.aa IsNot Nothing AndAlso Me.aa.Count > 0 Then
                Dim totalRecord As BaseRecord
                Dim temp As List(Of Decimal)

                If (Me.TotalRecordArray Is Nothing) Then
                    Return Me.GetComposedDecimalColumn(composedString, evaluateFormula, False, format, variables)
                Else
                    temp = New List(Of Decimal)()
                    Dim totalStringValue As String = ""
                    Dim totalDecimalValue As Decimal
                    Dim valDecimalValue As Decimal

                    Try
                        totalRecord = DirectCast(Me.TotalRecordArray(0), BaseRecord)
                        Dim valStringValue As String = evaluateFormula(composedString, DirectCast(Me.aa(0), BaseRecord), format, variables)
                        totalStringValue = evaluateFormula(composedString, totalRecord, format, variables)

                        ' An empty result on the first row or on the total record is treated as
                        ' failure and gives Nothing.
                        If String.IsNullOrEmpty(valStringValue) OrElse String.IsNullOrEmpty(totalStringValue) Then
                            Return Nothing
                        End If
                    Catch ex As Exception
                        Return Nothing
                    End Try


                    totalDecimalValue = New Decimal()

                    ' A total that does not parse as a decimal gives Nothing rather than dividing
                    ' by zero.
                    If Not Decimal.TryParse(totalStringValue, totalDecimalValue) Then
                        Return Nothing
                    End If

                    Dim size As Integer = Me.aa.Count - 1
                    ' Unlike the column-based version, this drops the last row whenever
                    ' includeReminder is False, without checking that a total record exists.
                    If Me.GenerateTotal AndAlso (Not includeReminder) Then
                        size = size - 1
                    End If

                    For i As Integer = 0 To size
                        Dim currentValueStr As String = ""
                        currentValueStr = evaluateFormula(composedString, DirectCast(Me.aa(i), BaseRecord), format, variables)
                        valDecimalValue = New Decimal()
                        If (Decimal.TryParse(currentValueStr, valDecimalValue)) AndAlso totalDecimalValue > 0 AndAlso valDecimalValue > 0 Then

                            temp.Add(valDecimalValue / totalDecimalValue)
                        Else
                            temp.Add(0)
                        End If
                    Next i

                    Return temp.ToArray()
                End If
            End If
            Return Nothing
        End Function

        Public Function GetComposedPercentageColumn(ByVal composedString As String, ByVal evaluateFormula As EvaluateFormulaDelegate, ByVal includeReminder As Boolean) As Decimal()
            Return GetComposedPercentageColumn(composedString, evaluateFormula, includeReminder, "", Nothing)
        End Function

        Public Function GetComposedPercentageColumn(ByVal composedString As String, ByVal evaluateFormula As EvaluateFormulaDelegate) As Decimal()
            Return Me.GetComposedPercentageColumn(composedString, evaluateFormula, False, "", Nothing)
        End Function


        ''' <summary>
        ''' Evaluates composedString on each record and parses the results as decimals, with
        ''' unparsable results as 0. Here totals are switched on only when includeReminder is True,
        ''' the reverse of GetDecimalColumn. When the formula throws on the first record, the method
        ''' returns a zero-filled array with one slot per loaded record.
        ''' </summary>
        Public Function GetComposedDecimalColumn(ByVal composedString As String, ByVal evaluateFormula As EvaluateFormulaDelegate, ByVal includeReminder As Boolean, ByVal format As String, ByVal variables As IDictionary(Of String, Object)) As Decimal()
            If Me.GenerateTotal = False AndAlso includeReminder = True Then
                Me.GenerateTotal = True
            End If
            LoadData(False, Me._PageSize, Me._PageIndex)
            'If there's any record in the list, set totalColumnName with the first ' column in select list
            If Me.aa IsNot Nothing AndAlso Me.aa.Count > 0 Then
                Dim temp As List(Of Decimal)
                temp = New List(Of Decimal)()
                Dim val As Decimal()
                val = New Decimal(Me.aa.Count - 1) {}

                Dim strVal As String
                Try
                    strVal = evaluateFormula(composedString, DirectCast(Me.aa(0), BaseRecord), format, variables)
                Catch ex As Exception
                    Return val
                End Try

                Dim size As Integer = Me.aa.Count - 1
                ' Drops the remainder record only when totals are on, the caller excluded it and a
                ' total record exists.
                If Me.GenerateTotal AndAlso includeReminder = False AndAlso Not Me.TotalRecordArray Is Nothing Then
                    size = size - 1
                End If
                For i As Integer = 0 To size
                    Dim currentValueStr As String = ""
                    currentValueStr = evaluateFormula(composedString, DirectCast(Me.aa(i), BaseRecord), format, variables)
                    Dim currentValueDecimal As Decimal = New Decimal()
                    If Decimal.TryParse(currentValueStr, currentValueDecimal) Then
                        temp.Add(currentValueDecimal)
                    Else
                        temp.Add(0)
                    End If
                Next i
                Return temp.ToArray()
            Else
                Return Nothing
            End If
        End Function

        Public Function GetComposedDecimalColumn(ByVal composedString As String, ByVal evaluateFormula As EvaluateFormulaDelegate, ByVal includeReminder As Boolean) As Decimal()
            Return Me.GetComposedDecimalColumn(composedString, evaluateFormula, includeReminder, "", Nothing)
        End Function

        Public Function GetComposedDecimalColumn(ByVal composedString As String, ByVal evaluateFormula As EvaluateFormulaDelegate) As Decimal()
            Return Me.GetComposedDecimalColumn(composedString, evaluateFormula, False, "", Nothing)
        End Function

#Region "Dimention"

        Public Function GetPercentageColumns(ByVal column As Object, ByVal includeReminder As Boolean, ByVal dimention As Integer) As Decimal()()
            Return Nothing
        End Function

        Public Function GetPercentageColumns(ByVal column As Object, ByVal includeReminder As Boolean) As Decimal()()
            Return Me.GetPercentageColumns(column, includeReminder, 0)
        End Function

        Public Function GetDecimalColumns(ByVal column As Object, Optional ByVal includeReminder As Boolean = False, Optional ByVal dimention As Integer = 0) As Decimal()()
            Return Nothing
        End Function

        Public Function GetStringColumns(ByVal column As Object, Optional ByVal dimention As Integer = 0, Optional ByVal miscName As String = "") As String()()
            Return Nothing
        End Function

        Public Function GetComposedStringColumns(ByVal composedString As String, ByVal evaluateFormula As EvaluateFormulaDelegate, ByVal miscName As String, ByVal format As String, ByVal variables As IDictionary(Of String, Object)) As String()()
            Return Nothing
        End Function

        Public Function GetComposedStringColumns(ByVal composedString As String, ByVal evaluateFormula As EvaluateFormulaDelegate, ByVal miscName As String) As String()()
            Return Me.GetComposedStringColumns(composedString, evaluateFormula, miscName, "", Nothing)
        End Function

        Public Function GetComposedPercentageColumns(ByVal composedString As String, ByVal evaluateFormula As EvaluateFormulaDelegate, ByVal includeReminder As Boolean, ByVal format As String, ByVal variables As IDictionary(Of String, Object)) As Decimal()()
            Return Nothing
        End Function

        Public Function GetComposedPercentageColumns(ByVal composedString As String, ByVal evaluateFormula As EvaluateFormulaDelegate, ByVal includeReminder As Boolean) As Decimal()()
            Return Me.GetComposedPercentageColumns(composedString, evaluateFormula, includeReminder, "", Nothing)
        End Function

        Public Function GetComposedPercentageColumns(ByVal composedString As String, ByVal evaluateFormula As EvaluateFormulaDelegate) As Decimal()()
            Return Me.GetComposedPercentageColumns(composedString, evaluateFormula, False, "", Nothing)
        End Function


        Public Function GetComposedDecimalColumns(ByVal composedString As String, ByVal evaluateFormula As EvaluateFormulaDelegate, ByVal includeReminder As Boolean, ByVal format As String, ByVal variables As IDictionary(Of String, Object)) As Decimal()()
            Return Nothing
        End Function

        Public Function GetComposedDecimalColumns(ByVal composedString As String, ByVal evaluateFormula As EvaluateFormulaDelegate, ByVal includeReminder As Boolean) As Decimal()()
            Return Me.GetComposedDecimalColumns(composedString, evaluateFormula, includeReminder, "", Nothing)
        End Function

        Public Function GetComposedDecimalColumns(ByVal composedString As String, ByVal evaluateFormula As EvaluateFormulaDelegate) As Decimal()()
            Return Me.GetComposedDecimalColumns(composedString, evaluateFormula, False, "", Nothing)
        End Function
#End Region

#End Region

#Region "Total record"
        ''' <summary>
        ''' Generate the Total Record and put it at the end of DS
        ''' first generate the select column with only "sum" columns
        ''' then just get the first record and return it.
        ''' Note: total record only work if the original data source have been generated 
        ''' </summary>
        ''' <remarks></remarks>
        Protected Function CreateMiscRecord(ByVal DStable As KeylessVirtualTable, ByVal TotalTable As KeylessVirtualTable) As BaseRecord
            If Me.aa Is Nothing OrElse Me.aa.Count = 0 Then
                Return Nothing
            End If

            If Me.TotalRecordArray Is Nothing OrElse Me.TotalRecordArray.Count <> 1 Then
                Return Nothing
            End If

            Dim miscRecord = New KeylessVirtualRecord(DStable)
            ' Works on a copy of the query table definition with writable columns, so SetValue can
            ' fill the new record without altering the shared definition.
            Dim newTableDefn As TableDefinition = New TableDefinition(DStable.TableDefinition, False)
            For Each col In newTableDefn.Columns
                col.IsValuesReadOnly = False
            Next

            CType(miscRecord.TableAccess, KeylessVirtualTable).TableDefinition = newTableDefn

            Dim TotalRecord As BaseRecord = CType(TotalRecordArray(0), BaseRecord)
            Try
                ' First pass: accumulates each aggregate column across the loaded rows into the
                ' new record, treating a cell that cannot be parsed as a decimal as 0 when reading
                ' the running sum.
                For Each rec As BaseRecord In Me.aa
                    For Each col As BaseColumn In TotalTable.TableDefinition.Columns
                        Dim val As ColumnValue = rec.GetValue(col)
                        If val IsNot Nothing AndAlso IsNothing(val.ToDecimal()) = False Then
                            Dim total As Decimal = New Decimal()
                            Decimal.TryParse(miscRecord.GetValue(col).ToString(), total)
                            miscRecord.SetValue(total + val.ToDecimal(), col.UniqueName)
                        End If
                    Next
                Next

                ' Second pass: replaces each running sum with total minus sum, or with the grand
                ' value for averages.
                For Each col As BaseColumn In TotalTable.TableDefinition.Columns
                    Dim col1, col2, val As Decimal
                    col1 = New Decimal()
                    col2 = New Decimal()
                    Decimal.TryParse(TotalRecord.GetValue(col).ToString(), col1)

                    If col1 <> 0 Then
                        val = New Decimal()
                        Decimal.TryParse(miscRecord.GetValue(col).ToString(), val)
                        col2 = col1 - val
                    End If

                    For Each avgRecord As BaseColumn In Me.AverageColumns
                        If avgRecord.UniqueName = col.UniqueName Then
                            col2 = col1
                            Exit For
                        End If
                    Next

                    If col2 < 0 Then
                        ' CType(Nothing, Decimal) is 0, so a negative remainder is stored as zero.
                        col2 = CType(Nothing, Decimal)
                    End If

                    miscRecord.SetValue(col2, col.UniqueName)
                Next
            Catch ex As Exception
                Return Nothing
            End Try

            Return miscRecord
        End Function
#End Region

#Region "General Data Access Helper Methods"

        ''' <summary>
        ''' Neutral value for a column with no data: 0 for numeric types, the column's DefaultValue
        ''' for strings, DateTime.MinValue for dates, and Nothing otherwise. The lookup and column
        ''' methods use it as the fallback and as padding.
        ''' </summary>
        Protected Function GetEmptyValueForColumn(ByVal col As BaseColumn) As Object
            If col.IsColumnValueTypeNumeric Then
                Return 0
            ElseIf col.IsColumnValueTypeString Then
                Return col.DefaultValue
            ElseIf col.IsColumnValueTypeDateTime Then
                Return New DateTime()
            Else
                Return Nothing
            End If
        End Function

#Region "For custom table instantiating"


        ''' <summary>
        ''' Create a new table basing on its parent => copy constructor
        ''' </summary>
        ''' <param name="parentTable"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function CreateNewTableInstance(ByVal parentTable As BaseTable) As BaseClasses.Data.KeylessVirtualTable
            Dim table As BaseClasses.Data.KeylessVirtualTable
            Dim tempTableDefn As TableDefinition = New TableDefinition(parentTable.TableDefinition.TableType, parentTable.TableDefinition.Name, parentTable.TableDefinition.Columns, False)

            tempTableDefn.AdapterMetaData = parentTable.TableDefinition.AdapterMetaData
            tempTableDefn.TableStoredProcPrefix = parentTable.TableDefinition.TableStoredProcPrefix
            tempTableDefn.TableAliasName = parentTable.TableDefinition.TableAliasName
            tempTableDefn.TableClassName = parentTable.TableDefinition.TableClassName
            tempTableDefn.TableCodeName = parentTable.TableDefinition.TableCodeName
            tempTableDefn.TableType = parentTable.TableDefinition.TableType
            tempTableDefn.Name = parentTable.TableDefinition.Name
            tempTableDefn.DefaultSort = parentTable.TableDefinition.DefaultSort
            tempTableDefn.VirtualFromClauseTable = parentTable.TableDefinition.VirtualFromClauseTable
            tempTableDefn.VirtualFromClauseTableAlias = parentTable.TableDefinition.VirtualFromClauseTableAlias
            tempTableDefn.Owner = parentTable.TableDefinition.Owner
            table = New BaseClasses.Data.KeylessVirtualTable(tempTableDefn, parentTable.DataAdapter)

            ' Assigned again after construction so the table's definition is this new one.
            table.TableDefinition = tempTableDefn
            table.InnerFilter = parentTable.InnerFilter
            table.RecordClassName = parentTable.RecordClassName
            ' The adapter type decides the query path. Any adapter other than the two
            ' stored-procedure types is shared with the parent as is.
            If TypeOf parentTable.DataAdapter Is BaseClasses.Data.SqlProvider.StoredProceduresSQLServerAdapter Then
                table.DataAdapter = New BaseClasses.Data.SqlProvider.DynamicSQLServerAdapter(parentTable.ConnectionName)
                tempTableDefn.AdapterMetaData = table.DataAdapter.AdapterMetaData
            ElseIf TypeOf parentTable.DataAdapter Is BaseClasses.Data.SqlProvider.StoredProceduresOracleAdapter Then
                table.DataAdapter = New BaseClasses.Data.SqlProvider.Oracle9DynamicSQLAdapter(parentTable.ConnectionName)
                tempTableDefn.AdapterMetaData = table.DataAdapter.AdapterMetaData
            Else
                table.DataAdapter = parentTable.DataAdapter
                tempTableDefn.AdapterMetaData = parentTable.TableDefinition.AdapterMetaData
            End If

            table.ApplicationName = parentTable.ApplicationName
            table.ConnectionName = parentTable.ConnectionName
            Return table
        End Function


        ''' <summary>
        ''' Create a virtual table according to the table instance and the columns selected
        ''' </summary>
        ''' <param name="columns"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function CreateVirtualTable(ByVal columns As BaseColumn()) As BaseClasses.Data.KeylessVirtualTable
            Dim table As BaseClasses.Data.KeylessVirtualTable
            Dim tempTableDefn As TableDefinition = New TableDefinition(Me.TableInstance.TableDefinition.TableType, Me.TableInstance.TableDefinition.Name, columns, False)

            tempTableDefn.TableAliasName = Me.TableInstance.TableDefinition.TableAliasName
            tempTableDefn.TableClassName = Me.TableInstance.TableDefinition.TableClassName
            tempTableDefn.TableCodeName = Me.TableInstance.TableDefinition.TableCodeName
            tempTableDefn.TableType = Me.TableInstance.TableDefinition.TableType
            tempTableDefn.Name = Me.TableInstance.TableDefinition.Name
            tempTableDefn.DefaultSort = Me.TableInstance.TableDefinition.DefaultSort
            tempTableDefn.Owner = Me.TableInstance.TableDefinition.Owner
            table = New BaseClasses.Data.KeylessVirtualTable(tempTableDefn, Me.TableInstance.DataAdapter)

            table.TableDefinition = tempTableDefn

            If TypeOf Me.TableInstance.DataAdapter Is BaseClasses.Data.SqlProvider.StoredProceduresSQLServerAdapter Then
                table.DataAdapter = New BaseClasses.Data.SqlProvider.DynamicSQLServerAdapter(Me.TableInstance.ConnectionName)
                tempTableDefn.AdapterMetaData = table.DataAdapter.AdapterMetaData
            ElseIf TypeOf Me.TableInstance.DataAdapter Is BaseClasses.Data.SqlProvider.StoredProceduresOracleAdapter Then
                table.DataAdapter = New BaseClasses.Data.SqlProvider.Oracle9DynamicSQLAdapter(Me.TableInstance.ConnectionName)
                tempTableDefn.AdapterMetaData = table.DataAdapter.AdapterMetaData
            Else
                table.DataAdapter = Me.TableInstance.DataAdapter
                tempTableDefn.AdapterMetaData = Me.TableInstance.TableDefinition.AdapterMetaData
            End If

            table.ApplicationName = Me.TableInstance.ApplicationName
            table.ConnectionName = Me.TableInstance.ConnectionName
            Return table
        End Function
#End Region

#End Region

#Region "Query Validation and processing"

        ''' <summary>
        ''' This method is the main method to process custom query and generating query with cutomed queries
        ''' it refreshes the joins before the datasource is loaded
        ''' </summary>
        ''' <remarks></remarks>
        Protected Sub ProcessCustomQuery()
            Dim joinProcessed As Boolean = False

            If Me.TableInstance.TableDefinition.TableType = TableDefinition.TableTypes.Virtual Then
                Try
                    ' Sorting before and after the expansion keeps the join order consistent with
                    ' what ProcessCustomQueriesInJoins produced.
                    TableJoin.Sort(Me._Joins)
                    TableJoin.ProcessCustomQueriesInJoins(Me._Joins, True)

                    'expanding custom Queries is available to see if a more updated version
                    TableJoin.Sort(Me._Joins)
                    joinProcessed = True

                    'For the source table
                    Dim newTableName As String = ""
                    Dim newTableList As New List(Of String)()
                    Dim isStarSelected As Boolean = True
                    'Find the source table from the list of columns in SELECT.
                    'from the collected table list, check columns with StarColumn.

                    For Each s As SelectItem In Me._Select
                        If s.Type = SelectItem.ItemType.Column Then
                            isStarSelected = False
                            If s.Column.TableDefinition.TableType = BaseClasses.Data.TableDefinition.TableTypes.Virtual Then
                                If Not newTableList.Contains(s.Column.InnerColumn.TableDefinition.TableCodeName) Then
                                    newTableList.Add(s.Column.InnerColumn.TableDefinition.TableCodeName)
                                End If
                            Else
                                If Not newTableList.Contains(s.Column.TableDefinition.TableCodeName) Then
                                    newTableList.Add(s.Column.TableDefinition.TableCodeName)
                                End If
                            End If
                        End If
                    Next

                    ' With only aggregate items selected, the tables come from each item's left
                    ' operand instead.
                    If (isStarSelected AndAlso newTableList.Count = 0) Then
                        For Each s As SelectItem In Me._Select
                            If s.LeftItem.Type = SelectItem.ItemType.Column Then
                                If s.LeftItem.Column.TableDefinition.TableType = BaseClasses.Data.TableDefinition.TableTypes.Virtual Then
                                    If Not newTableList.Contains(s.LeftItem.Column.InnerColumn.TableDefinition.TableCodeName) Then
                                        newTableList.Add(s.LeftItem.Column.InnerColumn.TableDefinition.TableCodeName)
                                    End If
                                Else
                                    If Not newTableList.Contains(s.LeftItem.Column.TableDefinition.TableCodeName) Then
                                        newTableList.Add(s.LeftItem.Column.TableDefinition.TableCodeName)
                                    End If
                                End If
                            End If
                        Next
                    End If

                    ' The source table is the single selected table; otherwise the left table of
                    ' the first join if it was selected; otherwise the first selected table. It
                    ' stays empty when nothing was found.
                    If (newTableList.Count = 1) Then
                        newTableName = newTableList(0)
                    ElseIf Me._Joins.Count > 0 AndAlso newTableList.Contains(Me._Joins(0).LeftColumn.TableDefinition.TableCodeName) Then
                        newTableName = Me._Joins(0).LeftColumn.TableDefinition.TableCodeName
                    ElseIf newTableList.Count > 0 Then
                        newTableName = newTableList(0)
                    End If

                    ' iterating joins => try adding them to the query => IF the there is a custom Query table processes them as the from clause
                    Dim cannotProcessJoins As New List(Of TableJoin)()

                    'Change the table instance to a virtual table
                    'Check the innerfilter.
                    If (Not Me.TableInstance.InnerFilter Is Nothing) Then

                        ' Each ColumnJoinFilter in the virtual table's inner filter is a join
                        ' condition that must appear in _Joins for the query to reach both tables.
                        Dim filters As BaseFilter() = (CType(Me.TableInstance.InnerFilter, CompoundFilter)).GetFilters()
                        If (Not filters Is Nothing AndAlso filters.Length > 0) Then
                            For Each tbFilter As BaseFilter In filters  ' BaseFilter is ColumnValueFilter, ColumnJoinFilter, etc.
                                Dim addToCollection As Boolean = True  'If the column already exists, don't add it to _Join. 
                                If TypeOf tbFilter Is ColumnJoinFilter Then
                                    Dim tbColumn As BaseColumn = CType(tbFilter, ColumnJoinFilter).Column.InnerColumn
                                    Dim tbColumn2 As BaseColumn = CType(tbFilter, ColumnJoinFilter).Column2.InnerColumn

                                    ' A condition is skipped when its tables are already
                                    ' reachable. That is the case when one side is already joined
                                    ' and the other is the source table, or when both sides are
                                    ' already joined.
                                    Dim existingTables As List(Of String) = BaseClasses.Data.DataSource.GetAllJoinedTables(Me._Joins, True)
                                    'if the table already exists, do not add it to _Joins
                                    If (existingTables.Contains(tbColumn.TableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture))) _
                                     AndAlso tbColumn2.TableDefinition.TableCodeName = newTableName Then
                                        addToCollection = False
                                    ElseIf (existingTables.Contains(tbColumn2.TableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture)) AndAlso tbColumn.TableDefinition.TableCodeName = newTableName) Then
                                        addToCollection = False
                                    ElseIf existingTables.Contains(tbColumn.TableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture)) _
                                      AndAlso existingTables.Contains(tbColumn2.TableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture)) Then
                                        'if the two tables have already been joined, don't add it.
                                        addToCollection = False
                                    End If

                                    Dim bColumn1IsVirtual As Boolean = False
                                    Dim bColumn2IsVirtual As Boolean = False

                                    ' With no source table yet, the first join condition's left
                                    ' table becomes the source.
                                    If newTableName Is Nothing OrElse newTableName = "" Then
                                        newTableName = tbColumn.TableDefinition.TableCodeName
                                    End If
                                    If (String.Equals(newTableName, tbColumn.TableDefinition.TableCodeName, StringComparison.InvariantCultureIgnoreCase)) Then
                                        bColumn1IsVirtual = True
                                    ElseIf (String.Equals(newTableName, tbColumn2.TableDefinition.TableCodeName, StringComparison.InvariantCultureIgnoreCase)) Then
                                        bColumn2IsVirtual = True
                                    End If

                                    ' The side on the source table becomes the left column of the
                                    ' join, and the table definition switches to that table so it
                                    ' serves as the FROM table.
                                    If bColumn1IsVirtual Then
                                        If (addToCollection) Then
                                            AddJoin(tbColumn, Nothing, tbColumn2, Nothing, BaseFilter.JoinType.Inner)
                                        End If
                                        Me.TableInstance.TableDefinition = tbColumn.TableDefinition
                                    ElseIf bColumn2IsVirtual Then
                                        If (addToCollection) Then
                                            AddJoin(tbColumn2, Nothing, tbColumn, Nothing, BaseFilter.JoinType.Inner)
                                        End If
                                        Me.TableInstance.TableDefinition = tbColumn2.TableDefinition
                                    ElseIf (addToCollection) Then
                                        ' A condition touching neither the source nor a joined
                                        ' table is parked until another join makes one of its
                                        ' tables reachable.
                                        Dim tj As New TableJoin()
                                        tj.LeftColumn = tbColumn
                                        tj.RightColumn = tbColumn2

                                        'Keep joining condition in case the table joined doesn't exist in the collection.
                                        cannotProcessJoins.Add(tj)
                                    End If 'If (bColumn1IsVirtual)
                                End If 'If TypeOf tbFilter Is ColumnJoinFilter
                            Next 'For Each tbFilter As BaseFilter In filters

                            ' If one table is processed, do something with the rest so that the join conditions are not lost.
                            While cannotProcessJoins.Count > 0

                                'Add newTable to the list just in case it does not exist in Join list. That increases the chance of joining.
                                Dim existingTables As List(Of String) = BaseClasses.Data.DataSource.GetAllJoinedTables(Me._Joins, True)
                                ' The source table counts as reachable even though it is not a
                                ' join target.
                                If (Not existingTables.Contains(newTableName.ToLower(System.Globalization.CultureInfo.InvariantCulture))) Then
                                    existingTables.Add(newTableName.ToLower(System.Globalization.CultureInfo.InvariantCulture))
                                End If


                                ' Each pass resolves at most one parked condition and restarts, so
                                ' conditions can chain. For example, with pending A–B and B–C and
                                ' A reachable, the first pass adds A–B and the next adds B–C. A
                                ' pass that reaches the last entry without a match ends the loop,
                                ' and those conditions are left out.
                                For i As Integer = 0 To cannotProcessJoins.Count - 1
                                    Dim cj As TableJoin = cannotProcessJoins(i)
                                    Dim column1 As BaseColumn = cj.LeftColumn
                                    Dim column2 As BaseColumn = cj.RightColumn
                                    'if tables are already grouped in a new table, then I don't need to do anything then remove the item from "cannot process" list.
                                    If (existingTables.Contains(column1.TableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture))) _
                                           AndAlso column2.TableDefinition.TableCodeName = newTableName Then
                                        'this means the tables were joined.
                                        cannotProcessJoins.Remove(cj)
                                        Exit For
                                    ElseIf (existingTables.Contains(column2.TableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture)) AndAlso column1.TableDefinition.TableCodeName = newTableName) Then
                                        cannotProcessJoins.Remove(cj)
                                        Exit For
                                    ElseIf existingTables.Contains(column1.TableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture)) _
                                      AndAlso existingTables.Contains(column2.TableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture)) Then
                                        'if the two tables have already been joined, don't add it.
                                        cannotProcessJoins.Remove(cj)
                                        Exit For
                                    ElseIf existingTables.Contains(column1.TableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture)) Then
                                        'append the join to Me._Joins
                                        AddJoin(column1, Nothing, column2, Nothing, BaseFilter.JoinType.Inner)
                                        'Adding to Me._Joins implies that it has been added.
                                        'Remove this one from the cannotProcessJoins list.
                                        cannotProcessJoins.Remove(cj)
                                        Exit For
                                    ElseIf existingTables.Contains(column2.TableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture)) Then
                                        'append the join to Me._Joins
                                        AddJoin(column2, Nothing, column1, Nothing, BaseFilter.JoinType.Inner)
                                        'Adding to Me._Joins implies that it has been added.
                                        'Remove this one from the cannotProcessJoins list.
                                        cannotProcessJoins.Remove(cj)
                                        Exit For
                                    ElseIf (i = cannotProcessJoins.Count - 1) Then  'this happens if data source is using virtual tables all the time.
                                        'Nothing changes in the loop. Exit the loop because no tables can be joined.
                                        Exit While
                                    End If
                                Next i
                            End While

                        ElseIf (TableInstance.TableDefinition.Columns.Length <> 0) Then 'if (Not filters Is Nothing AndAlso filters.Length > 0)
                            ' With an empty inner filter, the table of the first column's inner
                            ' column becomes the FROM table.
                            Me.TableInstance.TableDefinition = Me.TableInstance.TableDefinition.Columns(0).InnerColumn.TableDefinition
                        End If

                    End If ' If (Not Me.TableInstance.InnerFilter Is Nothing) Then

                    'clean _Joins from TOTAL joins ( totals joins and derived tables
                    TableJoin.RemoveJoinsToTable(Me._Joins, newTableName)

                Catch ex As Exception
                End Try

            End If

            For Each sItem As SelectItem In Me._Select
                ' Only aggregates other than COUNT over virtual columns need this. Their joins are
                ' expanded once, unless that already happened above.
                If sItem.Type = SelectItem.ItemType.Operation AndAlso sItem.GetOperation <> SelectItem.Operation.COUNT Then
                    If sItem.LeftItem.Type = SelectItem.ItemType.Column Then
                        If sItem.LeftItem.Column.TableDefinition.TableType = TableDefinition.TableTypes.Virtual Then
                            'expand _Joins before checking to see if the table is there.
                            If Not joinProcessed Then  'process join one more time if not done already before.
                                TableJoin.Sort(Me._Joins)
                                TableJoin.ProcessCustomQueriesInJoins(Me._Joins, True)
                                TableJoin.Sort(Me._Joins)
                                joinProcessed = True
                            End If

                            Dim existingTables As List(Of String) = BaseClasses.Data.DataSource.GetAllJoinedTables(Me._Joins, True)
                            ' The current FROM table counts as already present, so joins that lead
                            ' out of it are added.
                            existingTables.Add(Me.TableInstance.TableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture))
                            If (Not sItem.LeftItem.TableInstance.InnerFilter Is Nothing) Then
                                Dim filters As BaseFilter() = (CType(sItem.LeftItem.TableInstance.InnerFilter, CompoundFilter)).GetFilters()
                                'if there were items in the InnerFilter, then process those filters and add ColumnJoinFilters
                                'that are not already in the list to the _Joins collection.
                                If (Not filters Is Nothing AndAlso filters.Length > 0) Then

                                    'loop through inner filters, adding the ColumnJoinFilters to the _Joins collection 
                                    'if the ColumnJoinFilter does not already exist in the collection.
                                    For Each tbFilter As BaseFilter In filters
                                        If TypeOf tbFilter Is ColumnJoinFilter Then
                                            Dim tbColumn As BaseColumn = CType(tbFilter, ColumnJoinFilter).Column.InnerColumn
                                            Dim tbColumn2 As BaseColumn = CType(tbFilter, ColumnJoinFilter).Column2.InnerColumn

                                            'if the two tables have already been joined, don't add it.
                                            If existingTables.Contains(tbColumn.TableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture)) _
                                               AndAlso existingTables.Contains(tbColumn2.TableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture)) Then
                                            ElseIf (existingTables.Contains(tbColumn.TableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture))) Then
                                                'if tbColumn already exists in _Joins as newtable then add tbColumn2 to _Join.
                                                Me.AddJoin(tbColumn, Nothing, tbColumn2, Nothing, BaseFilter.JoinType.Inner)
                                                existingTables.Add(tbColumn2.TableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture))
                                            ElseIf existingTables.Contains(tbColumn2.TableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture)) Then
                                                'if tbColumn2 already exists in _Joins as newtable then add tbColumn to _Join.
                                                Me.AddJoin(tbColumn2, Nothing, tbColumn, Nothing, BaseFilter.JoinType.Inner)
                                                existingTables.Add(tbColumn.TableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture))
                                            End If
                                        End If
                                    Next 'For Each tbFilter As BaseFilter In filters
                                End If 'If (Not filters Is Nothing AndAlso filters.Length > 0)
                            End If 'If (Not sItem.LeftItem.TableInstance.InnerFilter Is Nothing)
                        End If ' if LeftItem.Column is Virtual
                    End If 'if LeftItem.Type = SelectItem.ItemType.Column
                End If ' if sItem.Type = SelectItem.ItemType.Operation
            Next
        End Sub

        ''' <summary>
        ''' Process the where clause filters against the given columns
        ''' </summary>
        ''' <param name="columnsList"></param>
        ''' <remarks></remarks>
        Protected Sub ProcessWhereClause(ByVal columnsList As List(Of BaseColumn))
            If _WhereClause Is Nothing OrElse _WhereClause.GetFilter() Is Nothing Then
                Return
            End If

            If TypeOf _WhereClause.GetFilter() Is CompoundFilter Then
                Me.ProcessCompoundFilter(CType(_WhereClause.GetFilter(), CompoundFilter), columnsList)
                'This is actually the condition where we used "getCopyInTermOf virtual datatype in derived tables
            ElseIf TypeOf _WhereClause.GetFilter() Is ColumnValueFilter Then
                Me.ProcessColumnValueFilter(CType(Me.WhereClause.GetFilter(), ColumnValueFilter), columnsList)
            End If
        End Sub

        ''' <summary>
        ''' process a where filter in case of a compound filter
        ''' execute the method recursively in case of a recursive compound method
        ''' </summary>
        ''' <param name="cf"></param>
        ''' <param name="columnsList"></param>
        ''' <remarks></remarks>
        Protected Sub ProcessCompoundFilter(ByRef cf As CompoundFilter, ByVal columnsList As List(Of BaseColumn))
            If cf.GetFilters() Is Nothing OrElse cf.GetFilters().Length <= 0 Then
                Return
            End If

            For Each fl As BaseFilter In cf.GetFilters()
                If TypeOf fl Is CompoundFilter Then
                    Me.ProcessCompoundFilter(CType(fl, CompoundFilter), columnsList)
                ElseIf TypeOf fl Is ColumnValueFilter Then
                    Me.ProcessColumnValueFilter(CType(fl, ColumnValueFilter), columnsList)
                End If
            Next

        End Sub

        ''' <summary>
        ''' This method add a column from the join list for instance
        ''' this case happen when someone add colmn as a where paramtere
        ''' then use the custom query to generate the Query on the fly
        ''' => if it is a join it is taken as a virtual colum in order to keep 
        ''' the left join when putting the query on
        ''' </summary>
        ''' <param name="cvf"></param>
        ''' <remarks></remarks>
        Protected Sub ProcessColumnValueFilter(ByRef cvf As ColumnValueFilter, ByVal columnsList As List(Of BaseColumn))
            Dim column As BaseColumn = cvf.Column

            Dim newColumnsList As New List(Of BaseColumn)()
            Dim col As BaseColumn
            Dim newCol As BaseColumn

            newColumnsList.AddRange(columnsList)

            If (Not Me._Joins Is Nothing AndAlso Me._Joins.Count > 0) Then
                For Each tblJoin As TableJoin In Me._Joins
                    newColumnsList.Add(tblJoin.LeftColumn)
                    newColumnsList.Add(tblJoin.RightColumn)
                Next
            End If

            For Each col In newColumnsList
                If (col.PhysicalTableDefinition.TableCodeName = column.PhysicalTableDefinition.TableCodeName) Then
                    If (column.PhysicalTableAlias <> col.PhysicalTableAlias) Then
                        'Create a new column based on the column variable by 
                        'copying the column variable and replace the PhysicalTableAlias
                        'with the given alias.
                        newCol = CType(column.Clone(), BaseColumn)
                        newCol.PhysicalTableAlias = col.PhysicalTableAlias

                        cvf.Column = newCol
                    End If
                    Exit For
                End If
            Next

        End Sub

        ''' <summary>
        ''' Create a Compound filter from the joins collection
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function CreateCompoundFilter() As BaseClasses.Data.CompoundFilter
            ' Turns the join list into one compound filter of ColumnJoinFilters that the query
            ' builder reads as joins. With more than one join, the list is expanded and sorted,
            ' and any join whose tables equal those of a later join is removed so each table pair
            ' is joined once.
            Dim compoundFilter As CompoundFilter = New CompoundFilter()

            'Creating JoinFilters based on the Joins collection.
            If (Not Me._Joins Is Nothing AndAlso Me._Joins.Count > 0) Then
                If Me._Joins.Count > 1 Then
                    TableJoin.Sort(Me._Joins)
                    TableJoin.ProcessCustomQueriesInJoins(Me._Joins, True)

                    'Try to remove any join condition that already has the join condition in the order reversed.
                    TableJoin.Sort(Me._Joins)

                    Dim removeColumnsIndexList As List(Of Integer) = New List(Of Integer)()
                    For iCount1 As Integer = 0 To Me._Joins.Count - 2
                        For iCount2 As Integer = iCount1 + 1 To Me._Joins.Count - 1
                            ' Records the earlier join of each equal pair and keeps the later one.
                            If Me._Joins(iCount1).EqualJoinTables(Me._Joins(iCount2), True) Then
                                removeColumnsIndexList.Add(iCount1)
                                Exit For
                            End If
                        Next
                    Next

                    'remove the items in removeColumnsIndexList from _Joins, last index first.
                    If (removeColumnsIndexList.Count > 0) Then
                        ' Indexes were collected in ascending order, so removing them from the
                        ' last one down keeps the remaining indexes valid. For example, [0, 2]
                        ' removes index 2 first and then index 0.
                        Dim lastIndex As Integer = removeColumnsIndexList.Count - 1
                        For iCount As Integer = 0 To removeColumnsIndexList.Count - 1
                            Me._Joins.RemoveAt(removeColumnsIndexList(lastIndex - iCount))
                        Next
                    End If
                End If

                For Each j As TableJoin In Me._Joins
                    Dim filter As New ColumnJoinFilter(j.LeftColumn, j.RightColumn, j.JoinOperation, Me._IsCaseInSensitive, j.JoinType)
                    ' Alias info is attached only when an alias was actually given, so joins
                    ' without aliases keep the filter's own defaults.
                    If j.LeftAlias IsNot Nothing AndAlso Not String.IsNullOrEmpty(j.LeftAlias.CurrentTableAlias) Then
                        filter.AliasInfo = j.LeftAlias
                    End If
                    If j.RightAlias IsNot Nothing AndAlso Not String.IsNullOrEmpty(j.RightAlias.CurrentTableAlias) Then
                        filter.AliasInfo2 = j.RightAlias
                    End If

                    compoundFilter.AddFilter(filter)
                Next
            End If 'If (Not Me._Joins Is Nothing AndAlso Me._Joins.Count > 0) Then

            Return compoundFilter
        End Function

#Region "Creating column for the data source loading"

        ''' <summary>
        ''' Creating the aggregate column to be used in the case of the GenerateTotal Enabled
        ''' the result of that method is to create separate column to the Group By Set 
        ''' depending on the filter and on the given column
        ''' </summary>
        ''' <param name="selectCols"></param>
        ''' <param name="workingCols"></param>
        ''' <param name="distinctCols"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function CreateColumnSelectionsForTotal(ByRef selectCols As BaseClasses.Data.SqlBuilderColumnSelection, ByRef workingCols As BaseClasses.Data.SqlBuilderColumnSelection, ByRef distinctCols As BaseClasses.Data.SqlBuilderColumnSelection) As List(Of BaseColumn)
            Dim columnsList As List(Of BaseColumn)
            columnsList = New List(Of BaseColumn)()

            selectCols = New BaseClasses.Data.SqlBuilderColumnSelection(Me._ExpandForeignKeyColumns, Me.IsDistinct)
            workingCols = New BaseClasses.Data.SqlBuilderColumnSelection(Me._ExpandForeignKeyColumns, Me.IsDistinct)
            distinctCols = New BaseClasses.Data.SqlBuilderColumnSelection(Me._ExpandForeignKeyColumns, Me.IsDistinct)
            ' AverageColumns reflects only the latest total pass.
            Me.AverageColumns.Clear()  'AverageColumns is only set here.
            For Each i As SelectItem In Me._Select
                Dim aliasInfo As IdentifierAliasInfo = New IdentifierAliasInfo()
                Dim col As BaseColumn = Nothing

                If i.Type = SelectItem.ItemType.Column Then
                    If i.Column.TableDefinition.TableType = TableDefinition.TableTypes.Virtual Then
                        col = CType(i.Column.InnerColumn.Clone(), BaseColumn)
                        col.CodeName = i.Column.CodeName
                    Else
                        col = CType(i.Column.Clone(), BaseColumn)
                    End If
                    If Not String.IsNullOrEmpty(i.GetAs) Then
                        col.Name = i.GetAs
                        col.CodeName = i.GetAs
                    End If
                    If (Not String.IsNullOrEmpty(i.TableAlias)) Then
                        aliasInfo.CurrentTableAlias = i.TableAlias
                        aliasInfo.CurrentColumnAlias = col.InternalName
                    End If

                    If String.IsNullOrEmpty(col.CodeName) Then
                        col.CodeName = col.Name
                    End If
                    aliasInfo.ColumnOutputAlias = col.CodeName

                    distinctCols.AddColumn(col, aliasInfo, BaseClasses.Data.SqlBuilderColumnOperation.OperationType.None)

                Else
                    If SelectItem.IsUnaryOperation(i.GetOperation) Then
                        'The operation is a unary operation.

                        If i.LeftItem.Type = SelectItem.ItemType.Column Then
                            If i.LeftItem.Column.TableDefinition.TableType = TableDefinition.TableTypes.Virtual Then
                                col = Me.CreateNewAggregateColumn(i.LeftItem.Column.InnerColumn)
                                col.CodeName = i.LeftItem.Column.CodeName
                            Else
                                col = Me.CreateNewAggregateColumn(i.LeftItem.Column)
                            End If

                            If Not String.IsNullOrEmpty(i.GetAs) Then
                                col.Name = i.GetAs
                                col.CodeName = i.GetAs
                            End If

                            If (Not String.IsNullOrEmpty(i.LeftItem.TableAlias)) Then
                                aliasInfo.CurrentTableAlias = i.LeftItem.TableAlias
                                aliasInfo.CurrentColumnAlias = col.InternalName
                            End If

                            If String.IsNullOrEmpty(col.CodeName) Then
                                col.CodeName = col.Name
                            End If
                            aliasInfo.ColumnOutputAlias = col.CodeName

                            selectCols.AddColumn(col, aliasInfo, BaseClasses.Data.SqlBuilderColumnOperation.OperationType.None)
                            ' The aggregate operation is set only on the working selection. The
                            ' select and distinct selections carry the same column as a plain
                            ' entry.
                            workingCols.AddColumn(col, aliasInfo.Clone(), SelectItem.GetSqlBuilderOperationType(i.GetOperation))
                            distinctCols.AddColumn(col, aliasInfo.Clone(), BaseClasses.Data.SqlBuilderColumnOperation.OperationType.None)

                            'The operation is a unary operation, thus we allow only the first column
                            columnsList.Add(col)

                            'Collect the columns that we need to calculate average for.
                            If (SelectItem.GetSqlBuilderOperationType(i.GetOperation) = BaseClasses.Data.SqlBuilderColumnOperation.OperationType.Average) Then
                                Me.AverageColumns.Add(col)
                            End If

                        Else
                            If (i.LeftItem.Type = SelectItem.ItemType.AllColumns AndAlso i.GetOperation = SelectItem.Operation.COUNT) Then
                                Dim sCol As StarColumn = New StarColumn(1, i.GetAs, i.GetAs, i.LeftItem.TableInstance.TableDefinition, i.GetAs)
                                sCol.ColumnValueType = TypeCode.Int32
                                aliasInfo.ColumnOutputAlias = i.GetAs

                                selectCols.AddColumn(sCol, aliasInfo, BaseClasses.Data.SqlBuilderColumnOperation.OperationType.None)
                                workingCols.AddColumn(sCol, aliasInfo.Clone(), BaseClasses.Data.SqlBuilderColumnOperation.OperationType.Count)

                                columnsList.Add(sCol)
                            End If
                        End If
                    Else
                        'The operation is a binary operation.  Do Nothing ie. ignore all columns untill there is a unary operation.
                    End If
                End If
            Next


            Return columnsList

        End Function

        ''' <summary>
        ''' Sum operator returns float number if the original type is NumberColumn and the type is decimal, I need to change the precision of original column to max size
        ''' </summary>
        ''' <param name="originalColumn">The column used by Sum operator.</param>
        ''' <returns>The new aggregate column with max precision.</returns>
        ''' <remarks></remarks>
        Private Function CreateNewAggregateColumn(ByVal originalColumn As BaseColumn) As BaseColumn
            Dim newColumn As BaseColumn = CType(originalColumn.Clone(), BaseColumn)

            If TypeOf newColumn Is NumberColumn AndAlso CType(newColumn, NumberColumn).ColumnValueType = TypeCode.Decimal Then
                CType(newColumn, NumberColumn).Precision = NumberColumn.MAX_PRECISION
            End If

            Return newColumn
        End Function
        ''' <summary>
        ''' Fills the three selections from the select list and returns the query columns in select
        ''' order. A plain column is added to all three as is. A unary aggregate over a column is a
        ''' plain entry in select and distinct and carries its operation in working. COUNT(*)
        ''' becomes an Int32 StarColumn in select and working only. Binary operations are skipped.
        ''' Each item's column is replaced with the renamed clone, and later steps match on that
        ''' clone's code name.
        ''' </summary>
        Protected Overridable Function CreateColumnSelections(ByRef selectCols As BaseClasses.Data.SqlBuilderColumnSelection, ByRef workingCols As BaseClasses.Data.SqlBuilderColumnSelection, ByRef distinctCols As BaseClasses.Data.SqlBuilderColumnSelection) As List(Of BaseColumn)
            Dim columnsList As List(Of BaseColumn) = New List(Of BaseColumn)()

            For Each i As SelectItem In Me._Select


                Dim aliasInfo As IdentifierAliasInfo = New IdentifierAliasInfo()
                Dim col As BaseColumn = Nothing

                If i.Type = SelectItem.ItemType.Column Then
                    ' Virtual columns are replaced by their inner physical column, keeping the
                    ' virtual code name unless an alias renames it.
                    If i.Column.TableDefinition.TableType = BaseClasses.Data.TableDefinition.TableTypes.Virtual Then
                        col = CType(i.Column.InnerColumn.Clone(), BaseColumn)
                        col.CodeName = i.Column.CodeName
                    Else
                        col = CType(i.Column.Clone(), BaseColumn)
                    End If
                    If Not String.IsNullOrEmpty(i.GetAs) Then
                        col.Name = i.GetAs
                        col.CodeName = i.GetAs
                    End If
                    If (Not String.IsNullOrEmpty(i.TableAlias)) Then
                        aliasInfo.CurrentTableAlias = i.TableAlias
                        aliasInfo.CurrentColumnAlias = col.InternalName
                    End If

                    ' Guarantees every column has a code name, because the output alias and all
                    ' later matching use it.
                    If String.IsNullOrEmpty(col.CodeName) Then
                        col.CodeName = col.Name
                    End If
                    aliasInfo.ColumnOutputAlias = col.CodeName

                    workingCols.AddColumn(col, aliasInfo, SqlBuilderColumnOperation.OperationType.None)
                    selectCols.AddColumn(col, aliasInfo.Clone(), SqlBuilderColumnOperation.OperationType.None)
                    distinctCols.AddColumn(col, aliasInfo.Clone(), SqlBuilderColumnOperation.OperationType.None)
                    columnsList.Add(col)

                    'The select list item is a Column.
                    i.Column = col

                Else
                    If SelectItem.IsUnaryOperation(i.GetOperation) Then
                        'The operation is a unary operation.

                        If i.LeftItem.Type = SelectItem.ItemType.Column Then
                            If i.LeftItem.Column.TableDefinition.TableType = BaseClasses.Data.TableDefinition.TableTypes.Virtual Then
                                col = Me.CreateNewAggregateColumn(i.LeftItem.Column.InnerColumn)
                                col.CodeName = i.LeftItem.Column.CodeName
                            Else
                                col = Me.CreateNewAggregateColumn(i.LeftItem.Column)
                            End If
                            If Not String.IsNullOrEmpty(i.GetAs) Then
                                col.Name = i.GetAs
                                col.CodeName = i.GetAs
                            End If
                            If (Not String.IsNullOrEmpty(i.LeftItem.TableAlias)) Then
                                aliasInfo.CurrentTableAlias = i.LeftItem.TableAlias
                                aliasInfo.CurrentColumnAlias = col.InternalName
                            End If

                            If String.IsNullOrEmpty(col.CodeName) Then
                                col.CodeName = col.Name
                            End If
                            aliasInfo.ColumnOutputAlias = col.CodeName

                            selectCols.AddColumn(col, aliasInfo, SqlBuilderColumnOperation.OperationType.None)
                            workingCols.AddColumn(col, aliasInfo.Clone(), SelectItem.GetSqlBuilderOperationType(i.GetOperation))
                            distinctCols.AddColumn(col, aliasInfo.Clone(), SqlBuilderColumnOperation.OperationType.None)

                            'The operation is a unary operation, thus we allow only the first column
                            columnsList.Add(col)

                            'The select list items's left item is Column.
                            i.LeftItem.Column = col

                        Else

                            If (i.LeftItem.Type = SelectItem.ItemType.AllColumns AndAlso i.GetOperation = SelectItem.Operation.COUNT) Then
                                Dim sCol As StarColumn = New StarColumn(1, i.GetAs, i.GetAs, i.LeftItem.TableInstance.TableDefinition, i.GetAs)
                                sCol.ColumnValueType = TypeCode.Int32
                                aliasInfo.ColumnOutputAlias = i.GetAs
                                If (Not String.IsNullOrEmpty(i.LeftItem.TableAlias)) Then
                                    aliasInfo.CurrentTableAlias = i.LeftItem.TableAlias
                                End If

                                selectCols.AddColumn(sCol, aliasInfo, SqlBuilderColumnOperation.OperationType.None)
                                workingCols.AddColumn(sCol, aliasInfo.Clone(), SqlBuilderColumnOperation.OperationType.Count)

                                columnsList.Add(sCol)
                            End If
                        End If
                    Else
                        'The operation is a binary operation.  Do Nothing ie. ignore all columns untill there is a unary operation.
                    End If
                End If
            Next

            Return columnsList
        End Function

        ''' <summary>
        ''' Throws one combined message, prefixed with the data source name, when the select list is
        ''' empty or a selected table is neither a FROM table nor a joined table. For a virtual
        ''' table, the FROM tables are its VirtualFromClauseTable plus the tables its
        ''' inner-primary-key foreign keys point to. Otherwise the FROM table is the table itself.
        ''' </summary>
        Protected Sub Validate()
            Dim sb As StringBuilder = New StringBuilder()

            If (Me._Select Is Nothing OrElse Me._Select.Count = 0) Then
                sb.AppendLine("SELECT clause is not specified. ")
            End If

            'Validate each column in _Select is in the JOIN clause.
            Dim clauseTables As List(Of String) = BaseClasses.Data.DataSource.GetAllJoinedTables(Me._Joins, True)

            'get all the tables from SELECT clause.
            Dim selectedTables As List(Of String) = New List(Of String)()
            For Each s As SelectItem In Me._Select
                s.GetAllSelectedTables(selectedTables)
            Next

            'compare selectedTables to the contents of Me._TableInstance.
            Dim tableNames As List(Of String) = New List(Of String)()
            If (Me.TableInstance.TableDefinition.TableType = BaseClasses.Data.TableDefinition.TableTypes.Virtual) Then

                'Check to make sure that VirtualFromClauseTable is set to something.  This is a performance tweak that improves 100%.
                If (Me.TableInstance.TableDefinition.VirtualFromClauseTable IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.TableInstance.TableDefinition.VirtualFromClauseTable.TableCodeName)) Then
                    tableNames.Add(Me.TableInstance.TableDefinition.VirtualFromClauseTable.TableCodeName)
                End If

                For Each foreignKey As BaseClasses.Data.ForeignKey In Me.TableInstance.TableDefinition.ForeignKeys
                    If (foreignKey.IsReferenceToInnerTablePrimaryKey) Then
                        If (Not tableNames.Contains(foreignKey.PrimaryKeyTableDefinition.TableCodeName)) Then
                            tableNames.Add(foreignKey.PrimaryKeyTableDefinition.TableCodeName)
                        End If
                    End If
                Next
            Else
                tableNames.Add(Me.TableInstance.TableDefinition.TableCodeName)
            End If

            Dim isonTheFROM As Boolean = False
            ' Table names are compared without case against FROM and in lower case against the
            ' joined-table list, which GetAllJoinedTables already lowercases.
            For Each tableInSELECT As String In selectedTables
                isonTheFROM = False
                For Each tableInFROM As String In tableNames
                    If (String.Equals(tableInSELECT, tableInFROM, StringComparison.InvariantCultureIgnoreCase)) Then
                        isonTheFROM = True
                        Exit For
                    End If
                Next

                If (Not isonTheFROM) Then
                    'this table is not in FROM clause.
                    If (Not clauseTables.Contains(tableInSELECT.ToLower(System.Globalization.CultureInfo.InvariantCulture))) Then
                        sb.AppendLine("Missing JOIN clause for " & tableInSELECT & " table.")
                    End If
                End If
            Next

            If sb.Length > 0 Then
                sb.Insert(0, "DataSource " & Name & ": " & vbCrLf)
                Throw New Exception(sb.ToString())
            End If
        End Sub

#End Region

#End Region

#Region "Query Joins AddColumn and clause manageable"
        ''' <summary>
        ''' Returns a list of all table alias names and table code names that are joined by a collection of joins
        ''' Excludes the joint itself => only the merging tables ( left and right)
        ''' </summary>
        ''' <param name="jList"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetAllJoinedTables(ByVal jList As List(Of TableJoin), ByVal expandCustomQueries As Boolean, Optional ByVal includeOriginalTable As Boolean = False) As List(Of String)
            Dim tbList As List(Of String) = New List(Of String)()
            Dim counter As Integer = 0

            If (Not jList Is Nothing AndAlso jList.Count > 0) Then
                For Each tj As TableJoin In jList

                    ' Only the first join's left side is counted as the original table. The left
                    ' sides of later joins are assumed to be reached through earlier joins.
                    If (includeOriginalTable AndAlso counter = 0) Then
                        If tj.LeftColumn.TableDefinition.TableType = TableDefinition.TableTypes.Virtual Then
                            ' We need to make sure that there is only one virtual column in the constraints,
                            ' Otherwise, there will be ambigious column error in sql statement.
                            ' The first column in the contraint is added to the DS list so all tables are used
                            ' to resolve virtual column name.

                            If (expandCustomQueries) Then
                                For Each fKey As BaseClasses.Data.ForeignKey In tj.LeftColumn.TableDefinition.ForeignKeys
                                    If (fKey.IsReferenceToInnerTablePrimaryKey) Then
                                        If (Not tbList.Contains(fKey.PrimaryKeyTableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture))) Then
                                            tbList.Add(fKey.PrimaryKeyTableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture))
                                        End If
                                    End If
                                Next
                            End If
                        Else
                            Dim leftTableCodeName As String = tj.LeftColumn.TableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                            If (Not tj.LeftAlias Is Nothing AndAlso Not String.IsNullOrEmpty(tj.LeftAlias.CurrentTableAlias)) Then
                                leftTableCodeName = tj.LeftAlias.CurrentTableAlias.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                            End If

                            If Not tbList.Contains(leftTableCodeName) Then
                                tbList.Add(leftTableCodeName)
                            End If
                        End If

                    End If


                    If (tj.RightColumn.TableDefinition.TableType = TableDefinition.TableTypes.Virtual) Then
                        ' We need to make sure that there is only one virtual column in the constraints,
                        ' Otherwise, there will be ambigious column error in sql statement.
                        ' The first column in the contraint is added to the DS list so all tables are used
                        ' to resolve virtual column name.

                        If (expandCustomQueries) Then
                            For Each fKey As BaseClasses.Data.ForeignKey In tj.RightColumn.TableDefinition.ForeignKeys
                                If (fKey.IsReferenceToInnerTablePrimaryKey) Then
                                    If (Not tbList.Contains(fKey.PrimaryKeyTableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture))) Then
                                        tbList.Add(fKey.PrimaryKeyTableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture))
                                    End If
                                End If
                            Next
                        End If

                    Else
                        Dim rightTableCodeName As String = tj.RightColumn.TableDefinition.TableCodeName.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                        If (Not tj.RightAlias Is Nothing AndAlso Not String.IsNullOrEmpty(tj.RightAlias.CurrentTableAlias)) Then
                            rightTableCodeName = tj.RightAlias.CurrentTableAlias.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                        End If
                        If Not tbList.Contains(rightTableCodeName) Then
                            tbList.Add(rightTableCodeName)
                        End If
                    End If

                    counter += 1

                Next
            End If

            Return tbList
        End Function


#Region "BaseClasses - methods related to clause and CustomQueries"

        ''' <summary>
        ''' Adding a column to the Select Item if necessary
        ''' </summary>
        ''' <remarks></remarks>
        Protected Sub AddColumnsIfNecessary()
            If (Me.OrderBy Is Nothing OrElse Me.OrderBy.Items.Length <= 0) Then
                Exit Sub
            End If

            Dim OrderByCol As OrderByItem
            Dim select1 As SelectItem
            Dim itemFound As Boolean
            For Each OrderByCol In Me.OrderBy.Items
                itemFound = False

                For Each select1 In Me._Select
                    If select1.Type = SelectItem.ItemType.Column Then
                        ' An order column counts as selected when it equals a plain column, an
                        ' aggregate's operand, or, for a star column, a COUNT(*) whose alias
                        ' equals its code name.
                        If BaseColumn.Equals(OrderByCol.Column, select1.Column) Then
                            itemFound = True
                            Exit For
                        End If
                    ElseIf select1.Type = SelectItem.ItemType.Operation Then
                        If select1.LeftItem.Type = SelectItem.ItemType.Column Then
                            If BaseColumn.Equals(OrderByCol.Column, select1.LeftItem.Column) Then
                                itemFound = True
                                Exit For
                            End If
                        ElseIf (select1.LeftItem.Type = SelectItem.ItemType.AllColumns AndAlso OrderByCol.Column.ColumnType = BaseColumn.ColumnTypes.Star) Then
                            If OrderByCol.Column.CodeName = select1.LeftItem.GetAs Then
                                itemFound = True
                                Exit For
                            End If
                        End If 'End If select1.LeftItemType is of type Column
                    End If
                Next

                If Not itemFound Then
                    If OrderByCol.Column.TableDefinition.TableCodeName = TableInstance.TableDefinition.TableCodeName Then
                        Me.AddSelectItem(New SelectItem(OrderByCol.Column, TableInstance, OrderByCol.Column.SetDistinct, "", ""))
                    Else
                        ''remove OrderBy column from OrderBy
                        Dim tempList As New List(Of OrderByItem)
                        For Each item As OrderByItem In Me.OrderBy.Items
                            If (Not BaseColumn.Equals(item.Column, OrderByCol.Column)) Then
                                tempList.Add(item)
                            End If
                        Next

                        Me.OrderBy.RemoveAllColumns()
                        If tempList.Count > 0 Then
                            For Each item As OrderByItem In tempList
                                Me.OrderBy.Add(item.Column, item.OrderDirection)
                            Next
                        End If
                    End If

                End If
            Next
        End Sub


        ''' <summary>
        ''' Add the aggregate order by candidates to the order by
        ''' </summary>
        ''' <param name="columnList"></param>
        ''' <remarks></remarks>
        Protected Sub UpdateOrderBy(ByVal columnList As List(Of BaseColumn))
            If Not Me.OrderBy Is Nothing Then
                Me.OrderBy.IsCaseInSensitive = Me.IsCaseInSensitive
                Me.OrderBy.ExpandForeignKeyColums = Me.ExpandForeignKeyColumns
            End If


            If Me.OrderByCandidates Is Nothing OrElse Me.OrderByCandidates.Count = 0 Then
                Return
            End If

            Dim order As DictionaryEntry
            For Each order In Me.OrderByCandidates
                For Each col As BaseColumn In columnList
                    If String.Equals(col.CodeName, order.Key.ToString(), StringComparison.InvariantCultureIgnoreCase) _
                           OrElse String.Equals(col.Name, order.Key.ToString(), StringComparison.InvariantCultureIgnoreCase) _
                        OrElse String.Equals(col.UniqueName, order.Key.ToString(), StringComparison.InvariantCultureIgnoreCase) _
                        OrElse String.Equals(col.InternalName, order.Key.ToString(), StringComparison.InvariantCultureIgnoreCase) Then
                        If Me.OrderBy.GetColumn(col) Is Nothing Then
                            Me.OrderBy.Add(col, CType(order.Value, OrderByItem.OrderDir))
                        End If
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Adds a group-by entry for each plain selected column, using the inner column for virtual
        ''' tables and the alias when one is given. The GroupBy object persists across loads.
        ''' Finding a virtual column already present clears it and rebuilds it from the start, so
        ''' repeated loads do not accumulate entries for virtual columns.
        ''' </summary>
        Protected Sub CreateGroupBy()
            If (Not Me._Select Is Nothing AndAlso Me._Select.Count <> 0) Then
                For Each i As SelectItem In Me._Select
                    If i.Type = SelectItem.ItemType.Column Then
                        If i.Column.TableDefinition.TableType = TableDefinition.TableTypes.Virtual Then
                            If Not Me.GroupBy.GetColumn(i.Column) Is Nothing Then
                                Me.GroupBy.RemoveAllColumns()
                                CreateGroupBy()
                                Return
                            Else
                                Dim col11 As BaseColumn = CType(i.Column.InnerColumn.Clone(), BaseColumn)
                                col11.CodeName = i.Column.CodeName
                                If (Not String.IsNullOrEmpty(i.GetAs)) Then
                                    col11.Name = i.GetAs
                                    col11.CodeName = i.GetAs
                                End If
                                If Me.GroupBy.GetColumn(col11) Is Nothing Then
                                    Me.GroupBy.Add(col11)
                                End If
                            End If
                        Else
                            Dim col As BaseColumn = CType(i.Column.Clone(), BaseColumn)
                            If (Not String.IsNullOrEmpty(i.GetAs)) Then
                                col.Name = i.GetAs
                                col.CodeName = i.GetAs
                            End If
                            If Me.GroupBy.GetColumn(col) Is Nothing Then
                                Me.GroupBy.Add(col)
                            End If
                        End If

                    End If
                Next
            End If
        End Sub


#End Region


#Region "Comparing Objects"

        ''' <summary>
        ''' Compare two objects and return whether they are equal
        ''' </summary>
        ''' <param name="obj1">The first object to compare</param>
        ''' <param name="obj2">The second object to compare</param>
        ''' <returns>True if obj1 equals obj2, false otherwise</returns>
        ''' <remarks></remarks>
        Protected Function CompareObjects(ByVal obj1 As Object, ByVal obj2 As Object) As Boolean
            Dim number1 As Decimal
            Dim converted As Boolean = False


            Try
                'Try to convert it to a decimal value => may cause an exceotion
                number1 = System.Convert.ToDecimal(obj1)
                converted = True

                'If both converted successfully, then compare them
                If number1 = System.Convert.ToDecimal(obj2) Then
                    Return True
                End If

                Return False
            Catch ex As Exception
                'If the first one converted, the second one could not be converted, so they differ
                If converted Then
                    Return False
                End If

                'If at least one is not converted, then need to convert both to string
            End Try


            'If one of them cannot be converted to decimal, convert both to string then
            If (Not converted) Then

                'case sensitive or insensitive
                Dim ucs As StringComparison
                If (_IsCaseInSensitive) Then
                    ucs = StringComparison.InvariantCultureIgnoreCase
                Else
                    ucs = StringComparison.InvariantCulture
                End If
                Return String.Equals(obj1.ToString, obj2.ToString, ucs)
            Else
                Return False
            End If
        End Function

#End Region

#Region "General Selectitem Helper methods"
        ''' <summary>
        ''' Return the column type of a SelectItem
        ''' </summary>
        ''' <param name="sItem">The item to return its column type</param>
        ''' <returns>The type of column</returns>
        ''' <remarks></remarks>
        Protected Function GetColumnType(ByVal sItem As SelectItem) As BaseColumn.ColumnTypes
            If (sItem.Type = SelectItem.ItemType.Column) Then
                Return sItem.Column.ColumnType
            Else
                Return Me.GetColumnType(sItem.LeftItem)
            End If
        End Function

        ''' <summary>
        ''' Return the string representing the sItem
        ''' </summary>
        ''' <param name="sItem">The item to return its string</param>
        ''' <returns>The string representing the sItem</returns>
        ''' <remarks></remarks>
        Protected Function GetColumnString(ByVal sItem As SelectItem) As String
            Dim result As String
            If (sItem.Type = SelectItem.ItemType.Column) Then
                Return sItem.Column.TableDefinition.TableAliasName & "." & sItem.Column.CodeName
            Else
                result = ""
                Select Case sItem.GetOperation
                    Case SelectItem.Operation.AVG, SelectItem.Operation.COUNT, SelectItem.Operation.MIN, SelectItem.Operation.MAX, SelectItem.Operation.SUM
                        result = SelectItem.OperationDefinition.GetOperationString(sItem.GetOperation) & "(" & Me.GetColumnString(sItem.LeftItem) & ")"
                    Case Else
                        result = Me.GetColumnString(sItem.LeftItem) & " " & SelectItem.OperationDefinition.GetOperationString(sItem.GetOperation) & " " & Me.GetColumnString(sItem.RightItem)
                End Select
                Return result
            End If
        End Function

        ''' <summary>
        ''' Return the TableDefinition of a SelectItem
        ''' </summary>
        ''' <param name="sItem">The item to return its TableDefinition</param>
        ''' <returns>The TableDefinition of sItem</returns>
        ''' <remarks></remarks>
        Protected Function GetTableDefinition(ByVal sItem As SelectItem) As TableDefinition
            If (sItem.Type = SelectItem.ItemType.Column) Then
                Return sItem.Column.TableDefinition
            Else
                Return Me.GetTableDefinition(sItem.LeftItem)
            End If
        End Function

        ''' <summary>
        ''' Return whether only aggregate functions are in the Select list
        ''' </summary>
        ''' <returns>Return true if only Sum, Count, ... are in the Select list. Otherwise, false</returns>
        ''' <remarks></remarks>
        Protected Function IsOnlyAggregtates() As Boolean
            For Each s1 As SelectItem In Me._Select
                If (s1.Type = SelectItem.ItemType.Column) Then
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' Computes the start of the year for the given date.
        ''' </summary>
        ''' <param name="valDate">Takes any date.</param>
        ''' <returns>Returns first day for the year (01/01/YYYY 12:00:00 AM)</returns>
        ''' <remarks></remarks>
        Private Shared Function StartOfYear(ByVal valDate As Object) As DateTime
            Dim temp As DateTime = DateTime.Today

            If (Not DateTime.TryParse(valDate.ToString(), temp)) Then
                temp = DateTime.Today
            End If


            Return New DateTime(temp.Year, 1, 1)
        End Function
        ''' <summary>
        ''' Computes the start of the quarter for the given date.
        ''' </summary>
        ''' <param name="valDate">Takes any date.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function StartOfQuarter(ByVal valDate As Object) As DateTime
            Dim temp As DateTime = DateTime.Today
            If (Not DateTime.TryParse(valDate.ToString(), temp)) Then
                temp = DateTime.Today
            End If

            Dim iQuarter As Integer = (temp.Month - 1) \ 3 + 1
            Return New DateTime(temp.Year, 3 * iQuarter - 2, 1)
        End Function

        ''' <summary>
        ''' Computes the start of the month for the given date.
        ''' </summary>
        ''' <param name="valDate">Takes any date.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function StartOfMonth(ByVal valDate As Object) As DateTime
            Dim temp As DateTime = DateTime.Today
            If (Not DateTime.TryParse(valDate.ToString(), temp)) Then
                temp = DateTime.Today
            End If

            Return New DateTime(temp.Year, temp.Month, 1)
        End Function

        ''' <summary>
        ''' Computes the start of the week for the given date.
        ''' The weeks starts on Sunday 12:00AM.
        ''' </summary>
        ''' <param name="valDate">Takes any date.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function StartOfWeek(ByVal valDate As Object) As DateTime
            Dim temp As DateTime = DateTime.Today
            If (Not DateTime.TryParse(valDate.ToString(), temp)) Then
                temp = DateTime.Today
            End If

            temp = temp.AddDays(-Convert.ToDouble(CInt(temp.DayOfWeek)))

            Return New DateTime(temp.Year, temp.Month, temp.Day, 0, 0, 0)
        End Function

#End Region

#Region "Get SQL elements for the GML"
        ''' <summary>
        ''' Return the SQL text representing the definition of the datasource
        ''' It is mainly used for the debuxx or inspection
        ''' </summary>
        ''' <returns>A string representing the SQL definition</returns>
        ''' <remarks></remarks>
        Protected Function GetSQLCommandText() As String
            Dim sqlCT As String = ""
            sqlCT &= Me.GetSelectText() & vbCrLf
            sqlCT &= Me.GetFromText() & vbCrLf
            sqlCT &= Me.GetJoinText() & vbCrLf
            sqlCT &= Me.GetGroupByText() & vbCrLf
            sqlCT &= Me.GetOrderByText()
            Return sqlCT
        End Function

        ''' <summary>
        ''' Return the string of the SELECT section 
        ''' </summary>
        ''' <returns>A string representing the SELECT clause</returns>
        ''' <remarks></remarks>
        Protected Function GetSelectText() As String
            Dim SELECTStr As String = ""
            If (Me._Select Is Nothing OrElse Me._Select.Count = 0) Then
                Return ""
            End If

            ' Joins the rendered items with " , " in select-list order.
            SELECTStr = "SELECT " & Me.GetColumnString(Me._Select.Item(0))
            If (Me._Select.Count > 1) Then
                For i As Integer = 1 To Me._Select.Count - 1
                    SELECTStr &= " , " & Me.GetColumnString(Me._Select.Item(i))
                Next
            End If
            Return SELECTStr
        End Function


        ''' <summary>
        ''' Return the string of the FROM section
        ''' </summary>
        ''' <returns>A string representing the FROM cluase</returns>
        ''' <remarks></remarks>
        Protected Function GetFromText() As String
            Dim FROMStr As String = ""

            ' Uses the current table's code name, which ProcessCustomQuery may have changed during
            ' the last load.
            FROMStr &= "FROM " & Me.TableInstance.TableDefinition.TableCodeName & vbCrLf
            Return FROMStr
        End Function


        ''' <summary>
        ''' Return the string of the JOIN section
        ''' </summary>
        ''' <returns>A string representing the list of JOIN in the DS</returns>
        ''' <remarks></remarks>
        Protected Function GetJoinText() As String
            ' Writes one join line per join: the join keyword, the right table with its alias, and
            ' an ON equality between the left and right code names. An alias, when present,
            ' replaces the table name in the ON part.
            Dim JOINStr As String = ""
            Dim RightTableName, LeftTableName, RightTableNameWithAlias As String

            If (Me._Joins.Count > 0) Then
                RightTableName = Me._Joins.Item(0).RightColumn.TableDefinition.TableCodeName
                LeftTableName = Me._Joins.Item(0).LeftColumn.TableDefinition.TableCodeName

                RightTableNameWithAlias = Me._Joins.Item(0).RightColumn.TableDefinition.TableCodeName
                If (Not (Me._Joins.Item(0).RightAlias Is Nothing OrElse String.IsNullOrEmpty(Me._Joins.Item(0).RightAlias.CurrentTableAlias))) Then
                    RightTableNameWithAlias = RightTableNameWithAlias & " " & Me._Joins.Item(0).RightAlias.CurrentTableAlias
                    RightTableName = Me._Joins.Item(0).RightAlias.CurrentTableAlias
                End If
                If (Not (Me._Joins.Item(0).LeftAlias Is Nothing OrElse String.IsNullOrEmpty(Me._Joins.Item(0).LeftAlias.CurrentTableAlias))) Then
                    LeftTableName = Me._Joins.Item(0).LeftAlias.CurrentTableAlias
                End If

                JOINStr &= BaseFilter.joinStrConversion(Me._Joins.Item(0).JoinType) & " " & RightTableNameWithAlias & " ON " & LeftTableName & "." & Me._Joins.Item(0).LeftColumn.CodeName & " = " & RightTableName & "." & Me._Joins.Item(0).RightColumn.CodeName & vbCrLf
            End If

            If (Me._Joins.Count > 1) Then
                For i As Integer = 1 To Me._Joins.Count - 1
                    RightTableName = Me._Joins.Item(i).RightColumn.TableDefinition.TableCodeName
                    LeftTableName = Me._Joins.Item(i).LeftColumn.TableDefinition.TableCodeName
                    RightTableNameWithAlias = Me._Joins.Item(i).RightColumn.TableDefinition.TableCodeName
                    If (Not (Me._Joins.Item(i).RightAlias Is Nothing OrElse String.IsNullOrEmpty(Me._Joins.Item(i).RightAlias.CurrentTableAlias))) Then
                        RightTableNameWithAlias = RightTableNameWithAlias & " " & Me._Joins.Item(i).RightAlias.CurrentTableAlias
                        RightTableName = Me._Joins.Item(i).RightAlias.CurrentTableAlias
                    End If
                    If (Not (Me._Joins.Item(i).LeftAlias Is Nothing OrElse String.IsNullOrEmpty(Me._Joins.Item(i).LeftAlias.CurrentTableAlias))) Then
                        LeftTableName = Me._Joins.Item(i).LeftAlias.CurrentTableAlias
                    End If
                    JOINStr &= BaseFilter.joinStrConversion(Me._Joins.Item(i).JoinType) & " " & RightTableNameWithAlias & " ON " & LeftTableName & "." & Me._Joins.Item(i).LeftColumn.CodeName & " = " & RightTableName & "." & Me._Joins.Item(i).RightColumn.CodeName & vbCrLf
                Next
            End If
            Return JOINStr
        End Function

        ''' <summary>
        ''' Return the string of the GROUP BY section
        ''' </summary>
        ''' <returns>A string representing the GROUP BY cluase of the SQL text</returns>
        ''' <remarks></remarks>
        Protected Function GetGroupByText() As String
            Dim GROUPBYStr As String = ""

            ' Lists the group-by columns as TableCodeName.CodeName, separated by commas.
            If (Me.GroupBy.Items.Length > 0) Then
                GROUPBYStr &= "GROUP BY " & Me.GroupBy.Items(0).Column.TableDefinition.TableCodeName & "." & Me.GroupBy.Items(0).Column.CodeName
            End If

            If (Me.GroupBy.Items.Length > 1) Then
                For i As Integer = 1 To Me.GroupBy.Items.Length - 1
                    GROUPBYStr &= " , " & Me.GroupBy.Items(i).Column.TableDefinition.TableCodeName & "." & Me.GroupBy.Items(i).Column.CodeName
                Next
            End If
            Return GROUPBYStr
        End Function

        ''' <summary>
        ''' Return the string representing the ORDER BY section
        ''' </summary>
        ''' <returns>A string containing the ORDER BY text of SQL</returns>
        ''' <remarks></remarks>
        Protected Function GetOrderByText() As String
            Dim ORDERBYStr As String = ""

            ' Lists the order columns with ASC or DESC after each. The text starts with a line
            ' break so it sits on its own line.
            If (Me.OrderBy.Items.Length > 0) Then
                ORDERBYStr &= vbCrLf & "ORDER BY " & Me.OrderBy.Items(0).Column.TableDefinition.TableCodeName & "." & Me.OrderBy.Items(0).Column.CodeName
                Select Case Me.OrderBy.Items(0).OrderDirection
                    Case OrderByItem.OrderDir.Asc
                        ORDERBYStr &= " ASC"
                    Case OrderByItem.OrderDir.Desc
                        ORDERBYStr &= " DESC"
                End Select
            End If

            If (Me.OrderBy.Items.Length > 1) Then
                For i As Integer = 1 To Me.OrderBy.Items.Length - 1
                    ORDERBYStr &= " , " & Me.OrderBy.Items(i).Column.TableDefinition.TableCodeName & "." & Me.OrderBy.Items(i).Column.CodeName
                    Select Case Me.OrderBy.Items(i).OrderDirection
                        Case OrderByItem.OrderDir.Asc
                            ORDERBYStr &= " ASC"
                        Case OrderByItem.OrderDir.Desc
                            ORDERBYStr &= " DESC"
                    End Select
                Next
            End If
            Return ORDERBYStr
        End Function

        ''' <summary>
        ''' Return the SQL text of the WHERE when invoke the debug information output
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function GetWhereText() As String
            Dim WHEREStr As String = ""

            If (Me.WhereClause Is Nothing) Then
                Return ""
            End If

            Return WHEREStr
        End Function

#End Region

#Region "dataSource as writable record"

#Region "Cluster Data Format Process"
        ''' <summary>
        ''' Date handed from FormatDate to ProcessDateFormat, because a MatchEvaluator receives only
        ''' the match and no other arguments.
        ''' </summary>
        Private _DateToEvaluatedByProcessDateFormat As DateTime

        Private _OldValueForRename As String
        Private _NewValueForRename As String = ""

        ''' <summary>
        ''' Replaces a week or quarter placeholder with the number for the date being formatted
        ''' </summary>
        ''' <param name="match"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function ProcessDateFormat(ByVal match As System.Text.RegularExpressions.Match) As String
            If match.Value.ToLower() = "w" Then
                Dim result As Long = BaseClasses.Utils.StringUtils.ParseInteger(Week(_DateToEvaluatedByProcessDateFormat))
                Return (result.ToString)
            End If

            If match.Value.ToLower() = "q" Then
                Dim result As Long = BaseClasses.Utils.StringUtils.ParseInteger(Quarter(_DateToEvaluatedByProcessDateFormat))
                Return (result.ToString)
            End If

            ' any other match is returned unchanged.
            Return match.Value
        End Function


        ''' <summary>
        ''' Reformating the the cluster And Pagination elements depending on a dateTime Pattern
        ''' </summary>
        ''' <param name="yearFormat">year date format</param>
        ''' <param name="quarterFormat">date quarter format</param>
        ''' <param name="monthFormat">month date format</param>
        ''' <param name="weekFormat">week date format</param>
        ''' <param name="dayFormat">day date format</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function FormatByPagination(ByVal yearFormat As String, ByVal quarterFormat As String, ByVal monthFormat As String, ByVal weekFormat As String, ByVal dayFormat As String) As String
            Dim interval As String = _clusterInterval
            Dim date1 As DateTime = DateTime.Now

            'needs to be sure to keep index ..
            If (Me._ClusterDate.Length > _EvaluatingDataSourceIndex) Then
                date1 = Me._ClusterDate(_EvaluatingDataSourceIndex)
            End If

            Select Case interval
                Case "Year"
                    Return FormatDate(date1, yearFormat)

                Case "Quarter"
                    Return FormatDate(date1, quarterFormat)

                Case "Month"
                    Return FormatDate(date1, monthFormat)

                Case "Week"
                    Return FormatDate(date1, weekFormat)

                Case "Day"
                    Return FormatDate(date1, dayFormat)

                Case Else
                    Return date1.ToShortDateString()
            End Select
        End Function

        ''' <summary>
        ''' Applies the week and quarter substitutions first, then passes the result to
        ''' DateTime.ToString as a custom format. For example, "\QQ yyyy" for 4/1/2008 becomes "\Q2
        ''' yyyy" and then "Q2 2008".
        ''' </summary>
        Private Function FormatDate(ByVal date1 As Date, ByVal format As String) As String
            Dim result As String
            ' Matches one word character, optionally preceded by a backslash, so escaped letters
            ' reach ProcessDateFormat as a pair and are left alone.
            Dim pattern As String = "\\?\w"
            Me._DateToEvaluatedByProcessDateFormat = date1
            result = date1.ToString(Regex.Replace(format, pattern, New MatchEvaluator(AddressOf ProcessDateFormat)))
            Return result
        End Function

        ''' <summary>
        ''' Find out from a value a Date Quarter
        ''' </summary>
        ''' <param name="valDate">the value as an example 5/12/2006 for the May quarter</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function Quarter(ByVal valDate As Object) As Decimal
            ' Maps the month of valDate to quarters 1 to 4, for example 5/12/2006 to 2. Month
            ' falls back to the current month when valDate cannot be parsed, and an exception
            ' gives 0.
            Try
                Dim monthNumber As Decimal = Month(valDate)
                If monthNumber = 1 OrElse monthNumber = 2 OrElse monthNumber = 3 Then
                    Return 1
                ElseIf monthNumber = 4 OrElse monthNumber = 5 OrElse monthNumber = 6 Then
                    Return 2
                ElseIf monthNumber = 7 OrElse monthNumber = 8 OrElse monthNumber = 9 Then
                    Return 3
                ElseIf monthNumber = 10 OrElse monthNumber = 11 OrElse monthNumber = 12 Then
                    Return 4
                End If
            Catch ex As Exception
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Find out the week of the year of a date value
        ''' </summary>
        ''' <returns>The week of the year (weeks start on Sunday)</returns>
        ''' <remarks></remarks>
        Private Shared Function Week(ByVal valDate As Object) As Decimal
            ' Week of the year with weeks starting on Sunday and week 1 being the week that
            ' contains January 1, so January 1 is always in week 1. Unparsable input gives the
            ' current week, and an exception gives 0.
            Dim temp As DateTime = DateTime.Today
            Try
                If (Not DateTime.TryParse(valDate.ToString(), temp)) Then
                    Return Week(DateTime.Today)
                End If

                Return DatePart(DateInterval.WeekOfYear, temp, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            Catch ex As Exception
                Return 0
            End Try
        End Function
        Private Shared Function Year(ByVal valDate As Object) As Decimal
            Dim temp As DateTime = DateTime.Today
            Try
                If (Not DateTime.TryParse(valDate.ToString(), temp)) Then
                    Return DateTime.Now.Year
                End If
                Return temp.Year
            Catch ex As Exception
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Month of valDate parsed from its string form, or the current month when it cannot be
        ''' parsed. Quarter calls this method rather than the Visual Basic Month function.
        ''' </summary>
        Private Shared Function Month(ByVal valDate As Object) As Decimal
            Dim temp As DateTime = DateTime.Today
            Try
                If (Not DateTime.TryParse(valDate.ToString(), temp)) Then
                    Return DateTime.Now.Month
                End If
                Return temp.Month
            Catch ex As Exception
                Return 0
            End Try
        End Function

#End Region


#End Region

#End Region

    End Class

End Namespace
