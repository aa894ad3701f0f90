' Defines records addressed by a primary key and the classes around them. RecordWithPrimaryKey
' loads its column values lazily through the table's data adapter and tracks validity, saved and
' existence flags through ICacheableRecord. It registers itself with the current SqlTransaction
' after loading or updating. Delete looks up the record's copy of opposite writability in that
' transaction's record cache, so Delete and UpdateRecordData expect a surrounding SqlTransaction.
' RecordValue carries the raw column values and checksum the record reads and replaces, and
' RecordDependencyManager ties one record's save events to actions on another. PrimaryKey
' validates and builds key values, and the Physical classes bind records to table access objects
' with and without keys.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports GalvaVik.Base.Data.SqlProvider
Imports GalvaVik.Base.Utils
Imports GalvaVik.Base.Resources

Namespace GalvaVik.Base.Data

	''' <summary>
	''' Row object whose identity is its primary key value. Its data lives in
	''' ICacheableRecord.RecordValue and is trusted only while the IsValid flag is set, which
	''' GetValue and SetValue check through EnsureIsValid before every access.
	''' </summary>
	Public Class RecordWithPrimaryKey
		Inherits BaseRecord
		Implements IRecordWithPrimaryKey, IRecordWithCheckSum


		''' <summary>
		''' Deletes with no event data; PhysicalRecord.DeleteRecord reaches here through the
		''' interface.
		''' </summary>
		Public Sub DeleteRecord() Implements IRecordWithPrimaryKey.DeleteRecord
			Delete(System.EventArgs.Empty)
		End Sub

		''' <summary>
		''' Checks the table's permission and an open SqlTransaction before anything else happens.
		''' Deleting handlers then run on this record and on its cached opposite copy, the row is
		''' removed once, and deleted handlers run on both copies so neither keeps reporting the row
		''' as existing.
		''' </summary>
		Public Sub Delete(ByVal e As EventArgs) _
				Implements IRecordWithPrimaryKey.Delete

			If Not TableAccess.TableDefinition.IsAllowsRecordDeletion Then
				Throw New InvalidOperationException(RU.GetErrMsg_TableDoesNotAllowRecordDeletion(TableAccess.TableDefinition))
			End If

			' The transaction must be checked before GetRecordWithOppositeWritability(True) is
			' called, because that lookup uses the current transaction without testing it for
			' Nothing.
			Dim currentTrans As SqlTransaction = SqlTransaction.GetExistingTransaction()
			If IsNothing(currentTrans) Then
				Throw New InvalidOperationException("RecordWithPrimaryKey.Delete(EventArgs) called with no surrounding SqlTransaction boundary.")
			End If

			' let's get a writable record.
			Dim writableRecord As RecordWithPrimaryKey = CType(GetRecordWithOppositeWritability(True), RecordWithPrimaryKey)

			' Despite its name, writableRecord is the copy of opposite writability taken only from
			' the transaction cache. It is read-only when this record is writable, and the code
			' below allows for it being Nothing.
			Dim cea As CancelEventArgs = New CancelEventArgs
			' One CancelEventArgs is shared, so either copy can veto the delete, and a cancel from
			' this record's handlers stops the other copy's handlers from running.
			OnDeletingRecord(cea)
			If (Not cea.Cancel) AndAlso (Not IsNothing(writableRecord)) Then
				writableRecord.OnDeletingRecord(cea)
			End If


			If Not cea.Cancel Then
				' actually delete the record

				OnDelete(e)

				' The other copy only has its existence flag cleared. The database row was already
				' removed through this record, so no second DeleteRecordHelper call is made.
				If Not IsNothing(writableRecord) Then
					writableRecord.OnDeleteHelper2()
				End If

				' some maintenace for the object
				Dim eventHandlerArgs As EventArgs = System.EventArgs.Empty
				' Deleted handlers receive EventArgs.Empty, not the e passed to Delete, and fire
				' on this record before the other copy.
				OnDeletedRecord(eventHandlerArgs)
				If Not IsNothing(writableRecord) Then
					writableRecord.OnDeletedRecord(eventHandlerArgs)
				End If
			End If
		End Sub

		''' <summary>
		''' An override that does not call the base method skips OnDeleteHelper, so the row stays in
		''' the database and IsExistsInDatabase stays set, yet Delete still raises the deleted
		''' events afterwards.
		''' </summary>
		Protected Overridable Sub OnDelete(ByVal e As EventArgs)
			OnDeleteHelper()
		End Sub

		''' <summary>
		''' Typed view of the base TableAccess. The getter casts, so a base TableAccess that is not
		''' a TableAccessWithPrimaryKey makes it throw InvalidCastException.
		''' </summary>
		Public Shadows Property TableAccess() As TableAccessWithPrimaryKey
			Get
				Return CType(MyBase.TableAccess, TableAccessWithPrimaryKey)
			End Get
			Set(Value As TableAccessWithPrimaryKey)
				MyBase.TableAccess = Value
			End Set
		End Property


		Protected Sub New(ByVal ta As TableAccessWithPrimaryKey)
			MyBase.New(CType(ta, TableAccess))
		End Sub 'New

		Protected Sub New(ByVal rec As RecordWithPrimaryKey, ByVal ta As TableAccessWithPrimaryKey)
			MyBase.New(CType(ta, TableAccess), CType(rec, BaseRecord))
		End Sub 'New

		''' <summary>
		''' Two records are equal when their key strings match and their table definitions are
		''' equal. A record whose GetID is Nothing throws inside the Try, so it compares unequal to
		''' everything, itself included.
		''' </summary>
		Public Overrides Function Equals(ByVal obj As Object) As Boolean

			Try
				If IsNothing(obj) Then
					Return false
				End If

				If Not GetType(RecordWithPrimaryKey).IsInstanceOfType(obj) Then
					Return False
				End If

				Dim r As RecordWithPrimaryKey = CType(obj, RecordWithPrimaryKey)

				If GetID.ToString() <> r.GetID.ToString() Then
					Return False
				End If

				If Not TableAccess.TableDefinition.Equals(r.TableAccess.TableDefinition) Then
					Return False
				End If

				Return True
			Catch
				Return False
			End Try
		End Function

		''' <summary>
		''' Hashes the key's string form, which matches Equals because Equals also compares key
		''' strings. Records without an ID, or whose ID lookup fails, hash to -1.
		''' </summary>
		Public Overrides Function GetHashCode() As Integer

			Try
				Dim pk As Object = GetID()
				If IsNothing(pk) Then
					Return -1
				Else
					' String.GetHashCode returns an Integer, so widening to Long and narrowing
					' back leaves the value unchanged and can never overflow.
					Dim longValue As long = pk.ToString().GetHashCode()
					Return CType(longValue, Integer) ' .NET generateds Int32 hash codes.
				End If

			Catch
				Return -1
			End Try
		End Function


		''' <summary>
		''' Whenever this runs, IsAutoSaveEnabled is copied from IsExistsInDatabase. A record that
		''' exists in the database auto-saves, while one whose existence flag was cleared, as
		''' OnDeleteHelper2 does, no longer does.
		''' </summary>
		Protected Overrides Sub OnIsExistsInDatabaseChanged()
			MyBase.OnIsExistsInDatabaseChanged()
			CType(Me, ICacheableRecord).IsAutoSaveEnabled = CType(Me, ICacheableRecord).IsExistsInDatabase
		End Sub

		''' <summary>
		''' Removes the row by key through the table access, then marks this instance as absent from
		''' the database. GetID is read before the flag changes.
		''' </summary>
		Private Sub OnDeleteHelper()

			TableAccess.DeleteRecordHelper(GetID())

			OnDeleteHelper2()

		End Sub

		Private Sub OnDeleteHelper2()

			CType(Me, ICacheableRecord).IsExistsInDatabase = False

		End Sub

		''' <summary>
		''' Creates a new record through the table access and copies every column not marked
		''' IsValuesReadOnly. Reading through GetValue loads this record first if it is invalid; no
		''' save is made here.
		''' </summary>
		Public Function CopyRecord() As Data.IRecord _
				Implements Data.IRecord.CopyRecord

			Dim newRecord As RecordWithPrimaryKey

			newRecord = CType(TableAccess.CreateRecord(Nothing), RecordWithPrimaryKey)


			Dim col As BaseColumn
			For Each col In TableAccess.TableDefinition.Columns
				If Not col.IsValuesReadOnly Then
					newRecord.SetValue(GetValue(col), col)
				End If
			Next


			Return newRecord

		End Function

		' ------------- writeable record ----------------
		Public Function GetWritableRecord() As IRecord
			' Returns this instance when it is already writable; otherwise the record must exist
			' before a writable copy can be read.
			If Not IsReadOnly Then
				Return Me
			End If

			If Not IsCreated() Then
				Throw New InvalidOperationException("The record does not exist.")
			End If

			' IsReadOnly is True at this point, so the opposite-writability fetch asks the table
			' access for a writable record.
			Return GetRecordWithOppositeWritability(False)
		End Function

		''' <summary>
		''' With bOnlyIfAlreadyCached the method only consults the current transaction's cache and
		''' never reads the database. Without it, the record is re-read by key with the writability
		''' reversed.
		''' </summary>
		Private Function GetRecordWithOppositeWritability(ByVal bOnlyIfAlreadyCached As Boolean) As IRecord
			If bOnlyIfAlreadyCached Then
				Dim cacheHashKey As RecordCacheHashKey = GetCacheHashKey()
				' IsWritable is set to IsReadOnly, so a read-only record looks for the writable
				' entry and a writable one for the read-only entry.
				cacheHashKey.IsWritable = IsReadOnly
				Dim currentTrans As SqlTransaction = SqlTransaction.GetExistingTransaction()
				' No transaction check is made here. The method is private, and Delete, its only
				' caller passing True, verifies the transaction first.
				Dim cr As RecordWithPrimaryKey = CType(currentTrans.GetCachedRecord(cacheHashKey), RecordWithPrimaryKey)
				Return cr
			End If

			If Not IsCreated() Then
				Throw New InvalidOperationException("The record does not exist.")
			End If

			Dim pk As KeyValue = GetID()
			If IsNothing(pk) Then
				Throw New InvalidOperationException("The record does not have an ID.")
			End If

			' Read the record again asking for a record of the opposite writability.
			Return CType(TableAccess.GetRecord(pk, IsReadOnly), IRecord)

		End Function

		''' <summary>
		''' The default ID of a keyed record is its primary key.
		''' </summary>
		Public Overrides Function GetDefaultID() As KeyValue
			Return GetID()
		End Function

		''' <summary>
		''' Returns Nothing for records not yet created. Otherwise it fills PrimaryKeyValue on first
		''' use through InitializeId and returns the held value on later calls. Failures are passed
		''' to MiscUtils.LogGalvaVikEvent with the concrete type name and rethrown.
		''' </summary>
		Public Function GetID() As KeyValue Implements IRecordWithPrimaryKey.GetID
			If IsCreated() Then
				Try
					If PrimaryKeyValue Is Nothing Then
						InitializeId()
					End If
					Return PrimaryKeyValue
				Catch ex As Exception
					Dim msg As String
					msg = String.Format("Error in {0}.GetID().", Me.GetType.ToString)
					MiscUtils.LogGalvaVikEvent(msg & vbCrLf & ex.ToString, EventLogEntryType.Error)
					Throw ex
				End Try
			Else
				Return Nothing
			End If
		End Function

		''' <summary>
		''' Writes a key into the record by setting each primary key column from the matching
		''' element of val, so the change goes through SetValue like any other column edit. For
		''' example, a one-element key for a two-column primary key fails IsValidValue and raises
		''' ArgumentOutOfRangeException before any column is touched.
		''' </summary>
		Public Overridable Sub SetID(ByVal val As KeyValue)
			EnsureIsValid()
			If IsNothing(val) Then
				Throw New ArgumentNullException("val")
			End If
			If Not TableAccess.TableDefinition.PrimaryKey.IsValidValue(val) Then
				Throw New System.ArgumentOutOfRangeException("val", val, Nothing)
			End If

			Dim col As BaseColumn
			Dim pk As PrimaryKey = TableAccess.TableDefinition.PrimaryKey
			For Each col In pk.Columns
				Dim cv As ColumnValue = val.GetColumnValue(col)
				SetValue(cv, col)
			Next
		End Sub

		''' <summary>
		''' Returns Nothing when the record has no ID or the table defines no checksum. Otherwise it
		''' returns the checksum held alongside the column values in RecordValue, loading the record
		''' first if needed.
		''' </summary>
		Public Overridable Function GetCheckSumValue() As CheckSumValue  Implements IRecordWithCheckSum.GetCheckSumValue
			EnsureIsValid
			If IsNothing(GetID) OrElse IsNothing(TableAccess.TableDefinition.CheckSum) Then
				Return Nothing
			End If

			Try
				Return CType(Me, ICacheableRecord).RecordValue.CheckSumValue
			Catch ex As Exception
				Dim msg As String
				msg = String.Format("Error in {0}.GetCheckSumValue().", Me.GetType.ToString)
				MiscUtils.LogGalvaVikEvent(msg & vbCrLf & ex.ToString, EventLogEntryType.Error)
				Throw ex
			End Try
		End Function

		''' <summary>
		''' Nothing is stored without validation; any other value must pass the table's checksum
		''' definition before SetInternalValue stores it.
		''' </summary>
		Public Overridable Sub SetCheckSumValue(ByVal val As CheckSumValue) Implements IRecordWithCheckSum.SetCheckSumValue
			EnsureIsValid()
			If (Not IsNothing(val)) AndAlso Not TableAccess.TableDefinition.CheckSum.IsValidValue(val) Then
				Throw New System.ArgumentOutOfRangeException("val", val, Nothing)
			End If

			CType(Me, ICacheableRecord).SetInternalValue(val)
		End Sub

		' ------------------ GetValue(col) / SetValue(col, val) ---------------
		' These methods must make sure that the record is valid (loaded and has values).
		Public Overrides Function GetValue(ByVal column As BaseColumn) As ColumnValue
			EnsureIsValid()
			Return MyBase.GetValue(column)
		End Function

		Public Overrides Sub SetValue(ByVal val As ColumnValue, ByVal col As BaseColumn)
			EnsureIsValid()
			MyBase.SetValue(val, col)
		End Sub


		''' <summary>
		''' Makes sure the key is set, then passes the table definition, key, record value and
		''' ValuesChanged flags to the adapter. After that it marks the record saved and caches it
		''' in the current transaction, which must exist.
		''' </summary>
		Protected Overrides Sub UpdateRecordData()
			Try
				If IsNothing(PrimaryKeyValue) Then
					InitializeId()
				End If
				TableAccess.DataAdapter.UpdateRecord(TableAccess.TableDefinition, PrimaryKeyValue, CType(Me, ICacheableRecord).RecordValue, CType(Me, ICacheableRecord).ValuesChanged)
				CType(Me, ICacheableRecord).IsSaved = True
				Dim currentTrans As SqlTransaction = SqlTransaction.GetExistingTransaction()
				currentTrans.CacheRecord(CType(Me, ICacheableRecord), false)
			Finally
				' IsValid is cleared whether or not the update succeeds, so the next GetValue or
				' SetValue reloads the row through EnsureIsValid instead of using in-memory
				' values.
				CType(Me, ICacheableRecord).IsValid = False
			End Try
		End Sub

		''' <summary>
		''' Loads the row only when IsValid is clear, so repeated accesses after one successful load
		''' do not go back to the database.
		''' </summary>
		Protected Overridable Sub EnsureIsValid()
			If Not CType(Me, ICacheableRecord).IsValid Then
				LoadDataFromDatabase()
			End If
		End Sub

		''' <summary>
		''' Reads the row matching PrimaryKeyValue, replaces RecordValue with it, clears the change
		''' flags and marks the record saved, existing and valid. Any failure leaves IsValid False
		''' and rethrows, so a later access retries the load.
		''' </summary>
		Protected Overridable Sub LoadDataFromDatabase()
			If IsNothing(PrimaryKeyValue) Then
				InitializeId()
			End If
			Try

				Dim colSel As SqlBuilderColumnSelection
				Dim col As BaseColumn
				Dim canUseSelectDistinct As Boolean = True
				Dim allValueColSelection As New SqlBuilderColumnSelection(False, False)
				For Each col In TableAccess.TableDefinition.ColumnList
					allValueColSelection.AddColumn(col, SqlBuilderColumnOperation.OperationType.None)
					' SELECT DISTINCT stays allowed only if every column in ColumnList allows it
					' for this adapter's metadata. Once one column refuses, later columns are not
					' checked; with three columns where the second refuses, the result is False.
					If canUseSelectDistinct Then
						If Not col.IsAllowSelectDistinct(TableAccess.DataAdapter.AdapterMetaData) Then
							canUseSelectDistinct = False
						End If
					End If
				Next

				' The same column list feeds three selections passed to GetRecordValues. Cloning
				' keeps the IsDistinct setting on pkColSel from affecting allValueColSelection and
				' colSel.
				colSel = CType(allValueColSelection.Clone, SqlBuilderColumnSelection)

				Dim pkColSel As SqlBuilderColumnSelection = CType(allValueColSelection.Clone, SqlBuilderColumnSelection)
				' use Select Distinct where possible to prevent multiple matching.
				' This case will happen when this is a view record.
				pkColSel.IsDistinct = canUseSelectDistinct

				Dim filt As New PrimaryKeyValueFilter(TableAccess.TableDefinition.PrimaryKey, PrimaryKeyValue)
				Dim totalNumberOfRecords As Int32 = 0
				Dim recordValue As ArrayList = TableAccess.DataAdapter.GetRecordValues(TableAccess.TableDefinition, allValueColSelection, colSel, pkColSel, filt, Nothing, 0, 1, totalNumberOfRecords)
				' Only the first returned record value is used. An empty or Nothing result means
				' no row matched the key and raises an exception naming the key.
				If recordValue Is Nothing OrElse recordValue.Count = 0 Then
					Throw New Exception("Unable to get record: " & PrimaryKeyValue.ToString())
				End If

				CType(Me, ICacheableRecord).RecordValue = CType(recordValue.Item(0), RecordValue)

				' Change flags are cleared after the values are replaced, so the freshly loaded
				' row does not count as edited.
				CType(Me, ICacheableRecord).ClearValuesChanged

				CType(Me, ICacheableRecord).IsSaved = True

				CType(Me, ICacheableRecord).IsExistsInDatabase = True
				' IsValid is set after the values and other flags are in place; if anything before
				' it throws, the Catch keeps it False.
				CType(Me, ICacheableRecord).IsValid = True

				Dim currentTrans As SqlTransaction = SqlTransaction.GetExistingTransaction()
				' Unlike UpdateRecordData, loading also works outside a transaction; caching is
				' simply skipped.
				If Not IsNothing(currentTrans) Then
					currentTrans.CacheRecord(CType(Me, ICacheableRecord), false)
				End If
			Catch ex As Exception
				CType(Me, ICacheableRecord).IsValid = False
				Throw ex
			End Try
		End Sub


	End Class


	''' <summary>
	''' Serializable holder of one row: its column values in an array plus the row's checksum, read
	''' and replaced as a whole by RecordWithPrimaryKey.
	''' </summary>
	<Serializable()> _
	Public Class RecordValue

		#Region "Private and Public Variables"
		' -----------------------------------------------------------

		' The following variables are either FXCop recommended naming templates or VB specific naming templates.

		Private _ColumnValues As ColumnValue()
		Public Property ColumnValues() As ColumnValue()
			Get
				Return _ColumnValues
			End Get
			Set(Value As ColumnValue())
				_ColumnValues = Value
			End Set
		End Property

		Private _CheckSumValue As CheckSumValue
		Public Property CheckSumValue() As CheckSumValue
			Get
				Return _CheckSumValue
			End Get
			Set(Value As CheckSumValue)
				_CheckSumValue = Value
			End Set
		End Property

		' -----------------------------------------------------------
		#End Region 'Private and Public Variables


		#Region "Methods to Customize [Optional]"
		' -----------------------------------------------------------

		Public Sub New(ByVal size As Integer)
			' Creates an array of size elements, each Nothing, with no checksum; size 3 gives
			' three empty column slots.
			Initialize(CType(Array.CreateInstance(GetType(ColumnValue), size), ColumnValue()), Nothing)
		End Sub

		Public Sub New(ByVal columnValues As ColumnValue(), ByVal checkSumValue As CheckSumValue)
			Initialize(columnValues, checkSumValue)
		End Sub

		Private Sub Initialize(ByVal values As ColumnValue(), ByVal checkSum As CheckSumValue)
			Me.ColumnValues = values
			Me.CheckSumValue = checkSum
		End Sub


		''' <summary>
		''' Equality and hashing both rest on ToString, so values equal under Equals also hash
		''' alike. If ToString throws, Equals returns False and GetHashCode returns -1.
		''' </summary>
		Public Overrides Function Equals(ByVal obj As Object) As Boolean

			Try
				If IsNothing(obj) Then
					Return false
				End If

				If Not GetType(RecordValue).IsInstanceOfType(obj) Then
					Return False
				End If

				' Compare the ToString() representation from the record value
				If ToString() <> obj.ToString() Then
					Return False
				End If

				Return True
			Catch
				Return False
			End Try
		End Function


		Public Overrides Function GetHashCode() As Integer
			Try
				Return ToString().GetHashCode()
			Catch
				Return -1
			End Try
		End Function

		' ----------------------------------------------------------
		#End Region  ' Methods to customize

	End Class

	''' <summary>
	''' Owns dependency objects that tie one record's save events to actions on another. Each object
	''' subscribes when created and unsubscribes when disposed, and the queue keeps them reachable
	''' until RemoveAllDependencies disposes them.
	''' </summary>
	Public Class RecordDependencyManager

		''' <summary>
		''' Starts with capacity 0 and holds the IDisposable dependencies in creation order.
		''' </summary>
		Private _Dependencies As New Queue(0)
		Private ReadOnly Property Dependencies() As Queue
			Get
				Return _Dependencies
			End Get
		End Property

		Public Sub New()
			MyBase.New()
		End Sub

		''' <summary>
		''' Disposes every dependency in creation order, which detaches its handler from the
		''' independent record, then shrinks the queue's storage.
		''' </summary>
		Public Sub RemoveAllDependencies()
			While Dependencies.Count > 0
				Dim d As IDisposable = CType(Dependencies.Dequeue, IDisposable)
				d.Dispose()
			End While
			Dependencies.TrimToSize()
		End Sub

		''' <summary>
		''' The dependent record is saved when the independent record raises SavingData
		''' (bActivateBeforeSave True) or SavedData (False). The dependency is enabled at once.
		''' </summary>
		Public Sub CreateSaveOtherRecordFirstDependency(ByVal dependentRecord As IRecord, ByVal independentRecord As IRecord, ByVal bActivateBeforeSave As Boolean)
			Dim d As New SaveOtherRecordFirstDependency(dependentRecord, independentRecord, bActivateBeforeSave, True)
			Dependencies.Enqueue(d)
		End Sub

		''' <summary>
		''' Copies independentRecordColumn's value into dependentRecordColumn on the chosen save
		''' event of the independent record, enabled at once.
		''' </summary>
		Public Sub CreateUpdateColumnValueDependency(ByVal dependentRecord As IRecord, ByVal dependentRecordColumn As BaseColumn, ByVal independentRecord As IRecord, ByVal independentRecordColumn As BaseColumn, ByVal bActivateBeforeSave As Boolean)
			Dim d As New UpdateColumnValueDependency(dependentRecord, dependentRecordColumn, independentRecord, independentRecordColumn, bActivateBeforeSave, True)
			Dependencies.Enqueue(d)
		End Sub

		''' <summary>
		''' Expands a foreign key into one column-value dependency per key column, each copying the
		''' matching parent column from the independent record. A two-column foreign key creates two
		''' dependencies, both on the same save event. All arguments are checked before any
		''' dependency is queued.
		''' </summary>
		Public Sub CreateUpdateForeignKeyValueDependency(ByVal dependentRecord As IRecord, ByVal dependentRecordKey As ForeignKey, ByVal independentRecord As IRecord, ByVal bActivateBeforeSave As Boolean)

			If IsNothing(dependentRecord) Then
				Throw New ArgumentNullException("dependentRecord")
			End If

			If IsNothing(independentRecord) Then
				Throw New ArgumentNullException("independentRecord")
			End If

			If IsNothing(dependentRecordKey) Then
				Throw New ArgumentNullException("dependentRecordKey")
			End If

			If Not TypeOf (independentRecord) Is ISavesData Then
				Throw New ArgumentException("object must implement the GalvaVik.Base.ISavesData interface", "independentRecord")
			End If

			' The key's parent table must equal the independent record's table, so every parent
			' column looked up below belongs to that record.
			If Not TableDefinition.Equals(dependentRecordKey.PrimaryKeyTableDefinition, independentRecord.TableAccess.TableDefinition) Then
				Throw New ArgumentException("The foreign key's parent table is different than the independentRecord's table.", "dependentRecordKey")
			End If

			Dim fkValue As KeyValue = dependentRecord.GetValue(dependentRecordKey)
			Dim col As BaseColumn
			For Each col In dependentRecordKey.Columns
				Dim pCol As BaseColumn = dependentRecordKey.GetParentColumn(col)
				CreateUpdateColumnValueDependency(dependentRecord, col, independentRecord, pCol, bActivateBeforeSave)
			Next
		End Sub

		''' <summary>
		''' Listens to one save event of the independent record and copies a single column value
		''' into the dependent record when that event fires.
		''' </summary>
		Private NotInheritable Class UpdateColumnValueDependency
			Implements IDisposable

			''' <summary>
			''' Tracks whether a handler is attached; it starts False so the constructor's
			''' SetEnabled(True) call really attaches one.
			''' </summary>
			Private _IsEnabled As Boolean = False
			Public ReadOnly Property IsEnabled() As Boolean
				Get
					Return _IsEnabled
				End Get
			End Property

			Private _DependentRecord As IRecord
			Public ReadOnly Property DependentRecord() As IRecord
				Get
					Return _DependentRecord
				End Get
			End Property

			Private _DependentRecordColumn As BaseColumn
			Public ReadOnly Property DependentRecordColumn() As BaseColumn
				Get
					Return _DependentRecordColumn
				End Get
			End Property

			Private _IndependentRecord As IRecord
			Public ReadOnly Property IndependentRecord() As IRecord
				Get
					Return _IndependentRecord
				End Get
			End Property

			Private _IndependentRecordColumn As BaseColumn
			Public ReadOnly Property IndependentRecordColumn() As BaseColumn
				Get
					Return _IndependentRecordColumn
				End Get
			End Property

			Private _IsActivateBeforeSave As Boolean
			Public ReadOnly Property IsActivateBeforeSave() As Boolean
				Get
					Return _IsActivateBeforeSave
				End Get
			End Property

			''' <summary>
			''' Validates all four references, and checks that the independent record implements
			''' ISavesData, before storing them. With bEnableImmediately False, no handler is
			''' attached until SetEnabled(True).
			''' </summary>
			Public Sub New(ByVal dependentRecord As IRecord, ByVal dependentRecordColumn As BaseColumn, ByVal independentRecord As IRecord, ByVal independentRecordColumn As BaseColumn, ByVal bActivateBeforeSave As Boolean, ByVal bEnableImmediately As Boolean)
				MyBase.New()

				If IsNothing(dependentRecord) Then
					Throw New ArgumentNullException("dependentRecord")
				End If
				If IsNothing(independentRecord) Then
					Throw New ArgumentNullException("independentRecord")
				End If
				If IsNothing(dependentRecordColumn) Then
					Throw New ArgumentNullException("dependentRecordColumn")
				End If
				If IsNothing(independentRecordColumn) Then
					Throw New ArgumentNullException("independentRecordColumn")
				End If
				If Not TypeOf (independentRecord) Is ISavesData Then
					Throw New ArgumentException("object must implement the GalvaVik.Base.ISavesData interface", "independentRecord")
				End If

				_DependentRecord = dependentRecord
				_DependentRecordColumn = dependentRecordColumn
				_IndependentRecord = independentRecord
				_IndependentRecordColumn = independentRecordColumn
				_IsActivateBeforeSave = bActivateBeforeSave

				If bEnableImmediately Then
					SetEnabled(True)
				End If
			End Sub

			''' <summary>
			''' Returns early when the state is unchanged, so a handler is never attached twice or
			''' removed when absent. IsActivateBeforeSave is fixed at construction, so removal
			''' always targets the event the handler was added to.
			''' </summary>
			Public Sub SetEnabled(ByVal b As Boolean)
				If b = IsEnabled Then
					Return
				End If

				_IsEnabled = b

				Dim isd As ISavesData = CType(_IndependentRecord, ISavesData)
				If b Then
					If _IsActivateBeforeSave Then
						AddHandler isd.SavingData, AddressOf IndependentRecord_SavingRecord
					Else
						AddHandler isd.SavedData, AddressOf IndependentRecord_SavedRecord
					End If
				Else
					If _IsActivateBeforeSave Then
						RemoveHandler isd.SavingData, AddressOf IndependentRecord_SavingRecord
					Else
						RemoveHandler isd.SavedData, AddressOf IndependentRecord_SavedRecord
					End If
				End If
			End Sub

			''' <summary>
			''' Skips the copy when an earlier SavingData handler has already cancelled the save.
			''' </summary>
			Public Sub IndependentRecord_SavingRecord(ByVal sender As Object, ByVal e As CancelEventArgs)
				If e.Cancel Then Return
				OnActivate()
			End Sub

			Public Sub IndependentRecord_SavedRecord(ByVal sender As Object, ByVal e As EventArgs)
				OnActivate()
			End Sub

			''' <summary>
			''' Reads the independent value at event time, so the value copied is the one held when
			''' the save begins, or after it completes for SavedData.
			''' </summary>
			Private Sub OnActivate()
				If Not IsEnabled Then
					Return
				End If
				DependentRecord.SetValue(IndependentRecord.GetValue(IndependentRecordColumn), DependentRecordColumn)
			End Sub

			''' <summary>
			''' Detaching the handler stops the independent record's event from holding a delegate
			''' to this object.
			''' </summary>
			Public Sub Dispose() _
					Implements IDisposable.Dispose

				SetEnabled(False)
			End Sub
		End Class

		''' <summary>
		''' Uses the same event wiring as UpdateColumnValueDependency, but activation saves the
		''' whole dependent record. With bActivateBeforeSave True, that save happens inside the
		''' independent record's SavingData event.
		''' </summary>
		Private NotInheritable Class SaveOtherRecordFirstDependency
			Implements IDisposable

			Private _IsEnabled As Boolean = False
			Public ReadOnly Property IsEnabled() As Boolean
				Get
					Return _IsEnabled
				End Get
			End Property

			Private _DependentRecord As IRecord
			Public ReadOnly Property DependentRecord() As IRecord
				Get
					Return _DependentRecord
				End Get
			End Property

			Private _IndependentRecord As IRecord
			Public ReadOnly Property IndependentRecord() As IRecord
				Get
					Return _IndependentRecord
				End Get
			End Property

			Private _IsActivateBeforeSave As Boolean
			Public ReadOnly Property IsActivateBeforeSave() As Boolean
				Get
					Return _IsActivateBeforeSave
				End Get
			End Property

			Public Sub New(ByVal dependentRecord As IRecord, ByVal independentRecord As IRecord, ByVal bActivateBeforeSave As Boolean, ByVal bEnableImmediately As Boolean)
				MyBase.New()

				If IsNothing(dependentRecord) Then
					Throw New ArgumentNullException("dependentRecord")
				End If
				If IsNothing(independentRecord) Then
					Throw New ArgumentNullException("independentRecord")
				End If
				If Not TypeOf (independentRecord) Is ISavesData Then
					Throw New ArgumentException("object must implement the GalvaVik.Base.ISavesData interface", "independentRecord")
				End If

				_DependentRecord = dependentRecord
				_IndependentRecord = independentRecord
				_IsActivateBeforeSave = bActivateBeforeSave

				If bEnableImmediately Then
					SetEnabled(True)
				End If
			End Sub

			Public Sub SetEnabled(ByVal b As Boolean)
				If b = IsEnabled Then
					Return
				End If

				_IsEnabled = b

				Dim isd As ISavesData = CType(_IndependentRecord, ISavesData)
				If b Then
					If _IsActivateBeforeSave Then
						AddHandler isd.SavingData, AddressOf IndependentRecord_SavingRecord
					Else
						AddHandler isd.SavedData, AddressOf IndependentRecord_SavedRecord
					End If
				Else
					If _IsActivateBeforeSave Then
						RemoveHandler isd.SavingData, AddressOf IndependentRecord_SavingRecord
					Else
						RemoveHandler isd.SavedData, AddressOf IndependentRecord_SavedRecord
					End If
				End If
			End Sub

			''' <summary>
			''' A save already cancelled by an earlier handler does not trigger the dependent save.
			''' </summary>
			Public Sub IndependentRecord_SavingRecord(ByVal sender As Object, ByVal e As CancelEventArgs)
				If e.Cancel Then Return
				OnActivate()
			End Sub

			Public Sub IndependentRecord_SavedRecord(ByVal sender As Object, ByVal e As EventArgs)
				OnActivate()
			End Sub

			Private Sub OnActivate()
				If Not IsEnabled Then
					Return
				End If
				' Exceptions from the dependent save propagate out of the handler into whatever
				' raised the independent record's event.
				DependentRecord.Save()
			End Sub

			Public Sub Dispose() _
					Implements IDisposable.Dispose

				SetEnabled(False)
			End Sub
		End Class
	End Class

	''' <summary>
	''' Key definition whose IsValidValue checks a KeyValue element by element against the key's
	''' columns, and whose ToPrimaryKey turns text into a KeyValue.
	''' </summary>
	<Serializable()> _
	Public Class PrimaryKey
		Inherits BaseKey

		Public Sub New(ByVal name As String, ByVal tableDef As TableDefinition)
			MyBase.New(name, tableDef)
		End Sub

		Public Overloads Sub AddColumn(ByVal column As BaseColumn)
			MyBase.AddColumn(column)
		End Sub

		''' <summary>
		''' A value is valid only when it has one element per key column, every element name
		''' resolves to a key column, and each element's text parses and passes that column's check.
		''' An element whose text the column cannot parse returns False through the Catch rather
		''' than throwing.
		''' </summary>
		Public Overrides Function IsValidValue(ByVal kv As KeyValue) As Boolean
			If IsNothing(kv) Then
				Return False
			End If

			If Columns.Count <> kv.Count Then
				Return False
			End If

			Dim x As Integer
			' Elements are matched to columns by name, not by position.
			For x = 0 To (kv.Count - 1)
				Dim n As String = kv.ColumnName(x)
				Dim col As BaseColumn = Columns.GetByInternalName(n)

				If IsNothing(col) Then
					' The primary key values may have different names than the internal names.
					col = Columns.GetByAnyName(n)
				End If
				If IsNothing(col) Then Return False

				Try
					Dim v As String = kv.ColumnValue(x)
					Dim cv As ColumnValue = col.ParseValue(v)
					If Not col.IsValidValue(cv) Then
						Return False
					End If
				Catch ex As Exception
					Return False
				End Try
			Next x

			Return True
		End Function

		''' <summary>
		''' Text starting with "&lt;key" is read as XML key markup. Any other text is one raw value
		''' and needs a table with exactly one primary key column, otherwise an exception is thrown.
		''' For example, "42" on a one-column key gives a one-element KeyValue named after that
		''' column holding "42".
		''' </summary>
		Public Shared Function ToPrimaryKey(ByVal keyString As String, ByVal table As TableDefinition) As KeyValue
			If keyString.StartsWith("<key") Then
				Return KeyValue.XmlToKey(keyString)
			End If
			If (IsNothing(table.PrimaryKey) OrElse table.PrimaryKey.Columns.Count <> 1) Then
				Throw New Exception("Invalid primary key value.")
			End If

			Dim col As BaseColumn = CType(table.PrimaryKey.Columns(0), BaseColumn)
			Dim name As String
			' Virtual tables name the element by the column's UniqueName and other tables by
			' InternalName; IsValidValue resolves either through its two lookups.
			If (col.TableDefinition.TableType = TableDefinition.TableTypes.Virtual) Then
				name = col.UniqueName
			Else
				name = col.InternalName
			End If
			Dim k As New KeyValue()
			k.AddElement(name, keyString)
			' A value that KeyValue reports as null gives Nothing rather than an empty key.
			If k.IsNull Then
				Return Nothing
			End If
			Return k
		End Function
	End Class


	''' <summary>
	''' Table access for keyed tables, built from a table definition and a relational data adapter.
	''' </summary>
	<Serializable()> _
	Public Class PhysicalTableAccess
		Inherits TableAccessWithPrimaryKey

		Protected Sub New()
		End Sub

		Public Sub New(ByVal definition As TableDefinition, ByVal dataAdapter As IRelationalDataAdapter)
			Me.New()

			TableDefinition = definition
			Me.DataAdapter = dataAdapter
		End Sub

		<Obsolete("This method will be removed from future versions. Use the DeleteRecords method.")> _
		Public Sub DeleteAll(ByVal filter As BaseFilter)
			' Forwards to DeleteRecords unchanged.
			Me.DeleteRecords(filter)
		End Sub
	End Class

	''' <summary>
	''' Keyed record bound to a PhysicalTableAccess, adding typed access and a DeleteRecord that
	''' runs the full Delete sequence.
	''' </summary>
	Public Class PhysicalRecord
		Inherits RecordWithPrimaryKey


		Public Shadows Property TableAccess() As PhysicalTableAccess
			Get
				Return CType(MyBase.TableAccess, PhysicalTableAccess)
			End Get
			set(Value As PhysicalTableAccess)
				MyBase.TableAccess = Value
			End Set
		End Property

		Protected Friend Sub New(ByVal tableAccess As PhysicalTableAccess)
			MyBase.New(CType(tableAccess, TableAccessWithPrimaryKey))
		End Sub 'New

		Protected Friend Sub New(ByVal rec As PhysicalRecord, ByVal tableAccess As PhysicalTableAccess)
			MyBase.New(CType(rec, RecordWithPrimaryKey), CType(tableAccess, TableAccessWithPrimaryKey))
		End Sub 'New

		Public Shadows Sub DeleteRecord()
			' Calls through IRecordWithPrimaryKey so this shadowing method reaches
			' RecordWithPrimaryKey.DeleteRecord instead of calling itself.
			CType(Me, IRecordWithPrimaryKey).DeleteRecord
		End Sub

	End Class

	''' <summary>
	''' Table access for tables with no primary key, deriving directly from TableAccess.
	''' </summary>
	<Serializable()> _
	Public Class PhysicalKeylessTableAccess
		Inherits TableAccess


		Protected Sub New()
		End Sub

		Public Sub New(ByVal definition As TableDefinition, ByVal adapter As IRelationalDataAdapter)
			Me.New()
			TableDefinition = definition
			DataAdapter = adapter
		End Sub
	End Class


	''' <summary>
	''' Record without a key, so its identity is its full set of column values.
	''' </summary>
	Public Class PhysicalKeylessRecord
		Inherits BaseRecord


		Public Shadows Property TableAccess() As PhysicalKeylessTableAccess
			Get
				Return CType(MyBase.TableAccess, PhysicalKeylessTableAccess)
			End Get
			set(Value As PhysicalKeylessTableAccess)
				MyBase.TableAccess = Value
			End Set
		End Property

		Protected Friend Sub New(ByVal ta As PhysicalKeylessTableAccess)
			MyBase.New(CType(ta, TableAccess))

		End Sub 'New

		Protected Friend Sub New(ByVal rec As PhysicalKeylessRecord, ByVal ta As PhysicalKeylessTableAccess)
			MyBase.New(CType(ta, TableAccess), CType(rec, BaseRecord))
		End Sub 'New

		''' <summary>
		''' Records are equal when their table definitions match and every column value matches; any
		''' exception yields False.
		''' </summary>
		Public Overrides Function Equals(ByVal obj As Object) As Boolean

			Try
				If IsNothing(obj) Then
					Return false
				End If

				If Not GetType(PhysicalKeylessRecord).IsInstanceOfType(obj) Then
					Return False
				End If

				Dim r As PhysicalKeylessRecord = CType(obj, PhysicalKeylessRecord)

				If Not TableAccess.TableDefinition.Equals(r.TableAccess.TableDefinition) Then
					Return False
				End If

				Dim col As BaseColumn
				For Each col In r.TableAccess.TableDefinition.Columns
					Dim myValue As Object = GetValue(col).Value
					Dim otherValue As Object = r.GetValue(col).Value
					' A column is skipped when both values are Nothing. Nothing against 5, or 5
					' against Nothing, returns False, and 5 against 5 moves on to the next column.
					If Not IsNothing(myValue) OrElse Not IsNothing(otherValue) Then
						If IsNothing(myValue) OrElse Not myValue.Equals(otherValue) Then
							Return False
						End If
					End If
				Next col

				Return True
			Catch
				Return False
			End Try
		End Function

		''' <summary>
		''' Hashes the string form of the first column's value; any failure gives -1.
		''' </summary>
		Public Overrides Function GetHashCode() As Integer

			Try
				Dim pk As Object = GetValue(TableAccess.TableDefinition.Columns(0))
				If IsNothing(pk) Then
					Return -1
				Else
					Return pk.ToString().GetHashCode()
				End If
			Catch
				Return -1
			End Try
		End Function

	End Class

End Namespace
