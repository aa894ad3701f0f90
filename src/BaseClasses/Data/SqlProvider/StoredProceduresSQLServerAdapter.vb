' Runs the table- and record-level operations of the dynamic SQL Server adapter through per-table
' stored procedures, each named from the table's TableStoredProcPrefix plus a fixed suffix such as
' GetList, DrillDown, GetStats, Export, Add, Update, Delete, Get or DeleteRecords. Each public
' override first checks DisableStoredProcedures and, when it is set, passes the call unchanged to
' the base class. Otherwise GetParameters turns selections, filters, joins and sort orders (with
' sort defaults from GetFinalOrderBy) into SQL text fragments that go to the procedure as NVarChar
' parameters, and turns startIndex and count into a page number and batch size. Commands run on
' the connection and transaction that SqlTransaction.GetExistingTransaction gives out for
' ConnectionName, and errors raised inside the database calls are rethrown through
' RDbAdapterUtils.ConvertDBException.
#Region "Imports statements"

Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections
Imports System.Collections.Generic

Imports BaseClasses.Utils
#End Region

Namespace BaseClasses.Data.SqlProvider

    ''' <summary>
    ''' Extends MicrosoftDynamicSQLAdapter to allow use of stored procedures
    ''' instead of dynamic SQL.
    ''' </summary>
    Public Class StoredProceduresSQLServerAdapter
        Inherits MicrosoftDynamicSQLAdapter

#Region "Private Class Data"

        ''' <summary>
        ''' The name of the Connection String.
        ''' </summary>
        Private _ConnectionName As String

        ''' <summary>
        ''' The name of the application.
        ''' </summary>
        Private _ApplicationName As String

        ''' <summary>
        ''' AdapterMetaData stores metadata about the corresponding
        ''' database provider.
        ''' </summary>
        Private _AdapterMetaData As AdapterMetaData

        ''' <summary>
        ''' Shared SQL generation context for every ToSql and Resolve call in this class. It points
        ''' back at this adapter and carries a SqlFragmentEncoder. It stays Nothing when the
        ''' constructor takes the DisableStoredProcedures path.
        ''' </summary>
        Private _GenArgs As SqlGenerationArgs

#End Region

        ''' <summary>
        ''' Resolved through SqlTransaction.GetExistingTransaction.GetADOConnectionByName before
        ''' each stored procedure call, so it must be set before any data method runs.
        ''' </summary>
        Public Overrides Property ConnectionName() As String
            Get
                Return _ConnectionName
            End Get
            Set(ByVal Value As String)
                _ConnectionName = Value
            End Set
        End Property

        Public Overridable Property ApplicationName() As String
            Get
                Return _ApplicationName
            End Get
            Set(ByVal Value As String)
                _ApplicationName = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns this class's own metadata (SQL Server, stored-procedure generation) rather than
        ''' the base class's. It is Nothing when stored procedures are disabled, because the
        ''' constructor exits before creating it.
        ''' </summary>
        Public Overrides ReadOnly Property AdapterMetaData() As AdapterMetaData
            Get
                Return _AdapterMetaData
            End Get
        End Property

        ''' <summary>
        ''' Overridden so that the base class's SQL fragment building also uses this adapter's
        ''' generation context.
        ''' </summary>
        Protected Overrides ReadOnly Property GenArgs() As SqlGenerationArgs
            Get
                Return _GenArgs
            End Get
        End Property

#Region "Constructors"

        ''' <summary>
        ''' Sets up the metadata and generation context that the stored-procedure path needs. Every
        ''' public override checks the same DisableStoredProcedures flag before it uses them.
        ''' </summary>
        Public Sub New()

            ' In disabled mode only the base Initialize runs and both private fields stay Nothing;
            ' the overrides below then delegate to MyBase before they could touch those fields.
            If (DisableStoredProcedures) Then
                Initialize()
                Exit Sub
            End If

            ' Marks the adapter as SQL Server with stored-procedure generation. ConvertDBException
            ' receives AdapterType, and IsValuesSortable in GetFinalOrderBy receives this whole
            ' object.
            Me._AdapterMetaData = New AdapterMetaData()
            _AdapterMetaData.AdapterType = AdapterMetaData.SQLAdapterType.SQLServer
            _AdapterMetaData.SQLGeneration = AdapterMetaData.SQLGenerationType.StoredProcedure

            ' The generation context references this adapter, so fragments built through it see
            ' this class's overridden members.
            Me._GenArgs = New SqlGenerationArgs()
            _GenArgs.Adapter = Me
            _GenArgs.Encoder = New SqlFragmentEncoder()
        End Sub

        ''' <summary>
        ''' Chains to the parameterless constructor first, so the metadata and generation context
        ''' exist before the names are assigned.
        ''' </summary>
        Public Sub New(ByVal connectionName As String, ByVal applicationName As String)
            Me.New()
            ConnectionName = connectionName
            ApplicationName = applicationName
        End Sub

#End Region

#Region "Table-level Functions"

        ''' <summary>
        ''' GetCount gets the total count of records
        ''' from a table.
        ''' </summary>
        ''' <returns>Long: The number of records in the table.</returns>
        Public Overrides Function GetCount(ByVal table As TableDefinition, ByVal distinctSelection As SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal filter As BaseFilter) As Long
            ' Counting is done through GetRecordValues rather than a separate procedure.
            If (DisableStoredProcedures) Then
                Return MyBase.GetCount(table, distinctSelection, join, filter)
            End If

            ' Receives the ByRef totalCount as an Integer and is widened to Long on return.
            Dim count As Integer = 0

            ' startIndex 1 keeps the call off the primary-key shortcut, which needs startIndex 0.
            ' count 0 makes GetParameters produce batchSize 0, so GetRecordValues reads only the
            ' total from the first result set and builds no records. For example, a table with 250
            ' matching rows returns 250 with an empty list discarded.
            GetRecordValues(table, distinctSelection, Nothing, Nothing, join, filter, Nothing, Nothing, 1, 0, count, False)

            Return count
        End Function

        ''' <summary>
        ''' GetRecordValues gets a list of RecordValue objects from the supplied table.
        ''' </summary>
        ''' <returns>ArrayList of RecordValue objects</returns>
        Public Overrides Function GetRecordValues(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal workingSelection As SqlBuilderColumnSelection, ByVal distinctSelection As SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal sortOrder As OrderBy, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer, ByVal fromDataSource As Boolean) As System.Collections.ArrayList
            If (DisableStoredProcedures) Then
                Return MyBase.GetRecordValues(table, requestedSelection, workingSelection, distinctSelection, join, filter, groupBy, sortOrder, startIndex, count, totalCount, fromDataSource)
            End If

            ' A primary-key filter with startIndex 0 skips GetList and calls the table's Get
            ' procedure through GetRecordValue, returning a list of at most one record.
            If (startIndex = 0 AndAlso Not (filter Is Nothing) AndAlso TypeOf (filter) Is PrimaryKeyValueFilter) Then
                ' Special case to optimize Get by Primary Key.
                Dim recVals1 As New ArrayList(1)
                Dim recVal1 As RecordValue = Me.GetRecordValue(table, CType(filter, PrimaryKeyValueFilter))

                If (Not (recVal1 Is Nothing)) Then
                    recVals1.Add(recVal1)
                    ' totalCount is set only when a record came back; otherwise it keeps whatever
                    ' value the caller passed in.
                    totalCount = 1
                End If
                Return recVals1
            End If

            ' The GetList procedure is expected to return the total row count first and then, when
            ' a batch is requested, the page of rows.
            Dim spname As String = table.TableStoredProcPrefix + "GetList"
            Dim reader As IDataReader = Nothing
            Dim cn As IDbConnection = Nothing
            Try
                ' Reads join the ambient transaction with the second argument False, while the
                ' insert, update and delete methods pass True.
                cn = SqlTransaction.GetExistingTransaction.GetADOConnectionByName(Me.ConnectionName)
                Dim txn As IDbTransaction = SqlTransaction.GetExistingTransaction.GetADOTransaction(cn, False)
                Dim cmd As IDbCommand = SqlProvider.GetCommand(spname, cn)
                cmd.Transaction = txn
                cmd.CommandType = CommandType.StoredProcedure
                Dim whereStr As String = Nothing
                Dim sortStr As String = Nothing
                Dim joinStr As String = Nothing
                Dim pageNumber As Integer = 0
                Dim batchSize As Integer = 0
                ' No selection is passed, so no select string is produced and the procedure
                ' decides the columns. A Nothing join list makes GetParameters start a fresh one,
                ' and the sort comes from GetFinalOrderBy so paging has a stable order.
                GetParameters(Nothing, join, filter, GetFinalOrderBy(table, requestedSelection, sortOrder), Nothing, startIndex, count, Nothing, whereStr, sortStr, joinStr, pageNumber, batchSize)

                Dim joinParameter As IDataParameter
                joinParameter = SqlProvider.GetParameter("@p_join_str", SqlDbType.NVarChar, cn)
                ' Len of an empty or Nothing string is 0, so a missing fragment reaches the
                ' procedure as SQL NULL rather than as an empty string; the same rule applies to
                ' each NVarChar parameter below.
                joinParameter.Value = IIf(Len(joinStr) = 0, DBNull.Value, joinStr)
                cmd.Parameters.Add(joinParameter)

                Dim whereParameter As IDataParameter
                whereParameter = SqlProvider.GetParameter("@p_where_str", SqlDbType.NVarChar, cn)
                whereParameter.Value = IIf(Len(whereStr) = 0, DBNull.Value, whereStr)
                cmd.Parameters.Add(whereParameter)

                Dim sortParameter As IDataParameter
                sortParameter = SqlProvider.GetParameter("@p_sort_str", SqlDbType.NVarChar, cn)
                sortParameter.Value = IIf(Len(sortStr) = 0, DBNull.Value, sortStr)
                cmd.Parameters.Add(sortParameter)

                Dim pageNumberParameter As IDataParameter
                pageNumberParameter = SqlProvider.GetParameter("@p_page_number", SqlDbType.Int, cn)
                pageNumberParameter.Value = pageNumber
                cmd.Parameters.Add(pageNumberParameter)

                Dim batchSizeParameter As IDataParameter
                batchSizeParameter = SqlProvider.GetParameter("@p_batch_size", SqlDbType.Int, cn)
                batchSizeParameter.Value = batchSize
                cmd.Parameters.Add(batchSizeParameter)

                ' With no batch requested, only the count result set is needed, so SingleResult
                ' tells the provider to skip any rows after it.
                If (batchSize < 1) Then
                    reader = SqlTransaction.ExecuteReader(cmd, CommandBehavior.SingleResult Or CommandBehavior.SequentialAccess)
                Else
                    reader = SqlTransaction.ExecuteReader(cmd, CommandBehavior.SequentialAccess)
                End If

                ' Column 0 of the first row of the first result set is the total matching count,
                ' read as a 32-bit integer.
                reader.Read()
                totalCount = reader.GetInt32(0)

                ' Capacity is the smaller of the page size and the total, plus one; for example a
                ' batch of 20 over a total of 7 reserves 8 slots.
                Dim recordValues As New ArrayList(Math.Min(batchSize, totalCount) + 1)
                Dim currentTransaction As SqlTransaction = SqlTransaction.GetExistingTransaction

                ' A batch size below 1 (a count of 0 or less) leaves the list empty; only the
                ' total is reported.
                If (batchSize < 1) Then
                Else
                    reader.NextResult()
                    ' Moves to the second result set and turns its rows into RecordValue objects
                    ' shaped by requestedSelection.
                    RDbAdapterUtils.MakeObjects(requestedSelection, reader, recordValues, totalCount)
                End If

                recordValues.TrimToSize()
                ' The list is trimmed and then cloned, so the caller gets a separate ArrayList
                ' holding the same RecordValue objects.
                Return CType(recordValues.Clone(), ArrayList)
            Catch ex As Exception
                ' Wraps any failure, including one from the primary-key shortcut path's own
                ' handling, with the GetRecords resource message for SQL Server.
                Dim ex2 As Exception = RDbAdapterUtils.ConvertDBException(cn, ex, BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.GetRecords), Me.AdapterMetaData.AdapterType)
                Throw ex2
            Finally
                ' The reader is closed on success and failure alike, so the connection can be
                ' reused by the ambient transaction.
                If (Not (reader Is Nothing)) Then
                    reader.Close()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Fetches values of the requested columns through the table's DrillDown procedure,
        ''' returning the matching total through totalCount and one page of rows as RecordValue
        ''' objects.
        ''' </summary>
        Public Overrides Function GetColumnValues(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal workingSelection As SqlBuilderColumnSelection, ByVal distinctSelection As SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal sortOrder As OrderBy, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer) As System.Collections.ArrayList
            If (DisableStoredProcedures) Then
                Return MyBase.GetColumnValues(table, requestedSelection, workingSelection, distinctSelection, join, filter, groupBy, sortOrder, startIndex, count, totalCount)
            End If

            ' These argument checks sit outside the Try, so they reach the caller as
            ' ArgumentNullException without passing through ConvertDBException.
            If (table Is Nothing) Then
                Throw New ArgumentNullException("table")
            End If

            If (requestedSelection Is Nothing) Then
                Throw New ArgumentNullException("requestedSelection")
            End If

            If (workingSelection Is Nothing) Then
                Throw New ArgumentNullException("workingSelection")
            End If

            If (distinctSelection Is Nothing) Then
                Throw New ArgumentNullException("distinctSelection")
            End If

            ' One join list is shared by selection resolving, sort resolving and GetParameters, so
            ' a single joined FROM clause covers every column referenced.
            Dim joinList As New TableJoinList()

            Dim isSelectDistinct As Boolean = distinctSelection.IsDistinct

            ' The requested selection is cloned before Resolve, so the caller's object is not
            ' changed. Distinct handling is carried separately in isSelectDistinct and sent as its
            ' own parameter, not in the select text.
            Dim finalSelection As SqlBuilderColumnSelection = requestedSelection.Clone()
            finalSelection = finalSelection.Resolve(Me.GenArgs, joinList)
            finalSelection.IsDistinct = False
            finalSelection.ExpandForeignKeyColums = False

            ' For the GetColumnValues SQL
            If (workingSelection.Items(0).Operation = SqlBuilderColumnOperation.OperationType.EmptyStrToNull) Then
                ' Copies an EmptyStrToNull operation from the first working column onto the first
                ' requested column before the select text is built. This needs at least one item
                ' in both workingSelection and finalSelection.
                finalSelection.Items(0).Operation = SqlBuilderColumnOperation.OperationType.EmptyStrToNull
            End If

            ' The select list string is the same between get and count.
            Dim selectStr As String = finalSelection.ToSql(Me.GenArgs, joinList)

            ' Set the operation back in case the workingSelection is ever used again.
            finalSelection.Items(0).Operation = SqlBuilderColumnOperation.OperationType.None

            ' A read-only sort order is used exactly as given; any other is cloned and resolved
            ' against the shared join list, leaving the caller's object untouched.
            Dim finalSortOrder As OrderBy = sortOrder
            If (Not (finalSortOrder Is Nothing)) Then
                If (Not (finalSortOrder.IsReadOnly)) Then
                    finalSortOrder = sortOrder.Clone()
                    finalSortOrder = finalSortOrder.Resolve(Me.GenArgs, joinList)
                End If

                ' In distinct select, add any order by columns not already in select list
                If (isSelectDistinct) Then
                    ' For a distinct select, each sort column missing from the select list is
                    ' added to it, because SQL Server rejects ORDER BY items that are not in a
                    ' SELECT DISTINCT list.
                    For Each oi As OrderByItem In finalSortOrder.Items
                        If (finalSelection.GetColumn(oi.Column) Is Nothing) Then
                            finalSelection.AddColumn(oi.Column, oi.AliasInfo, SqlBuilderColumnOperation.OperationType.None)
                        End If
                    Next
                End If
            End If

            Dim selectStrB As String = Nothing
            Dim whereStr As String = Nothing
            Dim sortStr As String = Nothing
            Dim joinStr As String = Nothing
            Dim pageNumber As Integer = 0
            Dim batchSize As Integer = 0
            ' selectStrB is built from finalSelection after the extra sort columns were added and
            ' after the first column's operation was reset. It can therefore differ from selectStr
            ' in both its column list and the EmptyStrToNull wrapping.
            GetParameters(finalSelection, join, filter, finalSortOrder, joinList, startIndex, count, selectStrB, whereStr, sortStr, joinStr, pageNumber, batchSize)

            ' DrillDown receives two select lists: the requested columns and the version widened
            ' with sort columns.
            Dim spname As String = table.TableStoredProcPrefix + "DrillDown"
            Dim reader As IDataReader = Nothing
            Dim cn As IDbConnection = Nothing
            Try
                cn = SqlTransaction.GetExistingTransaction.GetADOConnectionByName(Me.ConnectionName)
                Dim txn As IDbTransaction = SqlTransaction.GetExistingTransaction.GetADOTransaction(cn, False)
                Dim cmd As IDbCommand = SqlProvider.GetCommand(spname, cn)
                cmd.Transaction = txn
                cmd.CommandType = CommandType.StoredProcedure

                Dim selectStrParameter As IDataParameter
                selectStrParameter = SqlProvider.GetParameter("@p_select_str", SqlDbType.NVarChar, cn)
                selectStrParameter.Value = IIf(Len(selectStr) = 0, DBNull.Value, selectStr)
                cmd.Parameters.Add(selectStrParameter)

                Dim isDistinctParameter As IDataParameter
                isDistinctParameter = SqlProvider.GetParameter("@p_is_distinct", SqlDbType.Int, cn)
                ' The distinct flag goes as an integer, 1 for distinct and 0 otherwise.
                isDistinctParameter.Value = IIf(isSelectDistinct, 1, 0)
                cmd.Parameters.Add(isDistinctParameter)

                Dim selectStrBParameter As IDataParameter
                selectStrBParameter = SqlProvider.GetParameter("@p_select_str_b", SqlDbType.NVarChar, cn)
                selectStrBParameter.Value = IIf(Len(selectStrB) = 0, DBNull.Value, selectStrB)
                cmd.Parameters.Add(selectStrBParameter)

                Dim joinParameter As IDataParameter
                joinParameter = SqlProvider.GetParameter("@p_join_str", SqlDbType.NVarChar, cn)
                joinParameter.Value = IIf(Len(joinStr) = 0, DBNull.Value, joinStr)
                cmd.Parameters.Add(joinParameter)

                Dim whereParameter As IDataParameter
                whereParameter = SqlProvider.GetParameter("@p_where_str", SqlDbType.NVarChar, cn)
                whereParameter.Value = IIf(Len(whereStr) = 0, DBNull.Value, whereStr)
                cmd.Parameters.Add(whereParameter)

                Dim sortParameter As IDataParameter
                sortParameter = SqlProvider.GetParameter("@p_sort_str", SqlDbType.NVarChar, cn)
                sortParameter.Value = IIf(Len(sortStr) = 0, DBNull.Value, sortStr)
                cmd.Parameters.Add(sortParameter)

                Dim pageNumberParameter As IDataParameter
                pageNumberParameter = SqlProvider.GetParameter("@p_page_number", SqlDbType.Int, cn)
                pageNumberParameter.Value = pageNumber
                cmd.Parameters.Add(pageNumberParameter)

                Dim batchSizeParameter As IDataParameter
                batchSizeParameter = SqlProvider.GetParameter("@p_batch_size", SqlDbType.Int, cn)
                batchSizeParameter.Value = batchSize
                cmd.Parameters.Add(batchSizeParameter)

                ' SingleResult is not requested here because the page rows arrive in a second
                ' result set after the count.
                reader = SqlTransaction.ExecuteReader(cmd, CommandBehavior.SequentialAccess)

                reader.Read()
                totalCount = reader.GetInt32(0)

                ' Unlike GetRecordValues there is no extra slot, so a batch of 20 over a total of
                ' 7 reserves exactly 7.
                Dim recVals As New ArrayList(Math.Min(batchSize, totalCount))

                ' A batch size below 1 returns only the total with an empty list.
                If (batchSize < 1) Then
                Else
                    reader.NextResult()
                    RDbAdapterUtils.MakeObjects(requestedSelection, reader, recVals, totalCount)
                End If

                recVals.TrimToSize()

                ' The trimmed list itself is returned, not a clone.
                Return recVals
            Catch ex As Exception
                Dim ex2 As Exception = RDbAdapterUtils.ConvertDBException(cn, ex, BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.GetColumnValues), Me.AdapterMetaData.AdapterType)
                Throw ex2
            Finally
                If (Not reader Is Nothing) Then
                    reader.Close()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Computes a single aggregate row through the table's GetStats procedure and returns it as
        ''' one RecordValue.
        ''' </summary>
        Public Overrides Function GetStatistic(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal workingSelection As SqlBuilderColumnSelection, ByVal distinctSelection As SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal sortOrder As OrderBy, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer) As RecordValue
            If (DisableStoredProcedures) Then
                Return MyBase.GetStatistic(table, requestedSelection, workingSelection, distinctSelection, join, filter, groupBy, sortOrder, startIndex, count, totalCount)
            End If

            Dim whereStr As String = Nothing
            Dim sortStr As String = Nothing
            Dim joinStr As String = Nothing
            Dim selectStr As String = Nothing
            Dim pageNumber As Integer = 0
            Dim batchSize As Integer = 0
            ' The local names do not match the ByRef slots they are passed into. Local whereStr
            ' receives the select text, sortStr the where text, joinStr the sort text and
            ' selectStr the join text, which the parameter assignments below map back to the right
            ' procedure parameters.
            GetParameters(requestedSelection, join, filter, GetFinalOrderBy(table, requestedSelection, sortOrder), Nothing, startIndex, count, whereStr, sortStr, joinStr, selectStr, pageNumber, batchSize)

            Dim spname As String = table.TableStoredProcPrefix + "GetStats"
            Dim reader As IDataReader = Nothing
            Dim cn As IDbConnection = Nothing
            Try
                cn = SqlTransaction.GetExistingTransaction.GetADOConnectionByName(Me.ConnectionName)
                Dim txn As IDbTransaction = SqlTransaction.GetExistingTransaction.GetADOTransaction(cn, False)
                Dim cmd As IDbCommand = SqlProvider.GetCommand(spname, cn)
                cmd.Transaction = txn
                cmd.CommandType = CommandType.StoredProcedure

                Dim selectStrParameter As IDataParameter
                selectStrParameter = SqlProvider.GetParameter("@p_select_str", SqlDbType.NVarChar, cn)
                ' Because of that shuffle, @p_select_str gets the select text, @p_join_str the
                ' join text, @p_where_str the where text and @p_sort_str the sort text.
                selectStrParameter.Value = IIf(Len(whereStr) = 0, DBNull.Value, whereStr)
                cmd.Parameters.Add(selectStrParameter)

                Dim joinParameter As IDataParameter
                joinParameter = SqlProvider.GetParameter("@p_join_str", SqlDbType.NVarChar, cn)
                joinParameter.Value = IIf(Len(selectStr) = 0, DBNull.Value, selectStr)
                cmd.Parameters.Add(joinParameter)

                Dim whereParameter As IDataParameter
                whereParameter = SqlProvider.GetParameter("@p_where_str", SqlDbType.NVarChar, cn)
                whereParameter.Value = IIf(Len(sortStr) = 0, DBNull.Value, sortStr)
                cmd.Parameters.Add(whereParameter)

                Dim sortParameter As IDataParameter
                sortParameter = SqlProvider.GetParameter("@p_sort_str", SqlDbType.NVarChar, cn)
                sortParameter.Value = IIf(Len(joinStr) = 0, DBNull.Value, joinStr)
                cmd.Parameters.Add(sortParameter)

                Dim pageNumberParameter As IDataParameter
                pageNumberParameter = SqlProvider.GetParameter("@p_page_number", SqlDbType.Int, cn)
                pageNumberParameter.Value = pageNumber
                cmd.Parameters.Add(pageNumberParameter)

                Dim batchSizeParameter As IDataParameter
                batchSizeParameter = SqlProvider.GetParameter("@p_batch_size", SqlDbType.Int, cn)
                batchSizeParameter.Value = batchSize
                cmd.Parameters.Add(batchSizeParameter)

                ' Only one row of one result set is expected, so SingleRow and SingleResult let
                ' the provider stop after it.
                Dim behavior As CommandBehavior = CommandBehavior.SingleResult Or CommandBehavior.SingleRow Or CommandBehavior.SequentialAccess

                reader = SqlTransaction.ExecuteReader(cmd, behavior)

                Dim recVals As New ArrayList(1)
                ' Asks MakeObjects for at most one record, shaped by requestedSelection.
                RDbAdapterUtils.MakeObjects(requestedSelection, reader, recVals, 1)

                If (recVals.Count > 1) Then
                    Throw New ArgumentOutOfRangeException("The GetStatistics function should not return more than one record.")
                End If

                ' When the procedure returns no row, the caller still gets a record holding a
                ' single null column value instead of an empty result.
                If (recVals.Count = 0) Then
                    recVals.Add(New RecordValue(New ColumnValue() {New ColumnValue(Nothing)}, Nothing))
                End If

                Return CType(recVals(0), RecordValue)

            Catch ex As Exception
                Dim ex2 As Exception = RDbAdapterUtils.ConvertDBException(cn, ex, BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.GetStatistics), Me.AdapterMetaData.AdapterType)
                Throw ex2
            Finally
                If (Not (reader Is Nothing)) Then
                    reader.Close()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Builds a delimited text export through the table's Export procedure, joining column 0 of
        ''' each returned row with CRLF line breaks.
        ''' </summary>
        Public Overrides Function ExportRecordData(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal workingSelection As SqlBuilderColumnSelection, ByVal distinctSelection As SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal sortOrder As OrderBy, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer, ByVal format As String) As String
            If (DisableStoredProcedures) Then
                Return MyBase.ExportRecordData(table, requestedSelection, workingSelection, distinctSelection, join, filter, groupBy, sortOrder, startIndex, count, totalCount, format)
            End If

            If (table Is Nothing) Then
                Throw New ArgumentNullException("table")
            End If

            If requestedSelection Is Nothing Then
                Throw New ArgumentNullException("requestedSelection")
            End If

            ' Sorting is refused outright; any non-Nothing sortOrder, even an empty one, throws.
            If (Not sortOrder Is Nothing) Then Throw New NotImplementedException("Export does not currently support sorting.")

            ' This rejects any startIndex above 0 while count is below BaseTable.MAX_BATCH_SIZE. startIndex 0
            ' passes whatever the count.
            If (((startIndex + 1) > 1) And (count < BaseTable.MAX_BATCH_SIZE)) Then Throw New NotImplementedException("Export does not currently support paging.")

            ' The Export procedure receives no page number or batch size, so the page values
            ' computed below are not sent.
            Dim spname As String = table.TableStoredProcPrefix + "Export"
            Dim reader As IDataReader = Nothing
            Dim cn As IDbConnection = Nothing

            Try
                Dim titleStr As String = Nothing
                Dim selectStr As String = Nothing
                Dim whereStr As String = Nothing

                ' Holds the join clause.
                Dim fromStr As String = Nothing

                Dim pageNumber As Integer = 0
                Dim batchSize As Integer = 0

                ' Fill the from and where strings.
                Dim joinList As New TableJoinList()

                ' The title and select strings stay empty, so both reach the procedure as SQL
                ' NULL.
                titleStr = ""
                ' Only the where text and the joined FROM text are kept; the select and sort slots
                ' are passed Nothing and their outputs are dropped.
                GetParameters(Nothing, join, filter, Nothing, joinList, startIndex, count, Nothing, whereStr, Nothing, fromStr, pageNumber, batchSize)
                selectStr = ""

                cn = SqlTransaction.GetExistingTransaction.GetADOConnectionByName(Me.ConnectionName)
                Dim txn As IDbTransaction = SqlTransaction.GetExistingTransaction.GetADOTransaction(cn, False)
                Dim cmd As IDbCommand = SqlProvider.GetCommand(spname, cn)
                cmd.Transaction = txn
                cmd.CommandType = CommandType.StoredProcedure

                Dim separatorStr As IDataParameter
                separatorStr = SqlProvider.GetParameter("@p_separator_str", SqlDbType.NVarChar, cn)
                ' The separator follows the current thread's culture list separator, so the same
                ' export can use commas in one locale and semicolons in another.
                separatorStr.Value = Threading.Thread.CurrentThread.CurrentCulture.TextInfo.ListSeparator
                cmd.Parameters.Add(separatorStr)

                Dim titleParameter As IDataParameter
                titleParameter = SqlProvider.GetParameter("@p_title_str", SqlDbType.NVarChar, cn)
                titleParameter.Value = IIf(Len(titleStr) = 0, DBNull.Value, titleStr)
                cmd.Parameters.Add(titleParameter)

                Dim selectParameter As IDataParameter
                selectParameter = SqlProvider.GetParameter("@p_select_str", SqlDbType.NVarChar, cn)
                selectParameter.Value = IIf(Len(selectStr) = 0, DBNull.Value, selectStr)
                cmd.Parameters.Add(selectParameter)

                Dim joinParameter As IDataParameter
                joinParameter = SqlProvider.GetParameter("@p_join_str", SqlDbType.NVarChar, cn)
                joinParameter.Value = IIf(Len(fromStr) = 0, DBNull.Value, fromStr)
                cmd.Parameters.Add(joinParameter)

                Dim whereParameter As IDataParameter
                whereParameter = SqlProvider.GetParameter("@p_where_str", SqlDbType.NVarChar, cn)
                whereParameter.Value = IIf(Len(whereStr) = 0, DBNull.Value, whereStr)
                cmd.Parameters.Add(whereParameter)

                Dim numRecsParameter As IDataParameter
                numRecsParameter = SqlProvider.GetParameter("@p_num_exported", SqlDbType.Int, cn)
                ' Declared as an output parameter so the procedure can report how many records it
                ' exported.
                numRecsParameter.Direction = ParameterDirection.Output
                cmd.Parameters.Add(numRecsParameter)

                reader = SqlTransaction.ExecuteReader(cmd, System.Data.CommandBehavior.SingleResult Or System.Data.CommandBehavior.SequentialAccess)

                Dim sb As New Text.StringBuilder()

                ' The first row is read and skipped before the loop, so the text starts with the
                ' second row's column 0.
                reader.Read()
                Do While reader.Read()
                    sb.Append(reader(0))
                    sb.Append(vbCrLf)
                Loop

                Return sb.ToString()

            Catch ex As Exception
                Dim ex2 As Exception = RDbAdapterUtils.ConvertDBException(cn, ex, BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.ExportRecords), Me.AdapterMetaData.AdapterType)
                Throw ex2
            Finally
                ' The reader may already be closed here, so IsClosed is checked before Close.
                If (Not reader Is Nothing AndAlso Not reader.IsClosed()) Then
                    reader.Close()
                End If
            End Try
        End Function

#End Region

#Region "Record-level Functions"

        ''' <summary>
        ''' Inserts one record through the table's Add procedure and returns its key, taken from
        ''' output parameters for generated keys and from the supplied values for other key columns.
        ''' </summary>
        Public Overrides Function InsertRecord(ByVal table As TableDefinition, ByVal recVal As RecordValue, ByVal columnsChanged() As Boolean) As KeyValue

            If (DisableStoredProcedures) Then
                Return MyBase.InsertRecord(table, recVal, columnsChanged)
            End If

            ' recVal.ColumnValues and columnsChanged are indexed in the same order as
            ' table.ColumnList, so all three must line up.
            Dim spName As String = table.TableStoredProcPrefix + "Add"
            Dim cn As IDbConnection = Nothing
            Try
                cn = SqlTransaction.GetExistingTransaction.GetADOConnectionByName(Me.ConnectionName)
                ' Writes pass True as the second argument of GetADOTransaction, unlike the reads
                ' above.
                Dim txn As IDbTransaction = SqlTransaction.GetExistingTransaction.GetADOTransaction(cn, True)
                Dim column As BaseColumn

                ' If any column is computed and not an identity, SET ARITHABORT ON is sent once on
                ' the same connection and transaction before the procedure. SQL Server requires
                ' that setting when data changes touch indexes on computed columns.
                For Each column In table.ColumnList
                    If (column.IsValuesComputed And (Not column.IsIdentity)) Then
                        Dim cmd As IDbCommand = SqlProvider.GetCommand(Nothing, cn)
                        cmd.Transaction = txn
                        cmd.CommandText = "SET ARITHABORT ON"
                        cmd.ExecuteNonQuery()
                        Exit For
                    End If
                Next

                Dim command As IDbCommand = SqlProvider.GetCommand(spName, cn)
                command.Transaction = txn
                command.CommandType = CommandType.StoredProcedure

                Dim outputParameters As ArrayList = New ArrayList()
                Dim p As IDataParameter
                Dim pName As String
                Dim t As Object

                ' j walks ColumnList in step with recVal.ColumnValues, columnsChanged and the
                ' parameter names built from the column position.
                Dim j As Integer = 0
                Dim uniqueidColumn As BaseColumn = Nothing
                For Each column In table.ColumnList
                    Dim isNewUniqueId As Boolean = False
                    ' A primary-key uniqueidentifier column whose database default contains
                    ' NEWID(), NEWSEQUENTIALID() or GENGUID(), compared in upper case, counts as a
                    ' server-generated key and is remembered for reading back afterwards.
                    If column.IsPrimaryKeyElement =True andalso column.ColumnType = BaseColumn.ColumnTypes.Unique_Identifier andalso Not(IsNothing(column.DatabaseDefaultValue)) andalso (BaseClasses.Utils.StringUtils.InvariantUCase(column.DatabaseDefaultValue).IndexOf("NEWID()") >= 0 Or BaseClasses.Utils.StringUtils.InvariantUCase(column.DatabaseDefaultValue).IndexOf("NEWSEQUENTIALID()") >= 0 Or BaseClasses.Utils.StringUtils.InvariantUCase(column.DatabaseDefaultValue).IndexOf("GENGUID()") >= 0) Then
                        isNewUniqueId = True
                        uniqueidColumn = column
                    End If

                    Dim isNewSqlSequence as Boolean = false
                    ' A primary-key column whose database default contains NEXT VALUE FOR is
                    ' treated as sequence-generated and is likewise remembered as the key to read
                    ' back.
                    If column.IsPrimaryKeyElement = True Andalso Not(IsNothing(column.DatabaseDefaultValue)) AndAlso BaseClasses.Utils.StringUtils.InvariantUCase(column.DatabaseDefaultValue).IndexOf("NEXT VALUE FOR") >= 0 Then
                        isNewSqlSequence = true          
                        uniqueidColumn = column
                    End If

                    Dim isColumnValuesComputed As Boolean = false
                    ' A generated key column is not treated as computed even when flagged
                    ' computed, so it can still get an input parameter.
                    If column.IsValuesComputed = true And isNewUniqueId = False And isNewSqlSequence = false Then
                        isColumnValuesComputed = True
                    End If

                    ' Read-only and computed columns get no input parameter.
                    If (column.IsValuesReadOnly = False AndAlso iscolumnValuesComputed = false) Then 'These combinations will cause an insert failure. 
                        Dim colValue As Object = column.ToDatabaseValue(recVal.ColumnValues(j))
                        Dim colChanged As Boolean = columnsChanged(j)
                        ' Parameter names are @p_ plus a name RDbAdapterUtils derives from the
                        ' internal name and position, matching the names the Add procedure
                        ' declares.
                        pName = "@p_" + RDbAdapterUtils.GetSqlParameterName(column.InternalName, j, Me.AdapterMetaData.AdapterType)

                        t = SqlProvider.GetParameterType(column.DbDataType, cn)
                        p = SqlProvider.GetParameter(pName, t, cn)

                        ' When a column was not changed and converts to Nothing, an empty
                        ' ColumnValue is formatted through the column. If that yields text, its
                        ' database form is sent instead, so the column's default value fills in.
                        If ((Not colChanged) AndAlso IsNothing(colValue)) Then

                            ' The value of a readonly column will be null or unassigned in recVal.
                            Dim cv As New ColumnValue()
                            If (Len(column.FormatValue(cv)) > 0) Then
                                colValue = column.ToDatabaseValue(Cv)
                            End If
                        End If
                        SqlProvider.SetParameterValue(p, t, colValue, cn)
                        command.Parameters.Add(p)
                    End If

                    ' Identity primary keys and generated keys also get an output parameter named
                    ' with an _out suffix, kept in column order in outputParameters.
                    If (column.IsIdentity AndAlso column.IsPrimaryKeyElement) OrElse isNewUniqueId OrElse isNewSqlSequence Then
                        pName = "@p_" + RDbAdapterUtils.GetSqlParameterName(column.InternalName, j, Me.AdapterMetaData.AdapterType) + "_out"
                        t = SqlProvider.GetParameterType(column.DbDataType(), cn)
                        p = SqlProvider.GetParameter(pName, t, cn)
                        p.Direction = ParameterDirection.Output
                        outputParameters.Add(p)
                        command.Parameters.Add(p)
                    End If

                    j = j + 1
                Next

                ' Runs the Add procedure directly on the command; output parameter values are
                ' readable only after this call.
                command.ExecuteNonQuery()

                Dim id As KeyValue = Nothing

                ' Walks the columns again in the same order as the output parameters were added,
                ' matching each identity key or the remembered generated-key column to the next
                ' output value. DBNull results are skipped, and the loop stops once every output
                ' parameter is used.
                If (outputParameters.Count > 0) Then
                    id = New KeyValue()
                    Dim i As Integer = 0
                    For Each column In table.ColumnList
                        If (column.IsIdentity AndAlso Column.IsPrimaryKeyElement) OrElse Column Is uniqueidColumn then
                            p = CType(outputParameters(i), IDataParameter)
                            If (p.Value IsNot DBNull.Value) Then
                                id.AddElement(column, column.ParseDatabaseValue(p.Value))
                            End If
                            i = i + 1
                            If (i >= outputParameters.Count) Then
                                Exit For
                            End If
                        End If
                    Next
                End If

                ' Copy primary keys to id
                If (table.IsHasPrimaryKey) Then
                    ' Key values already present in recVal are added too, which covers keys
                    ' supplied by the caller rather than generated by the database.
                    For Each column In table.PrimaryKey.Columns
                        Dim index As Integer = table.ColumnList.IndexOf(column)
                        If (Not (recVal.ColumnValues(index) Is Nothing)) Then
                            If (id Is Nothing) Then
                                id = New KeyValue()
                            End If
                            id.AddElement(column, recVal.ColumnValues(index))
                        End If
                    Next
                End If

                ' It is possible that the Add stored procedure did not return the primary key.
                If (id Is Nothing OrElse id.IsNull) Then
                    ' A record with no usable key value gives Nothing rather than an empty
                    ' KeyValue.
                    Return Nothing
                End If

                Return id

            Catch ex As Exception
                ' Unlike the other methods, no resource message is passed to ConvertDBException
                ' here.
                Dim ex2 As Exception = RDbAdapterUtils.ConvertDBException(cn, ex, "", Me.AdapterMetaData.AdapterType)
                Throw ex2
            End Try
        End Function

        ''' <summary>
        ''' Updates one record through the table's Update procedure, identified by recordId, with
        ''' optional checksum-based concurrency parameters.
        ''' </summary>
        Public Overrides Sub UpdateRecord(ByVal table As TableDefinition, ByVal recordId As KeyValue, ByVal recValue As RecordValue, ByVal columnsChanged() As Boolean)
            If (DisableStoredProcedures) Then
                MyBase.UpdateRecord(table, recordId, recValue, columnsChanged)
                Exit Sub
            End If

            ' Uses the same column-aligned indexing as InsertRecord: ColumnValues and
            ' columnsChanged follow table.ColumnList.
            Dim spName As String = table.TableStoredProcPrefix + "Update"
            Dim cn As IDbConnection = Nothing

            Try
                cn = SqlTransaction.GetExistingTransaction.GetADOConnectionByName(Me.ConnectionName)
                Dim txn As IDbTransaction = SqlTransaction.GetExistingTransaction.GetADOTransaction(cn, True)

                Dim column As BaseColumn
                For Each column In table.ColumnList
                    ' Sends SET ARITHABORT ON once before the procedure when any non-identity
                    ' computed column exists, as in InsertRecord.
                    If (column.IsValuesComputed And (Not column.IsIdentity)) Then
                        Dim cmd As IDbCommand = SqlProvider.GetCommand(Nothing, cn)
                        cmd.Transaction = txn
                        cmd.CommandText = "SET ARITHABORT ON"
                        cmd.ExecuteNonQuery()
                        Exit For
                    End If
                Next

                Dim command As IDbCommand = SqlProvider.GetCommand(spName, cn)
                command.Transaction = txn
                command.CommandType = CommandType.StoredProcedure

                ' Key parameters come from recordId, not from recValue, so the key used to find
                ' the row can differ from the values being written.
                RDbAdapterUtils.SetPrimaryKeyParameters(table, recordId, command, cn, Me.AdapterMetaData.AdapterType)

                Dim colValue As Object
'Check if this table should be checked for concurrency control
                Dim hasCheckSum As Boolean = Not (IsNothing(table.CheckSum))
                Dim p As IDataParameter
                For Each column In table.ColumnList

                    Dim isNewUniqueID As Boolean = False
                    ' This check reads column.DefaultValue and the DbDataType text
                    ' UNIQUEIDENTIFIER, whereas InsertRecord reads DatabaseDefaultValue and
                    ' ColumnType.
                    If column.IsPrimaryKeyElement =True andalso BaseClasses.Utils.StringUtils.InvariantUCase(column.DbDataType)="UNIQUEIDENTIFIER" andalso Not(IsNothing(column.DefaultValue)) andalso (BaseClasses.Utils.StringUtils.InvariantUCase(column.DefaultValue).IndexOf("NEWID()") >= 0 Or BaseClasses.Utils.StringUtils.InvariantUCase(column.DefaultValue).IndexOf("NEWSEQUENTIALID()") >= 0 Or BaseClasses.Utils.StringUtils.InvariantUCase(column.DefaultValue).IndexOf("GENGUID()") >= 0) Then
                        isNewUniqueId = True
                    End If

                    Dim isNewSqlSequence as Boolean = false
                    If column.IsPrimaryKeyElement = True AndAlso Not(IsNothing(column.DefaultValue)) AndAlso BaseClasses.Utils.StringUtils.InvariantUCase(column.DefaultValue).IndexOf("NEXT VALUE FOR") >= 0 Then
                        isNewSqlSequence = true
                    End If

                    Dim isColumnValuesComputed As Boolean = false
                    ' Here primary-key columns are also excluded from the computed set, so a
                    ' computed key column still gets a parameter.
                    If column.IsValuesComputed = True And column.IsPrimaryKeyElement = False And isNewUniqueId = False And isNewSqlSequence = false Then
                        isColumnValuesComputed = True
                    End If


                    ' Identity, read-only and computed non-key columns get no parameter.
                    If (column.IsIdentity OrElse column.IsValuesReadOnly OrElse isColumnValuesComputed) Then 'These column combinations will cause an update failure. 
                        Continue For
                    End If

                    Dim i As Integer = table.ColumnList.IndexOf(column)
                    Dim colChanged As Boolean = columnsChanged(i)

                    ' Changed values go through ToDatabaseValue; unchanged ones send the stored
                    ' Value as is, which needs a ColumnValue object at that position.
                    If (colChanged) Then
                        colValue = column.ToDatabaseValue(recValue.ColumnValues(i))
                    Else
                        colValue = recValue.ColumnValues(i).Value
                    End If

                    ' Parameter names use the column's position in ColumnList, the same naming as
                    ' InsertRecord.
                    Dim pName = "@p_" + RDbAdapterUtils.GetSqlParameterName(column.InternalName, table.ColumnList.IndexOf(column), Me.AdapterMetaData.AdapterType)
                    Dim t As Object = SqlProvider.GetParameterType(column.DbDataType, cn)
                    p = SqlProvider.GetParameter(pName, t, cn)

                    SqlProvider.SetParameterValue(p, t, colValue, cn)
                    command.Parameters.Add(p)
                Next
                ' Concurrency parameters are added only when the table defines a CheckSum.
                If (hasCheckSum) Then

                    ' If there is a checksum value provided with the RecordValue, use it.
                    ' Otherwise, force a concurrency change.
                    'Create a parameter for concurrency control.
                    Dim prevConValue As CheckSumValue = recValue.CheckSumValue
                    Dim conCurrencyState As IDataParameter = SqlProvider.GetParameter("@p_prevConValue", SqlDbType.NVarChar, cn)
                    Dim forceUpdate As IDataParameter = SqlProvider.GetParameter("@p_force_update", SqlDbType.Char, cn)

                    ' With a previous checksum the procedure gets its value and force flag N;
                    ' without one it gets NULL and Y, so the update proceeds regardless of
                    ' concurrent changes.
                    If (Not (IsNothing(prevConValue))) Then
                        conCurrencyState.Value = SqlProvider.GetParameterValue(SqlDbType.VarChar, prevConValue.Value, cn)
                        forceUpdate.Value = "N"
                    Else
                        conCurrencyState.Value = SqlProvider.GetParameterValue(SqlDbType.VarChar, DBNull.Value, cn)
                        forceUpdate.Value = "Y"
                    End If
                    command.Parameters.Add(conCurrencyState)
                    command.Parameters.Add(forceUpdate)
                End If

                ' Unlike InsertRecord, this goes through SqlTransaction.ExecuteNonQuery to get the
                ' affected row count.
                Dim rowsAffected As Integer = SqlTransaction.ExecuteNonQuery(command)

                ' Zero rows affected becomes an exception carrying the record id in place of {ID}.
                ' It is thrown inside the Try, so it is then wrapped again by the Catch below with
                ' the UpdateFailed message.
                If (rowsAffected < 1) Then
                    Dim msg As String = BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.UpdateRecord)
                    msg = msg.Replace("{ID}", recordId.ToString())
                    Throw New Exception(msg)
                End If
            Catch ex As Exception
                Dim ex2 As Exception = RDbAdapterUtils.ConvertDBException(cn, ex, BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.UpdateFailed), Me.AdapterMetaData.AdapterType)
                Throw ex2
            End Try
        End Sub

        ''' <summary>
        ''' Deletes a single record through the table's Delete procedure, using the primary-key
        ''' filter's value; in this class it is reached from the DeleteRecords shortcut.
        ''' </summary>
        Protected Sub DeleteRecord(ByVal table As TableDefinition, ByVal filter As PrimaryKeyValueFilter)
            Dim spName As String = table.TableStoredProcPrefix + "Delete"
            Dim cn As IDbConnection = Nothing

            Try
                cn = SqlTransaction.GetExistingTransaction.GetADOConnectionByName(Me.ConnectionName)
                Dim txn As IDbTransaction = SqlTransaction.GetExistingTransaction.GetADOTransaction(cn, True)
                Dim command As IDbCommand = SqlProvider.GetCommand(spName, cn)
                command.Transaction = txn
                command.CommandType = CommandType.StoredProcedure

                ' The filter's key value supplies the procedure's key parameters, named the same
                ' way as in UpdateRecord and GetRecordValue.
                RDbAdapterUtils.SetPrimaryKeyParameters(table, filter.Value, command, cn, Me.AdapterMetaData.AdapterType)

                Dim rowsAffected As Integer = SqlTransaction.ExecuteNonQuery(command)

                ' A delete that touches no row throws with the key in the message, and the Catch
                ' then wraps it with the DeleteFailed message.
                If (rowsAffected < 1) Then
                    Dim msg As String = BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.DeleteRecord)
                    msg = msg.Replace("{ID}", filter.Value.ToString())
                    Throw New Exception(msg)
                End If
            Catch ex As Exception
                Dim ex2 As Exception = RDbAdapterUtils.ConvertDBException(cn, ex, BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.DeleteFailed), Me.AdapterMetaData.AdapterType)
                Throw ex2
            End Try
        End Sub

        ''' <summary>
        ''' Fetches one record by primary key through the table's Get procedure, used by the
        ''' GetRecordValues shortcut.
        ''' </summary>
        Protected Function GetRecordValue(ByVal table As TableDefinition, ByVal filter As PrimaryKeyValueFilter) As RecordValue
            Dim spname As String = table.TableStoredProcPrefix + "Get"
            Dim reader As IDataReader = Nothing
            Dim cn As IDbConnection = Nothing
            Try
                cn = SqlTransaction.GetExistingTransaction.GetADOConnectionByName(Me.ConnectionName)
                Dim txn As IDbTransaction = SqlTransaction.GetExistingTransaction.GetADOTransaction(cn, False)
                Dim cmd As IDbCommand = SqlProvider.GetCommand(spname, cn)
                cmd.Transaction = txn
                cmd.CommandType = CommandType.StoredProcedure

                ' Only the key parameters are sent; the procedure supplies the whole row.
                RDbAdapterUtils.SetPrimaryKeyParameters(table, filter.Value, cmd, cn, Me.AdapterMetaData.AdapterType)

                ' Exactly one row of one result set is expected, so SingleRow and SingleResult are
                ' requested.
                reader = SqlTransaction.ExecuteReader(cmd, CommandBehavior.SingleResult Or CommandBehavior.SingleRow Or CommandBehavior.SequentialAccess)

                ' Construct entire column list for make objects.

                Dim selection As New SqlBuilderColumnSelection(False, False)
                Dim column As BaseColumn

                ' The selection lists every column in ColumnList order, so MakeObjects maps the
                ' returned columns by that position; the procedure's column order must match it.
                For Each column In table.ColumnList
                    selection.AddColumn(column, SqlBuilderColumnOperation.OperationType.None)
                Next

                Dim list As New ArrayList(1)
                ' At most one record is requested from the reader.
                RDbAdapterUtils.MakeObjects(selection, reader, list, 1)

                ' A missing row is an error here rather than Nothing, so a primary-key lookup in
                ' GetRecordValues for a key that does not exist ends in an exception.
                If (list.Count = 0) Then
                    Throw New ArgumentOutOfRangeException("One record should have been returned.")
                End If

                If (list.Count > 1) Then
                    Throw New ArgumentOutOfRangeException("Multiple records got returned instead of one record returned.")
                End If

                Return CType(list(0), RecordValue)
            Catch ex As Exception
                ' The GetRecord message gets the key value in place of {ID} before wrapping.
                Dim ex2 As Exception = RDbAdapterUtils.ConvertDBException(cn, ex, BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.GetRecord).Replace("{ID}", filter.Value.ToString()), Me.AdapterMetaData.AdapterType)
                Throw ex2
            Finally
                If (Not (reader Is Nothing)) Then
                    reader.Close()
                End If
            End Try
        End Function

#End Region

#Region "Multiple Record-level Functions"

        ''' <summary>
        ''' Deletes all rows matching the filter through the table's DeleteRecords procedure and
        ''' reports the number deleted through totalCount; sortOrder and count are not used on this
        ''' path.
        ''' </summary>
        Public Overrides Sub DeleteRecords(ByVal table As TableDefinition, ByVal filter As BaseFilter, ByVal sortOrder As OrderBy, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer)
            If (DisableStoredProcedures) Then
                MyBase.DeleteRecords(table, filter, sortOrder, startIndex, count, totalCount)
                Exit Sub
            End If

            ' A primary-key filter with startIndex 0 deletes through the single-record Delete
            ' procedure and reports exactly 1, since DeleteRecord throws when nothing was deleted.
            If ((Not filter Is Nothing) AndAlso TypeOf (filter) Is PrimaryKeyValueFilter AndAlso startIndex = 0) Then
                ' Special case to optimize Delete by Primary Key.
                Me.DeleteRecord(table, filter)
                totalCount = 1
                Exit Sub
            End If

            ' With no filter, the where parameter is NULL, leaving the procedure to decide what an
            ' unfiltered delete covers.
            Dim spName As String = table.TableStoredProcPrefix + "DeleteRecords"
            Dim cn As IDbConnection = Nothing
            Try
                Dim whereExpression As String = ""
                If (Not filter Is Nothing) Then
                    ' The filter is turned into SQL with no join list, so no join clause is sent
                    ' to this procedure.
                    Dim f As FilterExpression = filter.ToSql(Me.GenArgs, Nothing)
                    If (Not f Is Nothing) Then
                        whereExpression = f.Expression
                    End If
                End If

                cn = SqlTransaction.GetExistingTransaction.GetADOConnectionByName(Me.ConnectionName)
                Dim txn As IDbTransaction = SqlTransaction.GetExistingTransaction.GetADOTransaction(cn, True)
                Dim cmd As IDbCommand = SqlProvider.GetCommand(spName, cn)
                cmd.Transaction = txn
                cmd.CommandType = CommandType.StoredProcedure

                Dim whereParameter As IDataParameter
                whereParameter = SqlProvider.GetParameter("@p_where_str", SqlDbType.NVarChar, cn)
                ' An empty where expression reaches the procedure as SQL NULL.
                whereParameter.Value = IIf(IsNothing(whereExpression) Or whereExpression.Length = 0, DBNull.Value, whereExpression)
                cmd.Parameters.Add(whereParameter)

                Dim numOfDeleted As IDataParameter
                ' The procedure reports the deleted count through this output parameter, which is
                ' read after execution.
                numOfDeleted = SqlProvider.GetParameter("@p_num_deleted", SqlDbType.Int, cn)
                numOfDeleted.Direction = ParameterDirection.Output
                cmd.Parameters.Add(numOfDeleted)

                cmd.ExecuteNonQuery()

                ' Converting the output to Integer needs the procedure to set it; a DBNull value
                ' would make this conversion fail.
                totalCount = CType(numOfDeleted.Value, Integer)
            Catch ex As Exception
                Dim ex2 As Exception = RDbAdapterUtils.ConvertDBException(cn, ex, BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.DeleteRecords), Me.AdapterMetaData.AdapterType)
                Throw ex2
            End Try
        End Sub

#End Region

#Region "Select queries"

        ''' <summary>
        ''' Fills the ByRef select, where, sort and join strings and the page values that the stored
        ''' procedures take as parameters. Inputs left as Nothing leave their matching outputs
        ''' untouched, except the join string and the page values, which are set on every call.
        ''' </summary>
        Protected Sub GetParameters(ByVal selection As SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal sortOrder As OrderBy, ByVal joinList As TableJoinList, ByVal startIndex As Integer, ByVal count As Integer, ByRef selectStr As String, ByRef whereStr As String, ByRef sortStr As String, ByRef joinStr As String, ByRef pageNumber As Integer, ByRef batchsize As Integer)

            ' For the stored procs, we need to resolve BaseFilters to
            ' where clauses, and OrderBys to sort columns.

            ' We are passed numbers for startIndex and count.  We need
            ' to translate this into a page number and batch size.

            If (joinList Is Nothing) Then
                ' A caller that passes Nothing still gets a working join list, but the list built
                ' here is not visible to that caller.
                joinList = New TableJoinList()
            End If

            If (Not selection Is Nothing) Then
                ' The selection is rendered against the same join list as the filter and sort, so
                ' their tables end up in one FROM clause.
                selectStr = selection.ToSql(Me.GenArgs, joinList)
            End If

            If (Not join Is Nothing) Then
                ' The join filter is rendered against the join list; only the list is used
                ' afterwards, not the returned expression.
                Dim joinExpr As FilterExpression = join.ToSql(Me.GenArgs, joinList)
            End If

            If (Not filter Is Nothing) Then
                ' A filter that renders to Nothing leaves whereStr as it was, usually Nothing.
                Dim whereExpr As FilterExpression = filter.ToSql(Me.GenArgs, joinList)
                If (Not whereExpr Is Nothing) Then
                    whereStr = whereExpr.Expression
                End If
            End If

            If (Not sortOrder Is Nothing) Then
                ' The sort order is resolved before rendering, adding any tables it needs to the
                ' join list.
                Dim finalSortOrder As OrderBy = sortOrder.Resolve(Me.GenArgs, joinList)

                sortStr = finalSortOrder.ToSql(Me.GenArgs, joinList)
            End If

            ' The joined FROM text is built from everything added to the join list above; blank
            ' text becomes Nothing so callers send SQL NULL.
            joinStr = RDbAdapterUtils.GenerateJoinedFromClause("", joinList, Me.AdapterMetaData.AdapterType)
            If (joinStr.Trim() = "") Then
                joinStr = Nothing
            End If

            ' Translate startIndex + count into pageNumber and pageSize.
            pageNumber = startIndex + 1
            ' Pages are 1-based: startIndex 40 with count 20 gives 40/20 = 2, plus 1 = page 3, and
            ' startIndex 45 gives floor(2.25) + 1 = 3 as well. With count 0 or less, pageNumber is
            ' startIndex + 1 and the batch size stays at that count.
            If (count > 0) Then pageNumber = CType(Math.Floor(CType(startIndex, Double) / CType(count, Double)), Integer) + 1
            ' The batch size is the count unchanged, so the caller's row count becomes the page
            ' size.
            batchsize = count
        End Sub

        ''' <summary>
        ''' Decides the sort order for list and statistic queries, adding the table's default sort
        ''' or a first sortable column when the caller gave none, so paged results have a defined
        ''' order.
        ''' </summary>
        Protected Function GetFinalOrderBy(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal sortOrder As OrderBy) As OrderBy
            ' A sort order that is not read-only is returned untouched, with no defaults appended.
            If ((Not (sortOrder Is Nothing)) AndAlso (Not (sortOrder.IsReadOnly))) Then
                Return sortOrder
            End If

            Dim sortByColumns As Boolean = True

            ' Only under the RowNum paging method: if any requested sort column is sortable, the
            ' default sort columns are not appended.
            If ((table.PagingMethod = "RowNum") AndAlso (Not (sortOrder Is Nothing)) AndAlso (sortOrder.Items.Length > 0)) Then
                For Each oi As OrderByItem In sortOrder.Items
                    If (oi.Column.IsValuesSortable(_AdapterMetaData)) Then
                        sortByColumns = False
                        Exit For
                    End If
                Next
            End If

            ' If the caller has specified a sortOrder, then use the
            ' provided sort order to fetch the records. If not,
            ' then fetch the records using the default sort order.
            ' If a provided sort column is sortable, sortByColumns
            ' is false and no default sort columns are added.
            Dim finalSortOrder As OrderBy
            ' With no sort order or an empty one, the table's default sort is cloned. If that is
            ' empty too, the first sortable column of requestedSelection is used ascending. If no
            ' column is sortable, the result stays unsorted.
            If ((sortOrder Is Nothing) OrElse (sortOrder.Items.Length = 0)) Then
                finalSortOrder = table.DefaultSort.Clone()

                If ((finalSortOrder Is Nothing) OrElse (finalSortOrder.Items.Length = 0)) Then
                    ' If all else fails and we have no sort order, use the first sortable RDBMS column.

                    For Each item As SqlBuilderColumnOperation In requestedSelection.Items
                        If (item.Column.IsValuesSortable(Me.AdapterMetaData)) Then
                            finalSortOrder = New OrderBy(True, False)
                            finalSortOrder.AddColumn(item.Column, OrderByItem.OrderDir.Asc)
                            Exit For
                        End If
                    Next
                End If
            Else
                ' The caller's sort is cloned, then default sort columns not already in it are
                ' appended. For example, a read-only sort on Name with default sort on ID gives
                ' Name then ID, but under RowNum paging with Name sortable it stays just Name.
                finalSortOrder = sortOrder.Clone()

                ' If we need to sort by secondary columns, add those
                If (sortByColumns AndAlso (Not table.DefaultSort Is Nothing) AndAlso (table.DefaultSort.Items.Length > 0)) Then
                    For Each item As OrderByItem In table.DefaultSort.Clone().Items
                        If (finalSortOrder.GetColumn(item.Column) Is Nothing) Then
                            finalSortOrder.AddColumn(item.Column, item.AliasInfo, item.OrderDirection)
                        End If
                    Next
                End If
            End If

            ' May return Nothing or an empty order; GetParameters then leaves the sort string
            ' unset.
            Return finalSortOrder
        End Function

#End Region

    End Class ' End of StoredProceduresSQLServerAdapter class definition

End Namespace ' BaseClasses.Data.SqlProvider
