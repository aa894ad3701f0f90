Imports System
Imports System.Collections
Imports System.Globalization
Imports System.Data
Imports System.Text
Imports GalvaVik.Base.Utils
Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Configuration


Namespace GalvaVik.Base.Data.SqlProvider

	''' <summary>
	''' Reads and writes one table by generating SQL text at run time from tableProperties, then
	''' running it on the connection and transaction supplied by GetExistingTransaction. Writes pass
	''' column values as parameters. Reads build the key condition text from the column list and
	''' pass the key values as parameters, while the list methods insert caller-supplied join, where
	''' and sort text verbatim. Paging works in two steps: a COUNT query over the whole result, then
	''' a TOP query whose leading rows the caller reads and discards.
	''' </summary>
	Public MustInherit Class SqlDynamicTableAccess
		Inherits SqlTableAccess


		''' <summary>
		''' Placeholders: {0} is "DISTINCT " or empty, {1} is the TOP row count, {2} is the select
		''' list, {3} is the FROM clause, {4} is the joins, {5} is the WHERE clause and {6} is the
		''' ORDER BY clause. TOP bounds only the end of the page, so the reader must skip the
		''' earlier rows itself. For example, the third page of 25 rows asks for TOP 75 and then
		''' skips 50.
		''' </summary>
		Friend Const HALF_PAGED_1PASS_SQL_QUERY_TEMPLATE As String = _
					"SELECT {0} TOP {1} {2} {3} {4} {5} {6} "
		''' <summary>
		''' The full unpaged select becomes a derived table named pass1, and its rows are counted.
		''' DISTINCT and joins therefore count exactly the rows the paged query would see. {0}
		''' through {4} are DISTINCT, the select list, FROM, joins and WHERE. There is no ORDER BY,
		''' since sorting does not change a count.
		''' </summary>
		Friend Const UNPAGED_SQL_COUNT_QUERY_TEMPLATE As String = _
					"SELECT COUNT(*) FROM ( SELECT {0} {1} {2} {3} {4} ) pass1"


		''' <summary>
		''' Returns SQL that yields the first numItemsInPreviousPages + numItemsInRequestedPage
		''' rows. The caller has to read past the previous pages' rows. There are three shapes: a
		''' nested query that returns __ReturnCol for DISTINCT with an ORDER BY, a DISTINCT query
		''' forced to ORDER BY 1, and the plain template filled as given.
		''' </summary>
		Friend Shared Function ConstructHalfPagedSinglePassSqlQuery( _
				ByVal bIsDistinctQuery As Boolean, _
				ByVal selectString As String, _
				ByVal fromClause As String, _
				ByVal joinClause As String, _
				ByVal whereClause As String, _
				ByVal orderByClause As String, _
				ByVal numItemsInPreviousPages As Integer, _
				ByVal numItemsInRequestedPage As Integer) As String

			Dim bDistinctAndOrderByClauseCanBeSupported As Boolean

			' This only applies when nothing has to be skipped as well, that is, the first page
			' holding a single row.
			If bIsDistinctQuery AndAlso numItemsInPreviousPages = 0 _
					AndAlso numItemsInRequestedPage = 1 Then
				' When retrieving a single item, the exact DISTINCT semantics
				' don't matter.  We can just turn it off.
				bIsDistinctQuery = False
			End If

			If bIsDistinctQuery AndAlso Len(Trim(orderByClause)) > 0 Then
				' This is a special case that causes us a lot of problems:
				'    An ORDER BY clause with a SELECT DISTINCT clause does
				'    not work in SQL Server if the ORDER BY column is not
				'    part of the DISTINCT column selection.
				'
				' So we work around this by nesting the query in an outer SELECT
				'    and not having a DISTINCT clause in the nested query... We keep the
				'    ORDER BY clause in the nested query so that the TOP clause works
				'    properly.
				'  e.g. instead of converting this guy that fails:
				'    SELECT DISTINCT CustomerName FROM Customer ORDER BY CustomerID
				'  We convert the SELECT to this guy that works:
				'    SELECT CustomerName FROM ( SELECT DISTINCT CustomerName,
				'                               CustomerID FROM Customer
				'                               ORDER BY CustomerID ) pass1
				'  Note: we have to include the ORDER BY columns in the inner SELECT.

				Dim orderByColumns() As String = _
							SqlDynamicTableAccess.ExtractColumnIdentifiersFromOrderByClause( _
																	orderByClause)

				' The whole selectString gets one alias, so this path expects a single select
				' expression, as DrillDown passes. For example, selectString "City" with "ORDER BY
				' Zip DESC" produces "City As __ReturnCol, Zip", because the sort direction is
				' stripped from the extracted columns.
				Dim innerSelectColumns As String = String.Format( _
						"{0} As __ReturnCol, {1}", _
							selectString, Join(orderByColumns, ", "))

				' Execute an inner query to generate a 2-pass paged resultset
				Dim query2PassSql As String = String.Format( _
						SqlDynamicTableAccess.HALF_PAGED_1PASS_SQL_QUERY_TEMPLATE, _
						MiscUtils.IIff(bIsDistinctQuery, "DISTINCT ", ""), _
						numItemsInPreviousPages + numItemsInRequestedPage, _
						innerSelectColumns, fromClause, joinClause, _
						whereClause, orderByClause)

				' Execute an outer query to reassemble the rows in the desired
				' order.
				Return String.Format( _
						"SELECT __ReturnCol FROM ( {0} ) pass1 ", query2PassSql)
			End If


			' A DISTINCT query without any sort gets ORDER BY 1, which sorts on the first selected
			' column. TOP and the row skipping then work over a defined order.
			If bIsDistinctQuery And Len(orderByClause) < 1 Then
				orderByClause = "ORDER BY 1"
			End If


			' Execute the query to generate the page of results.
			Return String.Format( _
						SqlDynamicTableAccess.HALF_PAGED_1PASS_SQL_QUERY_TEMPLATE, _
						MiscUtils.IIff(bIsDistinctQuery, "DISTINCT ", ""), _
						numItemsInPreviousPages + numItemsInRequestedPage, _
						selectString, fromClause, joinClause, _
						whereClause, orderByClause)

		End Function

		''' <summary>
		''' Turns an ORDER BY clause into its bare column expressions so they can be added to a
		''' select list. An optional leading "ORDER BY" is removed, the rest is split by
		''' SqlBuilderSortOrder.SplitOrderByExpression, and one trailing ascending or descending
		''' keyword is cut from each element. The same array returned by the split is modified in
		''' place and returned.
		''' </summary>
		Friend Shared Function ExtractColumnIdentifiersFromOrderByClause( _
					ByVal orderByClause As String) As String()

			orderByClause = Trim(orderByClause)
			' The prefix test is case-insensitive but needs exactly one space between ORDER and
			' BY. Any other clause text is treated as a bare list of sort elements.
			If StringUtils.InvariantUCase(orderByClause).StartsWith("ORDER BY") Then
				orderByClause = Trim(orderByClause.Substring("ORDER BY".Length))
			End If

			Dim orderByElements() As String
			orderByElements = SqlBuilderSortOrder.SplitOrderByExpression(orderByClause)

			' Both suffixes begin with a space, so only a separate keyword is removed. "Name DESC"
			' becomes "Name", while a column such as "ItemDesc" is kept whole, because "ITEMDESC"
			' does not end with " DESC".
			Dim ascOrderSuffix As String = " " & StringUtils.InvariantUCase( _
									SqlBuilderSortDirection.ToSqlOrderDir( _
											SqlBuilderSortDirection.OrderDir.Asc))
			Dim descOrderSuffix As String = " " & StringUtils.InvariantUCase( _
									SqlBuilderSortDirection.ToSqlOrderDir( _
											SqlBuilderSortDirection.OrderDir.Desc))
			Dim i As Integer

			For i = 0 To orderByElements.Length - 1
				Dim currentOrderByElement As String = _
						StringUtils.InvariantUCase(orderByElements(i))

				' Matching uses the upper-cased copy, but the cut is made on the original element,
				' so the identifier keeps its own casing. The Else means at most one direction
				' suffix is removed from each element.
				If currentOrderByElement.EndsWith(ascOrderSuffix) Then
					orderByElements(i) = orderByElements(i).Substring(0, _
							orderByElements(i).Length - ascOrderSuffix.Length)
				ElseIf currentOrderByElement.EndsWith(descOrderSuffix) Then
					orderByElements(i) = orderByElements(i).Substring(0, _
							orderByElements(i).Length - descOrderSuffix.Length)
				End If
			Next

			Return orderByElements

		End Function

		''' <summary>
		''' Builds the COUNT query used by GetList and DrillDown before they page. The select list
		''' must be non-blank: Nothing raises ArgumentNullException and whitespace raises
		''' ArgumentOutOfRangeException.
		''' </summary>
		Friend Shared Function ConstructUnpagedSqlCountQuery( _
				ByVal bIsDistinctQuery As Boolean, _
				ByVal selectString As String, _
				ByVal fromClause As String, _
				ByVal joinClause As String, _
				ByVal whereClause As String) As String

			If IsNothing(selectString) Then
				Throw New ArgumentNullException("selectString")
			ElseIf Len(Trim(selectString)) < 1 Then
				Throw New ArgumentOutOfRangeException("selectString", selectString, Nothing)
			End If

			If bIsDistinctQuery Then
				Dim innerSelectClause As String = Trim(selectString)
				' The single-column test only looks for a comma. An expression such as "ISNULL(a,
				' b)" therefore counts as several columns and is not extended.
				If innerSelectClause.IndexOf(",") < 0 Then
					' This is to make a workaround for a SQL Server
					' limitation.    When there is only one column in a
					' SELECT DISTINCT, one can add an ORDER BY clause only
					' if the ORDER BY column is in the SELECT clause.  SQL
					' doesn't understand constant expressions directly.
					'   e.g. SELECT DISTINCT Name FROM Customer ORDER BY Name    works
					'         but...
					'        SELECT DISTINCT CustomerName FROM Customer ORDER BY 1     fails
					'
					' So we rewrite this to take advantage of the fact a constant
					' in an ORDER BY clause means to sort on a column (the nth
					' column in the selectString).
					'   e.g. SELECT DISTINCT Name FROM Customer ORDER BY Name    works
					'        SELECT DISTINCT CustomerName, 1 As __One
					'          FROM Customer ORDER BY 1                           works
					selectString = selectString & ", 1 As __One"
				End If
			End If

			' For a DISTINCT single column the result is "SELECT COUNT(*) FROM ( SELECT DISTINCT
			' Name, 1 As __One FROM ... ) pass1". The constant column is the same in every row, so
			' it does not change how many distinct rows are counted.
			Dim unpagedCountSql As String = _
					String.Format( _
						SqlDynamicTableAccess.UNPAGED_SQL_COUNT_QUERY_TEMPLATE, _
						MiscUtils.IIff(bIsDistinctQuery, "DISTINCT ", ""), _
						selectString, fromClause, joinClause, _
						whereClause)

			Return unpagedCountSql

		End Function

		''' <summary>
		''' Returns an SQL Server expression that renders one column as a CSV field of text, with
		''' NULL always becoming empty. The type tests run in order (date, string, numeric, GUID,
		''' then everything else), so the first match decides the format. Export joins these
		''' expressions with commas into a single string per row.
		''' </summary>
		Friend Shared Function ConstructColumnExportExpression( _
			ByVal col As BaseColumn, _
			ByVal colIdentifier As String) As String

			Dim sqlFormatString As String
			Dim sysTypeCode As TypeCode
			' The type code is derived from the column's DbDataType. The GUID test that follows
			' uses DbDataType directly instead.
			sysTypeCode = DataTypes.DbTypeToSystemTypeCode(col.DbDataType)

			If DataTypes.IsTypeCodeDateTime(sysTypeCode) Then
				' Dates come back as 2/18/2005 5:25:38 PM and we want the
				' format ISO 8601 GMT, e.g. 2005-02-18 17:25:38, so 21
				' must be the integer code to convert into ISO8601 GMT
				' format.
				sqlFormatString = "IsNULL(Convert(nvarchar, {0}, 21), '')"
			ElseIf DataTypes.IsTypeCodeString(sysTypeCode) Then
				' The following quotes strings which may contain quotes
				' using double-quotes to escape.
				sqlFormatString = _
						"'""' + REPLACE(IsNULL({0}, ''), '""', '""""') + '""' "
			ElseIf DataTypes.IsTypeCodeNumeric(sysTypeCode) Then
				' Numbers are converted without quotes, so a NULL number exports as an empty,
				' unquoted field.
				sqlFormatString = "IsNULL(Convert(nvarchar, {0}), '')"
			ElseIf DataTypes.IsDbTypeGuid(col.DbDataType) Then
				' 36 characters hold the standard hyphenated GUID text of 32 hex digits and 4
				' hyphens. The value is left unquoted.
				sqlFormatString = "IsNULL(Convert(varchar(36), {0}), '')"
			Else
				' Other types are quoted, but embedded double quotes are not doubled the way
				' string columns are.
				sqlFormatString = "'""' + IsNULL(Convert(nvarchar, {0}), '') + '""'"
			End If

			' None of the double quotes are needed for this column.
			'   The column only needs double quotes if it contains
			'   a double quote, a CR or an LF.
			'
			' We could make a string function to handle that
			' replacement ... it can probably be done ... but I'm
			' concerned that it would cripple the query performance.

			Dim exportSelectExpression As String
			' colIdentifier is inserted as it is, so it may be an alias-qualified name such as
			' "__t1.[Name]" for joined display columns.
			exportSelectExpression = String.Format(sqlFormatString, _
						colIdentifier)

			Return exportSelectExpression
		End Function

		Public Sub New()
		End Sub

		Public Overrides Function CreateRecord() As KeyValue

			If IsExistsInDatabase Then
				Return Me.GetID()
			End If

			Dim sqlBuffer As New StringBuilder
			Dim result As KeyValue

			Dim reader As IDataReader = Nothing
			Try
				Dim col As BaseColumn

				Dim adoConnection As IDbConnection = _
							GetExistingTransaction.GetADOConnectionByName( _
									connectionName)
				' The write methods (CreateRecord, UpdateRecord, DeleteRecord, DeleteRecords) pass
				' True here, while the read methods pass False.
				Dim adoTransaction As IDbTransaction = _
							GetExistingTransaction.GetADOTransaction( _
									adoConnection, True)

				Dim command As IDbCommand = SqlProvider.GetCommand( _
					Nothing, adoConnection)
				command.Transaction = adoTransaction

				' The table name is bracketed so names with spaces work. The trailing space
				' separates it from the following "(".
				Dim tableName As String = "[" & Me.tableProperties.Name & "] "
				Dim columnNames As StringBuilder
				columnNames = New StringBuilder
				Dim columnValueHolders As StringBuilder = New StringBuilder
				Dim columnValue As Object
				Dim parameter As IDataParameter
				Dim placeholderName As String
				Dim paramType As Object

				For Each col In Me.tableProperties.ColumnList

					columnValue = columnValues(GetColumnIndexByName(col.InternalName))
					Dim bColHasAssignedValue As Boolean = columnChanged(GetColumnIndexByName(col.InternalName))

					' A GUID primary key with a NEWID() default gets its value generated here, so
					' the key is known without reading it back. It is also written back to
					' columnValues so GetID returns it after the insert.
					If col.IsPrimaryKeyElement AndAlso _
							col.ColumnType = BaseColumn.ColumnTypes.Unique_Identifier AndAlso _
							StringUtils.InvariantUCase(col.DatabaseDefaultValue) = "NEWID()" AndAlso _
							Not col.IsValuesReadOnly Then

						If IsNothing(columnValue) OrElse columnValue.ToString = "" Then
							columnValue = System.Guid.NewGuid()
							Me.columnValues(GetColumnIndexByName(col.InternalName)) = columnValue
						End If

					End If

					' An empty string counts as missing just like Nothing. A column with a
					' database default that holds "" is therefore omitted, and the database fills
					' in its default, for example GETDATE().
					Dim hasDBDefaultValue As Boolean = False
					If IsNothing(columnValue) _
								OrElse columnValue.ToString = "" Then
						If col.DatabaseDefaultValue.Length > 0 Then
							' Don't try to supply a value when the database
							' will supply the value as the default value for
							' the column.
							hasDBDefaultValue = True
						End If
					End If

					' Each included column adds a parameter named "@p_" plus its SQL parameter
					' name. It also adds matching entries to the column list and the placeholder
					' list.
					If Not col.IsValuesReadOnly AndAlso Not hasDBDefaultValue Then

						placeholderName = "@p_" + GetSqlParameterName(col)

						paramType = SqlProvider.GetParameterType( _
								col.DbDataType, adoConnection)

						parameter = SqlProvider.GetParameter( _
								placeholderName, paramType, adoConnection)

						' This applies only to a column never assigned and still Nothing. If
						' formatting an empty ColumnValue gives non-empty text, the column's
						' implicit value is converted with ToDatabaseValue and inserted. A column
						' assigned Nothing goes in as NULL.
						If Not bColHasAssignedValue _
								AndAlso IsNothing(columnValue) Then
							Dim tmp As New ColumnValue(Nothing)
							If Len(col.FormatValue(tmp)) > 0 Then
								' We can apply implicit values to the record.
								columnValue = col.ToDatabaseValue(tmp)
							End If
						End If

						' Both Nothing and "" are sent as DBNull. Anything else is converted with
						' GetParameterValue for the column's parameter type.
						If IsNothing(columnValue) OrElse columnValue.ToString = "" Then
							parameter.Value = DBNull.Value
						Else
							parameter.Value = _
								SqlProvider.GetParameterValue( _
														paramType, _
														columnValue, _
														adoConnection)
						End If
						command.Parameters.Add(parameter)

						' Names and placeholders are appended in the same iteration, so the nth
						' column always pairs with the nth placeholder in VALUES.
						If columnNames.Length > 0 Then
							columnNames.Append(",")
						End If
						columnNames.Append(BaseColumn.PrepareSQL( _
														col.InternalName))

						If columnValueHolders.Length > 0 Then
							columnValueHolders.Append(",")
						End If
						columnValueHolders.Append(placeholderName)

					End If

				Next


				sqlBuffer.Append("INSERT INTO ")
				sqlBuffer.Append(tableName)
				sqlBuffer.Append("(")
				sqlBuffer.Append(columnNames)
				sqlBuffer.Append(") VALUES (")
				sqlBuffer.Append(columnValueHolders)
				sqlBuffer.Append(")")

				' ConvertSqlQuery rewrites the text for OLEDB connections and leaves SQL Server
				' and Oracle text unchanged.
				command.CommandText = ConvertSqlQuery(sqlBuffer.ToString())


				command.ExecuteNonQuery()


				' Only identity primary keys that are not GUIDs are read back. @@IDENTITY runs on
				' the same command, and therefore the same connection and transaction as the
				' INSERT.
				For Each col In Me.tableProperties.ColumnList

					If col.IsIdentity AndAlso col.IsPrimaryKeyElement AndAlso _
							col.ColumnType <> BaseColumn.ColumnTypes.Unique_Identifier Then

						command.CommandText = "SELECT @@IDENTITY"
						reader = command.ExecuteReader( _
										CommandBehavior.SequentialAccess Or _
										CommandBehavior.SingleRow Or _
										CommandBehavior.SingleResult)
						While reader.Read
							Dim newKeyAsObject As Object = reader.GetValue(0)
							If IsDBNull(newKeyAsObject) Then
								newKeyAsObject = Nothing
							End If
							' CType turns a numeric identity such as 42 into the string "42"
							' before storing it. A NULL result is stored as Nothing.
							Dim newKey As String = CType(newKeyAsObject, String)
							Me.columnValues(GetColumnIndexByName(col.InternalName)) = newKey
						End While

					End If

				Next

				' After the insert the record counts as existing, valid and not dirty, so a later
				' save goes through UpdateRecord and not another insert.
				IsWritable = True
				IsValid = True
				IsDirty = False
				ParticipateInTransaction = True
				IsExistsInDatabase = True

				Dim trans As SqlTransaction
				' Clearing the cached lists makes the next GetList query the database again, so it
				' includes the new row.
				trans = GetExistingTransaction()
				trans.CacheSqlBaseTableAccess(Me, True)
				trans.ClearCachedLists()

				result = Me.GetID()

			Catch ex As Exception

				' The logged text is the SQL with placeholders, not the parameter values. The
				' exception is passed through ConvertDBException and rethrown with an "Unable to
				' create record." message.
				IsValid = False
				MiscUtils.LogGalvaVikEvent(String.Format("Error in {0}.CreateRecord()" & vbCrLf & "Query: {1}", Me.GetType.ToString(), sqlBuffer.ToString()) & vbCrLf & ex.ToString(), EventLogEntryType.Warning)
				Dim sqlex As Exception = SqlProvider.ConvertDBException(ex, "Unable to create record. ")
				Throw sqlex

			Finally
				If Not reader Is Nothing Then
					reader.Close()
				End If

			End Try
			Return result

		End Function

		Protected Overrides Sub UpdateRecord()
			Dim sqlBuffer As New StringBuilder

			Try
				Dim col As BaseColumn

				Dim adoConnection As IDbConnection = _
					GetExistingTransaction.GetADOConnectionByName(connectionName)
				Dim adoTransaction As IDbTransaction = _
					GetExistingTransaction.GetADOTransaction(adoConnection, True)

				Dim command As IDbCommand

				command = SqlProvider.GetCommand(Nothing, adoConnection)
				command.Transaction = adoTransaction

				' The key must exist before the WHERE clause is built, so it is derived with SetID
				' when it has not been set.
				If IsNothing(primaryKeyValue) Then
					Me.SetID()
				End If

				Dim tableName As String = "[" & Me.tableProperties.Name & "] "

				Dim updates As StringBuilder = New StringBuilder()
				Dim columnValue As Object
				Dim parameter As IDataParameter
				Dim placeholderName As String
				Dim paramType As Object

				For Each col In Me.tableProperties.ColumnList
					If Not col.IsIdentity AndAlso Not col.IsValuesReadOnly _
							AndAlso columnChanged(GetColumnIndexByName(col.InternalName)) Then

						columnValue = columnValues(GetColumnIndexByName(col.InternalName))

						placeholderName = "@p_" + GetSqlParameterName(col)

						paramType = SqlProvider.GetParameterType( _
								col.DbDataType, adoConnection)

						parameter = SqlProvider.GetParameter( _
								placeholderName, paramType, adoConnection)

						' The same rule applies as on insert: Nothing or "" becomes NULL.
						If IsNothing(columnValue) OrElse columnValue.ToString = "" Then
							parameter.Value = DBNull.Value
						Else
							parameter.Value = _
									SqlProvider.GetParameterValue( _
											paramType, columnValue, adoConnection)

						End If
						command.Parameters.Add(parameter)

						If updates.Length > 0 Then
							updates.Append(", ")
						End If
						updates.Append(BaseColumn.PrepareSQL(col.InternalName))
						updates.Append(" = ")
						updates.Append(placeholderName)

					End If
				Next

				updates.Append(" ")

				' Key parameters use the "@pk_" prefix while SET values use "@p_". A changed key
				' column therefore appears twice with different names: [Code] = @p_Code in SET and
				' [Code] = @pk_Code in WHERE.
				Dim key As String = GetPrimaryKeyString(Me.primaryKeyValue)

				sqlBuffer.Append("UPDATE ")
				sqlBuffer.Append(tableName)
				sqlBuffer.Append("SET ")
				sqlBuffer.Append(updates)
				sqlBuffer.Append("WHERE ")
				sqlBuffer.Append(key)

				command.CommandText = ConvertSqlQuery(sqlBuffer.ToString())


				' The key parameters are added after the SET parameters, from the same
				' primaryKeyValue used to build the WHERE text.
				SetPrimaryKeyParameters(primaryKeyValue, command, _
											adoConnection)
				command.ExecuteNonQuery()

			Catch ex As Exception

				IsValid = False
				MiscUtils.LogGalvaVikEvent(String.Format("Error in {0}.UpdateRecord()" & vbCrLf & "Query: {1}", Me.GetType.ToString(), sqlBuffer.ToString()) & vbCrLf & ex.ToString(), EventLogEntryType.Warning)
				Dim sqlex As Exception = SqlProvider.ConvertDBException(ex, "Unable to update record. ")
				Throw sqlex

			End Try

		End Sub


		''' <summary>
		''' Deletes the row whose key is passed in, which need not be this object's own key. It
		''' leaves this object's flags unchanged.
		''' </summary>
		Public Overrides Sub DeleteRecord(ByVal key As KeyValue)
			Dim sqlBuffer As New StringBuilder

			Try
				Dim tableName As String = "[" & Me.tableProperties.Name & "] "

				Dim adoConnection As IDbConnection = _
						GetExistingTransaction.GetADOConnectionByName( _
									connectionName)
				Dim adoTransaction As IDbTransaction = _
						GetExistingTransaction.GetADOTransaction( _
									adoConnection, True)

				Dim command As IDbCommand
				command = SqlProvider.GetCommand(Nothing, adoConnection)
				command.Transaction = adoTransaction

				Dim primaryKeyConditions As String = _
							GetPrimaryKeyString(key)

				sqlBuffer.Append("DELETE FROM ")
				sqlBuffer.Append(tableName)
				sqlBuffer.Append("WHERE ")
				sqlBuffer.Append(primaryKeyConditions)

				command.CommandText = ConvertSqlQuery(sqlBuffer.ToString())
				SetPrimaryKeyParameters(key, command, adoConnection)
				command.ExecuteNonQuery()

			Catch ex As Exception
				MiscUtils.LogGalvaVikEvent(String.Format("Error in {0}.DeleteRecord()" & vbCrLf & "Query: {1}", Me.GetType.ToString(), sqlBuffer.ToString()) & vbCrLf & ex.ToString(), EventLogEntryType.Warning)
				Dim sqlex As Exception = SqlProvider.ConvertDBException(ex, "Unable to delete record. ")
				Throw sqlex

			End Try

		End Sub


		''' <summary>
		''' Reloads this record's columns by primary key. MakeObject builds a temporary instance
		''' from the reader, its value array is taken over, and all change flags are cleared.
		''' </summary>
		Protected Overrides Sub GetRecord()
			Dim sqlBuffer As New StringBuilder
			Dim reader As IDataReader = Nothing

			Try
				Dim col As BaseColumn
				Dim i As Integer


				Dim adoConnection As IDbConnection = _
					GetExistingTransaction.GetADOConnectionByName(connectionName)

				Dim adoTransaction As IDbTransaction = _
					GetExistingTransaction.GetADOTransaction(adoConnection, False)

				Dim command As IDbCommand
				command = SqlProvider.GetCommand(Nothing, adoConnection)
				command.Transaction = adoTransaction

				Dim columns As StringBuilder = New StringBuilder()
				' Columns are selected in ColumnList order, the same list CreateRecord walks.
				For Each col In Me.tableProperties.ColumnList
					If columns.Length > 0 Then
						columns.Append(",")
					End If
					columns.Append(BaseColumn.PrepareSQL(col.InternalName))
				Next
				columns.Append(" ")

				Dim tableName As String = "[" & Me.tableProperties.Name & "] "

				Dim primaryKeyConditions As String = _
						GetPrimaryKeyString(Me.primaryKeyValue)

				sqlBuffer.Append("SELECT ")
				sqlBuffer.Append(columns)
				sqlBuffer.Append("FROM ")
				sqlBuffer.Append(tableName)
				sqlBuffer.Append("WHERE ")
				sqlBuffer.Append(primaryKeyConditions)

				command.CommandText = ConvertSqlQuery(sqlBuffer.ToString())

				SetPrimaryKeyParameters(primaryKeyValue, command, _
										adoConnection)
				' CloseConnection means closing the reader in Finally also closes adoConnection.
				reader = command.ExecuteReader(CommandBehavior.CloseConnection Or _
											   CommandBehavior.KeyInfo Or _
											   CommandBehavior.SingleResult)


				Dim tableAccessObj As SqlDynamicTableAccess
				tableAccessObj = CType( _
						Me.MakeObject(reader, adoConnection), _
						SqlDynamicTableAccess)
				' If MakeObject returns Nothing, an exception is raised that includes the key
				' text. The outer Catch then logs it and converts it.
				If IsNothing(tableAccessObj) Then
					Throw New Exception("Unable to get record: " & Me.primaryKeyValue.ToString())
				End If

				' Arrays are reference types, so this record now shares the temporary object's
				' value array and does not copy it.
				Me.columnValues = tableAccessObj.columnValues

				For i = 0 To Me.columnChanged.Length - 1
					Me.columnChanged(i) = False
				Next
				IsDirty = False
				IsValid = True
				ParticipateInTransaction = True
				IsExistsInDatabase = True

			Catch ex As Exception
				MiscUtils.LogGalvaVikEvent(String.Format("Error in {0}.GetRecord()" & vbCrLf & "Query: {1}", Me.GetType.ToString(), sqlBuffer.ToString()) & vbCrLf & ex.ToString(), EventLogEntryType.Error)
				Dim sqlex As Exception = SqlProvider.ConvertDBException(ex, "Unable to get record. ")
				Throw sqlex

			Finally
				If Not reader Is Nothing Then
					reader.Close()
				End If

			End Try

		End Sub

		''' <summary>
		''' pageIndex arrives 1-based. The result holds the page's record objects followed by one
		''' final string element with the total row count. Results are cached in the transaction
		''' under a key built from the type, join, where, sort, page and size, so identical calls in
		''' the same transaction skip the database until ClearCachedLists runs.
		''' </summary>
		Public Overrides Function GetList( _
							ByVal joinStr As String, _
							ByVal whereStr As String, _
							ByVal sortStr As String, _
							ByVal pageIndex As Integer, _
							ByVal pageSize As Integer) As ArrayList

			'replace dt index with old style index (0-based)
			pageIndex = pageIndex - 1

			' The check runs after the decrement, so a caller passing 0 gets the exception. A
			' pageSize of 0 is allowed.
			If pageIndex < 0 Then
				Throw New ArgumentOutOfRangeException("pageIndex", pageIndex, Nothing)
			End If
			If pageSize < 0 Then
				Throw New ArgumentOutOfRangeException("pageSize", pageSize, Nothing)
			End If
			If pageSize > TableAccess.MAX_BATCH_SIZE Then
				Throw New ArgumentOutOfRangeException("pageSize", pageSize, Nothing)
			End If

			Dim key As String = GetHashKey(Me.GetType, joinStr, whereStr, sortStr, pageIndex, pageSize)

			Dim cachedList As ArrayList = GetExistingTransaction.GetCachedList(key)
			If Not IsNothing(cachedList) Then
				If TraceUtils.IsTraceEnabled Then
					TraceUtils.Trace_TransactionCacheAccess(True, "SqlDynamicTableAccess.GetList")
				End If
				' The clone is shallow: the list is new, but the record objects are the same ones
				' held in the cache.
				Return CType(cachedList.Clone(), ArrayList)
			Else
				If TraceUtils.IsTraceEnabled Then
					TraceUtils.Trace_TransactionCacheAccess(False, "SqlDynamicTableAccess.GetList")
				End If
			End If

			Dim sqlBuffer As New StringBuilder
			Dim reader As IDataReader = Nothing

			Try
				Dim col As BaseColumn
				Dim i As Integer

				Dim adoConnection As IDbConnection = _
						GetExistingTransaction.GetADOConnectionByName(connectionName)
				Dim adoTransaction As IDbTransaction = _
						GetExistingTransaction.GetADOTransaction(adoConnection, False)

				Dim command As IDbCommand = _
						SqlProvider.GetCommand(Nothing, adoConnection)
				command.Transaction = adoTransaction

				Dim tableName As String = "[" & tableProperties.Name & "]"
				' The alias replaces spaces with underscores and adds a trailing underscore, so
				' "Order Details" becomes "[Order_Details_]". Caller join, where and sort text may
				' qualify columns with this alias.
				Dim aliasName As String = "[" & tableProperties.Name.Replace(" "c, "_"c) & "_]"

				Dim columns As StringBuilder = New StringBuilder()
				For Each col In tableProperties.Columns
					If columns.Length > 0 Then
						columns.Append(", ")
					End If
					columns.Append(BaseColumn.ToDataBaseName(col))
				Next
				columns.Append(" ")
				' The same column list feeds both the count query and the page query, so both see
				' the same rows.
				Dim columnsToRead As String = columns.ToString


				Dim fromStr As String = _
						String.Concat( _
								tableName, " ", aliasName, " ")
				Dim joinExpr As String = _
						CType(IIf(IsNothing(joinStr) OrElse joinStr.Length <= 0, _
										"", joinStr), String)

				Dim whereExpr As String = _
						CType(IIf(IsNothing(whereStr) OrElse whereStr.Length <= 0, _
										"", " WHERE " & whereStr), String)

				Dim orderExpr As String = _
						CType(IIf(IsNothing(sortStr) OrElse sortStr.Length <= 0, _
										"", " ORDER BY " & sortStr), String)

				Dim totalItems As Integer = 0

				' DISTINCT is always off here, so the count is plain and the page query takes the
				' un-nested path.
				Dim bIsDistinctQuery As Boolean = False


				' select the total number of rows for the query

				Try
					' sqlBuffer holds the latest query, so the outer Catch logs whichever
					' statement failed.
					sqlBuffer.Length = 0
					sqlBuffer.Append( _
							SqlDynamicTableAccess.ConstructUnpagedSqlCountQuery( _
								bIsDistinctQuery, columnsToRead, _
								"FROM " & fromStr, joinExpr, whereExpr))

					command.CommandText = ConvertSqlQuery(sqlBuffer.ToString())


					reader = command.ExecuteReader( _
										CommandBehavior.KeyInfo Or _
										CommandBehavior.SingleResult)

					' If no row comes back, totalItems stays 0, and the range check below then
					' returns just the count.
					If reader.Read() Then
						Dim totalItemsAsObject As Object = reader.GetValue(0)
						If IsDBNull(totalItemsAsObject) Then
							totalItemsAsObject = Nothing
						End If
						If Not IsNothing(totalItemsAsObject) Then
							totalItems = CType(totalItemsAsObject, Integer)
						Else
							Throw New Exception("The totalItems count was Nothing.")
						End If
					End If
				Catch ex As Exception
					Throw SqlProvider.ConvertDBException(ex, "Can't get the totalItems count.")
				Finally
					' The count reader is closed before the page query opens another reader on the
					' same connection.
					If Not IsNothing(reader) Then
						reader.Close()
					End If
				End Try

				' These are the rows to skip. For example, 1-based page 3 of size 25 becomes index
				' 2, so 2 * 25 = 50.
				Dim totalItemsInPreviousPages As Integer = _
							Math.Max(0, pageIndex * pageSize)
				If pageIndex * pageSize > Integer.MaxValue Then
					totalItemsInPreviousPages = Integer.MaxValue
				End If

				' Past the end, the method returns only the count string and caches nothing. For
				' example, 40 rows in total with 50 to skip returns {"40"}.
				If totalItemsInPreviousPages >= totalItems Then
					' No more items to retrieve.
					Return New ArrayList(New String() {totalItems.ToString()})
				End If

				' The page is clipped to the remaining rows. With 60 rows, 50 skipped and a page
				' size of 25, the page holds 10.
				Dim numItemsInCurrentPage As Integer = _
							Math.Max(0, _
									Math.Min(pageSize, totalItems - totalItemsInPreviousPages))

				sqlBuffer.Length = 0
				sqlBuffer.Append( _
						SqlDynamicTableAccess.ConstructHalfPagedSinglePassSqlQuery( _
								bIsDistinctQuery, _
								columnsToRead, "FROM " & fromStr, joinExpr, _
								whereExpr, orderExpr, _
								totalItemsInPreviousPages, numItemsInCurrentPage))

				command.CommandText = ConvertSqlQuery(sqlBuffer.ToString())


				' The query returns TOP (skip + page) rows, 60 in the example. The loop below
				' reads and discards the first 50.
				reader = command.ExecuteReader( _
									CommandBehavior.CloseConnection Or _
									CommandBehavior.SequentialAccess Or _
									CommandBehavior.SingleResult)


				' Move reader to start at the first row in the page.
				For i = 0 To totalItemsInPreviousPages - 1
					If Not reader.Read() Then
						' The data changed underneath us and the answers
						' do not look correct => bail out and don't cache.
						totalItems = i
						Return New ArrayList(New String() {totalItems.ToString()})
					End If
				Next

				' The extra capacity holds the trailing count string.
				Dim objectList As New ArrayList(numItemsInCurrentPage + 1)

				' No row limit is passed, because TOP has already capped the rows left after the
				' skip.
				MakeObjects(reader, adoConnection, objectList, Integer.MaxValue)

				' MakeObjects may give us fewer objects than requested if the data
				' changed underneath us.
				If objectList.Count <> numItemsInCurrentPage Then
					' When fewer rows arrive than counted, the total is lowered to what was
					' actually seen.
					numItemsInCurrentPage = objectList.Count
					totalItems = totalItemsInPreviousPages + numItemsInCurrentPage
				End If

				' Add count to last element and cache result after marking it as "final".
				objectList.Add(totalItems.ToString())
				' The first False argument passed to CacheList is left as the call shows.
				objectList.TrimToSize()
				GetExistingTransaction.CacheList(key, objectList, False, False)

				Return CType(objectList.Clone, ArrayList)


			Catch ex As Exception
				MiscUtils.LogGalvaVikEvent(String.Format("Error in {0}.GetList()" & vbCrLf & "Query: {1}", Me.GetType.ToString(), sqlBuffer.ToString()) & vbCrLf & ex.ToString(), EventLogEntryType.Error)
				Dim sqlex As Exception = SqlProvider.ConvertDBException(ex, "Unable to get record list. ")
				Throw sqlex

			Finally
				' IsClosed is checked because the reader may already be closed by the count
				' query's own Finally.
				If (Not reader Is Nothing) AndAlso Not reader.IsClosed Then
					reader.Close()
				End If

			End Try

		End Function

		' Required to get correct count for groupby
		Public Overrides Function GetStats( _
						ByVal selectStr As String, _
						ByVal joinStr As String, _
						ByVal whereStr As String, _
						ByVal sortStr As String, _
						ByVal pageNumber As Integer, _
						ByVal batchSize As Integer _
						) As String


			' Selects every non-binary column, fills a DataSet table named after the alias with
			' one batch, and evaluates selectStr on it as a DataTable.Compute expression, such as
			' "Sum(Price)". It returns "" when the fill reports no rows or the result is Nothing.
			' pageNumber is 1-based: page 2 of 100 starts at row 100.
			Dim sqlBuffer As New StringBuilder
			Dim result As String

			Try
				Dim col As BaseColumn

				Dim adoConnection As IDbConnection = _
										GetExistingTransaction.GetADOConnectionByName(connectionName)
				Dim adoTransaction As IDbTransaction = _
						GetExistingTransaction.GetADOTransaction(adoConnection, False)

				Dim command As IDbCommand
				command = SqlProvider.GetCommand(Nothing, adoConnection)
				command.Transaction = adoTransaction

				Dim fromEntry As String = "[" & Me.tableProperties.Name & "]"
				Dim aliasName As String = "[" & Me.tableProperties.Name.Replace(" "c, "_"c) & "_]"

				Dim columns As StringBuilder = New StringBuilder
				Dim typeCode As TypeCode

				For Each col In Me.tableProperties.Columns
					typeCode = DataTypes.DbTypeToSystemTypeCode(col.DbDataType)
					' Binary columns are left out, so they are not in the filled table and cannot
					' appear in the Compute expression.
					If Not DataTypes.IsTypeCodeBinary(typeCode) Then
						If columns.Length > 0 Then
							columns.Append(", ")
						End If
						columns.Append(BaseColumn.ToDataBaseName(col))
					End If
				Next
				columns.Append(" ")

				Dim fromStr As String
				Dim joinExpr As String
				Dim whereExpr As String
				Dim orderExpr As String
				Dim selectExpr As String

				fromStr = fromEntry + " " + aliasName + " "
				joinExpr = CType(IIf(IsNothing(joinStr) OrElse joinStr.Length <= 0, "", joinStr), String)
				whereExpr = CType(IIf(IsNothing(whereStr) OrElse whereStr.Length <= 0, "", " WHERE " & whereStr), String)
				orderExpr = CType(IIf(IsNothing(sortStr) OrElse sortStr.Length <= 0, "", " ORDER BY " & sortStr), String)

				sqlBuffer.Append("SELECT ")
				sqlBuffer.Append(columns)
				sqlBuffer.Append("FROM ")
				sqlBuffer.Append(fromStr)
				sqlBuffer.Append(joinExpr)
				sqlBuffer.Append(whereExpr)
				sqlBuffer.Append(orderExpr)

				command.CommandText = ConvertSqlQuery(sqlBuffer.ToString())

				Dim adapter As IDataAdapter = SqlProvider.GetDataAdapter(command, adoConnection)
				Dim ds As DataSet = New DataSet
				' The start row is batchSize * (pageNumber - 1) and the maximum is batchSize. The
				' table inside ds is looked up by aliasName below.
				Dim count As Integer = SqlProvider.FillDataAdapter(adapter, ds, (batchSize * (pageNumber - 1)), batchSize, aliasName)

				result = ""

				If count > 0 Then
					selectExpr = CType(IIf(IsNothing(selectStr) OrElse selectStr.Length <= 0, "", selectStr + " "), String)
					' The DataTable's columns carry no SQL alias, so "[Products_].Price" must
					' become "Price". Both the original and the upper-cased alias spellings are
					' removed.
					selectExpr = selectExpr.Replace(aliasName & ".", "")
					selectExpr = selectExpr.Replace(aliasName.ToUpper(CultureInfo.InvariantCulture) & ".", "")
					' Get Datatable from the dataset
					Dim datatable As DataTable = ds.Tables(aliasName)

					Dim returnValue As Object
					' A Nothing filter makes Compute aggregate every row in the filled batch.
					returnValue = datatable.Compute(selectExpr, Nothing)

					If Not IsNothing(returnValue) Then
						result = Convert.ToString(returnValue)
					End If
				End If

			Catch ex As Exception
				MiscUtils.LogGalvaVikEvent(String.Format("Error in {0}.GetStats()" & vbCrLf & "Query: {1}", Me.GetType.ToString, sqlBuffer.ToString) & vbCrLf & ex.ToString, EventLogEntryType.Warning)
				Dim sqlex As Exception = SqlProvider.ConvertDBException(ex, "Unable to get record stats. ")
				Throw sqlex
			End Try

			Return result

		End Function


		Private Function GetPrimaryKeyString(ByVal key As KeyValue) As String
			Dim col As BaseColumn
			Dim i As Integer
			Dim paramName As String
			Dim result As String

			For i = 0 To key.Count() - 1

				col = Me.tableProperties.ColumnList.GetByInternalName(key.ColumnName(i))
				paramName = "@pk_" + GetSqlParameterName(col)

				If Not IsNothing(result) AndAlso result.Length > 0 Then
					result = result + " AND "
				End If
				result = result + BaseColumn.PrepareSQL(key.ColumnName(i))
				result = result + " = " + paramName
			Next

			Return result
		End Function


		''' <summary>
		''' Returns one page of formatted values from the first column of selectStr, for example
		''' "DISTINCT [Cust_].City". totalItems receives the count through ByRef. Unlike GetList,
		''' pageIndex is used as given, 0-based, and nothing is cached.
		''' </summary>
		Public Overrides Function DrillDown( _
								ByVal selectCol As BaseColumn, _
								ByVal selectStr As String, _
								ByVal joinStr As String, _
								ByVal whereStr As String, _
								ByVal sortStr As String, _
								ByVal pageIndex As Integer, _
								ByVal pageSize As Integer, _
								Optional ByRef totalItems As Integer = 0) As ArrayList

			If pageIndex < 0 Then
				Throw New ArgumentOutOfRangeException("pageIndex", pageIndex, Nothing)
			End If
			If pageSize < 0 Then
				Throw New ArgumentOutOfRangeException("pageSize", pageSize, Nothing)
			End If
			If pageSize > TableAccess.MAX_BATCH_SIZE Then
				Throw New ArgumentOutOfRangeException("pageSize", pageSize, Nothing)
			End If

			Dim sqlBuffer As New StringBuilder
			Dim reader As IDataReader = Nothing

			Try
				Dim i As Integer
				Dim adoConnection As IDbConnection = _
						GetExistingTransaction.GetADOConnectionByName(connectionName)
				Dim adoTransaction As IDbTransaction = _
						GetExistingTransaction.GetADOTransaction(adoConnection, False)

				Dim command As IDbCommand = _
						SqlProvider.GetCommand(Nothing, adoConnection)
				command.Transaction = adoTransaction

				Dim fromEntry As String = "[" & Me.tableProperties.Name & "]"
				Dim aliasName As String = "[" & Me.tableProperties.Name.Replace(" "c, "_"c) & "_]"

				' An empty select defaults to "*", so the values come from the table's first
				' column.
				Dim selectExpr As String = _
						CType(IIf(IsNothing(selectStr) OrElse selectStr.Length <= 0, "*", selectStr), String) _
						& " "

				Dim fromStr As String = fromEntry & " " & aliasName & " "
				Dim joinExpr As String = CType(IIf(IsNothing(joinStr) OrElse joinStr.Length <= 0, "", joinStr), String)
				Dim whereExpr As String = CType(IIf(IsNothing(whereStr) OrElse whereStr.Length <= 0, "", " WHERE " & whereStr), String)
				Dim orderExpr As String = CType(IIf(IsNothing(sortStr) OrElse sortStr.Length <= 0, "", " ORDER BY " & sortStr), String)

				' select the total number of rows for the query

				Dim bIsDistinctQuery As Boolean = False

				Try
					' A leading DISTINCT is removed and passed as a flag, so the count and page
					' builders can apply their DISTINCT workarounds.
					If StringUtils.InvariantUCase(selectExpr).StartsWith("DISTINCT ") Then
						selectExpr = selectExpr.Substring("DISTINCT ".Length)
						bIsDistinctQuery = True
					End If
				Catch ex As Exception
					' Ignore all errors here and just turn off the DISTINCT
					'   optimization.
				End Try

				Try

					sqlBuffer.Length = 0
					sqlBuffer.Append( _
							SqlDynamicTableAccess.ConstructUnpagedSqlCountQuery( _
								bIsDistinctQuery, selectExpr, _
								"FROM " & fromStr, joinExpr, whereExpr))

					command.CommandText = ConvertSqlQuery(sqlBuffer.ToString())


					reader = command.ExecuteReader( _
									CommandBehavior.KeyInfo Or _
									CommandBehavior.SingleResult)

					If reader.Read() Then
						Dim totalItemsAsObject As Object = reader.GetValue(0)
						If IsDBNull(totalItemsAsObject) Then
							totalItemsAsObject = Nothing
						End If
						If Not IsNothing(totalItemsAsObject) Then
							totalItems = CType(totalItemsAsObject, Integer)
						Else
							Throw New Exception("The totalItems count was Nothing.")
						End If

					End If
				Catch ex As Exception
					Throw SqlProvider.ConvertDBException(ex, "Can't get the totalItems count.")
				Finally
					If Not IsNothing(reader) Then reader.Close()
				End Try

				Dim totalItemsInPreviousPages As Integer = _
							Math.Max(0, pageIndex * pageSize)
				If pageIndex * pageSize > Integer.MaxValue Then
					totalItemsInPreviousPages = Integer.MaxValue
				End If

				' An out-of-range page returns an empty list, while totalItems keeps the full
				' count.
				If totalItemsInPreviousPages >= totalItems Then
					' This item is out of range
					Return New ArrayList(0)
				End If

				Dim numItemsInCurrentPage As Integer = _
							Math.Max(0, _
									Math.Min(pageSize, totalItems - totalItemsInPreviousPages))

				sqlBuffer.Length = 0

				sqlBuffer.Append( _
						SqlDynamicTableAccess.ConstructHalfPagedSinglePassSqlQuery( _
								bIsDistinctQuery, _
								selectExpr, "FROM " & fromStr, joinExpr, _
								whereExpr, orderExpr, _
								totalItemsInPreviousPages, numItemsInCurrentPage))

				command.CommandText = ConvertSqlQuery(sqlBuffer.ToString())

				reader = command.ExecuteReader( _
									CommandBehavior.CloseConnection Or _
									CommandBehavior.SequentialAccess Or _
									CommandBehavior.SingleResult)

				' Move reader to start at the first row in the page.
				For i = 0 To totalItemsInPreviousPages - 1
					' totalItems is lowered to the rows actually found before returning the empty
					' list.
					If Not reader.Read() Then
						' The data changed underneath us and the answers
						' do not look correct => bail out and don't cache.
						totalItems = i
						Return New ArrayList(0)
					End If
				Next

				Dim objectList As New ArrayList(numItemsInCurrentPage)
				Dim stringRep As String
				Dim colValue As Object
				' Only column 0 is read. In the nested DISTINCT form that column is __ReturnCol.
				While reader.Read()
					colValue = reader.GetValue(0)
					If IsDBNull(colValue) Then
						colValue = Nothing
					End If

					' Values are parsed and formatted through selectCol. If that throws, the raw
					' value is cast to String. A Nothing result is added as "" so every row keeps
					' its position.
					Try
						Dim cv As ColumnValue
						cv = selectCol.ParseDatabaseValue(colValue)
						If IsNothing(cv) Then
							stringRep = Nothing
						Else
							stringRep = selectCol.FormatValue(cv)
						End If

					Catch ex As Exception
						stringRep = CType(colValue, String)
					End Try

					If Not IsNothing(stringRep) Then
						objectList.Add(stringRep)
					Else
						objectList.Add("")
					End If

				End While

				' Fewer rows than counted lowers totalItems to previous rows plus the rows read.
				If objectList.Count <> numItemsInCurrentPage Then
					numItemsInCurrentPage = objectList.Count
					totalItems = totalItemsInPreviousPages + numItemsInCurrentPage
				End If

				Return objectList

			Catch ex As Exception
				MiscUtils.LogGalvaVikEvent(String.Format("Error in {0}.DrillDown()" & vbCrLf & "Query: {1}", Me.GetType.ToString(), sqlBuffer.ToString()) & vbCrLf & ex.ToString(), EventLogEntryType.Error)
				Dim sqlex As Exception = SqlProvider.ConvertDBException(ex, "Unable to get drilldown items. ")
				Throw sqlex

			Finally
				If Not reader Is Nothing Then
					reader.Close()
				End If

			End Try

		End Function

		''' <summary>
		''' Deletes every row matching whereStr and returns the database's affected-row count. An
		''' empty or Nothing whereStr gives a DELETE with no WHERE, which removes all rows.
		''' </summary>
		Public Overrides Function DeleteRecords( _
				ByVal whereStr As String) As Integer

			Dim reader As IDataReader
			Dim sqlBuffer As New StringBuilder
			Dim result As Integer

			Try

				Dim adoConnection As IDbConnection = GetExistingTransaction.GetADOConnectionByName(connectionName)
				Dim adoTransaction As IDbTransaction = GetExistingTransaction.GetADOTransaction(adoConnection, True)

				Dim command As IDbCommand = SqlProvider.GetCommand(Nothing, adoConnection)
				command.Transaction = adoTransaction

				Dim fromEntry As String = _
							String.Concat("[", Me.tableProperties.Name, "] ")

				' DELETE FROM has no alias, so alias references are rewritten to the real name.
				' The brackets stay, so "[Order_Details_].[Qty] > 0" becomes "[Order
				' Details].[Qty] > 0".
				Dim badPrefix As String = tableProperties.Name.Replace(" "c, "_"c) & "_"
				Dim whereExpr As String = CType(IIf(IsNothing(whereStr) OrElse whereStr.Length <= 0, "", " WHERE " & whereStr), String)

				whereExpr = whereExpr.Replace(badPrefix, Me.tableProperties.Name)

				sqlBuffer = New StringBuilder
				sqlBuffer.Append("DELETE FROM")
				sqlBuffer.Append(fromEntry)
				sqlBuffer.Append(whereExpr)
				command.CommandText = ConvertSqlQuery(sqlBuffer.ToString())

				reader = command.ExecuteReader( _
									CommandBehavior.SequentialAccess Or _
									CommandBehavior.SingleRow Or _
									CommandBehavior.SingleResult)

				' RecordsAffected reports the rows deleted by the statement, read without fetching
				' any rows.
				Dim count As Integer = reader.RecordsAffected
				result = count

			Catch ex As Exception
				MiscUtils.LogGalvaVikEvent(String.Format("Error in {0}.DeleteRecords()" & vbCrLf & "Query: {1}", Me.GetType.ToString(), sqlBuffer.ToString()) & vbCrLf & ex.ToString(), EventLogEntryType.Warning)
				Dim sqlex As Exception = SqlProvider.ConvertDBException(ex, "Unable to delete records. ")
				Throw sqlex

			Finally
				If Not IsNothing(reader) Then
					reader.Close()
				End If

			End Try

			Return result

		End Function

		''' <summary>
		''' Builds CSV text: one header line, then one line per row. Each row is concatenated in SQL
		''' into a single string column. Expandable non-composite foreign keys add LEFT OUTER JOINs
		''' so their display columns export next to the key. Returns {row count as Integer, CSV
		''' text}.
		''' </summary>
		Public Overrides Function Export( _
						ByVal titleStr As String, _
						ByVal selectStr As String, _
						ByVal joinStr As String, _
						ByVal whereStr As String) As ArrayList

			' there is a different selectStr being passed in
			' but I'm not using it at all.

			Dim adoCommand As IDbCommand = Nothing
			Dim adoReader As IDataReader = Nothing
			Dim objList As ArrayList = Nothing

			Dim i As Integer = 0

			Dim fromPart As StringBuilder = New StringBuilder
			Dim columnPart As StringBuilder = New StringBuilder
			Dim headerPart As StringBuilder = New StringBuilder
			Dim query As StringBuilder = New StringBuilder
			Dim sqlText As StringBuilder = New StringBuilder

			' These calls sit outside the Try, so their failures are not logged by this method's
			' Catch.
			Dim adoConnection As IDbConnection = GetExistingTransaction.GetADOConnectionByName(connectionName)
			Dim adoTransaction As IDbTransaction = GetExistingTransaction.GetADOTransaction(adoConnection, False)

			Dim settings As DataAccessSettings = DataAccessSettings.Current

			Try

				' The counter names the join aliases __t1, __t2 and so on, one per foreign key
				' that gets a join.
				Dim tableCount As Integer = 1
				Dim col As BaseColumn

				For Each col In Me.tableProperties.Columns
					If col.IsValuesExportable Then
						If columnPart.Length > 0 Then
							' The column expression and the header line grow in step. Each
							' exported field adds "+ ',' +" in SQL and "," to the header, so the
							' columns line up.
							columnPart.Append("+ ',' + ")
							headerPart.Append(",")
						End If
						columnPart.Append(ConstructColumnExportExpression(col, BaseColumn.ToDataBaseName(col)))
						columnPart.Append(" ")

						headerPart.Append("""")
						' Header names are quoted, and inner double quotes are doubled, the same
						' way string values are.
						headerPart.Append(col.Name.Replace("""", """"""))
						headerPart.Append("""")

						Dim fk As ForeignKey = _
								Me.tableProperties.GetExpandableNonCompositeForeignKey(col)
						If Not fk Is Nothing Then
							Dim displayCols() As BaseColumn = _
										fk.GetPrimaryKeyDisplayColumns()
							If Not displayCols Is Nothing AndAlso displayCols.Length > 0 Then
								If fromPart.Length > 0 Then
									fromPart.Append(" ")
								End If

								Dim tableName As String = _
										String.Format("__t{0}", tableCount)
								' LEFT OUTER keeps rows whose key is NULL or has no parent row.
								' Their display fields come out as empty quoted strings through
								' IsNULL.
								fromPart.AppendFormat( _
										"LEFT OUTER JOIN [{1}] {0} on ({2} = {0}.{3})", _
										tableName, fk.PrimaryKeyTableDefinition.Name, _
										BaseColumn.ToDataBaseName(col), _
										BaseColumn.PrepareSQL(fk.GetParentColumn( _
												col).InternalName))

								Dim dispCol As BaseColumn
								For Each dispCol In displayCols
									If dispCol.IsValuesExportable Then
										If columnPart.Length > 0 Then
											columnPart.Append("+ ',' + ")
											headerPart.Append(",")
										End If
										columnPart.Append( _
											ConstructColumnExportExpression(dispCol, _
												String.Format("{0}.{1}", tableName, _
														BaseColumn.PrepareSQL( _
															dispCol.InternalName))))
										columnPart.Append(" ")

										headerPart.Append("""")
										headerPart.Append(dispCol.Name.Replace("""", """"""))
										headerPart.Append("""")
									End If
								Next

								' The counter advances only when a join was added, so alias
								' numbers are consecutive.
								tableCount = tableCount + 1
							End If
						End If

					End If
				Next

				If headerPart.ToString().ToUpper(CultureInfo.InvariantCulture).IndexOf("ID") = 0 Then
					headerPart.Insert(1, "X")
				End If

				Dim whereClause As StringBuilder = New StringBuilder(100)
				If Not whereStr Is Nothing AndAlso Trim(whereStr) <> "" Then
					whereClause.Append("WHERE")
					whereClause.Append(" ")
					whereClause.Append(whereStr)
				End If

				' Caller join text comes after the generated foreign-key joins and can use their
				' __t aliases as well as the main alias.
				If Not joinStr Is Nothing AndAlso joinStr.Trim() <> "" Then
					If fromPart.Length > 0 Then
						fromPart.Append(" ")
					End If
					fromPart.Append(joinStr)
				End If

				Dim fromClause As StringBuilder = New StringBuilder(100)

				fromClause.Append("[")
				fromClause.Append(Me.tableProperties.Name)
				fromClause.Append("]")
				fromClause.Append(" ")
				fromClause.Append("[")
				' The main table gets the same "Name_" alias with spaces replaced as in GetList,
				' so caller join and where text works the same way in both.
				fromClause.Append(Me.tableProperties.Name.Replace(" "c, "_"c) + "_")
				fromClause.Append("]")
				fromClause.Append(" ")
				fromClause.Append(fromPart)

				sqlText.Append("select ")
				sqlText.Append(columnPart)
				sqlText.Append(" ")
				sqlText.Append("from ")
				sqlText.Append(fromClause.ToString())
				sqlText.Append(" ")
				sqlText.Append(whereClause.ToString())

				adoCommand = SqlProvider.GetCommand(Nothing, adoConnection)
				adoCommand.Transaction = adoTransaction
				adoCommand.CommandText = sqlText.ToString()

				adoReader = adoCommand.ExecuteReader( _
									CommandBehavior.SequentialAccess Or _
									CommandBehavior.SingleResult)


				objList = New ArrayList(2)

				Dim exportBuffer As StringBuilder = New StringBuilder(200)
				exportBuffer.Append(headerPart.ToString())
				exportBuffer.Append(vbCrLf)

				Dim numRows As Integer = 0

				While (adoReader.Read())
					' Each row's single concatenated column is appended as text, followed by CRLF.
					exportBuffer.Append(adoReader(0))
					exportBuffer.Append(vbCrLf)
					numRows = numRows + 1
				End While
				' Element 0 is the row count as an Integer, not a string. Element 1 is the whole
				' CSV text.
				objList.Add(numRows)
				objList.Add(exportBuffer.ToString())

				Return objList

			Catch ex As Exception
				Dim whereText As String
				If IsNothing(whereStr) Then
					whereText = "Nothing"
				Else
					' The where text is shown quoted in the log, with inner quotes doubled, and
					' Nothing is shown literally. The error is wrapped in a plain Exception
					' carrying this message instead of going through ConvertDBException.
					whereText = """" & whereStr.Replace("""", """""") & """"
				End If
				Dim message As String = String.Format("Error in {0}.Export({1})" & vbCrLf & "Query: {2}", _
												Me.GetType.ToString(), _
												whereText, _
												sqlText.ToString())
				MiscUtils.LogGalvaVikEvent(message & vbCrLf & ex.ToString(), EventLogEntryType.Warning)
				Throw New Exception(message, ex)

			Finally
				If Not adoReader Is Nothing Then
					adoReader.Close()
				End If

			End Try

		End Function

		''' <summary>
		''' Adapts generated SQL to the connection's server type from ApplicationSettings. SQL
		''' Server and Oracle text is returned unchanged. For OLEDB, for example, "WHERE Upper(Name)
		''' = N'x'" becomes "WHERE UCASE(Name) = 'x'".
		''' </summary>
		Private Function ConvertSqlQuery(ByVal query As String) As String
			Dim result As String
			Dim serverType As DatabaseConnection.ServerType = ApplicationSettings.Current.GetConnectionType(Me.connectionName)
			Select Case serverType
				Case DatabaseConnection.ServerType.MS_SQL_SERVER
					result = query

				Case DatabaseConnection.ServerType.ORACLE
					result = query

				Case DatabaseConnection.ServerType.OLEDB
					result = query

					' Use UCASE for OLEDB 
					result = result.Replace("Upper(", "UCASE(")
					result = result.Replace("UPPER(", "UCASE(")
					' Only an N prefix after a space or "(" is removed. The replacements are
					' case-sensitive, so "upper(" is left as is.
					result = result.Replace(" N'", " '")
					result = result.Replace("(N'", "('")

			End Select

			Return result

		End Function

		Protected Overrides Function IsChecksumEnabled() As Boolean
			Return (False)
		End Function

	End Class

End Namespace
