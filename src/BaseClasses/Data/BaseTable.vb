Imports System.Reflection
Imports System.Web.UI

Imports BaseClasses.Utils
Imports BaseClasses.Data.SqlProvider
Imports BaseClasses.Resources
Imports BaseClasses.Resources.RU.ErrRes

Namespace BaseClasses.Data

''' <summary>
''' This is the base class for accessing a database table.
'''
''' It should contain all the table specific information, invaribant data related to a BaseTable instance
''' such as columns information, XY constraints, but should have client state, and it is shared by
''' all users.
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public MustInherit Class BaseTable
	Implements ITable 'base interface
	Private Const UniqueTableAlias As String = "ISD_UNIQUE_TABLE_ALIAS_{0}"

	''' <summary>
	''' The columns a record of this table holds values for, in the order of its values.
	''' </summary>
	Public ReadOnly Property SelectedColumns() As ColumnList
		Get
			Return Me.TableDefinition.ColumnList
		End Get
	End Property

	''' <summary>
	''' A connection to this table's database, for work outside a transaction.
	''' </summary>
	Public Function GetConnection() As IDbConnection
		Return SqlProvider.SqlProvider.GetConnectionByName(Me.DataAdapter.ConnectionName)
	End Function

	''' <summary>
	''' The sort order in the form the data adapter takes.
	''' </summary>
	Private Shared Function ToOrderBy(ByVal sortOrder As SqlBuilderSortOrder) As OrderBy
		If IsNothing(sortOrder) Then Return Nothing
		Dim result As New OrderBy(sortOrder.ExpandForeignKeyColums, sortOrder.IsCaseInSensitive)
		For Each item As SqlBuilderSortDirection In sortOrder.Items
			result.AddColumn(item.Column, item.AliasInfo, CType(item.OrderDirection, OrderByItem.OrderDir))
		Next
		Return result
	End Function

	' holds the table metadata, this data needs to be serialized.
	Private _TableDefinition As TableDefinition = Nothing

	' holds the adapter instance, this data is stateless data, does not need to be serialized.
	Private _DataAdapter As IRelationalDataAdapter = Nothing
	Private _RecordClassName As String = Nothing
	Private _ConnectionName As String = Nothing
	Private _ApplicationName As String = Nothing
	Private _InnerFilter As BaseFilter = Nothing
	''' <summary>
	''' The resolved type and constructor are not serialized and are resolved again lazily after
	''' deserialization.
	''' </summary>
	<NonSerialized()> Private _RecordClassType As Type = Nothing
	<NonSerialized()> Private _RecordClassDefaultConstructor As ConstructorInfo = Nothing

	''' <summary>
	''' MAX_BATCH_SIZE is 2^30 rows. It is used as the page size wherever all matching rows are
	''' wanted.
	''' </summary>
	Public Shared ReadOnly MAX_BATCH_SIZE As Int32 = 1073741824
	Public Shared ReadOnly MIN_BATCH_SIZE As Int32 = 1
	''' <summary>
	''' Page indexes are 0-based.
	''' </summary>
	Public Shared ReadOnly MIN_PAGE_NUMBER As Int32 = 0

	''' <summary>
	''' Table metadata information.
	''' </summary>
	Public Property TableDefinition() As TableDefinition Implements ITable.TableDefinition
		Get
			Return _TableDefinition
		End Get
		Set(ByVal Value As TableDefinition)
			_TableDefinition = Value
		End Set
	End Property

	''' <summary>
	''' Get a data fetching service provider for the BaseTable,
	''' this is transient, not persisted.  It needs to be set
	''' before BaseTable is being used.
	''' </summary>
	Public Property DataAdapter() As IRelationalDataAdapter
		Get
			Return _DataAdapter
		End Get
		Set(ByVal Value As IRelationalDataAdapter)
			_DataAdapter = Value
		End Set
	End Property

	''' <summary>
	''' Get and set the name of the record definition class for this table access.
	''' </summary>
	Public Property RecordClassName() As String
		Get
			Return _RecordClassName
		End Get
		Set(ByVal Value As String)
			' Setting the name drops the cached type and constructor, so the next use resolves the
			' new class.
			Me._RecordClassName = Value

			' clear version of the type and ctor
			Me._RecordClassType = Nothing
			Me._RecordClassDefaultConstructor = Nothing
		End Set
	End Property

	''' <summary>
	''' Gets the version of the RecordClassName as a type
	''' </summary>
	Friend ReadOnly Property RecordClassType() As Type
		Get
			If IsNothing(_RecordClassType) AndAlso (Not IsNothing(RecordClassName)) Then
				' Type.GetType is called with throwOnError True and ignoreCase True, so a name
				' that cannot be resolved throws instead of leaving the type Nothing.
				_RecordClassType = Type.GetType(RecordClassName, True, True)
			End If

			Return _RecordClassType
		End Get
	End Property

	''' <summary>
	''' Gets the version of the RecordClassName as an activator
	''' </summary>
	Private ReadOnly Property RecordClassDefaultConstructor() As ConstructorInfo
		Get
			If IsNothing(_RecordClassDefaultConstructor) AndAlso (Not IsNothing(RecordClassType)) Then
				_RecordClassDefaultConstructor = GetDefaultConstructor(RecordClassType)
			End If

			Return _RecordClassDefaultConstructor
		End Get
	End Property

	''' <summary>
	''' Get and set the name of the connection used by this table access.
	''' This connection name is tied to the application name.
	''' </summary>
	Public Property ConnectionName() As String
		Get
			Return _ConnectionName
		End Get
		Set(ByVal Value As String)
			Me._ConnectionName = Value
		End Set
	End Property

	''' <summary>
	''' This property is used to set and get the namespace name where the table belongs. The namespace name
	''' is set as part of the application name which is set in the web.config file.
	''' </summary>
	Public Property ApplicationName() As String
		Get
			Return _ApplicationName
		End Get
		Set(ByVal Value As String)
			Me._ApplicationName = Value
		End Set
	End Property

	''' <summary>
	''' This property is used to set and get the namespace name where the table belongs.  The namespace name
	''' is set as part of the application name which is set in the web.config file.
	''' </summary>
	<Obsolete("This member will be removed from future versions. Use the ApplicationName member.")> _
	Public Property NameSpaceName() As String
		Get
			Return Me.ApplicationName
		End Get
		Set(ByVal Value As String)
			Me.ApplicationName = Value
		End Set
	End Property

	''' <summary>
	'''	Get and set the inner filter of the table access.  When it is set, it will be AND'd 
	'''	to all the subsequent query with the application filter.
	'''	Note that this filter is transient, it is not serialized or preserved, it needs to
	'''	be set before BaseTable is being used.
	''' </summary>
	Public Overridable Property InnerFilter() As BaseFilter
		Get
			Return _InnerFilter
		End Get
		Set(ByVal Value As BaseFilter)
			_InnerFilter = Value
		End Set
	End Property

	''' <summary>
	''' Constructor specifies object name and datatype as column added.
	''' </summary>
	''' <remarks></remarks>
	Protected Sub New()
		MyBase.New()

		' Initialize member variables which contain only static data
		_TableDefinition = Nothing
		_DataAdapter = Nothing
	End Sub

	''' <summary>
	''' Use this static method to create instance of BaseTable class.
	''' It tries to create the BaseTable instance by first invoking its constructor through 
	''' Instance static property, if that fails, then try to invoke the default constructor.
	''' </summary>
	''' <param name="typeName">the fully qualified assembly name of the table access class</param>
	''' <returns>instance of BaseTable, it returns NULL if it fails.</returns>
	''' <remarks>It is recommended that every BaseTable subclass implements a public static 
	''' readonly property called Instance.  This property calls the default constructor.</remarks>
	Public Shared Function CreateInstance(ByVal typeName As String) As BaseTable
		' InvokeMember looks for Instance with DeclaredOnly, so the member must be declared on the
		' type itself; an inherited one is not found.
		Try
			' Look for a property called "Instance" which returns the same type.  This works better with
			' WinAsp apps, since the process never restarts and the constructor won't normally be called
			' on a second instantiation of this class.

			Dim tableAccessClass As Type = Type.GetType(typeName, True, True)
			Dim instance As Object = Nothing
			Try
				instance = tableAccessClass.InvokeMember("Instance", Reflection.BindingFlags.DeclaredOnly Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.GetField Or Reflection.BindingFlags.GetProperty, Nothing, tableAccessClass, New Object() {})
			Catch ex As MissingMemberException
			End Try

			' Is it of the correct type?
			If (Not IsNothing(instance)) AndAlso (TypeOf instance Is BaseTable) Then
				Return CType(instance, BaseTable)
			Else
				' Look for the no-arg constructor.
				instance = tableAccessClass.GetConstructor((New Type() {})).Invoke(Nothing)

				If (Not IsNothing(instance)) AndAlso (TypeOf instance Is BaseTable) Then
					Return CType(instance, BaseTable)
				End If
			End If

		Catch ex As System.TypeLoadException
			' A TypeLoadException is wrapped in the same exception type, so callers can still
			' catch load failures on their own.
			Throw New System.TypeLoadException(String.Format("Unable to create BaseTable instance of Type '{0}'.", typeName), ex)
		Catch ex As Exception
			Throw New Exception(String.Format("Unable to create BaseTable instance of Type '{0}'.", typeName), ex)
		End Try

		' Reached when neither Instance nor the constructor produced a BaseTable.
		Throw New Exception(String.Format("Unable to create BaseTable instance of Type '{0}'.", typeName))
	End Function

	''' <summary>
	''' Serializes to xml format
	''' </summary>
	''' <param name="t">the table access to turn into a string</param>
	''' <returns>the serialized string</returns>
	Public Overloads Shared Function SerializeToXml(ByVal t As BaseTable) As String
		' Only the type name is written. Deserializing builds a fresh instance through
		' CreateInstance, so adapter, filter and record class settings are not carried over.
		Return t.GetType.AssemblyQualifiedName
	End Function

	''' <summary>
	''' Deserialize from xml format 
	''' </summary>
	''' <param name="s">the string that contains the serialized table access</param>
	''' <returns>the table access that's deserialized</returns>
	Public Overloads Shared Function DeserializeFromXml(ByVal s As String) As BaseTable
		Return CreateInstance(s)
	End Function

	''' <summary>
	''' Define equality of this object with another object
	''' </summary>
	''' <param name="obj1">use this object to compare for equality</param>
	''' <param name="obj2">compare with this object for equality</param>
	''' <returns>true if both are the same</returns>
	Public Overloads Shared Function Equals(ByVal obj1 As BaseTable, ByVal obj2 As BaseTable) As Boolean
		If IsNothing(obj1) AndAlso IsNothing(obj2) Then
			Return True
		End If
		' Only obj1 is tested here, so Nothing against an instance gives False.
		If IsNothing(obj1) Then
			Return False
		End If
		Return obj1.Equals(obj2)
	End Function

	''' <summary>
	''' Define equality of this object with another object
	''' </summary>
	''' <param name="obj">the object to compare with</param>
	''' <returns>true if equal</returns>
	Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
		Try
			If Me Is obj Then ' same object
				Return True
			End If
			' Equality is by table definition only. A non-BaseTable argument or a Nothing
			' definition throws inside the Try and gives False.
			Return (Me.TableDefinition.Equals(CType(obj, BaseTable).TableDefinition))
		Catch
			Return False
		End Try
	End Function

	''' <summary>
	''' Return the hashing code of this object
	''' </summary>
	''' <returns>hash code of this object</returns>
	Public Overloads Overrides Function GetHashCode() As Integer
		Try
			Return Me.TableDefinition.GetHashCode
		Catch
			' A Nothing definition hashes to -1. This matches Equals, which also depends only on
			' TableDefinition.
			Return -1
		End Try
	End Function

	''' <summary>
	''' Create a new DataTable out of the record array.
	'''
	''' If the array passed is null, then we'll render
	''' a blank DataTable
	''' </summary>
	''' <param name="records">if Nothing, render a blank DT</param>
	''' <param name="tableName">Name of the table to be created</param>
	''' <returns>A newly-created DataTable object</returns>
	Public Function CreateDataTable(ByVal records() As BaseRecord, ByVal tableName As String) As System.Data.DataTable
		' IIf evaluates both branches, so TableDefinition must be set even when tableName is
		' given.
		Dim dt As New DataTable(CType(IIf(IsNothing(tableName), Me.TableDefinition.Name, tableName), String))

		' Create a temp array large enough to hold a row with column values
		Dim record As BaseRecord
		Dim recordValues As New ArrayList(Me.TableDefinition.Columns.Length)

		' Create a column in the DataTable for each TableDefinition column
		Dim column As BaseColumn
		For Each column In Me.TableDefinition.Columns
			dt.Columns.Add(New DataColumn(column.InternalName, DataTypes.TypeCodeToType(column.ColumnValueType)))
		Next
		If IsNothing(records) Then Return dt

		' Now load the columns with the values from the RecordValue
		For Each record In records
			recordValues.Clear()

			' Go thru the column list, retrieving the value from the record
			For Each column In Me.TableDefinition.Columns
				Try
					' A column whose value cannot be read becomes Nothing in the row instead of
					' aborting the table.
					recordValues.Add(record.GetValue(column).Value)
				Catch
					recordValues.Add(Nothing) ' corresponding to Nothing object reference for each column that throws
				End Try
			Next

			' Add the array to a DataRow, and create a newly-created row
			Dim newRow As System.Data.DataRow = dt.NewRow()
			' ToArray copies the values, so clearing recordValues for the next record leaves this
			' row unchanged.
			newRow.ItemArray = recordValues.ToArray
			dt.Rows.Add(newRow)
		Next

		Return dt
	End Function

	''' <summary>
	''' Create a new DataTable out of an array of records.
	''' </summary>
	''' <param name="records">Note only pass in an array of records.</param>
	''' <returns>A newly-created DataTable object</returns>
	Public Function CreateDataTable(ByVal records() As BaseRecord) As System.Data.DataTable
		Return Me.CreateDataTable(records, Nothing)
	End Function

	''' <summary>
	''' Much like the CreateDataTable(), except every entry in the table is a string.
	'''
	''' Create a string version of the table.
	''' </summary>
	''' <param name="records">if Nothing, render a blank DT</param>
	''' <param name="tableName">Name of the table to be created</param>
	''' <returns>A newly-created DataTable object</returns>
	Public Function CreateStringDataTable(ByVal records() As BaseRecord, ByVal tableName As String) As System.Data.DataTable
		Dim dt As New DataTable(CType(IIf(IsNothing(tableName), Me.TableDefinition.Name, tableName), String))

		' Create a temp array large enough to hold a row with column values
		Dim record As BaseRecord
		Dim recordValues As New ArrayList(Me.TableDefinition.Columns.Length)

		' Create a column in the DataTable for each TableDefinition column
		Dim column As BaseColumn
		For Each column In Me.TableDefinition.Columns
			dt.Columns.Add(New DataColumn(column.InternalName, GetType(System.String)))
		Next
		If IsNothing(records) Then Return dt

		' Now load the columns with the values from the RecordValue
		For Each record In records
			recordValues.Clear()

			' Go thru the column list, retrieving the value from the record
			For Each column In Me.TableDefinition.Columns
				Try
					' As above, a failing column yields Nothing rather than its string form.
					recordValues.Add(record.GetString(column))
				Catch
					recordValues.Add(Nothing) ' corresponding to Nothing object reference for each column that throws
				End Try
			Next

			' Add the array to a DataRow, and create a newly-created row
			Dim newRow As System.Data.DataRow = dt.NewRow()
			newRow.ItemArray = recordValues.ToArray
			dt.Rows.Add(newRow)
		Next

		Return dt
	End Function

	''' <summary>
	''' Much like the CreateDataTable(), except every entry in the table is a string.
	''' </summary>
	''' <param name="records">Note only pass in an array of records.</param>
	''' <returns>A newly-created DataTable object</returns>
	Public Function CreateStringDataTable(ByVal records() As BaseRecord) As System.Data.DataTable
		Return Me.CreateStringDataTable(records, Nothing)
	End Function

	''' <summary>
	''' Uses the array of KeyValues - OR'd together - to construct
	''' a new filter.  That filter gets AND'd with the
	''' passed filter and gets listed.  Called exclusively
	''' by the corresponding GetRecordList().
	''' </summary>
	''' <param name="ids">Array of KeyValues to OR together.</param>
	''' <param name="filter">Filter to AND against</param>
	''' <param name="orderBy">SortOrder to tack on.</param>
	Public Overridable Function GetRecordList(ByVal ids() As KeyValue, ByVal filter As BaseFilter, _
	 ByVal orderBy As SqlBuilderSortOrder, ByVal pageIndex As Int32, ByVal pageSize As Int32, ByRef totalItems As Int32) As ArrayList Implements ITable.GetRecordList
		Try
			If TraceUtils.IsTraceEnabled Then
				TraceUtils.Trace_DataAccess(True, "BaseTable.GetList(KeyValue(),...) on " + Me.TableDefinition.Name)
			End If

			If IsNothing(ids) Then Throw New ArgumentNullException("ids")
			If ids.Length < 1 Then Throw New ArgumentException("ids.length = 0", "ids")

			' Simplify when we only have one thing to search against.
			If ids.Length = 1 Then
				' A single key skips the OR compound and goes through the single-key path, which
				' can answer from the cache.
				Return Me.GetRecordList(ids(0), filter, orderBy, pageIndex, pageSize, totalItems)
			End If

			' Combine the KeyValues into a filter; we know that we have at least
			' two children at this point
			Dim keyCompound As New CompoundFilter(CompoundFilter.CompoundingOperators.Or_Operator)
			Dim id As KeyValue
			For Each id In ids
				' Every element must be non-Nothing. A Nothing element fails the whole call before
				' any query runs.
				If IsNothing(id) Then Throw New ArgumentException("One or more KeyValue items in the ids array is Nothing.", "ids")
				keyCompound.AddFilter(Me.CreateSubFilterForPrimaryKeyValue(id))
			Next

			' Now, take the keyCompound and combine it with the given filter
			Dim completeCompound As New CompoundFilter(CompoundFilter.CompoundingOperators.And_Operator)
			completeCompound.AddFilter(keyCompound)
			' The key filter is always applied; the caller's filter only narrows it further.
			If Not IsNothing(filter) Then
				completeCompound.AddFilter(filter)
			End If

			' Finally, call the true GetList()
			Return GetRecordList(completeCompound, orderBy, pageIndex, pageSize, totalItems)
		Finally
			If TraceUtils.IsTraceEnabled Then
				TraceUtils.Trace_DataAccess(False, "BaseTable.GetList(KeyValue(),...) on " + Me.TableDefinition.Name)
			End If
		End Try
	End Function

	''' <summary>
	''' for convenience
	''' </summary>
	Public Function GetList(ByVal ids() As KeyValue, ByVal filter As BaseFilter, _
	 ByVal orderBy As SqlBuilderSortOrder, ByVal pageIndex As Int32, ByVal pageSize As Int32) As ArrayList
		' The literal 0 is passed for the ByRef count, so the total found is discarded.
		Return GetRecordList(ids, filter, orderBy, pageIndex, pageSize, 0)
	End Function

	''' <summary>
	''' GetList() takes an optional filter, which will be 'AND'ed with the
	''' InnerFilter at run-time.  This allows for dynamic filtering against
	''' a shared BaseTable.  It also sorts if necessary.
	''' 
	''' Once it receives the call from the consumer, GetList() will construct
	''' two objects: a Selection and a Filter for the DataAdapter to use.
	''' We put them together in this function.
	''' </summary>
	''' <param name="filter">The filter to run on the BaseTable details.</param>
	''' <param name="orderBy">SqlBuilderSortOrder object, if non-null, to impart sort order.</param>
	''' <returns>An array of matching rows.</returns>
	Public Overridable Function GetRecordList(ByVal id As KeyValue, ByVal filter As BaseFilter, _
	 ByVal orderBy As SqlBuilderSortOrder, ByVal pageIndex As Int32, ByVal pageSize As Int32, ByRef totalItems As Int32) As ArrayList Implements ITable.GetRecordList
		Try
			If TraceUtils.IsTraceEnabled Then
				TraceUtils.Trace_DataAccess(True, "BaseTable.GetList(KeyValue,...) on " + Me.TableDefinition.Name)
			End If
			If IsNothing(id) Then Throw New ArgumentNullException("id")

			' first see if we can serve this request from the cache
			If pageIndex = BaseTable.MIN_PAGE_NUMBER AndAlso pageSize = 1 AndAlso _
			 IsNothing(filter) AndAlso IsNothing(orderBy) Then
				' This path is reached only for page 0 of size 1 with no filter and no sort. A
				' primary key is tried first, and the default key is used only when there is no
				' primary key or the id does not fit it.
				If Me.TableDefinition.IsHasPrimaryKey AndAlso Me.TableDefinition.PrimaryKey.IsValidValue(id) Then
					' This is a concreate table with primary key
					If TypeOf Me Is IPrimaryKeyTable Then
						' On a primary key table, an exception from GetRecord is swallowed. A
						' missing record gives an empty list with totalItems 0, and no query is
						' run.
						Try
							Dim record As IRecord = CType(Me, IPrimaryKeyTable).GetRecordData(id, False)
							If Not IsNothing(record) Then
								totalItems = 1

								Dim ret As ArrayList = New ArrayList(1)
								ret.Add(record)
								Return ret
							End If
						Catch ex As Exception
						End Try
						totalItems = 0
						Return New ArrayList(0)
					End If
				ElseIf Me.TableDefinition.IsHasDefaultKey AndAlso Me.TableDefinition.DefaultKey.IsValidValue(id) Then
					' This is a virtual table with default key: it may have a cached record already. The GetRecord() 
					' method is very special and only works for the default key. This is the only place where we will
					' use the default key. If the record is not in Cache, we'll use the normal query.
					Dim trans As SqlTransaction = SqlTransaction.GetExistingTransaction
					' For the default key only the transaction cache is consulted. On a miss, or
					' with no transaction, control falls through to the normal filtered query
					' below.
					Try
						If Not IsNothing(trans) Then
							Dim rec As IRecord = trans.GetCachedRecord(BaseRecord.CreateHashKey(Me, id, False))
							If Not IsNothing(rec) Then
								If TraceUtils.IsTraceEnabled Then
									TraceUtils.Trace_TransactionCacheAccess(True, "BaseTable.GetList(KeyValue, ...) on " + Me.TableDefinition.Name)
								End If

								totalItems = 1

								Dim ret As ArrayList = New ArrayList(1)
								ret.Add(rec)
								Return ret
							Else
								If TraceUtils.IsTraceEnabled Then
									TraceUtils.Trace_TransactionCacheAccess(False, "BaseTable.GetList(KeyValue, ...) on " + Me.TableDefinition.Name)
								End If
							End If
						End If
					Finally

					End Try
				End If
			End If

			' assemble the complete filter we are searching against
			' i.e., base it at the table access level
			Dim completeCompound As New CompoundFilter(CompoundFilter.CompoundingOperators.And_Operator)

			' start with the KeyValue
			completeCompound.AddFilter(CreateSubFilterForPrimaryKeyValue(id))

			' now add the filters that we got passed in
			If Not IsNothing(filter) Then
				completeCompound.AddFilter(filter)
			End If ' need to add filter

			Return GetRecordList(completeCompound, orderBy, pageIndex, pageSize, totalItems)
		Finally
			If TraceUtils.IsTraceEnabled Then
				TraceUtils.Trace_DataAccess(False, "BaseTable.GetList(KeyValue,...) on " + Me.TableDefinition.Name)
			End If
		End Try
	End Function

	''' <summary>
	''' for convenience
	''' </summary>
	Public Function GetList(ByVal id As KeyValue, ByVal filter As BaseFilter, _
	 ByVal orderBy As SqlBuilderSortOrder, ByVal pageIndex As Int32, ByVal pageSize As Int32) As ArrayList
		Return GetRecordList(id, filter, orderBy, pageIndex, pageSize, 0)
	End Function

	''' <summary>
	''' Return a filter node that encodes the logic to retrieve the given KeyValue
	''' </summary>
	''' <param name="id">KeyValue to build into filter</param>
	''' <returns>Node to add to a filter chain</returns>
	Private Function CreateSubFilterForPrimaryKeyValue(ByVal id As KeyValue) As BaseFilter
		If IsNothing(id) Then Throw New ArgumentNullException("id")

		' Perform one or two lookups, depending on what we have
		If id.Count = 1 Then
			' Key columns are looked up by any of their names. An unknown name raises
			' ArgumentOutOfRangeException instead of being ignored.
			Dim column As BaseColumn = Me.TableDefinition.ColumnList.GetByAnyName(id.ColumnName(0))
			Dim value As String = id.ColumnValue(0)

			If IsNothing(column) Then
				Throw New ArgumentOutOfRangeException("id", id, Nothing)
			End If

			Return New ColumnValueFilter(column, value, BaseFilter.ComparisonOperator.EqualsTo, False)
		Else ' MultiKeyValue special handling
			' For a multi-column key every column must match, so the per-column equality filters
			' are ANDed together.
			Dim compound As New CompoundFilter(CompoundFilter.CompoundingOperators.And_Operator)
			Dim x As Int32
			For x = 0 To id.Count - 1
				Dim column As BaseColumn = Me.TableDefinition.ColumnList.GetByAnyName(id.ColumnName(x))
				Dim value As String = id.ColumnValue(x)

				If IsNothing(column) Then
					Throw New ArgumentOutOfRangeException("id", id, Nothing)
				End If

				compound.AddFilter(New ColumnValueFilter(column, value, BaseFilter.ComparisonOperator.EqualsTo, False))
			Next x

			Return compound
		End If
	End Function

	''' <summary>
	''' Pull together and assemble all the information to make the DataAdapter call the GetList().
	'''
	''' This involves creating a SqlBuilderColumnSelection object with the "get all columns" information,
	''' creating a SqlBuilderFilterSelection object based on the passed filter, and using these
	''' two objects in turn to (a) get the data and (b) resolve the total count value.
	''' </summary>
	''' <param name="filter">The optional filter to apply against the query.</param>
	''' <param name="orderBy">SqlBuilderSortOrder object, if non-null, to impart sort order.</param>
	''' <returns>ArrayList of matching rows.</returns>
	Public Function GetRecordList(ByVal filter As BaseFilter, ByVal orderBy As SqlBuilderSortOrder, ByVal pageIndex As Int32, ByVal pageSize As Int32, ByRef totalRows As Int32) As ArrayList Implements ITable.GetRecordList
		Dim col As BaseColumn
		Dim allColumnsSortable As Boolean = True

		' Create a selection set based on all the columns (and be sure to thusly get any data
		' from the DataAdapter about whether we're distinct or not).
		Dim selectCol As New SqlBuilderColumnSelection(False, False) ' always select non-distinct columns; we'll set this later
		For Each col In Me.TableDefinition.ColumnList
			selectCol.AddColumn(col, SqlBuilderColumnOperation.OperationType.None)

			' Once one column is not sortable the flag stays False and the adapter is not asked
			' again. The distinct selection is therefore DISTINCT only when every column is
			' sortable.
			If allColumnsSortable Then
				allColumnsSortable = col.IsValuesSortable(DataAdapter.AdapterMetaData)
			End If ' get the info from the adapter, if we haven't yet
		Next col

		' The working and distinct selections are separate objects from selectCol, so setting
		' IsDistinct below does not change the requested selection.
		Dim workingSelectCol As SqlBuilderColumnSelection = CType(selectCol.Clone, SqlBuilderColumnSelection)
		Dim distinctSelectCol As SqlBuilderColumnSelection = CType(selectCol.Clone, SqlBuilderColumnSelection)
		' distinctSelectCol is the only copy whose distinct flag is changed.
		distinctSelectCol.IsDistinct = allColumnsSortable

		Return GetList(selectCol, workingSelectCol, distinctSelectCol, filter, orderBy, pageIndex, pageSize, totalRows)
	End Function

	''' <summary>
	''' for convenience
	''' </summary>
	Public Function GetRecordList(ByVal filter As BaseFilter, ByVal orderBy As SqlBuilderSortOrder, ByVal pageIndex As Int32, ByVal pageSize As Int32) As ArrayList Implements ITable.GetRecordList
		Return GetRecordList(filter, orderBy, pageIndex, pageSize, 0)
	End Function

	''' <summary>
	''' Return a series of RecordValues, based on a given selection and filter;
	''' the totalRows variable contains the amount of rows that were found, WITHOUT
	''' regard to what the caller wants
	''' </summary>
	''' <param name="requestedCols">A SqlBuilderColumnSelection that determines what's displayed</param>
	''' <param name="workingSelCols">An internal SqlBuilderColumnSelection used for sorting. It is supposed to be a clone of requestedCols, except that TOP n pagination is handled here.</param>
	''' <param name="distinctSelCols">An internal SqlBuilderColumnSelection used only when requestedCols.IsDistinct = true. If requestedCols.IsDistinct is true, distinctSelCols.
	''' IsDistinct also must be true. distinctSelCols is only used to generate SELECT list for the inner query in cases like Oracle SELECT MAX(ROWNUM) FROM (SELECT DISTINCT ...). 
	''' distinctSelCols can be different than requestedCols.IsDistinct because in some cases pagination requires that the underlying SELECT statement do asorting on a different table. In this case 
	''' the requestedCols is false, and distinctSelCols will be true.</param>
	''' <param name="filter">A BaseFilter that designates what's limited</param>
	''' <param name="orderBy">A SqlBuilderSortOrder that sets the sort field.</param>
	''' <param name="pageIndex">The page (0-based) to return</param>
	''' <param name="pageSize">The size of the page to return.</param>
	''' <param name="totalRows">Filled in with TotalItems value, returned by GetValues</param>
	''' <returns>An ArrayList of RecordValue items returned by GetValues</returns>
	Public Overridable Function GetList(ByVal requestedCols As SqlBuilderColumnSelection, ByVal workingSelCols As SqlBuilderColumnSelection, _
	 ByVal distinctSelCols As SqlBuilderColumnSelection, ByVal filter As BaseFilter, _
	 ByVal orderBy As SqlBuilderSortOrder, ByVal pageIndex As Int32, ByVal pageSize As Int32, ByRef totalRows As Int32) As ArrayList
		Return GetRecordList(requestedCols, workingSelCols, distinctSelCols, Nothing, filter, Nothing, ToOrderBy(orderBy), pageIndex, pageSize, totalRows, False)
	End Function

	''' <summary>
	''' The records of the given selections, with a join filter, a group by and a sort order;
	''' the list every other form comes to.
	''' </summary>
	Public Overridable Function GetRecordList(ByVal requestedCols As SqlBuilderColumnSelection, ByVal workingSelCols As SqlBuilderColumnSelection, _
	 ByVal distinctSelCols As SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, _
	 ByVal orderBy As OrderBy, ByVal pageIndex As Int32, ByVal pageSize As Int32, ByRef totalRows As Int32, ByVal fromDataSource As Boolean) As ArrayList
		Try
			' Enter and leave traces are paired through Finally, so the leave trace is written
			' even when the call throws.
			If TraceUtils.IsTraceEnabled Then
				TraceUtils.Trace_DataAccess(True, "BaseTable.GetList on " + Me.TableDefinition.Name)
			End If

			' convert the GetList() into a series of RecordValues.
			Dim transaction As SqlTransaction = Nothing
			Try
				If IsNothing(requestedCols) Then Throw New ArgumentNullException("selectCol", "You need to pass a valid SqlBuilderColumnSelection.")
				If (pageIndex < 0) Then Throw New ArgumentOutOfRangeException("pageIndex", pageIndex, RU.GetErrMsg(MustBeNonNegative))
				If (pageSize < 0) Then Throw New ArgumentOutOfRangeException("pageSize", pageSize, RU.GetErrMsg(MustBeNonNegative))
				' Paging is turned into a row offset of pageIndex * pageSize, so the product must
				' fit in an Int32. For example, pageIndex 2 and pageSize 25 skip 50 rows, but
				' pageIndex 2 with pageSize MAX_BATCH_SIZE is already out of range.
				If (pageSize > BaseTable.MAX_BATCH_SIZE) Then Throw New ArgumentOutOfRangeException("pageSize", pageSize, "pageSize > BaseTable.MAX_BATCH_SIZE")

				' first see if we can satisfy this call locally
				Dim key As String = SqlTransaction.GetListCacheHashKey(Me.GetType, "GL", requestedCols, workingSelCols, distinctSelCols, join, filter, orderBy, pageIndex, pageSize)

				' The cache key above covers every selection, the filter, the sort, the page index
				' and the page size, so only an identical request is served from the cache. The
				' "GL" tag keeps these entries apart from the "DD" entries that GetColumnValues
				' writes.
				Dim trans As SqlTransaction = SqlTransaction.GetExistingTransaction
				If Not IsNothing(trans) Then
					Dim cached As Pair = trans.GetCachedList(key)
					' A hit needs both halves of the pair: the record list and the total row count
					' that was stored with it.
					If Not IsNothing(cached) AndAlso (Not IsNothing(cached.First)) AndAlso (Not IsNothing(cached.Second)) Then
						' In this case, we found it in the cache
						Dim resCopy As ArrayList = CType(cached.First, ArrayList)
						Dim totalRowsCopy As Int32 = CType(cached.Second, Int32)
						If TraceUtils.IsTraceEnabled Then
							TraceUtils.Trace_TransactionCacheAccess(True, "BaseTable.GetList(...) on " + Me.TableDefinition.Name)
						End If
						totalRows = totalRowsCopy
						' The caller gets a shallow copy of the cached list, so adding or removing
						' items leaves the cached list alone. The record objects inside are still
						' the shared cached instances.
						Return CType(resCopy.Clone, ArrayList)
					End If
				End If

				If TraceUtils.IsTraceEnabled Then
					TraceUtils.Trace_TransactionCacheAccess(False, "BaseTable.GetList(...) on " + Me.TableDefinition.Name)
				End If

				' when we get to this point, it means that we couldn't find it in the cache
				' add the table access level filter 
				Dim combinedFilter As BaseFilter = Me.PrepareFinalFilter(filter)

				' Create the transaction after we check cache
				transaction = SqlTransaction.GetOrCreateTransaction("BaseTable.GetList")

				' A data source asks for all rows (no paging) with a page size of 0.
				If fromDataSource AndAlso pageSize = 0 Then pageSize = BaseTable.MAX_BATCH_SIZE

				' Obtain the raw record values
				Dim recordValues As ArrayList = Me.DataAdapter.GetRecordValues(Me.TableDefinition, requestedCols, workingSelCols, distinctSelCols, _
				 join, combinedFilter, groupBy, orderBy, pageIndex * pageSize, pageSize, totalRows, fromDataSource)

				' The transaction is released as soon as the rows are fetched and then set to
				' Nothing, so the Finally below does not release it a second time.
				If Not IsNothing(transaction) Then
					transaction.Release()
					transaction = Nothing
				End If

				' walk through the collection, figure out the record class, and create the structures
				' along the way, make sure these items are now sitting in the cache.  If there is an
				' existing version of these items IN the cache, then we'll want to use THOSE versions,
				' not the ones we just created.

				' Need to declare the transaction here since transaction may be still open and not null.
				Dim cts As SqlTransaction = SqlTransaction.GetExistingTransaction()

				' Records go into the transaction cache only if a transaction still exists after
				' the release above.
				Dim items As ArrayList
				If Not IsNothing(recordValues) Then

					' next, create an arraylist of those IRecord structures and get to work
					items = New ArrayList(recordValues.Count)
					For Each rv As RecordValue In recordValues
						If Not IsNothing(rv) Then
							' CreateRecord must return an ICacheableRecord here, otherwise the
							' cast throws InvalidCastException.
							Dim record As ICacheableRecord = CType(Me.CreateRecord(), ICacheableRecord)
							'the RecordValue comes out of the Adapter containing a 
							'reference to a ColumnValueArray.  In order to maintain a correct
							'cache, we should at this point 
							'  1) increment the subordinate ColumnValueArray
							'  2) put the RecordVaue into the record
							record.RecordValue = rv

							' RecordValue was pulled from the database
							record.IsSaved = True

							' record obviously exists in the db, since we just got it
							record.IsExistsInDatabase = True

							' not writable - retrieval only. If it's writable for the dynamic table, then a temporary virtual ID would
							' immediately kick in if the record is saved into the cache with a temporary ID key in the cache
							record.IsWritable = False

							' valid state for the record is IsDeleted=false and IsCreationOk=true
							record.IsValid = True

							If Not IsNothing(cts) Then
								' CacheRecord returns False when a record with the same cache key
								' is already held. The cached instance then wins, so every reader
								' in the transaction shares one object, and the new one is emptied
								' and marked invalid.
								If Not cts.CacheRecord(record, False, True, Me) Then
									' use the cached version and invalidate the one we just created
									Dim discarded As ICacheableRecord = record
									record = cts.GetCachedRecord(discarded.GetCacheHashKey)
									discarded.RecordValue = Nothing
									discarded.IsSaved = False
									discarded.IsExistsInDatabase = False
									discarded.IsWritable = False
									discarded.IsValid = False
								End If
							End If

							' Finally, add it to the items collection
							items.Add(record)
						End If
					Next rv

					'New style BaseTable will not return Nothing indicating no data
					'If there are no values, returning EmptyArray since empty data is 
					'valid data - will explore returning Nothing to indicate no data at 
					'a later date
				Else
					' Need to still add a valid array list
					items = New ArrayList(0)
				End If

				' cache this result in the transaction cache, so that if we fetch again, we
				' get exactly the same total row count.
				Dim result As ArrayList = items
				' The list is cached only when a transaction existed before this call. A
				' transaction created just for this fetch does not keep the result.
				If Not IsNothing(trans) Then
					' The list stays in the cache for as long as the transaction lives, so spare
					' capacity is released first.
					result.TrimToSize() ' this shouldn't keep expanding
					Dim p As Pair = New Pair(result.Clone, totalRows)
					trans.CacheList(key, p, False)
				End If

				Return result
			Catch ex As Exception
				Throw ex
			Finally
				If Not IsNothing(transaction) Then
					transaction.Release()
				End If
			End Try
		Finally
			If TraceUtils.IsTraceEnabled Then
				TraceUtils.Trace_DataAccess(False, "BaseTable.GetList on " + Me.TableDefinition.Name)
			End If
		End Try
	End Function

	''' <summary>
	''' Return a series of RecordValues, based on a given selection and filter
	''' </summary>
	''' <param name="filter">A BaseFilter that designates what's limited</param>
	''' <returns>The number of rows matching the given selection and filter</returns>
	Public Overridable Function GetRecordListCount(ByVal filter As BaseFilter, ByVal orderBy As SqlBuilderSortOrder) As Long Implements ITable.GetRecordListCount
		Try
			If TraceUtils.IsTraceEnabled Then
				TraceUtils.Trace_DataAccess(True, "BaseTable.GetCount on " + Me.TableDefinition.Name)
			End If

			Dim col As BaseColumn
			Dim allColumnsSortable As Boolean = True

			' Create a selection set based on all the columns (and be sure to thusly get any data
			' from the DataAdapter about whether we're distinct or not).
			Dim selectCol As New SqlBuilderColumnSelection(False, False) ' always select non-distinct columns; we'll set this later
			For Each col In Me.TableDefinition.ColumnList
				selectCol.AddColumn(col, SqlBuilderColumnOperation.OperationType.None)

				If allColumnsSortable Then
					allColumnsSortable = col.IsValuesSortable(DataAdapter.AdapterMetaData)
				End If ' get the info from the adapter, if we haven't yet
			Next col

			' we finally know that we can set the distinct value
			selectCol.IsDistinct = allColumnsSortable

			' Call the filtered version of the same function
			' add the table access level filter 
			Dim combinedFilter As BaseFilter = Me.PrepareFinalFilter(filter)

			Dim transaction As SqlTransaction = Nothing
			Try
				transaction = SqlTransaction.GetOrCreateTransaction("BaseTable.GetCount")
				Dim results As Long = Me.DataAdapter.GetCount(Me.TableDefinition, selectCol, Nothing, combinedFilter)

				Return results
			Catch ex As Exception
				Throw ex
			Finally
				If Not IsNothing(transaction) Then
					transaction.Release()
				End If ' tidy up
			End Try
		Finally
			If TraceUtils.IsTraceEnabled Then
				TraceUtils.Trace_DataAccess(False, "BaseTable.GetCount on " + Me.TableDefinition.Name)
			End If
		End Try
	End Function

	''' <summary>
	''' Provides an array of values, as rendered by the adapter
	''' </summary>
	''' <param name="selectCol">The selection we want to run</param>
	''' <param name="filter">The filter to overlay on the selection</param>
	''' <param name="orderBy">Sets the sort order of values.</param>
	''' <returns>Array of string values for the given column and filter</returns>
	''' <remarks>The selection must have only ONE column present in selectCol.</remarks>
	<Obsolete("This function will be removed from future versions. Use the overloaded version that supports pagination.")> _
	Public Function GetColumnValues(ByVal selectCol As SqlBuilderColumnSelection, ByVal filter As BaseFilter, _
	 ByVal orderBy As SqlBuilderSortOrder) As String() Implements ITable.GetColumnValues

		Return GetColumnValues(selectCol, filter, orderBy, MIN_PAGE_NUMBER, MAX_BATCH_SIZE, 0)

	End Function

	''' <summary>
	''' Provides an array of values, as rendered by the adapter
	''' </summary>
	''' <param name="selectCol">The collection of selected items to put in the array.  Must have a length of 1.</param>
	''' <param name="filter">Filter to lay over the given column rendition</param>
	''' <param name="orderBy">Sets the sort order of values</param>
	''' <param name="totalItems">Gets filled in with so many found.</param>
	''' <returns>An ordered array of string values for the given column and filter</returns>
	Public Overridable Function GetColumnValues(ByVal selectCol As SqlBuilderColumnSelection, ByVal filter As BaseFilter, _
	 ByVal orderBy As SqlBuilderSortOrder, ByVal pageIndex As Int32, ByVal pageSize As Int32, ByRef totalItems As Int32) As String() Implements ITable.GetColumnValues
		Try
			If TraceUtils.IsTraceEnabled Then
				TraceUtils.Trace_DataAccess(True, "BaseTable.DrillDown on " + Me.TableDefinition.Name)
			End If

			If IsNothing(selectCol) Then Throw New ArgumentNullException("selectCol")
			' Exactly one selected item is allowed, because each returned string is built from the
			' first value of each row.
			If selectCol.Items.Length <> 1 Then Throw New ArgumentException("selectCol.Items.Length <> 1", "selectCol")
			Dim column As BaseColumn = selectCol.Items(0).Column

			' Validate the orderBy - if the selectCol is distinct, then the sort order must be a
			' sort of a single item, that item being the column listed in the item.
			' Also, it can sort based upon the expanded foreign key column or relationship column, only
			' if the SELECT list includes same column
			Dim expandableFk As ForeignKey
			If selectCol.ExpandForeignKeyColums OrElse Not IsNothing(orderBy) AndAlso orderBy.ExpandForeignKeyColums Then
				' returns a foreign key column if option IsDisplayAsInGUI is available, it is not primary key and the
				' foreign key table has exactly one display column
				expandableFk = column.TableDefinition.GetExpandableNonCompositeForeignKey(column)
			End If
			' A foreign key column whose display uses more than one column can still be sorted
			' expanded, but it cannot be selected expanded.
			If Not IsNothing(expandableFk) AndAlso selectCol.ExpandForeignKeyColums AndAlso expandableFk.GetPrimaryKeyDisplayColumns().Length <> 1 Then
				' can't return expanded values for a column with multiple 'display as' columns.
				Throw New ArgumentException("Can't return expanded values for a column with multiple 'display as' columns.", "selectCol")
			End If
			' On a DISTINCT selection, the sort can only name the selected column.
			If Not IsNothing(orderBy) AndAlso selectCol.IsDistinct Then
				If orderBy.Items.Length <> 1 Then Throw New ArgumentException("orderBy.Items.Length <> 1", "orderBy")
				If Not BaseColumn.Equals(orderBy.Items(0).Column, column) Then Throw New ArgumentException("Must sort by the same column that is being SELECTed.", "orderBy")
				' An order that matches the selection is dropped before the cache key is built, so
				' equal requests with and without it share one cache entry.
				If IsNothing(expandableFk) OrElse selectCol.ExpandForeignKeyColums = orderBy.ExpandForeignKeyColums Then
					' no need to specify the sort order when it is the same as the selection list i.e. default is OK.
					orderBy = Nothing
				End If
			End If

			' verify pagination parameters
			If (pageIndex < 0) Then Throw New ArgumentOutOfRangeException("pageIndex", pageIndex, RU.GetErrMsg(MustBeNonNegative))
			If (pageSize < 0) Then Throw New ArgumentOutOfRangeException("pageSize", pageSize, RU.GetErrMsg(MustBeNonNegative))
			If (pageSize > BaseTable.MAX_BATCH_SIZE) Then Throw New ArgumentOutOfRangeException("pageSize", pageSize, "pageSize > BaseTable.MAX_BATCH_SIZE")

			' first see if we can satisfy this call locally
			Dim key As String = SqlTransaction.GetListCacheHashKey(Me.GetType, "DD", selectCol, Nothing, Nothing, Nothing, filter, ToOrderBy(orderBy), pageIndex, pageSize)

			' The cached string array is copied on return, so callers cannot change the cached
			' array.
			Dim trans As SqlTransaction = SqlTransaction.GetExistingTransaction()
			If Not IsNothing(trans) Then
				Dim cached As Pair = trans.GetCachedDrillDown(key)
				If Not IsNothing(cached) AndAlso (Not IsNothing(cached.First)) AndAlso (Not IsNothing(cached.Second)) Then
					' In this case, we found it in the cache
					Dim resCopy As String() = CType(cached.First, String())
					Dim totalRowsCopy As Int32 = CType(cached.Second, Int32)
					If TraceUtils.IsTraceEnabled Then
						TraceUtils.Trace_TransactionCacheAccess(True, "BaseTable.DrillDown(...) on " + Me.TableDefinition.Name)
					End If
					totalItems = totalRowsCopy
					Return CType(resCopy.Clone, String())
				End If
			End If

			If TraceUtils.IsTraceEnabled Then
				TraceUtils.Trace_TransactionCacheAccess(False, "BaseTable.DrillDown(...) on " + Me.TableDefinition.Name)
			End If

			' Finally, null the given column from the selection, change the Operation to DrillDown, and
			' also pick up the orderBy col and filterCol parameters
			Dim workingSelectCol As SqlBuilderColumnSelection                    ' GetColumnValues and all the recordValues come out of this
			Dim distinctSelectCol As SqlBuilderColumnSelection                   ' If true, then duplicates will be handled at a lower level.  No need to handle over here.

			' SINCE selectCol is used for calculating totalItems, it should contain original data
			' without manipulations, as in case below where empty string in case insensitive data is handled later in 
			' GetColumnValues() on RecordValue level
			workingSelectCol = CType(selectCol.Clone, SqlBuilderColumnSelection)
			' Only the working copy gets the empty-string-to-null operation. selectCol stays
			' unchanged because the total count is computed from it.
			If workingSelectCol.Items(0).Column.IsColumnValueTypeString Then
				' However, if the column is case-INSENSITIVE, then empty strings must be converted to null
				' and rendered down to an empty value by the DataAdapter, lest we miss some records.
				' Of course, this happens only when case insensitive column is passed in SELECT list
				workingSelectCol.Items(0).Operation = SqlBuilderColumnOperation.OperationType.EmptyStrToNull
			End If
			distinctSelectCol = CType(workingSelectCol.Clone, SqlBuilderColumnSelection)

			' The distinct copy follows the caller's DISTINCT choice, not the sortability of the
			' columns.
			distinctSelectCol.IsDistinct = selectCol.IsDistinct

			' add the table access level filter 
			Dim combinedFilter As BaseFilter = Me.PrepareFinalFilter(filter)

			Dim transaction As SqlTransaction = Nothing
			Try
				transaction = SqlTransaction.GetOrCreateTransaction("BaseTable.DrillDown")
				Dim recordValues As ArrayList = Me.DataAdapter.GetColumnValues(Me.TableDefinition, selectCol, workingSelectCol, distinctSelectCol, _
				 Nothing, combinedFilter, Nothing, ToOrderBy(orderBy), pageIndex * pageSize, pageSize, totalItems)

				' extract the records themselves
				Dim results(recordValues.Count - 1) As String
				' When no rows come back, results is declared with upper bound -1, which gives an
				' empty array rather than Nothing.
				Dim rvCtr As Int32
				For rvCtr = 0 To recordValues.Count - 1
					' Retrieve the record, pick up the 'only' item in the record's 'ColumnValue' array
					' that's your FK. Translate it into a string using 'Format() or 'ToString() if null.
					Dim recValue As RecordValue = CType(recordValues(rvCtr), RecordValue)
					Dim colValue As ColumnValue = CType(recValue.ColumnValues(0), ColumnValue)
					results(rvCtr) = column.FormatValue(colValue) ' handles null
				Next rvCtr

				' cache this result in the transaction cache, so that if we fetch again, we
				' get exactly the same total row count.
				If Not IsNothing(trans) Then
					' Values are cached with their total so a repeated drill-down in the same
					' transaction reports the same count.
					Dim p As Pair = New Pair(results.Clone, totalItems)
					trans.CacheDrillDown(key, p, False, False)
				End If

				Return results
			Catch ex As Exception
				Throw ex
			Finally
				If Not IsNothing(transaction) Then
					transaction.Release()
				End If
			End Try
		Finally
			If TraceUtils.IsTraceEnabled Then
				TraceUtils.Trace_DataAccess(False, "BaseTable.DrillDown on " + Me.TableDefinition.Name)
			End If
		End Try
	End Function

	''' <summary>
	''' for convenience
	''' </summary>
	Public Function GetColumnValues(ByVal selectCol As SqlBuilderColumnSelection, ByVal filter As BaseFilter, _
	 ByVal orderBy As SqlBuilderSortOrder, ByVal pageIndex As Int32, ByVal pageSize As Int32) As String() Implements ITable.GetColumnValues
		Return GetColumnValues(selectCol, filter, orderBy, pageIndex, pageSize, 0)
	End Function


	''' <summary>
	''' A helper that checks the statistic of a given column and filter pair.
	''' </summary>
	''' <param name="selectCol">The statistic we want to run.  Can be any value.</param>
	''' <param name="filter">The filter to overlay on the selection</param>
	''' <returns>Rendering of record statistic for the given selection and filter</returns>
	Public Overridable Function GetColumnStatistics(ByVal selectCol As SqlBuilderColumnSelection, ByVal filter As BaseFilter, _
	 ByVal orderBy As SqlBuilderSortOrder, ByVal pageIndex As Int32, ByVal pageSize As Int32) As String Implements ITable.GetColumnStatistics
		Try
			If TraceUtils.IsTraceEnabled Then
				TraceUtils.Trace_DataAccess(True, "BaseTable.GetStats on " + Me.TableDefinition.Name)
			End If

			Dim col As BaseColumn
			Dim allColumnsSortable As Boolean = True

			' get info about flags
			Dim selectStatCol As New SqlBuilderColumnSelection(False, False)	' a select column that has ALL values so we can find IsDistinct
			For Each col In Me.TableDefinition.ColumnList
				selectStatCol.AddColumn(col, SqlBuilderColumnOperation.OperationType.None)

				If allColumnsSortable Then
					allColumnsSortable = col.IsValuesSortable(DataAdapter.AdapterMetaData)
				End If ' get the info from the adapter, if we haven't yet
			Next col

			' we finally know that we can set the distinct value
			Dim distinctSelectCol As SqlBuilderColumnSelection = CType(selectStatCol.Clone, SqlBuilderColumnSelection)
			' Only the distinct flag depends on sortability here; the statistic itself comes from
			' selectCol.
			distinctSelectCol.IsDistinct = allColumnsSortable

			' add the table access level filter 
			Dim combinedFilter As BaseFilter = Me.PrepareFinalFilter(filter)

			Dim transaction As SqlTransaction = Nothing
			Try
				transaction = SqlTransaction.GetOrCreateTransaction("BaseTable.GetStats")
				' The adapter fills totalItems, but the value is not used.
				Dim totalItems As Int32 = 0 ' ignore totalItems

				Dim record As RecordValue = Me.DataAdapter.GetStatistic(Me.TableDefinition, selectCol, selectStatCol, distinctSelectCol, _
				 Nothing, combinedFilter, Nothing, ToOrderBy(orderBy), pageIndex * pageSize, pageSize, totalItems)

				' now, since we ignore totalItems, look into the record and get the stat we asked for.
				Dim value As ColumnValue = record.ColumnValues(0)

				' Only the first column value of the returned record is read; that is the
				' requested statistic.
				Dim strValue As String
				strValue = value.ToString()

				Return strValue
			Catch ex As Exception
				Throw ex
			Finally
				If Not IsNothing(transaction) Then
					transaction.Release()
				End If
			End Try
		Finally
			If TraceUtils.IsTraceEnabled Then
				TraceUtils.Trace_DataAccess(False, "BaseTable.GetStats on " + Me.TableDefinition.Name)
			End If
		End Try
	End Function

	''' <summary>
	''' Provides an array of records, as rendered by the adapter
	''' </summary>
	''' <param name="filter">The filter to overlay on the selection</param>
	''' <returns>String of value from recordset</returns>
	Public Overridable Function ExportRecordData(ByVal filter As BaseFilter) As String Implements ITable.ExportRecordData
		Try
			If TraceUtils.IsTraceEnabled Then
				TraceUtils.Trace_DataAccess(True, "BaseTable.Export on " + Me.TableDefinition.Name)
			End If

			' add the table access level filter 
			Dim combinedFilter As BaseFilter = Me.PrepareFinalFilter(filter)

			Dim transaction As SqlTransaction = Nothing
			Try
				transaction = SqlTransaction.GetOrCreateTransaction("BaseTable.Export")

				Dim col As BaseColumn
				Dim allColumnsSortable As Boolean = True
				Dim requestedCol As New SqlBuilderColumnSelection(True, True) ' we want just the exportables.
				For Each col In Me.TableDefinition.ColumnList
					' Only exportable columns appear in the CSV, and only they decide whether the
					' export runs DISTINCT.
					If col.IsValuesExportable(DataAdapter.AdapterMetaData) Then
						requestedCol.AddColumn(col, SqlBuilderColumnOperation.OperationType.None)
						If allColumnsSortable Then
							allColumnsSortable = col.IsValuesSortable(DataAdapter.AdapterMetaData)
						End If
					End If
				Next col

				Dim workingSelectCol As SqlBuilderColumnSelection = Nothing
				Dim distinctSelectCol As SqlBuilderColumnSelection = CType(requestedCol.Clone, SqlBuilderColumnSelection)
				distinctSelectCol.IsDistinct = allColumnsSortable

				' Obtain the raw record values
				Dim totalRows As Int32 = 0

				' step 1. get the recordValue
				Dim dataOnly As String = Me.DataAdapter.ExportRecordData(Me.TableDefinition, requestedCol, workingSelectCol, distinctSelectCol, _
				 Nothing, combinedFilter, Nothing, Nothing, 0, BaseTable.MAX_BATCH_SIZE, totalRows, "CSV")

				' step2, generate the title
				Dim args As New SqlGenerationArgs
				' The header line is generated apart from the data, from the same column
				' selection, so header and data columns line up. The join list starts empty.
				args.Adapter = Me.DataAdapter
				args.Encoder = New SqlFragmentEncoder
				Dim joinList As New TableJoinList
				Dim titleOnly As String = RDbAdapterUtils.GenerateExportTitle(requestedCol, joinList, args)

				' Use vbcrlf as newline
				Return titleOnly + ControlChars.CrLf + dataOnly

			Catch ex As Exception
				Throw ex
			Finally
				If Not IsNothing(transaction) Then
					transaction.Release()
				End If ' get rid of it
			End Try
		Finally
			If TraceUtils.IsTraceEnabled Then
				TraceUtils.Trace_DataAccess(False, "BaseTable.Export on " + Me.TableDefinition.Name)
			End If
		End Try
	End Function

	''' <summary>
	''' Records are built from RecordClassName through its default constructor, so that name must be
	''' set before any query runs.
	''' </summary>
	Public Overridable Function CreateRecord() As IRecord Implements ITable.CreateRecord
		Return CreateRecordInstance()
	End Function

	''' <summary>
	''' Creates a new instance of the record class.
	''' </summary>
	''' <returns>The record instance.</returns>
	''' <remarks>We had to call this method to avoid infinite recursion.</remarks>
	Private Function CreateRecordInstance() As IRecord
		Try
			Dim cons As ConstructorInfo = Me.RecordClassDefaultConstructor
			' If the record class has no public parameterless constructor, cons is Nothing, and
			' the resulting error surfaces as "Unable to create record."
			Dim rr As Object = cons.Invoke(Nothing)

			Return CType(rr, IRecord)
		Catch ex As Exception
			Throw New Exception("Unable to create record.", ex)
		End Try
	End Function

	''' <summary>
	''' Given a type (which derives from the TableAccessBase, if not an exception gets thrown),
	''' return the object that carries the default constructor for that type
	''' </summary>
	''' <param name="t"></param>
	''' <returns></returns>
	Private Function GetDefaultConstructor(ByVal t As Type) As ConstructorInfo
		' Only a public parameterless constructor is found; otherwise this returns Nothing.
		Dim c As ConstructorInfo = t.GetConstructor(Type.EmptyTypes)

		Return c

	End Function

	''' <summary>
	''' Creates an empty record with the given temporary ID
	''' </summary>
	''' <param name="tempId">if Nothing, creates a temporary ID for you</param>
	''' <returns>The new record.</returns>
	Public Function CreateRecord(ByVal tempId As String) As IRecord Implements ITable.CreateRecord
		' Without a temporary id, each call gets a fresh GUID and so never matches a cached
		' record.
		If IsNothing(tempId) Then
			tempId = Guid.NewGuid.ToString
		End If ' need to set a temporary ID for the guy

		' Check to see if we have already added a record to the cache
		' if so, lets return it and not add a new record to the cache
		' asp.net sometimes dups the event handllers and if we end up
		' adding multiple new records to the cache with the same tempid
		' (due to problems with asp.net in GDS scenarios) we can end up
		' corrupting the queries
		Dim trans As SqlTransaction = SqlTransaction.GetExistingTransaction
		Dim cachekey As RecordCacheHashKey
		If Not IsNothing(trans) Then
			' With throwOnError False, an unknown RecordClassName yields Nothing here instead of
			' throwing.
			cachekey = New RecordCacheHashKey(True, Not (TypeOf Me Is IPrimaryKeyTable), System.Type.GetType(Me.RecordClassName, False, True), Nothing, tempId)
			' The same tempId within one transaction returns the record already created for it, so
			' repeated handlers do not add duplicate new records.
			Dim rec As IRecord = trans.GetCachedRecord(cachekey)
			If Not IsNothing(rec) Then
				Return rec
			End If
		End If

		Dim r As IRecord = CreateRecord()

		If TypeOf r Is ICacheableRecord Then
			' the record now has a key value, AND the entire value array has nulls.
			' next, see if the transaction thinks that this new record is already known;
			' if so, don't bother.  Otherwise, cache it right now.
			Dim cacheable As ICacheableRecord = CType(r, ICacheableRecord)
			' The key can only be compared once the record carries its virtual id. The key the
			' record produces may differ from the one built above.
			cacheable.VirtualID = tempId
			cacheable.IsWritable = True

			' no need to plant it into the transaction if there isn't a transaction.
			If Not IsNothing(trans) Then
				' If the temp ID has changed, generate a new cachekey and check to see if it
				' is in the cache already (possible in the samewindow urls)
				If Not cachekey.Equals(cacheable.GetCacheHashKey) Then
					cachekey = cacheable.GetCacheHashKey
					If Not IsNothing(trans.GetCachedRecord(cachekey)) Then
						' The record just built is marked invalid, and the instance already cached
						' under the same key is returned.
						cacheable.IsValid = False
						cacheable = CType(trans.GetCachedRecord(cachekey), BaseRecord)
						Return cacheable
					End If
				End If
				' If caching is refused, the Finally empties the new record only after the cached
				' one has been fetched for return.
				If Not trans.CacheRecord(cacheable, False, True, Me) Then
					Try
						Dim cached As ICacheableRecord = trans.GetCachedRecord(cachekey)
						Return cached
					Finally
						' just got dumped into the cache - don't bother with it
						cacheable.RecordValue = Nothing
						cacheable.IsSaved = False
						cacheable.IsExistsInDatabase = False
						cacheable.IsWritable = False
						cacheable.IsValid = False
					End Try
				End If
			End If
		End If

		' Done
		Return r
	End Function

	''' <summary>
	''' Constructs an empty filter, fills it with the user selection, and retrieves
	''' all the records that match that filtration.  This code gets called ONLY
	''' after the checking for permission against the entire table gets done.
	''' </summary>
	''' <param name="filter">the filter selecting what records to delete</param>
	Public Overridable Sub DeleteRecords(ByVal filter As BaseFilter) Implements ITable.DeleteRecords
		' Check to see if we have an explicit permission that we can
		' delete records from this table.
		If Not Me.TableDefinition.IsAllowsRecordDeletion() Then
			' The permission check runs before the transaction check, so a table that forbids
			' deletion always reports that error first.
			Throw New InvalidOperationException(RU.GetErrMsg_TableDoesNotAllowRecordDeletion(Me.TableDefinition))
		End If

		' Deletion requires a transaction opened by the caller; this method never creates one.
		If IsNothing(SqlTransaction.GetExistingTransaction) Then
			Throw New InvalidOperationException("DeleteRecords() called with no surrounding SqlTransaction boundary.")
		End If

		' Combine the inner filter with this filter.
		Dim combinedFilter As BaseFilter = PrepareFinalFilter(filter)

		Try
			If TraceUtils.IsTraceEnabled Then
				TraceUtils.Trace_DataAccess(True, "BaseTable.DeleteRecords on " + Me.TableDefinition.Name)
			End If

			' delete all the records
			Dim count As Int32
			' All matching rows are deleted in one call, from offset 0 with MAX_BATCH_SIZE rows.
			' The deleted count is not returned.
			Me.DataAdapter.DeleteRecords(Me.TableDefinition, combinedFilter, Nothing, 0, BaseTable.MAX_BATCH_SIZE, count)
		Finally
			If TraceUtils.IsTraceEnabled Then
				TraceUtils.Trace_DataAccess(False, "BaseTable.DeleteRecords on " + Me.TableDefinition.Name)
			End If
		End Try
	End Sub

	''' <summary>
	''' The records that match the join and filter, grouped and sorted, all columns selected.
	''' </summary>
	Public Overridable Function GetRecordList(ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal orderBy As OrderBy, _
	 ByVal pageIndex As Int32, ByVal pageSize As Int32, ByRef totalRows As Int32) As ArrayList Implements ITable.GetRecordList
		Dim allColumnsSortable As Boolean = True
		Dim selectCol As New SqlBuilderColumnSelection(False, False)
		For Each col As BaseColumn In Me.TableDefinition.ColumnList
			selectCol.AddColumn(col, SqlBuilderColumnOperation.OperationType.None)
			If allColumnsSortable Then
				allColumnsSortable = col.IsValuesSortable(DataAdapter.AdapterMetaData)
			End If
		Next col
		Dim workingSelectCol As SqlBuilderColumnSelection = CType(selectCol.Clone, SqlBuilderColumnSelection)
		Dim distinctSelectCol As SqlBuilderColumnSelection = CType(selectCol.Clone, SqlBuilderColumnSelection)
		distinctSelectCol.IsDistinct = allColumnsSortable

		Return GetRecordList(selectCol, workingSelectCol, distinctSelectCol, join, filter, groupBy, orderBy, pageIndex, pageSize, totalRows, False)
	End Function

	''' <summary>
	''' The records with the given key that also match the join and filter.
	''' </summary>
	Public Overridable Function GetRecordList(ByVal id As KeyValue, ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal orderBy As OrderBy, _
	 ByVal pageIndex As Int32, ByVal pageSize As Int32, Optional ByRef totalRows As Int32 = 0) As ArrayList Implements ITable.GetRecordList
		If IsNothing(id) Then Throw New ArgumentNullException("id")
		Return GetRecordList(New KeyValue() {id}, join, filter, groupBy, orderBy, pageIndex, pageSize, totalRows)
	End Function

	''' <summary>
	''' The records with any of the given keys that also match the join and filter.
	''' </summary>
	Public Overridable Function GetRecordList(ByVal ids() As KeyValue, ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal orderBy As OrderBy, _
	 ByVal pageIndex As Int32, ByVal pageSize As Int32, ByRef totalRows As Int32) As ArrayList Implements ITable.GetRecordList
		If IsNothing(ids) Then Throw New ArgumentNullException("ids")
		If ids.Length < 1 Then Throw New ArgumentException("ids.length = 0", "ids")

		Dim keyCompound As New CompoundFilter(CompoundFilter.CompoundingOperators.Or_Operator)
		For Each id As KeyValue In ids
			If IsNothing(id) Then Throw New ArgumentException("One or more KeyValue items in the ids array is Nothing.", "ids")
			keyCompound.AddFilter(Me.CreateSubFilterForPrimaryKeyValue(id))
		Next
		Dim completeCompound As New CompoundFilter(CompoundFilter.CompoundingOperators.And_Operator)
		completeCompound.AddFilter(keyCompound)
		If Not IsNothing(filter) Then
			completeCompound.AddFilter(filter)
		End If

		Return GetRecordList(join, completeCompound, groupBy, orderBy, pageIndex, pageSize, totalRows)
	End Function

	Public Function PrepareFinalFilter(ByVal filter As BaseFilter) As BaseFilter
		' InnerFilter is always ANDed in, so no caller filter can widen the rows this table access
		' reaches.
		Dim fs As BaseFilter = BaseFilter.CombineFilters(CompoundFilter.CompoundingOperators.And_Operator, Me.InnerFilter, filter)

		' When the combination yields Nothing, Nothing is passed on as the filter.
		If Not fs Is Nothing Then
			Dim combinedFilter As BaseFilter = fs.Resolve()
			Return combinedFilter
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' This function returns a unique table alias name if the table is virtual.
	''' If the table is real, then it returns the table alias name.
	''' </summary>
	''' <param name="col"></param>
	''' <returns></returns>
	''' <remarks>Since in SQL query, the select list can have same column 
	''' in two different virtual tables, this code is to uniquify a column 
	''' and its table. Note that this function is not used for physical tables.
	''' </remarks>
	Public Shared Function GetUniqueTableAlias(ByVal col As BaseColumn) As String
		Dim tableAlias As String = col.InternalName

		' get the alias name, in case of virtual tables, it is unique for each table
		If col.TableDefinition.TableType = TableDefinition.TableTypes.Virtual Then
			' Virtual tables are aliased by column position, so the third column becomes
			' ISD_UNIQUE_TABLE_ALIAS_2. A column missing from ColumnList gets index -1.
			tableAlias = String.Format(UniqueTableAlias, col.TableDefinition.ColumnList.IndexOf(col))
		End If

		Return tableAlias
	End Function
End Class

End Namespace
