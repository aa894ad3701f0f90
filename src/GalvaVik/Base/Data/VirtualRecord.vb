' Presents columns drawn from several inner tables as one writable record, routing each column
' read or write to an inner record chosen through the outer table's foreign keys. The inner
' records live in a Hashtable keyed by ForeignKey. It is filled when the record joins a
' transaction or reloads its data: each inner record is reused from the transaction cache or
' created fresh. Saving repeats passes over the inner records until all report saved, copying each
' inner primary key into the outer foreign key, then caches the outer record. Join filters decide
' which inner records must be saved or deleted before others. A keyless variant compares records
' by their column values.
#Region " Imports "

Imports System.Data.SqlTypes
Imports System.ComponentModel

Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Data.SqlProvider
Imports GalvaVik.Base.Resources
Imports System.Data.OracleClient

#End Region

Namespace GalvaVik.Base.Data
#Region " Class VirtualRecord "

    ''' <summary>
    ''' Read-only instances behave like a plain RecordWithPrimaryKey; writable instances delegate
    ''' their column data and lifecycle flags to the inner records.
    ''' </summary>
    Public Class VirtualRecord : Inherits RecordWithPrimaryKey

        ''' <summary>
        ''' Maps each ForeignKey from the outer table to the inner IRecord it points at; stays
        ''' Nothing until LoadInnerRecords runs, and is never filled for read-only records.
        ''' </summary>
        Private _InnerRecordsCollection As Hashtable = Nothing

        ''' <summary>
        ''' Does not load on demand; callers that need the records go through
        ''' EnsureInnerRecordsLoaded or LoadInnerRecords first.
        ''' </summary>
        Private ReadOnly Property InnerRecordsCollection() As Hashtable
            Get
                Return _InnerRecordsCollection
            End Get
        End Property

#Region " Constructors "

        Protected Friend Sub New(ByVal tableAccess As VirtualTableAccess)
            MyBase.New(CType(tableAccess, TableAccessWithPrimaryKey))
        End Sub

        Protected Friend Sub New(ByVal rec As VirtualRecord, ByVal tableAccess As VirtualTableAccess)
            MyBase.New(CType(rec, RecordWithPrimaryKey), CType(tableAccess, TableAccessWithPrimaryKey))
        End Sub

#End Region

#Region " Virtual Table Access "

        ''' <summary>
        ''' Shadows the base property with a typed version; the getter's CType assumes the base
        ''' holds a VirtualTableAccess, which both constructors guarantee.
        ''' </summary>
        Public Shadows Property TableAccess() As VirtualTableAccess
            Get
                Return CType(MyBase.TableAccess, VirtualTableAccess)
            End Get
            Set(ByVal Value As VirtualTableAccess)
                MyBase.TableAccess = Value
            End Set
        End Property

#End Region

#Region " LifeCycle Override "

        ''' <summary>
        ''' For a writable record the value is computed from the inner records, not stored: False as
        ''' soon as one inner record is not in the database, True otherwise, including when there
        ''' are no inner records. The setter only writes the base flag, which the getter reads only
        ''' for read-only records.
        ''' </summary>
        Protected Overloads Overrides Property IsExistsInDatabase() As Boolean
            Get
                If IsReadOnly Then
                    Return MyBase.IsExistsInDatabase
                Else
                    Dim innerRec As IRecord
                    For Each innerRec In GetInnerRecords(IsReadOnly)
                        If Not CType(innerRec, ICacheableRecord).IsExistsInDatabase Then
                            Return False
                        End If
                    Next
                    Return True
                End If
            End Get
            Set(ByVal Value As Boolean)
                MyBase.IsExistsInDatabase = Value
            End Set
        End Property

        ''' <summary>
        ''' Same rule as IsExistsInDatabase: a writable record counts as saved only when every inner
        ''' record is saved. SaveInnerRecords relies on this as its loop condition.
        ''' </summary>
        Protected Overloads Overrides Property IsSaved() As Boolean
            Get
                If IsReadOnly Then
                    Return MyBase.IsSaved
                Else
                    Dim innerRec As IRecord
                    For Each innerRec In GetInnerRecords(IsReadOnly)
                        If Not CType(innerRec, ICacheableRecord).IsSaved Then
                            Return False
                        End If
                    Next
                    Return True
                End If
            End Get
            Set(ByVal Value As Boolean)
                MyBase.IsSaved = Value
            End Set
        End Property

#End Region

#Region " SetValue/GetValue/GetSingleValue Override "

        ''' <summary>
        ''' For a writable record the value comes from the inner record owning the column, read
        ''' through column.InnerColumn; it falls back to the base storage when the record is
        ''' read-only or no inner record maps to the column.
        ''' </summary>
        Public Overrides Function GetValue(ByVal column As BaseColumn) As ColumnValue

            Dim innerRec As IRecord
            If Not IsReadOnly Then
                innerRec = GetInnerRecord(CType(column, BaseColumn), True)
                If Not IsNothing(innerRec) Then
                    Return innerRec.GetValue(column.InnerColumn)
                End If
            End If

            Return MyBase.GetValue(column)
        End Function

        ''' <summary>
        ''' Read-only records and columns with read-only values keep the value in the base storage.
        ''' Otherwise the value must go to an inner record, and a column with no inner record is an
        ''' error rather than a silent base write.
        ''' </summary>
        Public Overrides Sub SetValue(ByVal val As ColumnValue, ByVal col As BaseColumn)

            If IsReadOnly OrElse col.IsValuesReadOnly Then
                MyBase.SetValue(val, col)
                Exit Sub
            End If

            Dim innerRec As IRecord = GetInnerRecord(CType(col, BaseColumn), True)
            If IsNothing(innerRec) Then
                Throw New InvalidOperationException("Unable to get the InnerRecord for the specified column.")
            Else
                innerRec.SetValue(val, col.InnerColumn)
            End If
        End Sub

#End Region

#Region " Save "

        'Called by the LifeCycleService from the transaction.
        Protected Overrides Sub InsertRecordData()
            'Insert new data.
            SaveInnerRecords()
        End Sub

        'Called by the LifeCycleService from the transaction.
        Protected Overrides Sub UpdateRecordData()
            'Update existing data.
            SaveInnerRecords()
        End Sub

        ''' <summary>
        ''' Repeats passes because an inner record's save can depend on another being saved first,
        ''' so one pass may leave some unsaved. The check runs before each pass: passes run with
        ''' iterations 0 through 100, which is 101 passes, and the next check at 101 throws. After
        ''' all inner records are saved, the outer record is cached in the current transaction.
        ''' </summary>
        Protected Overridable Sub SaveInnerRecords()
            Try
                ' The key list is fetched once and reused by every pass.
                Dim keysToInnerTables() As ForeignKey = Me.TableAccess.GetKeysToInnerTables()

                Dim iterations As Integer = 0
                Do While Not IsSaved
                    If iterations > 100 Then
                        Throw New Exception("Unable to save inner records.")
                    End If

                    Dim keyToInnerTable As ForeignKey
                    For Each keyToInnerTable In keysToInnerTables
                        SaveInnerRecord(keyToInnerTable)
                    Next

                    iterations += 1
                Loop

                'Save the itself.
                Dim trans As SqlTransaction = SqlTransaction.GetExistingTransaction()
                ' Requires an active transaction; the outer record is cached only after the loop,
                ' when every inner record has been saved.
                trans.CacheRecord(Me, False)

            Finally
                'The method is called from a transaction, ie. from LifeCycleService's SaveRecords 
                'Therefore, reset the valid flag because we want to ensure that LoadData() is called the next time 
                'the record's data is accessed.
                IsValid = False
            End Try
        End Sub

        ''' <summary>
        ''' Skips inner records that are already saved. When Save does not leave the record saved,
        ''' the outer foreign key is left untouched and the next pass of SaveInnerRecords tries
        ''' again.
        ''' </summary>
        Private Sub SaveInnerRecord(ByVal keyToInnerTable As ForeignKey)
            'Save the innerRec record.
            Dim innerRec As IRecord = GetInnerRecord(keyToInnerTable, IsReadOnly)
            Dim primaryKey As PrimaryKey
            Dim tableDef As TableDefinition

            ' The referenced table's primary key is the value read back from the saved inner
            ' record.
            tableDef = keyToInnerTable.PrimaryKeyTableDefinition
            primaryKey = tableDef.PrimaryKey
            If Not CType(innerRec, ICacheableRecord).IsSaved Then
                innerRec.Save()
                Dim saved As Boolean = CType(innerRec, ICacheableRecord).IsSaved
                If saved Then
                    'Set the primary key value of the inner record to the foreign key
                    'of the outer record. 
                    Dim fkVal As KeyValue = CType(innerRec, ICacheableRecord).GetInternalValue(primaryKey)
                    ' Written through ICacheableRecord.SetInternalValue, not this class's
                    ' SetValue, which for a writable record would route the value into an inner
                    ' record instead of the outer foreign key.
                    CType(Me, ICacheableRecord).SetInternalValue(keyToInnerTable, fkVal)
                End If
            End If
        End Sub

        'called from the save of the outer record
        Friend Overridable Sub DeleteInnerRecords()

            ' Builds the join dependency maps without registering anything with the dependency
            ' manager (last argument False). It then deletes created inner records that nothing
            ' references, before the records they reference. Finally it marks the outer record as
            ' unsaved and absent from the database.
            Try
                Dim innerRecs() As IRecord = GetInnerRecords(IsReadOnly)

                ' recordHash is filled as the map of dependent records, and dependentMap as the
                ' map from each dependent record's key to the set of records it references.
                Dim recordHash As New Hashtable(25, 0.75)
                Dim dependentMap As New Hashtable(25, 0.75)

                ' With no InnerFilter the maps stay empty, so every created inner record is
                ' deleted in the first loop.
                CreateInnerRecordDependencies(Me.TableAccess.InnerFilter, recordHash, dependentMap, False)

                Dim dependentRecordFound As Boolean = False
                Dim skippedRecs As New ArrayList()
                Dim irec As IRecordWithPrimaryKey
                For Each irec In innerRecs
                    If irec.IsCreated Then
                        ' it may be that the table access "owns" this record. CHeck if its the parent of another record
                        Dim hasDependents As Boolean = False
                        Dim dependents As Hashtable
                        ' Each value is the set of records some dependent record references;
                        ' finding irec in one means another inner record depends on it, so it must
                        ' be deleted later.
                        For Each dependents In dependentMap.Values
                            If dependents.Contains(CType(irec, BaseRecord).GetCacheHashKey) Then
                                hasDependents = True
                                Exit For
                            End If
                        Next

                        If Not hasDependents Then
                            ' go ahead and delete this record
                            irec.DeleteRecord()
                            ' Set once at least one record has been deleted in the first pass, not
                            ' only when a dependent record is found.
                            dependentRecordFound = True
                        Else
                            skippedRecs.Add(irec)
                        End If
                    End If
                Next

                ' When every created record was found referenced, nothing was deleted above, so
                ' all created records are deleted in collection order.
                If Not dependentRecordFound Then
                    For Each irec In innerRecs
                        If irec.IsCreated Then
                            irec.DeleteRecord()
                        End If
                    Next
                Else
                    ' Referenced records skipped above are deleted after the records that use them.
                    For Each irec In skippedRecs
                        ' Only created records were added to skippedRecs, so no IsCreated check is
                        ' repeated here.
                        irec.DeleteRecord()
                    Next
                End If

                ' delete the outer record
                CType(Me, ICacheableRecord).IsSaved = False
                CType(Me, ICacheableRecord).IsExistsInDatabase = False

            Finally
                ' In Finally so the record reloads its data on next access even if a delete
                ' throws.
                CType(Me, ICacheableRecord).IsValid() = False
            End Try

        End Sub

#End Region

#Region " Load "

        'Called by the LifeCycleService for the transaction.
        Protected Overrides Sub LoadDataFromDatabase()
            'Loads the entire TableDataObject.
            MyBase.LoadDataFromDatabase()

            ' Runs after the base load so the inner records are rebuilt from the freshly loaded
            ' outer foreign key values.
            LoadInnerRecords()
        End Sub

        ''' <summary>
        ''' Only records that still have to be inserted need save ordering, so dependencies are
        ''' registered with the transaction's manager (True) only when the record is not yet in the
        ''' database and a join filter exists.
        ''' </summary>
        Private Sub CreateInnerRecordDependencies()
            If IsExistsInDatabase() Then
                ' record will not be inserted / updated in the DB,
                ' so no need to worry about order of insert / updates of DB rows
                Return
            Else
                If IsNothing(TableAccess.InnerFilter) Then
                    Return
                End If

                Dim recordHash As New Hashtable(25, 0.75)
                Dim dependentMap As New Hashtable(25, 0.75)

                CreateInnerRecordDependencies(TableAccess.InnerFilter, recordHash, dependentMap, True)
                Return
            End If
        End Sub

        ''' <summary>
        ''' Walks the join filter tree. For each column join it finds the two inner records, orders
        ''' them so irec1 is the dependent one and irec2 the one it needs, and registers a
        ''' column-value link and a save-first dependency. It records the pair in both maps and
        ''' links the remaining columns of any foreign key from irec1's table to irec2's table.
        ''' dependentRecordsMap holds key to dependent record; independentRecordsMap holds key to
        ''' the set of records it needs.
        ''' </summary>
        Private Sub CreateInnerRecordDependencies(ByVal filter As BaseFilter, ByVal dependentRecordsMap As Hashtable, ByVal independentRecordsMap As Hashtable, ByVal addToDependencyMgr As Boolean)
            If filter IsNot Nothing Then
                If dependentRecordsMap Is Nothing Then
                    Return
                End If

                If TypeOf filter Is ColumnJoinFilter Then
                    Dim colJoinFltr As ColumnJoinFilter = CType(filter, ColumnJoinFilter)
                    Dim irec2 As BaseRecord = CType(GetInnerRecord(colJoinFltr.Column, IsReadOnly), BaseRecord)
                    Dim irec1 As BaseRecord = CType(GetInnerRecord(colJoinFltr.Column2, IsReadOnly), BaseRecord)
                    If irec2 Is Nothing OrElse irec1 Is Nothing Then
                        Throw New Exception("Failed to get inner record because named query is invalid.")
                    End If
                    Dim ia2 As TableAccess = irec2.TableAccess
                    Dim ia1 As TableAccess = irec1.TableAccess
                    ' The join's column names are looked up in the inner tables' own column lists:
                    ' col2 in irec2's table from Column, col in irec1's table from Column2.
                    Dim col2 As BaseColumn = TryCast(ia2.TableDefinition.ColumnList.GetByAnyName(colJoinFltr.Column.InternalName), BaseColumn)
                    Dim col As BaseColumn = TryCast(ia1.TableDefinition.ColumnList.GetByAnyName(colJoinFltr.Column2.InternalName), BaseColumn)
                    If col2 Is Nothing OrElse col Is Nothing Then
                        Throw New Exception("Failed to get column because named query is invalid.")
                    End If

                    ' check for circular dependencies
                    Dim dependencyFound As Boolean = False
                    ' If irec2 was already recorded as dependent on irec1, treating irec1 as
                    ' dependent here would form a cycle; dependencyFound forces the swap below so
                    ' the existing direction is kept.
                    If dependentRecordsMap.Contains(irec2.GetCacheHashKey) Then
                        ' irec2 is independent, so check if irec1 is dependent
                        Dim independentRecords As Hashtable = CType(independentRecordsMap.Item(irec2.GetCacheHashKey), Hashtable)
                        If independentRecords.Contains(irec1.GetCacheHashKey) Then
                            dependencyFound = True
                        End If
                    End If

                    ' Worked cases: irec1.HasForeignKeysToRecord(irec2) False and
                    ' irec2.HasForeignKeysToRecord(irec1) True causes a swap; both True, or both
                    ' False, keeps the order unless dependencyFound is set, which always swaps.
                    Dim rec2ForeignKeyTorec1 As Boolean = irec1.HasForeignKeysToRecord(irec2)
                    Dim rec1ForeignKeyTorec2 As Boolean = irec2.HasForeignKeysToRecord(irec1)

                    If Not rec2ForeignKeyTorec1 OrElse dependencyFound Then
                        ' rec1 has no foreign key to rec2, or, there is a circular dependency found
                        If rec1ForeignKeyTorec2 OrElse dependencyFound Then
                            ' swap records so that record one has the dependent record and record two has the independent record
                            Dim tmpRec As BaseRecord = irec2
                            Dim tmpCol As BaseColumn = col2
                            irec2 = irec1
                            col2 = col
                            irec1 = tmpRec
                            col = tmpCol
                        End If
                    End If

                    ' The transaction is fetched even when nothing is registered, so this path
                    ' needs an active transaction in both modes.
                    Dim trans As SqlTransaction = SqlTransaction.GetExistingTransaction()
                    Dim depMgr As RecordDependencyManager = trans.GetRecordDependencyManager()
                    If addToDependencyMgr Then
                        ' Links irec1's col to irec2's col2 once the order is settled, so the
                        ' dependent side always receives the value.
                        depMgr.CreateUpdateColumnValueDependency(irec1, col, irec2, col2, False)
                    End If

                    ' A pair already recorded is skipped, so the save-first dependency is
                    ' registered at most once per dependent/independent pair.
                    If dependentRecordsMap.Contains(irec1.GetCacheHashKey) Then
                        Dim records As Hashtable = CType(independentRecordsMap.Item(irec1.GetCacheHashKey), Hashtable)
                        If Not records.Contains(irec2.GetCacheHashKey) Then
                            records.Add(irec2.GetCacheHashKey, irec2)
                            If addToDependencyMgr Then
                                depMgr.CreateSaveOtherRecordFirstDependency(irec1, irec2, False)
                            End If
                        End If
                    Else
                        ' First time irec1 is seen as dependent: both maps get an entry for it.
                        Dim records As New Hashtable()
                        records.Add(irec2.GetCacheHashKey, irec2)
                        independentRecordsMap.Add(irec1.GetCacheHashKey, records)
                        dependentRecordsMap.Add(irec1.GetCacheHashKey, irec1)
                        If addToDependencyMgr Then
                            depMgr.CreateSaveOtherRecordFirstDependency(irec1, irec2, False)
                        End If
                    End If

                    Dim ta As TableAccess = irec1.TableAccess

                    Dim fk As ForeignKey
                    ' Covers multi-column foreign keys: every column of a key from irec1's table
                    ' to col2's table is linked to its parent column, except col, which was linked
                    ' above.
                    For Each fk In ta.TableDefinition.ForeignKeys
                        If fk.PrimaryKeyTableDefinition.Equals(col2.TableDefinition) Then
                            Dim c As BaseColumn
                            For Each c In fk.Columns
                                If Not c.Equals(col) Then
                                    If addToDependencyMgr Then
                                        depMgr.CreateUpdateColumnValueDependency(irec1, c, irec2, fk.GetParentColumn(c), False)
                                    End If
                                End If
                            Next
                        End If
                    Next

                ElseIf TypeOf filter Is CompoundFilter Then
                    Dim compJoinFltr As CompoundFilter = CType(filter, CompoundFilter)
                    ' Sub-filters are processed in GetFilterIDs order, so earlier joins decide the
                    ' direction that later circular checks preserve.
                    For Each filterID As String In compJoinFltr.GetFilterIDs()
                        CreateInnerRecordDependencies(compJoinFltr.GetFilter(filterID), dependentRecordsMap, independentRecordsMap, addToDependencyMgr)
                    Next
                End If
            End If
        End Sub

        Private Sub RegisterInnerRecordEventHandlers()
        End Sub

        ''' <summary>
        ''' Lazy entry point used when the record joins a transaction; an already built collection
        ''' is kept as is.
        ''' </summary>
        Private Sub EnsureInnerRecordsLoaded()
            If IsNothing(InnerRecordsCollection) Then
                LoadInnerRecords()
            End If
        End Sub

        ''' <summary>
        ''' Read-only records keep no inner collection. For each foreign key the inner record is
        ''' reused from the transaction cache, or created as a stub for an existing row, or created
        ''' new when the outer foreign key holds no usable id. Dependencies are registered last,
        ''' because the join lookups read the finished collection.
        ''' </summary>
        Protected Overridable Sub LoadInnerRecords()

            If IsReadOnly Then
                Exit Sub
            End If

            'Get the foreign keys to table of inner objects.
            Dim keyToInnerTable As ForeignKey
            Dim keysToInnerTables() As ForeignKey = Me.TableAccess.GetKeysToInnerTables()

            'Initialize the Inner Records collection.
            If IsNothing(_InnerRecordsCollection) Then
                ' Capacity is twice the key count, e.g. 3 foreign keys give room for 6 entries.
                _InnerRecordsCollection = New Hashtable(2 * keysToInnerTables.Length)
            Else
                ' A reload replaces every inner instance, so references held from an earlier load
                ' are no longer in the collection.
                _InnerRecordsCollection.Clear()
            End If

            Dim trans As SqlTransaction = SqlTransaction.GetExistingTransaction()
            For Each keyToInnerTable In keysToInnerTables
                Dim innerRec As IRecord = Nothing

                'If the innerRec exists in cache use that version. (performance)
                Dim innerRecId As KeyValue = CreateInnerRecordID(keyToInnerTable)
                Dim innerPrimaryKey As PrimaryKey = keyToInnerTable.PrimaryKeyTableDefinition.PrimaryKey
                ' When CreateInnerRecordID returns Nothing, or an id the inner primary key
                ' rejects, a new to-be-created inner record is used instead of a cache lookup.
                If innerPrimaryKey.IsValidValue(innerRecId) Then
                    Dim innerHash As RecordCacheHashKey = CreateInnerRecordHashKey(keyToInnerTable, innerRecId)
                    innerRec = trans.GetCachedRecord(innerHash)
                    If IsNothing(innerRec) Then
                        'Create itself the Inner Record instance for the specified foreignKey.
                        innerRec = CreateInnerRecordInstance(keyToInnerTable, innerHash.RecordId)
                    End If
                Else
                    innerRec = CreateInnerRecordInstance(keyToInnerTable, Nothing)
                End If

                ' Hashtable.Add throws on a duplicate key, so each foreign key may appear only
                ' once in GetKeysToInnerTables.
                _InnerRecordsCollection.Add(keyToInnerTable, innerRec)
            Next keyToInnerTable

            CreateInnerRecordDependencies()
        End Sub

#End Region

#Region " Inner record "

        ''' <summary>
        ''' Builds the inner record's primary key from this record's foreign key columns, pairing
        ''' each with its parent column. The result is Nothing when a column does not belong to the
        ''' key or when all values are null.
        ''' </summary>
        Private Function CreateInnerRecordID(ByVal keyToInnerTable As ForeignKey) As KeyValue
            If IsNothing(keyToInnerTable) Then
                Throw New ArgumentNullException("keyToInnerTable")
            End If

            If Not Me.TableAccess.TableDefinition.Equals(keyToInnerTable.TableDefinition) Then
                Throw New ArgumentOutOfRangeException("keyToInnerTable", keyToInnerTable, RU.GetErrMsg(RU.ErrRes.InvalidRecordFK_WrongTable))
            End If

            Dim innerRecordID As New KeyValue()
            Dim col As BaseColumn
            For Each col In keyToInnerTable.Columns
                'Find the column in the current table containing the value from this record
                Dim pkColumn As BaseColumn = keyToInnerTable.GetParentColumn(col)
                ' MyBase.GetValue reads the outer record's own stored foreign key; the overridden
                ' GetValue would route to an inner record, which is what is being built here.
                Dim pkColumnVal As ColumnValue = MyBase.GetValue(col)
                Try
                    innerRecordID.AddElement(pkColumn, pkColumnVal)
                Catch ex As System.ArgumentException
                    'col is not part of the primary key. So, innerRecordId does not exist.
                    Return Nothing
                End Try
            Next

            If innerRecordID.IsNull Then
                Return Nothing
            End If

            Return innerRecordID
        End Function

        ''' <summary>
        ''' The writable flag mirrors the outer record, so read-only and writable lookups hit
        ''' different cache entries for the same inner id.
        ''' </summary>
        Private Function CreateInnerRecordHashKey(ByVal keyToInnerTable As ForeignKey, ByVal innerRecordId As KeyValue) As RecordCacheHashKey
            Dim key As New RecordCacheHashKey()
            key.IsKeyless = False
            key.IsWritable = Not IsReadOnly
            Dim innerTa As TableAccess = keyToInnerTable.PrimaryKeyTableDefinition.CreateTableAccess()
            key.RecordType = innerTa.RecordClassType
            key.RecordId = innerRecordId
            Return key
        End Function

        ''' <summary>
        ''' A Nothing id produces a new, unsaved inner record. Otherwise a stub for an existing row
        ''' is built: it is flagged saved, existing and valid, given its primary key, and cached
        ''' under that key. It is then marked invalid so its data is loaded when it is next
        ''' accessed.
        ''' </summary>
        Private Function CreateInnerRecordInstance(ByVal keyToInnerTable As ForeignKey, ByVal innerRecordId As KeyValue) As IRecord

            Dim innerRec As IRecord = Nothing

            'Get the InnerTableAccess for the specified foreignKey.
            Dim innerTa As TableAccess = keyToInnerTable.PrimaryKeyTableDefinition.CreateTableAccess()

            If IsNothing(innerRecordId) Then
                'Create the Inner Record instance for an unsaved (to-be-created) record
                innerRec = innerTa.CreateRecord(CType(Nothing, String))
            Else
                'Create the Inner Record instance for a saved (pre-existing) record 
                'Initialize the cached record to indicate it represents a current db record
                innerRec = innerTa.CreateRecord()
                CType(innerRec, ICacheableRecord).IsWritable = True
                CType(innerRec, ICacheableRecord).IsSaved = True
                CType(innerRec, ICacheableRecord).IsExistsInDatabase = True
                CType(innerRec, ICacheableRecord).IsValid = True
                CType(innerRec, ICacheableRecord).SetInternalValue(innerTa.TableDefinition.PrimaryKey, innerRecordId)
                'necessary to add to cache because a recordhashkey is computed for newly created inner records and saved as its foreign key value in the datastore
                'therefore need to add to the cache so this instance is available when the outer record is asked for its inner record via its primary key value stored in the datastore
                CType(innerRec, ICacheableRecord).IsSaved = True
                Dim trans As SqlTransaction = SqlTransaction.GetExistingTransaction()
                trans.CacheRecord(CType(innerRec, ICacheableRecord), False)
                CType(innerRec, ICacheableRecord).IsValid = False
            End If

            Return innerRec
        End Function

        Private Function GetInnerRecord(ByVal col As BaseColumn, ByVal bReadOnly As Boolean) As IRecord
            Dim keyToInnerTable As ForeignKey = Me.TableAccess.GetKeyToInnerTable(col)
            Dim innerRec As IRecord = GetInnerRecord(keyToInnerTable, bReadOnly)
            Return innerRec
        End Function

        ''' <summary>
        ''' Returns Nothing for a Nothing key and for a key not in the collection, since the
        ''' Hashtable indexer yields Nothing for missing keys.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)> _
        Public Overridable Function GetInnerRecord(ByVal keyToInnerTable As ForeignKey, ByVal bReadOnly As Boolean) As IRecord

            If IsNothing(keyToInnerTable) Then
                Return Nothing
            End If

            Dim innerRec As IRecord = CType(InnerRecordsCollection(keyToInnerTable), IRecord)
            Return innerRec
        End Function

        ''' <summary>
        ''' Returns a snapshot array, empty when nothing is loaded, so loops over it run zero times
        ''' and the computed lifecycle flags then return True.
        ''' </summary>
        Protected Overridable Function GetInnerRecords(ByVal bReadOnly As Boolean) As IRecord()

            Dim records As Hashtable = InnerRecordsCollection
            Dim infoArray As IRecord() = Nothing
            If IsNothing(records) OrElse records.Count < 1 Then
                infoArray = New IRecord() {}
            Else
                'Create and return an array of InnerRecord(s).
                Dim alist As New ArrayList(records.Values)
                infoArray = CType(alist.ToArray(GetType(IRecord)), IRecord())
            End If
            Return infoArray
        End Function

#End Region

#Region " Transaction "

        ''' <summary>
        ''' Joining a transaction is what builds the inner records, after the base class has
        ''' registered its handlers.
        ''' </summary>
        Protected Overrides Sub RegisterTransactionEventHandlers(ByVal trans As SqlTransaction)
            MyBase.RegisterTransactionEventHandlers(trans)
            EnsureInnerRecordsLoaded()
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' A table access without a primary key, built from an explicit definition and data adapter;
    ''' the protected constructor is also the serialization path.
    ''' </summary>
    <Serializable()> _
    Public Class VirtualKeylessTableAccess : Inherits TableAccess

        Protected Sub New()
        End Sub

        Public Sub New(ByVal definition As TableDefinition, ByVal adapter As IRelationalDataAdapter)
            Me.New()
            Me.TableDefinition = definition
            Me.DataAdapter = adapter
        End Sub

    End Class

#End Region

#Region " Class VirtualKeylessRecord "

    ''' <summary>
    ''' Keyless records have no id to compare, so equality and hashing are derived from column
    ''' values.
    ''' </summary>
    Public Class VirtualKeylessRecord : Inherits BaseRecord

#Region " Constructors "

        Protected Friend Sub New(ByVal ta As VirtualKeylessTableAccess)
            MyBase.New(CType(ta, TableAccess))
        End Sub

        Protected Friend Sub New(ByVal rec As VirtualKeylessRecord, ByVal ta As VirtualKeylessTableAccess)
            MyBase.New(CType(ta, TableAccess), CType(rec, BaseRecord))
        End Sub

#End Region

#Region " Table Access "

        Public Shadows Property TableAccess() As VirtualKeylessTableAccess
            Get
                Return CType(MyBase.TableAccess, VirtualKeylessTableAccess)
            End Get
            Set(ByVal Value As VirtualKeylessTableAccess)
                MyBase.TableAccess = Value
            End Set
        End Property

#End Region

#Region " Equals "

        'method required for testing record equality on update/save of virtual 
        'keyless records
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            ' Equal means the same record type, the same table definition and equal values in
            ' every column. Two Nothing values count as equal; Nothing against 5 does not.
            If obj Is Nothing Then
                Return False
            End If

            Try
                If Not GetType(VirtualKeylessRecord).IsInstanceOfType(obj) Then
                    Return False
                End If
                Dim rec2 As VirtualKeylessRecord = CType(obj, VirtualKeylessRecord)
                If Not Me.TableAccess.TableDefinition.Equals(rec2.TableAccess.TableDefinition) Then
                    Return False
                End If

                Dim col As BaseColumn
                ' Iterating rec2's columns is equivalent to iterating this record's, because the
                ' table definitions were checked to be equal.
                For Each col In rec2.TableAccess.TableDefinition.Columns
                    Dim val1 As Object = Me.GetValue(col).Value
                    Dim val2 As Object = rec2.GetValue(col).Value
                    ' The outer test skips columns where both values are Nothing; the inner test
                    ' then fails when only val1 is Nothing or the values differ.
                    If Not IsNothing(val1) OrElse Not IsNothing(val2) Then
                        If IsNothing(val1) OrElse Not val1.Equals(val2) Then
                            Return False
                        End If
                    End If
                Next col
                Return True
            Catch
                ' Any exception while reading values makes the records compare unequal rather than
                ' propagating.
                Equals = False
            End Try
        End Function

#End Region

#Region " GetHashCode "

        'method required for testing record equality on update/save of virtual 
        'keyless records
        Public Overrides Function GetHashCode() As Integer
            Try
                ' Hashes the string form of the first column's ColumnValue. It returns -1 when
                ' that value is Nothing or when reading it throws.
                Dim val As Object = Me.GetValue(Me.TableAccess.TableDefinition.Columns(0))
                If IsNothing(val) Then
                    Return -1
                End If
                Return val.ToString().GetHashCode()
            Catch
                Return -1
            End Try
        End Function

#End Region

    End Class

#End Region

End Namespace
