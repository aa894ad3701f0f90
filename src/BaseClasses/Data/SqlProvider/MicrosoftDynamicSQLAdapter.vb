Imports System.Text
Imports BaseClasses.Data
Imports BaseClasses.Utils

Namespace BaseClasses.Data.SqlProvider
    ''' <summary>
    ''' Dynamic SQL adapter for SQL Server (and, through its subclasses, MySQL): each call builds
    ''' SQL text through GenArgs and runs it on the current transaction's connection for
    ''' ConnectionName. The dialect comes from RDbAdapterUtils, keyed on AdapterMetaData.AdapterType.
    ''' </summary>
    Public Class MicrosoftDynamicSQLAdapter
        Implements IRelationalDataAdapter

        ''' <summary>
        ''' The name of the row-number column of the paging query. MakeObjects skips a first column
        ''' whose name starts with it.
        ''' </summary>
        Protected Const SQLRowNumberAlias As String = "IS_ROWNUM_COL"

        ''' <summary>
        ''' GetCommand asks the current transaction for the connection of this name on every call,
        ''' so a new value applies to all later calls.
        ''' </summary>
        Private _ConnectionName As String
        ''' <summary>
        ''' Built once in Initialize and reused by every query this adapter generates.
        ''' </summary>
        Private _GenArgs As SqlGenerationArgs
        ''' <summary>
        ''' Its AdapterType picks the SQL dialect in every RDbAdapterUtils call and the Access
        ''' branches in GetRecordValues and GeneratePagingQuery.
        ''' </summary>
        Private _AdapterMetaData As AdapterMetaData
        ''' <summary>
        ''' This class only stores the flag; the shown code never reads it outside the property.
        ''' </summary>
        Private _DisableStoredProcedures As Boolean

#Region " Constructors "

        ''' <summary>
        ''' Initialize must run before any query, because GenArgs and AdapterMetaData stay Nothing
        ''' until it has.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Initialize()
        End Sub

        ''' <summary>
        ''' Provides the metadata and the SqlGenerationArgs, which carry this adapter and the encoder
        ''' into every ToSql and Resolve call.
        ''' </summary>
        Protected Sub Initialize()
            _GenArgs = New SqlGenerationArgs()
            ' The generation args point back at this adapter, so every ToSql and Resolve call
            ' receives the adapter that started it.
            _GenArgs.Adapter = Me
            _GenArgs.Encoder = New SqlFragmentEncoder()

            _AdapterMetaData = New AdapterMetaData()
            ' SQL Server is the default dialect; an adapter for another dialect has to change
            ' AdapterType after this runs.
            _AdapterMetaData.AdapterType = AdapterMetaData.SQLAdapterType.SQLServer
            _AdapterMetaData.SQLGeneration = AdapterMetaData.SQLGenerationType.Inline
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' Read afresh by GetCommand for each statement, not cached with the connection.
        ''' </summary>
        Public Overridable Property ConnectionName() As String Implements IRelationalDataAdapter.ConnectionName
            Get
                Return _ConnectionName
            End Get
            Set(ByVal Value As String)
                _ConnectionName = Value
            End Set
        End Property

        ''' <summary>
        ''' The same instance is returned for the adapter's whole life, so a change made to it
        ''' affects all later SQL.
        ''' </summary>
        Public Overridable ReadOnly Property AdapterMetaData() As AdapterMetaData Implements IRelationalDataAdapter.AdapterMetaData
            Get
                Return _AdapterMetaData
            End Get
        End Property

        Protected Overridable ReadOnly Property GenArgs() As SqlGenerationArgs
            Get
                Return _GenArgs
            End Get
        End Property

        ''' <summary>
        ''' When True, a stored-procedure subclass hands every call to this dynamic SQL code.
        ''' </summary>
        Public Property DisableStoredProcedures() As Boolean
            Get
                Return _DisableStoredProcedures
            End Get
            Set(ByVal value As Boolean)
                _DisableStoredProcedures = value
            End Set
        End Property

#End Region

#Region " Select methods "

        ''' <summary>
        ''' Counts the matching rows. The filter, join and selection are turned into SQL first,
        ''' since they can add joins.
        ''' </summary>
        Public Overridable Function GetCount(ByVal table As TableDefinition, ByVal distinctSelection As SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal filter As BaseFilter) As Long Implements IRelationalDataAdapter.GetCount
            ' The query is built outside the Try, so a failure while generating it propagates as
            ' thrown, without logging or conversion.
            Dim countQuery As String = GetCountQuery(table, distinctSelection, join, filter)
            ' Filled in ByRef by GetCommand, so LogAndConvert gets the connection whenever
            ' GetCommand got that far, and Nothing otherwise.
            Dim connection As IDbConnection = Nothing
            Dim reader As IDataReader = Nothing
            Try
                Dim command As IDbCommand = GetCommand(connection, False)
                command.CommandText = countQuery

                Dim totalItems As Integer = 0
                ' SingleRow and SequentialAccess suit a reader from which exactly one value of one
                ' row is read.
                Dim behavior As CommandBehavior = CommandBehavior.SingleResult Or CommandBehavior.SingleRow Or CommandBehavior.SequentialAccess
                reader = SqlTransaction.ExecuteReader(command, behavior)
                ' A result with no row leaves the count at 0.
                If reader.Read() Then
                    Dim value As Object = reader.GetValue(0)
                    ' A null count is not treated as 0: the exception lands in the Catch below and
                    ' is converted there like any database error.
                    If IsDBNull(value) OrElse IsNothing(value) Then
                        Throw New Exception("The totalItems count was Nothing.")
                    End If
                    ' CType to Integer throws OverflowException for a count above
                    ' Integer.MaxValue, which also ends in the Catch, even though the function
                    ' returns Long.
                    totalItems = CType(value, Integer)
                End If
                Return totalItems
            Catch ex As Exception
                Throw LogAndConvert(ex, "GetCount", countQuery, connection, "")
            Finally
                ' Only the reader is closed; the connection came from the current transaction and
                ' is left open for it.
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Reads one page (startIndex is 0-based, count rows) of the matching records; totalCount
        ''' receives the number of all matching records.
        ''' </summary>
        Public Overridable Function GetRecordValues(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal workingSelection As SqlBuilderColumnSelection, ByVal distinctSelection As SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal sortOrder As OrderBy, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer, ByVal fromDataSource As Boolean) As ArrayList Implements IRelationalDataAdapter.GetRecordValues
            ' Missing selections are filled in so the calls below get objects. With no working
            ' selection, the requested columns are also the working columns.
            If distinctSelection Is Nothing Then distinctSelection = New SqlBuilderColumnSelection(False, False)
            If workingSelection Is Nothing Then workingSelection = requestedSelection
            ' The count runs as its own query before the page is read, and its result bounds the
            ' page.
            totalCount = CInt(GetCount(table, distinctSelection, join, filter))
            ' With 25 matching rows, a startIndex of 30 or a count of 0 returns an empty list
            ' without running the paging query.
            If totalCount = 0 OrElse count < 1 OrElse startIndex >= totalCount Then
                Return New ArrayList(0)
            End If

            ' With 25 rows, startIndex 20 and count 10, pageSize is Min(5, 10) = 5, so the query
            ' never asks past the last row.
            Dim pageSize As Integer = Math.Min(totalCount - startIndex, count)
            Dim pagingQuery As String = GetRecordValuesQuery(table, requestedSelection, workingSelection, distinctSelection, join, filter, groupBy, sortOrder, startIndex, pageSize)
            ' Access's page starts at the first row (GeneratePagingQuery): the rows before it are skipped.
            Dim skippedRows As Integer = If(Me.AdapterMetaData.AdapterType = AdapterMetaData.SQLAdapterType.Access, startIndex, 0)

            Dim reader As IDataReader = Nothing
            Dim connection As IDbConnection = Nothing
            Try
                Dim command As IDbCommand = GetCommand(connection, False)
                command.CommandText = pagingQuery

                Dim behavior As CommandBehavior = CommandBehavior.SingleResult Or CommandBehavior.SequentialAccess
                ' The SingleRow hint is added only when one row is wanted and none is skipped
                ' first; skipped rows mean the reader has to return more than one.
                If count < 2 AndAlso skippedRows = 0 Then
                    behavior = behavior Or CommandBehavior.SingleRow
                End If
                reader = SqlTransaction.ExecuteReader(command, behavior)
                ' Each Read moves past one row that comes before the page.
                For skipped As Integer = 1 To skippedRows
                    reader.Read()
                Next

                ' The initial capacity is capped so that a large count does not preallocate a
                ' large list before any row arrives.
                Dim records As ArrayList = New ArrayList(Math.Min(pageSize, RDbAdapterUtils.MAX_INITIAL_RESULTLIST_ALLOCATION))
                ' Reads at most pageSize rows and shapes each into a RecordValue following
                ' requestedSelection, whose columns the outer paging query selects in that order.
                RDbAdapterUtils.MakeObjects(requestedSelection, reader, records, pageSize)
                Return records
            Catch ex As Exception
                Throw LogAndConvert(ex, "GetRecordValues", pagingQuery, connection, "Unable to get records. ")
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
            ' GetRecordValues never reads fromDataSource, so the False passed here changes
            ' nothing.
            Return GetRecordValues(table, requestedSelection, workingSelection, distinctSelection, join, filter, groupBy, sortOrder, startIndex, count, totalCount, False)
        End Function

        ''' <summary>
        ''' Reads the one row of aggregate values the requested selection asks for. With no row, a
        ''' record with one null value is returned.
        ''' </summary>
        Public Overridable Function GetStatistic(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal workingSelection As SqlBuilderColumnSelection, ByVal distinctSelection As SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal sortOrder As OrderBy, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer) As RecordValue Implements IRelationalDataAdapter.GetStatistic
            ' The WHERE clause is built first because the filters can add joins, and tableJoins
            ' must hold them before the FROM clause is generated.
            Dim tableJoins As New TableJoinList()
            Dim whereClause As String = GetWhereClause(join, filter, tableJoins)
            ' The select clause is generated from a clone, while MakeObjects below still receives
            ' requestedSelection to shape the record.
            Dim selection As SqlBuilderColumnSelection = CType(requestedSelection.Clone(), SqlBuilderColumnSelection)
            Dim selectClause As String = selection.ToSql(GenArgs, tableJoins)
            Dim fromClause As String = RDbAdapterUtils.EncodeFromClause(GenArgs, table)
            fromClause = RDbAdapterUtils.GenerateJoinedFromClause(fromClause, tableJoins, Me.AdapterMetaData.AdapterType)
            ' There is no GROUP BY, ORDER BY or paging: groupBy, sortOrder, startIndex, count,
            ' workingSelection and distinctSelection are not used.
            Dim query As String = String.Format("SELECT {0} FROM {1} {2}", selectClause, fromClause, WhereKeyword(whereClause))

            Dim reader As IDataReader = Nothing
            Dim connection As IDbConnection = Nothing
            Try
                Dim command As IDbCommand = GetCommand(connection, False)
                command.CommandText = query
                reader = SqlTransaction.ExecuteReader(command, CommandBehavior.SingleResult Or CommandBehavior.SingleRow Or CommandBehavior.SequentialAccess)
                Dim recVals As New ArrayList(1)
                ' At most one row is read, the single row of aggregates.
                RDbAdapterUtils.MakeObjects(requestedSelection, reader, recVals, 1)
                If recVals.Count = 0 Then
                    ' The fallback holds one null ColumnValue however many columns were selected,
                    ' so callers reading more than the first value must allow for that.
                    recVals.Add(New RecordValue(New ColumnValue() {New ColumnValue(Nothing)}, Nothing))
                End If
                ' totalCount is always 1, including when the fallback record is returned.
                totalCount = 1
                Return CType(recVals(0), RecordValue)
            Catch ex As Exception
                Throw LogAndConvert(ex, "GetStatistic", query, connection, "")
            Finally
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Writes each matching row as one text line of list-separated values (the caller,
        ''' BaseTable.ExportRecordData, puts the title line before them). Sorting and paging are not supported.
        ''' </summary>
        Public Overridable Function ExportRecordData(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal workingSelection As SqlBuilderColumnSelection, ByVal distinctSelection As SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal sortOrder As OrderBy, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer, ByVal format As String) As String Implements IRelationalDataAdapter.ExportRecordData
            If table Is Nothing Then
                Throw New ArgumentNullException("table")
            End If
            If requestedSelection Is Nothing Then
                Throw New ArgumentNullException("selection")
            End If
            ' An OrderBy with no items counts as no sort and is accepted.
            If Not sortOrder Is Nothing AndAlso sortOrder.Items.Length > 0 Then
                Throw New ArgumentException("Export does not support sorting.")
            End If
            ' A startIndex above 0 passes when count is at least MAX_BATCH_SIZE, but the query
            ' below ignores startIndex and count and exports every matching row.
            If startIndex > 0 AndAlso count < BaseTable.MAX_BATCH_SIZE Then
                Throw New Exception("Export does not support paging.")
            End If

            Dim tableJoins As New TableJoinList()
            Dim whereClause As String = GetWhereClause(join, filter, tableJoins)
            ' GetExportSelect returns one expression per row that already joins the columns, so
            ' reader(0) below is the whole text line.
            Dim selectList As String = GetExportSelect(requestedSelection, tableJoins)
            Dim fromClause As String = RDbAdapterUtils.EncodeFromClause(GenArgs, table)
            fromClause = RDbAdapterUtils.GenerateJoinedFromClause(fromClause, tableJoins, Me.AdapterMetaData.AdapterType)
            Dim query As String = String.Format("SELECT {0} FROM {1} {2} ", selectList, fromClause, WhereKeyword(whereClause))

            Dim reader As IDataReader = Nothing
            Dim connection As IDbConnection = Nothing
            Try
                Dim command As IDbCommand = GetCommand(connection, False)
                command.CommandText = query
                ' There is no SingleRow hint, since the export reads every row.
                reader = SqlTransaction.ExecuteReader(command, CommandBehavior.SingleResult Or CommandBehavior.SequentialAccess)

                Dim exportBuilder As New StringBuilder()
                totalCount = 0
                While reader.Read()
                    ' A null line value is appended as DBNull's text, the empty string, so the
                    ' line still ends with a newline.
                    exportBuilder.Append(reader(0))
                    exportBuilder.Append(ControlChars.NewLine)
                    ' totalCount ends as the number of lines written; whatever the caller passed
                    ' in is overwritten.
                    totalCount += 1
                End While
                Return exportBuilder.ToString()
            Catch ex As Exception
                Throw LogAndConvert(ex, "ExportRecordData", query, connection, "Unable to Export records. ")
            Finally
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                End If
            End Try
        End Function

#End Region

#Region " RecordValue related update methods "

        ''' <summary>
        ''' Inserts the record and returns its key: an identity value is read back on the same
        ''' connection (over SqlClient by the insert's own command, see EncodeInsert), and the other
        ''' primary key values come from recVal. Returns Nothing when no key element was collected.
        ''' </summary>
        Public Overridable Function InsertRecord(ByVal table As TableDefinition, ByVal recVal As RecordValue, ByVal columnsChanged() As Boolean) As KeyValue Implements IRelationalDataAdapter.InsertRecord
            ' Initialised so the log gets an empty query when GetCommand or EncodeInsert fails
            ' before the text exists.
            Dim sql As String = ""
            Dim connection As IDbConnection = Nothing
            Try
                ' Write methods pass True so that GetADOTransaction is asked for a transaction;
                ' read methods pass False.
                Dim command As IDbCommand = GetCommand(connection, True)
                Dim hasIdentityColumn As Boolean = EncodeInsert(command, connection, table, recVal, columnsChanged)
                sql = command.CommandText
                ' This test matches the exact text that EncodeInsert appends, so the two must
                ' change together.
                Dim identityInBatch As Boolean = sql.EndsWith("SELECT SCOPE_IDENTITY()", StringComparison.InvariantCulture)

                Dim outputValue As Object = Nothing
                Dim identityValue As Object = Nothing
                ' When the INSERT has an OUTPUT INSERTED clause, its scalar result is kept as
                ' outputValue, which the key loop below uses for a Unique_Identifier column.
                If sql.IndexOf("OUTPUT INSERTED.", StringComparison.InvariantCulture) >= 0 Then
                    outputValue = command.ExecuteScalar()
                ElseIf identityInBatch Then
                    identityValue = command.ExecuteScalar()
                Else
                    SqlTransaction.ExecuteNonQuery(command)
                End If

                ' Other providers fetch the identity with a second command on the same connection
                ' and transaction, in SQL from EncodeGetSQLIdentity for the adapter type.
                If hasIdentityColumn AndAlso Not identityInBatch Then
                    Dim identityCommand As IDbCommand = GetCommand(connection, True)
                    identityCommand.CommandText = RDbAdapterUtils.EncodeGetSQLIdentity(Me.AdapterMetaData.AdapterType, connection)
                    identityValue = identityCommand.ExecuteScalar()
                End If

                Dim key As KeyValue = Nothing
                ' For each primary key column, an identity column takes the non-null identity
                ' value; otherwise a Unique_Identifier column takes the non-null OUTPUT value;
                ' otherwise the value comes from recVal at the column's ColumnList index. For
                ' example, with a key (Id identity, Region), Id comes from the identity and Region
                ' from recVal.
                If table.IsHasPrimaryKey Then
                    For Each col As BaseColumn In table.PrimaryKey.Columns
                        Dim value As ColumnValue = Nothing
                        If col.IsIdentity AndAlso Not IsNothing(identityValue) AndAlso Not IsDBNull(identityValue) Then
                            value = col.ParseDatabaseValue(identityValue)
                        ElseIf Not IsNothing(outputValue) AndAlso Not IsDBNull(outputValue) AndAlso col.ColumnType = BaseColumn.ColumnTypes.Unique_Identifier Then
                            value = col.ParseDatabaseValue(outputValue)
                        Else
                            value = recVal.ColumnValues(table.ColumnList.IndexOf(col))
                        End If
                        ' A column whose value is Nothing is left out, so the key can hold fewer
                        ' elements than the primary key has.
                        If Not IsNothing(value) Then
                            If key Is Nothing Then key = New KeyValue()
                            key.AddElement(col, value)
                        End If
                    Next
                End If
                ' A key with no elements, or one whose IsNull is True, gives Nothing instead of a
                ' KeyValue.
                If key Is Nothing OrElse key.IsNull Then
                    Return Nothing
                End If
                Return key
            Catch ex As Exception
                Throw LogAndConvert(ex, "InsertRecord", sql, connection, "Unable to create record. ")
            End Try
        End Function

        ''' <summary>
        ''' Writes the INSERT of recVal into command; True when the table has an identity column.
        ''' SqlClient runs a parameterised command through sp_executesql, a batch of its own, so the
        ''' SCOPE_IDENTITY() of a second command is NULL: over SqlClient the INSERT selects it itself.
        ''' </summary>
        Protected Function EncodeInsert(ByVal command As IDbCommand, ByVal connection As IDbConnection, ByVal table As TableDefinition, ByVal recVal As RecordValue, ByVal columnsChanged() As Boolean) As Boolean
            Dim hasIdentityColumn As Boolean = False
            ' EncodeSQLInsert fills command and sets hasIdentityColumn ByRef.
            RDbAdapterUtils.EncodeSQLInsert(command, connection, table, recVal, columnsChanged, GenArgs, hasIdentityColumn)
            ' Only SqlClient connections get the identity inside the INSERT batch; other providers
            ' get it from InsertRecord's second command.
            If hasIdentityColumn AndAlso TypeOf connection Is System.Data.SqlClient.SqlConnection Then
                command.CommandText &= "; SELECT SCOPE_IDENTITY()"
            End If
            Return hasIdentityColumn
        End Function

        ''' <summary>
        ''' Updates the record identified by recordId. Zero affected rows is not an error; more
        ''' than one is.
        ''' </summary>
        Public Overridable Sub UpdateRecord(ByVal table As TableDefinition, ByVal recordId As KeyValue, ByVal recValue As RecordValue, ByVal columnsChanged() As Boolean) Implements IRelationalDataAdapter.UpdateRecord
            Dim sql As String = ""
            Dim connection As IDbConnection = Nothing
            Try
                Dim command As IDbCommand = GetCommand(connection, True)
                RDbAdapterUtils.EncodeSQLUpdate(command, connection, table, recordId, recValue, columnsChanged, GenArgs)
                sql = command.CommandText
                ' Zero rows, when no record matches recordId, returns without error.
                Dim updatedRows As Integer = SqlTransaction.ExecuteNonQuery(command)
                If updatedRows > 1 Then
                    ' The UPDATE has already run when this throws. The Catch converts the
                    ' exception, and undoing the change is left to the transaction GetCommand
                    ' joined.
                    Throw New ArgumentOutOfRangeException("Multiple records got updated instead of one record updated.")
                End If
            Catch ex As Exception
                Throw LogAndConvert(ex, "UpdateRecord", sql, connection, "Unable to update record. ")
            End Try
        End Sub

        ''' <summary>
        ''' Deletes every record matching the filter in one statement. Only startIndex 0 with a
        ''' count of at least MAX_BATCH_SIZE is accepted, with no sort. totalCount receives the number
        ''' of rows deleted.
        ''' </summary>
        Public Overridable Sub DeleteRecords(ByVal table As TableDefinition, ByVal filter As BaseFilter, ByVal sortOrder As OrderBy, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer) Implements IRelationalDataAdapter.DeleteRecords
            ' Arguments are checked before any connection is opened.
            If startIndex < 0 Then
                Throw New ArgumentOutOfRangeException("startIndex", startIndex, Nothing)
            End If
            If count < 1 Then
                Throw New ArgumentOutOfRangeException("count", count, Nothing)
            End If
            ' For example, startIndex 0 with count MAX_BATCH_SIZE passes, and startIndex 0 with
            ' count 10 throws; a count this large means every match is deleted.
            If startIndex > 0 OrElse count < BaseTable.MAX_BATCH_SIZE Then
                Throw New InvalidOperationException("Paging is not supported in DeleteRecords")
            End If
            If Not sortOrder Is Nothing AndAlso sortOrder.Items.Length > 0 Then
                Throw New InvalidOperationException("Sorting is not supported in DeleteRecords")
            End If

            Dim query As String = ""
            Dim connection As IDbConnection = Nothing
            Try
                Dim command As IDbCommand = GetCommand(connection, True)
                ' Only the filter reaches the DELETE; there is no join argument.
                query = RDbAdapterUtils.EncodeDeleteQuery(table, filter, GenArgs)
                command.CommandText = query
                ' The number of rows the provider reports as affected becomes totalCount.
                totalCount = SqlTransaction.ExecuteNonQuery(command)
            Catch ex As Exception
                Throw LogAndConvert(ex, "DeleteRecords", query, connection, "Unable to delete records. ")
            End Try
        End Sub

#End Region

#Region " SQL generation "

        ''' <summary>
        ''' The count query for the filter, the join and, for a DISTINCT selection, the distinct
        ''' columns.
        ''' </summary>
        Protected Overridable Function GetCountQuery(ByVal table As TableDefinition, ByVal selection As SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal filter As BaseFilter) As String
            Dim tableJoins As New TableJoinList()
            Dim whereClause As String = GetWhereClause(join, filter, tableJoins)
            ' The same alias is encoded as the identifier that EncodeCountQuery receives as its
            ' count column.
            Dim subQueryAlias As String = RDbAdapterUtils.GetSubQueryAlias(table, Me.AdapterMetaData.AdapterType)
            Dim countColumn As String = RDbAdapterUtils.EncodeIdentifier(subQueryAlias, Me.AdapterMetaData.AdapterType)
            Dim distinctClause As Boolean = False
            Dim innerSelectClause As String = ""

            If Not selection Is Nothing AndAlso selection.Items.Length > 0 Then
                ' The selection is cloned and resolved against tableJoins, which can add joins the
                ' FROM clause must include.
                Dim requestedSelection As SqlBuilderColumnSelection = CType(CType(selection.Clone(), SqlBuilderColumnSelection).Resolve(GenArgs, tableJoins), SqlBuilderColumnSelection)
                ' Aggregate operations are removed, so the inner select lists plain columns and
                ' the outer query does the counting.
                requestedSelection.SetAllStatisticsOperations(SqlBuilderColumnOperation.OperationType.None)
                ' DISTINCT is dropped when SelectedColumnsDistinct finds that the original
                ' selection under this filter already gives distinct rows, so a plain count gives
                ' the same number.
                If requestedSelection.IsDistinct AndAlso RDbAdapterUtils.SelectedColumnsDistinct(table, selection, filter) Then
                    requestedSelection.IsDistinct = False
                End If
                Dim columnIndex As Integer = 1
                For Each col As SqlBuilderColumnOperation In requestedSelection.Items
                    If col.AliasInfo Is Nothing Then
                        col.AliasInfo = New IdentifierAliasInfo()
                    End If
                    col.AliasInfo.ColumnOutputAlias = RDbAdapterUtils.GetColumnAlias(columnIndex)
                Next
                ' The select text is generated only after the output aliases are set, so it
                ' carries them.
                innerSelectClause = requestedSelection.ToSql(GenArgs, tableJoins)
                ' Tells EncodeCountQuery whether to count distinct rows of the inner select.
                distinctClause = requestedSelection.IsDistinct
            End If

            ' The FROM clause is built last because both the WHERE and the inner select may have
            ' added joins to tableJoins.
            Dim fromClause As String = RDbAdapterUtils.EncodeFromClause(GenArgs, table)
            fromClause = RDbAdapterUtils.GenerateJoinedFromClause(fromClause, tableJoins, Me.AdapterMetaData.AdapterType)
            Return RDbAdapterUtils.EncodeCountQuery(distinctClause, innerSelectClause, fromClause, whereClause, countColumn, Me.AdapterMetaData.AdapterType)
        End Function

        ''' <summary>
        ''' The query for one page: startIndex is the 0-based first row, pageSize the number of rows.
        ''' The inner query selects the working columns under the aliases COL_n; the outer query
        ''' picks the requested ones by alias, so the reader's columns follow requestedSelection.
        ''' </summary>
        Protected Overridable Function GetRecordValuesQuery(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal workingSelection As SqlBuilderColumnSelection, ByVal distinctSelection As SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal sortOrder As OrderBy, ByVal startIndex As Integer, ByVal pageSize As Integer) As String
            ' The outer selection follows requestedSelection and fixes the reader's column order.
            ' The inner selection starts from workingSelection and grows below.
            Dim outerSelection As SqlBuilderColumnSelection = CType(requestedSelection.Clone(), SqlBuilderColumnSelection)
            Dim innerSelection As SqlBuilderColumnSelection = CType(workingSelection.Clone(), SqlBuilderColumnSelection)
            Dim tableJoins As New TableJoinList()

            Dim distinctClause As Boolean = Not distinctSelection Is Nothing AndAlso distinctSelection.IsDistinct
            ' As in GetCountQuery, DISTINCT is dropped when SelectedColumnsDistinct finds the
            ' working columns already distinct under this filter.
            If distinctClause AndAlso RDbAdapterUtils.SelectedColumnsDistinct(table, workingSelection, filter) Then
                distinctClause = False
            End If

            Dim subQueryAlias As String = RDbAdapterUtils.GetSubQueryAlias(table, Me.AdapterMetaData.AdapterType)
            Dim encodedSubQueryAlias As String = RDbAdapterUtils.EncodeIdentifier(subQueryAlias, Me.AdapterMetaData.AdapterType)

            ' The filters come first because they may add joins.
            Dim whereClause As String = GetWhereClause(join, filter, tableJoins)
            Dim fromClause As String = RDbAdapterUtils.EncodeFromClause(GenArgs, table)

            ' Every inner column gets an output alias; requested columns missing from the working
            ' selection are added to it.
            For Each col As SqlBuilderColumnOperation In outerSelection.Items
                ' Each requested column missing from the working selection is added with its own
                ' alias and operation, so the outer select can name it.
                If innerSelection.GetColumn(col.Column) Is Nothing Then
                    innerSelection.AddColumn(col.Column, col.AliasInfo, col.Operation)
                End If
            Next

            ' The sort: the caller's, then the table's default sort columns as tie-breakers. A
            ' DISTINCT select takes no tie-breakers, which would be selected too; it is sorted by
            ' its own columns when the caller gives no sort.
            Dim finalSort As New OrderBy(True, False)
            If Not sortOrder Is Nothing Then
                For Each item As OrderByItem In sortOrder.Items
                    finalSort.AddColumn(item.Column, item.AliasInfo, item.OrderDirection)
                Next
            End If
            If distinctClause Then
                If finalSort.Items.Length = 0 Then
                    For Each col As SqlBuilderColumnOperation In outerSelection.Items
                        finalSort.AddColumn(col.Column, col.AliasInfo, OrderByItem.OrderDir.Asc)
                    Next
                End If
            Else
                ' Default sort columns that the caller's sort already uses are skipped; the others
                ' are appended with no alias.
                If Not table.DefaultSort Is Nothing Then
                    For Each item As OrderByItem In table.DefaultSort.Items
                        If finalSort.GetColumn(item.Column) Is Nothing Then
                            finalSort.AddColumn(item.Column, Nothing, item.OrderDirection)
                        End If
                    Next
                End If
                ' The primary key is used only when neither the caller nor the table gave a sort.
                ' For example, a key (Id) gives ORDER BY Id ASC, so pages are stable.
                If finalSort.Items.Length = 0 AndAlso table.IsHasPrimaryKey Then
                    For Each col As BaseColumn In table.PrimaryKey.Columns
                        finalSort.AddColumn(col, OrderByItem.OrderDir.Asc)
                    Next
                End If
            End If
            ' Sort columns not yet selected join the inner select with no operation, because the
            ' outer ORDER BY can only name inner output aliases.
            For Each item As OrderByItem In finalSort.Items
                If innerSelection.GetColumn(item.Column) Is Nothing Then
                    innerSelection.AddColumn(item.Column, item.AliasInfo, SqlBuilderColumnOperation.OperationType.None)
                End If
            Next

            Dim columnIndex As Integer = 1
            For Each col As SqlBuilderColumnOperation In innerSelection.Items
                Dim ai As New IdentifierAliasInfo()
                If Not col.AliasInfo Is Nothing Then
                    ' The source's table and column aliases are kept and only the output alias is
                    ' replaced, so the generated column still refers to the same table alias.
                    ai.CurrentTableAlias = col.AliasInfo.CurrentTableAlias
                    ai.CurrentColumnAlias = col.AliasInfo.CurrentColumnAlias
                End If
                ai.ColumnOutputAlias = RDbAdapterUtils.GetColumnAlias(columnIndex)
                col.AliasInfo = ai
            Next
            ' Resolve runs after the aliasing and may add joins; the resolved selection replaces
            ' innerSelection and is used for every alias lookup below.
            innerSelection = CType(innerSelection.Resolve(GenArgs, tableJoins), SqlBuilderColumnSelection)
            Dim innerSelectClause As String = innerSelection.ToSql(GenArgs, tableJoins)

            ' The outer columns and the sort refer to the inner output aliases.
            Dim outerColumns As New StringBuilder()
            For Each col As SqlBuilderColumnOperation In outerSelection.Items
                If outerColumns.Length > 0 Then outerColumns.Append(", ")
                ' Each requested column is found in the inner selection by its column, which the
                ' loops above ensured is present.
                outerColumns.Append(encodedSubQueryAlias & "." & RDbAdapterUtils.EncodeIdentifier(innerSelection.GetColumn(col.Column).AliasInfo.ColumnOutputAlias, Me.AdapterMetaData.AdapterType))
            Next
            Dim outerOrder As New StringBuilder()
            For Each item As OrderByItem In finalSort.Items
                If outerOrder.Length > 0 Then outerOrder.Append(", ")
                outerOrder.Append(encodedSubQueryAlias & "." & RDbAdapterUtils.EncodeIdentifier(innerSelection.GetColumn(item.Column).AliasInfo.ColumnOutputAlias, Me.AdapterMetaData.AdapterType))
                ' ToSqlOrderDir gives the direction keyword that follows each sort column.
                outerOrder.Append(" " & OrderByItem.ToSqlOrderDir(item.OrderDirection))
            Next

            Dim groupByClause As String = ""
            If Not groupBy Is Nothing AndAlso groupBy.Items.Length > 0 Then
                ' GROUP BY is resolved against the same tableJoins, so any joins it needs are in
                ' place before the FROM clause is joined.
                groupByClause = "GROUP BY " & CType(groupBy.Resolve(GenArgs, tableJoins), GroupBy).ToSql(GenArgs, tableJoins)
            End If

            ' The joins are applied last: the WHERE, the inner select and the GROUP BY could all
            ' have added to tableJoins.
            fromClause = RDbAdapterUtils.GenerateJoinedFromClause(fromClause, tableJoins, Me.AdapterMetaData.AdapterType)

            ' Empty parts leave only extra spaces, for example "SELECT  cols FROM t  " when there
            ' is no DISTINCT, WHERE or GROUP BY.
            Dim innerSql As String = String.Format("SELECT {0} {1} FROM {2} {3} {4}", If(distinctClause, "DISTINCT", ""), innerSelectClause, fromClause, WhereKeyword(whereClause), groupByClause)
            Return GeneratePagingQuery(outerColumns.ToString(), innerSql, encodedSubQueryAlias, outerOrder.ToString(), startIndex, pageSize)
        End Function

        ''' <summary>
        ''' SQL Server: numbers the sorted rows with ROW_NUMBER() and keeps those of the page. The
        ''' row number is the first column, which MakeObjects skips. With no sort the rows are
        ''' numbered in the order they come (ORDER BY (SELECT NULL)). Access has neither ROW_NUMBER
        ''' nor OFFSET: TOP reads the sorted rows up to the end of the page, and GetRecordValues
        ''' skips those before it.
        ''' </summary>
        Protected Overridable Function GeneratePagingQuery(ByVal outerColumns As String, ByVal innerSql As String, ByVal subQueryAlias As String, ByVal orderByClause As String, ByVal startIndex As Integer, ByVal pageSize As Integer) As String
            If Me.AdapterMetaData.AdapterType = AdapterMetaData.SQLAdapterType.Access Then
                ' For example, startIndex 20 with pageSize 5 gives TOP 25; with no sort there is
                ' no ORDER BY, and the rows come in the order the source returns them.
                Return String.Format("SELECT TOP {0} {1} FROM ( {2} ) {3} {4}", startIndex + pageSize, outerColumns, innerSql, subQueryAlias, If(orderByClause.Trim() = "", "", "ORDER BY " & orderByClause))
            End If
            ' ROW_NUMBER needs an ORDER BY, so (SELECT NULL) stands in when nothing is sorted.
            If orderByClause.Trim() = "" Then orderByClause = "(SELECT NULL)"
            Dim rowNumber As String = RDbAdapterUtils.EncodeIdentifier(SQLRowNumberAlias, Me.AdapterMetaData.AdapterType)
            Dim numbered As String = String.Format("SELECT ROW_NUMBER() OVER (ORDER BY {0}) AS {1}, {2} FROM ( {3} ) {4}", orderByClause, rowNumber, outerColumns, innerSql, subQueryAlias)
            ' ROW_NUMBER starts at 1, so startIndex 20 with pageSize 5 keeps rows 21 to 25,
            ' returned in row-number order.
            Return String.Format("SELECT * FROM ( {0} ) {1} WHERE {2} > {3} AND {2} <= {4} ORDER BY {2}", numbered, RDbAdapterUtils.EncodeIdentifier("IS_PAGE", Me.AdapterMetaData.AdapterType), rowNumber, startIndex, startIndex + pageSize)
        End Function

        ''' <summary>
        ''' The export select list: one expression per row that joins the exportable columns with
        ''' the list separator.
        ''' </summary>
        Protected Overridable Function GetExportSelect(ByVal selection As SqlBuilderColumnSelection, ByVal tableJoins As TableJoinList) As String
            ' Overridable, so a subclass can build the export line differently while
            ' ExportRecordData stays the same.
            Return RDbAdapterUtils.GenerateExportSelect(selection, tableJoins, GenArgs)
        End Function

        ''' <summary>
        ''' The WHERE text of the join and the filter, joined with AND; "" when neither gives any.
        ''' </summary>
        Protected Function GetWhereClause(ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal tableJoins As TableJoinList) As String
            ' Combines join and filter with AND. A Nothing result gives no WHERE text at all.
            Dim combined As BaseFilter = BaseFilter.CombineFilters(CompoundFilter.CompoundingOperators.And_Operator, join, filter)
            If combined Is Nothing Then Return ""
            ' ToSql may add joins to tableJoins, so this has to run before any FROM clause is
            ' generated from that list.
            Dim expr As FilterExpression = combined.ToSql(GenArgs, tableJoins)
            If expr Is Nothing OrElse expr.Expression Is Nothing Then Return ""
            Return expr.Expression
        End Function

        Protected Shared Function WhereKeyword(ByVal whereClause As String) As String
            ' Returning "" for blank text lets callers always format the result into their query
            ' without checks.
            If whereClause Is Nothing OrElse whereClause.Trim() = "" Then Return ""
            Return "WHERE " & whereClause
        End Function

        ''' <summary>
        ''' A command on the current transaction's connection for ConnectionName; connection
        ''' receives that connection.
        ''' </summary>
        Protected Function GetCommand(ByRef connection As IDbConnection, ByVal createTransaction As Boolean) As IDbCommand
            ' Needs a transaction to exist already: the connection for ConnectionName, and below
            ' the ADO transaction, both come from it.
            connection = SqlTransaction.GetExistingTransaction().GetADOConnectionByName(ConnectionName)
            Dim trans As IDbTransaction = SqlTransaction.GetExistingTransaction().GetADOTransaction(connection, createTransaction)
            ' The command starts with no text; each caller sets CommandText or has an Encode
            ' method fill it.
            Dim command As IDbCommand = SqlProvider.GetCommand(Nothing, connection)
            ' Enlists the command in the transaction, so every statement of a call and the
            ' identity query run in it.
            command.Transaction = trans
            Return command
        End Function

        ''' <summary>
        ''' The converted exception is returned rather than thrown, so each Catch ends with its own
        ''' Throw.
        ''' </summary>
        Private Function LogAndConvert(ByVal ex As Exception, ByVal method As String, ByVal query As String, ByVal connection As IDbConnection, ByVal msg As String) As Exception
            Dim text As String = String.Format("Error in {0}.{1}()" & ControlChars.NewLine & "Query: {2}", Me.GetType.ToString, method, query)
            ' Logs the adapter's type name, the method and the full query as a warning, together
            ' with the exception text.
            MiscUtils.LogApplicationEvent(text & ControlChars.NewLine & ex.ToString, EventLogEntryType.Warning, False)
            ' connection can be Nothing here when GetCommand failed before assigning it.
            Return RDbAdapterUtils.ConvertDBException(connection, ex, msg, Me.AdapterMetaData.AdapterType)
        End Function

#End Region

    End Class

End Namespace
