' Presents a joined or view-style record as one record whose column values live in inner records,
' one per foreign key from the virtual table to an inner table's primary key, held in a hashtable
' keyed by that foreign key. LoadInnerRecords fills that hashtable from the transaction cache or
' with new instances, then records save-order and column-copy dependencies with the transaction's
' dependency manager. GetValue and SetValue redirect to the matching inner record, while the saved
' and exists flags are derived from the inner records. Insert and update save each inner record
' and copy its primary key back into this record's foreign key columns, and deletion removes
' referenced inner records last.
#Region "Imports statements"

Imports System.Data
Imports System.ComponentModel

Imports BaseClasses.Data.SqlProvider

#End Region

Namespace BaseClasses.Data

	'
	' Provides the base class for all VirtualRecord classes.
	' 
	' The user should not directly use or instantiate
	' this class. The user can control the behavior of this class by modifying the business object
	' class that derives from this class (e.g. Record1).
	' 
	''' <summary>
	''' A record with no actual database record (e.g. a query compound record that performs inner joins to multiple physical 
	''' records or a record that represents a database view). 
	''' </summary>
	''' <remarks>The user should not directly use or instantiate
	''' this class. The user can control the behavior of this class by modifying the business object
	''' class that derives from this class (e.g. Record1).
	''' </remarks>
	Public Class VirtualRecord
		Inherits BaseClasses.Data.PrimaryKeyRecord

		''' <summary>
		''' Only CreateInnerRecordInstance sets this, once any inner record has been created.
		''' </summary>
		Private _InnerRecordCollectionLoaded As Boolean = False
		''' <summary>
		''' Maps each ForeignKey to an inner table onto the inner record it points at; stays Nothing
		''' until LoadInnerRecords runs on a writable record.
		''' </summary>
		Private _InnerRecordsCollection As Hashtable = Nothing

#Region "Primary Key Field(s)"

		Private ReadOnly Property InnerRecordCollectionLoaded() As Boolean
			Get
				Return _InnerRecordCollectionLoaded
			End Get
		End Property

		Private ReadOnly Property InnerRecordsCollection() As Hashtable
			Get
				Return _InnerRecordsCollection
			End Get
		End Property

		''' <summary>
		''' Narrows the inherited TableAccess to VirtualTable; the getter casts, so TableAccess must
		''' hold a VirtualTable.
		''' </summary>
		Public Overloads Property BaseTable() As VirtualTable
			Get
				Return CType(Me.TableAccess, VirtualTable)
			End Get
			Set(ByVal Value As VirtualTable)
				Me.TableAccess = Value
			End Set
		End Property

		Protected Friend Sub New(ByVal BaseTable As VirtualTable)
			MyBase.New(BaseTable)
		End Sub

		Protected Friend Sub New(ByVal rec As VirtualRecord, ByVal BaseTable As VirtualTable)
			MyBase.New(rec, BaseTable)
		End Sub

#End Region

#Region "Record IsExistsInDatabase/IsSaved"

		Protected Overrides Property IsExistsInDatabase() As Boolean

			Get

				' A read-only record has no inner records loaded, so the stored flag is used
				' directly.
				If (Me.IsReadOnly = True) Then
					Return MyBase.IsExistsInDatabase
				End If

				Dim innerRecord As IRecord
				Dim innerRecords() As IRecord = Me.GetInnerRecords(Me.IsReadOnly)

				For Each innerRecord In innerRecords
					If (CType(innerRecord, ICacheableRecord).IsExistsInDatabase = False) Then
						' If any inner record is missing from the database, the record's own
						' stored flag decides.
						Return (MyBase.IsExistsInDatabase = True)
					End If
				Next

				' Reached when every inner record exists, and also when there are no inner records
				' at all.
				Return True

			End Get

			Set(ByVal value As Boolean)
				MyBase.IsExistsInDatabase = value
			End Set

		End Property

		Protected Overrides Property IsSaved() As Boolean

			Get

				If (Me.IsReadOnly = True) Then
					Return MyBase.IsSaved
				End If

				Dim innerRecord As IRecord
				Dim innerRecords() As IRecord = Me.GetInnerRecords(Me.IsReadOnly)

				For Each innerRecord In innerRecords
					If (CType(innerRecord, ICacheableRecord).IsSaved = False) Then
						Return False
					End If
				Next

				' Only true if every inner record is saved; an empty inner collection also yields
				' True, which ends the save loop in SaveInnerRecords at once.
				Return True

			End Get

			Set(ByVal value As Boolean)
				MyBase.IsSaved = value
			End Set

		End Property

#End Region

#Region "Methods"

#Region "GetValue/SetValue"

		Public Overrides Function GetValue(ByVal column As BaseColumn) As ColumnValue

			' Values come from inner records only on writable records whose loaded flag is set;
			' otherwise, or when the column has no inner record, the value stored on this record
			' is returned.
			If (Me.IsReadOnly = False) AndAlso (Me.InnerRecordCollectionLoaded = True) Then
				Dim innerRec As IRecord = Me.GetInnerRecord(column, True)
				If (IsNothing(innerRec) = False) Then
					Return innerRec.GetValue(column.InnerColumn)
				End If
			End If

			Return MyBase.GetValue(column)

		End Function

		''' <summary>
		''' Writes go to the inner record that owns the column, so they are persisted when that
		''' inner record is saved.
		''' </summary>
		Public Overrides Sub SetValue(ByVal val As ColumnValue, ByVal col As BaseColumn)

			' Read-only records and read-only columns keep values only on this record, not in an
			' inner record.
			If (Me.IsReadOnly = True) OrElse (col.IsValuesReadOnly = True) Then
				MyBase.SetValue(val, col)
				Return
			End If

			' A record already in the database needs its inner records loaded before one can take
			' the new value.
			If (Me.IsExistsInDatabase = True) AndAlso (Me.InnerRecordCollectionLoaded = False) Then
				LoadInnerRecords()
			End If

			Dim innerRec As IRecord = Me.GetInnerRecord(col, True)

			If (IsNothing(innerRec) = True) Then
				Throw New InvalidOperationException("Unable to get the InnerRecord for the specified column because the named query is invalid.")
			End If

			innerRec.SetValue(val, col.InnerColumn)
			' The virtual column is flagged changed only when the inner record reports a real
			' change, so setting an equal value leaves the changed state as it was.
			If (CType(innerRec, BaseRecord).IsValueChanged(col.InnerColumn) = True) Then
				Me.SetIsValueChanged(col, True)
			End If

		End Sub

#End Region

#Region "Insert/Update"

		''' <summary>
		''' Inserts and updates share one path: the row lives only in the inner records.
		''' </summary>
		Protected Overrides Sub InsertRecordData()
			Me.SaveInnerRecords()
		End Sub

		Protected Overrides Sub UpdateRecordData()
			Me.SaveInnerRecords()
		End Sub

		'
		' Save any inner records that need to be saved.
		' 
		Protected Overridable Sub SaveInnerRecords()

			Try
				Dim keyToInnerTable As ForeignKey

				Dim parentKeys() As ForeignKey = Me.BaseTable.GetKeysToInnerTables()

				' The attempts guard allows at most 101 passes over the keys; on the next check
				' attempts is 101 and the exception is thrown.
				Dim attempts As Integer = 0

				'
				' Save other records first
				'
				While (Not (Me.IsSaved = True))
					If (attempts > 100) Then
						Throw New Exception("Unable to save inner records.")
					End If
					For Each keyToInnerTable In parentKeys
						Me.SaveInnerRecord(keyToInnerTable)
					Next
					attempts += 1
				End While

				' Caches this record in the existing transaction once all inner records report
				' saved.
				Dim trans As SqlProvider.SqlTransaction = SqlProvider.SqlTransaction.GetExistingTransaction()

				trans.CacheRecord(Me, False)

			Finally
				' Runs even when a save throws, so the record is always left marked not valid.
				Me.IsValid = False
			End Try

		End Sub

		''' <summary>
		''' Saves one inner record and then copies its primary key into the matching foreign key
		''' columns of this record.
		''' </summary>
		Private Sub SaveInnerRecord(ByVal keyToInnerTable As ForeignKey)

			Dim innerRecord As IRecord = Me.GetInnerRecord(keyToInnerTable, IsReadOnly)

			' Records that already report saved are left alone, so repeated passes from
			' SaveInnerRecords only touch the ones still pending.
			If (CType(innerRecord, ICacheableRecord).IsSaved = False) Then

				innerRecord.Save()

				If (CType(innerRecord, ICacheableRecord).IsSaved = True) Then
					'
					' Set the link to the parent record.
					'
					Dim def As TableDefinition = keyToInnerTable.PrimaryKeyTableDefinition
					Dim pk As PrimaryKey = def.PrimaryKey
					' The key is read from the inner record after Save, so primary key values
					' assigned during the save are the ones copied.
					Dim key As KeyValue = CType(innerRecord, ICacheableRecord).GetInternalValue(pk)

					CType(Me, ICacheableRecord).SetInternalValue(keyToInnerTable, key)

				End If

			End If


		End Sub

#End Region

#Region "Delete"

		''' <summary>
		'''	 Deletes the inner records that this record points to.
		''' </summary>
		Friend Overridable Sub DeleteInnerRecords()

			Try
				Dim innerRecord As IPrimaryKeyRecord
				Dim innerRecords() As IRecord = Me.GetInnerRecords(Me.IsReadOnly)

				Dim dependentRecordsMap As New Hashtable(25, 0.75F)
				Dim independentRecordsMap As New Hashtable(25, 0.75F)
				Dim hasDependents As Boolean
				Dim deferredRecords As New ArrayList()

				' Builds the dependency maps without registering anything with the dependency
				' manager; they are only used to order deletes.
				Me.CreateInnerRecordDependencies(Me.BaseTable.InnerFilter, dependentRecordsMap, independentRecordsMap, False)

				hasDependents = False

				'
				' Delete order insensitive records (e.g. records that have no dependencies with other records)
				'
				For Each innerRecord In innerRecords

					If (innerRecord.IsCreated = True) Then
						Dim isDependent As Boolean = False
						Dim recHash As Hashtable
						' A record found in any set of records that another inner record depends
						' on is referenced by that record, so its delete is deferred.
						For Each recHash In independentRecordsMap.Values
							If (recHash.Contains(CType(innerRecord, BaseRecord).GetCacheHashKey())) Then
								isDependent = True
								Exit For
							End If
						Next
						If (isDependent = False) Then
							innerRecord.DeleteRecord()
						Else
							' Deferred records are deleted in a second pass, after the records
							' that reference them.
							deferredRecords.Add(innerRecord)
							hasDependents = True
						End If
					End If
				Next

				' The second pass runs only when the first pass deferred records.
				If (hasDependents = True) Then
					'
					' Delete order sensitive records (e.g. records from tables which are often referenced by other non-virtual records (preference tables such as EmployeeType etc))
					'
					For Each innerRecord In deferredRecords
						If (innerRecord.IsCreated = True) Then
							innerRecord.DeleteRecord()
						End If
					Next
				End If

				' Both flags are cleared after the deletes, so IsExistsInDatabase and IsSaved fall
				' back to these values for records whose inner records are gone.
				Me.IsSaved = False
				Me.IsExistsInDatabase = False

			Finally

				' Runs even when a delete throws.
				Me.IsValid = False

			End Try

		End Sub

#End Region

#Region "Load"

		''' <summary>
		''' Base data is loaded first because LoadInnerRecords builds inner record ids from this
		''' record's stored foreign key values.
		''' </summary>
		Protected Overrides Sub LoadDataFromDatabase()
			MyBase.LoadDataFromDatabase()
			Me.LoadInnerRecords()
		End Sub


#End Region

#Region "Relationship Management"

		Private Sub CreateInnerRecordDependencies()

			' Dependencies are only registered for records not yet in the database and only when
			' the table has an inner join filter.
			If Me.IsExistsInDatabase() OrElse IsNothing(Me.BaseTable.InnerFilter) Then
				Return
			End If

			Dim dependentRecordsMap As New Hashtable(25, 0.75F)
			Dim independentRecordsMap As New Hashtable(25, 0.75F)

			Me.CreateInnerRecordDependencies(Me.BaseTable.InnerFilter, dependentRecordsMap, independentRecordsMap, True)

		End Sub

		''' <summary>
		''' Walks the join filter tree; for each column join it decides which inner record must be
		''' saved first and records that in the maps and, when asked, in the transaction's
		''' dependency manager.
		''' </summary>
		Private Sub CreateInnerRecordDependencies(ByVal filter As BaseFilter, ByVal dependentRecordsMap As Hashtable, ByVal independentRecordsMap As Hashtable, ByVal addToDependencyMgr As Boolean)

			If (filter Is Nothing) OrElse (dependentRecordsMap Is Nothing) Then
				Return
			End If

			' A ColumnJoinFilter links two inner records; a CompoundFilter is walked recursively,
			' and any other filter type adds nothing.
			If (TypeOf filter Is ColumnJoinFilter) Then

				Dim joinFilter As ColumnJoinFilter = CType(filter, ColumnJoinFilter)
				' Each join column is resolved to the inner record for its inner table; a join
				' whose sides have no inner record is skipped.
				Dim r1 As BaseRecord = CType(Me.GetInnerRecord(joinFilter.Column, Me.IsReadOnly), BaseRecord)
				Dim r2 As BaseRecord = CType(Me.GetInnerRecord(joinFilter.Column2, Me.IsReadOnly), BaseRecord)

				If (r1 Is Nothing OrElse r2 Is Nothing) Then
					Return
				End If

				' The join columns are mapped to the inner tables' own columns by internal name; a
				' join whose columns cannot be found is skipped.
				Dim tempCol1 As BaseColumn = r1.TableAccess.TableDefinition.ColumnList.GetByAnyName(joinFilter.Column.InternalName)
				Dim tempCol2 As BaseColumn = r2.TableAccess.TableDefinition.ColumnList.GetByAnyName(joinFilter.Column2.InternalName)

				If (IsNothing(tempCol1) = True) OrElse (IsNothing(tempCol2) = True) Then
					Return
				End If

				' Set when r1 is already recorded as depending on r2, so the pair is flipped to
				' keep the earlier order.
				Dim reversed As Boolean = False

				If (dependentRecordsMap.Contains(r1.GetCacheHashKey()) = True) Then
					Dim recMap As Hashtable = CType(independentRecordsMap.Item(r1.GetCacheHashKey()), Hashtable)
					If (recMap.Contains(r2.GetCacheHashKey()) = True) Then
						reversed = True
					End If
				End If

				' After this step r1 is the record saved first and r2 the dependent one. For
				' example, if r1 holds a foreign key to r2, the two swap so the referenced record
				' is saved first; with no key either way the filter order is kept.
				If (r2.HasForeignKeysToRecord(r1) = True) AndAlso (reversed = False) Then
					'
					' There is an FK from r2 to r1, so r1 should be inserted first.
					'
				ElseIf (r1.HasForeignKeysToRecord(r2) = True) OrElse (reversed = True) Then

					Dim tempRec As BaseRecord = r1
					Dim tempCol As BaseColumn = tempCol1

					r1 = r2
					tempCol1 = tempCol2
					r2 = tempRec
					tempCol2 = tempCol

				End If

				Dim trans As BaseClasses.Data.SqlProvider.SqlTransaction = BaseClasses.Data.SqlProvider.SqlTransaction.GetExistingTransaction()

				' Without an active transaction nothing is recorded, and the maps stay unchanged
				' for this join.
				If (trans Is Nothing) Then
					Return
				End If

				Dim recDepMgr As RecordDependencyManager = trans.GetRecordDependencyManager()

				' r2's join column will take its value from r1's join column.
				If (addToDependencyMgr) Then
					recDepMgr.CreateUpdateColumnValueDependency(r2, tempCol2, r1, tempCol1, True)
				End If

				' dependentRecordsMap holds each dependent record; independentRecordsMap holds,
				' under the same key, the set of records it must follow. Duplicate joins between
				' the same pair add nothing.
				If dependentRecordsMap.Contains(r2.GetCacheHashKey()) Then
					Dim recMap As Hashtable = CType(independentRecordsMap.Item(r2.GetCacheHashKey()), Hashtable)
					If (recMap.Contains(r1.GetCacheHashKey()) = False) Then
						recMap.Add(r1.GetCacheHashKey(), r1)
						If (addToDependencyMgr) Then
							recDepMgr.CreateSaveOtherRecordFirstDependency(r1, r2, True)
						End If
					End If
				Else
					Dim recHash As New Hashtable()
					recHash.Add(r1.GetCacheHashKey(), r1)
					independentRecordsMap.Add(r2.GetCacheHashKey(), recHash)
					dependentRecordsMap.Add(r2.GetCacheHashKey(), r2)
					If (addToDependencyMgr) Then
						recDepMgr.CreateSaveOtherRecordFirstDependency(r1, r2, True)
					End If
				End If

				Dim fKey As ForeignKey
				Dim keyCol As BaseColumn

				'
				' Add the dependencies between r2 and PK(r1). Basically, the FK params should be set when PK is set.
				'
				For Each fKey In r2.TableAccess.TableDefinition.ForeignKeys

					' Beyond the join column itself, any foreign key of r2 to r1's table also gets
					' its matching column filled from r1's parent column once that value is known.
					If (fKey.PrimaryKeyTableDefinition.Equals(tempCol1.TableDefinition)) Then

						For Each keyCol In fKey.Columns

							If (keyCol.Equals(tempCol2)) Then
								If (addToDependencyMgr) Then
									recDepMgr.CreateUpdateColumnValueDependency(r2, keyCol, r1, fKey.GetParentColumn(keyCol), False)
								End If
							End If
						Next
					End If
				Next

			ElseIf (TypeOf filter Is CompoundFilter) Then

				Dim compFilter As CompoundFilter = CType(filter, CompoundFilter)
				Dim filterId As String

				' Child filters are visited in the order of their IDs, so earlier joins decide the
				' orientation that later joins see through the reversed check.
				For Each filterId In compFilter.GetFilterIDs()
					Me.CreateInnerRecordDependencies(compFilter.GetFilter(filterId), dependentRecordsMap, independentRecordsMap, addToDependencyMgr)
				Next

			End If

		End Sub

#End Region

#Region "Inner record methods"

		Private Sub RegisterInnerRecordEventHandlers()

			'
			' We currently don't monitor changes to the inner records so
			' no need to register a for the event.
			'

		End Sub

		' 
		' Helper method that checks if the inner record collection is not loaded and
		' if this record exists in database loads it.
		' 
		Private Sub EnsureInnerRecordsLoaded()

			' Reloads on every call while the loaded flag is False.
			If (IsNothing(Me.InnerRecordsCollection) = True) OrElse (Me._InnerRecordCollectionLoaded = False) Then
				Me.LoadInnerRecords()
			End If

		End Sub

		''' <summary>
		''' Rebuilds the inner record for every key to an inner table, replacing earlier entries,
		''' then registers save-order dependencies.
		''' </summary>
		Protected Overridable Sub LoadInnerRecords()

			Dim keyToInnerTable As ForeignKey
			Dim keysToInnerTable() As ForeignKey
			Dim parentId As KeyValue
			Dim innerRecord As IRecord

			' Read-only records keep no inner records, leaving the collection as it was.
			If (Me.IsReadOnly = True) Then
				Return
			End If

			keysToInnerTable = Me.BaseTable.GetKeysToInnerTables()

			' Sized at twice the key count, e.g. 6 slots for 3 inner tables.
			If (IsNothing(Me._InnerRecordsCollection) = True) Then
				Me._InnerRecordsCollection = New Hashtable(2 * keysToInnerTable.Length)
			End If

			Dim tran As BaseClasses.Data.SqlProvider.SqlTransaction = BaseClasses.Data.SqlProvider.SqlTransaction.GetExistingTransaction()

			For Each keyToInnerTable In keysToInnerTable

				innerRecord = Nothing

				' Nothing here means the foreign key columns are empty or could not form a key.
				parentId = Me.CreateInnerRecordID(keyToInnerTable)

				Dim pk As PrimaryKey = keyToInnerTable.PrimaryKeyTableDefinition.PrimaryKey

				If (pk.IsValidValue(parentId) = True) Then
					'
					' Parent PK has valid values so we should now have a parent record.
					'
					Dim recKey As RecordCacheHashKey = Me.CreateInnerRecordHashKey(keyToInnerTable, parentId)

					' A record already cached in the transaction is reused, so this record and
					' others share the same inner instance.
					innerRecord = tran.GetCachedRecord(recKey)

					If (IsNothing(innerRecord) = True) Then

						' Not cached yet: an instance is made from the known key and cached
						' itself.
						innerRecord = Me.CreateInnerRecordInstance(keyToInnerTable, recKey.RecordId)
					End If
				Else

					' 
					' We don't have a a valid parent PK. Add an instance of parent record to the record map that is not yet stored in database.
					' 

					innerRecord = Me.CreateInnerRecordInstance(keyToInnerTable, Nothing)
				End If

				' Replaces any entry from an earlier load, since Hashtable.Add throws on a
				' duplicate key.
				If (Me.InnerRecordsCollection.Contains(keyToInnerTable) = True) Then
					Me.InnerRecordsCollection.Remove(keyToInnerTable)
				End If

				Me.InnerRecordsCollection.Add(keyToInnerTable, innerRecord)
			Next

			' Runs after every key has an inner record, because the join walk looks up both sides
			' through the collection.
			Me.CreateInnerRecordDependencies()

		End Sub

		''' <summary>
		''' Builds the inner record's primary key from this record's foreign key columns, keyed by
		''' the parent columns. For example, a key column holding 42 yields a key of parent column
		''' to 42.
		''' </summary>
		Private Function CreateInnerRecordID(ByVal keyToInnerTable As ForeignKey) As KeyValue

			If (IsNothing(keyToInnerTable) = True) Then
				Throw New System.ArgumentNullException("keyToInnerTable")
			End If

			' The key must belong to this record's own table, or its columns would not be columns
			' of this record.
			If (Not Me.BaseTable.TableDefinition.Equals(keyToInnerTable.TableDefinition)) Then
				Throw New System.ArgumentOutOfRangeException("keyToInnerTable", keyToInnerTable, BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.InvalidRecordFK_WrongTable))
			End If

			Dim keyToParent As New KeyValue

			Dim keyColumn As BaseColumn
			Dim cv As ColumnValue
			Dim parentColumn As BaseColumn

			For Each keyColumn In keyToInnerTable.Columns

				parentColumn = keyToInnerTable.GetParentColumn(keyColumn)
				' Reads the stored value directly, bypassing the inner-record redirect in this
				' class's GetValue.
				cv = MyBase.GetValue(keyColumn)

				' A value the key rejects means no usable id, and Nothing is returned instead of
				' throwing.
				Try
					keyToParent.AddElement(parentColumn, cv)
				Catch ex As ArgumentException
					Return Nothing
				End Try

			Next

			' An all-null key also counts as no id.
			If keyToParent.IsNull = True Then
				Return Nothing
			Else
				Return keyToParent
			End If

		End Function

		''' <summary>
		''' Builds the transaction cache key for an inner record: the inner table's record class
		''' plus the id, with writability matching this record.
		''' </summary>
		Private Function CreateInnerRecordHashKey(ByVal keyToInnerTable As ForeignKey, ByVal innerRecordId As KeyValue) As BaseClasses.Data.SqlProvider.RecordCacheHashKey

			Dim recKey As New BaseClasses.Data.SqlProvider.RecordCacheHashKey()

			recKey.IsKeyless = False
			recKey.IsWritable = Not Me.IsReadOnly

			Dim innerTable As BaseTable = keyToInnerTable.PrimaryKeyTableDefinition.CreateBaseTable()

			recKey.RecordType = innerTable.RecordClassType
			recKey.RecordId = innerRecordId

			Return recKey

		End Function

		''' <summary>
		''' Nothing as the id gives a fresh record not yet in the database; a real id gives a record
		''' flagged as existing and saved, holding only its primary key, and cached in the
		''' transaction.
		''' </summary>
		Private Function CreateInnerRecordInstance(ByVal keyToInnerTable As ForeignKey, ByVal innerRecordId As KeyValue) As IRecord

			Dim innerRec As IRecord = Nothing

			Dim innerTable As BaseTable = keyToInnerTable.PrimaryKeyTableDefinition.CreateBaseTable()

			If IsNothing(innerRecordId) Then
				innerRec = innerTable.CreateRecord(Nothing)
			Else

				' The flags and the primary key are set before the record is cached, so it is
				' cached as a saved record with that key.
				innerRec = innerTable.CreateRecord()
				CType(innerRec, ICacheableRecord).IsWritable = True
				CType(innerRec, ICacheableRecord).IsSaved = True
				CType(innerRec, ICacheableRecord).IsExistsInDatabase = True
				CType(innerRec, ICacheableRecord).IsValid = True
				CType(innerRec, ICacheableRecord).SetInternalValue(innerTable.TableDefinition.PrimaryKey, innerRecordId)
				CType(innerRec, ICacheableRecord).IsSaved = True

				Dim trans As BaseClasses.Data.SqlProvider.SqlTransaction = BaseClasses.Data.SqlProvider.SqlTransaction.GetExistingTransaction()

				trans.CacheRecord(innerRec, False)

				' Once cached, the record is left marked not valid.
				CType(innerRec, ICacheableRecord).IsValid = False

			End If

			' This is the only place the loaded flag is set, so GetValue redirects only after at
			' least one inner instance has been created.
			Me._InnerRecordCollectionLoaded = True

			Return innerRec

		End Function

		''' <summary>
		''' Maps the column to its foreign key through the table; a column with no key gives Nothing
		''' through the overload below.
		''' </summary>
		Private Function GetInnerRecord(ByVal col As BaseColumn, ByVal bReadOnly As Boolean) As IRecord

			Dim keyToInnerTable As ForeignKey = Me.BaseTable.GetKeyToInnerTable(col)
			Dim innerRecord As IRecord = Me.GetInnerRecord(keyToInnerTable, bReadOnly)

			Return innerRecord

		End Function

		''' <summary>
		''' Looks up by foreign key only; a key with no entry gives Nothing.
		''' </summary>
		<EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)> _
		Public Overridable Function GetInnerRecord(ByVal keyToInnerTable As ForeignKey, ByVal bReadOnly As Boolean) As IRecord

			If (IsNothing(keyToInnerTable) = True) Then
				Return Nothing
			End If

			Dim innerRecord As IRecord = CType(Me.InnerRecordsCollection(keyToInnerTable), IRecord)

			Return innerRecord

		End Function

		Protected Overridable Function GetInnerRecords(ByVal bReadOnly As Boolean) As IRecord()

			Dim sourceTable As Hashtable = Me.InnerRecordsCollection
			Dim targetData() As IRecord = Nothing

			' Returns an empty array rather than Nothing, so callers can loop without a null
			' check.
			If (IsNothing(sourceTable) = True) OrElse (sourceTable.Count < 1) Then

				targetData = New IRecord() {}

			Else
				' Copies the values into a new array, so callers that loop over it do not depend
				' on later changes to the hashtable.
				Dim tmp As New ArrayList(sourceTable.Values)
				targetData = CType(tmp.ToArray(GetType(IRecord)), IRecord())
			End If

			Return targetData

		End Function

#End Region

#Region "Transaction related methods"

		'
		' Register the TransactionCommittingEventHandler event handlers for the inner records when transaction is created.
		' 
		Protected Overrides Sub RegisterTransactionEventHandlers(ByVal trans As BaseClasses.Data.SqlProvider.SqlTransaction)

			MyBase.RegisterTransactionEventHandlers(trans)

			' Inner records are loaded when a transaction is registered, so later saves and value
			' writes find them.
			Me.EnsureInnerRecordsLoaded()

		End Sub


#End Region

#End Region

	End Class

End Namespace
