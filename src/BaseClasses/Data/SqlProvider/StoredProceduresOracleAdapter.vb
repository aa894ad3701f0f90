' Implements the relational data adapter for Oracle by sending every read and write to a per-table
' stored procedure. The procedure name is the table owner, then the table's stored-procedure
' prefix, then an operation name such as GetList, DrillDown, GetStats, Export, AddRecord,
' UpdateRecord, DeleteRecord, GetRecord or DeleteRecords. Each call takes its connection and
' transaction from the current SqlTransaction by ConnectionName, passing False as
' GetADOTransaction's second argument for reads and True for writes. Reads turn filters, joins,
' selections and sort orders into SQL text through GetParameters and the shared GenArgs, and send
' them as string parameters with paging numbers. Rows come back through an Oracle cursor output
' and are built into records by MakeObjects, and any failure is passed through ConvertDBException
' and the converted exception is thrown.
#Region "Namespaces"

Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Data
Imports System.Data.OracleClient

Imports IDataBaseTRansaction = System.Data.IDbtransaction

Imports BaseClasses.Data.SqlProvider.RDbAdapterUtils
Imports System.Text

Imports System.Runtime.InteropServices
#End Region


Namespace BaseClasses.Data.SqlProvider
''' <summary>
''' Keeps no per-call state beyond its configuration fields, and every data method looks up its
''' connection by ConnectionName, so that name must be set before any data call.
''' </summary>
Public Class StoredProceduresOracleAdapter
	Implements IRelationalDataAdapter
#Region "Declarations"


	''' <summary>
	''' Name handed to GetADOConnectionByName on the current SqlTransaction to pick the connection
	''' for every stored-procedure call.
	''' </summary>
	Private _ConnectionName As String
    Private _ApplicationName As String
    
    'Property definition:
    Private _AdapterMetaData As AdapterMetaData
	''' <summary>
	''' Shared by every Resolve and ToSql call in the class; the constructor points its Adapter back
	''' at this instance and gives it a SqlFragmentEncoder.
	''' </summary>
	Private _GenArgs As SqlGenerationArgs


#End Region

#Region "Properties"
	Public Overridable Property ConnectionName() As String Implements IRelationalDataAdapter.ConnectionName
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
    ''' Built once in the constructor as Oracle with stored-procedure generation; its AdapterType
    ''' feeds GetSqlParameterName, the sortability check and ConvertDBException.
    ''' </summary>
    Public Overridable ReadOnly Property AdapterMetaData() As AdapterMetaData Implements IRelationalDataAdapter.AdapterMetaData
    	Get
    		Return _AdapterMetaData
    	End Get
    End Property

	''' <summary>
	''' Gives subclasses the same generation arguments that the built-in methods render fragments
	''' with.
	''' </summary>
	Protected Overridable ReadOnly Property GenArgs() As SqlGenerationArgs
		Get
			Return _GenArgs
		End Get
	End Property

#End Region

#Region "Constructor/Initializer"

	''' <summary>
	''' Creates the metadata and generation arguments that every other method relies on.
	''' </summary>
	Sub New()
		_AdapterMetaData = New AdapterMetaData()
		_AdapterMetaData.AdapterType = AdapterMetaData.SQLAdapterType.Oracle
		_AdapterMetaData.SQLGeneration = AdapterMetaData.SQLGenerationType.StoredProcedure
		_GenArgs = New SqlGenerationArgs
		_GenArgs.Adapter = Me
    	_GenArgs.Encoder = NEW SqlFragmentEncoder
    End Sub

	Public Sub New(ByVal connectionName As String, ByVal applicationName As String)
		' Chained first so _AdapterMetaData and _GenArgs exist before the two names are assigned.
		Me.New()
        Me.ConnectionName = connectionName
        Me.ApplicationName = applicationName
	End Sub

#End Region


#Region "SELECT Methods"

    ''' <summary>
    ''' Counts matching rows by running GetList through GetRecordValues with a count of zero and
    ''' returning only the p_total_size output. The start index of 1 keeps GetRecordValues from
    ''' taking its single-record shortcut, which fires only at start index 0, and distinctSelection
    ''' is passed as the requested selection that GetFinalOrderBy and MakeObjects receive there.
    ''' </summary>
    Public Overridable Function GetCount(ByVal table As TableDefinition, ByVal distinctSelection As SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal filter As BaseFilter) As Long Implements IRelationalDataAdapter.GetCount
            filter = BaseFilter.CombineFilters(CompoundFilter.CompoundingOperators.And_Operator, join, filter)
 		Dim count As Integer = 0
		' With count 0, GetParameters yields batch size 0 and page number 2 (start index 1 plus
		' one), so GetRecordValues opens its reader with SingleResult and SequentialAccess.
		Me.GetRecordValues(table, distinctSelection, Nothing, Nothing, Nothing, filter, Nothing, Nothing, 1, 0, count, False)

		' count is an Integer filled by reference and widened to Long on return.
		Return count
    End Function

    ''' <summary>
    ''' Returns one page of records from the table's GetList procedure and sets totalCount from its
    ''' p_total_size output, unless the single-record shortcut below applies.
    ''' </summary>
    Public Overridable Function GetRecordValues(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal workingSelection As SqlBuilderColumnSelection, ByVal distinctSelection As SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal sortOrder As OrderBy, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer, ByVal fromDataSource As Boolean) As ArrayList Implements IRelationalDataAdapter.GetRecordValues
            ' Joins are expressed as filters, so the join is ANDed into the filter before the
            ' shortcut test and before any SQL is generated.
            filter = BaseFilter.CombineFilters(CompoundFilter.CompoundingOperators.And_Operator, join, filter)

        ' The shortcut applies only when start index is 0 and the combined filter is itself a
        ' PrimaryKeyValueFilter; it calls GetRecordValue (the GetRecord procedure) and skips
        ' GetList entirely.
        If startIndex = 0 AndAlso filter IsNot Nothing AndAlso TypeOf filter Is PrimaryKeyValueFilter Then
            Dim returnList2 As New ArrayList(1)
            Dim rVal As RecordValue = Me.GetRecordValue(table, DirectCast(filter, PrimaryKeyValueFilter))
            If rVal IsNot Nothing Then
                returnList2.Add(rVal)
                ' totalCount is assigned only when a record came back; otherwise the caller's
                ' value is kept and an empty list is returned.
                totalCount = 1
            End If
            Return returnList2
        End If

        Dim mycommand As IDbCommand
        ' Built as owner, dot, prefix, dot, GetList; for example owner APP and prefix ORDERS_PKG
        ' give APP.ORDERS_PKG.GetList.
        Dim PStoredProcName As String = table.Owner & "." & _
           table.TableStoredProcPrefix & ".GetList"

        Dim myreader As IDataReader = Nothing
        Dim returnList As ArrayList
        Dim myconnection As IDbConnection
        Dim trans As IDBTransaction

        Try
            ' Reads pass False as GetADOTransaction's second argument; InsertRecord, UpdateRecord,
            ' DeleteRecord and DeleteRecords pass True.
            myconnection = SqlTransaction.GetExistingTransaction().GetADOConnectionByName(Me.ConnectionName)
            trans = SqlTransaction.GetExistingTransaction().GetADOTransaction(myconnection, False)
            'Beginning of parameter defs.
            '============================================================
            '

            mycommand = SqlProvider.GetCommand(PStoredProcName, myconnection)
            mycommand.Transaction = trans
            mycommand.CommandType = CommandType.StoredProcedure


            Dim P_param As IDataParameter
            Dim P_order_param As IDataParameter
            Dim q_join_param As IDataParameter
            Dim _list_param As IDataParameter
            Dim pagenumberparam As IDataParameter
            Dim batchsizeparam As IDataParameter
            Dim totalsize As IDataParameter

            Dim sortStr As String = Nothing
            Dim whereStr As String = Nothing
            Dim joinStr As String = Nothing

            Dim pageNumber As Integer = 0
            Dim batchSize As Integer = 0

            ' No selection or join list is given, so selectStr stays Nothing and GetParameters
            ' builds its own TableJoinList. The sort is GetFinalOrderBy's, so a requested order is
            ' extended with the table's default sort, or a missing one falls back to the default
            ' or to the first sortable requested column.
            Me.GetParameters(Nothing, filter, Me.GetFinalOrderBy(table, requestedSelection, sortOrder), Nothing, startIndex, count, Nothing, whereStr, sortStr, joinStr, pageNumber, batchSize)

            P_param = SqlProvider.GetParameter("p_join_str", OracleType.NVarChar, myconnection) 'join (IF EXISTS)
            ' Len of Nothing is 0 in Visual Basic, so a missing fragment and an empty one are both
            ' sent as DBNull rather than as an empty string.
            P_param.Value = IIf(Len(joinStr) = 0, DBNull.Value, joinStr)
            Call mycommand.Parameters.Add(P_param)

            P_order_param = SqlProvider.GetParameter("p_where_str", OracleType.NVarChar, myconnection)
            ' P_order_param carries the WHERE fragment and q_join_param below carries the sort
            ' fragment; the Oracle parameter names say which is which.
            P_order_param.Value = IIf(Len(whereStr) = 0, DBNull.Value, whereStr)
            Call mycommand.Parameters.Add(P_order_param)



            q_join_param = SqlProvider.GetParameter("p_sort_str", OracleType.NVarChar, myconnection)
            q_join_param.Value = IIf(Len(sortStr) = 0, DBNull.Value, sortStr)
            Call mycommand.Parameters.Add(q_join_param)

            pagenumberparam = SqlProvider.GetParameter("p_page_number", OracleType.Int32, myconnection)
            pagenumberparam.Value = pageNumber
            Call mycommand.Parameters.Add(pagenumberparam)

            batchsizeparam = SqlProvider.GetParameter("p_batch_size", OracleType.Int32, myconnection)
            batchsizeparam.Value = batchSize
            Call mycommand.Parameters.Add(batchsizeparam)

            totalsize = SqlProvider.GetParameter("p_total_size", OracleType.Int32, myconnection)
            ' Output only; its value is read back after execution to set totalCount.
            totalsize.Direction = ParameterDirection.Output
            Call mycommand.Parameters.Add(totalsize)

            ' The rows come back through this cursor output, which is what the reader returned by
            ' ExecuteReader reads.
            _list_param = SqlProvider.GetParameter("p_list", OracleType.Cursor, myconnection)
            _list_param.Direction = ParameterDirection.Output
            Call mycommand.Parameters.Add(_list_param)

            'End of Parameter Defs.
            '===================================================================


            If batchSize < 1 Then
                ' A batch size below 1, such as GetCount's zero or a negative count, opens the
                ' reader with SingleResult and SequentialAccess; a positive batch uses the default
                ' behaviour.
                myreader = SqlTransaction.ExecuteReader(mycommand, CommandBehavior.SingleResult Or CommandBehavior.SequentialAccess)
            Else
                myreader = SqlTransaction.ExecuteReader(mycommand, CommandBehavior.Default)
            End If


            ' Read right after ExecuteReader, before any row is consumed, and converted with CInt.
            totalCount = CInt(totalsize.Value)

            ' Capacity is the smaller of batch size and total, plus one: batch 20 with 7 matches
            ' gives 8, GetCount's batch 0 gives 1, and a batch of -1 gives 0.
            returnList = New ArrayList(Math.Min(batchSize, totalCount) + 1)

            Dim currentTran As SqlTransaction = SqlTransaction.GetExistingTransaction()
            ' Rows become records only for a batch size of 0 or more; with a negative count
            ' totalCount is still set but the list stays empty.
            If (batchSize >= 0) Then MakeObjects(requestedSelection, myreader, returnList, totalCount)
            returnList.TrimToSize()

            ' TrimToSize drops spare capacity, and the shallow copy returned holds the same record
            ' objects as returnList.
            Return CType(returnList.Clone(), ArrayList)

        Catch e As Exception
            ' Every failure inside the Try is handed to ConvertDBException with the connection and
            ' a message prefix, and the converted exception is thrown in place of the original.
            Dim mirrorEx As Exception = ConvertDBException(myconnection, e, "Unable to get record list. " , Me.AdapterMetaData.AdapterType )
            Throw mirrorEx
        Finally
            If Not myreader Is Nothing Then
                myreader.Close()
            End If
        End Try

    End Function


	''' <summary>
	''' Returns column values through the table's DrillDown procedure. It sends two selection
	''' strings: p_select_str from the resolved requested columns alone, and p_select_str_b
	''' generated after any sort columns are added for a distinct request, with distinctness as a
	''' separate integer.
	''' </summary>
	Public Overridable Function GetColumnValues(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal workingSelection As SqlBuilderColumnSelection, ByVal distinctSelection As SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal sortOrder As OrderBy, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer) As ArrayList Implements IRelationalDataAdapter.GetColumnValues
            filter = BaseFilter.CombineFilters(CompoundFilter.CompoundingOperators.And_Operator, join, filter)

		' Checked after the filter merge but outside the Try, so a Nothing argument throws
		' ArgumentNullException unconverted and before any database work.
		If table Is Nothing Then Throw New ArgumentNullException("table")
		If requestedSelection Is Nothing Then Throw New ArgumentNullException("requestedSelection")
		If workingSelection Is Nothing Then Throw New ArgumentNullException("workingSelection")
		If distinctSelection Is Nothing Then Throw New ArgumentNullException("distinctSelection")
        Dim mycommand As IDbCommand
		Dim joinList As TableJoinList = New TableJoinList()


		Dim isDistinct As Boolean = distinctSelection.IsDistinct
		' The IsDistinct and ExpandForeignKeyColums changes and any added sort columns below are
		' made on this copy, not on requestedSelection.
		Dim selection As SqlBuilderColumnSelection = CType(requestedSelection.Clone(), SqlBuilderColumnSelection)

		' Resolve and every ToSql call below share joinList, so the tables needed by selection,
		' sort and filter are gathered in one list and turned into p_join_str by GetParameters.
		selection = CType(selection.Resolve(GenArgs, joinList), SqlBuilderColumnSelection)
		' Distinctness travels in p_is_distinct, so the selection text is generated without it.
		selection.IsDistinct = False
		selection.ExpandForeignKeyColums = False

		' Captured before any sort columns are added, so p_select_str lists only the requested
		' columns.
		Dim pSelectionStr As String = selection.ToSql(GenArgs, joinList)

		Dim tmpSortOrder As OrderBy = sortOrder
		If (tmpSortOrder IsNot Nothing) Then
			tmpSortOrder = CType(sortOrder.Clone(), OrderBy)
			tmpSortOrder = CType(tmpSortOrder.Resolve(GenArgs, joinList), OrderBy)

			' Oracle only lets a DISTINCT query order by selected expressions, so each resolved
			' sort column missing from the selection is appended with no operation; selecting City
			' distinct and sorting by Country makes selectionB hold City and Country.
			If (isDistinct) Then
				For Each sortBy As OrderByItem In tmpSortOrder.Items
					If selection.GetColumn(sortBy.Column) Is Nothing Then
						selection.AddColumn(sortBy.Column, sortBy.AliasInfo, SqlBuilderColumnOperation.OperationType.None)
					End If
				Next
			End If
		End If


		Dim selectionB As String = Nothing
		Dim sortStr As String = Nothing
		Dim whereStr As String = Nothing
		Dim joinStr As String = Nothing

		Dim pageNumber As Integer = 0
		Dim batchSize As Integer = 0

		' The sort goes in already resolved and without GetFinalOrderBy, so no default-sort
		' columns are added here; GetParameters resolves it again against the same joinList.
		Me.GetParameters(selection, filter, tmpSortOrder, joinList, startIndex, count, selectionB, whereStr, sortStr, joinStr, pageNumber, batchSize)

		Dim DrillDownStoredProcName As String

		' Same owner and prefix naming as the other procedures, ending in DrillDown.
		DrillDownStoredProcName = String.Concat(String.Concat(table.Owner, "."), String.Concat(table.TableStoredProcPrefix, ".DrillDown"))

		Dim DataReader As IDataReader = Nothing

		Dim myConnection As IDbConnection
		Dim trans As IDBTransaction

		Try

			myConnection = SqlTransaction.GetExistingTransaction().GetADOConnectionByName(Me.ConnectionName)

			trans = SqlTransaction.GetExistingTransaction().GetADOTransaction(myConnection, False)

			mycommand = SqlProvider.GetCommand(DrillDownStoredProcName, myConnection)
			mycommand.Transaction = trans
			mycommand.CommandType = CommandType.StoredProcedure


			Dim P_param As IDataParameter
			Dim P_bparam As IDataParameter
			Dim P_IsDistinctparam As IDataParameter
			Dim P_order_param As IDataParameter
			Dim q_join_param As IDataParameter
			Dim _list_param As IDataParameter
			Dim pagenumberparam As IDataParameter
			Dim batchsizeparam As IDataParameter
			Dim totalsize As IDataParameter

			' DrillDown takes VarChar parameters, while GetList, GetStats and Export declare
			' NVarChar.
			P_param = SqlProvider.GetParameter("p_select_str", OracleType.VarChar, myConnection)
			P_param.Value = IIf(Len(pSelectionStr) = 0, DBNull.Value, pSelectionStr)
			Call mycommand.Parameters.Add(P_param)

			P_IsDistinctparam = SqlProvider.GetParameter("p_is_distinct", OracleType.Int32, myConnection)
			' Sent as 1 or 0 because the flag is an Int32 parameter.
			P_IsDistinctparam.Value = IIf(isDistinct, 1, 0)
			Call mycommand.Parameters.Add(P_IsDistinctparam)

			P_bparam = SqlProvider.GetParameter("p_select_str_b", OracleType.VarChar, myConnection)
			P_bparam.Value = IIf(Len(selectionB) = 0, DBNull.Value, selectionB)
			Call mycommand.Parameters.Add(P_bparam)

			q_join_param = SqlProvider.GetParameter("p_join_str", OracleType.VarChar, myConnection) 'join (IF EXISTS)
			q_join_param.Value = IIf(Len(joinStr) = 0, DBNull.Value, joinStr)
			Call mycommand.Parameters.Add(q_join_param)

			P_order_param = SqlProvider.GetParameter("p_where_str", OracleType.VarChar, myConnection)
			P_order_param.Value = IIf(Len(whereStr) = 0, DBNull.Value, whereStr)
			Call mycommand.Parameters.Add(P_order_param)

			q_join_param = SqlProvider.GetParameter("p_sort_str", OracleType.VarChar, myConnection)
			q_join_param.Value = IIf(Len(sortStr) = 0, DBNull.Value, sortStr)
			Call mycommand.Parameters.Add(q_join_param)

			pagenumberparam = SqlProvider.GetParameter("p_page_number", OracleType.Int32, myConnection)
			pagenumberparam.Value = pageNumber
			Call mycommand.Parameters.Add(pagenumberparam)

			batchsizeparam = SqlProvider.GetParameter("p_batch_size", OracleType.Int32, myConnection)
			batchsizeparam.Value = batchSize
			Call mycommand.Parameters.Add(batchsizeparam)

			totalsize = SqlProvider.GetParameter("p_total_size", OracleType.Int32, myConnection)
			totalsize.Direction = ParameterDirection.Output
			Call mycommand.Parameters.Add(totalsize)

			_list_param = SqlProvider.GetParameter("p_list", OracleType.Cursor, myConnection)
			_list_param.Direction = ParameterDirection.Output
			Call mycommand.Parameters.Add(_list_param)

			'End of Parameter Defs.
			'===================================================================


			DataReader = SqlTransaction.ExecuteReader(mycommand, CommandBehavior.SingleResult)

			' Taken from p_total_size before any row is read.
			totalCount = CInt(totalsize.Value)

			' Unlike GetRecordValues there is no plus one on the capacity, and the list is later
			' returned without a copy.
			Dim returnList As ArrayList = New ArrayList(Math.Min(batchSize, totalCount))
			' MakeObjects maps rows with requestedSelection, not with the resolved selection that
			' may carry extra sort columns.
			If (batchSize >= 0) Then MakeObjects(requestedSelection, DataReader, returnList, totalCount)
			returnList.TrimToSize()

			Return returnList
		Catch e As Exception
			Dim mirrorEx As Exception = ConvertDBException(myconnection, e, "Unable to get column values. ", Me.AdapterMetaData.adapterType)
			Throw mirrorEx
		Finally
			If Not DataReader Is Nothing Then
				DataReader.Close()
			End If
		End Try

	End Function


	''' <summary>
	''' Returns one RecordValue of results from the GetStats procedure, with requestedSelection as
	''' the select list. There is no total-size output, so totalCount is never assigned here and
	''' keeps the caller's value.
	''' </summary>
	Public Overridable Function GetStatistic(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal workingSelection As SqlBuilderColumnSelection, ByVal distinctSelection As SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal sortOrder As OrderBy, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer) As RecordValue Implements IRelationalDataAdapter.GetStatistic
            filter = BaseFilter.CombineFilters(CompoundFilter.CompoundingOperators.And_Operator, join, filter)

        Dim selectionStr As String = Nothing
        Dim whereStr As String = Nothing
        Dim sortStr As String = Nothing
        Dim joinStr As String = Nothing

        Dim pageNumber As Integer = 0
        Dim batchSize As Integer = 0

        ' Unlike DrillDown, the sort passes through GetFinalOrderBy, and no join list is supplied,
        ' so GetParameters makes a fresh one that selection, filter and sort share.
        Me.GetParameters(requestedSelection, filter, Me.GetFinalOrderBy(table, requestedSelection, sortOrder), Nothing, startIndex, count, selectionStr, whereStr, sortStr, joinStr, pageNumber, batchSize)

        Dim mystoredprocname As String = table.Owner & "." & _
                table.TableStoredProcPrefix & ".GetStats"

        Dim myreader As IDataReader = Nothing
        Dim myconnection As IDbConnection

        Try
            myconnection = SqlTransaction.GetExistingTransaction().GetADOConnectionByName(Me.ConnectionName)

            Dim trans As IDBTransaction = SqlTransaction.GetExistingTransaction().GetADOTransaction(myconnection, False)

            Dim mycommand As IDbCommand = SqlProvider.GetCommand(mystoredprocname, myconnection)
            mycommand.Transaction = trans
            mycommand.CommandType = CommandType.StoredProcedure


            'Beginning of parameter defs.
            '============================================================
            '
            Dim P_param As IDataParameter = SqlProvider.GetParameter("p_select_str", OracleType.NVarChar, myconnection) 'selection
            P_param.Value = IIf(Len(selectionStr) = 0, DBNull.Value, selectionStr)
            Call mycommand.Parameters.Add(P_param)

            Dim q_join_param As IDataParameter = SqlProvider.GetParameter("p_join_str", OracleType.NVarChar, myconnection) 'join (IF EXISTS)
            q_join_param.Value = IIf(Len(joinStr) = 0, DBNull.Value, joinStr)
            Call mycommand.Parameters.Add(q_join_param)

            Dim P_order_param As IDataParameter = SqlProvider.GetParameter("p_where_str", OracleType.NVarChar, myconnection)
            P_order_param.Value = IIf(Len(whereStr) = 0, DBNull.Value, whereStr)
            Call mycommand.Parameters.Add(P_order_param)

            q_join_param = SqlProvider.GetParameter("p_sort_str", OracleType.NVarChar, myconnection)
            q_join_param.Value = IIf(Len(sortStr) = 0, DBNull.Value, sortStr)
            Call mycommand.Parameters.Add(q_join_param)


            Dim pagenumberparam As IDataParameter = SqlProvider.GetParameter("p_page_number", OracleType.Int32, myconnection)
            pagenumberparam.Value = pageNumber
            Call mycommand.Parameters.Add(pagenumberparam)

            Dim batchsizeparam As IDataParameter = SqlProvider.GetParameter("p_batch_size", OracleType.Int32, myconnection)
            batchsizeparam.Value = batchSize
            Call mycommand.Parameters.Add(batchsizeparam)

            ' The statistics row comes back through this cursor output.
            Dim _list_param As IDataParameter = SqlProvider.GetParameter("p_list", OracleType.Cursor, myconnection)
            _list_param.Direction = ParameterDirection.Output
            Call mycommand.Parameters.Add(_list_param)

            'End of Parameter Defs.
            '===================================================================


            Dim behavior As CommandBehavior = CommandBehavior.SingleResult Or CommandBehavior.SingleRow Or CommandBehavior.SequentialAccess

            myreader = SqlTransaction.ExecuteReader(mycommand, behavior)

            Dim returnList As ArrayList = New ArrayList(1)
            MakeObjects(requestedSelection, myreader, returnList, 1)
            ' Any result other than exactly one record, zero included, throws
            ' ArgumentOutOfRangeException, which the Catch passes through ConvertDBException.
            If returnList.Count <> 1 Then
                Throw New ArgumentOutOfRangeException("The GetStatistics function should not return more than one record.")
            End If
            Return CType(returnList(0), RecordValue)

        Catch e As Exception
            Dim mirrorEx As Exception = ConvertDBException(myconnection, e, "Unable to get table statistics. ", Me.AdapterMetaData.AdapterType)
            Throw mirrorEx
        Finally
            If Not myreader Is Nothing Then
                myreader.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Builds export text from the Export procedure: every row after the first contributes its
    ''' first column followed by CRLF. Sorting is rejected, paging is only partly allowed, and
    ''' totalCount is not assigned.
    ''' </summary>
    Public Overridable Function ExportRecordData(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal workingSelection As SqlBuilderColumnSelection, ByVal distinctSelection As SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal sortOrder As OrderBy, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer, ByVal format As String) As String Implements IRelationalDataAdapter.ExportRecordData
            filter = BaseFilter.CombineFilters(CompoundFilter.CompoundingOperators.And_Operator, join, filter)
        If table Is Nothing Then Throw New ArgumentNullException("table")
        If requestedSelection Is Nothing Then Throw New ArgumentNullException("requestedSelection")

        ' Any non-Nothing sort order, even one with no items, throws NotImplementedException
        ' before the database is touched and outside the Try.
        If sortOrder IsNot Nothing Then
            Throw New NotImplementedException("Export does not currently support sorting.")
        End If
        Dim lowerLimit As Integer = startIndex + 1

        ' startIndex 0 gives lowerLimit 1 and always passes; any later start passes only when
        ' count is at least BaseTable.MAX_BATCH_SIZE.
        If lowerLimit > 1 AndAlso count < BaseTable.MAX_BATCH_SIZE Then
            Throw New NotImplementedException("Export does not currently support paging.")
        End If

        Dim mycommand As IDbCommand
        Dim PStoredProcName As String = table.Owner & "." & _
           table.TableStoredProcPrefix & ".Export"

        Dim DataReader As IDataReader = Nothing
        Dim myconnection As IDbConnection
        Dim trans As IDBTransaction

        Try
            Dim selectionStr As String = Nothing
            Dim whereStr As String = Nothing
            Dim joinStr As String = Nothing

            Dim pageNumber As Integer = 0
            Dim batchSize As Integer = 0

            Dim joinList As TableJoinList = New TableJoinList()
            Dim sortByStr As String = ""
            ' GenerateExportSelect fills joinList, which then goes to GetParameters so the
            ' filter's tables join the same list before the join text is generated.
            selectionStr = GenerateExportSelect(requestedSelection, joinList, GenArgs)

            ' Only whereStr and joinStr from this call reach the Export procedure, which takes no
            ' paging parameters.
            Me.GetParameters(Nothing, filter, Nothing, joinList, startIndex, count, Nothing, whereStr, Nothing, joinStr, pageNumber, batchSize)

            myconnection = SqlTransaction.GetExistingTransaction().GetADOConnectionByName(Me.ConnectionName)

            trans = SqlTransaction.GetExistingTransaction().GetADOTransaction(myconnection, False)

            mycommand = SqlProvider.GetCommand(PStoredProcName, myconnection)
            mycommand.Transaction = trans
            mycommand.CommandType = CommandType.StoredProcedure
            Dim P_title_param As IDataParameter
            Dim P_param As IDataParameter
            Dim P_order_param As IDataParameter
            Dim q_join_param As IDataParameter
            Dim _list_param As IDataParameter
            Dim num_exported_param As IDataParameter


            P_title_param = SqlProvider.GetParameter("p_title_str", OracleType.NVarChar, myconnection)
            ' sortByStr is always the empty string, so p_title_str is always sent as DBNull.
            P_title_param.Value = IIf(Len(sortByStr) = 0, DBNull.Value, sortByStr)
            Call mycommand.Parameters.Add(P_title_param)

            P_param = SqlProvider.GetParameter("p_select_str", OracleType.NVarChar, myconnection)
            P_param.Value = IIf(Len(selectionStr) = 0, DBNull.Value, selectionStr)
            Call mycommand.Parameters.Add(P_param)

            q_join_param = SqlProvider.GetParameter("p_join_str", OracleType.NVarChar, myconnection) 'join (IF EXISTS)
            q_join_param.Value = IIf(Len(joinStr) = 0, DBNull.Value, joinStr)
            Call mycommand.Parameters.Add(q_join_param)

            P_order_param = SqlProvider.GetParameter("p_where_str", OracleType.NVarChar, myconnection)
            P_order_param.Value = IIf(Len(whereStr) = 0, DBNull.Value, whereStr)
            Call mycommand.Parameters.Add(P_order_param)

            num_exported_param = SqlProvider.GetParameter("p_num_exported", OracleType.Int32, myconnection)
            num_exported_param.Direction = ParameterDirection.Output
            Call mycommand.Parameters.Add(num_exported_param)

            _list_param = SqlProvider.GetParameter("p_list", OracleType.Cursor, myconnection)
            _list_param.Direction = ParameterDirection.Output
            Call mycommand.Parameters.Add(_list_param)

            'End of Parameter Defs.
            '===================================================================


            DataReader = SqlTransaction.ExecuteReader(mycommand, CommandBehavior.SingleResult Or CommandBehavior.SequentialAccess)

            Dim sBuilder As StringBuilder = New StringBuilder()
            ' The first row is read and discarded; rows after it are appended as column 0 plus
            ' vbCrLf, so later rows a and b give a, CRLF, b, CRLF.
            DataReader.Read()
            While (DataReader.Read())
                sBuilder.Append(DataReader(0))
                sBuilder.Append(vbCrLf)
            End While

            Return sBuilder.ToString()

        Catch e As Exception
            Dim mirrorEx As Exception = ConvertDBException(myconnection, e, "Unable to Export records. ", Me.AdapterMetaData.AdapterType)
            Throw mirrorEx
        Finally
            ' IsClosed is checked so an already closed reader is not closed again.
            If DataReader IsNot Nothing Then
                If Not DataReader.IsClosed() Then
                    DataReader.Close()
                End If
            End If
        End Try

    End Function

#End Region

#Region "Insert"

    ''' <summary>
    ''' Inserts the record in the specified row with the provided values.
    ''' </summary>
    ''' <param name="table">The TableDefinition this record is from.</param>
    ''' <param name="recVal">The record to write.</param>
    ''' <param name="columnsChanged">Flags of which columns were changed.</param>
    ''' <returns>A KeyValue object containing the primary key the record inserted was given, if the record got a primary key assigned to it, else null.</returns>
    Public Overridable Function InsertRecord(ByVal table As TableDefinition, ByVal recVal As RecordValue, ByVal columnsChanged() As Boolean) As KeyValue Implements IRelationalDataAdapter.InsertRecord

       ' Calls AddRecord with one p_ input per writable column and one output per identity
       ' primary-key column, then assembles the returned KeyValue from those outputs and from key
       ' values already present in recVal.
       Dim PStoredProcName As String = table.Owner & "." & _
           table.TableStoredProcPrefix & ".AddRecord"

        Dim mycommand As IDbCommand
        Dim myconnection As IDbConnection
        Dim trans As IDBTransaction
        Try

            myconnection = SqlTransaction.GetExistingTransaction().GetADOConnectionByName(Me.ConnectionName)
            ' True as the second argument, as in every write method.
            trans = SqlTransaction.GetExistingTransaction().GetADOTransaction(myconnection, True)

            mycommand = SqlProvider.GetCommand(PStoredProcName, myconnection)
            mycommand.Transaction = trans
            mycommand.CommandType = CommandType.StoredProcedure

            ' Set up input parameters and output parameter.
            Dim param As IDataParameter
            Dim co As BaseColumn
            Dim val As Object
            Dim changed As Boolean
            Dim name As String
            Dim before_Key As IDataParameter
            Dim before_v_name As New ArrayList()
            Dim paramType As Object
            Dim keyColumn As BaseColumn
            Dim ky As KeyValue
            ' columnsChanged and recVal.ColumnValues are indexed by each column's position in
            ' ColumnList, so both must be at least as long as the column list.
            For Each co In table.ColumnList
                If Not (co.IsValuesReadOnly) Then
                    Dim c As Integer = table.ColumnList.IndexOf(co)
                    val = co.ToDatabaseValue(recVal.ColumnValues(c))
                    changed = columnsChanged(c)

                    ' Parameter name is p_ followed by GetSqlParameterName of the column's
                    ' internal name, its ColumnList position and the Oracle adapter type.
                    name = "p_" & GetSqlParameterName(co.InternalName, _
                        table.ColumnList.IndexOf(co), Me.AdapterMetaData.AdapterType)
                    paramType = SqlProvider.GetParameterType(co.dbDataType, myconnection)
                    param = SqlProvider.GetParameter(name, paramType, myconnection)
                    ' For an unchanged column with no value, an empty ColumnValue is formatted; if
                    ' the column formats it to non-empty text, that value's database form is sent,
                    ' otherwise val stays Nothing.
                    If Not changed AndAlso IsNothing(val) Then

                        Dim newColVal As New ColumnValue(Nothing)
                        If Len(co.FormatValue(newColVal)) > 0 Then
                            val = co.ToDatabaseValue(newColVal)
                        End If
                    End If

                    SqlProvider.SetParameterValue(param, paramType, val, myconnection)


                    Call mycommand.Parameters.Add(param)
                End If

                ' Tested for every column, read-only or not: an identity column in the primary key
                ' gets an output parameter with the same p_ stem plus _out.
                If (co.IsIdentity AndAlso co.IsPrimaryKeyElement) Then
                    name = "p_" & GetSqlParameterName(co.InternalName, _
                        table.ColumnList.IndexOf(co), Me.AdapterMetaData.AdapterType) & "_out"

                    paramType = SqlProvider.GetParameterType(co.dbDataType, myconnection)
                    param = SqlProvider.GetParameter(name, paramType, myconnection)
                    param.Direction = ParameterDirection.Output

                    ' before_v_name keeps these outputs in ColumnList order, which the pairing
                    ' loop after execution depends on.
                    before_v_name.Add(param)
                    Call mycommand.Parameters.Add(param)
                End If

            Next

            ' Run directly on the command rather than through SqlTransaction.ExecuteNonQuery, and
            ' the affected-row count is not checked.
            mycommand.ExecuteNonQuery()
            ky = Nothing

            If before_v_name.Count > 0 Then
                ky = New KeyValue
                Dim ind As Integer = 0
                ' Walks the columns in the same order as the first loop, so the ind-th identity
                ' key column takes the ind-th output; a DBNull output adds no element, and the
                ' loop stops once every output is used.
                For Each keyColumn In table.ColumnList
                    If (keyColumn.IsIdentity AndAlso keyColumn.IsPrimaryKeyElement) Then
                        before_Key = DirectCast(before_v_name(ind), IDataParameter)
                        If before_Key.Value IsNot DBNull.Value Then
                            ky.AddElement(keyColumn, keyColumn.ParseDatabaseValue(before_Key.Value))
                        End If

                        ind += 1
                        If ind >= before_v_name.Count Then
                            Exit For
                        End If
                    End If
                Next
            End If


            ' Key values already in recVal are added as well, so a table whose key is not an
            ' identity column returns the key the caller supplied; Nothing values are skipped.
            If table.IsHasPrimaryKey Then


                For Each co In table.PrimaryKey.Columns

                    Dim i As Integer = table.ColumnList.IndexOf(co)
                    If Not IsNothing(recVal.ColumnValues(i)) Then
                        If ky Is Nothing Then
                            ky = New KeyValue()
                        End If

                        ky.AddElement(co, recVal.ColumnValues(i))
                    End If
                Next
            End If

            ' Nothing is returned when no key element was collected or the key reports IsNull.
            If (ky Is Nothing) OrElse (ky.IsNull) Then

                'No Primary key available for this record
                Return Nothing
            Else
                Return ky
            End If


        Catch e As Exception
            Dim mirrorEx As Exception = ConvertDBException(myconnection, e, "Unable to create record. ", Me.AdapterMetaData.AdapterType)
            Throw mirrorEx
        End Try

    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Updates the record in the specified row with the provided values.  This calls the UpdateRecord stored procedure.
    ''' </summary>
    ''' <param name="table">The TableDefinition for the record to update.</param>
    ''' <param name="recordId">The KeyValue for the current values of the Primary Key for the record to update.</param>
    ''' <param name="recValue">The new values for the record.</param>
    ''' <param name="columnsChanged">A boolean array matching the column order of the TableDefinition with a true for those values that have been changed.</param>
    Public Overridable Sub UpdateRecord(ByVal table As TableDefinition, ByVal recordId As KeyValue, ByVal recValue As RecordValue, ByVal columnsChanged() As Boolean) Implements IRelationalDataAdapter.UpdateRecord

        ' Calls UpdateRecord with pk_ parameters holding recordId, then one p_ parameter for every
        ' non-identity writable column, changed or not, plus concurrency parameters when the table
        ' has a CheckSum.
        Dim PStoredProcName As String = table.Owner & "." & _
           table.TableStoredProcPrefix & ".UpdateRecord"

        Dim myconnection As IDbConnection
        Dim trans As IDBTransaction

        Try

            myconnection = SqlTransaction.GetExistingTransaction().GetADOConnectionByName(Me.ConnectionName)
            trans = SqlTransaction.GetExistingTransaction().GetADOTransaction(myconnection, True)

            ' Key parameters come from recordId rather than recValue, so the row is located by its
            ' current key even when key columns carry new values.
            Dim mycommand As IDbCommand = SqlProvider.GetCommand(PStoredProcName, myconnection)
            mycommand.Transaction = trans
            mycommand.CommandType = CommandType.StoredProcedure

            '' Set up input parameters and output parameter.
            SetPrimaryKeyParameters(table, recordId, mycommand, myconnection, Me.AdapterMetaData.AdapterType)

            Dim param As IDataParameter
            Dim value As Object
            Dim co As BaseColumn
            Dim type As Object
            Dim p As Integer
            Dim name As String
            Dim num As Integer

            For Each co In table.ColumnList

                'Though not error safe this check for identity for now
                If Not (co.IsIdentity) AndAlso Not (co.IsValuesReadOnly) Then

                    p = table.ColumnList.IndexOf(co)

                    ' Changed columns are converted with ToDatabaseValue; unchanged ones send the
                    ' ColumnValue's Value as it stands.
                    If (columnsChanged(p)) Then
                        value = co.ToDatabaseValue(recValue.ColumnValues(p))
                    Else
                        value = recValue.ColumnValues(p).Value
                    End If

                    name = "p_" & GetSqlParameterName(co.InternalName, _
                        table.ColumnList.IndexOf(co), Me.AdapterMetaData.AdapterType)
                    type = SqlProvider.GetParameterType(co.dbDataType, myconnection)
                    param = SqlProvider.GetParameter(name, type, myconnection)

                    SqlProvider.SetParameterValue(param, type, value, myconnection)

                    Call mycommand.Parameters.Add(param)
                End If

            Next

            Dim check As Boolean
            ' The concurrency parameters are added only when the table defines a CheckSum.
            check = Not IsNothing(table.CheckSum)

            If (check) Then
                Dim csumval As CheckSumValue = recValue.CheckSumValue

                Dim p_prevconvalue As IDataParameter = SqlProvider.GetParameter("p_prevConValue", OracleType.VarChar, myconnection)
                Dim prevcheck As IDataParameter = SqlProvider.GetParameter("p_force_update", OracleType.Char, myconnection)
                ' With a stored checksum the procedure gets it in p_prevConValue and
                ' p_force_update set to N; without one it gets DBNull and Y.
                If Not IsNothing(csumval) Then
                    p_prevconvalue.Value = SqlProvider.GetParameterValue(OracleType.VarChar, csumval.Value, myconnection)
                    prevcheck.Value = "N" '"false"
                Else
                    p_prevconvalue.Value = SqlProvider.GetParameterValue(OracleType.VarChar, System.DBNull.Value, myconnection)
                    prevcheck.Value = "Y" '"true"
                End If
                Call mycommand.Parameters.Add(p_prevconvalue)
                Call mycommand.Parameters.Add(prevcheck)
            End If

            'EXECUTE the StoredProc.
            num = SqlTransaction.ExecuteNonQuery(mycommand)

            ' No affected row throws here, and the Catch below passes that exception through
            ' ConvertDBException like any database error.
            If (num < 1) Then
                Dim errMsg As String = "Unable to update record: " & recordId.ToString()
                Throw New Exception(errMsg)
            End If

        Catch e As Exception
            Dim mirrorEx As Exception = ConvertDBException(myconnection, e, "Unable to update record. ", Me.AdapterMetaData.AdapterType)
            Throw mirrorEx
        End Try

    End Sub


#End Region


#Region "Delete"

    ''' <summary>
    ''' Delete the record in the specified row.  This calls the DeleteRecord stored procedure.
    ''' </summary>
    ''' <param name="table">The TableDefinition of the record.</param>
    ''' <param name="filter">The BaseFilter that indicates for which record to delete.</param>
    Protected Sub DeleteRecord(ByVal table As TableDefinition, ByVal filter As PrimaryKeyValueFilter)

        ' Deletes one row by primary key through the DeleteRecord procedure, binding pk_
        ' parameters from filter.Value; DeleteRecords routes single-key deletes here.
        Dim PStoredProcName As String = table.Owner & "." & _
           table.TableStoredProcPrefix & ".DeleteRecord"

        Dim myconnection As IDbConnection

        Try
            myconnection = SqlTransaction.GetExistingTransaction().GetADOConnectionByName(Me.ConnectionName)
            Dim trans As IDBTransaction = SqlTransaction.GetExistingTransaction().GetADOTransaction(myconnection, True)

            Dim mycommand As IDbCommand = SqlProvider.GetCommand(PStoredProcName, myconnection)
            mycommand.Transaction = trans
            mycommand.CommandType = CommandType.StoredProcedure

            SetPrimaryKeyParameters(table, filter.Value, mycommand, myconnection, Me.AdapterMetaData.AdapterType)

            Dim num As Integer = SqlTransaction.ExecuteNonQuery(mycommand)

            ' No affected row throws, and the Catch converts it with the delete message prefix.
            If (num < 1) Then
                Dim errMsg As String = "Unable to delete record: " & filter.Value.ToString()
                Throw New Exception(errMsg)
            End If

        Catch e As Exception
            Dim mirrorEx As Exception = ConvertDBException(myconnection, e, "Unable to delete record. ", Me.AdapterMetaData.AdapterType)
            Throw mirrorEx
        End Try

    End Sub

    ''' <summary>
    ''' Retrieves the record in the specified row.  This calls the GetRecord stored procedure.
    ''' </summary>
    ''' <param name="table">The TableDefinition object for the table or view.</param>
    ''' <param name="filter">A BaseFilter that indicates for which record to return.</param>
    ''' <returns>The record being requested, from the specified row.</returns>
    Protected Function GetRecordValue(ByVal table As TableDefinition, ByVal filter As PrimaryKeyValueFilter) As RecordValue

        ' Fetches one row by primary key through GetRecord, whose rows come back in the p_cur
        ' cursor rather than p_list.
        Dim PStoredProcName As String = table.Owner & "." & _
                table.TableStoredProcPrefix & ".GetRecord"

        Dim myreader As IDataReader = Nothing
        Dim myconnection As IDbConnection

        Try
            myconnection = SqlTransaction.GetExistingTransaction().GetADOConnectionByName(Me.ConnectionName)
            Dim trans As IDBTransaction = SqlTransaction.GetExistingTransaction().GetADOTransaction(myconnection, False)

            Dim mycommand As IDbCommand = SqlProvider.GetCommand(PStoredProcName, myconnection)
            mycommand.Transaction = trans
            mycommand.CommandType = CommandType.StoredProcedure

            SetPrimaryKeyParameters(table, filter.Value, mycommand, myconnection, Me.AdapterMetaData.AdapterType)
            Dim _list_param As IDataParameter = SqlProvider.GetParameter("p_cur", OracleType.Cursor, myconnection)
            _list_param.Direction = ParameterDirection.Output
            Call mycommand.Parameters.Add(_list_param)

            Dim behavior As CommandBehavior = CommandBehavior.SingleResult Or CommandBehavior.SingleRow Or CommandBehavior.SequentialAccess
            myreader = SqlTransaction.ExecuteReader(mycommand, behavior)
            ' The selection lists every table column in ColumnList order with no operation, so the
            ' record MakeObjects builds covers all columns whatever the caller selected.
            Dim sel As SqlBuilderColumnSelection = New SqlBuilderColumnSelection(False, False)

            Dim c As BaseColumn
            For Each c In table.ColumnList
                sel.AddColumn(c, SqlBuilderColumnOperation.OperationType.None)
            Next

            Dim returnList As ArrayList = New ArrayList(1)
            MakeObjects(sel, myreader, returnList, 1)

            ' Zero or several rows both throw ArgumentOutOfRangeException, which the Catch
            ' converts, so a missing key reaches the caller as a converted exception rather than
            ' Nothing.
            If returnList.Count = 0 Then
                Throw New ArgumentOutOfRangeException("One record should have been returned.")
            ElseIf returnList.Count > 1 Then
                Throw New ArgumentOutOfRangeException("Multiple records got returned instead of one record returned.")
            End If

            Return CType(returnList(0), RecordValue)

        Catch e As Exception
            Dim mirrorEx As Exception = ConvertDBException(myconnection, e, "Unable to get record. ", Me.AdapterMetaData.AdapterType)
            Throw mirrorEx
        Finally


            If Not myreader Is Nothing Then
                myreader.Close()
            End If

        End Try
    End Function

    ''' <summary>
    ''' Deletes the records for the specified table that satisfy the supplied filter.
    ''' </summary>
    ''' <param name="filter">A BaseFilter that indicates which records to delete.</param>
	Public Overridable Sub DeleteRecords(ByVal table As TableDefinition, ByVal filter As BaseFilter, ByVal sortOrder As OrderBy, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer) Implements IRelationalDataAdapter.DeleteRecords

        ' The single-record path needs a PrimaryKeyValueFilter and a start index of exactly 1,
        ' whereas the GetRecordValues shortcut uses 0; it reports totalCount 1 without reading a
        ' count from the database.
        If (Not filter Is Nothing AndAlso TypeOf filter Is PrimaryKeyValueFilter) _
                AndAlso startIndex = 1 Then
            Me.DeleteRecord(table, CType(filter, PrimaryKeyValueFilter))
            totalCount = 1
            Return
        End If

        ' Otherwise every row matching the filter goes to DeleteRecords in one call, with the
        ' WHERE text as the only input.
        Dim PStoredProcName As String = table.Owner & "." & _
           table.TableStoredProcPrefix & ".DeleteRecords"

        Dim mycommand As IDbCommand
        Dim myconnection As IDbConnection
        Dim trans As IDBTransaction


        Try

            Dim whereStr As String = ""
            If (filter IsNot Nothing) Then
                ' The filter is rendered with no join list, and this procedure takes no join
                ' parameter, so only the filter's own WHERE text is sent.
                Dim feDef As FilterExpression = filter.ToSql(Me.GenArgs, Nothing)
                If feDef IsNot Nothing Then
                    whereStr = feDef.Expression
                End If
            End If


            myconnection = SqlTransaction.GetExistingTransaction().GetADOConnectionByName(Me.ConnectionName)

            trans = SqlTransaction.GetExistingTransaction().GetADOTransaction(myconnection, True)

            mycommand = SqlProvider.GetCommand(PStoredProcName, myconnection)
            mycommand.Transaction = trans

            mycommand.CommandType = CommandType.StoredProcedure
            Dim P_order_param As IDataParameter

            P_order_param = SqlProvider.GetParameter("p_where_str", OracleType.NVarChar, myconnection)
            ' Nothing or empty WHERE text is sent as DBNull.
            P_order_param.Value = IIf(IsNothing(whereStr) OrElse whereStr.Length = 0, DBNull.Value, whereStr)
            Call mycommand.Parameters.Add(P_order_param)

            Dim num_deleted_param As IDataParameter

            num_deleted_param = SqlProvider.GetParameter("p_num_deleted", OracleType.Int32, myconnection)
            num_deleted_param.Direction = ParameterDirection.Output
            Call mycommand.Parameters.Add(num_deleted_param)

            ' This runs the command directly, not through SqlTransaction.ExecuteNonQuery as
            ' UpdateRecord and DeleteRecord do. The count comes from the Int32 p_num_deleted
            ' output.
            mycommand.ExecuteNonQuery()
            ' totalCount becomes the procedure's p_num_deleted output.
            totalCount = CInt(num_deleted_param.Value)

        Catch e As Exception
            Dim mirrorEx As Exception = ConvertDBException(myconnection, e, "Unable to delete records. ", Me.AdapterMetaData.AdapterType)
            Throw mirrorEx
        End Try

    End Sub


#End Region


#Region "Private Helper Methods"

	''' <summary>
	''' Turns selection, filter, sort and joins into the SQL fragments and paging numbers the
	''' procedures take. selectStr, whereStr and sortStr are assigned only when their input exists,
	''' so callers pre-set them to Nothing; joinStr, pageNumber and batchsize are always assigned.
	''' </summary>
	Protected Sub GetParameters(ByVal selection As SqlBuilderColumnSelection, ByVal filter As BaseFilter, ByVal sortOrder As OrderBy, ByVal joinList As TableJoinList, ByVal startIndex As Integer, ByVal count As Integer, ByRef selectStr AS String, ByRef whereStr AS String, ByRef sortStr AS String, ByRef joinStr AS String, ByRef pageNumber AS Integer, ByRef batchsize AS Integer)
		' A fresh list when none is supplied, so the ToSql calls below still have a list to record
		' their tables in.
		If joinList Is Nothing Then
			joinList = new TableJoinList()
		End If

		' Selection, filter and sort all render against joinList before GenerateJoinedFromClause
		' reads it, so the join text includes whatever they added.
		If selection IsNot Nothing Then
			selectStr = selection.ToSql(GenArgs, joinList)
		End If

		If (filter IsNot Nothing) then
			Dim feDef As FilterExpression = filter.ToSql(Me.GenArgs, joinList)
			If feDef IsNot Nothing Then
				whereStr = feDef.Expression
			End If
		End If

		If sortOrder IsNot Nothing Then
			Dim tmpsortOrder As OrderBy = CType(sortOrder.Resolve(GenArgs, joinList), OrderBy)
			sortStr = tmpsortOrder.ToSql(GenArgs, joinList)
		End If

		' GenerateJoinedFromClause gets an empty base string; whitespace-only output becomes
		' Nothing so it reaches the procedure as DBNull.
		joinStr = GenerateJoinedFromClause("", joinList, Me.AdapterMetaData.AdapterType)

		If joinStr.Trim() = "" Then joinStr = Nothing


		' Pages are 1-based: with count 0 or less the page is startIndex plus one; otherwise
		' Floor(startIndex / count) plus one, so startIndex 40 or 45 with count 20 both give page
		' 3.
		pageNumber = startIndex + 1

		If count > 0 Then
			' The division is floating point, and Math.Floor rounds it down before the implicit
			' conversion to Integer.
			pageNumber = Math.Floor(startIndex / count) + 1
		End If

		' The batch size is capped at 32767: a count of 100000 becomes 32767. pageNumber is not
		' capped.
		If (count > Int16.MaxValue) Then
			batchsize = CInt(Int16.MaxValue)
		Else
			batchsize = count
		End If

	End Sub


	''' <summary>
	''' Gives the sort that GetList and GetStats use. With no requested items it clones
	''' table.DefaultSort, falling back to the first sortable requested column ascending; otherwise
	''' it appends default-sort columns not yet listed, so Name descending against default Id
	''' ascending, Name ascending gives Name descending, Id ascending.
	''' </summary>
	Protected Function GetFinalOrderBy(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal sortOrder As OrderBy) As OrderBy
		Dim finalSortOrder As OrderBy = Nothing

        If sortOrder Is Nothing OrElse sortOrder.Items.Length = 0 Then
            ' If no sort order is specified (via request or default) then sort by 1st element in table definition
            ' (if that col is not in the selection, the original sort order of the table will be unpredictable)

            ' Clone the default sort order object
            finalSortOrder = CType(table.DefaultSort.Clone(), OrderBy)

            ' If neither the request nor the table gives items and no requested column is
            ' sortable, that result is returned unchanged; a Nothing result makes GetParameters
            ' send no sort text.
            If finalSortOrder Is Nothing OrElse finalSortOrder.Items.Length = 0 Then
                For Each c As SqlBuilderColumnOperation In requestedSelection.Items
                    If c.Column.IsValuesSortable(Me.AdapterMetaData) Then
                        finalSortOrder = New OrderBy(True, True)
                        finalSortOrder.AddColumn(c.Column, OrderByItem.OrderDir.Asc)
                        Exit For
                    End If
                Next
            End If
        Else
            ' get the sort order that has been specified 
            ' (specified order takes precedence over the default order)
            finalSortOrder = CType(sortOrder.Clone(), OrderBy)

            ' Requested items keep their order and direction; default items are appended after
            ' them with their own direction and alias.
            If table.defaultSort IsNot Nothing AndAlso table.defaultSort.Items.Length > 0 Then
                ' Make a copy, because the copy contains an array if unmarked direction sortbys, which we need.
                Dim defaultOrderItems() As OrderByItem = (CType(table.defaultSort.Clone(), OrderBy)).Items
                ' Combine with the old sort order
                For Each defaultOrderItem As OrderByItem In defaultOrderItems
                    ' See if it's already as sortBy item
                    If finalSortOrder.GetColumn(defaultOrderItem.Column) Is Nothing Then
                        finalSortOrder.AddColumn(defaultOrderItem.Column, defaultOrderItem.AliasInfo, defaultOrderItem.OrderDirection)
                    End If
                Next defaultOrderItem
            End If
        End If

		Return finalSortOrder
	End Function

	''' <summary>
	''' Adds one pk_ input per non-Nothing primary-key column, named from the column's internal name
	''' and ColumnList position and valued from keyVal by internal name; UpdateRecord, DeleteRecord
	''' and GetRecordValue use it to locate the row.
	''' </summary>
	Protected Sub SetPrimaryKeyParameters(ByVal table As TableDefinition, ByVal keyVal As KeyValue, ByVal myCommand As IDbCommand, ByVal myConnection As IDbConnection, ByVal adapterType As AdapterMetaData.SQLAdapterType)

		Dim pkTable As PrimaryKey = table.PrimaryKey

		Dim co As BaseColumn
		For Each co In pkTable.Columns
			If Not IsNothing(co) Then
				Dim name As String = "pk_" & GetSqlParameterName(co.InternalName, table.ColumnList.IndexOf(co), adapterType)
				Dim dType As Object = SqlProvider.GetParameterType(co.dbDataType, myConnection)
				Dim paramReturn As IDataParameter
				paramReturn = SqlProvider.GetParameter(name, dType, myConnection)
				SqlProvider.SetParameterValue(paramReturn, dType, keyVal.ColumnValueByName(co.InternalName), myConnection)

				Call myCommand.Parameters.Add(paramReturn)
			End If
		Next

	End Sub


#End Region

End Class
End Namespace
