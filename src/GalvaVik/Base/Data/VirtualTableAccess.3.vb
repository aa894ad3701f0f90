' Serves paged record reads, row counts, single-column value lists, aggregate statistics and
' comma-separated exports for a table definition whose FROM clause is a virtual table with an
' alias, building SQL Server text at run time. Each public override ANDs the default filter with
' the caller's filter and renders filter, sort and selection SQL into one shared TableJoinList. It
' then turns the collected tables into join SQL and hands the strings to a private worker. The
' paging workers borrow a connection from the ambient SqlTransaction and fill session temporary
' tables numbered by an identity column. Finally blocks drop those tables and release the
' transaction.
Imports System.Globalization
Imports System.Text
Imports GalvaVik.Base.Utils
Imports GalvaVik.Base.Resources
Imports GalvaVik.Base.Data.SqlProvider

Namespace GalvaVik.Base.Data

''' <summary>
''' Serializable, so the protected temporary-table name fields below are carried along when an
''' instance is serialized.
''' </summary>
<Serializable()> _
Public Class VirtualTableAccess
    Inherits TableAccess

    ''' <summary>
    ''' Names starting with # are SQL Server local temporary tables, visible only to the session
    ''' that creates them. GetList, DrillDown and GetStats create this one with SELECT ... INTO and
    ''' drop it in their Finally blocks, so the fixed name is free again for the next call on that
    ''' connection.
    ''' </summary>
    Protected TEMPORARY_TABLE_NAME As String = "#galvavik_temp_tab_123456789"
    Protected SECONDARY_TEMPORARY_TABLE_NAME As String = "#galvavik_temp_tab_secondary_123456789"
    Protected SECONDARY_TEMPORARY_TABLE_COLUMN_NAME As String = "galvavik_temp_tab_secondary_column_123456789"
    ''' <summary>
    ''' Built by a field initializer from the two fields above. VB runs instance initializers in
    ''' declaration order, so moving this line above them would build the query from empty names.
    ''' Running it creates a one-row, one-column table, and because it has exactly one row, a CROSS
    ''' JOIN against it neither adds nor removes rows.
    ''' </summary>
    Protected SECONDARY_TEMPORARY_TABLE_QUERY As String = "Select 1 " + SECONDARY_TEMPORARY_TABLE_COLUMN_NAME + " into " + SECONDARY_TEMPORARY_TABLE_NAME

    ' Returns the default filter.  We don't use the DefaultFilter field directly because derived classes may override
    ' this method to return a different filter than what is stored in the DefaultFilter field.
    Public Overridable Function GetDefaultFilter() As BaseFilter
        Return DefaultFilter
    End Function
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Every query method reads TableDefinition (columns, virtual FROM table and alias), so an
    ''' instance made with the parameterless constructor needs it assigned before any call.
    ''' </summary>
    Public Sub New(ByVal table As TableDefinition)
        Me.TableDefinition = table
    End Sub

    'Implementation of inherited abstract(MustOverride) methods.

    'This method is the main table function.
    Public Overrides Function GetRecordList(ByVal filter As BaseFilter, ByVal orderBy As SqlBuilderSortOrder, ByVal pageIndex As Integer, ByVal pageSize As Integer, Optional ByRef totalRows As Integer = 0) As ArrayList
        ' Validates the paging arguments, renders the combined filter and sort to SQL and
        ' delegates to GetList. A pageSize of 0 passes these checks and is then subject to
        ' GetList's MIN_BATCH_SIZE rule.
        Dim temp As ArrayList
        Try
            ' The enter trace is paired with an exit trace in Finally, so the exit is logged on
            ' every path, including thrown argument errors.
            If TraceUtils.IsTraceEnabled() Then TraceUtils.Trace_DataAccess(True, "VirtualTableAccess.GetList")

            If pageIndex < 0 Then
                Throw New ArgumentOutOfRangeException("pageIndex", pageIndex, RU.GetErrMsg(RU.ErrRes.MustBeNonNegative))
            End If
            If pageSize < 0 Then
                Throw New ArgumentOutOfRangeException("pageSize", pageSize, RU.GetErrMsg(RU.ErrRes.MustBeNonNegative))
            End If
            If pageSize > TableAccess.MAX_BATCH_SIZE Then
                Throw New ArgumentOutOfRangeException("pageSize", pageSize, "pageSize > TableAccess.MAX_BATCH_SIZE")
            End If

            Dim search, sort, joinSql As String
            search = ""
            sort = ""
            joinSql = ""

            Dim tableJoins As TableJoinList
            tableJoins = New TableJoinList()

            ' Build the condition SQL statement from the supplied filter object
            Dim conditions As CompoundFilter
            ' ANDing means a caller filter can only narrow what GetDefaultFilter returns. Either
            ' one may be Nothing and is then simply not added.
            conditions = New CompoundFilter(CompoundFilter.CompoundingOperators.And_Operator)
            If (Not GetDefaultFilter() Is Nothing) Then
                conditions.AddFilter(GetDefaultFilter())
            End If
            If Not filter Is Nothing Then
                conditions.AddFilter(filter)
            End If
            ' Rendering registers in tableJoins every extra table the conditions reference. The
            ' same list goes to the sort below, so tables needed by either end up in one join
            ' clause.
            search = conditions.ToSql(tableJoins).Expression

            ' Setup default sort ordering if needed
            If IsNothing(orderBy) Then
                ' The table definition's default sort is cloned, so rendering and later use work
                ' on a separate object rather than the shared DefaultSort instance.
                orderBy = CType(Me.TableDefinition.DefaultSort.Clone(), SqlBuilderSortOrder)
            End If
            If Not orderBy Is Nothing Then
                sort = orderBy.ToSql(tableJoins)
            End If

            ' Generate the Join SQL based on the tables added by the filters
            joinSql = BaseSqlBuilder.ToJoinSql(tableJoins)

            ' The join SQL is generated only after both filter and sort have been rendered,
            ' because each can add tables to tableJoins. The three strings are trimmed before
            ' GetList assembles them.
            temp = Me.GetList(joinSql.Trim(), search.Trim(), sort.Trim(), pageIndex, pageSize, totalRows)
            Return temp
        Finally
            If TraceUtils.IsTraceEnabled() Then TraceUtils.Trace_DataAccess(False, "VirtualTableAccess.GetList")
        End Try
    End Function

    ' Returns the number of records satisfied by the given filter
    Public Overrides Function GetRecordCount(ByVal filter As BaseFilter, ByVal orderBy As SqlBuilderSortOrder) As Long
        ' Builds the same filter and join SQL as GetRecordList but applies no default sort and no
        ' paging. The count covers every row matching the combined filter.
        Dim totalRecords As Long
        Try
            If TraceUtils.IsTraceEnabled() Then TraceUtils.Trace_DataAccess(True, "VirtualTableAccess.GetCount")

            Dim search, sort, joinSql As String
            search = ""
            sort = ""
            joinSql = ""

            Dim tableJoins As TableJoinList
            tableJoins = New TableJoinList()

            ' Build the condition SQL statement from the supplied filter object
            Dim conditions As CompoundFilter
            conditions = New CompoundFilter(CompoundFilter.CompoundingOperators.And_Operator)
            If (Not GetDefaultFilter() Is Nothing) Then
                conditions.AddFilter(GetDefaultFilter())
            End If
            If Not filter Is Nothing Then
                conditions.AddFilter(filter)
            End If
            search = conditions.ToSql(tableJoins).Expression

            ' Setup default sort ordering if needed
            If Not orderBy Is Nothing Then
                ' Rendering the sort still adds any tables it references to tableJoins, so the
                ' count query joins the same tables a matching list query would.
                sort = orderBy.ToSql(tableJoins)
            End If

            ' Generate the Join SQL based on the tables added by the filters
            joinSql = BaseSqlBuilder.ToJoinSql(tableJoins)

            totalRecords = Me.GetCount(joinSql.Trim(), search.Trim(), sort.Trim())
            Return totalRecords

        Finally
            If TraceUtils.IsTraceEnabled() Then TraceUtils.Trace_DataAccess(False, "VirtualTableAccess.GetCount")
        End Try
    End Function

    'This method returns the list ColumnValues of the given column based on the given filter / sorted on the given column / paginated.
    Public Overrides Function GetColumnValues(ByVal selectCol As SqlBuilderColumnSelection, ByVal filter As BaseFilter, ByVal orderBy As SqlBuilderSortOrder, ByVal pageIndex As Integer, ByVal pageSize As Integer, Optional ByRef totalItems As Integer = 0) As String()
        Dim temp As String()

        Dim conditions As CompoundFilter
        Try
            If TraceUtils.IsTraceEnabled() Then TraceUtils.Trace_DataAccess(True, "VirtualTableAccess.DrillDown")

            ' Exactly one selected item is accepted, because DrillDown parses and formats every
            ' returned value with that single column.
            If IsNothing(selectCol) Then Throw New ArgumentNullException("selectCol")
            If selectCol.Items.Length <> 1 Then Throw New ArgumentException("selectCol.Items.Length <> 1", "selectCol")
            Dim drillDown As BaseColumn = selectCol.Items(0).Column
            Dim expandedFk As ForeignKey = Nothing
            ' The expandable foreign key is looked up when either the selection or the sort asks
            ' for expanded values. When neither asks, expandedFk stays Nothing.
            If selectCol.ExpandForeignKeyColums OrElse (Not IsNothing(orderBy) AndAlso orderBy.ExpandForeignKeyColums) Then
                expandedFk = drillDown.TableDefinition.GetExpandableNonCompositeForeignKey(drillDown)
            End If
            ' Expanded values are formatted as a single value, so selecting through a foreign key
            ' whose parent shows more than one display column is rejected.
            If Not expandedFk Is Nothing AndAlso _
            selectCol.ExpandForeignKeyColums AndAlso _
            expandedFk.PrimaryKeyDisplayColumns.Length <> 1 Then
                Throw New ArgumentException( _
                    "Can't return expanded values for a column with multiple 'display as' columns.", _
                    "selectCol")
            End If
            ' With DISTINCT, the sort must be a single item on the selected column itself.
            If Not IsNothing(orderBy) AndAlso selectCol.IsDistinct Then
                If orderBy.Items.Length <> 1 Then Throw New ArgumentException("orderBy.Items.Length <> 1", "orderBy")
                If Not BaseColumn.Equals(orderBy.Items(0).Column, drillDown) Then
                    Throw New ArgumentException( _
                        "Must sort by the same column that is being SELECTed.", _
                        "orderBy")
                End If
                ' The sort is dropped when no expandable key exists, or when selection and sort
                ' agree on expansion. It survives only when the two differ on whether to expand,
                ' and then DrillDown receives it as ORDER BY text.
                If IsNothing(expandedFk) OrElse selectCol.ExpandForeignKeyColums = orderBy.ExpandForeignKeyColums Then
                    orderBy = Nothing
                End If
            End If

            ' Same paging limits as GetRecordList: both values must be non-negative, and the page
            ' size must not exceed TableAccess.MAX_BATCH_SIZE.
            If pageIndex < 0 Then
                Throw New ArgumentOutOfRangeException("pageIndex", pageIndex, RU.GetErrMsg(RU.ErrRes.MustBeNonNegative))
            End If
            If pageSize < 0 Then
                Throw New ArgumentOutOfRangeException("pageSize", pageSize, RU.GetErrMsg(RU.ErrRes.MustBeNonNegative))
            End If
            If pageSize > TableAccess.MAX_BATCH_SIZE Then
                Throw New ArgumentOutOfRangeException("pageSize", pageSize, "pageSize > TableAccess.MAX_BATCH_SIZE")
            End If

            Dim search, sort, selectString, joinSql As String
            selectString = ""
            search = ""
            sort = ""
            joinSql = ""

            Dim tableJoins As TableJoinList
            tableJoins = New TableJoinList()

            ' Build the condition SQL statement from the supplied filter object
            conditions = New CompoundFilter(CompoundFilter.CompoundingOperators.And_Operator)
            If (Not GetDefaultFilter() Is Nothing) Then
                conditions.AddFilter(GetDefaultFilter())
            End If
            If Not filter Is Nothing Then
                conditions.AddFilter(filter)
            End If
            search = conditions.ToSql(tableJoins).Expression

            If Not orderBy Is Nothing Then
                sort = orderBy.ToSql(tableJoins)
            End If

            ' The rendered selection may begin with "DISTINCT ", which DrillDown strips and turns
            ' into its isDistinct flag.
            If Not selectCol Is Nothing Then
                selectString = selectCol.ToSql(tableJoins)
            End If

            ' Generate the Join SQL based on the tables added by the filters
            joinSql = BaseSqlBuilder.ToJoinSql(tableJoins)

            ' DrillDown gets both the column object, used to parse and format each value, and its
            ' rendered SQL expression. The strings are passed untrimmed, and DrillDown itself
            ' tests search with Trim.
            temp = Me.DrillDown(drillDown, selectString, joinSql, search, sort, pageIndex, pageSize, totalItems)
            Return temp

        Finally
            If TraceUtils.IsTraceEnabled() Then TraceUtils.Trace_DataAccess(False, "VirtualTableAccess.DrillDown")
        End Try
    End Function

    'Gets the results of the required aggregate functions on the records that satisfy the given filter.
    Public Overrides Function GetStatistics(ByVal selectCol As SqlBuilderColumnSelection, ByVal filter As BaseFilter, ByVal orderBy As SqlBuilderSortOrder, _
                                            ByVal pageNumber As Integer, ByVal batchSize As Integer) As String
        ' pageNumber and batchSize pick a window of rows, and the aggregate in selectCol is
        ' computed over that window only, not over every matching row.
        Dim temp As String
        Try
            If TraceUtils.IsTraceEnabled() Then TraceUtils.Trace_DataAccess(True, "VirtualTableAccess.GetStats")

            Dim search, groupBy, orderString, selectString, joinSql As String
            selectString = ""
            groupBy = ""
            search = ""
            orderString = ""
            joinSql = ""

            Dim tableJoins As TableJoinList
            tableJoins = New TableJoinList()

            ' Build the condition SQL statement from the supplied filter object
            Dim conditions As CompoundFilter
            conditions = New CompoundFilter(CompoundFilter.CompoundingOperators.And_Operator)
            If (Not GetDefaultFilter() Is Nothing) Then
                conditions.AddFilter(GetDefaultFilter())
            End If
            If Not filter Is Nothing Then
                conditions.AddFilter(filter)
            End If
            search = conditions.ToSql(tableJoins).Expression

            If Not orderBy Is Nothing Then
                orderString = orderBy.ToSql(tableJoins)
            End If

            If Not selectCol Is Nothing Then
                selectString = selectCol.ToSql(tableJoins)
            End If

            ' Generate the Join SQL based on the tables added by the filters
            joinSql = BaseSqlBuilder.ToJoinSql(tableJoins)

            ' GetStats expects selectString shaped like Func(expression), for example
            ' Sum(T.Amount), and takes it apart by its parentheses and first dot.
            temp = Me.GetStats(selectString, joinSql, search, orderString, pageNumber, batchSize)
            Return temp

        Finally
            If TraceUtils.IsTraceEnabled() Then TraceUtils.Trace_DataAccess(False, "VirtualTableAccess.GetStats")
        End Try
    End Function

    ' Returns all data as a big string - using newline characters for separating records and commas for separating values.
    Public Overrides Function ExportRecordData(ByVal filter As BaseFilter) As String
        Dim temp As String
        Try
            If TraceUtils.IsTraceEnabled() Then TraceUtils.Trace_DataAccess(True, "VirtualTableAccess.Export")

            Dim search, joinSql As String
            Dim tableJoins As TableJoinList
            tableJoins = New TableJoinList()

            Dim conditions As CompoundFilter
            conditions = New CompoundFilter(CompoundFilter.CompoundingOperators.And_Operator)
            If (Not GetDefaultFilter() Is Nothing) Then
                conditions.AddFilter(GetDefaultFilter())
            End If
            If Not filter Is Nothing Then
                conditions.AddFilter(filter)
            End If
            search = conditions.ToSql(tableJoins).Expression

            ' Generate the Join SQL based on the tables added by the filters
            If Not filter Is Nothing Then
                ' With a filter present, the filter's own ToJoinSql turns tableJoins into join
                ' SQL. Without one, the generic BaseSqlBuilder does.
                joinSql = filter.ToJoinSql(tableJoins)
            Else
                joinSql = BaseSqlBuilder.ToJoinSql(tableJoins)
            End If

            ' Export appends its own LEFT OUTER JOINs for foreign-key display columns after this
            ' join text.
            temp = Export(joinSql, search)
            Return temp

        Finally
            If TraceUtils.IsTraceEnabled() Then TraceUtils.Trace_DataAccess(False, "VirtualTableAccess.Export")
        End Try
    End Function

    Public Overrides Function CreateRecord(ByVal tempId As String) As IRecord
        If Not Me.TableDefinition.IsAllowsRecordCreation Then
            Throw New InvalidOperationException(RU.GetErrMsg_TableDoesNotAllowNewRecords(Me.TableDefinition))
        End If
        Throw New NotImplementedException()
    End Function

    ' Deletes the records that satisfy the given filter from the datasource.
    Public Overrides Sub DeleteRecords(ByVal filter As BaseFilter)
        Try
            If TraceUtils.IsTraceEnabled() Then TraceUtils.Trace_DataAccess(True, "VirtualTableAccess.DeleteRecords")
            If Not Me.TableDefinition.IsAllowsRecordDeletion Then
                Throw New InvalidOperationException(RU.GetErrMsg_TableDoesNotAllowNewRecords(Me.TableDefinition))
            End If
            Throw New NotImplementedException()
        Finally
            If TraceUtils.IsTraceEnabled() Then TraceUtils.Trace_DataAccess(False, "VirtualTableAccess.DeleteRecords")
        End Try
    End Sub

    ' Implementation of Internal methods.

    ' PrivateMethod: returns the list of records satisfied by the given filter
    ' PARAM: join            --  if a filter has additional tables to be joined, ToJoinSql method of the filter
    '                            returns the SQL string to be used as a join condition.
    '                            This string is passed into this method to construct the final SQL statement.
    ' PARAM: search          --  will include the conditions to be satisfied for the records returned.
    ' PARAM: sort            --  indicates how the list must be sorted.
    ' PARAM: pageNumber      --  starting from 0, this input parameter indicates the page number desired
    ' PARAM: batchSize       --  this input parameter sets the size of each page.
    ' PARAM: totalRecords --  this parameter returns the total number of records present.
    ' RETURN: System.Collections.ArrayList - list of records that match the search criteria sorted as as indicated by sort and  paginated as indicated by other input values.
    Private Function GetList(ByVal join As String, ByVal search As String, ByVal sort As String, ByVal pageNumber As Integer, ByVal batchSize As Integer, Optional ByRef totalRecords As Integer = 0) As ArrayList
        Dim conn As IDbConnection = Nothing
        Dim command As IDbCommand = Nothing
        Dim reader As IDataReader = Nothing

        ' Both builders are declared before the Try, so the Catch can put whatever statements were
        ' built so far into its error message.
        Dim temporaryTableCreateQuery As StringBuilder = New StringBuilder(1024)
        Dim finalQuery As StringBuilder = New StringBuilder(1024)
        ' These flags track which temporary tables actually exist, so Finally drops only those. A
        ' failure or early return before creation leaves nothing to drop.
        Dim temporaryTableCreated As Boolean = False
        Dim secondaryTemporaryTableCreated As Boolean = False

        ' look up the entry in cached hash of recent results.
        Dim listHashKey As String = SqlTableAccess.GetHashKey(Me.GetType(), join, search, sort, pageNumber, batchSize)

        ' A cache hit needs an existing transaction; without one, no lookup happens. A valid entry
        ' is a two-item list holding the total and then the record list. The cached list is
        ' shallow-cloned on return, so a caller adding or removing items leaves the cached copy
        ' intact.
        Dim trans As SqlTransaction = SqlTransaction.GetExistingTransaction()
        If Not IsNothing(trans) Then
            Dim listAndTotal As ArrayList = trans.GetCachedList(listHashKey)
            If Not IsNothing(listAndTotal) AndAlso listAndTotal.Count = 2 Then
                If TraceUtils.IsTraceEnabled() Then TraceUtils.Trace_TransactionCacheAccess(True, "VirtualTableAccess.GetList")
                totalRecords = CType(listAndTotal(0), Integer)
                Return CType(CType(listAndTotal(1), ArrayList).Clone(), ArrayList)
            Else
                If TraceUtils.IsTraceEnabled() Then TraceUtils.Trace_TransactionCacheAccess(False, "VirtualTableAccess.GetList")
            End If
        End If

        ' Cache of the List was not found...
        '  Now get the real value from the server.

        ' lazy loading of the transaction (attaches to the current transaction or starts a new one)
        trans = SqlTransaction.GetOrCreateTransaction("VirtualTableAccess.GetList")

        ' From here on, the transaction obtained above is released in Finally on every path,
        ' including the early empty-page return.
        Try
            If pageNumber < MIN_PAGE_NUMBER Then
                Throw New ArgumentOutOfRangeException("PageNumber", pageNumber, RU.GetErrMsg(RU.ErrRes.MustBeNonNegative))
            End If
            ' A batch size below MIN_BATCH_SIZE is replaced by MAX_BATCH_SIZE rather than
            ' rejected.
            If batchSize < MIN_BATCH_SIZE Then
                batchSize = MAX_BATCH_SIZE
            End If
            If IsNothing(search) Then
                search = ""
            End If
            If IsNothing(sort) Then
                sort = ""
            End If

            ' The order of TableDefinition.Columns fixes the aliases C1..Cn. Row values are later
            ' read back by position in that same order.
            Dim columns As BaseColumn() = Me.TableDefinition.Columns

            'Find the specific page of data i.e find the starting and ending row value for this page.
            Dim maxRow As Integer
            Dim minRow As Integer

            Dim trimmedSort As String

            Dim counter As Integer = 1
            Dim referenceSubSelect As StringBuilder = New StringBuilder(1024)
            Dim referenceUnion As StringBuilder = New StringBuilder(1024)
            Dim reference1 As StringBuilder = New StringBuilder(1024)
            Dim column As BaseColumn

            ' The IDENTITY function is allowed only in SELECT ... INTO, which is why the temporary
            ' table is created this way. The later INSERT ... SELECT ... ORDER BY then numbers
            ' rows in sort order.
            referenceSubSelect.Append("Identity(int,1,1) As rownum") 'In sql server we're using the identity function to implement a rownum

            ' Three parallel lists are built. referenceSubSelect is rownum plus each column As Cn
            ' and shapes the temporary table. referenceUnion is each column As Cn for the fill.
            ' reference1 is the bare Cn names. With columns A and B: "Identity(int,1,1) As rownum,
            ' A As C1, B As C2", "A As C1, B As C2" and "C1, C2".
            For Each column In columns

                ' referenceSubSelect already holds the rownum expression, so it gets a separator
                ' before every column, including the first.
                If referenceSubSelect.Length > 0 Then
                    referenceSubSelect.Append(", ")
                End If
                If referenceUnion.Length > 0 Then
                    referenceUnion.Append(", ")
                End If
                If reference1.Length > 0 Then
                    reference1.Append(", ")
                End If
                Dim dataType As System.Data.SqlDbType = DataTypes.DbTypeToSqlDbType(column.DbDataType)
                Dim isTimestamp As Boolean = dataType = SqlDbType.Timestamp
                ' A timestamp column copied by SELECT ... INTO would again be a timestamp column,
                ' which SQL Server fills itself and an INSERT cannot write. Converting to
                ' varbinary(8) gives a plain column the fill can write.
                If isTimestamp Then
                    referenceSubSelect.AppendFormat("CONVERT(varbinary(8), {0}) As C{1}", BaseColumn.ToDataBaseName(column), counter)
                Else
                    referenceSubSelect.AppendFormat("{0} As C{1}", BaseColumn.ToDataBaseName(column), counter)
                End If

                referenceUnion.AppendFormat("{0} As C{1}", BaseColumn.ToDataBaseName(column), counter)
                reference1.AppendFormat("C{0}", counter)

                counter = counter + 1

            Next

            Dim tempSearchString As StringBuilder = New StringBuilder(100)
            ' A WHERE clause is added only for a non-blank search, so a blank search selects every
            ' row of the joined tables.
            If Len(Trim(search)) > 0 Then
                tempSearchString.Append("WHERE ")
                tempSearchString.Append(search)
            End If

            Dim tableJoins As StringBuilder = New StringBuilder(100)
            ' The FROM text is "[table] [alias]" followed by the caller's join SQL. The count,
            ' shape and fill statements all reuse it, so they see the same rows.
            tableJoins.AppendFormat("[{0}] [{1}] {2}", Me.TableDefinition.VirtualFromClauseTable.Name, Me.TableDefinition.VirtualFromClauseTableAlias, join)

            trimmedSort = ""
            ' TOP always comes with an ORDER BY. Without a caller sort, the first column of the
            ' table definition orders the rows.
            If Len(Trim(sort)) > 0 Then
                trimmedSort = "order by " & sort
            Else
                trimmedSort = "order by " & BaseColumn.ToDataBaseName(columns(0))
            End If
            ' Rows are numbered from 1. For pageNumber 2 and batchSize 10, maxRow = 30 and minRow
            ' = 21.
            maxRow = (pageNumber + 1) * batchSize
            minRow = maxRow - (batchSize - 1)

            ' The command runs on the transaction's connection for ConnectionName and is enlisted
            ' in its ADO transaction, so it sees uncommitted work in that transaction.
            conn = trans.GetADOConnectionByName(ConnectionName)
            command = conn.CreateCommand()
            command.Transaction = trans.GetADOTransaction(conn, False)

            'Retrieving the total records count for sql server - implemented the count calculation for row number - as just a normal count query takes a lot of time when data volume is more like 160K records(25 sec's)
            Try
                Dim strcount As StringBuilder = New StringBuilder(1024)
                ' The count uses the same FROM and WHERE as the fill, so totalRecords matches the
                ' number of rows the fill could produce.
                strcount.AppendFormat("select count(*) from {0} {1}", tableJoins, tempSearchString)
                command.CommandText = strcount.ToString()
                reader = command.ExecuteReader(CommandBehavior.SingleResult Or CommandBehavior.SingleRow Or CommandBehavior.SequentialAccess)
                If reader.Read() Then
                    Dim temptotalCount As Object = reader.GetValue(0)
                    If IsDBNull(temptotalCount) Then
                        temptotalCount = Nothing
                    End If
                    If Not IsNothing(temptotalCount) Then
                        totalRecords = CType(temptotalCount, Integer)
                    Else
                        Throw New Exception("The totalRecords count was Nothing.")
                    End If
                End If
            Catch countEx As Exception
                ' Any failure of the count is converted by SqlProvider and rethrown. The outer
                ' Catch then wraps it again with the statements built so far.
                Throw SqlProvider.SqlProvider.ConvertDBException(countEx, "Can't get the totalRecords count.")
            Finally
                If Not IsNothing(reader) Then
                    reader.Close()
                End If
            End Try

            'Total number of records for the current search
            'If it is less than the number of records requested return empty set
            If minRow > totalRecords Then
                ' A page starting past the last row returns an empty list before any temporary
                ' table is created and without caching. For example, 25 rows with pageNumber 3 and
                ' batchSize 10 gives minRow 31, which is greater than 25.
                Dim result As New ArrayList(0)
                Return result
            End If

            ' create secondary table
            Dim createSecondaryTemporaryTableSql As StringBuilder = New StringBuilder(100)
            createSecondaryTemporaryTableSql.AppendFormat("{0} CROSS JOIN {1}", tableJoins, SECONDARY_TEMPORARY_TABLE_NAME)

            ' WHERE 1 = 2 copies only the column shapes, rownum plus C1..Cn, into an empty
            ' temporary table. Its FROM cross joins the secondary table, so the secondary table
            ' must exist first.
            temporaryTableCreateQuery.AppendFormat("select {0} into {1} from {2} where 1 = 2", _
                                            referenceSubSelect, TEMPORARY_TABLE_NAME, createSecondaryTemporaryTableSql)

            Dim temporaryTableFillQuery As StringBuilder = New StringBuilder(1024)
            ' TOP maxRow inserts every row up to the end of the page, including the earlier pages'
            ' rows. The final query skips those. For page 2 of size 10, 30 rows are inserted and
            ' rows 21 to 30 are returned.
            temporaryTableFillQuery.AppendFormat("Insert Into {0} ( {1} ) " + _
                                                   "select TOP {2} {3} from {4} {5} {6}", _
                                                   TEMPORARY_TABLE_NAME, reference1, maxRow, referenceUnion, tableJoins, tempSearchString, trimmedSort)

            ' Only the Cn columns are returned, in rownum order, so reader positions line up with
            ' TableDefinition.Columns.
            finalQuery.AppendFormat("select {0} from {1} where  rownum >= {2} order by rownum asc", reference1, TEMPORARY_TABLE_NAME, minRow)

            'create secondary temp table which contains one column
            command.CommandText = SECONDARY_TEMPORARY_TABLE_QUERY
            ' The order matters: secondary table, then the empty temporary table, then the fill,
            ' then the read. Each flag is set right after its CREATE succeeds, so cleanup matches
            ' what really exists.
            command.ExecuteNonQuery()
            secondaryTemporaryTableCreated = True
            command.CommandText = temporaryTableCreateQuery.ToString()
            command.ExecuteNonQuery()
            temporaryTableCreated = True

            ' fill the temporary table
            command.CommandText = temporaryTableFillQuery.ToString()
            command.ExecuteNonQuery()

            command.CommandText = finalQuery.ToString()
            reader = command.ExecuteReader(CommandBehavior.SingleResult Or CommandBehavior.SequentialAccess)

            Dim hasPrimaryKey As Boolean = Me.TableDefinition.IsHasDefaultKey
            ' Capacity is the smaller of page size and total, because a page never holds more than
            ' either.
            Dim result2 As ArrayList = New ArrayList(System.Math.Min(batchSize, totalRecords))
            Dim columnValues As Object() = CType(Array.CreateInstance(GetType(Object), columns.Length), Object())


            While reader.Read()
                ' GetValues fills columnValues positionally, so index counter corresponds to the
                ' same entry of columns. Database nulls are stored as empty strings.
                Dim columnCount As Integer = reader.GetValues(columnValues)
                Dim rowData As ArrayList = New ArrayList(columns.Length)
                counter = 0
                For Each column In columns
                    Dim dbVal As Object
                    dbVal = columnValues(counter)
                    If IsDBNull(dbVal) Then
                        dbVal = ""
                    End If
                    rowData.Add(dbVal)
                    counter = counter + 1
                Next
                Dim newRec As VirtualRecord = New VirtualRecord(rowData, Me)
                ' Individual records are cached in the transaction only when the table has a
                ' default key.
                If (hasPrimaryKey) Then
                    trans.CacheRecord(newRec, False, False)
                End If
                result2.Add(newRec)
            End While
            result2.TrimToSize()

            'Cache the list and the total in the transaction
            Dim listAndTotalForCache As New System.Collections.ArrayList(2)
            listAndTotalForCache.Add(totalRecords)
            listAndTotalForCache.Add(result2)
            trans.CacheList(listHashKey, listAndTotalForCache, False, False)

            Return CType(result2.Clone(), ArrayList)

        Catch ex As Exception
            ' Search and sort are quoted with embedded double quotes doubled. The message also
            ' carries the temporary-table statement, the final statement and the last CommandText
            ' that ran.
            Dim message As String = String.Format( _
                "Error in {0}.GetList({1}, {2}, {3}, {4})" & vbCrLf & "TemporaryTableQuery:{5}" & vbCrLf & "FinalQuery:{6}" & vbCrLf & "LastQuery:{7}", _
                Me.GetType().ToString(), _
                IIf(IsNothing(search), "Nothing", """" + search.Replace("""", """""") + """"), _
                IIf(IsNothing(sort), "Nothing", """" + sort.Replace("""", """""") + """"), _
                pageNumber, _
                batchSize, _
                temporaryTableCreateQuery.ToString(), finalQuery.ToString(), command.CommandText)

            MiscUtils.LogGalvaVikEvent(message & vbCrLf & ex.ToString(), EventLogEntryType.Warning)
            ' The failure is logged as a warning and rethrown wrapped with the same message,
            ' keeping the original as the inner exception.
            Throw New Exception(message, ex)
        Finally
            ' Each cleanup step has its own Try, so a failure in one still lets the others run.
            ' The reader is closed first because the same command is then reused for the DROP
            ' statements.
            Try
                If Not reader Is Nothing Then
                    reader.Close()
                End If
            Catch ignoredEx As Exception
                'Ignore
            End Try
            Try
                If secondaryTemporaryTableCreated Then
                    command.CommandText = "Drop table " + SECONDARY_TEMPORARY_TABLE_NAME
                    command.ExecuteNonQuery()
                End If
            Catch ignoredEx As Exception
                'Ignore
            End Try
            Try
                If temporaryTableCreated Then
                    command.CommandText = "Drop table " & TEMPORARY_TABLE_NAME
                    command.ExecuteNonQuery()
                End If
            Catch ignoredEx As Exception
                'Ignore
            End Try
            ' Releasing here balances GetOrCreateTransaction on every path past the cache check.
            ' Cache hits return before any transaction is created.
            If Not IsNothing(trans) Then
                trans.Release()
            End If
        End Try
    End Function

    'PrivateMethod:  Get the record count based on the given filter.
    'PARAM: join and search - using join, full outer joins can be created. These outer joins are taken
    '                        into account when a particular foriegn key column is selected.
    'Here if the search has a condition based on a columns from the foriegn key, all the records
    'satisfying the given condition is selected.
    '
    Private Function GetCount(ByVal join As String, ByVal search As String, ByVal sort As String) As Long
        Dim conn As IDbConnection = Nothing
        Dim command As IDbCommand = Nothing
        Dim reader As IDataReader = Nothing

        Dim totalRecords As Integer = 0
        Dim tempQueryGetCount As StringBuilder = New StringBuilder()

        ' Unlike GetList, this count neither reads nor fills the transaction cache. The
        ' transaction obtained here is released in Finally.
        Dim trans As SqlTransaction = SqlTransaction.GetOrCreateTransaction("VirtualTable.GetCount()")

        Dim settings As DataAccessSettings = DataAccessSettings.Current
        Try
            Dim whereClause As StringBuilder = New StringBuilder(100)
            ' The WHERE clause is added only when search is non-blank.
            If Not search Is Nothing AndAlso Not Trim(search) = "" Then
                whereClause.Append("WHERE")
                whereClause.Append(" ")
                whereClause.Append(search)
            End If

            ' The FROM text is built the same way as in GetList and GetStats, "[table] [alias]
            ' join ", so the counts agree with the rows those methods page through.
            Dim defaultFromClause As StringBuilder = New StringBuilder(100)
            defaultFromClause.Append("[")
            defaultFromClause.Append(Me.TableDefinition.VirtualFromClauseTable.Name)
            defaultFromClause.Append("]")
            defaultFromClause.Append(" ")
            defaultFromClause.Append("[")
            defaultFromClause.Append(Me.TableDefinition.VirtualFromClauseTableAlias)
            defaultFromClause.Append("]")
            defaultFromClause.Append(" ")
            defaultFromClause.Append(join)
            defaultFromClause.Append(" ")

            tempQueryGetCount.Append("select count(*)")
            tempQueryGetCount.Append(" ")
            tempQueryGetCount.Append("from ")
            tempQueryGetCount.Append(defaultFromClause.ToString())
            tempQueryGetCount.Append(" ")
            tempQueryGetCount.Append(whereClause.ToString())

            conn = trans.GetADOConnectionByName(ConnectionName)
            command = conn.CreateCommand()
            command.Transaction = trans.GetADOTransaction(conn, False)
            command.CommandText = tempQueryGetCount.ToString()
            'Implemented the same logic as we had in real table access inorder to improve the performance- count query returns 1 row only always - so changed it to SingleRow- So inorder to retrieve multiple rows SequentialAccess is used
            reader = command.ExecuteReader(CommandBehavior.SingleResult Or CommandBehavior.SingleRow Or CommandBehavior.SequentialAccess)
            ' count(*) yields exactly one row. Its value is converted to Integer and then widened
            ' to the Long return type.
            reader.Read()
            totalRecords = CType(reader.Item(0), Integer)


            Return totalRecords

        Catch trappedException As Exception
            Dim message As String = String.Format( _
                "Error in {0}.GetCount({1}, {2})" & vbCrLf & "Query:{3}", _
                Me.GetType().ToString(), _
                IIf(IsNothing(search), "Nothing", """" + search.Replace("""", """""") + """"), _
                IIf(IsNothing(sort), "Nothing", """" + sort.Replace("""", """""") + """"), _
                tempQueryGetCount.ToString())

            MiscUtils.LogGalvaVikEvent(message & vbCrLf & trappedException.ToString(), EventLogEntryType.Warning)
            Throw New Exception(message, trappedException)
        Finally
            If Not reader Is Nothing Then
                reader.Close()
            End If
            trans.Release()
        End Try
    End Function

    'PrivateMethod: Returns the values for a particular column based on the given filter / sorted based on the given column / returned in a paginated format.
    Private Function DrillDown(ByVal selectColumn As BaseColumn, ByVal selectCol As String, ByVal joinStr As String, ByVal search As String, ByVal sort As String, ByVal pageNumber As Integer, ByVal batchSize As Integer, Optional ByRef totalRecords As Integer = 0) As String()
        Dim conn As IDbConnection = Nothing
        Dim command As IDbCommand = Nothing
        Dim reader As IDataReader = Nothing

        Dim listOfResult As ArrayList
        Dim tempQuery As StringBuilder = New StringBuilder(1024)
        Dim finalQuery As StringBuilder = New StringBuilder(1024)
        Dim temporaryTableCreated As Boolean = False
        Dim secondaryTemporaryTableCreated As Boolean = False

        Dim columns As BaseColumn()

        Dim isDistinct As Boolean = False

        Dim minRow, maxRow As Integer

        ' The transaction is obtained before the Try, and Finally releases it on every path,
        ' including the early empty return.
        Dim trans As SqlTransaction = _
            SqlTransaction.GetOrCreateTransaction("VirtualTable.DrillDown()")
        Try

            If pageNumber < MIN_PAGE_NUMBER Then
                Throw New ArgumentOutOfRangeException("PageNumber", pageNumber, RU.GetErrMsg(RU.ErrRes.MustBeNonNegative))
            End If
            ' As in GetList, a batch size below MIN_BATCH_SIZE becomes MAX_BATCH_SIZE.
            If batchSize < MIN_BATCH_SIZE Then
                batchSize = MAX_BATCH_SIZE
            End If
            If IsNothing(search) Then
                search = ""
            End If

            Try
                ' A leading "DISTINCT " in any letter case is removed and recorded in isDistinct.
                ' For example, "DISTINCT T.[Name]" becomes "T.[Name]" with isDistinct True. Any
                ' exception here leaves both unchanged.
                If StringUtils.InvariantUCase(selectCol).StartsWith("DISTINCT ") Then
                    selectCol = selectCol.Substring("DISTINCT ".Length)
                    isDistinct = True
                End If
            Catch trappedException As Exception
                'Ignore
            End Try

            columns = Me.TableDefinition.Columns

            Dim whereClause As StringBuilder = New StringBuilder(100)

            If Len(Trim(search)) > 0 Then
                whereClause.Append("WHERE ")
                whereClause.Append(search)
            End If

            ' The FROM text holds only the table and alias. The join SQL is passed separately to
            ' the SqlDynamicTableAccess helpers and to the temporary-table statement.
            Dim fromClause As String = String.Format("[{0}] [{1}] ", Me.TableDefinition.VirtualFromClauseTable.Name, Me.TableDefinition.VirtualFromClauseTableAlias)

            ' Same page math as GetList: page 0 of size 10 gives rows 1 to 10.
            maxRow = (pageNumber + 1) * batchSize
            minRow = maxRow - (batchSize - 1)

            conn = trans.GetADOConnectionByName(ConnectionName)
            command = conn.CreateCommand()
            command.Transaction = trans.GetADOTransaction(conn, False)

            'Retrieving the total records count for sql server - implemented the count calculation for row number - as just a normal count query takes a lot of time when data volume is more like 160K records(25 sec's)
            Try
                ' The count takes isDistinct into account, so a DISTINCT drill-down pages over
                ' distinct values rather than over all matching rows.
                Dim strcount As String = SqlDynamicTableAccess.ConstructUnpagedSqlCountQuery(isDistinct, selectCol, "FROM " & fromClause, joinStr, whereClause.ToString())
                command.CommandText = strcount
                reader = command.ExecuteReader(CommandBehavior.SingleResult Or CommandBehavior.SingleRow Or CommandBehavior.SequentialAccess)
                If reader.Read() Then
                    Dim temptotalCount As Object = reader.GetValue(0)
                    If IsDBNull(temptotalCount) Then
                        temptotalCount = Nothing
                    End If
                    If Not IsNothing(temptotalCount) Then
                        totalRecords = CType(temptotalCount, Integer)
                    Else
                        Throw New Exception("The totalRecords count was Nothing.")
                    End If
                End If
            Catch countEx As Exception
                Throw SqlProvider.SqlProvider.ConvertDBException(countEx, "Can't get the totalRecords count.")
            Finally
                If Not IsNothing(reader) Then
                    reader.Close()
                End If
            End Try

            'Total number of records for the current search
            'If the number requested is less than the number of records , return empty set.
            If minRow > totalRecords Then
                ' A page starting past the last counted row returns an empty array without
                ' creating temporary tables.
                Dim result(-1) As String
                Return result
            End If

            ' Create temporary table with only one column.
            tempQuery.AppendFormat("SELECT Identity(int,1,1) As rownum, {4} As {0} " & _
                                    "into {1} FROM {2} CROSS JOIN {3} WHERE 1 = 2", _
                                       "C1", TEMPORARY_TABLE_NAME, fromClause + joinStr, SECONDARY_TEMPORARY_TABLE_NAME, selectCol)

            ' The temporary table, rownum plus one column C1 typed by the select expression, is
            ' created empty with WHERE 1 = 2. The fill helper receives the sort, or Nothing when
            ' it is blank, plus minRow and maxRow - minRow, which equals batchSize - 1. For page 0
            ' of size 10 that is 1 and 9.
            Dim halfPagedSinglePassQuery As String = SqlDynamicTableAccess.ConstructHalfPagedSinglePassSqlQuery( _
               isDistinct, selectCol, "FROM " & fromClause, joinStr, whereClause.ToString(), MiscUtils.IIff(Len(Trim(sort)) > 0, "ORDER BY " & sort, Nothing), _
               minRow, maxRow - minRow)

            Dim temporaryTableFillQuery As StringBuilder

            temporaryTableFillQuery = New StringBuilder(halfPagedSinglePassQuery.Length + 100)
            temporaryTableFillQuery.AppendFormat("Insert Into {0} ( {1} ) {2}", TEMPORARY_TABLE_NAME, _
                                                            "C1", halfPagedSinglePassQuery)

            ' Rows numbered below minRow are skipped, and the rest come back in rownum order.
            finalQuery.AppendFormat("select ( {0} ) from {1} where  rownum >= {2} order by rownum asc", _
                                    "C1", TEMPORARY_TABLE_NAME, minRow)

            'create secondary temp table which contains one column
            command.CommandText = SECONDARY_TEMPORARY_TABLE_QUERY
            ' The secondary table must exist before the CREATE, whose FROM cross joins it. Each
            ' flag is set only after its statement succeeds.
            command.ExecuteNonQuery()
            secondaryTemporaryTableCreated = True
            command.CommandText = tempQuery.ToString()
            command.ExecuteNonQuery()
            temporaryTableCreated = True

            ' fill the temporary table
            command.CommandText = temporaryTableFillQuery.ToString()
            command.ExecuteNonQuery()

            command.CommandText = finalQuery.ToString()
            reader = command.ExecuteReader(CommandBehavior.SingleResult Or CommandBehavior.SequentialAccess)
            ' Capacity is the smaller of page size and total, because a page never holds more than
            ' either.
            listOfResult = New ArrayList(System.Math.Min(batchSize, totalRecords))

            While (reader.Read())
                Dim result As Object
                result = reader.GetValue(0)
                If IsDBNull(result) Then
                    result = Nothing
                End If
                Dim rowValue As String
                Try
                    ' Each raw value is parsed and formatted through the selected column. If
                    ' parsing or formatting throws, the raw value is cast to String instead. A
                    ' null value or a null formatted result becomes an empty string in the output.
                    Dim columnValue As ColumnValue = selectColumn.ParseDatabaseValue(result)
                    If IsNothing(columnValue) Then
                        rowValue = Nothing
                    Else
                        rowValue = selectColumn.FormatValue(columnValue)
                    End If
                Catch ex As Exception
                    rowValue = CType(result, String)
                End Try

                If Not IsNothing(rowValue) Then
                    listOfResult.Add(rowValue)
                Else
                    listOfResult.Add("")
                End If
            End While
            ' ToArray with GetType(String) yields a typed String array, so the cast to String()
            ' holds.
            Dim returnValues As String() = CType(listOfResult.ToArray(GetType(String)), String())

            Return returnValues
        Catch trappedException As Exception
            ' The message shows the DISTINCT prefix again in front of the stripped expression,
            ' along with every argument, the computed total and all statements built so far.
            Dim message As String = String.Format( _
                "Error in {0}.DrillDown({1}, {2}, {3}, {4}, {5}, {6}, {7})" & vbCrLf & "TemporaryTableQuery:{8}" & vbCrLf & "FinalQuery:{9}" & vbCrLf & "LastQuery:{10}", _
                Me.GetType().ToString(), _
                MiscUtils.IIff(isDistinct, "DISTINCT ", "") + MiscUtils.IIff(IsNothing(selectCol), "Nothing", """" + selectCol.Replace("""", """""") + """"), _
                IIf(IsNothing(joinStr), "Nothing", """" + joinStr.Replace("""", """""") + """"), _
                IIf(IsNothing(search), "Nothing", """" + search.Replace("""", """""") + """"), _
                IIf(IsNothing(sort), "Nothing", """" + sort.Replace("""", """""") + """"), _
                pageNumber, _
                batchSize, _
                totalRecords, _
                tempQuery.ToString(), _
                finalQuery.ToString(), _
                command.CommandText)

            MiscUtils.LogGalvaVikEvent(message & vbCrLf & trappedException.ToString(), EventLogEntryType.Warning)
            Throw New Exception(message, trappedException)
        Finally
            ' Each cleanup step is isolated, so a failing close or drop does not stop the
            ' remaining drops or the transaction release.
            Try
                If Not reader Is Nothing Then
                    reader.Close()
                End If
            Catch trappedException As Exception
                'Ignore
            End Try
            Try
                If secondaryTemporaryTableCreated Then
                    command.CommandText = "Drop table " + SECONDARY_TEMPORARY_TABLE_NAME
                    command.ExecuteNonQuery()
                End If
            Catch ignoredEx As Exception
                'Ignore
            End Try
            Try
                If temporaryTableCreated Then
                    command.CommandText = "Drop table " + TEMPORARY_TABLE_NAME
                    command.ExecuteNonQuery()
                End If
            Catch ignoredEx As Exception
                'Ignore
            End Try
            trans.Release()
        End Try
    End Function

    'PrivateMethod:  Returns the results of the required aggregate functions on the records that satisfy the given filter.
    Private Function GetStats(ByVal selectCol As String, ByVal join As String, ByVal search As String, _
                              ByVal sort As String, _
                              ByVal pageNumber As Integer, ByVal batchSize As Integer) As String
        Dim conn As IDbConnection = Nothing
        Dim command As IDbCommand = Nothing
        ' The transaction is obtained before the Try, and Finally releases it on every path.
        Dim trans As SqlTransaction = _
            SqlTransaction.GetOrCreateTransaction("VirtualTable.GetStats()")
        Dim settings As DataAccessSettings = DataAccessSettings.Current

        Dim statsFunc As String = ""
        Dim statsCol As String = ""
        Dim convertStatsCol As String = ""

        Dim temporaryTableInsertQuery As StringBuilder

        Dim reader As IDataReader = Nothing
        Dim temporaryResult As ArrayList = Nothing
        Dim result As String
        Dim secondaryTemporaryTableCreated As Boolean = False

        Dim orderBy As String
        Dim rowCount As Integer = 0
        Dim totalRows As Integer = 0
        Dim finalSelectQuery As StringBuilder
        Dim finalResultQuery As StringBuilder
        Dim temporaryTableCreated As Boolean = False

        Dim temporaryColAlias As String = "statCol"
        temporaryTableInsertQuery = New StringBuilder()
        finalSelectQuery = New StringBuilder()
        finalResultQuery = New StringBuilder()
        orderBy = ""

        Try
            If pageNumber < MIN_PAGE_NUMBER Then
                Throw New ArgumentOutOfRangeException("PageNumber", pageNumber, RU.GetErrMsg(RU.ErrRes.MustBeNonNegative))
            End If
            If batchSize < MIN_BATCH_SIZE Then
                batchSize = MAX_BATCH_SIZE
            End If
            If IsNothing(search) Then
                search = ""
            End If
            If IsNothing(sort) Then
                sort = ""
            End If


            ' The argument inside the outermost parentheses becomes statsCol, trimmed and with any
            ' leading DISTINCT removed. Everything after its first dot becomes convertStatsCol.
            ' For "Sum(T.Amount)" these are "T.Amount" and "Amount".
            If Not selectCol Is Nothing AndAlso selectCol.Trim().Length > 0 Then
                statsCol = selectCol.Trim()
                ' The text runs from just after the first "(" to just before the last ")", so
                ' nested calls stay whole. "Sum(T.Amount)" yields "T.Amount".
                statsCol = statsCol.Substring(statsCol.IndexOf("(") + 1, statsCol.LastIndexOf(")") - statsCol.IndexOf("(") - 1)
                statsCol = statsCol.Trim()
                ' Everything up to and including the first space is cut. "DISTINCT T.Amount"
                ' becomes "T.Amount".
                If statsCol.ToUpper(CultureInfo.InvariantCulture).IndexOf("DISTINCT ") = 0 Then
                    statsCol = statsCol.Substring(statsCol.IndexOf(" ") + 1)
                End If
                convertStatsCol = statsCol
                Dim colIndex As Integer
                colIndex = convertStatsCol.IndexOf(".")
                If colIndex >= 0 Then
                    convertStatsCol = convertStatsCol.Substring(colIndex + 1)
                End If
                ' The function name up to its "(" is kept, and everything after the first dot of
                ' selectCol is appended, followed by the alias. "Sum(T.Amount)" becomes
                ' "Sum(Amount) FinalResultCol", which refers to the temporary table's column.
                statsFunc = selectCol
                colIndex = selectCol.IndexOf(".")
                If colIndex >= 0 Then
                    statsFunc = selectCol.Substring(colIndex + 1)
                End If
                colIndex = statsFunc.IndexOf(")")
                If colIndex >= 0 Then
                    Dim tempcolIndex As Integer
                    tempcolIndex = selectCol.IndexOf("(")
                    statsFunc = selectCol.Substring(0, tempcolIndex + 1) + statsFunc + " " + "FinalResultCol"
                End If
            Else
                ' Without a selection, the statistic counts the first column. Its name after the
                ' first dot (or the whole name when there is no dot) becomes "Count(name)
                ' FinalResultCol".
                statsCol = BaseColumn.ToDataBaseName(Me.TableDefinition.Columns(0))
                convertStatsCol = statsCol.Substring(statsCol.IndexOf(".") + 1)
                statsFunc = "Count(" + convertStatsCol + ") FinalResultCol"
            End If

            Dim tempSearchString As StringBuilder = New StringBuilder(100)
            If Not search Is Nothing AndAlso Not Trim(search) = "" Then
                tempSearchString.Append("WHERE")
                tempSearchString.Append(" ")
                tempSearchString.Append(search)
            End If

            ' Both the shape statement and the fill cross join the one-row secondary table, which
            ' leaves the number of rows unchanged.
            Dim tempTableJoins As StringBuilder = New StringBuilder(100)
            tempTableJoins.Append("[")
            tempTableJoins.Append(Me.TableDefinition.VirtualFromClauseTable.Name)
            tempTableJoins.Append("]")
            tempTableJoins.Append(" ")
            tempTableJoins.Append("[")
            tempTableJoins.Append(Me.TableDefinition.VirtualFromClauseTableAlias)
            tempTableJoins.Append("]")
            tempTableJoins.Append(" ")
            tempTableJoins.Append(join)
            tempTableJoins.Append(" ")
            tempTableJoins.Append(" CROSS JOIN ")
            tempTableJoins.Append(SECONDARY_TEMPORARY_TABLE_NAME)

            ' The fill order determines which rows get which RowNum. Without a caller sort, the
            ' first column of the table definition orders them.
            If Not sort Is Nothing AndAlso Not Trim(sort) = "" Then
                orderBy = "order by " + sort
            Else
                orderBy = "order by " + BaseColumn.ToDataBaseName(Me.TableDefinition.Columns(0))
            End If

            ' Despite their names, rowCount is the last and totalRows the first RowNum of the
            ' window. Page 1 of size 50 aggregates rows 51 to 100.
            rowCount = (pageNumber + 1) * batchSize
            totalRows = rowCount - (batchSize - 1)

            'Implemented the pagination for sql server using the identity ID
            temporaryTableInsertQuery.Append("Select ")
            ' SELECT ... INTO names the copied column after the source column, which is why the
            ' fill inserts into convertStatsCol, the name without its table prefix.
            temporaryTableInsertQuery.Append("Identity(int, 1, 1) As RowNum, ")
            temporaryTableInsertQuery.Append(statsCol)
            temporaryTableInsertQuery.Append(" Into ")
            temporaryTableInsertQuery.Append(TEMPORARY_TABLE_NAME)
            temporaryTableInsertQuery.Append(" From ")
            temporaryTableInsertQuery.Append(tempTableJoins.ToString())
            temporaryTableInsertQuery.Append(" where ")
            temporaryTableInsertQuery.Append("1 = 2")

            ' The fill inserts the selected expression for every matching row in sort order, and
            ' IDENTITY assigns RowNum from 1 upward.
            finalSelectQuery.Append(" insert ")
            finalSelectQuery.Append(" into ")
            finalSelectQuery.Append(TEMPORARY_TABLE_NAME)
            finalSelectQuery.Append(" ( ")
            finalSelectQuery.Append(convertStatsCol)
            finalSelectQuery.Append(" ) ")
            finalSelectQuery.Append(" Select ")
            finalSelectQuery.Append(statsCol)
            finalSelectQuery.Append(" From ")
            finalSelectQuery.Append(tempTableJoins.ToString())
            finalSelectQuery.Append(" ")
            finalSelectQuery.Append(tempSearchString.ToString())
            finalSelectQuery.Append(" ")
            finalSelectQuery.Append(orderBy)

            ' execute query to get data
            finalResultQuery.Append("Select cast(IsNull(FinalResultCol, 0) As nvarchar(4000))")
            finalResultQuery.Append(" from ")
            finalResultQuery.Append(" ( ")
            finalResultQuery.Append("Select ")
            ' The aggregate runs only over the RowNum window in a derived table. IsNull turns a
            ' null aggregate, such as Sum over no rows, into 0 before the cast to nvarchar(4000).
            finalResultQuery.Append(statsFunc)
            finalResultQuery.Append(" From ")
            finalResultQuery.Append(TEMPORARY_TABLE_NAME)
            finalResultQuery.Append(" where ")
            finalResultQuery.Append("RowNum >= ")
            finalResultQuery.Append(totalRows)
            finalResultQuery.Append(" and ")
            finalResultQuery.Append("RowNum <= ")
            finalResultQuery.Append(rowCount)
            finalResultQuery.Append(" ")
            finalResultQuery.Append(" ) ")
            finalResultQuery.Append(" As TA")

            'create secondary temp table which contains one column
            conn = trans.GetADOConnectionByName(ConnectionName)
            ' The secondary table is created first because both later statements cross join it.
            ' The flags track what Finally must drop.
            command = conn.CreateCommand()
            command.Transaction = trans.GetADOTransaction(conn, False)
            command.CommandText = SECONDARY_TEMPORARY_TABLE_QUERY
            command.ExecuteNonQuery()
            secondaryTemporaryTableCreated = True

            command.CommandText = temporaryTableInsertQuery.ToString()
            command.ExecuteNonQuery()
            temporaryTableCreated = True

            ' fill the temporary table
            command.CommandText = finalSelectQuery.ToString()
            command.ExecuteNonQuery()

            command.CommandText = finalResultQuery.ToString()
            reader = command.ExecuteReader(CommandBehavior.SingleResult Or CommandBehavior.SingleRow Or CommandBehavior.SequentialAccess)
            ' The derived aggregate yields a single row, whose one value is returned as a String.
            reader.Read()
            Dim res As String
            res = CType(reader.Item(0), String)
            result = res
            Return result

        Catch trappedException As Exception
            ' The message holds the quoted selection, search and sort, the paging values, and the
            ' temporary-table and final statements.
            Dim message As String = String.Format( _
                "Error in {0}.GetStats({1}, {2}, {3}, {4}, {5})" & vbCrLf & "Temp Table Query: {6} " & vbCrLf & "Final Query: {7}", _
                Me.GetType().ToString(), _
                IIf(IsNothing(selectCol), "Nothing", """" + selectCol.Replace("""", """""") + """"), _
                IIf(IsNothing(search), "Nothing", """" + search.Replace("""", """""") + """"), _
                IIf(IsNothing(sort), "Nothing", """" + sort.Replace("""", """""") + """"), _
                pageNumber, _
                batchSize, _
                temporaryTableInsertQuery.ToString(), _
                finalResultQuery.ToString())

            MiscUtils.LogGalvaVikEvent(message & vbCrLf & trappedException.ToString(), EventLogEntryType.Warning)
            Throw New Exception(message, trappedException)
        Finally
            ' The reader is closed before the drops, because those reuse the same command on the
            ' same connection.
            If Not reader Is Nothing Then
                reader.Close()
            End If
            Try
                If secondaryTemporaryTableCreated Then
                    command.CommandText = "Drop table " + SECONDARY_TEMPORARY_TABLE_NAME
                    command.ExecuteNonQuery()
                End If
            Catch ignoredEx As Exception
                'Ignore
            End Try
            Try
                If temporaryTableCreated Then
                    command.CommandText = "Drop table " + TEMPORARY_TABLE_NAME
                    command.ExecuteNonQuery()
                End If
            Catch ignoredEx As Exception
                'Ignore
            End Try

            trans.Release()
        End Try
    End Function

    'PrivateMethod:  Returns all data as a big string - using newline characters for separating records and commas for separating values.
    Private Function Export(ByVal join As String, ByVal search As String) As String
        Dim conn As IDbConnection = Nothing
        Dim command As IDbCommand = Nothing
        Dim reader As IDataReader = Nothing

        Dim listOfResult As ArrayList = Nothing
        Dim total As Integer = 0

        Dim selectClause As StringBuilder = New StringBuilder(100)
        Dim insertClause As StringBuilder = New StringBuilder(100)
        Dim tempQuery As StringBuilder = New StringBuilder(100)
        Dim temporaryStringForHeaders As StringBuilder = New StringBuilder(100)
        Dim totalJoinClause As StringBuilder = New StringBuilder(100)

        ' The transaction is obtained before the Try, and Finally releases it on every path.
        Dim trans As SqlTransaction = _
            SqlTransaction.GetOrCreateTransaction("VirtualTable.Export()")
        Dim settings As DataAccessSettings = DataAccessSettings.Current
        Try
            ' counter numbers the aliases __t1, __t2 and so on. It advances only when a join is
            ' actually added, so the aliases stay unique.
            Dim counter As Integer = 1
            ' Each exportable column adds one expression to a single concatenated SQL value and
            ' one quoted name to the header. Two columns Name and Price give "expr1 + ',' + expr2"
            ' and the header "Name","Price". Quotes inside names are doubled.
            For Each column As BaseColumn In Me.TableDefinition.Columns

                If (column.IsValuesExportable) Then
                    If selectClause.Length > 0 Then
                        selectClause.Append("+ ',' + ")
                        insertClause.Append(",")
                    End If
                    selectClause.Append(SqlDynamicTableAccess.ConstructColumnExportExpression(column, BaseColumn.ToDataBaseName(column)))
                    selectClause.Append(" ")
                    insertClause.Append("""")
                    insertClause.Append(column.Name.Replace("""", """"""))
                    insertClause.Append("""")

                    ' For an expandable foreign key with display columns, the parent table is LEFT
                    ' OUTER JOINed, so rows without a match are still exported. Each exportable
                    ' display column is then appended with the header "Column Display".
                    Dim fk As ForeignKey = Me.TableDefinition.GetExpandableNonCompositeForeignKey(column)
                    If Not fk Is Nothing Then
                        Dim displayColumns As BaseColumn() = fk.GetPrimaryKeyDisplayColumns()
                        If Not displayColumns Is Nothing AndAlso displayColumns.Length > 0 Then
                            If totalJoinClause.Length > 0 Then
                                totalJoinClause.Append(" ")
                            End If
                            Dim fkAlias As String = String.Format("__t{0}", counter)
                            ' The join matches the child column against the parent column that the
                            ' foreign key maps it to, prepared for SQL and qualified by the alias.
                            totalJoinClause.AppendFormat("LEFT OUTER JOIN [{1}] {0} on ({2} = {0}.{3})", fkAlias, _
                                                         fk.PrimaryKeyTableDefinition.Name, _
                                                         BaseColumn.ToDataBaseName(column), BaseColumn.PrepareSQL(fk.GetParentColumn(column).InternalName))
                            For Each displayColumn As BaseColumn In displayColumns
                                If displayColumn.IsValuesExportable Then
                                    If selectClause.Length > 0 Then
                                        selectClause.Append("+ ',' + ")
                                        insertClause.Append(",")
                                    End If
                                    selectClause.Append( _
                                        SqlDynamicTableAccess.ConstructColumnExportExpression( _
                                            displayColumn, String.Format("{0}.{1}", fkAlias, BaseColumn.PrepareSQL(displayColumn.InternalName))))
                                    selectClause.Append(" ")
                                    insertClause.Append("""")
                                    insertClause.Append(column.Name.Replace("""", """"""))
                                    insertClause.Append(" ")
                                    insertClause.Append(displayColumn.Name.Replace("""", """"""))
                                    insertClause.Append("""")
                                End If
                            Next
                            counter = counter + 1
                        End If
                    End If
                End If
            Next

            If insertClause.ToString().ToUpper(CultureInfo.InvariantCulture).IndexOf("ID") = 0 Then
                insertClause.Insert(1, "X")
            End If

            Dim tempSearchString As StringBuilder = New StringBuilder(100)
            If Not search Is Nothing AndAlso Not Trim(search) = "" Then
                tempSearchString.Append("WHERE")
                tempSearchString.Append(" ")
                tempSearchString.Append(search)
            End If

            ' The caller's join SQL is placed before the foreign-key joins, separated by a space
            ' only when both exist.
            If Not join Is Nothing AndAlso Not join.Trim() = "" Then
                If totalJoinClause.Length > 0 Then
                    totalJoinClause.Insert(0, " ")
                End If
                totalJoinClause.Insert(0, join)
            End If

            Dim maintable As StringBuilder = New StringBuilder(100)
            maintable.Append("[")
            maintable.Append(Me.TableDefinition.VirtualFromClauseTable.Name)
            maintable.Append("]")
            maintable.Append(" ")
            maintable.Append("[")
            maintable.Append(Me.TableDefinition.VirtualFromClauseTableAlias)
            maintable.Append("]")
            maintable.Append(" ")
            maintable.Append(totalJoinClause)

            tempQuery.Append("select ")
            tempQuery.Append(selectClause)
            tempQuery.Append(" ")
            tempQuery.Append("from ")
            tempQuery.Append(maintable.ToString())
            tempQuery.Append(" ")
            tempQuery.Append(tempSearchString.ToString())

            conn = trans.GetADOConnectionByName(ConnectionName)
            command = conn.CreateCommand()
            command.Transaction = trans.GetADOTransaction(conn, False)
            command.CommandText = tempQuery.ToString()
            ' The SELECT returns one column per row, the concatenated comma-separated text.
            ' Reading with SequentialAccess fits, since each row is read once, left to right.
            reader = command.ExecuteReader(CommandBehavior.SingleResult Or CommandBehavior.SequentialAccess)

            ' The output is the header line followed by one line per row, each ending with vbCrLf.
            temporaryStringForHeaders.Append(insertClause)
            temporaryStringForHeaders.Append(vbCrLf)

            While (reader.Read())
                temporaryStringForHeaders.Append(reader.Item(0))
                temporaryStringForHeaders.Append(vbCrLf)
            End While

            Dim tempString As String = temporaryStringForHeaders.ToString()
            Return tempString
        Catch trappedException As Exception
            Dim errorString As String
            errorString = String.Format("Error in {0}.Export({1})" + vbCrLf + "Query: {2}", _
                                        Me.GetType().ToString(), _
                                        IIf(IsNothing(search), "Nothing", """" + search.Replace("""", """""") + """"), tempQuery.ToString())
            MiscUtils.LogGalvaVikEvent(errorString + vbCrLf + trappedException.ToString(), EventLogEntryType.Warning)
            Throw New Exception(errorString, trappedException)
        Finally
            If Not reader Is Nothing Then
                reader.Close()
            End If
            trans.Release()
        End Try
    End Function

    ' Helper function to determine whether this column can be Exported
    Protected Function CanExportColumn(ByVal fld As BaseColumn) As Boolean
        ' Very large strings, images and binary columns are reported as not exportable; every
        ' other column type is allowed.
        If fld.ColumnType = BaseColumn.ColumnTypes.Very_Large_String Then
            Return False
        End If
        If fld.ColumnType = BaseColumn.ColumnTypes.Image Then
            Return False
        End If
        If fld.ColumnType = BaseColumn.ColumnTypes.Binary Then
            Return False
        End If

        Return True
    End Function

End Class 'VirtualTableAccess

End Namespace
