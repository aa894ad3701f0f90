' Implements the relational data adapter contract for SQL Server by calling per-table stored
' procedures, each named from the table's TableStoredProcPrefix plus a fixed suffix such as
' GetList, DrillDown, GetStats, Export, Add, Update, Delete, Get or DeleteRecords. Read methods
' turn the caller's selection, filter and sort order into SQL text through GetParameters and the
' shared GenArgs. They pass that text as NVARCHAR parameters with a page number and batch size,
' then build RecordValue objects from the reader through RDbAdapterUtils.MakeObjects. Write
' methods bind one parameter per column and read output parameters back for generated keys or
' affected-row counts. Each database call gets its connection and transaction from the current
' SqlTransaction by ConnectionName, so that name must be set first, and errors inside the command
' code are rethrown through RDbAdapterUtils.ConvertDBException.
Imports GalvaVik.Base.Utils

Namespace GalvaVik.Base.Data.SqlProvider

    Public Class StoredProceduresSQLServerAdapter
        Implements IRelationalDataAdapter

#Region "Private instance variables"

        ''' <summary>
        ''' Looked up in the current SqlTransaction on every database call to choose the ADO
        ''' connection. It stays Nothing unless it is set through the property or the two-argument
        ''' constructor.
        ''' </summary>
        Private _ConnectionName As String
        Private _ApplicationName As String
        ''' <summary>
        ''' Fixed by the constructor to SQL Server with stored-procedure generation. Its AdapterType
        ''' is passed to RDbAdapterUtils for parameter naming, join clause generation and exception
        ''' conversion.
        ''' </summary>
        Private _AdapterMetaData As AdapterMetaData
        ''' <summary>
        ''' Created once per adapter. Every ToSql and Resolve call in this class receives it, so all
        ''' generated fragments share the same adapter back-reference and the same
        ''' SqlFragmentEncoder.
        ''' </summary>
        Private _GenArgs As SqlGenerationArgs

#End Region

#Region "Public properties"

        ''' <summary>
        ''' Overridable with no validation. The value is read again at the start of each data call
        ''' rather than cached, so changing it redirects later calls to another connection.
        ''' </summary>
        Public Overridable Property ConnectionName() As String
            Get
                Return _ConnectionName
            End Get
            Set(ByVal value As String)
                Me._ConnectionName = value
            End Set
        End Property

        Public Overridable Property ApplicationName() As String
            Get
                Return _ApplicationName
            End Get
            Set(ByVal value As String)
                Me._ApplicationName = value
            End Set
        End Property

#End Region

#Region "Protected properties"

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

#End Region

#Region "Constructor"

        ' Creates a new instance of an SQL Server stored-procedures-based relational DB adapter.
        Public Sub New()
            ' Setup the variables that are to be set for an SQL Server adapter instance

            'Setup AdapterMetaData
            _AdapterMetaData = New AdapterMetaData()
            ' These two values are fixed for the life of the instance. AdapterType is the value
            ' the exception converter and the parameter-name helper receive on every call.
            _AdapterMetaData.AdapterType = AdapterMetaData.SQLAdapterType.SQLServer
            _AdapterMetaData.SQLGeneration = AdapterMetaData.SQLGenerationType.StoredProcedure

            'Setup GenArgs
            _GenArgs = New SqlGenerationArgs()
            ' GenArgs points back at this adapter, so code that receives GenArgs during SQL
            ' generation can reach the adapter that issued the request.
            _GenArgs.Adapter = Me
            _GenArgs.Encoder = New SqlFragmentEncoder()
        End Sub

        ''' <summary>
        ''' Convenience constructor that fills both names after the default setup has run.
        ''' </summary>
        Public Sub New(ByVal connectionName As String, ByVal applicationName As String)
            ' Runs the parameterless constructor first, so the metadata and GenArgs already exist
            ' when the property setters run.
            Me.New()
            Me.ConnectionName = connectionName
            Me.ApplicationName = applicationName
        End Sub
#End Region

        Public Overridable Function GetCount(ByVal table As GalvaVik.Base.Data.TableDefinition, ByVal distinctSelection As GalvaVik.Base.Data.SqlBuilderColumnSelection, ByVal filter As GalvaVik.Base.Data.BaseFilter) As Long Implements IRelationalDataAdapter.GetCount
            ' Declared as Integer because it is passed ByRef to the Integer totalCount parameter
            ' of GetRecordValues; the value is widened to Long when it is returned.
            Dim totalCount As Integer = 0
            ' startIndex 1 with count 0 keeps GetRecordValues from taking its primary-key
            ' shortcut, which only applies at startIndex 0. GetParameters then gives batch size 0,
            ' so only the count result set is read. For example, the stored procedure receives
            ' page 2 and batch 0, and the returned list is discarded.
            GetRecordValues(table, distinctSelection, Nothing, Nothing, filter, Nothing, 1, 0, totalCount)
            Return totalCount
        End Function

        ''' <summary>
        ''' Fetches one page of records through the GetList procedure and reports the total number
        ''' of matching rows through totalCount. workingSelection and distinctSelection are not used
        ''' here.
        ''' </summary>
        Public Overridable Function GetRecordValues(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal workingSelection As SqlBuilderColumnSelection, ByVal distinctSelection As SqlBuilderColumnSelection, ByVal filter As BaseFilter, ByVal sortOrder As SqlBuilderSortOrder, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer) As System.Collections.ArrayList Implements IRelationalDataAdapter.GetRecordValues
            ' A primary-key filter at the first position is answered by the single-record Get
            ' procedure instead of GetList. totalCount is then set to 1 only when a record comes
            ' back.
            If startIndex = 0 AndAlso Not filter Is Nothing AndAlso TypeOf filter Is PrimaryKeyValueFilter Then
                Dim recList As New ArrayList(1)
                ' GetRecordValue throws when the Get procedure yields zero or several rows, so
                ' that error propagates to the caller unconverted by this method's own handler.
                Dim recVal As RecordValue = Me.GetRecordValue(table, CType(filter, PrimaryKeyValueFilter))
                If Not recVal Is Nothing Then
                    recList.Add(recVal)
                    totalCount = 1
                End If
                Return recList
            End If

            ' Load all the individual record values one by one into a collection
            Dim cn As IDbConnection
            ' Name of the listing procedure, such as prefix plus "GetList". The procedure must
            ' exist in the database with the parameter names bound below.
            Dim sp As String = table.TableStoredProcPrefix + "GetList"
            Dim dr As System.Data.IDataReader = Nothing
            Try

                'Get the connection based on the connection name
                cn = SqlTransaction.GetExistingTransaction.GetADOConnectionByName(Me.ConnectionName)
                ' Read paths in this class pass False here and write paths pass True, so the flag
                ' separates read calls from write calls when the current transaction is queried.
                Dim trans As IDbTransaction = SqlTransaction.GetExistingTransaction.GetADOTransaction(cn, False)

                Dim cmd As IDbCommand = SqlProvider.GetCommand(sp, cn)
                cmd.Transaction = trans
                cmd.CommandType = CommandType.StoredProcedure

                ' Load stored procedure parameters
                Dim whereStr As String = Nothing
                Dim sortStr As String = Nothing
                Dim joinStr As String = Nothing
                Dim pageNumber As Integer = 0
                Dim batchsize As Integer = 0

                ' No selection is passed, so no select string is produced; GetList returns the
                ' table's own columns. The sort order is first completed by GetFinalOrderBy with
                ' the table's default sort or a fallback column.
                Me.GetParameters(Nothing, filter, GetFinalOrderBy(table, requestedSelection, sortOrder), Nothing, startIndex, count, Nothing, whereStr, sortStr, joinStr, pageNumber, batchsize)

                Dim p_join_str As IDataParameter = SqlProvider.GetParameter("@p_join_str", SqlDbType.NVarChar, cn)
                ' Len of Nothing is 0 in Visual Basic, so both a missing and an empty join string
                ' are sent as DBNull rather than as an empty NVARCHAR.
                p_join_str.Value = IIf(Len(joinStr) = 0, DBNull.Value, joinStr)
                cmd.Parameters.Add(p_join_str)

                Dim p_where_str As IDataParameter = SqlProvider.GetParameter("@p_where_str", SqlDbType.NVarChar, cn)
                p_where_str.Value = IIf(Len(whereStr) = 0, DBNull.Value, whereStr)
                cmd.Parameters.Add(p_where_str)

                Dim p_sort_str As IDataParameter = SqlProvider.GetParameter("@p_sort_str", SqlDbType.NVarChar, cn)
                p_sort_str.Value = IIf(Len(sortStr) = 0, DBNull.Value, sortStr)
                cmd.Parameters.Add(p_sort_str)

                Dim p_page_number As IDataParameter = SqlProvider.GetParameter("@p_page_number", SqlDbType.Int, cn)
                ' One-based page number computed by GetParameters. For example, startIndex 40 with
                ' count 20 gives page 3.
                p_page_number.Value = pageNumber
                cmd.Parameters.Add(p_page_number)

                Dim p_batch_size As IDataParameter = SqlProvider.GetParameter("@p_batch_size", SqlDbType.Int, cn)
                p_batch_size.Value = batchsize
                cmd.Parameters.Add(p_batch_size)

                ' Execute the stored procedure

                If batchsize < 1 Then
                    ' With no rows requested only the count result set is consumed, so
                    ' SingleResult tells the provider that any further result sets can be skipped.
                    dr = SqlTransaction.ExecuteReader(cmd, CommandBehavior.SequentialAccess Or CommandBehavior.SingleResult)
                Else
                    dr = SqlTransaction.ExecuteReader(cmd, CommandBehavior.SequentialAccess)
                End If


                ' The first result set is expected to hold one row whose first column is the total
                ' match count, independent of paging.
                dr.Read()
                totalCount = dr.GetInt32(0)

                ' Capacity is the smaller of the page size and the total, plus one. For example,
                ' batch 20 with 7 matches reserves 8 slots, and batch 0 reserves 1.
                Dim recList As New ArrayList(Math.Min(batchsize, totalCount) + 1)

                Dim tran As SqlTransaction
                tran = SqlTransaction.GetExistingTransaction()

                ' Create objects from the data
                If batchsize >= 1 Then
                    ' The second result set holds the page of rows and is only read when a
                    ' positive batch size was requested.
                    dr.NextResult()
                    ' Rows are mapped using the caller's requested selection, so its column order
                    ' must match the columns GetList returns.
                    RDbAdapterUtils.MakeObjects(requestedSelection, dr, recList, totalCount)
                End If

                recList.TrimToSize()

                ' ArrayList.Clone is a shallow copy: the caller gets a new list object holding the
                ' same RecordValue instances.
                Return CType(recList.Clone(), ArrayList)

            Catch e As Exception
                ' cn may still be Nothing here if the connection lookup itself failed; it is
                ' passed to the converter as it is.
                Throw RDbAdapterUtils.ConvertDBException(cn, e, "Unable to get record list. ", Me.AdapterMetaData.AdapterType)
            Finally
                ' $$$$ IMP: The DataReader must be closed before any other method can be called on the connection.
                If dr IsNot Nothing Then
                    ' Closing in Finally ensures the reader is released on both the success path
                    ' and the error path.
                    dr.Close()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Returns column values, optionally distinct, for a drill-down style query through the
        ''' DrillDown procedure. All four table and selection arguments are required, and each
        ''' missing one raises ArgumentNullException before any SQL is built.
        ''' </summary>
        Public Overridable Function GetColumnValues(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal workingSelection As SqlBuilderColumnSelection, ByVal distinctSelection As SqlBuilderColumnSelection, ByVal filter As BaseFilter, ByVal sortOrder As SqlBuilderSortOrder, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer) As System.Collections.ArrayList Implements IRelationalDataAdapter.GetColumnValues
            If table Is Nothing Then
                Throw New ArgumentNullException("table")
            End If
            If requestedSelection Is Nothing Then
                Throw New ArgumentNullException("requestedSelection")
            End If
            If workingSelection Is Nothing Then
                Throw New ArgumentNullException("workingSelection")
            End If
            If distinctSelection Is Nothing Then
                Throw New ArgumentNullException("distinctSelection")
            End If

            ' Load all the individual record values one by one into a collection
            Dim cn As IDbConnection

            ' Sort order need to be dealt with as follows:
            ' 1. Non-unique sort columns, such as the foreign key, should be removed for distinct column value lists.
            ' 2. For distinct column value lists, we can only sort by the distinct column. The selection by itself
            '    can no longer be relied upon to provide a defautl sort column as was the case when we were only
            '    dealing with a single column selection. For this reason, sort columns for distinct column value lists
            '    must be forcibly added to the selection.

            ' To summarize, if we are dealing with distinct column value lists do the following:
            ' * Make sure that sort columns in the sort order are included in the selection if we are dealing with a
            '   distinct column value list. If a sort column is unique, then the selection works fine as well.
            '   And, we don't want to force the inclusion of non-unique sort columns in the selection since that may
            '   change the semantics of the "set".

            Dim joinList As New TableJoinList()
            ' Distinctness is taken from distinctSelection, not from the requested selection,
            ' whose own flag is cleared below.
            Dim isDistinct As Boolean = distinctSelection.IsDistinct

            ' Always set the distinct flag on the requested selection to false before resolving it and
            ' making the SQL select string. This is because the distinct flag (if set to true) will
            ' generate a SELECT DISTINCT query from the SQL builder which will mess up the DISTINCT
            ' column operation already applied by the caller. The requestedSelection being passed in
            ' is a join-resolved result from the caller (ColumnDefinition.GetRecordValue()) and we should
            ' just use it as is.

            Dim requestedSelectionInternal = CType(requestedSelection.Clone(), SqlBuilderColumnSelection)
            ' Resolve runs on a clone, so the caller's selection is untouched. Any joins it needs
            ' are collected into joinList, which later feeds the join clause through
            ' GetParameters.
            requestedSelectionInternal = CType(requestedSelectionInternal.Resolve(Me.GenArgs, joinList), SqlBuilderColumnSelection)
            requestedSelectionInternal.IsDistinct = False
            ' Foreign-key columns are kept as single columns, so the select list contains only the
            ' columns the caller asked for.
            requestedSelectionInternal.ExpandForeignKeyColums = False

            ' The working selection's first item decides whether empty strings become NULL. Only
            ' the first item is copied, which matches the single column whose values are being
            ' listed.
            If workingSelection.Items(0).Operation = SqlBuilderColumnOperation.OperationType.EmptyStrToNull Then
                requestedSelectionInternal.Items(0).Operation = SqlBuilderColumnOperation.OperationType.EmptyStrToNull

            End If

            ' Despite the name, sp here holds the generated select text, not a procedure name. It
            ' is produced while the first item still carries the EmptyStrToNull operation and is
            ' sent as @p_select_str.
            Dim sp As String = requestedSelectionInternal.ToSql(Me.GenArgs, joinList)
            ' The operation is reset before GetParameters renders the same selection again, so
            ' @p_select_str_b carries the plain columns without the empty-string conversion.
            requestedSelectionInternal.Items(0).Operation = SqlBuilderColumnOperation.OperationType.None

            ' When sortOrder is Nothing, no sort string is produced and the procedure receives
            ' DBNull for @p_sort_str.
            Dim finalOrderBy As SqlBuilderSortOrder = sortOrder
            If Not finalOrderBy Is Nothing Then
                ' Clone the sort order so that we do not modify the order by of the caller
                finalOrderBy = CType(sortOrder.Clone(), SqlBuilderSortOrder)
                ' Resolve all columns in the sort order and get rid of the aliases 
                ' created to break recursion in user defined filters and order bys 
                finalOrderBy = CType(finalOrderBy.Resolve(Me.GenArgs, joinList), SqlBuilderSortOrder)


                ' The sort columns must be added to the selection if we are dealing with
                ' distinct column values.
                If isDistinct Then
                    For Each sortDirection As SqlBuilderSortDirection In finalOrderBy.Items
                        ' Only sort columns missing from the selection are appended, with no
                        ' operation. This way a distinct list can still be ordered by them without
                        ' changing columns already selected.
                        If requestedSelectionInternal.GetColumn(sortDirection.Column) Is Nothing Then
                            requestedSelectionInternal.AddColumn(sortDirection.Column, sortDirection.AliasInfo, SqlBuilderColumnOperation.OperationType.None)
                        End If
                    Next
                End If
            End If

            ' Load stored procedure parameters
            Dim whereStr_b As String = Nothing
            Dim sortStr As String = Nothing
            Dim joinStr As String = Nothing
            Dim selectStr_b As String = Nothing
            Dim pageNumber As Integer = 0
            Dim batchsize As Integer = 0

            ' joinList already holds joins from the selection and sort resolution. GetParameters
            ' adds the filter's joins to the same list, so the join string covers all three
            ' sources.
            Me.GetParameters(requestedSelectionInternal, filter, finalOrderBy, joinList, startIndex, count, selectStr_b, whereStr_b, sortStr, joinStr, pageNumber, batchsize)

            ' Name of the drill-down procedure, such as prefix plus "DrillDown".
            Dim sp_Drill As String = table.TableStoredProcPrefix + "DrillDown"
            Dim dr As System.Data.IDataReader = Nothing
            Try
                'Get the connection based on the connection name
                cn = SqlTransaction.GetExistingTransaction.GetADOConnectionByName(Me.ConnectionName)
                Dim trans As IDbTransaction = SqlTransaction.GetExistingTransaction.GetADOTransaction(cn, False)

                Dim drcmd As IDbCommand = SqlProvider.GetCommand(sp_Drill, cn)
                drcmd.Transaction = trans
                drcmd.CommandType = CommandType.StoredProcedure

                Dim p_select_str As IDataParameter = SqlProvider.GetParameter("@p_select_str", SqlDbType.NVarChar, cn)
                ' Empty or missing select text is sent as DBNull, as with the other string
                ' parameters.
                p_select_str.Value = IIf(Len(sp) = 0, DBNull.Value, sp)
                drcmd.Parameters.Add(p_select_str)

                Dim p_is_distinct As IDataParameter = SqlProvider.GetParameter("@p_is_distinct", SqlDbType.Int, cn)
                ' Sent as an integer, 1 for distinct and 0 otherwise, rather than as a bit.
                p_is_distinct.Value = IIf(isDistinct, 1, 0)
                drcmd.Parameters.Add(p_is_distinct)

                Dim p_select_str_b As IDataParameter = SqlProvider.GetParameter("@p_select_str_b", SqlDbType.NVarChar, cn)
                ' Second select string, which includes any sort columns appended for distinct
                ' lists, rendered by GetParameters from the internal selection.
                p_select_str_b.Value = IIf(Len(selectStr_b) = 0, DBNull.Value, selectStr_b)
                drcmd.Parameters.Add(p_select_str_b)


                Dim p_join_str As IDataParameter = SqlProvider.GetParameter("@p_join_str", SqlDbType.NVarChar, cn)
                p_join_str.Value = IIf(Len(joinStr) = 0, DBNull.Value, joinStr)
                drcmd.Parameters.Add(p_join_str)


                Dim p_where_str As IDataParameter = SqlProvider.GetParameter("@p_where_str", SqlDbType.NVarChar, cn)
                p_where_str.Value = IIf(Len(whereStr_b) = 0, DBNull.Value, whereStr_b)

                drcmd.Parameters.Add(p_where_str)


                Dim p_sort_str As IDataParameter = SqlProvider.GetParameter("@p_sort_str", SqlDbType.NVarChar, cn)
                p_sort_str.Value = IIf(Len(sortStr) = 0, DBNull.Value, sortStr)
                drcmd.Parameters.Add(p_sort_str)

                Dim p_page_number As IDataParameter = SqlProvider.GetParameter("@p_page_number", SqlDbType.Int, cn)
                p_page_number.Value = pageNumber
                drcmd.Parameters.Add(p_page_number)

                Dim p_batch_size As IDataParameter = SqlProvider.GetParameter("@p_batch_size", SqlDbType.Int, cn)
                p_batch_size.Value = batchsize
                drcmd.Parameters.Add(p_batch_size)

                ' Execute the stored procedure
                dr = SqlTransaction.ExecuteReader(drcmd, CommandBehavior.SequentialAccess)

                dr.Read()
                ' As with GetList, the first result set carries the total count in its first
                ' column.
                totalCount = dr.GetInt32(0)

                ' Capacity has no extra slot here. With batch size 0 the list starts empty and
                ' stays empty because no rows are read.
                Dim recList As New ArrayList(Math.Min(batchsize, totalCount))
                If batchsize >= 1 Then
                    dr.NextResult()
                    ' Rows are mapped with the caller's original selection, not the internal copy,
                    ' even when sort columns were appended to the internal copy.
                    RDbAdapterUtils.MakeObjects(requestedSelection, dr, recList, totalCount)
                End If

                recList.TrimToSize()
                ' Unlike GetRecordValues, the trimmed list itself is returned rather than a clone.
                Return recList
            Catch e As Exception
                Throw RDbAdapterUtils.ConvertDBException(cn, e, "Unable to get column values. ", Me.AdapterMetaData.AdapterType)
            Finally
                If Not dr Is Nothing Then dr.Close()
            End Try
        End Function

        ''' <summary>
        ''' Runs the GetStats procedure and returns its single row as a RecordValue. The procedure
        ''' must return exactly one row. totalCount is never assigned here.
        ''' </summary>
        Public Overridable Function GetStatistic(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal workingSelection As SqlBuilderColumnSelection, ByVal distinctSelection As SqlBuilderColumnSelection, ByVal filter As BaseFilter, ByVal sortOrder As SqlBuilderSortOrder, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer) As RecordValue Implements IRelationalDataAdapter.GetStatistic

            Dim cn As IDbConnection

            ' Load stored procedure parameters

            Dim selectStr As String = Nothing
            Dim whereStr As String = Nothing
            Dim sortStr As String = Nothing
            Dim joinStr As String = Nothing
            Dim pageNumber As Integer = 0
            Dim batchsize As Integer = 0

            ' Unlike GetRecordValues, the selection is rendered into a select string, so GetStats
            ' computes over the requested columns and the completed sort order.
            Me.GetParameters(requestedSelection, filter, GetFinalOrderBy(table, requestedSelection, sortOrder), Nothing, startIndex, count, selectStr, whereStr, sortStr, joinStr, pageNumber, batchsize)

            Dim sp As String = table.TableStoredProcPrefix + "GetStats"
            Dim dr As System.Data.IDataReader = Nothing
            Try
                'Get the connection based on the connection name
                cn = SqlTransaction.GetExistingTransaction.GetADOConnectionByName(Me.ConnectionName)
                Dim trans As IDbTransaction = SqlTransaction.GetExistingTransaction.GetADOTransaction(cn, False)

                Dim cmd As IDbCommand = SqlProvider.GetCommand(sp, cn)
                cmd.Transaction = trans


                cmd.CommandType = CommandType.StoredProcedure

                Dim p_select_str As IDataParameter = SqlProvider.GetParameter("@p_select_str", SqlDbType.NVarChar, cn)
                p_select_str.Value = IIf(Len(selectStr) = 0, DBNull.Value, selectStr)
                cmd.Parameters.Add(p_select_str)

                Dim p_join_str As IDataParameter = SqlProvider.GetParameter("@p_join_str", SqlDbType.NVarChar, cn)
                p_join_str.Value = IIf(Len(joinStr) = 0, DBNull.Value, joinStr)
                cmd.Parameters.Add(p_join_str)

                Dim p_where_str As IDataParameter = SqlProvider.GetParameter("@p_where_str", SqlDbType.NVarChar, cn)
                p_where_str.Value = IIf(Len(whereStr) = 0, DBNull.Value, whereStr)
                cmd.Parameters.Add(p_where_str)

                Dim p_sort_str As IDataParameter = SqlProvider.GetParameter("@p_sort_str", SqlDbType.NVarChar, cn)
                p_sort_str.Value = IIf(Len(sortStr) = 0, DBNull.Value, sortStr)
                cmd.Parameters.Add(p_sort_str)

                Dim p_page_number As IDataParameter = SqlProvider.GetParameter("@p_page_number", SqlDbType.Int, cn)
                p_page_number.Value = pageNumber
                cmd.Parameters.Add(p_page_number)

                Dim p_batch_size As IDataParameter = SqlProvider.GetParameter("@p_batch_size", SqlDbType.Int, cn)
                p_batch_size.Value = batchsize
                cmd.Parameters.Add(p_batch_size)

                ' Execute the stored procedure
                Dim cmdBehavior As CommandBehavior

                ' The statistics call expects one row in one result set, and all three flags
                ' describe that shape to the provider.
                cmdBehavior = CommandBehavior.SequentialAccess Or CommandBehavior.SingleRow Or CommandBehavior.SingleResult

                dr = SqlTransaction.ExecuteReader(cmd, cmdBehavior)

                Dim recList As New ArrayList(1)
                ' The result limit of 1 passed to MakeObjects matches the single row requested.
                RDbAdapterUtils.MakeObjects(requestedSelection, dr, recList, 1)

                ' Raised for zero rows as well as several, and then converted by the handler below
                ' like any database error.
                If recList.Count <> 1 Then
                    Throw New ArgumentOutOfRangeException("The GetStatistics function should not return more than one record.")
                End If

                Return CType(recList(0), RecordValue)

            Catch e As Exception
                Throw RDbAdapterUtils.ConvertDBException(cn, e, "Unable to get table statistics. ", Me.AdapterMetaData.AdapterType)
            Finally
                ' $$$$ IMP: The DataReader must be closed before any other method can be called on the connection.
                If Not dr Is Nothing Then dr.Close()
            End Try
        End Function

        ''' <summary>
        ''' Streams export text from the Export procedure, joining the first column of each row with
        ''' CRLF. The format argument is not read by this method.
        ''' </summary>
        Public Overridable Function ExportRecordData(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal workingSelection As SqlBuilderColumnSelection, ByVal distinctSelection As SqlBuilderColumnSelection, ByVal filter As BaseFilter, ByVal sortOrder As SqlBuilderSortOrder, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer, ByVal format As String) As String Implements IRelationalDataAdapter.ExportRecordData
            If table Is Nothing Then
                Throw New ArgumentNullException("table")
            End If
            If requestedSelection Is Nothing Then
                Throw New ArgumentNullException("requestedSelection")
            End If
            ' Any sort order, even an empty one, is rejected because the Export procedure takes no
            ' sort parameter.
            If (Not sortOrder Is Nothing) Then
                Throw New NotImplementedException("Export does not currently support sorting.")
            End If
            Dim totalPages As Integer = startIndex + 1
            ' startIndex 0 always passes. A later page is accepted only when count is at least
            ' TableAccess.MAX_BATCH_SIZE. For example, startIndex 2 with a smaller count is
            ' rejected.
            If totalPages > 1 AndAlso count < TableAccess.MAX_BATCH_SIZE Then
                Throw New NotImplementedException("Export does not currently support paging.")
            End If

            ' Load all the individual record values one by one into a collection
            Dim cn As IDbConnection
            Dim sp As String = table.TableStoredProcPrefix + "Export"
            Dim dr As System.Data.IDataReader = Nothing
            Try

                ' Load stored procedure parameters

                Dim selectStr As String = Nothing
                Dim whereStr As String = Nothing
                Dim sortStr As String = Nothing
                Dim joinStr As String = Nothing
                Dim pageNumber As Integer = 0
                Dim batchsize As Integer = 0
                Dim joinList As New TableJoinList
                ' Both stay empty, so the title and select parameters always reach the procedure
                ' as DBNull.
                Dim title As String = ""
                Dim select_list As String = ""

                ' Only the filter and paging are rendered. The select and sort outputs are
                ' discarded, and the page values are computed but not sent to Export.
                Me.GetParameters(Nothing, filter, Nothing, joinList, startIndex, count, Nothing, whereStr, Nothing, joinStr, pageNumber, batchsize)

                'Get the connection based on the connection name
                cn = SqlTransaction.GetExistingTransaction.GetADOConnectionByName(Me.ConnectionName)
                Dim trans As IDbTransaction = SqlTransaction.GetExistingTransaction.GetADOTransaction(cn, False)

                Dim cmd As IDbCommand = SqlProvider.GetCommand(sp, cn)
                cmd.Transaction = trans
                cmd.CommandType = CommandType.StoredProcedure

                Dim p_title_str As IDataParameter = SqlProvider.GetParameter("@p_title_str", SqlDbType.NVarChar, cn)
                p_title_str.Value = IIf(Len(title) = 0, DBNull.Value, title)
                cmd.Parameters.Add(p_title_str)


                Dim p_select_str As IDataParameter = SqlProvider.GetParameter("@p_select_str", SqlDbType.NVarChar, cn)
                p_select_str.Value = IIf(Len(select_list) = 0, DBNull.Value, select_list)
                cmd.Parameters.Add(p_select_str)


                Dim p_join_str As IDataParameter = SqlProvider.GetParameter("@p_join_str", SqlDbType.NVarChar, cn)
                p_join_str.Value = IIf(Len(joinStr) = 0, DBNull.Value, joinStr)
                cmd.Parameters.Add(p_join_str)

                Dim p_where_str As IDataParameter = SqlProvider.GetParameter("@p_where_str", SqlDbType.NVarChar, cn)
                p_where_str.Value = IIf(Len(whereStr) = 0, DBNull.Value, whereStr)
                cmd.Parameters.Add(p_where_str)


                Dim p_num_exported As IDataParameter = SqlProvider.GetParameter("@p_num_exported", SqlDbType.Int, cn)
                ' The procedure reports how many rows it exported through this output parameter.
                ' The value is not read back into totalCount.
                p_num_exported.Direction = ParameterDirection.Output
                cmd.Parameters.Add(p_num_exported)

                ' Execute the stored procedure
                dr = SqlTransaction.ExecuteReader(cmd, CommandBehavior.SequentialAccess Or CommandBehavior.SingleResult)

                Dim sb As New System.Text.StringBuilder
                ' The first row is consumed before the loop, so only the rows after it are
                ' appended to the text.
                dr.Read()

                While dr.Read
                    ' dr.Item(0) is appended through StringBuilder.Append(Object), so each value
                    ' is written as its string form.
                    sb.Append(dr.Item(0))
                    sb.Append(vbCrLf)
                End While

                Return sb.ToString

            Catch e As Exception
                Throw RDbAdapterUtils.ConvertDBException(cn, e, "Unable to Export records. ", Me.AdapterMetaData.AdapterType)
            Finally
                ' $$$$ IMP: The DataReader must be closed before any other method can be called on the connection.
                If Not dr Is Nothing AndAlso Not dr.IsClosed Then dr.Close()
            End Try

        End Function

        ''' <summary>
        ''' Inserts one row through the Add procedure and returns its key, built from generated
        ''' output values and any primary-key values already on the record. Returns Nothing when no
        ''' key values are known.
        ''' </summary>
        Public Overridable Function InsertRecord(ByVal table As TableDefinition, ByVal recVal As RecordValue, ByVal columnsChanged() As Boolean) As KeyValue Implements IRelationalDataAdapter.InsertRecord
            ' Get the Add stored procedure parameters
            Dim cn As IDbConnection
            Dim sp_add As String = table.TableStoredProcPrefix + "Add"

            Try
                'Get the connection based on the connection name
                cn = SqlTransaction.GetExistingTransaction.GetADOConnectionByName(Me.ConnectionName)
                Dim trans As IDbTransaction = SqlTransaction.GetExistingTransaction.GetADOTransaction(cn, True)

                Dim addcmd As IDbCommand = SqlProvider.GetCommand(sp_add, cn)
                addcmd.Transaction = trans
                addcmd.CommandType = CommandType.StoredProcedure

                Dim val As Object
                Dim outputParameterList As New ArrayList
                Dim uniqueColumn As BaseColumn = Nothing

                ' Add the parameters to the command, one by one
                Dim param As IDataParameter
                Dim paramName As String
                Dim paramType As Object ' These variables are repeatedly used below
                For Each column As BaseColumn In table.ColumnList
                    Dim genGuid As Boolean = False
                    ' A primary-key GUID column whose database default contains NEWID() or
                    ' GENGUID() in any letter case is treated as generated, so its value must be
                    ' read back as an output parameter.
                    If column.IsPrimaryKeyElement AndAlso
                       column.ColumnType = BaseColumn.ColumnTypes.Unique_Identifier AndAlso
                       Not IsNothing(column.DatabaseDefaultValue) AndAlso
                       (StringUtils.InvariantUCase(column.DatabaseDefaultValue).IndexOf("NEWID()") >= 0 Or StringUtils.InvariantUCase(column.DatabaseDefaultValue).IndexOf("GENGUID()") >= 0) Then
                        genGuid = True
                        ' Holds only the last such column when several match. The key-building
                        ' loop below uses it to find that column's output parameter.
                        uniqueColumn = column
                    End If

                    ' Read-only columns get no input parameter at all, so the Add procedure must
                    ' not require one for them.
                    If Not column.IsValuesReadOnly Then
                        Dim index As Integer = table.ColumnList.IndexOf(column)
                        val = column.ToDatabaseValue(recVal.ColumnValues(index))
                        Dim hasChanged As Boolean = columnsChanged(index)

                        ' The parameter name is "@p_" plus the name RDbAdapterUtils derives from
                        ' the column's internal name and position, and it must match the
                        ' procedure's parameter name.
                        paramName = "@p_" + RDbAdapterUtils.GetSqlParameterName(column.InternalName, table.ColumnList.IndexOf(column), Me.AdapterMetaData.AdapterType)
                        paramType = SqlProvider.GetParameterType(column.DbDataType, cn)
                        param = SqlProvider.GetParameter(paramName, paramType, cn)

                        ' An unchanged column with no value gets whatever ToDatabaseValue yields
                        ' for an empty ColumnValue, but only when FormatValue of that empty value
                        ' produces non-empty text; otherwise it stays Nothing.
                        If hasChanged = False AndAlso IsNothing(val) Then
                            Dim compColVal As New ColumnValue(Nothing)
                            Dim colValFormat As String = column.FormatValue(compColVal)
                            If Len(colValFormat) > 0 Then
                                val = column.ToDatabaseValue(compColVal)
                            End If
                        End If

                        ' Nothing becomes DBNull; every other value is converted through
                        ' SqlProvider.GetParameterValue for the column's provider type.
                        If val Is Nothing Then
                            param.Value = DBNull.Value
                        Else
                            param.Value = SqlProvider.GetParameterValue(paramType, val, cn)
                        End If
                        addcmd.Parameters.Add(param)
                    End If

                    ' Identity primary-key columns and generated-GUID keys also get an output
                    ' parameter named with an "_out" suffix. The output parameters are collected
                    ' in column order.
                    If (column.IsIdentity AndAlso column.IsPrimaryKeyElement) Or genGuid Then
                        ' Add identity columns as output parameters
                        paramName = "@p_" + RDbAdapterUtils.GetSqlParameterName(column.InternalName, table.ColumnList.IndexOf(column), Me.AdapterMetaData.AdapterType) + "_out"
                        paramType = SqlProvider.GetParameterType(column.DbDataType, cn)
                        param = SqlProvider.GetParameter(paramName, paramType, cn)
                        param.Direction = ParameterDirection.Output
                        outputParameterList.Add(param)
                        addcmd.Parameters.Add(param)
                    End If
                Next

                ' Run the add command
                addcmd.ExecuteNonQuery()

                ' Construct the key from the output parameters
                Dim recKey As KeyValue = Nothing
                ' The output parameters were added in column order, so walking the columns again
                ' with the same test pairs each column with its parameter by position.
                If outputParameterList.Count > 0 Then
                    recKey = New KeyValue()
                    Dim index As Integer = 0

                    For Each column As BaseColumn In table.ColumnList
                        ' The same test used when the parameters were added. A generated-GUID
                        ' column only matches if it is the one kept in uniqueColumn.
                        If (column.IsIdentity AndAlso column.IsPrimaryKeyElement) Or (Not IsNothing(uniqueColumn) AndAlso column Is uniqueColumn) Then
                            param = CType(outputParameterList(index), IDataParameter)
                            ' Null outputs are skipped, so a key element is only added when the
                            ' procedure returned a value.
                            If param.Value IsNot DBNull.Value Then
                                recKey.AddElement(column, column.ParseDatabaseValue(param.Value))
                            End If
                            ' The index advances even for null outputs, so it stays aligned with
                            ' the positions in outputParameterList.
                            index += 1

                            ' The loop stops once every output parameter has been consumed, which
                            ' avoids indexing past the list.
                            If index >= outputParameterList.Count Then
                                Exit For
                            End If
                        End If
                    Next
                End If

                ' Primary-key values already present on the record are also added to the key,
                ' which covers keys supplied by the caller rather than generated.
                If table.IsHasPrimaryKey Then
                    ' If the record key has not been set or is partially set in the output parameters, use the primary key values from the record values, if any
                    For Each column As BaseColumn In table.PrimaryKey.Columns
                        Dim index As Integer = table.ColumnList.IndexOf(column)
                        If Not IsNothing(recVal.ColumnValues(index)) Then
                            If recKey Is Nothing Then
                                recKey = New KeyValue()
                            End If
                            recKey.AddElement(column, recVal.ColumnValues(index))
                        End If
                    Next
                End If

                ' A key with no usable elements is reported as Nothing, not as an empty KeyValue.
                If recKey Is Nothing OrElse recKey.IsNull Then
                    Return Nothing
                Else
                    Return recKey
                End If
            Catch e As Exception
                Throw RDbAdapterUtils.ConvertDBException(cn, e, "Unable to create record. ", Me.AdapterMetaData.AdapterType)
            End Try
        End Function

        ''' <summary>
        ''' Updates one row through the Update procedure, binding the key first and then every
        ''' non-identity, writable column. Zero affected rows is treated as an error.
        ''' </summary>
        Public Overridable Sub UpdateRecord(ByVal table As TableDefinition, ByVal recordId As KeyValue, ByVal recValue As RecordValue, ByVal columnsChanged() As Boolean) Implements IRelationalDataAdapter.UpdateRecord
            ' Get the update stored procedure parameters
            Dim cn As IDbConnection
            Dim sp As String = table.TableStoredProcPrefix + "Update"

            Try
                'Get the connection based on the connection name
                cn = SqlTransaction.GetExistingTransaction.GetADOConnectionByName(Me.ConnectionName)
                Dim trans As IDbTransaction = SqlTransaction.GetExistingTransaction.GetADOTransaction(cn, True)

                Dim Upcmd As IDbCommand = SqlProvider.GetCommand(sp, cn)
                Upcmd.Transaction = trans
                Upcmd.CommandType = CommandType.StoredProcedure

                ' Set primary key parameters
                RDbAdapterUtils.SetPrimaryKeyParameters(table, recordId, Upcmd, cn, Me.AdapterMetaData.AdapterType)

                ' All these variables are used repeatedly in the loop below
                Dim val As Object
                Dim param As IDataParameter
                Dim paramName As String
                Dim paramType As Object
                For Each column As BaseColumn In table.ColumnList
                    ' Identity and read-only columns are never sent. This differs from insert,
                    ' which still sends identity columns that are not read-only.
                    If Not column.IsIdentity AndAlso Not column.IsValuesReadOnly Then
                        Dim index As Integer = table.ColumnList.IndexOf(column)
                        ' Changed values go through ToDatabaseValue. Unchanged values are sent
                        ' from their raw Value without that conversion.
                        If columnsChanged(index) Then
                            val = column.ToDatabaseValue(recValue.ColumnValues(index))
                        Else
                            val = recValue.ColumnValues(index).Value
                        End If

                        paramName = "@p_" + RDbAdapterUtils.GetSqlParameterName(column.InternalName, table.ColumnList.IndexOf(column), Me.AdapterMetaData.AdapterType)
                        paramType = SqlProvider.GetParameterType(column.DbDataType, cn)
                        param = SqlProvider.GetParameter(paramName, paramType, cn)

                        If val Is Nothing Then
                            param.Value = DBNull.Value
                        Else
                            param.Value = SqlProvider.GetParameterValue(paramType, val, cn)
                        End If
                        Upcmd.Parameters.Add(param)
                    End If
                Next

                ' When the table defines a checksum, the procedure also receives the record's
                ' previous checksum and a force flag for its concurrency check.
                Dim doOptimisticCheck As Boolean = Not IsNothing(table.CheckSum)
                If (doOptimisticCheck) Then

                    Dim checkSumVal As CheckSumValue = recValue.CheckSumValue
                    Dim prevConValParam As IDataParameter = SqlProvider.GetParameter("@p_prevConValue", SqlDbType.NVarChar, cn)
                    Dim force_update_param As IDataParameter = SqlProvider.GetParameter("@p_force_update", SqlDbType.Char, cn)

                    ' If the record carries a checksum, it is sent with force flag "N". Without
                    ' one, DBNull is sent with "Y", so the update is forced.
                    If (Not IsNothing(checkSumVal)) Then
                        prevConValParam.Value = SqlProvider.GetParameterValue(SqlDbType.VarChar, checkSumVal.Value, cn)
                        force_update_param.Value = "N"
                    Else
                        prevConValParam.Value = SqlProvider.GetParameterValue(SqlDbType.VarChar, DBNull.Value, cn)
                        force_update_param.Value = "Y"
                    End If

                    Upcmd.Parameters.Add(prevConValParam)
                    Upcmd.Parameters.Add(force_update_param)
                End If
                ' Run the update command
                Dim recCount As Integer = SqlTransaction.ExecuteNonQuery(Upcmd)
                ' Zero affected rows raises an exception here. The surrounding Catch then passes
                ' it through ConvertDBException like any database error.
                If (recCount < 1) Then
                    Dim msg As String = "Unable to update record: " + recordId.ToString()
                    Throw New Exception(msg)
                End If
            Catch e As Exception
                Throw RDbAdapterUtils.ConvertDBException(cn, e, "Unable to update record. ", Me.AdapterMetaData.AdapterType)
            End Try
        End Sub

        ''' <summary>
        ''' Deletes the single row identified by a primary-key filter through the Delete procedure.
        ''' It is used by DeleteRecords for the key-filter shortcut.
        ''' </summary>
        Protected Sub DeleteRecord(ByVal table As TableDefinition, ByVal filter As PrimaryKeyValueFilter)
            Dim cn As IDbConnection
            Dim sp As String = table.TableStoredProcPrefix + "Delete"
            Try
                'Get the connection based on the connection name
                cn = SqlTransaction.GetExistingTransaction.GetADOConnectionByName(Me.ConnectionName)
                Dim trans As IDbTransaction = SqlTransaction.GetExistingTransaction.GetADOTransaction(cn, True)

                Dim cmd As IDbCommand = SqlProvider.GetCommand(sp, cn)
                cmd.Transaction = trans
                cmd.CommandType = CommandType.StoredProcedure

                ' The key parameters are bound from the filter's key value, with names produced by
                ' the shared helper so they match the Get and Update calls.
                RDbAdapterUtils.SetPrimaryKeyParameters(table, filter.Value, cmd, cn, Me.AdapterMetaData.AdapterType)

                ' Execute the stored procedure
                Dim recCount As Integer = SqlTransaction.ExecuteNonQuery(cmd)
                ' As with update, a delete that touches no row is reported as an error and then
                ' converted by the Catch below.
                If (recCount < 1) Then
                    Dim msg As String = "Unable to delete record: " + filter.Value.ToString()
                    Throw New Exception(msg)
                End If
            Catch e As Exception
                Throw RDbAdapterUtils.ConvertDBException(cn, e, "Unable to delete record. ", Me.AdapterMetaData.AdapterType)
            End Try
        End Sub

        ''' <summary>
        ''' Loads one row by primary key through the Get procedure and maps every table column into
        ''' a RecordValue. Anything other than exactly one row raises an error.
        ''' </summary>
        Protected Function GetRecordValue(ByVal table As TableDefinition, ByVal filter As PrimaryKeyValueFilter) As RecordValue
            Dim cn As System.Data.IDbConnection
            Dim sp_Get As String = table.TableStoredProcPrefix + "Get"
            Dim dr As System.Data.IDataReader = Nothing
            Try
                'Get the connection based on the connection name
                cn = SqlTransaction.GetExistingTransaction.GetADOConnectionByName(Me.ConnectionName)
                Dim trans As IDbTransaction = SqlTransaction.GetExistingTransaction.GetADOTransaction(cn, False)


                Dim cmd As IDbCommand = SqlProvider.GetCommand(sp_Get, cn)
                cmd.Transaction = trans
                cmd.CommandType = CommandType.StoredProcedure

                RDbAdapterUtils.SetPrimaryKeyParameters(table, filter.Value, cmd, cn, Me.AdapterMetaData.AdapterType)

                ' Execute the stored procedure
                dr = SqlTransaction.ExecuteReader(cmd, CommandBehavior.SequentialAccess Or CommandBehavior.SingleRow Or CommandBehavior.SingleResult)

                ' The selection lists every column in ColumnList order, so the Get procedure must
                ' return its columns in that same order.
                Dim selection As New SqlBuilderColumnSelection(False, False)
                For Each column As BaseColumn In table.ColumnList
                    selection.AddColumn(column, SqlBuilderColumnOperation.OperationType.None)
                Next

                Dim recList As New ArrayList(1)
                RDbAdapterUtils.MakeObjects(selection, dr, recList, 1)

                ' Zero rows raises an exception rather than returning Nothing, and it is then
                ' converted by the handler below.
                If recList.Count = 0 Then
                    Throw New System.ArgumentOutOfRangeException("One record should have been returned.")
                End If

                If recList.Count > 1 Then
                    Throw New System.ArgumentOutOfRangeException("Multiple records got returned instead of one record returned.")
                End If

                Return CType(recList(0), RecordValue)
            Catch e As Exception
                Throw RDbAdapterUtils.ConvertDBException(cn, e, "Unable to get record. ", Me.AdapterMetaData.AdapterType)
            Finally
                If Not dr Is Nothing Then dr.Close()
            End Try
        End Function

        ''' <summary>
        ''' Deletes the rows that match a filter. A primary-key filter at startIndex 0 deletes a
        ''' single row; any other filter goes through DeleteRecords, and the deleted-row count is
        ''' returned in totalCount.
        ''' </summary>
        Public Overridable Sub DeleteRecords(ByVal table As GalvaVik.Base.Data.TableDefinition, ByVal filter As GalvaVik.Base.Data.BaseFilter, ByVal sortOrder As GalvaVik.Base.Data.SqlBuilderSortOrder, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer) Implements IRelationalDataAdapter.DeleteRecords
            ' The key shortcut always reports 1, because DeleteRecord raises an error instead of
            ' returning when no row is removed.
            If Not filter Is Nothing AndAlso TypeOf filter Is PrimaryKeyValueFilter AndAlso startIndex = 0 Then
                Me.DeleteRecord(table, CType(filter, PrimaryKeyValueFilter))
                totalCount = 1
                Return
            End If

            Dim cn As IDbConnection
            Dim sp_DeleteRecords As String

            sp_DeleteRecords = table.TableStoredProcPrefix + "DeleteRecords"

            Try
                Dim whereStr As String = ""
                If Not filter Is Nothing Then
                    ' The filter is rendered with no join list, so only a plain where string is
                    ' sent and the procedure receives no join clause.
                    Dim filterExpr As FilterExpression = filter.ToSql(GenArgs, Nothing)
                    If (Not filterExpr Is Nothing) Then whereStr = filterExpr.Expression
                End If


                'Get the connection based on the connection name
                cn = SqlTransaction.GetExistingTransaction.GetADOConnectionByName(Me.ConnectionName)
                Dim trans As IDbTransaction = SqlTransaction.GetExistingTransaction.GetADOTransaction(cn, True)

                Dim cmd As IDbCommand = SqlProvider.GetCommand(sp_DeleteRecords, cn)
                cmd.Transaction = trans
                cmd.CommandType = CommandType.StoredProcedure

                Dim p_where_str As IDataParameter = SqlProvider.GetParameter("@p_where_str", SqlDbType.NVarChar, cn)
                ' A missing or empty filter becomes DBNull, which leaves the row selection up to
                ' the procedure.
                p_where_str.Value = IIf(IsNothing(whereStr) Or whereStr.Length = 0, DBNull.Value, whereStr)
                cmd.Parameters.Add(p_where_str)


                Dim p_num_deleted As IDataParameter = SqlProvider.GetParameter("@p_num_deleted", SqlDbType.Int, cn)
                p_num_deleted.Direction = ParameterDirection.Output
                cmd.Parameters.Add(p_num_deleted)

                cmd.ExecuteNonQuery()

                ' The count comes from the procedure's output parameter, not from
                ' ExecuteNonQuery's affected-row count.
                totalCount = CType(p_num_deleted.Value, Integer)
            Catch e As Exception
                Throw RDbAdapterUtils.ConvertDBException(cn, e, "Unable to delete records. ", Me.AdapterMetaData.AdapterType)
            End Try
        End Sub

        ' helper - get whereStr, sortStr, joinStr, pageNumber, and batchsize from selection, filter, sortOrder, joinList, selectStr, startIndex, and count
        Protected Sub GetParameters(ByVal selection As SqlBuilderColumnSelection, ByVal filter As BaseFilter, ByVal sortOrder As SqlBuilderSortOrder, ByVal joinList As TableJoinList, ByVal startIndex As Integer, ByVal count As Integer, ByRef selectStr As String, ByRef whereStr As String, ByRef sortStr As String, ByRef joinStr As String, ByRef pageNumber As Integer, ByRef batchsize As Integer)
            ' A fresh list is used when the caller has none, so the selection, filter and sort
            ' joins always go into one list that feeds the join string.
            If joinList Is Nothing Then
                joinList = New TableJoinList()
            End If

            If selection IsNot Nothing Then
                ' Rendered only when a selection is given. Otherwise selectStr keeps whatever
                ' value the caller passed in.
                selectStr = selection.ToSql(Me.GenArgs, joinList)
            End If

            If filter IsNot Nothing Then
                ' A filter that renders to Nothing leaves whereStr unchanged, which callers treat
                ' as an empty condition.
                Dim filterExpr As FilterExpression = filter.ToSql(Me.GenArgs, joinList)
                If filterExpr IsNot Nothing Then whereStr = filterExpr.Expression
            End If

            If sortOrder IsNot Nothing Then
                'Resolve the order by to break recursions
                Dim resolvedOrderBy As SqlBuilderSortOrder = CType(sortOrder.Resolve(Me.GenArgs, joinList), SqlBuilderSortOrder)
                ' The sort is resolved before rendering, so any joins its columns need are added
                ' to joinList before the join clause is generated.
                sortStr = resolvedOrderBy.ToSql(Me.GenArgs, joinList)
            End If

            ' The join clause is generated after all three fragments, because each of them may
            ' have added joins. A blank result becomes Nothing, so it is sent as DBNull.
            joinStr = RDbAdapterUtils.GenerateJoinedFromClause("", joinList, Me.AdapterMetaData.AdapterType)
            If joinStr.Trim() = "" Then
                joinStr = Nothing
            End If

            ' With no page size, startIndex is treated as a zero-based page index. For example,
            ' startIndex 1 with count 0 gives page 2.
            pageNumber = startIndex + 1
            If count > 0 Then
                ' With a page size, startIndex is a row offset converted to a one-based page. For
                ' example, startIndex 45 with count 20 gives Floor(2.25)+1, which is page 3.
                pageNumber = CInt(Math.Floor(CDbl(startIndex) / CDbl(count))) + 1
            End If

            ' The batch size is the requested count unchanged, so 0 or less means no rows; callers
            ' use this to read only the total count.
            batchsize = count
        End Sub

#Region "Experimental code..."

        ''' <summary>
        ''' Completes a sort order for paged reads. The caller's order is used when present, with
        ''' the table's default sort appended as a tie-breaker; otherwise the default sort is used,
        ''' and failing that, one column from the selection. Inputs are cloned, so the caller's sort
        ''' order is not modified.
        ''' </summary>
        Protected Function GetFinalOrderBy(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal sortOrder As SqlBuilderSortOrder) As SqlBuilderSortOrder

            Dim finalSortOrder As SqlBuilderSortOrder = Nothing

            ' Nothing and an empty order are handled the same way.
            If sortOrder Is Nothing OrElse sortOrder.Items.Length = 0 Then

                'Use the default sort order specified by the table author (if any) regardless of whether or not there is a 'unique' column anywhere in the select list.
                finalSortOrder = CType(table.DefaultSort.Clone(), SqlBuilderSortOrder)
                ' When the table has no default sort, the first selection item for which
                ' s.Column(Me.AdapterMetaData) evaluates true becomes an ascending sort, and the
                ' search stops there.
                If finalSortOrder Is Nothing OrElse finalSortOrder.Items.Length = 0 Then
                    For Each s As SqlBuilderColumnOperation In requestedSelection.Items

                        If s.Column(Me.AdapterMetaData) Then
                            finalSortOrder = New SqlBuilderSortOrder(True, True)
                            finalSortOrder.AddColumn(s.Column, SqlBuilderSortDirection.OrderDir.Asc)
                            Exit For
                        End If
                    Next
                End If
            Else
                ' A clone is used, so appending tie-breakers never changes the caller's sort
                ' order.
                finalSortOrder = CType(sortOrder.Clone(), SqlBuilderSortOrder)

                'Even if a sort order was explictiy specified, add the default sort as a final sort order 'Tie Breaker' if default sort exists
                If Not table.DefaultSort Is Nothing AndAlso Not table.DefaultSort.Items.Length = 0 Then
                    ' Default sort columns already in the order are skipped. For example, Name
                    ' desc with default Id asc becomes Name desc, Id asc, while a default of Name
                    ' asc adds nothing and Name stays descending.
                    For Each s As SqlBuilderSortDirection In CType(table.DefaultSort.Clone(), SqlBuilderSortOrder).Items
                        If finalSortOrder.GetColumn(s.Column) Is Nothing Then
                            finalSortOrder.AddColumn(s.Column, s.AliasInfo, s.OrderDirection)
                        End If
                    Next

                End If
            End If

            ' May still be Nothing when there is no caller sort, no default sort and no matching
            ' selection column. GetParameters then produces no sort string.
            Return finalSortOrder
        End Function

#End Region

    End Class

End Namespace
