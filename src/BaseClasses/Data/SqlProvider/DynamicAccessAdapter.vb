#Region " Imports "
Imports System.Text
Imports BaseClasses.Utils

#End Region

Namespace BaseClasses.Data.SqlProvider

	Public Class DynamicAccessAdapter
		Inherits MicrosoftDynamicSQLAdapter

		Sub New()
			MyBase.New()

			' Setting AdapterType to Access matters later: ExportRecordData passes it to the
			' joined FROM clause builder and to the exception conversion.
			Me.AdapterMetaData.AdapterType = AdapterMetaData.SQLAdapterType.Access
			Me.AdapterMetaData.SQLGeneration = AdapterMetaData.SQLGenerationType.Inline
		End Sub

		Sub New(ByVal connectionName As String)
			' Chains to the parameterless constructor first, so the Access metadata is already set
			' when the connection name is stored.
			Me.New()
			Me.ConnectionName = connectionName
		End Sub


#Region " Export Public Methods "

		''' <summary>Exports records and returns the data in a string as CSV.</summary>
		''' <remarks>Distinct selection logic must be overwritten by sub-classes. Some adapters do not have way to do distinct selection</remarks>
		Public Overrides Function ExportRecordData(ByVal table As TableDefinition, ByVal requestedSelection As SqlBuilderColumnSelection, ByVal workingSelection As SqlBuilderColumnSelection, ByVal distinctSelection As SqlBuilderColumnSelection, _
		ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal sortOrder As OrderBy, ByVal startIndex As Integer, ByVal count As Integer, ByRef totalCount As Integer, ByVal format As String) As String
			' The join and the filter are merged with AND before anything else. If only a join is
			' given, it still ends up in the WHERE clause.
			filter = BaseFilter.CombineFilters(CompoundFilter.CompoundingOperators.And_Operator, join, filter)
			If table Is Nothing Then Throw New ArgumentNullException("table")
			If requestedSelection Is Nothing Then Throw New ArgumentNullException("selection")

			If (Not sortOrder Is Nothing) Then
				Throw New ArgumentException("Export does not support sorting.")
			End If
			Dim selectToUse As String
			Dim currentPage As Integer = startIndex + 1
			' Paging rule: startIndex 0 means page 1, which is always allowed. With startIndex 2
			' the page is 3, so the call throws when count is below MAX_BATCH_SIZE. A count at or
			' above MAX_BATCH_SIZE is not rejected.
			If (currentPage > 1 And count < BaseTable.MAX_BATCH_SIZE) Then
				Throw New Exception("Export does not support paging.")
			End If


			' An empty requested selection returns an empty string before any SQL is built or any
			' connection is taken.
			If requestedSelection.Items.Length < 1 Then
				Return ""
			End If

			Dim whereString As String
			Dim sqlSelectQuery, selectColumnsString, filterString, fromString As String
			Dim sqlSelectColumns As SqlBuilderColumnSelection
			Dim reader As IDataReader
			Dim cn As IDbConnection = Nothing

			whereString = Nothing   ' will contain the where clause
			filterString = Nothing  ' for the current filter
			fromString = Nothing	' from string, including alias and columns

			Dim tableJoinList As New TableJoinList
			selectToUse = ""

			' Put together the filter part of theSQL string.
			Dim expr As FilterExpression
			If Not filter Is Nothing Then
				' ToSql adds the joins the filter needs to tableJoinList. The column resolution
				' below adds to the same list, so both must run before the FROM clause is
				' generated from it.
				expr = filter.ToSql(GenArgs, tableJoinList)
				If Not expr Is Nothing Then
					filterString = expr.Expression
					If Not filterString Is Nothing Then
						If filterString.Trim() <> "" Then
							whereString = "WHERE " & filterString
						End If
					End If
				End If
			End If

			sqlSelectColumns = requestedSelection.Resolve(GenArgs, tableJoinList)
			distinctSelection = distinctSelection.Resolve(GenArgs, tableJoinList)

			selectColumnsString = sqlSelectColumns.ToSql(GenArgs, tableJoinList)

			selectToUse = ""
			' Only the IsDistinct flag of the resolved distinct selection is used. Its columns do
			' not go into the select list.
			If distinctSelection.IsDistinct Then
				selectToUse = "DISTINCT"
			End If

			' FROM ........
			fromString = RDbAdapterUtils.EncodeFromClause(GenArgs, table)
			fromString = RDbAdapterUtils.GenerateJoinedFromClause(fromString, tableJoinList, Me.AdapterMetaData.AdapterType)

			' Bulid the actual SQL Select Query
			Const SQL_SELECT_STM_TEMPLATE As String = "SELECT {0} {1} FROM {2} {3} {4} "
			' Example: with DISTINCT, columns "a, b", FROM "T" and no filter, this gives "SELECT
			' DISTINCT a, b FROM T  ". The last slot is always empty because sorting was rejected
			' earlier.
			sqlSelectQuery = String.Format(SQL_SELECT_STM_TEMPLATE, selectToUse, selectColumnsString, fromString, whereString, "")

			reader = Nothing
			Try
				' begin code to interact with the database
				cn = SqlTransaction.GetExistingTransaction().GetADOConnectionByName(Me.ConnectionName)
				Dim txn As IDbTransaction = SqlTransaction.GetExistingTransaction().GetADOTransaction(cn, True)
				Dim cmd As IDbCommand = SqlProvider.GetCommand(Nothing, cn)
				cmd.Transaction = txn
				cmd.CommandText = sqlSelectQuery

				' Don't set the SchemaOnly flag for Oracle command type- 
				' translating it into ADO.NET subsystem gives an error
				Dim cmdBehavior As CommandBehavior = CommandBehavior.SequentialAccess Or CommandBehavior.SingleResult
				' A count of 0 or 1 adds the SingleRow hint on top of sequential, single-result
				' access.
				If (count < 2) Then
					cmdBehavior = cmdBehavior Or CommandBehavior.SingleRow
				End If

				reader = SqlTransaction.ExecuteReader(cmd, cmdBehavior)

				' create datasets from the retrieved data
				Dim recordList As New ArrayList
				' The reader's rows are turned into RecordValue objects in recordList, with
				' MAX_BATCH_SIZE passed as the limit.
				RDbAdapterUtils.MakeObjects(sqlSelectColumns, reader, recordList, BaseTable.MAX_BATCH_SIZE)

				Dim exportValues As StringBuilder
				exportValues = New StringBuilder
				For Each record As RecordValue In recordList
					If (exportValues.Length > 0) Then
						' Records are separated by CRLF, with no line break after the last one.
						exportValues.Append(vbCrLf)  'Each record value in separate line
					End If
					Dim strBuf As New StringBuilder(100)
					For Each colValue As ColumnValue In record.ColumnValues
						If (strBuf.Length > 0) Then
							strBuf.Append(",")
						End If
						' A null value appends nothing, but the comma was already written, so the
						' empty field keeps later columns in their positions.
						If Not colValue Is Nothing AndAlso Not colValue.ToString Is Nothing Then
							If colValue.IsValueTypeString() Then
								strBuf.Append("""")
								' Embedded quotes are doubled inside the quoted field. For
								' example, He said "hi" becomes "He said ""hi""".
								strBuf.Append(colValue.ToString.Replace("""", """"""))
								strBuf.Append("""")
							Else
								' Non-string values are written unquoted, exactly as their
								' ToString text.
								strBuf.Append(colValue.ToString())
							End If
						End If
					Next
					exportValues.Append(strBuf.ToString())
				Next
				Return exportValues.ToString()
			Catch ex As Exception
				' The query text is logged with the exception before it is converted to an
				' adapter-specific exception and rethrown.
				Dim errorMessage As String = String.Format("Error in {0}.ExportRecordValues()" & vbCrLf & "Query: {1}", Me.GetType.ToString, sqlSelectQuery)
				MiscUtils.LogApplicationEvent(errorMessage & vbCrLf & ex.ToString, EventLogEntryType.Warning, False)
				Dim innex As Exception = RDbAdapterUtils.ConvertDBException(cn, ex, "Unable to Export records. ", Me.AdapterMetaData.AdapterType)
				Throw innex
			Finally
				' close the reader if we opened one
				If Not reader Is Nothing Then
					' Runs on both success and failure, closing the reader only if it was opened
					' and is still open.
					If Not reader.IsClosed Then
						reader.Close()
					End If
				End If
			End Try
		End Function

#End Region

	End Class
End Namespace
