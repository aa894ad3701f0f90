' Adapts a generic table-access layer to one physical database table by turning filter, sort and
' column-selection objects into SQL text and handing it to a SqlTableAccess provider object held
' in a private field. The public overrides check their arguments and build WHERE, ORDER BY, SELECT
' and JOIN fragments against one TableJoinList. They then pass those strings to a protected worker
' of the same family. Each worker gets a transaction from GetOrCreateTransaction, calls the
' provider, logs any failure as a warning and rethrows, and releases that transaction in its
' Finally block. Records are built from per-row provider objects by CreateRecord, whose record
' class depends on the exact runtime type of this access object. Deleting and creating records
' need a SqlTransaction that already surrounds the call.
Imports System.Reflection
Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Data.SqlProvider
Imports GalvaVik.Base.Utils
Imports GalvaVik.Base.Resources

Namespace GalvaVik.Base.Data
	''' <summary>
	''' Marked serializable, so the provider held in _SqlTableAccess is part of the serialized state
	''' along with the inherited fields.
	''' </summary>
	<Serializable()> _
	Public Class BasePhysicalTableAccess
		Inherits TableAccess

#Region "Constructor"
		''' <summary>
		''' Leaves TableDefinition and SqlTableAccess unset; a subclass using this constructor must
		''' assign both before any data method runs, because those methods dereference them without
		''' checking.
		''' </summary>
		Protected Sub New()
			MyBase.New()
		End Sub

		''' <summary>
		''' The provider passed here serves two roles: list, count, drill-down, statistics, export
		''' and delete calls run directly on it, while CreateSqlTableAccess only asks it for a fresh
		''' instance.
		''' </summary>
		Public Sub New(ByVal definition As TableDefinition, ByVal sqlAccess As SqlProvider.SqlTableAccess)
			MyBase.New()
			Me.TableDefinition = definition
			_SqlTableAccess = sqlAccess
		End Sub
#End Region

		' ************************************************************************
		' * property that exposes the SqlTableAccess object
		' ************************************************************************

#Region "SqlTableAccess (BasePhysicalTableAccess)"
		''' <summary>
		''' The setter may replace the provider after construction; every later query and record
		''' creation then goes through the new object.
		''' </summary>
		Public Property SqlTableAccess() As SqlProvider.SqlTableAccess
			Get
				Return _SqlTableAccess
			End Get

			Set(ByVal Value As SqlProvider.SqlTableAccess)
				_SqlTableAccess = Value
			End Set
		End Property

		Private _SqlTableAccess As SqlProvider.SqlTableAccess
#End Region

		' ************************************************************************
		' * method that creates instances of IRecord classes
		' ************************************************************************

#Region "CreateRecord (BasePhysicalTableAccess)"
		''' <summary>
		''' Creating a record is two steps: a new provider row is made for tempId (which needs an
		''' existing transaction), then that row object is wrapped in an IRecord by the overload
		''' below.
		''' </summary>
		Public Overrides Function CreateRecord(ByVal tempId As String) As IRecord
			Return CreateRecord(CreateSqlTableAccess(tempId))
		End Function

		''' <summary>
		''' Compares exact types, not TypeOf, so a subclass of PhysicalTableAccess or
		''' PhysicalKeylessTableAccess skips both direct branches and goes through reflection.
		''' </summary>
		Protected Overridable Function CreateRecord(ByVal sqlTableAccessObject As SqlProvider.SqlTableAccess) As IRecord
			If Me.GetType().Equals(GetType(PhysicalTableAccess)) Then
				Return New PhysicalRecord(sqlTableAccessObject, CType(Me, PhysicalTableAccess))
			ElseIf Me.GetType().Equals(GetType(PhysicalKeylessTableAccess)) Then
				Return New PhysicalKeylessRecord(sqlTableAccessObject, CType(Me, PhysicalKeylessTableAccess))
			Else
				' RecordClassName is resolved case-insensitively and throws if no type is found;
				' the constructor searched for is a non-public instance one taking a single
				' SqlTableAccess, and if none exists GetConstructor returns Nothing so the Invoke
				' below throws.
				Dim ctor As ConstructorInfo = _
					System.Type.GetType(RecordClassName, True, True).GetConstructor(BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, New System.Type() {GetType(SqlProvider.SqlTableAccess)}, Nothing)

				Return CType(ctor.Invoke(New Object() {sqlTableAccessObject}), IRecord)
			End If
		End Function
#End Region

		' ************************************************************************
		' * method that deletes  data from the database.
		' ************************************************************************

#Region "DeleteRecords"
		''' <summary>
		''' Deletion refuses to run outside a surrounding SqlTransaction, so the delete joins work
		''' the caller controls instead of opening its own.
		''' </summary>
		Public Overrides Sub DeleteRecords(ByVal filter As BaseFilter)
			If IsNothing(SqlTransaction.GetExistingTransaction()) Then
				Throw (New InvalidOperationException("DeleteRecords() called with no surrounding SqlTransaction boundary."))
			End If

			' The Finally pairs the entry trace with an exit trace even when the permission check
			' or the provider throws.
			Try
				If TraceUtils.IsTraceEnabled Then
					TraceUtils.Trace_DataAccess(True, "BasePhysicalTableAccess.DeleteRecords")
				End If

				' The table definition's deletion flag is checked before any SQL is built, so a
				' forbidden delete never reaches the provider.
				If Not TableDefinition.IsAllowsRecordDeletion Then
					Throw (New InvalidOperationException(RU.GetErrMsg_TableDoesNotAllowNewRecords(TableDefinition)))
				End If

				Dim whereSql As String = ""
				' A Nothing filter sends an empty WHERE string to the provider; only the
				' expression is used, since this ToSql call takes no join list.
				If Not IsNothing(filter) Then
					whereSql = filter.ToSql().Expression
				End If

				SqlTableAccess.DeleteRecords(whereSql)

			Finally
				If TraceUtils.IsTraceEnabled Then
					TraceUtils.Trace_DataAccess(False, "BasePhysicalTableAccess.DeleteRecords")
				End If

			End Try
		End Sub
#End Region

		' ************************************************************************
		' * method that creates instances of the SqlTableAccess class
		' ************************************************************************

#Region "CreateSqlTableAccess"
		''' <summary>
		''' Requires an existing transaction like DeleteRecords; works on a provider from
		''' NewInstance rather than the shared field, and returns whatever that instance's
		''' CreateRecord gives for tempId.
		''' </summary>
		Protected Function CreateSqlTableAccess(ByVal tempId As String) As SqlProvider.SqlTableAccess
			If IsNothing(SqlTransaction.GetExistingTransaction()) Then
				Throw (New InvalidOperationException("CreateSqlTableAccess() called with no surrounding SqlTransaction boundary."))
			End If

			Dim tmpSql As SqlProvider.SqlTableAccess = SqlTableAccess.NewInstance()

			Dim returnValue As SqlProvider.SqlTableAccess = tmpSql.CreateRecord(tempId)

			Return returnValue
		End Function
#End Region

		' ************************************************************************
		' * method that gets a list of data from the database.
		' ************************************************************************

#Region "GetRecordList"
		''' <summary>
		''' pageIndex is zero-based; GetList adds one before calling the provider, so pageIndex 2
		''' with pageSize 25 asks the provider for page 3 of 25 rows. A pageSize of 0 passes these
		''' checks and is then widened by GetList's batch-size rule.
		''' </summary>
		Public Overrides Function GetRecordList(ByVal filter As BaseFilter, ByVal orderBy As SqlBuilderSortOrder, ByVal pageIndex As Integer, ByVal pageSize As Integer, Optional ByRef totalRows As Integer = 0) As ArrayList
			Try
				If TraceUtils.IsTraceEnabled Then
					TraceUtils.Trace_DataAccess(True, "BasePhysicalTableAccess.GetList")
				End If

				If pageIndex < 0 Then
					Throw New ArgumentOutOfRangeException("pageIndex", pageIndex, RU.GetErrMsg(RU.ErrRes.MustBeNonNegative))
				End If
				If pageSize < 0 Then
					Throw New ArgumentOutOfRangeException("pageSize", pageSize, RU.GetErrMsg(RU.ErrRes.MustBeNonNegative))
				End If
				If pageSize > MAX_BATCH_SIZE Then
					Throw New ArgumentOutOfRangeException("pageSize", pageSize, "pageSize > TableAccess.MAX_BATCH_SIZE")
				End If
				Dim wheresql As String = ""
				Dim orderbysql As String = ""
				Dim joinSql As String = ""
				' One join list is shared so the filter and the sort can each register the tables
				' they reference; ToJoinSql must run after both ToSql calls or joins needed only
				' by the sort would be lost.
				Dim joinList As New TableJoinList()
				If Not filter Is Nothing Then
					wheresql = filter.ToSql(joinList).Expression
				End If
				' With no sort given, the table's default sort is cloned so converting it to SQL
				' works on a separate instance rather than the definition's own object.
				If IsNothing(orderBy) Then
					orderBy = CType(Me.TableDefinition.DefaultSort.Clone(), SqlBuilderSortOrder)
				End If
				If Not orderBy Is Nothing Then
					orderbysql = orderBy.ToSql(joinList)
				End If
				joinSql = BaseSqlBuilder.ToJoinSql(joinList)
				' All three fragments are trimmed before reaching GetList; totalRows is passed
				' ByRef and filled there.
				Return GetList(joinSql.Trim(), wheresql.Trim(), orderbysql.Trim(), pageIndex, pageSize, totalRows)
			Finally
				If TraceUtils.IsTraceEnabled Then
					TraceUtils.Trace_DataAccess(False, "BasePhysicalTableAccess.GetList")
				End If
			End Try
		End Function

#End Region

		' ************************************************************************
		' * method that gets total number of records.
		' ************************************************************************

#Region "GetRecordCount"
		''' <summary>
		''' Builds the same join, WHERE and ORDER BY text as GetRecordList, including the
		''' default-sort fallback, and returns only the count GetCount extracts.
		''' </summary>
		Public Overrides Function GetRecordCount(ByVal filter As BaseFilter, ByVal orderBy As SqlBuilderSortOrder) As Long
			Try
				If TraceUtils.IsTraceEnabled Then
					TraceUtils.Trace_DataAccess(True, "BasePhysicalTableAccess.GetCount")
				End If

				Dim wheresql As String = ""
				Dim orderbysql As String = ""
				Dim joinSql As String = ""

				Dim joinList As New TableJoinList()

				If Not filter Is Nothing Then
					wheresql = filter.ToSql(joinList).Expression
				End If

				If IsNothing(orderBy) Then
					orderBy = CType(Me.TableDefinition.DefaultSort.Clone(), SqlBuilderSortOrder)
				End If

				If Not orderBy Is Nothing Then
					orderbysql = orderBy.ToSql(joinList)
				End If

				joinSql = BaseSqlBuilder.ToJoinSql(joinList)

				Return GetCount(joinSql.Trim(), wheresql.Trim(), orderbysql.Trim())

			Finally
				If TraceUtils.IsTraceEnabled Then
					TraceUtils.Trace_DataAccess(False, "BasePhysicalTableAccess.GetCount")

				End If
			End Try
		End Function
#End Region

		' ************************************************************************
		' * method that returns gets column values of data from the database.
		' ************************************************************************

		#Region "GetColumnValues"
		''' <summary>
		''' Returns one column's values, so the selection must hold exactly one item; that item's
		''' column is used both as the drill-down column and for the foreign-key lookup.
		''' </summary>
		Public Overrides Function GetColumnValues(ByVal selectCol As SqlBuilderColumnSelection,  _
									ByVal filter As BaseFilter, _
									ByVal orderBy As SqlBuilderSortOrder, _
									ByVal pageIndex As Integer, _
									ByVal pageSize As Integer, _
									Optional ByRef totalItems As Integer = 0) As String()
			Try
				If TraceUtils.IsTraceEnabled Then
					TraceUtils.Trace_DataAccess(True, "BasePhysicalTableAccess.DrillDown")
				End If
				If IsNothing(selectCol) Then
					Throw New ArgumentNullException("selectCol")
				End If
				If selectCol.Items.Length <> 1 Then
					Throw New ArgumentException("selectCol.Items.Length <> 1", "selectCol")
				End If

				Dim sortCol As BaseColumn = selectCol.Items(0).Column

				Dim fk As ForeignKey = Nothing
				' A foreign key is looked up only when the selection or the sort asks for
				' foreign-key expansion; otherwise fk stays Nothing and the later expansion checks
				' are skipped.
				If selectCol.ExpandForeignKeyColums OrElse (Not IsNothing(orderBy) AndAlso orderBy.ExpandForeignKeyColums) Then
					fk = sortCol.TableDefinition.GetExpandableNonCompositeForeignKey(sortCol)
				End If

				' Expanded values are drawn from the key's display column, so a key with more than
				' one display column is rejected when the selection itself expands.
				If Not IsNothing(fk) AndAlso selectCol.ExpandForeignKeyColums AndAlso fk.PrimaryKeyDisplayColumns.Length <> 1 Then
					Throw New ArgumentException( _
						"Can't return expanded values for a column with multiple 'display as' columns.", "selectCol")
				End If

				' For a DISTINCT selection the sort must be a single item on the selected column.
				' It is then dropped, sending no ORDER BY, unless a foreign key exists and the
				' selection and sort disagree on expansion. Example: selection expands, sort does
				' not, fk found → the sort is kept.
				If Not IsNothing(orderBy) AndAlso selectCol.IsDistinct Then
					If orderBy.Items.Length <> 1 Then
						Throw New ArgumentException("orderBy.Items.Length <> 1", "orderBy")
					End If
					If Not BaseColumn.Equals(orderBy.Items(0).Column, sortCol) Then
						Throw New ArgumentException( _
							"Must sort by the same column that is being SELECTed.", "orderBy")
					End If
					If IsNothing(fk) OrElse selectCol.ExpandForeignKeyColums = orderBy.ExpandForeignKeyColums Then
						orderBy = Nothing
					End If
				End If

				' Unlike GetRecordList, no default sort is substituted here; a Nothing orderBy
				' simply yields empty ORDER BY text.
				If pageIndex < 0 Then
					Throw New ArgumentOutOfRangeException("pageIndex", pageIndex, RU.GetErrMsg(RU.ErrRes.MustBeNonNegative))
				End If
				If pageSize < 0 Then
					Throw New ArgumentOutOfRangeException("pageSize", pageSize, RU.GetErrMsg(RU.ErrRes.MustBeNonNegative))
				End If
				If pageSize > MAX_BATCH_SIZE Then
					Throw New ArgumentOutOfRangeException("pageSize", pageSize, "pageSize > TableAccess.MAX_BATCH_SIZE")
				End If

				Dim selectSql As String = ""
				Dim wheresql As String = ""
				Dim orderbysql As String = ""
				Dim joinSql As String = ""
				Dim joinList As New TableJoinList()

				If Not filter Is Nothing Then
					wheresql = filter.ToSql(joinList).Expression
				End If

				If Not orderBy Is Nothing Then
					orderbysql = orderBy.ToSql(joinList)
				End If

				' The selection is converted last but still before ToJoinSql, so tables it
				' references are included in the join text too.
				selectSql = selectCol.ToSql(joinList)

				joinSql = BaseSqlBuilder.ToJoinSql(joinList)

				' pageIndex reaches the provider unchanged here, whereas GetList and GetStats add
				' one before calling it.
				Return DrillDown(sortCol, selectSql, joinSql, wheresql, orderbysql, pageIndex, pageSize, totalItems)
			Finally
				If TraceUtils.IsTraceEnabled Then
					TraceUtils.Trace_DataAccess(False, "BasePhysicalTableAccess.DrillDown")
				End If
			End Try
		End Function
		#End Region

		' ************************************************************************
		' * method that gets statistics of the database.
		' ************************************************************************
		Public Overrides Function GetStatistics(ByVal selectCol As SqlBuilderColumnSelection, ByVal filter As BaseFilter, ByVal orderBy As SqlBuilderSortOrder, ByVal pageNumber As Integer, ByVal batchSize As Integer) As String
			' Statistics accept a missing selection (empty SELECT text) and fall back to the
			' default sort like GetRecordList; pageNumber is passed on zero-based and GetStats
			' adds one.
			Try
				If TraceUtils.IsTraceEnabled Then
					TraceUtils.Trace_DataAccess(True, "BasePhysicalTableAccess.GetStats")
				End If

				Dim selectSql As String = ""
				Dim wheresql As String = ""
				Dim orderbysql As String = ""
				Dim joinSql As String = ""

				Dim joinList As New TableJoinList()

				If Not filter Is Nothing Then
					wheresql = filter.ToSql(joinList).Expression
				End If

				If IsNothing(orderBy) Then
					orderBy = CType(Me.TableDefinition.DefaultSort.Clone(), SqlBuilderSortOrder)
				End If

				If Not orderBy Is Nothing Then
					orderbysql = orderBy.ToSql(joinList)
				End If

				If Not selectCol Is Nothing Then
					selectSql = selectCol.ToSql(joinList)
				End If

				joinSql = BaseSqlBuilder.ToJoinSql(joinList)

				Return GetStats(selectSql, joinSql, wheresql, orderbysql, pageNumber, batchSize)

			Finally
				If TraceUtils.IsTraceEnabled Then
					TraceUtils.Trace_DataAccess(False, "BasePhysicalTableAccess.GetStats")
				End If
			End Try
		End Function

		' ************************************************************************
		' * method that gets export  of the database.
		' ************************************************************************
		Public Overrides Function ExportRecordData(ByVal filter As BaseFilter) As String
			' Export takes only a filter, with no sort or paging.
			Try
				If TraceUtils.IsTraceEnabled Then
					TraceUtils.Trace_DataAccess(True, "BasePhysicalTableAccess.Export")
				End If


				Dim wheresql As String = ""
				Dim joinSql As String

				Dim joinList As New TableJoinList()

				If Not filter Is Nothing Then
					wheresql = filter.ToSql(joinList).Expression
				End If

				' The join text comes from the filter's own ToJoinSql using the list its ToSql
				' call filled, not from BaseSqlBuilder as in the other methods.
				joinSql = filter.ToJoinSql(joinList)

				Return Export(joinSql, wheresql)

			Finally
				If TraceUtils.IsTraceEnabled Then
					TraceUtils.Trace_DataAccess(False, "BasePhysicalTableAccess.Export")
				End If
			End Try
		End Function

		' ************************************************************************
		' * method that gets the list of records from the database.
		' ************************************************************************

#Region "GetList"
		''' <summary>
		''' The provider returns row objects followed by one trailing Integer holding the total row
		''' count. That entry is removed and written to totalRows, so a result of three rows plus 57
		''' yields totalRows 57 and three records. An empty result leaves totalRows untouched.
		''' </summary>
		Protected Function GetList(ByVal join As String, ByVal search As String, ByVal sort As String, ByVal pageNumber As Integer, ByVal batchSize As Integer, Optional ByRef totalRows As Integer = Nothing) As ArrayList
			Dim trans As SqlTransaction = Nothing ' Transaction that we created for this op...
			Dim a_Trans As SqlTransaction = Nothing ' Transaction we are going to cache records into...

			Try
				' The MIN_PAGE_NUMBER check applies to the zero-based number before the +1 below.
				If pageNumber < MIN_PAGE_NUMBER Then
					Throw New ArgumentOutOfRangeException("pageNumber", pageNumber, RU.GetErrMsg(RU.ErrRes.MustBeNonNegative))
				End If

				' Any batchSize below MIN_BATCH_SIZE is widened to MAX_BATCH_SIZE rather than
				' rejected.
				If batchSize < MIN_BATCH_SIZE Then
					batchSize = MAX_BATCH_SIZE
				End If

				' Only search and sort are normalised to empty strings; join is passed through as
				' given.
				If IsNothing(search) Then
					search = ""
				End If

				If IsNothing(sort) Then
					sort = ""
				End If

				Dim resultList As ArrayList = New ArrayList()

				' The transaction may be newly created or an existing one; either way it is
				' released in the Finally unless the early release below has already run.
				trans = SqlTransaction.GetOrCreateTransaction("BasePhysicalTableAccess.GetList")

				Dim objList As ArrayList = SqlTableAccess.GetList(join, search, sort, pageNumber + 1, batchSize)

				If objList.Count > 0 Then
					totalRows = CType(objList(objList.Count - 1), Integer)
					objList.RemoveAt(objList.Count - 1)
				End If

				' Release the "GetList" txn so we can grow the cache...
				If Not IsNothing(trans) Then
					' Clearing the variable after the early release stops the outer Finally from
					' releasing the same transaction a second time.
					trans.Release()
					trans = Nothing
				End If

				' Caching applies only to tables that lack a primary key but have a default key;
				' the transaction used is whichever one still exists after the early release, and
				' if none does the records are built without caching.
				Dim cacheThem As Boolean = Not TableDefinition.IsHasPrimaryKey AndAlso TableDefinition.IsHasDefaultKey
				Try
					' Cache them incrementally if we didn't end up with a primary key
					If cacheThem Then
						a_Trans = SqlTransaction.GetExistingTransaction()
					End If

					For Each o As SqlProvider.SqlTableAccess In objList
						' Each row object becomes a record through the type-dispatching
						' CreateRecord overload, so the list holds records of the class that
						' overload picks.
						Dim rec As IRecord = CreateRecord(o)
						If cacheThem AndAlso Not IsNothing(a_Trans) Then
							a_Trans.CacheRecord(rec, False, False)
						End If

						resultList.Add(rec)
					Next
				Finally
				End Try

				Return resultList
			Catch ex As Exception
				' Logs the calling type and each SQL argument quoted with embedded double quotes
				' doubled, as a warning, then rethrows so callers still see the failure.
				Dim errorM As String = String.Format("Error in {0}.GetList({1}, {2}, {3}, {4})", _
									Me.GetType.ToString, _
									IIf(IsNothing(search), "Nothing", """" + join.Replace("""", """""") + """"), _
									IIf(IsNothing(search), "Nothing", """" + search.Replace("""", """""") + """"), _
									IIf(IsNothing(sort), "Nothing", """" + sort.Replace("""", """""") + """"), _
									pageNumber, _
									batchSize)
				GalvaVik.Base.Utils.MiscUtils.LogGalvaVikEvent(errorM + ControlChars.CrLf + ex.ToString(), EventLogEntryType.Warning)
				Throw ex
			Finally
				If Not IsNothing(trans) Then
					trans.Release()
				End If
			End Try
		End Function
#End Region

	

		' ************************************************************************
		' * method that gets total number of records from the database.
		' ************************************************************************

#Region "GetCount"
		''' <summary>
		''' Asks the provider's GetList for page 1 with batch size 0 and reads only the trailing
		''' count entry, converted to Long. If the list comes back empty the function ends without a
		''' Return, so it yields 0.
		''' </summary>
		Protected Function GetCount(ByVal join As String, ByVal search As String, ByVal sort As String) As Long
			Dim trans As SqlTransaction = Nothing

			Try
				If IsNothing(search) Then
					search = ""
				End If

				If IsNothing(sort) Then
					sort = ""
				End If

				' The count query runs inside a transaction obtained for this call alone and
				' released in the Finally.
				trans = SqlTransaction.GetOrCreateTransaction("BasePhysicalTableAccess.GetCount")

				Dim objList As ArrayList = SqlTableAccess.GetList(join, search, sort, 1, 0)
				If objList.Count > 0 Then
					Return CType(objList(objList.Count - 1), Long)
				End If
			Catch ex As Exception
				Dim errorM As String = String.Format("Error in {0}.GetCount({1}, {2}, {3})", _
										Me.GetType.ToString, _
										IIf(IsNothing(search), "Nothing", """" + join.Replace("""", """""") + """"), _
										IIf(IsNothing(search), "Nothing", """" + search.Replace("""", """""") + """"), _
										IIf(IsNothing(sort), "Nothing", """" + sort.Replace("""", """""") + """"))
				GalvaVik.Base.Utils.MiscUtils.LogGalvaVikEvent(errorM + ControlChars.CrLf + ex.ToString(), EventLogEntryType.Warning)
				Throw ex
			Finally
				If Not IsNothing(trans) Then
					trans.Release()
				End If
			End Try
		End Function
#End Region

		' ************************************************************************
		' * method that drills down data from the database.
		' ************************************************************************

#Region "DrillDown"
		''' <summary>
		''' The provider fills totalItems through the ByRef argument and returns an ArrayList of
		''' values that is converted to a String array; ToArray with GetType(String) throws if any
		''' element is not a String.
		''' </summary>
		Protected Function DrillDown(ByVal selectColumn As BaseColumn, ByVal selectCol As String, ByVal join As String, ByVal search As String, ByVal sort As String, ByVal pageIndex As Integer, ByVal pageSize As Integer, Optional ByRef totalItems As Integer = Nothing) As String()
			Dim trans As SqlTransaction = Nothing

			Try
				trans = SqlTransaction.GetOrCreateTransaction("BasePhysicalTableAccess.DrillDown")

				Dim objList As ArrayList = SqlTableAccess.DrillDown(selectColumn, selectCol, join, search, sort, pageIndex, pageSize, totalItems)

				Return CType(objList.ToArray(GetType(String)), String())
			Catch ex As Exception
				Dim errorM As String = String.Format("Error in {0}.DrillDown({1}, {2}, {3}, {4}, {5})", _
									Me.GetType.ToString, _
									IIf(IsNothing(selectColumn), "Nothing", """" + selectColumn.Name.Replace("""", """""") + """"), _
									IIf(IsNothing(selectCol), "Nothing", """" + selectCol.Replace("""", """""") + """"), _
									IIf(IsNothing(search), "Nothing", """" + join.Replace("""", """""") + """"), _
									IIf(IsNothing(search), "Nothing", """" + search.Replace("""", """""") + """"), _
									IIf(IsNothing(sort), "Nothing", """" + sort.Replace("""", """""") + """"))
				GalvaVik.Base.Utils.MiscUtils.LogGalvaVikEvent(errorM + ControlChars.CrLf + ex.ToString(), EventLogEntryType.Warning)
				Throw ex
			Finally
				If Not IsNothing(trans) Then
					trans.Release()
				End If
			End Try
		End Function
#End Region

		' ************************************************************************
		' * method that gets statistics of the database.
		' ************************************************************************

#Region "GetStats"
		''' <summary>
		''' The provider builds the statistics text itself and it is returned unchanged; the page
		''' number gets the same +1 as in GetList.
		''' </summary>
		Protected Function GetStats(ByVal selectCol As String, ByVal join As String, ByVal search As String, ByVal sort As String, ByVal pageNumber As Integer, ByVal batchSize As Integer) As String
			Dim trans As SqlTransaction = Nothing

			Try
				trans = SqlTransaction.GetOrCreateTransaction("BasePhysicalTableAccess.GetStats")

				Dim objList As String = SqlTableAccess.GetStats(selectCol, join, search, sort, 1 + pageNumber, batchSize)

				Return objList
			Catch ex As Exception
				Dim errorM As String = String.Format("Error in {0}.GetStats({1}, {2}, {3}, {4}, {5}, {6})", _
									Me.GetType.ToString, _
									IIf(IsNothing(selectCol), "Nothing", """" + selectCol.Replace("""", """""") + """"), _
									IIf(IsNothing(search), "Nothing", """" + join.Replace("""", """""") + """"), _
									IIf(IsNothing(search), "Nothing", """" + search.Replace("""", """""") + """"), _
									IIf(IsNothing(sort), "Nothing", """" + sort.Replace("""", """""") + """"), _
									pageNumber, _
									batchSize)
				GalvaVik.Base.Utils.MiscUtils.LogGalvaVikEvent(errorM + ControlChars.CrLf + ex.ToString(), EventLogEntryType.Warning)
				Throw ex
			Finally
				If Not IsNothing(trans) Then
					trans.Release()
				End If
			End Try
		End Function
#End Region

		' ************************************************************************
		' * method that gets export of the database.
		' ************************************************************************

#Region "Export"
		''' <summary>
		''' The provider's Export is called with two empty leading arguments, and only element 1 of
		''' its result list is returned as the export text; other elements are ignored.
		''' </summary>
		Protected Function Export(ByVal join As String, ByVal search As String) As String
			Dim trans As SqlTransaction = Nothing

			Try
				trans = SqlTransaction.GetOrCreateTransaction("BasePhysicalTableAccess.Export")
				Dim objList As ArrayList
				Dim exportTxt As String = ""
				objList = SqlTableAccess.Export("", "", join, search)
				' CStr converts element 1 to the returned text; a result list with fewer than two
				' entries makes this index throw, which is then logged and rethrown.
				exportTxt = CStr(objList(1))

				Return exportTxt
			Catch ex As Exception
				Dim errorM As String = String.Format("Error in {0}.Export({1}, {2})", _
									Me.GetType.ToString, _
									IIf(IsNothing(search), "Nothing", """" + search.Replace("""", """""") + """"), _
									IIf(IsNothing(search), "Nothing", """" + join.Replace("""", """""") + """"))
				GalvaVik.Base.Utils.MiscUtils.LogGalvaVikEvent(errorM + ControlChars.CrLf + ex.ToString(), EventLogEntryType.Warning)
				Throw ex
			Finally
				If Not IsNothing(trans) Then
					trans.Release()
				End If
			End Try
		End Function
#End Region

	End Class

End Namespace
