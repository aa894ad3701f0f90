' Loads, caches, saves and deletes single database rows by primary key, with each record bound to
' a per-transaction record cache. PrimaryKeyRecord holds one row's values and works out its key
' from the primary key columns on first use. It reloads from the database whenever it is marked
' invalid, and it deletes itself inside an existing SqlTransaction, raising deleting and deleted
' events on itself and on any cached copy of opposite writability. PrimaryKeyTable fetches one
' record by key: it checks the transaction cache first, then queries the data adapter, or a REST
' endpoint when RestfulEnabled is set, and caches the result. Writable loads and non-REST deletes
' require a surrounding transaction, while read-only loads join or create one and release it
' afterwards.
Imports BaseClasses.Data

Imports System.ComponentModel

Namespace BaseClasses.Data

#Region "PrimaryKeyRecord Class"

    ''' <summary>
    ''' Represents a record in the PrimaryKeys table in the database.
    ''' </summary>
    ''' <remarks>
    ''' You would not ordinarily use this class directly, but access records from the table using
    ''' methods on a subclass of <see cref="BaseClasses.Data.PrimaryKeyTable">PrimaryKeyTable</see>.
    ''' </remarks>
    Partial Public Class PrimaryKeyRecord
        Inherits BaseRecord
        Implements IPrimaryKeyRecord, ICheckSumRecord


#Region "Delete Methods"

        ''' <summary>
        ''' Interface entry point; it passes EventArgs.Empty to Delete, so every check and event of
        ''' Delete applies.
        ''' </summary>
        Public Sub DeleteRecord() _
            Implements IPrimaryKeyRecord.DeleteRecord
            Delete(EventArgs.Empty)
        End Sub


        ''' <summary>
        ''' Deletes this record from the database.
        ''' </summary>
        ''' <param name="e">A <see cref="System.EventArgs">EventArgs</see> object that provides
        ''' the arguments for the event.</param>
        Public Sub Delete(ByVal e As System.EventArgs)

            ' The permission check runs before the transaction check, so a table that forbids
            ' deletion throws this error even when no transaction is open.
            If Not TableAccess.TableDefinition.IsAllowsRecordDeletion Then
                Throw New InvalidOperationException(Resources.RU.GetErrMsg_TableDoesNotAllowRecordDeletion(TableAccess.TableDefinition))
            End If

            ' Make sure we are in a transaction. We need this because we pessimistically lock the record while we are deleting it.
            '
            Dim t As SqlProvider.SqlTransaction = SqlProvider.SqlTransaction.GetExistingTransaction

            If IsNothing(t) Then
                Throw New InvalidOperationException("PrimaryKeyRecord.Delete(EventArgs) called with no surrounding SqlTransaction boundary.")
            End If

            ' Passing True only searches the current transaction's cache for the twin of this
            ' record (the writable copy if this one is read-only, and the reverse). It never loads
            ' from the database, so opposite is Nothing when no twin is cached. A transaction is
            ' guaranteed here by the check above.
            Dim opposite As PrimaryKeyRecord = DirectCast(GetRecordWithOppositeWritability(True), PrimaryKeyRecord)

            ' One CancelEventArgs object is shared: if this record's handler cancels, the twin's
            ' handler is skipped, and the twin's handler can also cancel the delete.
            Dim args As CancelEventArgs = New CancelEventArgs

            Me.OnDeletingRecord(args)
            If Not args.Cancel AndAlso Not IsNothing(opposite) Then
                opposite.OnDeletingRecord(args)
            End If

            If Not args.Cancel Then
                ' Only this record deletes the row, through OnDelete; the twin is just flagged as
                ' no longer existing, so it will not try a second physical delete.
                Me.OnDelete(e)
                If Not IsNothing(opposite) Then opposite.OnDeleteHelper2()
                Dim deletedArgs As EventArgs = EventArgs.Empty
                ' Both records get the same EventArgs instance, raised only after the row is gone.
                Me.OnDeletedRecord(deletedArgs)
                If Not IsNothing(opposite) Then opposite.OnDeletedRecord(deletedArgs)
            End If
        End Sub

        ''' <summary>
        ''' WARNING: This method actually deletes the record.
        ''' </summary>
        ''' <param name="e">A <see cref="System.EventArgs">EventArgs</see> object that provides
        ''' the arguments for the event.</param>
        ''' <remarks>
        ''' If you are overriding this method, you should call MyBase.OnDelete(e) in your code in addition
        ''' to whatever else you need to do.
        ''' </remarks>
        Protected Overridable Sub OnDelete(ByVal e As System.EventArgs)
            ' OnDeleteHelper removes the row by ID and clears the existence flag; an override that
            ' skips MyBase.OnDelete leaves the row in the table while the Deleted events still
            ' fire.
            OnDeleteHelper()
        End Sub

#End Region ' Delete Methods


#Region "Constructors"

        ''' <summary>
        ''' Shadows the base property to expose the table typed as PrimaryKeyTable; the DirectCast
        ''' throws InvalidCastException if the base holds another table type.
        ''' </summary>
        Public Shadows Property TableAccess() As PrimaryKeyTable
            Get
                Return DirectCast(MyBase.TableAccess, PrimaryKeyTable)
            End Get

            Set(ByVal value As PrimaryKeyTable)
                MyBase.TableAccess = value
            End Set
        End Property

        Protected Sub New(ByVal ta As PrimaryKeyTable)
            MyBase.New(ta)
        End Sub

        Protected Sub New(ByVal rec As PrimaryKeyRecord, ByVal ta As PrimaryKeyTable)
            ' The base constructor takes the table first and the source record second, the reverse
            ' of this constructor's parameter order.
            MyBase.New(ta, rec)
        End Sub

#End Region


#Region "Object Overrides"

        ''' <summary>
        ''' Two records are equal when both are PrimaryKeyRecords, their IDs give the same string
        ''' and their table definitions are equal. Writability is not compared, so a read-only
        ''' record equals its writable twin. A record whose ID is Nothing makes the ToString call
        ''' throw, which the Catch turns into False.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Try
                If IsNothing(obj) Then Return False
                If Not GetType(PrimaryKeyRecord).IsInstanceOfType(obj) Then Return False
                Dim rec As PrimaryKeyRecord = DirectCast(obj, PrimaryKeyRecord)
                If GetID().ToString <> rec.GetID().ToString Then Return False
                If Not TableAccess.TableDefinition.Equals(rec.TableAccess.TableDefinition) Then Return False
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The hash uses the ID's string form, matching the string comparison in Equals, so equal
        ''' records hash alike. Records without an ID, or whose ID lookup throws, all hash to -1.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Try
                Dim code As Object = GetID()
                If Not IsNothing(code) Then
                    Dim num As Long = code.ToString.GetHashCode
                    Return CType(num, Integer)
                End If
                ' This should probably not happen.
                Return -1
            Catch
                Return -1
            End Try
        End Function
#End Region

#Region "ICacheableRecord Implementation"

        Protected Overrides Sub OnIsExistsInDatabaseChanged()
            MyBase.OnIsExistsInDatabaseChanged()
            ' Whenever the existence flag changes, auto-save is set to match it: enabled for a
            ' record that exists in the database, disabled otherwise.
            CType(Me, ICacheableRecord).IsAutoSaveEnabled = CType(Me, ICacheableRecord).IsExistsInDatabase
        End Sub
#End Region

#Region "Get/Set Methods"

        ''' <summary>
        ''' DeleteRecordHelper throws when no row matched the key; in that case OnDeleteHelper2 is
        ''' not reached and the record keeps its existence flag.
        ''' </summary>
        Private Sub OnDeleteHelper()
            ' Physically delete this record from the database.
            TableAccess.DeleteRecordHelper(GetID)
            OnDeleteHelper2()
        End Sub

        ''' <summary>
        ''' Clearing the existence flag is what stops the same object from being deleted again;
        ''' Delete also calls this directly on the twin, which must not issue its own physical
        ''' delete.
        ''' </summary>
        Private Sub OnDeleteHelper2()
            ' prevent double deleting
            CType(Me, ICacheableRecord).IsExistsInDatabase = False
        End Sub

        ''' <include file='..\..\doc\Comments.xml' path='CodeComments/ClassFunctions/Function[@name="CopyRecord"]/*' />
        Public Function CopyRecord() As IRecord Implements IPrimaryKeyRecord.CopyRecord
            ' CreateRecord(Nothing) makes a new record on the same table. Only columns whose
            ' values are not read-only are copied; the others keep whatever the new record starts
            ' with. The copy is not saved here.
            Dim rec As PrimaryKeyRecord = DirectCast(TableAccess.CreateRecord(Nothing), PrimaryKeyRecord)

            Dim c As BaseColumn
            For Each c In TableAccess.TableDefinition.Columns
                If Not c.IsValuesReadOnly Then
                    rec.SetValue(Me.GetValue(c), c)
                End If
            Next
            Return rec
        End Function


        ''' <include file='..\..\doc\Comments.xml' path='CodeComments/ClassFunctions/Function[@name="GetWritableRecord"]/*' />
        Public Function GetWritableRecord() As IRecord Implements IPrimaryKeyRecord.GetWritableRecord

            ' A writable record returns itself. A read-only record that is not yet created has no
            ' key to look up, so it throws.
            If Not IsReadOnly Then Return Me
            If Not IsCreated Then
                Throw New InvalidOperationException(Resources.RU.GetErrMsg(Resources.RU.ErrRes.GetRecord).Replace("{ID}", Convert.ToString(GetID)))
            End If
            Return GetRecordWithOppositeWritability(False)
        End Function

        ''' <summary>
        ''' When working with transactions, get record of this record type with the opposite
        ''' ReadWrite mode. 
        ''' </summary>
        Private Function GetRecordWithOppositeWritability(ByVal bOnlyIfAlreadyCached As Boolean) As IRecord
            ' True means look only in the current transaction's cache; False means fetch through
            ' the table's GetRecordData, which may also use the cache.
            If bOnlyIfAlreadyCached Then
                Dim CacheKey As SqlProvider.RecordCacheHashKey = GetCacheHashKey()
                ' The cache key is this record's key with the writable flag flipped: a read-only
                ' record (IsReadOnly True) searches with IsWritable True for its writable twin,
                ' and the reverse.
                CacheKey.IsWritable = IsReadOnly

                ' Callers must already be inside a transaction, because t is used without a
                ' Nothing check; Delete checks this before calling.
                Dim t As SqlProvider.SqlTransaction = _
                    SqlProvider.SqlTransaction.GetExistingTransaction()
                Return DirectCast(t.GetCachedRecord(CacheKey), PrimaryKeyRecord)
            Else
                If Not IsCreated Then
                    Throw New InvalidOperationException(Resources.RU.GetErrMsg(Resources.RU.ErrRes.GetRecord).Replace(PK_CONST, GetID.ToString))
                End If
                Dim id As KeyValue = GetID()
                If IsNothing(id) Then
                    Throw New InvalidOperationException("The record does not have an ID.")
                Else
                    ' IsReadOnly is passed as isWritable, so a read-only record asks for a
                    ' writable copy, which GetRecordData refuses outside a transaction.
                    ' GetWritableRecord only reaches this path when IsReadOnly is True.
                    Return TableAccess.GetRecordData(id, IsReadOnly)
                End If
            End If
        End Function


#End Region

#Region "Identity Column Methods"

        Public Overrides Function GetDefaultID() As KeyValue
            Return GetID()
        End Function

        ''' <summary>
        ''' Take the record's ID from the values of its primary key columns.
        ''' </summary>
        Protected Sub InitializeId()
            ' The key is kept in PrimaryKeyValue; every caller in this class runs this only while
            ' that field is Nothing.
            PrimaryKeyValue = GetInternalValue(TableAccess.TableDefinition.PrimaryKey)
        End Sub

        ''' <include file='..\..\doc\Comments.xml' path='CodeComments/ClassFunctions/Function[@name="GetID"]/*' />
        Public Function GetID() As KeyValue Implements IPrimaryKeyRecord.GetID
            ' A record that is not yet created returns Nothing without building a key, and Equals
            ' and GetHashCode turn that into unequal and -1.
            If IsCreated = True Then
                Try
                    If PrimaryKeyValue Is Nothing Then
                        InitializeId()
                    End If

                    Return PrimaryKeyValue
                Catch ex As Exception
                    ' Failures are logged to the application event log with the concrete type
                    ' name, then rethrown to the caller.
                    Dim ERROR_MSG As String = "Error in {0}.GetID()."
                    Dim msg As String = String.Format(ERROR_MSG, Me.GetType.ToString)
                    Call Utils.MiscUtils.LogApplicationEvent(msg & vbCrLf & ex.ToString, _
                        EventLogEntryType.Error, False)
                    Throw ex
                End Try
            End If
            Return Nothing
        End Function

        Public Overridable Sub SetID(ByVal val As KeyValue) Implements IPrimaryKeyRecord.SetID
            ' Validation runs first, so a stale record reloads from the database before its key
            ' columns are overwritten.
            EnsureIsValid()

            If IsNothing(val) Then
                Throw New ArgumentNullException("val")
            End If

            ' The value must fit the primary key definition before any column is changed.
            If Not TableAccess.TableDefinition.PrimaryKey.IsValidValue(val) Then
                Throw New ArgumentOutOfRangeException("val", val, Nothing)
            End If


            Dim pk As PrimaryKey = TableAccess.TableDefinition.PrimaryKey
            Dim c As BaseColumn
            ' Copies each key column's value out of val: a two-column key gives two SetValue
            ' calls, each of which also validates the record.
            For Each c In pk.Columns
                Dim cvalue As ColumnValue = val.GetColumnValue(c)
                SetValue(cvalue, c)
            Next
        End Sub
#End Region

#Region "CheckSum Handling for Optimistic Locking"

        ''' <include file='..\..\doc\Comments.xml' path='CodeComments/ClassFunctions/Function[@name="GetCheckSumValue"]/*' />
        Public Overridable Function GetCheckSumValue() As CheckSumValue Implements ICheckSumRecord.GetCheckSumValue
            EnsureIsValid()

            ' Returns Nothing when the record has no ID yet or the table defines no checksum
            ' column; otherwise it returns the checksum stored with the record's values.
            If IsNothing(GetID()) OrElse IsNothing(TableAccess.TableDefinition.CheckSum) Then Return Nothing

            Try
                Return CType(Me, ICacheableRecord).RecordValue.CheckSumValue
            Catch ex As Exception
                Dim ERROR_MSG As String = "Error in {0}.GetCheckSumValue()."
                Dim msg As String = String.Format(ERROR_MSG, Me.GetType.ToString)
                Call Utils.MiscUtils.LogApplicationEvent(msg & vbCrLf & ex.ToString, _
                    EventLogEntryType.Error, False)
                Throw ex
            End Try
        End Function


        ''' <include file='..\..\doc\Comments.xml' path='CodeComments/ClassFunctions/Function[@name="SetCheckSumValue"]/*' />
        Public Overridable Sub SetCheckSumValue(ByVal val As CheckSumValue) Implements ICheckSumRecord.SetCheckSumValue
            EnsureIsValid()

            ' Nothing skips validation and is stored as is; a real value requires the table to
            ' define a checksum column, since CheckSum is used without a Nothing check.
            If Not IsNothing(val) Then
                If Not TableAccess.TableDefinition.CheckSum.IsValidValue(val) Then
                    Throw New ArgumentOutOfRangeException("val", val, Nothing)
                End If
            End If


            CType(Me, ICacheableRecord).SetInternalValue(val)
        End Sub
#End Region

#Region "Get/Set Value"

        ''' <summary>
        ''' Gets the value of a column.
        ''' </summary>
        ''' <param name="column">The column in question.</param>
        ''' <returns>A ColumnValue</returns>
        Public Overrides Function GetValue(ByVal column As BaseColumn) As ColumnValue Implements IRecord.GetValue
            ' Every read and write passes through EnsureIsValid, so an invalidated record reloads
            ' before its values are used.
            EnsureIsValid()
            Return MyBase.GetValue(column)
        End Function

        ''' <summary>
        ''' Sets the value of a column.
        ''' </summary>
        ''' <param name="val">The new value for the column.</param>
        ''' <param name="col">The column in question.</param>
        Public Overrides Sub SetValue(ByVal val As ColumnValue, ByVal col As BaseColumn)
            EnsureIsValid()
            MyBase.SetValue(val, col)
        End Sub
#End Region

#Region "Data Access"

        ''' <summary>
        ''' Writes the record's values and per-column change flags to the row with key
        ''' PrimaryKeyValue, then marks the record saved and caches it in the transaction.
        ''' </summary>
        Protected Overrides Sub UpdateRecordData()
            Try
                If IsNothing(PrimaryKeyValue) Then
                    InitializeId()
                End If
                TableAccess.DataAdapter.UpdateRecord(TableAccess.TableDefinition, PrimaryKeyValue, CType(Me, ICacheableRecord).RecordValue, CType(Me, ICacheableRecord).ValuesChanged)
                CType(Me, ICacheableRecord).IsSaved = True

                ' A surrounding transaction is required here: t is used without a Nothing check.
                Dim t As SqlProvider.SqlTransaction = SqlProvider.SqlTransaction.GetExistingTransaction
                t.CacheRecord(Me, False)

            Finally
                ' The Finally invalidates the record even after a successful update, so the next
                ' read or write goes through EnsureIsValid and reloads the current row from the
                ' database.
                CType(Me, ICacheableRecord).IsValid = False
            End Try
        End Sub

        ''' <summary>
        ''' A record is invalid after its pooled data has been changed, for example, if
        ''' a transaction has been rolled back, or if the record is refreshed. If the record
        ''' is not valid, it is loaded from the database into the memory pool. This method
        ''' should be called at the start of every read or write method of record subclasses
        ''' </summary>
        Protected Overridable Sub EnsureIsValid()
            ' This check is the only thing that triggers a reload: it runs whenever the record has
            ' been marked invalid.
            If Not CType(Me, ICacheableRecord).IsValid Then
                LoadDataFromDatabase()
            End If
        End Sub

        ''' <summary>
        ''' This method assumes that database access should happen
        ''' </summary>
        Protected Overridable Sub LoadDataFromDatabase()
            If IsNothing(PrimaryKeyValue) Then
                InitializeId()
            End If

            Try
                ' Starts True and turns False at the first column the adapter cannot sort; once
                ' False, the check is no longer run for later columns.
                Dim allColumnsSortable As Boolean = True

                Dim select1 As SqlBuilderColumnSelection = New SqlBuilderColumnSelection(False, False)
                Dim col As BaseColumn
                For Each col In TableAccess.TableDefinition.ColumnList
                    select1.AddColumn(col, SqlBuilderColumnOperation.OperationType.None)
                    If allColumnsSortable Then allColumnsSortable = col.IsValuesSortable(TableAccess.DataAdapter.AdapterMetaData)
                Next

                ' This is important. If the column may have non-unique values, then
                ' you cannot use distinct for selecting values.
                Dim quickSelect As SqlBuilderColumnSelection = CType(select1.Clone, SqlBuilderColumnSelection)
                Dim select2 As SqlBuilderColumnSelection = CType(select1.Clone, SqlBuilderColumnSelection)
                ' DISTINCT is requested only when every column is sortable for this adapter.
                select2.IsDistinct = allColumnsSortable

                ' The query is filtered on the stored key; unlike GetRecordData, this filter is
                ' not passed through PrepareFinalFilter, and only an empty result is rejected.
                Dim filter As PrimaryKeyValueFilter = _
                    New PrimaryKeyValueFilter( _
                        TableAccess.TableDefinition.PrimaryKey, PrimaryKeyValue)

                Dim count As Integer = 1
                Dim data As ArrayList
                ' In REST mode the same selections and filter are posted through NetUtils instead
                ' of going to the data adapter.
                If (BaseClasses.Configuration.ApplicationSettings.Current.RestfulEnabled) Then
                    data = BaseClasses.Utils.NetUtils.PostGetList(TableAccess.TableDefinition, select1, quickSelect, select2, Nothing, filter, Nothing, Nothing, 0, 1, _
                        count, False)
                Else
                    data = TableAccess.DataAdapter.GetRecordValues(TableAccess.TableDefinition, _
                        select1, quickSelect, select2, Nothing, filter, Nothing, Nothing, 0, 1, _
                        count, False)
                End If

                ' No matching row, for example one deleted since the record was loaded, throws;
                ' the Catch below then leaves the record invalid.
                If data Is Nothing OrElse data.Count = 0 Then
                    Throw New Exception(Resources.RU.GetErrMsg(Resources.RU.ErrRes.UpdateRecord).Replace("{ID}", Me.GetID.ToString))
                End If

                ' The record now mirrors the row: values replaced, change flags cleared, and it is
                ' flagged as saved, existing and valid.
                CType(Me, ICacheableRecord).RecordValue = CType(data(0), RecordValue)
                CType(Me, ICacheableRecord).ClearValuesChanged()
                CType(Me, ICacheableRecord).IsSaved = True
                CType(Me, ICacheableRecord).IsExistsInDatabase = True
                CType(Me, ICacheableRecord).IsValid = True

                Dim t As SqlProvider.SqlTransaction = SqlProvider.SqlTransaction.GetExistingTransaction
                ' Caching is conditional, so a reload works outside a transaction, unlike
                ' UpdateRecordData.
                If Not IsNothing(t) Then
                    t.CacheRecord(Me, False)
                End If

            Catch ex As Exception
                ' On any failure the record stays invalid, so the next access tries the load
                ' again.
                CType(Me, ICacheableRecord).IsValid = False
                Throw ex
            End Try
        End Sub


#End Region

    End Class

#End Region


#Region "PrimaryKeyTable Class"

    ''' <summary>
    ''' Represents the PrimaryKeys table in the database.
    ''' </summary>
    ''' <seealso cref="BaseClasses.Data.PrimaryKeyRecord">PrimaryKeyRecord</seealso>
    <Serializable()> _
    Public Class PrimaryKeyTable
        Inherits BaseTable
        Implements IPrimaryKeyTable

#Region "Constructors"

        Protected Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal definition As TableDefinition, ByVal dataAdapter As IRelationalDataAdapter)
            ' MyClass.New runs this class's own parameterless constructor before the definition
            ' and adapter are stored.
            MyClass.New()

            Me.TableDefinition = definition
            Me.DataAdapter = dataAdapter
        End Sub
#End Region

#Region "Delete Methods"


        Public Sub DeleteRecordData(ByVal id As KeyValue) _
            Implements IPrimaryKeyTable.DeleteRecordData

            ' REST mode posts the delete and returns; the permission check, the transaction
            ' requirement, the cache lookup and the record events are all skipped.
            If BaseClasses.Configuration.ApplicationSettings.Current.RestfulEnabled Then
                PostDeleteOneRecord(id)
                Exit Sub
            End If

            If Not TableDefinition.IsAllowsRecordDeletion Then
                Throw New InvalidOperationException(Resources.RU.GetErrMsg_TableDoesNotAllowRecordDeletion(TableDefinition))
            End If

            ' Make sure we are in a transaction. We need this because we pessimistically lock the record while we are deleting it.
            Dim t As SqlProvider.SqlTransaction = SqlProvider.SqlTransaction.GetExistingTransaction
            If IsNothing(t) Then
                Throw New InvalidOperationException("PrimaryKeyTable.DeleteRecordData(KeyValue) called with no surrounding SqlTransaction boundary.")
            End If

            ' Both cached variants are looked up, with the read-only one tried first. A hit is
            ' deleted through the record's own Delete, which fires the events and updates its
            ' twin.
            Dim existingRec As ICacheableRecord = t.GetCachedRecord(BaseRecord.CreateHashKey(Me, id, False))
            Dim existingRecWritable As ICacheableRecord = t.GetCachedRecord(BaseRecord.CreateHashKey(Me, id, True))


            If Not IsNothing(existingRec) Then
                CType(existingRec, IPrimaryKeyRecord).DeleteRecord()
            ElseIf Not IsNothing(existingRecWritable) Then
                CType(existingRecWritable, IPrimaryKeyRecord).DeleteRecord()
            Else
                ' The record is not loaded in memory. Try to find it in the database.
                Dim rec As IPrimaryKeyRecord = Nothing
                Try
                    ' An exception from loading falls back to a plain delete by key.
                    ' That delete raises no Deleting or Deleted events, and it throws if no row
                    ' matched.
                    rec = CType(GetRecordData(id, True), IPrimaryKeyRecord)
                Catch ex As Exception
                    ' The record could not be loaded; delete it directly.
                    DeleteRecordHelper(id)
                End Try
                ' A successful load with isWritable True has already cached the writable record in
                ' the transaction, so this delete follows the normal event path.
                If Not IsNothing(rec) Then rec.DeleteRecord()
            End If
        End Sub

        ''' <summary>
        ''' The ID is serialized to XML, encrypted with NetUtils.Encrypt and posted as "id" to the
        ''' PostDeleteOneRecord action for this table's code name; any error text in the response
        ''' becomes an exception.
        ''' </summary>
        Public Overloads Sub PostDeleteOneRecord(id As KeyValue)
            Dim dataPairs As New List(Of KeyValuePair(Of String, String))
            dataPairs.Add(New KeyValuePair(Of String, String)("id", BaseClasses.Utils.NetUtils.Encrypt(id.ToXmlString)))
            Dim RestResult As String = BaseClasses.Utils.NetUtils.PostRequest(dataPairs, "PostDeleteOneRecord", TableDefinition.TableCodeName)
            Dim error_message As String = BaseClasses.Utils.NetUtils.ConstructResponseErrorUsingData(RestResult)
            If (Not String.IsNullOrEmpty(error_message)) Then
                Throw New Exception(error_message)
            End If
        End Sub

        Protected Friend Overridable Sub DeleteRecordHelper(ByVal id As KeyValue)
            ' Physically delete this record from the database.
            ' This may be overridden if you do not want to do a physical delete,
            ' but instead mark the record deleted. You will also currently need
            ' to update all the methods as these all assume a physical delete.
            Dim filter As PrimaryKeyValueFilter = _
                New PrimaryKeyValueFilter( _
                    Me.TableDefinition.PrimaryKey, id)
            ' After the call, count holds the number of rows deleted.
            Dim count As Integer = 0

            DataAdapter.DeleteRecords( _
                Me.TableDefinition, filter, Nothing, 0, MAX_BATCH_SIZE, _
                count)
            ' Zero rows means no row had that key; the throw keeps OnDeleteHelper from clearing
            ' the record's existence flag.
            If count < 1 Then
                Throw New Exception(Resources.RU.GetErrMsg(Resources.RU.ErrRes.DeleteRecord).Replace("{ID}", id.ToString))
            End If
        End Sub
#End Region

#Region "Get Methods"

        ''' <include file='..\..\doc\Comments.xml' path='CodeComments/ClassFunctions/Function[@name="GetRecordData1"]/*' />
        Public Function GetRecordData(ByVal id As String, ByVal isWritable As Boolean) As IRecord _
        Implements IPrimaryKeyTable.GetRecordData

            ' Converts the string into a key for this table with PrimaryKey.ToPrimaryKey, then
            ' delegates to the KeyValue overload.
            Return GetRecordData(PrimaryKey.ToPrimaryKey(id, Me.TableDefinition), isWritable)
        End Function

        ''' <include file='..\..\doc\Comments.xml' path='CodeComments/ClassFunctions/Function[@name="GetRecordData3"]/*' />
        Public Function GetRecordData(ByVal id As KeyValue, ByVal isWritable As Boolean) As IRecord _
        Implements IPrimaryKeyTable.GetRecordData
            Dim t As SqlProvider.SqlTransaction = Nothing

            Try
                t = SqlProvider.SqlTransaction.GetExistingTransaction
                ' Computed before GetOrCreateTransaction, so the cache is searched only when a
                ' transaction already existed; a transaction just created for a read-only load is
                ' not searched, though the loaded record is still cached in it below.
                Dim useTransaction As Boolean = Not IsNothing(t)
                If (isWritable) Then
                    If IsNothing(t) Then
                        Throw New InvalidOperationException("PrimaryKeyTable.GetRecordData(KeyValue, Boolean) with isWritable=True called with no surrounding SqlTransaction boundary.")
                    End If
                Else
                    ' Read-only loads join or create a transaction, and the Finally releases it.
                    ' Outside any transaction, a read-only call creates t, skips the cache,
                    ' queries, caches the new record in t and then releases t.
                    t = SqlProvider.SqlTransaction.GetOrCreateTransaction("PrimaryKeyTable.GetRecordData(KeyValue, Boolean)")
                End If

                If useTransaction AndAlso Not IsNothing(t) Then
                    ' Attempt to get the record from the cache
                    Dim cached As IRecord = t.GetCachedRecord(BaseRecord.CreateHashKey(Me, id, isWritable))
                    If Not IsNothing(cached) Then
                        If Utils.TraceUtils.IsTraceEnabled() Then
                            Utils.TraceUtils.Trace_TransactionCacheAccess(True, "PrimaryKeyTable.GetRecordData(KeyValue, " & CStr(isWritable) & ") on " & Me.TableDefinition.Name)
                        End If
                        Return cached
                    Else
                        If Utils.TraceUtils.IsTraceEnabled() Then
                            Utils.TraceUtils.Trace_TransactionCacheAccess(False, "PrimaryKeyTable.GetRecordData(KeyValue, " & CStr(isWritable) & ") on " & Me.TableDefinition.Name)
                        End If
                    End If
                End If

                Dim allColumnsSortable As Boolean = True

                Dim select1 As SqlBuilderColumnSelection = New SqlBuilderColumnSelection(False, False)
                Dim col As BaseColumn
                For Each col In Me.TableDefinition.ColumnList
                    select1.AddColumn(col, SqlBuilderColumnOperation.OperationType.None)
                    If allColumnsSortable Then allColumnsSortable = col.IsValuesSortable(Me.DataAdapter.AdapterMetaData)
                Next

                ' This is important. If the column may have non-unique values, then
                ' you cannot use distinct for selecting values.
                Dim quickSelect As SqlBuilderColumnSelection = CType(select1.Clone, SqlBuilderColumnSelection)
                Dim select2 As SqlBuilderColumnSelection = CType(select1.Clone, SqlBuilderColumnSelection)
                select2.IsDistinct = allColumnsSortable

                Dim filter As PrimaryKeyValueFilter = _
                    New PrimaryKeyValueFilter( _
                        Me.TableDefinition.PrimaryKey, id)

                ' The key filter passes through PrepareFinalFilter before querying; the count
                ' checks below still expect exactly one row.
                Dim nonUnique As BaseFilter = PrepareFinalFilter(filter)

                Dim count As Integer = 1
                Dim data As ArrayList
                If (BaseClasses.Configuration.ApplicationSettings.Current.RestfulEnabled) Then
                    data = BaseClasses.Utils.NetUtils.PostGetList(TableDefinition, select1, quickSelect, select2, Nothing, nonUnique, Nothing, Nothing, 0, 1, _
                    count, False)
                Else
                    data = Me.DataAdapter.GetRecordValues(Me.TableDefinition, _
                    select1, quickSelect, select2, Nothing, nonUnique, Nothing, Nothing, 0, 1, _
                    count, False)
                End If

                ' count comes back as the number of matching rows: 0 means not found and more than
                ' 1 means the key is not unique. Both are logged as warnings and thrown; only
                ' exactly 1 continues.
                If count < 1 Then
                    Dim msg As String = Resources.RU.GetErrMsg(Resources.RU.ErrRes.GetRecord).Replace("{ID}", id.ToString)
                    Utils.MiscUtils.LogApplicationEvent(msg, EventLogEntryType.Warning, False)
                    Throw New Exception(msg)
                ElseIf count > 1 Then
                    Dim msg As String = Resources.RU.GetErrMsg(Resources.RU.ErrRes.GetNonUniqueRecord).Replace("{ID}", id.ToString)
                    Utils.MiscUtils.LogApplicationEvent(msg, EventLogEntryType.Warning, False)
                    Throw New Exception(msg)
                End If

                ' A new record is filled from the single row and flagged as existing, saved and
                ' valid, with the writability the caller asked for.
                Dim rec As PrimaryKeyRecord = CType(Me.CreateRecord(), PrimaryKeyRecord)

                CType(rec, ICacheableRecord).RecordValue = CType(data(0), RecordValue)
                CType(rec, ICacheableRecord).ClearValuesChanged()
                CType(rec, ICacheableRecord).IsSaved = True
                CType(rec, ICacheableRecord).IsExistsInDatabase = True
                CType(rec, ICacheableRecord).IsWritable = isWritable
                CType(rec, ICacheableRecord).IsValid = True

                If Not (IsNothing(t)) Then
                    t.CacheRecord(rec, False)
                End If

                Dim e As New CancelEventArgs()
                If Not e.Cancel Then
                    ' OnReadRecord is raised after the record is cached, and the record is
                    ' returned whatever the handlers do with e.
                    rec.OnReadRecord(e)
                End If

                Return rec
            Finally
                ' Only read-only calls release the transaction; writable calls run inside the
                ' caller's transaction and leave it open.
                If Not isWritable AndAlso Not IsNothing(t) Then
                    t.Release()
                End If
            End Try
        End Function
#End Region

    End Class

#End Region

End Namespace
