' Loads, inserts, updates and deletes single table rows, and runs list, drill-down, export and
' statistics queries. It does this by calling stored procedures whose names are built from
' applicationName, the table name and a fixed suffix. Every call runs on the connection and ADO
' transaction taken from the current SqlTransaction, and instances are cached in that transaction
' under string hash keys. Fetching a row builds a fresh instance through NewInstance, fills its
' columnValues array from a reader and caches it. CreateRecord, GetRecord and SetID then move an
' object from a temporary key to its real primary key, which changes its hash key. Write calls
' open the ADO transaction with True and read calls with False.
Imports System
Imports System.Collections
Imports System.Text
Imports System.Data
Imports System.Data.SqlTypes
Imports GalvaVik.Base.Utils

Namespace GalvaVik.Base.Data.SqlProvider
Public MustInherit Class SqlTableAccess
    Inherits SqlBaseTableAccess

    ' Dynamically generated code calls these variables directly

    Public tableProperties As TableDefinition
    ''' <summary>
    ''' Together with the table name, it forms the stored procedure name, "p" + applicationName +
    ''' table name + suffix; for example, "Shop" and table "Order Items" give "pShopOrder_ItemsAdd"
    ''' for inserts.
    ''' </summary>
    Public applicationName As String
    ''' <summary>
    ''' Name passed to the current transaction's GetADOConnectionByName, so it selects which
    ''' database connection every stored procedure call in this class runs on.
    ''' </summary>
    Public connectionName As String


    ' Needed for all SqlTableAccess objects

    Protected primaryKeyValue As KeyValue
    ''' <summary>
    ''' Client-side key given to an unsaved record by CreateRecord(tempId); while it is set,
    ''' GetHashKey builds a virtual ("V") key from it, and SetID clears it as soon as a real primary
    ''' key can be built from the column values.
    ''' </summary>
    Protected temporaryPrimaryKey As String

    ' Needed if you load table properties

    Protected columnValues() As Object
    ''' <summary>
    ''' Parallel to columnValues and to tableProperties.ColumnList (GetColumnIndexByName returns the
    ''' ColumnList position); CreateRecord uses it to tell a column never set from one explicitly
    ''' set to Nothing, and GetRecord resets every entry to False.
    ''' </summary>
    Protected columnChanged() As Boolean

    ' Needed for CheckSum

    Protected checkSumValue As CheckSumValue


    ' Functions that must be overridden

    Public MustOverride Function NewInstance() As SqlTableAccess


    ' Used only internally by framework

    Public Shared Function CreateInstance(ByVal typeName As String) As SqlTableAccess
        ' Resolves the type by name, case-insensitively, throwing if the name cannot be found; the
        ' type needs a public parameterless constructor, since that is the only constructor looked
        ' up and invoked.
        Dim instanceType As Type
        Dim obj As Object

        instanceType = Type.GetType(typeName, True, True)
        obj = instanceType.GetConstructor(Type.EmptyTypes).Invoke(Nothing)

        ' An object of an unrelated type is rejected here with a generic exception rather than a
        ' cast failure.
        If Not IsNothing(obj) AndAlso TypeOf obj Is SqlTableAccess Then
            Return CType(obj, SqlTableAccess)
        Else
            Throw New Exception("Unable to create SqlTableAccess instance.")
        End If
    End Function


    ' Internal Use Functions (identical for all tables so no need to be overriden)

    Private Function ToPrimaryKey(ByVal keyString As String) As KeyValue
        ' A string starting with "<key" is parsed as an XML key; any other string is taken as the
        ' raw value of a single-column primary key.
        If keyString.StartsWith("<key") Then
            Return KeyValue.XmlToKey(keyString)
        Else
            Dim keyName As String
            Dim column As BaseColumn
            Dim key As KeyValue

            ' A plain string cannot be split among several key columns, so a table with no primary
            ' key or a composite primary key rejects non-XML key strings.
            If IsNothing(tableProperties.PrimaryKey) OrElse tableProperties.PrimaryKey.Columns.Count <> 1 Then
                Dim formatStr As String = "Error in {0}.ToPrimaryKey(). Invalid key value."
                Dim errStr As String = String.Format(formatStr, Me.GetType.ToString())
                Throw New Exception(errStr)
            End If
            column = CType(tableProperties.PrimaryKey.Columns(0), BaseColumn)
            key = New KeyValue()
            key.AddElement(column.InternalName, keyString)
            Return key
        End If
    End Function

    ''' <summary>
    ''' Called by MakeObjects with the checksum read from the last result column and by GetRecord
    ''' with the value copied from the freshly loaded object; UpdateRecord later sends it as the
    ''' previous concurrency value.
    ''' </summary>
    Public Sub SetCheckSum(ByVal cksum As CheckSumValue)
        checkSumValue = cksum
    End Sub

    ''' <summary>
    ''' An invalidated object that still has a key reloads from the database first, so the checksum
    ''' returned matches the stored row rather than a stale one.
    ''' </summary>
    Public Overrides Function GetCheckSum() As CheckSumValue
        If Not IsValid And Not IsNothing(primaryKeyValue) Then
            GetRecord()
        End If

        Return checkSumValue
    End Function


    ' Needed if you do not load all the table properties

    Protected Sub SetID()
        ' Runs only while no real key is set and the table has a primary key; each key column with
        ' a non-Nothing value becomes one key element, so for a composite key (OrderId=7,
        ' Line=Nothing) the key holds only OrderId.
        If IsNothing(primaryKeyValue) AndAlso Not tableProperties.PrimaryKey Is Nothing Then
            Dim column As BaseColumn
            Dim key As KeyValue
            Dim value As Object
            Dim allNull As Boolean = True

            key = New KeyValue()

            For Each column In tableProperties.PrimaryKey.Columns
                value = columnValues(GetColumnIndexByName(column.InternalName))
                If value IsNot Nothing Then
                    key.AddElement(column, column.ParseDatabaseValue(value))
                    allNull = False
                End If
            Next

            ' If every key column is still Nothing, the object keeps its temporary key and its
            ' virtual hash key; otherwise the temporary key is dropped, so GetHashKey switches to
            ' the real key.
            If Not allNull Then
                primaryKeyValue = key
                temporaryPrimaryKey = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reloads an invalidated keyed object first; then, for an object in a transaction with no key
    ''' yet (for example, one just inserted whose identity came back in columnValues), derives the
    ''' key from the column values through SetID.
    ''' </summary>
    Public Overrides Function GetID() As KeyValue
        If Not IsValid And Not IsNothing(primaryKeyValue) Then
            GetRecord()
        End If

        If ParticipateInTransaction And IsNothing(primaryKeyValue) Then
            SetID()
        End If

        Return primaryKeyValue
    End Function

    ''' <summary>
    ''' Lazily loads the row when the object is not valid, so reading a value can trigger a database
    ''' call; the column must exist in ColumnList or GetColumnIndexByName throws.
    ''' </summary>
    Public Function GetColumnValue(ByVal column As BaseColumn) As Object
        Dim index As Integer

        If Not IsValid Then
            GetRecord()
        End If

        index = GetColumnIndexByName(column.InternalName)
        Return columnValues(index)
    End Function

    ''' <summary>
    ''' Marks the column changed only when the value really differs (using Equals on the new value,
    ''' or a Nothing check when clearing), so setting the same value twice does not dirty the
    ''' object.
    ''' </summary>
    Public Sub SetColumnValue(ByVal value As Object, ByVal column As BaseColumn)
        Dim index As Integer

        If Not IsWritable Then
            Throw New InvalidOperationException("The object is ReadOnly and cannot be modified.")
        End If

        index = GetColumnIndexByName(column.InternalName)

        If value IsNot Nothing Then
            If Not value.Equals(columnValues(index)) Then
                columnValues(index) = value
                IsDirty = True
                columnChanged(index) = True
            End If
        Else
            If columnValues(index) IsNot Nothing Then
                columnValues(index) = Nothing
                IsDirty = True
                columnChanged(index) = True
            End If
        End If

        ' IsDirty may already be True from an earlier change, so a dirty object in a transaction
        ' is re-registered with the cache on every call, even when this call changed nothing.
        If IsDirty = True AndAlso ParticipateInTransaction = True Then
            Dim transaction As SqlTransaction = GetExistingTransaction()
            transaction.CacheSqlBaseTableAccess(Me, False)
        End If
    End Sub

    ''' <summary>
    ''' Returns the cached object for this temporary id and type if one exists, so repeated calls
    ''' with the same tempId within one transaction yield the same writable object.
    ''' </summary>
    Public Overridable Function CreateRecord(ByVal tempId As String) As SqlTableAccess
        Dim transaction As SqlTransaction = GetExistingTransaction()
        ' Virtual, writable hash key; for example, tempId "tmp1" and a type whose name is
        ' "NS.Orders" give "tmp1NS.OrdersRWV".
        Dim hashKey As String = GetHashKey(tempId, Me.GetType(), True, True)

        Dim sqlTbl As SqlTableAccess = CType(transaction.GetCachedSqlBaseTableAccess(hashKey), SqlTableAccess)

        If IsNothing(sqlTbl) Then
            sqlTbl = NewInstance()

            sqlTbl.temporaryPrimaryKey = tempId

            ' Mark as writable
            sqlTbl.IsWritable = True

            ' With the temporary key and writable flag already set, the two keys under this
            ' class's GetHashKey can differ only in the type string, as when NewInstance returns a
            ' different class than Me; that class's cached object wins, and the new instance is
            ' marked invalid and discarded.
            If hashKey <> sqlTbl.GetHashKey() Then
                hashKey = sqlTbl.GetHashKey()
                If Not IsNothing(transaction.GetCachedSqlBaseTableAccess(hashKey)) Then
                    sqlTbl.IsValid = False
                    sqlTbl = CType(transaction.GetCachedSqlBaseTableAccess(hashKey), SqlTableAccess)
                    Return sqlTbl
                End If
            End If
            transaction.CacheSqlBaseTableAccess(sqlTbl, True)
        End If

        Return sqlTbl
    End Function

    ''' <summary>
    ''' Inserts this object's row through the "Add" procedure and returns its key; an object already
    ''' marked as existing in the database is not inserted again, and its current key is returned.
    ''' </summary>
    Public Overridable Function CreateRecord() As KeyValue
        Dim key As KeyValue

        If IsExistsInDatabase() = True Then
            ' No need to create record
            Return Me.GetID()
        End If

        ' Spaces in the table name become underscores, so "Order Items" produces a name ending in
        ' "Order_ItemsAdd".
        Dim procName As String = "p" + applicationName + tableProperties.Name.Replace(" ", "_") + "Add"

        Try
            Dim currentColumn, autoKeyColumn As BaseColumn
            Dim transaction As SqlTransaction
            Dim myConnection As IDbConnection
            Dim myTransaction As IDbTransaction
            Dim myCommand As IDbCommand

            myConnection = GetExistingTransaction().GetADOConnectionByName(connectionName)
            myTransaction = GetExistingTransaction().GetADOTransaction(myConnection, True)

            myCommand = SqlProvider.GetCommand(procName, myConnection)
            myCommand.Transaction = myTransaction
            myCommand.CommandType = CommandType.StoredProcedure

            Dim columnValue As Object
            Dim columnOutParameters As New ArrayList()
            Dim autoKeyParam As IDataParameter

            autoKeyColumn = Nothing
            For Each currentColumn In tableProperties.ColumnList
                Dim parameterName As String
                Dim parameterType As Object
                Dim param As IDataParameter
                Dim isAutoKey As Boolean = False

                ' If a column is a GUID type column primary key with a server-generated default value (NEWID())
                ' treat it like an autokey since we will read in the value in the output parameter.
                If currentColumn.IsPrimaryKeyElement AndAlso currentColumn.ColumnType = BaseColumn.ColumnTypes.Unique_Identifier _
                          AndAlso GalvaVik.Base.Utils.StringUtils.InvariantUCase(currentColumn.DatabaseDefaultValue) = "NEWID()" Then
                    ' A GUID primary key filled by a NEWID() default is read back like an
                    ' identity; only the last such column in ColumnList is remembered in
                    ' autoKeyColumn.
                    isAutoKey = True
                    autoKeyColumn = currentColumn
                End If

                ' Read-only-value columns get no input parameter at all, but an identity key
                ' column can still get an output parameter below.
                If Not currentColumn.IsValuesReadOnly Then
                    columnValue = columnValues(GetColumnIndexByName(currentColumn.InternalName))
                    Dim changed As Boolean = columnChanged(GetColumnIndexByName(currentColumn.InternalName))

                    ' Create the value parameter
                    parameterName = "@p_" + SqlBaseTableAccess.GetSqlParameterName(currentColumn)
                    parameterType = SqlProvider.GetParameterType(currentColumn.DbDataType, myConnection)
                    param = SqlProvider.GetParameter(parameterName, parameterType, myConnection)

                    ' If the column value was never set, use the column's default value if it has one;
                    ' otherwise pass in a NULL value for that column.
                    Dim cv As ColumnValue
                    ' Only a column never set and still Nothing falls back to the column's
                    ' default; a column explicitly set to Nothing stays NULL. The default applies
                    ' when formatting an empty ColumnValue yields non-empty text, which is then
                    ' converted to its database form.
                    If Not changed AndAlso IsNothing(columnValue) Then
                        cv = New ColumnValue(Nothing)
                        If (Len(currentColumn.FormatValue(cv)) > 0) Then
                            columnValue = currentColumn.ToDatabaseValue(cv)
                        End If
                    End If

                    ' Nothing maps to DBNull because a parameter whose Value is Nothing is not
                    ' sent as SQL NULL by ADO.NET.
                    If columnValue Is Nothing Then
                        param.Value = DBNull.Value
                    Else
                        param.Value = SqlProvider.GetParameterValue(parameterType, columnValue, myConnection)
                    End If
                    myCommand.Parameters.Add(param)
                End If

                ' If column is an identity column we need to pass an output variable so we can get back the generated value.
                If currentColumn.IsIdentity AndAlso currentColumn.IsPrimaryKeyElement Or isAutoKey Then
                    ' Create the value parameter
                    parameterName = "@p_" + SqlBaseTableAccess.GetSqlParameterName(currentColumn) + "_out"
                    ' An output parameter named "@p_<column>_out" is created for each identity
                    ' primary key column and for the NEWID() key, because And binds tighter than
                    ' Or in the condition above.
                    parameterType = SqlProvider.GetParameterType(currentColumn.DbDataType, myConnection)
                    param = SqlProvider.GetParameter(parameterName, parameterType, myConnection)

                    param.Direction = ParameterDirection.Output
                    columnOutParameters.Add(param)
                    myCommand.Parameters.Add(param)
                End If
            Next

            ' After execution, the output parameters hold the server-generated key values, which
            ' are copied into columnValues so that SetID can build the real key.
            myCommand.ExecuteNonQuery()

            ' Transfer out parameter value to internal storage
            If columnOutParameters.Count > 0 Then
                ' Walks ColumnList again in the same order as the first loop, so the nth matching
                ' column receives the nth output parameter, and stops once all of them are used.
                Dim index As Integer = 0
                For Each currentColumn In tableProperties.ColumnList
                    If currentColumn.IsIdentity AndAlso currentColumn.IsPrimaryKeyElement Or (Not IsNothing(autoKeyColumn) AndAlso currentColumn Is autoKeyColumn) Then
                        autoKeyParam = CType(columnOutParameters(index), IDataParameter)
                        ' A DBNull output leaves the column's existing value in place instead of
                        ' overwriting it with Nothing.
                        If autoKeyParam.Value IsNot DBNull.Value Then
                            columnValues(GetColumnIndexByName(currentColumn.InternalName)) = autoKeyParam.Value
                        End If
                        index = index + 1
                        If index >= columnOutParameters.Count Then
                            Exit For
                        End If
                    End If
                Next
            End If

            ' Mark some bits
            Me.IsWritable = True
            ' After a successful insert the object counts as a valid, clean, writable row that
            ' exists in the database.
            Me.IsValid = True
            Me.IsDirty = False
            Me.ParticipateInTransaction = True
            Me.IsExistsInDatabase = True

            ' Cached query lists are dropped because the new row may belong in any of them; the
            ' object is then re-cached as writable under its hash key.
            GetExistingTransaction().ClearCachedLists()
            transaction = GetExistingTransaction()
            transaction.CacheSqlBaseTableAccess(Me, True)

            ' GetID calls SetID, which turns the generated key values into primaryKeyValue and
            ' clears the temporary key.
            key = GetID()
        Catch e As Exception
            ' A failed insert leaves the object invalid, and the error is rethrown after
            ' conversion by SqlProvider.ConvertDBException.
            Me.IsValid = False
            Dim newException As Exception = SqlProvider.ConvertDBException(e, "Unable to create record. ")
            Throw newException
        End Try

        Return key
    End Function

    Protected Overrides Sub UpdateRecord()
        Dim procName As String = "p" + applicationName + tableProperties.Name.Replace(" ", "_") + "Update"

        Try


            Dim currentColumn As BaseColumn
            Dim myConnection As IDbConnection
            Dim myTransaction As IDbTransaction
            Dim myCommand As IDbCommand

            myConnection = GetExistingTransaction().GetADOConnectionByName(connectionName)
            myTransaction = GetExistingTransaction().GetADOTransaction(myConnection, True)

            myCommand = SqlProvider.GetCommand(procName, myConnection)
            myCommand.Transaction = myTransaction
            myCommand.CommandType = CommandType.StoredProcedure

            ' An object created with a temporary key has no primaryKeyValue until its key columns
            ' are known, so the key is derived from the column values first.
            If IsNothing(primaryKeyValue) Then
                SetID()
            End If
            SetPrimaryKeyParameters(primaryKeyValue, myCommand, myConnection)


            Dim columnValue As Object
            For Each currentColumn In tableProperties.ColumnList
                Dim parameterName As String
                Dim parameterType As Object
                Dim param As IDataParameter

                If Not currentColumn.IsIdentity AndAlso Not currentColumn.IsValuesReadOnly Then
                    columnValue = columnValues(GetColumnIndexByName(currentColumn.InternalName))

                    parameterName = "@p_" + SqlBaseTableAccess.GetSqlParameterName(currentColumn)
                    parameterType = SqlProvider.GetParameterType(currentColumn.DbDataType, myConnection)
                    param = SqlProvider.GetParameter(parameterName, parameterType, myConnection)

                    If (columnValue Is Nothing) Then
                        param.Value = DBNull.Value
                    Else
                        param.Value = SqlProvider.GetParameterValue(parameterType, columnValue, myConnection)
                    End If

                    myCommand.Parameters.Add(param)
                End If
            Next

            ' With a checksum defined, the procedure receives the checksum read with the row; "N"
            ' asks it to honour that value, and "Y" (no checksum known) forces the update.
            Dim useCheckSum As Boolean = Not IsNothing(tableProperties.CheckSum)
            If (useCheckSum) Then
                Dim currentHashVal As CheckSumValue = Me.GetCheckSum()
                Dim preConKey As IDataParameter = SqlProvider.GetParameter("@p_prevConValue", SqlDbType.NVarChar, myConnection)
                Dim force_update As IDataParameter = SqlProvider.GetParameter("@p_force_update", SqlDbType.Char, myConnection)

                If Not IsNothing(currentHashVal) Then
                    preConKey.Value = SqlProvider.GetParameterValue(SqlDbType.VarChar, currentHashVal.Value, myConnection)
                    force_update.Value = "N"
                Else
                    preConKey.Value = SqlProvider.GetParameterValue(SqlDbType.VarChar, DBNull.Value, myConnection)
                    force_update.Value = "Y"
                End If

                myCommand.Parameters.Add(preConKey)
                myCommand.Parameters.Add(force_update)
            End If

            myCommand.ExecuteNonQuery()

        Catch e As Exception
            Dim newException As Exception = SqlProvider.ConvertDBException(e, "Unable to update record. ")
            Throw newException
        End Try
    End Sub


    ''' <summary>
    ''' Deletes this object's own row; an object with no key, real or derivable, does nothing.
    ''' </summary>
    Public Sub DeleteRecord()
        Dim key As KeyValue = GetID()
        If Not IsNothing(key) Then
            DeleteRecord(key)
        End If
    End Sub

    ''' <summary>
    ''' Accepts either an XML key or a single-column key value, as ToPrimaryKey decides.
    ''' </summary>
    Public Sub DeleteRecord(ByVal keyString As String)
        Dim key As KeyValue = ToPrimaryKey(keyString)

        If Not IsNothing(key) Then
            DeleteRecord(key)
        End If
    End Sub

    ''' <summary>
    ''' Runs the "Delete" procedure with only the key parameters; the cache and this object's flags
    ''' are left unchanged.
    ''' </summary>
    Public Overridable Sub DeleteRecord(ByVal key As KeyValue)
        Dim procName As String = "p" + applicationName + tableProperties.Name.Replace(" ", "_") + "Delete"
        Try
            Dim myConnection As IDbConnection
            Dim myTransaction As IDbTransaction
            Dim myCommand As IDbCommand

            myConnection = GetExistingTransaction().GetADOConnectionByName(connectionName)
            myTransaction = GetExistingTransaction().GetADOTransaction(myConnection, True)

            myCommand = SqlProvider.GetCommand(procName, myConnection)
            myCommand.Transaction = myTransaction
            myCommand.CommandType = CommandType.StoredProcedure

            SetPrimaryKeyParameters(key, myCommand, myConnection)

            myCommand.ExecuteNonQuery()

        Catch e As Exception
            Dim newException As Exception = SqlProvider.ConvertDBException(e, "Unable to delete record. ")
            Throw newException
        End Try
    End Sub

    ''' <summary>
    ''' Reloads this object from the "Get" procedure using primaryKeyValue, so a key must already be
    ''' set.
    ''' </summary>
    Protected Overloads Overrides Sub GetRecord()
        Dim procName As String = "p" + applicationName + tableProperties.Name.Replace(" ", "_") + "Get"

        Dim reader As IDataReader = Nothing
        Try
            Dim current As Integer
            Dim myConnection As IDbConnection
            Dim myTransaction As IDbTransaction
            Dim myCommand As IDbCommand

            myConnection = GetExistingTransaction().GetADOConnectionByName(connectionName)
            myTransaction = GetExistingTransaction().GetADOTransaction(myConnection, False)

            myCommand = SqlProvider.GetCommand(procName, myConnection)
            myCommand.Transaction = myTransaction
            myCommand.CommandType = CommandType.StoredProcedure

            SetPrimaryKeyParameters(primaryKeyValue, myCommand, myConnection)
            ' SingleRow is used because at most one row is read for a key lookup.
            reader = myCommand.ExecuteReader(CommandBehavior.SingleResult Or CommandBehavior.SingleRow Or CommandBehavior.SequentialAccess)

            ' MakeObject builds a separate read-only instance, which it also caches, and returns
            ' Nothing when the reader has no row; dereferencing Nothing below then throws, and the
            ' catch reports it as "Unable to get record."
            Dim table As SqlTableAccess = MakeObject(reader, myConnection)

            ' Steal values
            columnValues = table.columnValues
            ' Takes over the loaded instance's columnValues array and checksum instead of copying
            ' values, so this object's earlier, unsaved values are replaced.
            SetCheckSum(table.GetCheckSum())

            ' Reset out variables (for our own convenience)
            For current = 0 To columnChanged.Length - 1
                ' Freshly loaded values count as unchanged, so a later CreateRecord treats unset
                ' columns correctly and no column appears edited.
                columnChanged(current) = False
            Next

            ' Mark some bits
            IsDirty = False
            ' Loading leaves IsWritable as it was; only the cached copy made by MakeObjects is
            ' read-only.
            IsValid = True
            ParticipateInTransaction = True
            IsExistsInDatabase = True


        Catch e As Exception
            Dim newException As Exception = SqlProvider.ConvertDBException(e, "Unable to get record. ")
            Throw newException
        Finally
            If (Not IsNothing(reader)) Then
                reader.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Converts the key string with ToPrimaryKey, so a composite key must be given as XML.
    ''' </summary>
    Public Overloads Function GetRecord(ByVal keyString As String, ByVal isWritable As Boolean) As SqlTableAccess
        Return GetRecord(ToPrimaryKey(keyString), isWritable)
    End Function

    Public Overloads Function GetRecord(ByVal key As KeyValue, ByVal isWritable As Boolean) As SqlTableAccess
        ' Returns the transaction's cached instance for this key, type and writable flag when
        ' there is one; read-only and writable copies of the same row are cached under different
        ' keys ("RO" versus "RW").
        Dim transaction As SqlTransaction = GetExistingTransaction()
        Dim hashKey As String = GetHashKey(key.ToString(), Me.GetType(), isWritable, False)

        Dim sqlTbl As SqlTableAccess = CType(transaction.GetCachedSqlBaseTableAccess(hashKey), SqlTableAccess)

        ' On a cache miss, a new instance is built, keyed and loaded; the trace records hit or
        ' miss only when tracing is enabled.
        If IsNothing(sqlTbl) Then
            If TraceUtils.IsTraceEnabled() Then
                TraceUtils.Trace_TransactionCacheAccess(False, String.Format("SqlTableAccess.GetRecord(KeyValue, {0})", isWritable))
            End If

            sqlTbl = NewInstance()
            sqlTbl.primaryKeyValue = key
            ' Mark as writable
            sqlTbl.IsWritable = isWritable
            ' Load table values from database.

            If hashKey <> sqlTbl.GetHashKey() Then
                ' If NewInstance returns another type, its hash key differs, and an object already
                ' cached under that key is returned unloaded instead of the new one.
                hashKey = sqlTbl.GetHashKey()
                If Not IsNothing(transaction.GetCachedSqlBaseTableAccess(hashKey)) Then
                    sqlTbl.IsValid = False
                    sqlTbl = CType(transaction.GetCachedSqlBaseTableAccess(hashKey), SqlTableAccess)
                    Return sqlTbl
                End If
            End If

            ' The loaded instance is not cached here; caching happens only through MakeObjects'
            ' read-only copy or later writes.
            sqlTbl.GetRecord()
        Else
            If TraceUtils.IsTraceEnabled() Then
                TraceUtils.Trace_TransactionCacheAccess(True, String.Format("SqlTableAccess.GetRecord(KeyValue, {0})", isWritable))
            End If
        End If

        Return sqlTbl
    End Function

    Protected Sub SetPrimaryKeyParameters(ByVal key As KeyValue, ByVal myCommand As IDbCommand, ByVal myConnection As IDbConnection)
        Dim idx As Integer

        For idx = 0 To key.Count() - 1
            Dim column As BaseColumn
            Dim value As ColumnValue
            Dim parameterName As String
            Dim parameterType As Object
            Dim param As IDataParameter

            column = tableProperties.ColumnList.GetByInternalName(key.ColumnName(idx))
            If (Not IsNothing(column)) Then
                parameterName = "@pk_" + SqlBaseTableAccess.GetSqlParameterName(column)
                parameterType = SqlProvider.GetParameterType(column.DbDataType, myConnection)
                param = SqlProvider.GetParameter(parameterName, parameterType, myConnection)

                ' The stored key value is parsed by the column and converted to its database form
                ' before becoming the parameter value.
                value = column.ParseValue(key.ColumnValue(idx))
                param.Value = SqlProvider.GetParameterValue(parameterType, column.ToDatabaseValue(value), myConnection)
                myCommand.Parameters.Add(param)
            End If
        Next
    End Sub


    ' -- This function retrieves all elements of the table list. --

    Public Overridable Function GetList(ByVal whereStr As String, ByVal sortStr As String, _
                                   ByVal pageNumber As Integer, ByVal batchSize As Integer) As ArrayList
        ' Same query without a join clause.
        Return GetList("", whereStr, sortStr, pageNumber, batchSize)
    End Function


    Public Overridable Function GetList(ByVal joinStr As String, ByVal whereStr As String, _
                                        ByVal sortStr As String, ByVal pageNumber As Integer, _
                                        ByVal batchSize As Integer) As ArrayList
        Dim cachedList As ArrayList
        Dim returnList As ArrayList
        ' The cache key covers type, join, where, sort, page and batch, so any difference in these
        ' runs a new query; CreateRecord clears these cached lists after an insert.
        Dim hash As String = GetHashKey(Me.GetType(), joinStr, whereStr, sortStr, pageNumber, batchSize)
        cachedList = GetExistingTransaction().GetCachedList(hash)
        If Not IsNothing(cachedList) Then
            If TraceUtils.IsTraceEnabled() Then
                TraceUtils.Trace_TransactionCacheAccess(True, "SqlTableAccess.GetList")
            End If
            ' A clone is returned so callers cannot change the cached list itself; the clone is
            ' shallow, so its row objects are still shared with the cache.
            Return CType(cachedList.Clone(), ArrayList)
        Else
            If TraceUtils.IsTraceEnabled() Then
                TraceUtils.Trace_TransactionCacheAccess(False, "SqlTableAccess.GetList")
            End If
        End If

        Dim procName As String = "p" + applicationName + tableProperties.Name.Replace(" ", "_") + "GetList"
        Dim reader As IDataReader = Nothing
        Try
            Dim myConnection As IDbConnection
            Dim myTransaction As IDbTransaction
            Dim myCommand As IDbCommand

            myConnection = GetExistingTransaction().GetADOConnectionByName(connectionName)
            myTransaction = GetExistingTransaction().GetADOTransaction(myConnection, False)

            myCommand = SqlProvider.GetCommand(procName, myConnection)
            myCommand.Transaction = myTransaction
            myCommand.CommandType = CommandType.StoredProcedure

            Dim joinStrParam As IDataParameter = SqlProvider.GetParameter("@p_join_str", SqlDbType.NVarChar, myConnection)
            ' Empty or Nothing strings are sent as NULL; IIf evaluates both branches, which is
            ' harmless here because the branches are plain values.
            joinStrParam.Value = IIf(IsNothing(joinStr) OrElse joinStr.Length = 0, DBNull.Value, joinStr)
            myCommand.Parameters.Add(joinStrParam)

            Dim whereParam As IDataParameter = SqlProvider.GetParameter("@p_where_str", SqlDbType.NVarChar, myConnection)
            whereParam.Value = IIf(IsNothing(whereStr) OrElse whereStr.Length = 0, DBNull.Value, whereStr)
            myCommand.Parameters.Add(whereParam)

            Dim orderbyParam As IDataParameter = SqlProvider.GetParameter("@p_sort_str", SqlDbType.NVarChar, myConnection)
            orderbyParam.Value = IIf(IsNothing(sortStr) OrElse sortStr.Length = 0, DBNull.Value, sortStr)
            myCommand.Parameters.Add(orderbyParam)

            Dim pageNumberParam As IDataParameter = SqlProvider.GetParameter("@p_page_number", SqlDbType.Int, myConnection)
            pageNumberParam.Value = pageNumber
            myCommand.Parameters.Add(pageNumberParam)

            Dim batchSizeParam As IDataParameter = SqlProvider.GetParameter("@p_batch_size", SqlDbType.Int, myConnection)
            batchSizeParam.Value = batchSize
            myCommand.Parameters.Add(batchSizeParam)

            Dim totalItems As Integer

            ' With batchSize below 1 only the count result is read, so SingleResult prevents
            ' further result sets.
            If batchSize < 1 Then
                reader = myCommand.ExecuteReader(CommandBehavior.SingleResult Or CommandBehavior.SequentialAccess)
            Else
                reader = myCommand.ExecuteReader(CommandBehavior.SequentialAccess)
            End If

            ' The first result set holds the total matching row count in its first column; the
            ' rows for the requested page follow as a second result set.
            reader.Read()
            totalItems = reader.GetInt32(0)

            ' Capacity leaves room for up to batchSize rows plus the count string; for example,
            ' batchSize 10 and totalItems 3 give capacity 4.
            Dim resultList As ArrayList = New ArrayList(Math.Min(batchSize, totalItems) + 1)

            Dim currentTx As SqlTransaction = GetExistingTransaction()

            If batchSize >= 1 Then
                reader.NextResult()
                MakeObjects(reader, myConnection, resultList, Integer.MaxValue)
            End If

            ' The total count is appended as a string after the row objects, so callers read it
            ' from the last element; with batchSize 0 the list holds only this string.
            resultList.Add(totalItems.ToString())
            resultList.TrimToSize()
            ' The list is cached before cloning, and every row in it was already cached
            ' individually by MakeObjects.
            currentTx.CacheList(hash, resultList, False, False)
            returnList = CType(resultList.Clone(), ArrayList)

        Catch e As Exception
            Dim newException As Exception = SqlProvider.ConvertDBException(e, "Unable to get record list. ")
            Throw newException
        Finally
            If Not reader Is Nothing Then
                reader.Close()
            End If
        End Try
        Return returnList
    End Function


    ''' <summary>
    ''' Passes Nothing as the join clause; because Len(Nothing) is 0, it is sent as NULL.
    ''' </summary>
    Public Function DrillDown(ByVal selectCol As BaseColumn, ByVal selectStr As String, ByVal whereStr As String, _
                              ByVal sortStr As String, ByVal pageIndex As Integer, ByVal pageSize As Integer, _
                              Optional ByRef totalItems As Integer = 0) As ArrayList


        Return DrillDown(selectCol, selectStr, Nothing, whereStr, sortStr, pageIndex, pageSize, totalItems)

    End Function


    Public Overridable Function DrillDown(ByVal selectCol As BaseColumn, ByVal selectStr As String, ByVal joinStr As String, _
                                          ByVal whereStr As String, ByVal sortStr As String, _
                                          ByVal pageIndex As Integer, ByVal pageSize As Integer, _
                                          Optional ByRef totalItems As Integer = 0) As ArrayList

        ' Any failure while testing for the prefix (such as a Nothing selectStr) is swallowed, so
        ' distinct stays False.
        Dim distinct As Boolean = False
        Try
            ' We handle DISTINCT selectStr
            If StringUtils.InvariantUCase(selectStr).StartsWith("DISTINCT ") Then
                ' A case-insensitive "DISTINCT " prefix is removed from the select text and sent
                ' separately as "@p_is_distinct"; for example, "distinct City" becomes "City" with
                ' distinct True.
                selectStr = selectStr.Substring("DISTINCT ".Length)
                distinct = True
            End If
        Catch e As Exception
        End Try
        Dim selectStrB As String = Nothing
        ' With DISTINCT, SQL Server requires the ORDER BY items to appear in the select list, so
        ' the sort's column identifiers are sent as an extra select string, "@p_select_str_b".
        If distinct AndAlso Len(Trim(sortStr)) > 0 Then
            Dim orderbyList() As String = SqlDynamicTableAccess.ExtractColumnIdentifiersFromOrderByClause(sortStr)
            selectStrB = Join(orderbyList, ", ")
        End If

        Dim procName As String = "p" + applicationName + tableProperties.Name.Replace(" ", "_") + "DrillDown"
        Dim reader As IDataReader = Nothing
        Try
            Dim myConnection As IDbConnection
            Dim myTransaction As IDbTransaction
            Dim myCommand As IDbCommand

            myConnection = GetExistingTransaction().GetADOConnectionByName(connectionName)
            myTransaction = GetExistingTransaction().GetADOTransaction(myConnection, False)

            myCommand = SqlProvider.GetCommand(procName, myConnection)
            myCommand.Transaction = myTransaction
            myCommand.CommandType = CommandType.StoredProcedure

            Dim selectStrParam As IDataParameter = SqlProvider.GetParameter("@p_select_str", SqlDbType.NVarChar, myConnection)
            ' Len of Nothing is 0 in Visual Basic, so both Nothing and "" are sent as NULL.
            selectStrParam.Value = IIf(Len(selectStr) = 0, DBNull.Value, selectStr)
            myCommand.Parameters.Add(selectStrParam)

            Dim distinctParam As IDataParameter = SqlProvider.GetParameter("@p_is_distinct", SqlDbType.Int, myConnection)
            distinctParam.Value = IIf(distinct, 1, 0)
            myCommand.Parameters.Add(distinctParam)

            Dim selectStrParamB As IDataParameter = SqlProvider.GetParameter("@p_select_str_b", SqlDbType.NVarChar, myConnection)
            selectStrParamB.Value = IIf(Len(selectStrB) = 0, DBNull.Value, selectStrB)
            myCommand.Parameters.Add(selectStrParamB)

            Dim joinStrParam As IDataParameter = SqlProvider.GetParameter("@p_join_str", SqlDbType.NVarChar, myConnection)
            joinStrParam.Value = IIf(Len(joinStr) = 0, DBNull.Value, joinStr)
            myCommand.Parameters.Add(joinStrParam)

            Dim whereParam As IDataParameter = SqlProvider.GetParameter("@p_where_str", SqlDbType.NVarChar, myConnection)
            whereParam.Value = IIf(Len(whereStr) = 0, DBNull.Value, whereStr)
            myCommand.Parameters.Add(whereParam)

            Dim orderbyParam As IDataParameter = SqlProvider.GetParameter("@p_sort_str", SqlDbType.NVarChar, myConnection)
            orderbyParam.Value = IIf(Len(sortStr) = 0, DBNull.Value, sortStr)
            myCommand.Parameters.Add(orderbyParam)

            Dim pageNumberParam As IDataParameter = SqlProvider.GetParameter("@p_page_number", SqlDbType.Int, myConnection)
            ' pageIndex is zero-based here, while the procedure takes a one-based page number, so
            ' index 0 requests page 1.
            pageNumberParam.Value = pageIndex + 1
            myCommand.Parameters.Add(pageNumberParam)

            Dim batchSizeParam As IDataParameter = SqlProvider.GetParameter("@p_batch_size", SqlDbType.Int, myConnection)
            batchSizeParam.Value = pageSize
            myCommand.Parameters.Add(batchSizeParam)
            If pageSize < 1 Then
                reader = myCommand.ExecuteReader(CommandBehavior.SingleResult Or CommandBehavior.SequentialAccess)
            Else
                reader = myCommand.ExecuteReader(CommandBehavior.SequentialAccess)
            End If
            reader.Read()
            ' totalItems is ByRef, so the count from the first result set reaches the caller even
            ' though only display strings are returned.
            totalItems = reader.GetInt32(0)
            ' Rows are read only when pageSize is at least 1; otherwise the list comes back empty,
            ' with just the count set.
            Dim resultList As New ArrayList(Math.Min(pageSize, totalItems))
            If pageSize >= 1 Then
                reader.NextResult()
                Dim value As Object
                Dim displayVal As String
                While (reader.Read())
                    value = reader.GetValue(0)
                    If IsDBNull(value) Then
                        value = Nothing
                    End If
                    Try
                        ' Each row's first column is parsed and then formatted by selectCol, so
                        ' the list holds display text rather than raw values.
                        Dim cv As ColumnValue = selectCol.ParseDatabaseValue(value)
                        If IsNothing(cv) Then
                            displayVal = Nothing
                        Else
                            displayVal = selectCol.FormatValue(cv)
                        End If
                    Catch ex As Exception
                        ' If parsing or formatting throws, the raw value is cast to a string
                        ' instead; an exception from that cast is not caught here and fails the
                        ' whole call.
                        displayVal = CType(value, String)
                    End Try
                    If Not IsNothing(displayVal) Then
                        ' We intentionally ignore errors in parse or format above
                        ' We will still put a row in the resultList, although a blank row
                        resultList.Add(displayVal)
                    Else
                        ' A row whose value is NULL or cannot be formatted still takes one slot,
                        ' so list positions stay aligned with the returned rows.
                        resultList.Add("")
                    End If
                End While
            End If
            resultList.TrimToSize()
            Return resultList
        Catch e As Exception
            Dim newException As Exception = SqlProvider.ConvertDBException(e, "Unable to get column values. ")
            Throw newException
        Finally
            If Not reader Is Nothing Then
                reader.Close()
            End If
        End Try
    End Function


    Public Overridable Function DeleteRecords(ByVal whereStr As String) As Integer
        Dim procName As String = "p" + applicationName + tableProperties.Name.Replace(" ", "_") + "DeleteRecords"
        Try
            Dim myConnection As IDbConnection
            Dim myTransaction As IDbTransaction
            Dim myCommand As IDbCommand

            myConnection = GetExistingTransaction().GetADOConnectionByName(connectionName)
            myTransaction = GetExistingTransaction().GetADOTransaction(myConnection, True)

            myCommand = SqlProvider.GetCommand(procName, myConnection)
            myCommand.Transaction = myTransaction
            myCommand.CommandType = CommandType.StoredProcedure

            Dim whereParam As IDataParameter = SqlProvider.GetParameter("@p_where_str", SqlDbType.NVarChar, myConnection)
            whereParam.Value = IIf(IsNothing(whereStr) OrElse whereStr.Length = 0, DBNull.Value, whereStr)
            myCommand.Parameters.Add(whereParam)

            Dim resultParam As IDataParameter = SqlProvider.GetParameter("@p_num_deleted", SqlDbType.Int, myConnection)
            resultParam.Direction = ParameterDirection.Output
            myCommand.Parameters.Add(resultParam)

            myCommand.ExecuteNonQuery()

            ' Cached lists and cached objects are left unchanged after this bulk delete.
            Return CType(resultParam.Value, Integer)

        Catch e As Exception
            Dim newException As Exception = SqlProvider.ConvertDBException(e, "Unable to delete records. ")
            Throw newException
        End Try
    End Function


    Public Overridable Function Export(ByVal titleStr As String, ByVal selectStr As String, ByVal joinStr As String, ByVal whereStr As String) As ArrayList
        Dim procName As String = "p" + applicationName + tableProperties.Name.Replace(" ", "_") + "Export"
        Dim reader As IDataReader = Nothing
        Try
            Dim myConnection As IDbConnection
            Dim myTransaction As IDbTransaction
            Dim myCommand As IDbCommand

            myConnection = GetExistingTransaction().GetADOConnectionByName(connectionName)
            myTransaction = GetExistingTransaction().GetADOTransaction(myConnection, False)

            myCommand = SqlProvider.GetCommand(procName, myConnection)
            myCommand.Transaction = myTransaction
            myCommand.CommandType = CommandType.StoredProcedure

            Dim titleStrParm As IDataParameter = SqlProvider.GetParameter("@p_title_str", SqlDbType.NVarChar, myConnection)
            titleStrParm.Value = IIf(IsNothing(titleStr) OrElse titleStr.Length = 0, DBNull.Value, titleStr)
            myCommand.Parameters.Add(titleStrParm)

            Dim selectStrParam As IDataParameter = SqlProvider.GetParameter("@p_select_str", SqlDbType.NVarChar, myConnection)
            selectStrParam.Value = IIf(IsNothing(selectStr) OrElse selectStr.Length = 0, DBNull.Value, selectStr)
            myCommand.Parameters.Add(selectStrParam)

            Dim joinStrParam As IDataParameter = SqlProvider.GetParameter("@p_join_str", SqlDbType.NVarChar, myConnection)
            joinStrParam.Value = IIf(IsNothing(joinStr) OrElse joinStr.Length = 0, DBNull.Value, joinStr)
            myCommand.Parameters.Add(joinStrParam)

            Dim whereParam As IDataParameter = SqlProvider.GetParameter("@p_where_str", SqlDbType.NVarChar, myConnection)
            whereParam.Value = IIf(IsNothing(whereStr) OrElse whereStr.Length = 0, DBNull.Value, whereStr)
            myCommand.Parameters.Add(whereParam)

            Dim exportCountParam As IDataParameter = SqlProvider.GetParameter("@p_num_exported", SqlDbType.Int, myConnection)
            exportCountParam.Direction = ParameterDirection.Output
            myCommand.Parameters.Add(exportCountParam)

            reader = myCommand.ExecuteReader(CommandBehavior.SingleResult Or CommandBehavior.SequentialAccess)

            Dim result As ArrayList = New ArrayList(2)
            Dim exportResult As New System.Text.StringBuilder()

            While (reader.Read())
                exportResult.Append(reader(0))
            End While
            ' Output parameter values become readable only after the data reader is closed, so the
            ' reader is closed before "@p_num_exported" is read.
            reader.Close()

            result.Add(exportCountParam.Value)
            result.Add(exportResult.ToString())
            Return result

        Catch e As Exception
            Dim newException As Exception = SqlProvider.ConvertDBException(e, "Unable to Export records. ")
            Throw newException
        Finally
            ' The reader may already have been closed above, so it is closed here only if still
            ' open.
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the first column of the procedure's single row as a string, or "" when there is no
    ''' row or the value is NULL.
    ''' </summary>
    Public Overridable Function GetStats(ByVal selectStr As String, ByVal joinStr As String, ByVal whereStr As String, ByVal sortStr As String, _
                               ByVal pageNumber As Integer, ByVal batchSize As Integer) As String
        Dim procName As String = "p" + applicationName + tableProperties.Name.Replace(" ", "_") + "GetStats"
        Dim reader As IDataReader = Nothing
        Try
            Dim myConnection As IDbConnection
            Dim myTransaction As IDbTransaction
            Dim myCommand As IDbCommand

            myConnection = GetExistingTransaction().GetADOConnectionByName(connectionName)
            myTransaction = GetExistingTransaction().GetADOTransaction(myConnection, False)

            myCommand = SqlProvider.GetCommand(procName, myConnection)
            myCommand.Transaction = myTransaction
            myCommand.CommandType = CommandType.StoredProcedure

            Dim selectStrParam As IDataParameter = SqlProvider.GetParameter("@p_select_str", SqlDbType.NVarChar, myConnection)
            selectStrParam.Value = IIf(IsNothing(selectStr) OrElse selectStr.Length = 0, DBNull.Value, selectStr)
            myCommand.Parameters.Add(selectStrParam)

            Dim joinStrParam As IDataParameter = SqlProvider.GetParameter("@p_join_str", SqlDbType.NVarChar, myConnection)
            joinStrParam.Value = IIf(IsNothing(joinStr) OrElse joinStr.Length = 0, DBNull.Value, joinStr)
            myCommand.Parameters.Add(joinStrParam)

            Dim whereParam As IDataParameter = SqlProvider.GetParameter("@p_where_str", SqlDbType.NVarChar, myConnection)
            whereParam.Value = IIf(IsNothing(whereStr) OrElse whereStr.Length = 0, DBNull.Value, whereStr)
            myCommand.Parameters.Add(whereParam)

            Dim orderbyParam As IDataParameter = SqlProvider.GetParameter("@p_sort_str", SqlDbType.NVarChar, myConnection)
            orderbyParam.Value = IIf(IsNothing(sortStr) OrElse sortStr.Length = 0, DBNull.Value, sortStr)
            myCommand.Parameters.Add(orderbyParam)

            Dim pageNumberParam As IDataParameter = SqlProvider.GetParameter("@p_page_number", SqlDbType.Int, myConnection)
            pageNumberParam.Value = pageNumber
            myCommand.Parameters.Add(pageNumberParam)

            Dim batchSizeParam As IDataParameter = SqlProvider.GetParameter("@p_batch_size", SqlDbType.Int, myConnection)
            batchSizeParam.Value = batchSize
            myCommand.Parameters.Add(batchSizeParam)

            reader = myCommand.ExecuteReader(CommandBehavior.SingleResult Or CommandBehavior.SingleRow Or CommandBehavior.SequentialAccess)

            Dim resultParam As Object = ""
            If reader.Read() Then
                resultParam = reader.GetValue(0)
                If IsDBNull(resultParam) Then
                    resultParam = ""
                End If
            End If

            Return CType(resultParam, String)

        Catch e As Exception
            Dim newException As Exception = SqlProvider.ConvertDBException(e, "Unable to get table statistics. ")
            Throw newException
        Finally
            If Not reader Is Nothing Then
                reader.Close()
            End If
        End Try
    End Function


    ' Helper functions

    Protected Overridable Function IsChecksumEnabled() As Boolean
        ' MakeObjects relies on this to decide whether the reader's last column is a checksum
        ' rather than table data.
        Return Not IsNothing(tableProperties.CheckSum)
    End Function

    ''' <summary>
    ''' Reads at most one row into a new instance, which is also cached read-only in the
    ''' transaction, and returns Nothing when the reader is empty.
    ''' </summary>
    Protected Overridable Function MakeObject(ByVal reader As IDataReader, ByVal connection As IDbConnection) As SqlTableAccess
        Dim resultsList As ArrayList = New ArrayList(1)
        MakeObjects(reader, connection, resultsList, 1)
        If resultsList.Count > 0 Then
            Return CType(resultsList(0), SqlTableAccess)
        Else
            Return Nothing
        End If
    End Function

    '
    ' This will update the resultList parameter with a list of dynamic table objects.
    '  If there are more rows than count that aren't processed.
    '
    Protected Overridable Sub MakeObjects(ByVal reader As IDataReader, _
                                          ByVal connection As IDbConnection, _
                                          ByVal resultList As ArrayList, _
                                          ByVal count As Integer)
        ' A negative count is rejected, and zero reads nothing; GetList passes Integer.MaxValue to
        ' read every row.
        If count < 0 Then
            Throw New ArgumentOutOfRangeException("count")
        ElseIf count = 0 Then
            Exit Sub
        End If

        Dim currentTx As SqlTransaction = GetExistingTransaction()

        ' Get column schema names from table
        Dim schemaTable As DataTable = reader.GetSchemaTable()

        ' Get the index to use
        Dim colName As String
        Dim idx As Integer
        Dim columnMapping() As Integer

        Dim hasChecksum As Boolean = IsChecksumEnabled()

        If hasChecksum Then
            ' When a checksum is enabled, the last reader column holds it, so the mapping covers
            ' one field fewer; for example, 5 fields give 4 mapped columns.
            columnMapping = CType(System.Array.CreateInstance(GetType(Integer), reader.FieldCount - 1), Integer())
        Else
            columnMapping = CType(System.Array.CreateInstance(GetType(Integer), reader.FieldCount), Integer())
        End If
        ' Fill column mapping
        For idx = 0 To columnMapping.Length - 1
            ' The first column of each schema row holds the result column's name, which is then
            ' mapped to its ColumnList position; an unknown name throws.
            colName = schemaTable.Rows(idx)(0).ToString()
            columnMapping(idx) = GetColumnIndexByName(colName)
        Next

        Dim tempHolder As Object
        Dim table As SqlTableAccess
        ' One buffer is reused for every row, which works because GetValues copies each row's
        ' values into it before they are moved into the new instance.
        Dim oneRowOfObjects() As Object = CType(System.Array.CreateInstance(GetType(Object), reader.FieldCount), Object())
        Dim columns As Integer
        Dim checksumId As String

        ' NewInstance must return an object whose columnValues array is already sized to
        ' ColumnList, because values are stored by mapped index.
        While (reader.Read())
            table = NewInstance()


            columns = reader.GetValues(oneRowOfObjects)
            ' MiscUtils.IIff(hasChecksum, 1, 0) drops the last field from the data loop when it
            ' holds the checksum; DBNull becomes Nothing so callers can test values with
            ' IsNothing.
            For idx = 0 To columns - 1 - MiscUtils.IIff(hasChecksum, 1, 0)
                tempHolder = oneRowOfObjects(idx)
                If IsDBNull(tempHolder) Then
                    tempHolder = Nothing
                End If
                table.columnValues(columnMapping(idx)) = tempHolder
            Next
            If hasChecksum Then
                ' A NULL checksum still produces a CheckSumValue, wrapping Nothing.
                tempHolder = oneRowOfObjects(columns - 1)
                If IsDBNull(tempHolder) Then
                    tempHolder = Nothing
                End If
                checksumId = CType(tempHolder, String)
                table.SetCheckSum(New CheckSumValue(checksumId))
            End If

            ' Builds the real key from the loaded key columns, so each instance is cached under
            ' its record key rather than a keyless one.
            table.SetID()

            table.IsValid = True
            table.IsDirty = False
            table.ParticipateInTransaction = True
            table.IsExistsInDatabase = True
            ' Objects built from query results are read-only; a writable copy has to come from
            ' GetRecord(key, True) or CreateRecord.
            table.IsWritable = False

            currentTx.CacheSqlBaseTableAccess(table, False)
            resultList.Add(table)
            ' Stops after count rows, leaving any further rows unread in the reader.
            count = count - 1
            If count = 0 Then
                Return
            End If
        End While
    End Sub


    ''' <summary>
    ''' Returns the column's position in tableProperties.ColumnList, which is also its index in
    ''' columnValues and columnChanged; an unknown name throws ArgumentOutOfRangeException.
    ''' </summary>
    Protected Function GetColumnIndexByName(ByVal column As String) As Integer
        Dim col As BaseColumn
        col = tableProperties.ColumnList.GetByInternalName(column)
        If Not IsNothing(col) Then
            Return tableProperties.ColumnList.IndexOf(col)
        Else
            Dim formatStr As String = "Error in {0}.GetColumnIndexByName(). No such column named {1}."
            Dim errStr As String = String.Format(formatStr, Me.GetType.ToString(), column)
            Throw New ArgumentOutOfRangeException("column", column, errStr)
        End If
    End Function

#Region "Caching System Support"

    ''' <summary>
    ''' Derived from the cache hash key, so the value changes when SetID, CreateRecord or the
    ''' writable flag changes the key; an instance stored in a hash-based collection before such a
    ''' change hashes differently afterwards.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Dim hash As String = Me.GetHashKey()
        If Not IsNothing(hash) Then
            Return hash.GetHashCode()
        Else
            Return MyBase.GetHashCode()
        End If
    End Function

    Protected Friend Overloads Overrides Function GetHashKey() As String
        ' A temporary key takes precedence over a real one, but SetID clears it once a real key
        ' exists.
        If Not IsNothing(temporaryPrimaryKey) Then
            Return GetHashKey(temporaryPrimaryKey, Me.GetType(), IsWritable, True)
        ElseIf Not IsNothing(primaryKeyValue) Then
            Return GetHashKey(primaryKeyValue.ToString(), Me.GetType(), IsWritable, False)
        Else
            ' We intentionally use the hash to distinguish this object from a
            ' keyless tableAccess object
            Return GetHashKey(MyBase.GetHashCode().ToString(), Me.GetType(), IsWritable, True) + "Keyless"
        End If
    End Function

    Public Overloads Shared Function GetHashKey(ByVal recordId As String, ByVal sqlProviderType As System.Type, ByVal isWritable As Boolean, ByVal isVirtualId As Boolean) As String
        Dim sbHash As StringBuilder
        Dim hash As String

        ' Concatenates the record id, the type's full name, "RW" or "RO", and "V" for a temporary
        ' id; for example, "42" gives "42NS.OrdersRO" for a read-only object of a type named
        ' "NS.Orders".
        sbHash = New StringBuilder(recordId, 256)
        sbHash.Append(sqlProviderType.ToString())
        If isWritable Then
            sbHash.Append("RW")
        Else
            sbHash.Append("RO")
        End If
        If isVirtualId Then
            sbHash.Append("V")
        End If
        hash = sbHash.ToString()

        Return hash
    End Function

    Public Overloads Shared Function GetHashKey(ByVal sqlProviderType As System.Type, ByVal joinStr As String, ByVal whereStr As String, ByVal sortStr As String, _
                               ByVal pageNumber As Integer, ByVal batchSize As Integer) As String
        Dim sbHash As StringBuilder
        Dim hash As String

        ' The parts are joined without separators; for example, type "NS.T", no join, where
        ' "Id>1", sort "Name", page 2 and batch 10 give "NS.TId>1Name210". Nothing strings append
        ' nothing.
        sbHash = New StringBuilder(1024)
        sbHash.Append(sqlProviderType.ToString())
        sbHash.Append(joinStr)
        sbHash.Append(whereStr)
        sbHash.Append(sortStr)
        sbHash.Append(pageNumber)
        sbHash.Append(batchSize)
        hash = sbHash.ToString()

        Return hash
    End Function
#End Region

End Class

End Namespace
