Imports System.Data.Common
Imports System.Text
Imports BaseClasses.Data
Imports BaseClasses.Utils

Namespace BaseClasses.Data.SqlProvider
    ''' <summary>
    ''' Oracle adapter for the generated data layer: each call builds SQL text through GenArgs and
    ''' runs it on the current transaction's connection for ConnectionName. Failures are logged as
    ''' warnings and rethrown as converted database exceptions.
    ''' </summary>
    Public MustInherit Class OracleDynamicSQLAdapter
        Implements IRelationalDataAdapter


#Region " Constructors "

        Protected Sub New()
            MyBase.New()
            ' Provide customized SqlGenerationArgs, 
            ' specifying the adapter and encoder for the sql generation.
            _GenArgs = New SqlGenerationArgs()
            ' Every ToSql and Resolve call in this class receives these arguments, carrying this
            ' adapter and the encoder.
            _GenArgs.Adapter = Me
            _GenArgs.Encoder = New SqlFragmentEncoder()

            _AdapterMetaData = New AdapterMetaData()
            _AdapterMetaData.AdapterType = AdapterMetaData.SQLAdapterType.Oracle
            _AdapterMetaData.SQLGeneration = AdapterMetaData.SQLGenerationType.Inline
        End Sub

#End Region

#Region " ConnectionName "
        Private _ConnectionName As String

        Public Overridable Property ConnectionName() As String Implements IRelationalDataAdapter.ConnectionName
            Get
                Return _ConnectionName
            End Get
            Set(ByVal Value As String)
                _ConnectionName = Value
            End Set
        End Property
#End Region

#Region " Protected Declarations "
        ''' <summary>
        ''' Format arguments are the outer select list and the encoded row number alias; the middle
        ''' paging level uses this to append ROWNUM to the columns it passes through.
        ''' </summary>
        Protected Const SQLRownumClause As String = "{0}, ROWNUM {1}"
        ''' <summary>
        ''' The outer query refers to this alias by name, so it must differ from every column output
        ''' alias in the selection.
        ''' </summary>
        Protected Const SQLRownumAlias As String = "ISD_UK_ROW_NUMBER"

#End Region

#Region " Data Sources properties "
        Protected Overridable ReadOnly Property GenArgs() As SqlGenerationArgs
            Get
                Return _GenArgs
            End Get
        End Property

        Private _GenArgs As SqlGenerationArgs

        Public Overridable ReadOnly Property AdapterMetaData() As AdapterMetaData Implements IRelationalDataAdapter.AdapterMetaData
            Get
                Return _AdapterMetaData
            End Get
        End Property

        Private _AdapterMetaData As AdapterMetaData

#End Region

#Region " Select methods "

        ''' <summary>
        ''' Counts matching rows in the current transaction. The filter and selection are turned
        ''' into SQL first, since both can add joins to tableJoins.
        ''' </summary>
        Public Overridable Function GetCount(ByVal table As TableDefinition, ByVal selection As SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal filter As BaseFilter) As Long Implements IRelationalDataAdapter.GetCount
            filter = BaseFilter.CombineFilters(CompoundFilter.CompoundingOperators.And_Operator, join, filter)
            Dim connection As IDbConnection
            Dim countQuery As String
            Dim fromClause As String
            Dim whereClause As String
            Dim countColumn As String
            Dim distinctClause As Boolean
            Dim innerSelectClause As String

            Dim tableJoins As TableJoinList

            tableJoins = New TableJoinList()

            whereClause = ""

            If Not filter Is Nothing Then
                Dim filterExpression As FilterExpression = filter.ToSql(GenArgs, tableJoins)
                If Not filterExpression Is Nothing Then
                    whereClause = filterExpression.Expression
                End If
            End If

            Dim subQueryAlias As String = ""
            subQueryAlias = RDbAdapterUtils.GetSubQueryAlias(table, Me.AdapterMetaData.AdapterType)
            countColumn = RDbAdapterUtils.EncodeIdentifier(subQueryAlias, Me.AdapterMetaData.AdapterType)

            distinctClause = False

            innerSelectClause = ""

            If Not selection Is Nothing Then
                Dim requestedSelection As SqlBuilderColumnSelection
                Dim isDistinctSelection As Boolean
                Dim columnIndex As Integer

                ''''' resolve the selection to the current joins that are needed
                requestedSelection = CType(selection.Resolve(GenArgs, tableJoins), SqlBuilderColumnSelection)
                ' Aggregate operations are cleared so the count runs over plain rows rather than
                ' aggregate values.
                requestedSelection.SetAllStatisticsOperations(SqlBuilderColumnOperation.OperationType.None)

                ' When the selected columns are already distinct, DISTINCT is dropped from the
                ' count query.
                isDistinctSelection = RDbAdapterUtils.SelectedColumnsDistinct(table, selection, filter)
                If isDistinctSelection AndAlso requestedSelection.IsDistinct Then
                    requestedSelection.IsDistinct = False
                End If

                columnIndex = 1
                For Each col As SqlBuilderColumnOperation In requestedSelection.Items
                    If col.AliasInfo Is Nothing Then
                        col.AliasInfo = New IdentifierAliasInfo()
                    End If
                    col.AliasInfo.ColumnOutputAlias = RDbAdapterUtils.GetColumnAlias(columnIndex)
                Next

                innerSelectClause = requestedSelection.ToSql(GenArgs, tableJoins)
                distinctClause = requestedSelection.IsDistinct
            End If

            fromClause = RDbAdapterUtils.EncodeFromClause(GenArgs, table)

            ' The joined FROM clause is built after the filter and selection ToSql calls because
            ' those calls can add joins.
            fromClause = RDbAdapterUtils.GenerateJoinedFromClause(fromClause, tableJoins, Me.AdapterMetaData.AdapterType)

            countQuery = RDbAdapterUtils.EncodeCountQuery(distinctClause, innerSelectClause, fromClause, whereClause, countColumn, Me.AdapterMetaData.AdapterType)

            Dim reader As IDataReader = Nothing

            Try
                connection = SqlTransaction.GetExistingTransaction().GetADOConnectionByName(ConnectionName)
                Dim trans As IDbTransaction = SqlTransaction.GetExistingTransaction().GetADOTransaction(connection, False)

                Dim command As IDbCommand = SqlProvider.GetCommand(Nothing, connection)
                command.Transaction = trans
                command.CommandText = countQuery
                SqlProvider.SubstituteParameterNames(command)

                Dim totalItems As Integer = 0
                ' The count query returns one value, so one row from one result set is requested.
                Dim behavior As CommandBehavior = CommandBehavior.SingleResult Or CommandBehavior.SingleRow Or CommandBehavior.SequentialAccess
                reader = SqlTransaction.ExecuteReader(command, behavior)
                Dim value As Object

                If reader.Read() Then
                    value = reader.GetValue(0)

                    If IsDBNull(value) Then
                        value = Nothing
                    End If

                    If Not IsNothing(value) Then
                        ' The count is converted to Integer, so a value above Integer.MaxValue
                        ' raises an OverflowException, which the Catch below logs and converts.
                        ' When no row is read, 0 is returned.
                        totalItems = CType(value, Integer)
                    Else
                        ' A NULL count is treated as an error; this exception goes through the
                        ' same Catch, logging and conversion.
                        Throw New Exception("The totalItems count was Nothing.")
                    End If
                End If

                Return totalItems

            Catch ex As Exception
                Dim msg As String = String.Format("Error in {0}.GetCount()" & ControlChars.NewLine & "Query: {1}", Me.GetType.ToString, countQuery)

                MiscUtils.LogApplicationEvent(msg & ControlChars.NewLine & ex.ToString, EventLogEntryType.Warning, False)

                ' connection is still Nothing if the failure came before it was obtained.
                Dim exNew As Exception = RDbAdapterUtils.ConvertDBException(connection, ex, "", Me.AdapterMetaData.AdapterType)
                Throw exNew
            Finally
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                End If
            End Try
        End Function

        ''' <summary>
        '''     To select a page worth of records from the table.
        ''' </summary>
        ''' <param name="table">table can be a database table, view or the results of a join.</param>
        ''' <param name="requestedSelection">requestedSelection is an object containing information about which columns to select.
        '''     The columns in requestedSelection are not resolved (i.e. may not correspond
        '''     to what is actually being fetched from the database).</param>
        ''' <param name="workingSelection">The columns in workingSelection are the record fields from which the sql query
        '''     is generated. The workingSelection is a superset of the requestedSelection
        '''     object depending upon which record fields are needed to execute the 
        '''     query.</param>
        ''' <param name="filter">filter is an object which contains user filter and quickfind filter.</param>
        ''' <param name="sortOrder">sortOrder object which defines the sort order for the records</param>
        ''' <param name="startIndex">startIndex is the the start index for the records wanted.</param>
        ''' <param name="count">count is the number of records wanted.</param>
        ''' <param name="totalCount">totalCount is the actual total number of matching records in the database.</param>
        ''' <returns>An arraylist of RecordValue objects containing the record values.</returns>
        ''' <remarks>The requestedSelection parameter defines which column values should be
        ''' fetched during the select. But, there are some performance optimizations 
        ''' that prohibits such a straightforward interpretation. For example,
        ''' if the startIndex is greater than 0, or if the filter is set, 
        ''' the primary key and some other columns are also fetched so that
        ''' 
        ''' </remarks>
        Public Overridable Function GetRecordValues(ByVal table As TableDefinition, _
                                                    ByVal requestedSelection As SqlBuilderColumnSelection, _
                                                    ByVal workingSelection As SqlBuilderColumnSelection, _
                                                    ByVal distinctSelection As SqlBuilderColumnSelection, _
                                                    ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal sortOrder As OrderBy, _
                                                    ByVal startIndex As Integer, ByVal count As Integer, _
                                                    ByRef totalCount As Integer, ByVal fromDataSource As Boolean) As ArrayList Implements IRelationalDataAdapter.GetRecordValues
            filter = BaseFilter.CombineFilters(CompoundFilter.CompoundingOperators.And_Operator, join, filter)
            ' The count uses distinctSelection, so totalCount reflects distinct rows when DISTINCT
            ' applies. A zero count or a count below 1 returns an empty list before the page query
            ' runs, so the range checks in GetRecordValuesEx never see count < 1 from here.
            totalCount = CInt(GetCount(table, distinctSelection, Nothing, filter))
            If totalCount = 0 OrElse count < 1 Then
                Return New ArrayList(0)
            End If

            Dim records As ArrayList = GetRecordValuesEx(table, requestedSelection, workingSelection, distinctSelection, Nothing, filter, groupBy, sortOrder, startIndex, count, totalCount)
            Return records
        End Function

        ''' -----------------------------------------------------------------------------
        ''' 
        ''' <summary>
        '''     Returns a subset of match records as a Arraylist of RecordValue objects.
        ''' </summary>
        ''' <param name="table">table can be a database table, view or the results of a join.</param>
        ''' <param name="requestedSelection">requestedSelection is an object containing information about which columns to select.
        '''     The columns in requestedSelection are not resolved (i.e. may not correspond
        '''     to what is actually being fetched from the database).</param>
        ''' <param name="workingSelection">The columns in workingSelection are the record fields from which the sql query
        '''     is generated. The workingSelection is a superset of the requestedSelection
        '''     object depending upon which record fields are needed to execute the 
        '''     query.</param>
        ''' <param name="distinctSelection">distinctSelection is an object of the SqlBuilderColumnSelection class and defines if 
        ''' duplicate records should be excluded.</param>
        ''' <param name="filter">filter is an object of BaseFilter and defines which records should be selected.</param>
        ''' <param name="sortOrder">sortOrder is an object of the OrderBy class and defines the sort order of the selected records.</param>
        ''' <param name="startIndex">startIndex is the the start index for the records wanted.</param>
        ''' <param name="count">count is the number of records wanted.</param>
        ''' <param name="totalCount">totalCount is the actual total number of matching records in the database.</param>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Protected Function GetRecordValuesEx(ByVal table As TableDefinition, _
                                             ByVal requestedSelection As SqlBuilderColumnSelection, _
                                             ByVal workingSelection As SqlBuilderColumnSelection, _
                                             ByVal distinctSelection As SqlBuilderColumnSelection, _
                                             ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal sortOrder As OrderBy, _
                                             ByVal startIndex As Integer, ByVal count As Integer, _
                                             ByVal totalCount As Integer) As ArrayList
            ' The caller's startIndex is 0-based; the paging query works with 1-based ROWNUM
            ' values, so 0 becomes 1.
            Dim pageIndex As Integer = startIndex + 1
            If pageIndex < 1 Then
                Throw New ArgumentOutOfRangeException("pageIndex", pageIndex, Nothing)
            End If
            If count < 1 Then
                Throw New ArgumentOutOfRangeException("count", count, Nothing)
            End If
            ' A start past the end is an error here rather than an empty page. With totalCount 25,
            ' startIndex 25 gives pageIndex 26 and throws.
            If totalCount < pageIndex Then
                Throw New ArgumentOutOfRangeException("totalCount less than startIndex", totalCount, Nothing)
            End If

            If totalCount = 0 Then
                Return New ArrayList(0)
            End If

            ''''' make a copy of the selection object so we do not modify the 
            ''''' selection that is passed in.
            ''''' Calling the Clone method on the SqlBuilderColumnSelection results
            ''''' in only a shallow copy of the selection (i.e. this WON'T copy the
            ''''' underlying column objects which are immutable but will only copy the
            ''''' list.
            Dim innerSelection As SqlBuilderColumnSelection
            Dim outerSelection As SqlBuilderColumnSelection
            Dim outerDistinct As SqlBuilderColumnSelection
            Dim tableJoins As TableJoinList
            Dim outerSelectClause As String
            Dim innerSelectClause As String
            Dim fromClause As String
            Dim distinctClause As Boolean
            Dim orderByClause As String
            Dim subQueryAlias As String
            Dim encodedSubQueryAlias As String
            Dim pageCount As Integer
            Dim pagingQuery As String
            Dim pagedSelectionIncludesInnerJoins As Boolean = False

            outerSelection = requestedSelection.Clone()
            innerSelection = workingSelection.Clone()
            outerDistinct = distinctSelection.Clone()
            tableJoins = New TableJoinList()

            Dim isDistinctSelection As Boolean
            isDistinctSelection = RDbAdapterUtils.SelectedColumnsDistinct(table, workingSelection, filter)
            ' Only the cloned outerDistinct is changed. When the selected columns are already
            ' distinct, DISTINCT is left out of the query.
            If isDistinctSelection AndAlso distinctSelection.IsDistinct Then
                outerDistinct.IsDistinct = False
            End If

            pageCount = totalCount

            subQueryAlias = ""
            subQueryAlias = RDbAdapterUtils.GetSubQueryAlias(table, Me.AdapterMetaData.AdapterType)
            encodedSubQueryAlias = RDbAdapterUtils.EncodeIdentifier(subQueryAlias, Me.AdapterMetaData.AdapterType)

            ''''' Encode the filters before the from clause because they
            ''''' may introduce joins.
            Dim filterExpression As FilterExpression
            Dim columnIndex As Integer

            Dim whereClauseWithDefaultAlias As String

            whereClauseWithDefaultAlias = ""
            If filter IsNot Nothing Then
                filterExpression = filter.ToSql(GenArgs, tableJoins)
                If Not filterExpression Is Nothing Then
                    whereClauseWithDefaultAlias = filterExpression.Expression
                End If
            End If

            orderByClause = ""
            outerSelectClause = ""
            innerSelectClause = ""
            ''''' Set the FROM clause
            fromClause = RDbAdapterUtils.EncodeFromClause(GenArgs, table)

            ''''' 1. For the inner query, use the default column alias
            columnIndex = 1
            ' Every inner column gets a fresh output alias, which the outer select and the order
            ' entries refer to.
            For Each col As SqlBuilderColumnOperation In innerSelection.Items
                Dim innerColumnAliasInfo As IdentifierAliasInfo
                innerColumnAliasInfo = New IdentifierAliasInfo()
                innerColumnAliasInfo.ColumnOutputAlias = RDbAdapterUtils.GetColumnAlias(columnIndex)
                col.AliasInfo = innerColumnAliasInfo
            Next

            ' 2. Switch the outer column aliases
            '     to the inner columns, so that where clause references the inner
            '     columns.
            Dim innerColumnInWorkingSelection As SqlBuilderColumnOperation

            ' requestedSelection is expected to be a subset of workingSelection: each outer column
            ' reads the output alias of its inner counterpart and is qualified with the subquery
            ' alias.
            For Each col As SqlBuilderColumnOperation In outerSelection.Items
                ''''' the outerSelection, and the innerSelection may be different.
                ''''' We need the alias of the corresponding inner column.
                innerColumnInWorkingSelection = innerSelection.GetColumn(col.Column)
                Dim workingColumnAliasInfo As IdentifierAliasInfo
                workingColumnAliasInfo = New IdentifierAliasInfo()
                workingColumnAliasInfo.CurrentColumnAlias = innerColumnInWorkingSelection.AliasInfo.ColumnOutputAlias
                workingColumnAliasInfo.CurrentTableAlias = subQueryAlias
                col.AliasInfo = workingColumnAliasInfo
            Next

            outerSelectClause = outerSelection.ToSql(GenArgs, tableJoins)

            ' 3. Switch the outer column aliases back to the inner columns.
            For Each col As SqlBuilderColumnOperation In outerSelection.Items
                col.AliasInfo.CurrentTableAlias = Nothing
            Next

            ' Why don't we reject the sort order for the single table case?
            Dim hasDefaultSort As Boolean = False
            ' first check if we want to force stable ordering in the query

            If Not table.DefaultSort Is Nothing AndAlso table.DefaultSort.Items.Length > 0 Then
                ' hasDefaultSort ends True only when the default sort has items and every one of
                ' its columns is in the outer selection; a single missing column turns it off.
                Dim order As OrderByItem
                For Each order In table.DefaultSort.Items
                    hasDefaultSort = True
                    If outerSelection.GetColumn(order.Column) Is Nothing Then
                        hasDefaultSort = False
                        Exit For
                    End If
                Next
            End If
            Dim sortOrderWithResolvedColumns As OrderBy = Nothing
            Dim outerOrder As OrderByItem

            ' The caller's sort keeps precedence. When hasDefaultSort is set, default sort columns
            ' are appended only if the caller's sort lacks them.
            If Not sortOrder Is Nothing AndAlso sortOrder.Items.Length > 0 Then
                ' make a copy of the sortOrder object so that the 
                ' original is not modified.Note that calling the 
                ' Clone method on the OrderBy object results
                ' in only a shallow copy of the object, i.e.
                ' the underlying OrderByItem objects 
                ' are not copied but only the list references.
                sortOrderWithResolvedColumns = sortOrder.Clone()
                If hasDefaultSort Then
                    ' Clone().Items will create a new copy of the table.DefaultSort.Items that
                    ' is not "live" so further work in this block won't affect table.DefaultSort
                    ' It's important not to sort the actual table default sort as the sort is used
                    ' to generate SQL in other places, and we don't want to corrupt that definition.

                    For Each outerOrder In CType(table.DefaultSort.Clone, OrderBy).Items
                        If sortOrderWithResolvedColumns.GetColumn(outerOrder.Column) Is Nothing Then
                            sortOrderWithResolvedColumns.AddColumn(outerOrder.Column, outerOrder.AliasInfo, outerOrder.OrderDirection)
                        End If
                    Next
                End If
            ElseIf hasDefaultSort Then
                ' make a copy of the table.DefaultSort object.
                ' See note above.
                sortOrderWithResolvedColumns = CType(table.DefaultSort.Clone, OrderBy)
            End If

            ' Without a caller or default sort a new sort order is created; otherwise the order is
            ' resolved against the same join list as the filter and selections.
            If sortOrderWithResolvedColumns Is Nothing Then
                sortOrderWithResolvedColumns = New OrderBy(True, True)
            Else
                ''''' resolve the columns in the sortOrder if it was specified
                ''''' by the consumer. Note that UserSortOrder object is already resolved.
                sortOrderWithResolvedColumns = CType(sortOrderWithResolvedColumns.Resolve(GenArgs, tableJoins), OrderBy)
            End If

            ''''' If the outer select is marked as DISTINCT, then
            ''''' for the outer query, additionally add all the sort order 
            ''''' columns for the inner selection.
            ''''' This could be avoided with proper domain filters.
            If outerDistinct.IsDistinct Then
                innerSelection = CType(innerSelection.Resolve(GenArgs, tableJoins), SqlBuilderColumnSelection)
                ' Oracle rejects an ORDER BY on a column missing from a SELECT DISTINCT list.
                ' Every inner column found in the metadata is therefore appended to the sort,
                ' ascending, and each sort column is added to the inner selection below. This
                ' gives a repeatable row order from page to page.
                For Each col As SqlBuilderColumnOperation In innerSelection.Items
                    If col.Column.IsValuesSortable(Me.AdapterMetaData) Then
                        If sortOrderWithResolvedColumns.GetColumn(col.Column) Is Nothing Then
                            Dim sbai As IdentifierAliasInfo = Nothing
                            If Not col.AliasInfo Is Nothing Then
                                sbai = New IdentifierAliasInfo()
                                sbai.CurrentTableAlias = col.AliasInfo.CurrentTableAlias
                            End If
                            sortOrderWithResolvedColumns.AddColumn(col.Column, sbai, OrderByItem.OrderDir.Asc)
                        End If
                    End If
                Next
                ''''' Need to fetch the sort order columns in the inner table
                For Each innerOrder As OrderByItem In sortOrderWithResolvedColumns.Items
                    ' Sort columns added here get no output alias yet; the alias loop further down
                    ' assigns one.
                    If innerSelection.GetColumn(innerOrder.Column) Is Nothing Then
                        innerSelection.AddColumn(innerOrder.Column, innerOrder.AliasInfo, SqlBuilderColumnOperation.OperationType.None)
                    End If
                Next
            Else
                ''''' This query is not distinct

                Dim tableDefaultSort As OrderBy = table.DefaultSort
                'create the inner default stable order by ensuring that the inner query
                'has all the columns needed and nothing else.
                For Each innerOrder As OrderByItem In tableDefaultSort.Items
                    ' The table's default sort columns are appended as tie-breakers so page
                    ' boundaries stay stable between calls. table.DefaultSort is read here without
                    ' a Nothing check, so any table reaching this branch needs one.
                    If sortOrderWithResolvedColumns.GetColumn(innerOrder.Column) Is Nothing Then
                        'keep the default sort unqualified.
                        sortOrderWithResolvedColumns.AddColumn(innerOrder.Column, Nothing, OrderByItem.OrderDir.Asc)
                    End If
                Next

                ' Every ORDER BY column must come out of the inner query, since the order columns
                ' are re-pointed to inner aliases below.
                For Each innerOrder As OrderByItem In sortOrderWithResolvedColumns.Items
                    If innerSelection.GetColumn(innerOrder.Column) Is Nothing Then
                        innerSelection.AddColumn(innerOrder.Column, innerOrder.AliasInfo, SqlBuilderColumnOperation.OperationType.None)
                    End If
                Next

            End If

            ' Columns added for sorting may have no alias info, or an empty output alias; both
            ' cases get one here. The operation is reset to None so no aggregate reaches the inner
            ' query.
            For Each col As SqlBuilderColumnOperation In innerSelection.Items
                If col.AliasInfo Is Nothing Then
                    ' There is no alias info at all
                    Dim ai As IdentifierAliasInfo = New IdentifierAliasInfo()
                    ai.ColumnOutputAlias = RDbAdapterUtils.GetColumnAlias(columnIndex)
                    col.AliasInfo = ai
                ElseIf col.AliasInfo.ColumnOutputAlias Is Nothing _
                    OrElse col.AliasInfo.ColumnOutputAlias.Trim = "" Then
                    ' There is alias info but no output alias
                    col.AliasInfo.ColumnOutputAlias = RDbAdapterUtils.GetColumnAlias(columnIndex)
                End If
                col.Operation = SqlBuilderColumnOperation.OperationType.None
            Next

            ''''' Set the SELECT clause
            innerSelectClause = innerSelection.ToSql(GenArgs, tableJoins)
            distinctClause = outerDistinct.IsDistinct

            ' Each sort entry is re-pointed to its inner column's alias, falling back to the
            ' subquery alias. The loops above guarantee every sort column is in innerSelection;
            ' GetColumn would otherwise return Nothing here.
            For Each innerOrder As OrderByItem In sortOrderWithResolvedColumns.Items
                Dim resolvedInnerColumn As SqlBuilderColumnOperation
                resolvedInnerColumn = innerSelection.GetColumn(innerOrder.Column)
                innerOrder.AliasInfo = New IdentifierAliasInfo()
                innerOrder.AliasInfo.CurrentColumnAlias = resolvedInnerColumn.AliasInfo.CurrentColumnAlias
                If Not IsNothing(resolvedInnerColumn.AliasInfo.CurrentTableAlias) Then
                    innerOrder.AliasInfo.CurrentTableAlias = resolvedInnerColumn.AliasInfo.CurrentTableAlias
                Else
                    innerOrder.AliasInfo.CurrentTableAlias = subQueryAlias
                End If
            Next

            ' This is the last ToSql call on tableJoins. The joined FROM clause is built only
            ' after it, so joins added by the filter, the selections and the sort are all
            ' included.
            orderByClause = sortOrderWithResolvedColumns.ToSql(GenArgs, tableJoins)

            ''''' Editing the FROM clause should be done before the where clause since
            ''''' the where clause may contain tableJoins.
            fromClause = RDbAdapterUtils.GenerateJoinedFromClause(fromClause, tableJoins, Me.AdapterMetaData.AdapterType)

            ' The last page is cut to what remains. With totalCount 25, startIndex 20 (pageIndex
            ' 21) and count 10, this gives Math.Min(5, 10) = 5.
            Dim pageSize As Integer = Math.Min(CInt(totalCount - pageIndex + 1), count)
            pageCount = pageSize

            pagingQuery = GeneratePagingQuery(outerSelectClause, innerSelectClause, distinctClause, _
                fromClause, whereClauseWithDefaultAlias, orderByClause, encodedSubQueryAlias, pageIndex, pageCount)

            Dim reader As IDataReader = Nothing
            Dim connection As IDbConnection

            Try
                connection = SqlTransaction.GetExistingTransaction().GetADOConnectionByName(ConnectionName)
                Dim trans As IDbTransaction = SqlTransaction.GetExistingTransaction().GetADOTransaction(connection, False)

                Dim command As IDbCommand = SqlProvider.GetCommand(Nothing, connection)
                command.Transaction = trans
                command.CommandText = pagingQuery
                SqlProvider.SubstituteParameterNames(command)

                Dim i As Integer
                Dim behavior As CommandBehavior = CommandBehavior.SingleResult Or CommandBehavior.SequentialAccess

                ' SingleRow is requested only when the page holds a single row.
                If count < 2 Then
                    behavior = behavior Or CommandBehavior.SingleRow
                End If

                reader = SqlTransaction.ExecuteReader(command, behavior)

                ' Need to skip the records before the page starts if we apply a filter or the start index is above zero
                If pagedSelectionIncludesInnerJoins Then
                    For i = 1 To pageIndex - 1
                        If Not reader.Read() Then
                            ' return an empty arraylist if we do not have any
                            ' reader record.
                            Return New ArrayList(0)
                        End If
                    Next
                End If

                Dim records As ArrayList = New ArrayList(pageCount)
                RDbAdapterUtils.MakeObjects(requestedSelection, reader, records, pageCount)
                Return records
            Catch ex As Exception
                Dim msg As String = String.Format("Error in {0}.GetRecordValues()" & ControlChars.NewLine & "Query: {1}", Me.GetType.ToString, pagingQuery)

                MiscUtils.LogApplicationEvent(msg & ControlChars.NewLine & ex.ToString, EventLogEntryType.Warning, False)

                Dim exNew As Exception = RDbAdapterUtils.ConvertDBException(connection, ex, "Unable to get records. ", Me.AdapterMetaData.AdapterType)
                Throw exNew
            Finally
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Returns the same result as GetRecordValues with the same arguments.
        ''' </summary>
        Public Overridable Function GetColumnValues(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal workingSelection As SqlBuilderColumnSelection, ByVal distinctSelection As SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal sortOrder As OrderBy, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer) As ArrayList Implements IRelationalDataAdapter.GetColumnValues
            filter = BaseFilter.CombineFilters(CompoundFilter.CompoundingOperators.And_Operator, join, filter)
            Dim records As ArrayList = GetRecordValues(table, requestedSelection, workingSelection, distinctSelection, Nothing, filter, groupBy, sortOrder, startIndex, count, totalCount, False)
            Return records
        End Function

        ''' <summary>
        ''' Expects the request to produce exactly one row. More than one throws; an empty list
        ''' makes records(0) raise ArgumentOutOfRangeException from ArrayList.
        ''' </summary>
        Public Overridable Function GetStatistic(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal workingSelection As SqlBuilderColumnSelection, ByVal distinctSelection As SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal sortOrder As OrderBy, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer) As RecordValue Implements IRelationalDataAdapter.GetStatistic
            filter = BaseFilter.CombineFilters(CompoundFilter.CompoundingOperators.And_Operator, join, filter)
            Dim records As ArrayList = GetRecordValues(table, requestedSelection, workingSelection, distinctSelection, Nothing, filter, groupBy, sortOrder, startIndex, count, totalCount, False)
            If (records.Count > 1) Then
                Throw New ArgumentOutOfRangeException("The statistics function should not returm more than one record.")
            End If
            Return CType(records(0), RecordValue)
        End Function

        ''' <summary>
        ''' Writes the first column of each matching row as one text line. Sorting is rejected.
        ''' startIndex and count only feed the paging check and the SingleRow choice; the query
        ''' itself has no row limit.
        ''' </summary>
        Public Overridable Function ExportRecordData(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal workingSelection As SqlBuilderColumnSelection, ByVal distinctSelection As SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal sortOrder As OrderBy, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer, ByVal format As String) As String Implements IRelationalDataAdapter.ExportRecordData
            filter = BaseFilter.CombineFilters(CompoundFilter.CompoundingOperators.And_Operator, join, filter)
            Dim connection As IDbConnection

            If table Is Nothing Then
                Throw New ArgumentNullException("table")
            End If
            If requestedSelection Is Nothing Then
                Throw New ArgumentNullException("selection")
            End If
            If Not sortOrder Is Nothing Then
                Throw New ArgumentException("Export does not support sorting.")
            End If

            Dim pageIndex As Integer = startIndex + 1
            ' Paging is refused only when a later start is combined with a count below
            ' MAX_BATCH_SIZE. A startIndex of 0 always passes.
            If pageIndex > 1 And count < BaseTable.MAX_BATCH_SIZE Then
                Throw New Exception("Export does not support paging.")
            End If

            Dim selectList As String = Nothing
            Dim whereClauseWithDefaultAlias As String = Nothing
            Dim fromClause As String = Nothing
            Dim tableJoins As TableJoinList = New TableJoinList()
            Dim whereClause As String = ""

            ' Create the where clause, adding additional table joins if necessary.
            Dim whereExpr As FilterExpression = Nothing

            If filter IsNot Nothing Then
                whereExpr = filter.ToSql(GenArgs, tableJoins)
                If Not whereExpr Is Nothing Then
                    whereClauseWithDefaultAlias = whereExpr.Expression
                    If whereClauseWithDefaultAlias IsNot Nothing AndAlso _
                       whereClauseWithDefaultAlias.Trim() <> "" Then
                        whereClause = "WHERE " + whereClauseWithDefaultAlias
                    End If
                End If
            End If

            selectList = RDbAdapterUtils.GenerateExportSelect(requestedSelection, tableJoins, GenArgs)

            fromClause = RDbAdapterUtils.EncodeFromClause(GenArgs, table)
            fromClause = RDbAdapterUtils.GenerateJoinedFromClause(fromClause, tableJoins, Me.AdapterMetaData.AdapterType)

            ' The first and last slots are filled with empty strings, leaving a plain SELECT list
            ' FROM joins WHERE filter.
            Dim sqlTemplate As String = "SELECT {0} {1} FROM {2} {3} {4} "
            Dim query As String = String.Format(sqlTemplate, "", selectList, fromClause, _
                                        whereClause, "")
            Dim reader As IDataReader = Nothing
            Dim exportBuilder As StringBuilder

            Try
                connection = SqlTransaction.GetExistingTransaction().GetADOConnectionByName(ConnectionName)
                Dim trans As IDbTransaction = SqlTransaction.GetExistingTransaction().GetADOTransaction(connection, True)

                Dim command As IDbCommand = SqlProvider.GetCommand(Nothing, connection)
                command.Transaction = trans
                command.CommandText = query
                SqlProvider.SubstituteParameterNames(command)

                Dim behavior As CommandBehavior = CommandBehavior.SingleResult Or _
                                    CommandBehavior.SequentialAccess
                If count < 2 Then
                    behavior = behavior Or CommandBehavior.SingleRow
                End If

                reader = SqlTransaction.ExecuteReader(command, behavior)

                exportBuilder = New StringBuilder()
                While reader.Read()
                    ' Only column 0 is written. A DBNull value appends an empty string, and no
                    ' rows yields "".
                    exportBuilder.Append(reader(0))
                    exportBuilder.Append(ControlChars.NewLine)
                End While

                Return exportBuilder.ToString()

            Catch ex As Exception
                Dim msg As String = String.Format("Error in {0}.ExportRecordValues()" & ControlChars.NewLine & "Query: {1}", Me.GetType.ToString, query)

                MiscUtils.LogApplicationEvent(msg & ControlChars.NewLine & ex.ToString, EventLogEntryType.Warning, False)

                Dim exNew As Exception = RDbAdapterUtils.ConvertDBException(connection, ex, "Unable to Export records. ", Me.AdapterMetaData.AdapterType)

                Throw exNew
            Finally
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                End If
            End Try
        End Function

#End Region

#Region " RecordValue related update methods "
        ''' <summary>
        ''' Inserts the record and returns its key: sequence-filled identity key values are read
        ''' back from the command, and the other primary key values come from recVal. Returns
        ''' Nothing when no key element was collected or the key IsNull.
        ''' </summary>
        Public Overridable Function InsertRecord(ByVal table As TableDefinition, _
                                                 ByVal recVal As RecordValue, _
                                                 ByVal columnsChanged() As Boolean) As KeyValue Implements IRelationalDataAdapter.InsertRecord
            Dim sql As String = ""
            Dim connection As IDbConnection
            Dim reader As IDataReader = Nothing

            '' Create the metadata
            '' Create the insert
            Try
                Dim tempKeyValue As KeyValue = Nothing
                connection = SqlTransaction.GetExistingTransaction().GetADOConnectionByName(ConnectionName)
                Dim trans As IDbTransaction = SqlTransaction.GetExistingTransaction().GetADOTransaction(connection, True)

                Dim command As IDbCommand = SqlProvider.GetCommand(Nothing, connection)
                command.Transaction = trans

                Dim isIdentitiesAdded As Boolean = False
                RDbAdapterUtils.EncodeSQLInsert(command, connection, table, recVal, columnsChanged, GenArgs, isIdentitiesAdded)
                ' The SQL is captured before parameter names are substituted; that text is what
                ' the error log shows.
                sql = command.CommandText
                SqlProvider.SubstituteParameterNames(command)
                SqlTransaction.ExecuteNonQuery(command)
                Dim col As BaseColumn
                For Each col In table.ColumnList
                    If col.IsPrimaryKeyElement AndAlso col.IsIdentity Then
                        ' if the column has default value of sequencename.nextval, then sql oracle generates the identity 
                        ' new value from sequence..In this case, we need to get the non null value that is put in the command from 
                        ' sql oracle, after executing the non query 
                        If (Not IsNothing(col.DatabaseDefaultValue)) AndAlso StringUtils.InvariantLCase(col.DatabaseDefaultValue).EndsWith(".nextval") Then
                            ' The parameter name is rebuilt from the prefix, the column's internal
                            ' name and its index in ColumnList, so it has to match the name the
                            ' insert encoder gave it. The default value is lower-cased first, so
                            ' "SEQ.NEXTVAL" matches as well.
                            Dim parametername As String = RDbAdapterUtils.GetSqlParameterPrefix(Me.AdapterMetaData.AdapterType, False) & _
                                   RDbAdapterUtils.GetSqlParameterName(col.InternalName, table.ColumnList.IndexOf(col), Me.AdapterMetaData.AdapterType)
                            Dim param As IDataParameter
                            param = CType(command.Parameters(parametername), IDataParameter)
                            If Not IsNothing(param) Then
                                Dim parammvalue As Object
                                parammvalue = param.Value
                                If tempKeyValue Is Nothing Then
                                    tempKeyValue = New KeyValue()
                                End If
                                tempKeyValue.AddElement(col, col.ParseDatabaseValue(parammvalue))
                            End If
                        End If
                    End If
                Next
                ' Primary key columns whose value in recVal is Nothing are left out of the
                ' returned key.
                If table.IsHasPrimaryKey Then
                    Dim colTemp As BaseColumn
                    For Each colTemp In table.PrimaryKey.Columns
                        Dim idx As Integer = table.ColumnList.IndexOf(colTemp)
                        If Not IsNothing(recVal.ColumnValues(idx)) Then

                            If (tempKeyValue Is Nothing) Then
                                tempKeyValue = New KeyValue()
                            End If
                            tempKeyValue.AddElement(colTemp, recVal.ColumnValues(idx))
                        End If
                    Next
                End If
                If (tempKeyValue Is Nothing) OrElse tempKeyValue.IsNull Then
                    Return Nothing
                Else
                    Return tempKeyValue
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("Error in {0}.InsertRecord()" & ControlChars.NewLine & "Query: {1}", Me.GetType.ToString, sql)

                MiscUtils.LogApplicationEvent(msg & ControlChars.NewLine & ex.ToString, EventLogEntryType.Warning, False)

                Dim exNew As Exception = RDbAdapterUtils.ConvertDBException(connection, ex, "Unable to create record. ", Me.AdapterMetaData.AdapterType)
                Throw exNew
            Finally
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Updates the record identified by recordId in the current transaction. Zero affected rows
        ''' is not treated as an error.
        ''' </summary>
        Public Overridable Sub UpdateRecord(ByVal table As TableDefinition, _
                                            ByVal recordId As KeyValue, ByVal recValue As RecordValue, _
                                            ByVal columnsChanged() As Boolean) Implements IRelationalDataAdapter.UpdateRecord
            Dim sql As String = ""
            Dim connection As IDbConnection
            Try
                connection = SqlTransaction.GetExistingTransaction().GetADOConnectionByName(ConnectionName)
                Dim trans As IDbTransaction = SqlTransaction.GetExistingTransaction().GetADOTransaction(connection, True)

                Dim command As IDbCommand = SqlProvider.GetCommand(Nothing, connection)
                command.Transaction = trans

                RDbAdapterUtils.EncodeSQLUpdate(command, connection, table, recordId, recValue, columnsChanged, GenArgs)
                sql = command.CommandText
                SqlProvider.SubstituteParameterNames(command)
                Dim updatedRows As Integer = SqlTransaction.ExecuteNonQuery(command)
                ' When this is thrown, the rows are already changed in the transaction; nothing in
                ' this method rolls them back.
                If updatedRows > 1 Then
                    Throw New ArgumentOutOfRangeException("Multiple records got updated instead of one record updated.")
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("Error in {0}.UpdateRecord()" & ControlChars.NewLine & "Query: {1}", Me.GetType.ToString, sql)

                MiscUtils.LogApplicationEvent(msg & ControlChars.NewLine & ex.ToString, EventLogEntryType.Warning, False)

                Dim exNew As Exception = RDbAdapterUtils.ConvertDBException(connection, ex, "Unable to update record. ", Me.AdapterMetaData.AdapterType)
                Throw exNew
            End Try
        End Sub

        ''' <summary>
        ''' Deletes every record matching the filter in one statement. Only startIndex 0 with a
        ''' count of at least MAX_BATCH_SIZE is accepted, and sortOrder must be Nothing. totalCount
        ''' receives the number of rows deleted.
        ''' </summary>
        Public Overridable Sub DeleteRecords(ByVal table As TableDefinition, _
                                              ByVal filter As BaseFilter, _
                                              ByVal sortOrder As OrderBy, _
                                              ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer) Implements IRelationalDataAdapter.DeleteRecords
            Dim pageIndex As Integer = startIndex + 1
            If pageIndex < 1 Then
                Throw New ArgumentOutOfRangeException("pageIndex", pageIndex, Nothing)
            End If
            If count < 1 Then
                Throw New ArgumentOutOfRangeException("count", count, Nothing)
            End If

            If pageIndex > 1 OrElse count < BaseTable.MAX_BATCH_SIZE Then
                Throw New InvalidOperationException("Paging is not supported in DeleteRecords")
            End If

            If Not (IsNothing(sortOrder)) Then
                Throw New InvalidOperationException("Sorting is not supported in DeleteRecords")
            End If

            Dim connection As IDbConnection
            Dim reader As IDataReader = Nothing
            Dim query As String = ""
            Try
                connection = SqlTransaction.GetExistingTransaction().GetADOConnectionByName(ConnectionName)
                Dim trans As IDbTransaction = SqlTransaction.GetExistingTransaction().GetADOTransaction(connection, True)

                Dim command As IDbCommand = SqlProvider.GetCommand(Nothing, connection)
                command.Transaction = trans
                query = RDbAdapterUtils.EncodeDeleteQuery(table, filter, GenArgs)
                command.CommandText = query
                SqlProvider.SubstituteParameterNames(command)

                ' The delete runs through ExecuteReader so that RecordsAffected on the reader
                ' reports the number of deleted rows.
                reader = SqlTransaction.ExecuteReader(command, _
                                                      CommandBehavior.SequentialAccess Or _
                                                      CommandBehavior.SingleResult Or _
                                                      CommandBehavior.SingleRow _
                                                      )
                totalCount = reader.RecordsAffected
                Return

            Catch ex As Exception
                Dim msg As String = String.Format("Error in {0}.DeleteRecords()" & ControlChars.NewLine & "Query: {1}", Me.GetType.ToString, query)

                MiscUtils.LogApplicationEvent(msg & ControlChars.NewLine & ex.ToString, EventLogEntryType.Warning, False)

                Dim exNew As Exception = RDbAdapterUtils.ConvertDBException(connection, ex, "Unable to update record. ", Me.AdapterMetaData.AdapterType)
                Throw exNew
            Finally
                If Not reader Is Nothing Then
                    reader.Close()
                End If
            End Try

        End Sub
#End Region

#Region " GeneratePagingQuery "

        ''''' <exclude />
        Protected Function GeneratePagingQuery(ByVal outerSelectClause As String, ByVal innerSelectClause As String, _
                                ByVal distinctClause As Boolean, ByVal fromClause As String, _
                                ByVal whereClause As String, ByVal orderByClause As String, _
                                ByVal subQueryAlias As String, ByVal startIndex As Integer, _
                                ByVal count As Integer) As String

            ' startIndex here is the 1-based first row number and count the number of rows on the
            ' page, as passed from GetRecordValuesEx (pageIndex and pageSize).
            Dim innerSql As String = ""

            Dim distinctSql As String = ""
            If distinctClause Then
                distinctSql = "DISTINCT"
            End If

            Dim subQueryRownumAlias As String
            subQueryRownumAlias = RDbAdapterUtils.EncodeIdentifier(SQLRownumAlias, Me.AdapterMetaData.AdapterType)

            Dim outerSelect As String
            outerSelect = String.Format(SQLRownumClause, outerSelectClause, subQueryRownumAlias)

            Dim rownumWhereClause As String
            ' Oracle numbers ROWNUM as rows leave a query level, before that level's ORDER BY, and
            ' a ROWNUM filter above 1 at the same level matches nothing. The sorted query is
            ' therefore wrapped twice: the middle level numbers the already sorted rows, and the
            ' outer level filters on that number under an alias. With startIndex 21 and count 10
            ' this yields ">= 21 AND < 31", the rows 21 to 30; the range is half open.
            rownumWhereClause = String.Concat("WHERE ", subQueryRownumAlias, " >= ", startIndex, " AND ", subQueryRownumAlias, " < ", startIndex + count)

            Dim orderBy As String
            orderBy = "ORDER BY " & RDbAdapterUtils.EncodeIdentifier(SQLRownumAlias, Me.AdapterMetaData.AdapterType)

            Dim where As String
            Dim order As String
            where = whereClause

            ' The WHERE and ORDER BY keywords are added only when the clause text is non-blank, so
            ' an absent filter or sort leaves its slot empty.
            If Not where Is Nothing AndAlso where.Trim() <> "" Then
                where = "WHERE " & where
            End If

            order = orderByClause
            If Not order Is Nothing AndAlso order.Trim() <> "" Then
                order = "ORDER BY " & order
            End If

            Const innerSqlTemplate As String = "SELECT {0} {1} FROM {2} {3} {4} "

            innerSql = String.Format(innerSqlTemplate, distinctSql, innerSelectClause, fromClause, where, order)

            Const subQuerySqlTemplate As String = "SELECT {0} {1} FROM ( {2} ) {3} {4} {5}"

            ' Both wrapping levels are aliased with subQueryAlias, the alias the outer select
            ' clause is qualified with in GetRecordValuesEx, so the same clause text serves at
            ' both levels.
            innerSql = String.Format(subQuerySqlTemplate, "", outerSelect, innerSql, subQueryAlias, "", "")

            Const outerSqlTemplate As String = "SELECT {0} {1} FROM ( {2} ) {3} {4} {5}"

            ' Without this final ORDER BY on the row number, the outer filter gives no guaranteed
            ' row order, so the page could come back shuffled.
            innerSql = String.Format(outerSqlTemplate, "", outerSelectClause, innerSql, subQueryAlias, rownumWhereClause, orderBy)

            Return innerSql
        End Function

#End Region

    End Class

End Namespace
