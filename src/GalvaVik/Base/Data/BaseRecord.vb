' Abstract base for table records: it keeps column values in a RecordValue indexed by the table's
' column list and tracks writable, valid, saved, exists-in-database and auto-save flags. Save
' needs an ambient SqlTransaction. It raises cancelable saving and inserting or updating events,
' runs OnSave, which inserts or updates, and then raises the matching done events. Records hook
' the current transaction's events: on Committing they auto-save if valid, enabled and unsaved; on
' Released they throw if still unsaved; after commit or rollback, persisted records are marked
' invalid. Shared helpers evaluate string expressions such as "ID" or "FV:Name" against a record
' and copy records.
Option Strict On
Option Explicit On 

#Region " Imports "

Imports System
Imports System.Globalization
Imports System.Collections
Imports GalvaVik.Base.Resources
Imports GalvaVik.Base.Utils

Imports GalvaVik.Base.Data.SqlProvider

#End Region ' Imports

Namespace GalvaVik.Base.Data
	''' <summary>
	''' Base class for all of the generated Record classes.
	''' </summary>
	Partial Public MustInherit Class BaseRecord
		Implements IRecord
		Implements ICacheableRecord
		Implements ISavesData
		Implements IRecordWithTriggerEvents


		''' <summary>
		''' Names used by EvaluateExpression. DK, ID and PK are whole expressions. The others are
		''' prefixes written before a colon, as in "FK:KeyName" or "FVS:Price".
		''' </summary>
		Public Const DK_CONST As String = "DK"
		Public Const PK_CONST As String = "ID"
		Public Const PK_CONST2 As String = "PK"
		Public Const PREFIX_FK As String = "FK"
		Public Const PREFIX_FV As String = "FV"
		Public Const PREFIX_FV2 As String = "CV"
		Public Const PREFIX_FVS As String = "FVS"
		Public Const PREFIX_FVS2 As String = "CVS"
		Public Const PREFIX_FDV As String = "FDV"
		Public Const PREFIX_FDV2 As String = "CDV"
		''' <summary>
		''' Looked up by IsKnownExpressionPrefix, which upper-cases its input, and by
		''' ContainsKnownExpressionPrefix, which searches substrings case-sensitively.
		''' </summary>
		Private Shared KnownPrefixes() As String = {DK_CONST, PK_CONST, _
		  PK_CONST2, PREFIX_FK, PREFIX_FV, PREFIX_FV2, PREFIX_FVS, PREFIX_FVS2, _
		  PREFIX_FDV, PREFIX_FDV2}

		''' <summary>
		''' The saving and saved events are private, so handlers can only attach through the
		''' ISavesData interface.
		''' </summary>
		Private Event SavingRecord(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements ISavesData.SavingData
		Private Event SavedRecord(ByVal sender As Object, ByVal e As System.EventArgs) Implements ISavesData.SavedData

		Public Event UpdatedRecord(ByVal sender As Object, ByVal e As System.EventArgs) Implements IRecordWithTriggerEvents.UpdatedRecord
		Public Event UpdatingRecord(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements IRecordWithTriggerEvents.UpdatingRecord

		Public Event DeletingRecord(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements IRecordWithTriggerEvents.DeletingRecord
		Public Event DeletedRecord(ByVal sender As Object, ByVal e As System.EventArgs) Implements IRecordWithTriggerEvents.DeletedRecord

		Public Event InsertedRecord(ByVal sender As Object, ByVal e As System.EventArgs) Implements IRecordWithTriggerEvents.InsertedRecord
		Public Event InsertingRecord(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements IRecordWithTriggerEvents.InsertingRecord

		Protected Overridable Sub OnInsertingRecord(ByVal e As System.ComponentModel.CancelEventArgs)
			RaiseEvent InsertingRecord(Me, e)
		End Sub

		Protected Overridable Sub OnInsertedRecord(ByVal e As System.EventArgs)
			RaiseEvent InsertedRecord(Me, e)
		End Sub


		Protected Overridable Sub OnUpdatingRecord(ByVal e As System.ComponentModel.CancelEventArgs)
			RaiseEvent UpdatingRecord(Me, e)
		End Sub

		Protected Overridable Sub OnUpdatedRecord(ByVal e As System.EventArgs)
			RaiseEvent UpdatedRecord(Me, e)
		End Sub


		Protected Overridable Sub OnDeletingRecord(ByVal e As System.ComponentModel.CancelEventArgs)
			RaiseEvent DeletingRecord(Me, e)
		End Sub

		Protected Overridable Sub OnDeletedRecord(ByVal e As System.EventArgs)
			RaiseEvent DeletedRecord(Me, e)
		End Sub

		''' <summary>
		''' Forwards to the overload with EventArgs.Empty, so overriding either overload changes
		''' what callers of this one get.
		''' </summary>
		Public Overridable Sub Save() Implements IRecord.Save
			Me.Save(EventArgs.Empty)
		End Sub

		'Currently not doing anything with e, doing it to be consistent with managed code always using args.
		Public Overridable Sub Save(ByVal e As System.EventArgs)
			' IsSaved is False whenever the record is not in the database, so a new record never
			' returns early here.
			If Me.IsSaved Then Return

			' Saving outside a transaction is refused before any event fires, so no handler runs
			' for a failed call.
			If IsNothing(SqlTransaction.GetExistingTransaction()) Then
				Throw New InvalidOperationException( _
				  "BaseRecord.Save() called with no surrounding SqlTransaction boundary.")
			End If

			' need to determine value of IsExists Property before calling OnSave because that accesses 
			' the value itself and it may be changing during a call to OnSave
			Dim bShouldInsert As Boolean = Me.IsExistsInDatabase = False

			'Raise Saving events 
			Dim ce As New System.ComponentModel.CancelEventArgs()
			' One CancelEventArgs is shared. If a SavingData handler cancels, the inserting or
			' updating events are skipped, and so is everything that follows.
			OnSavingData(ce)
			If (Not ce.Cancel) Then
				If bShouldInsert Then
					OnInsertingRecord(ce)
				Else
					OnUpdatingRecord(ce)
				End If
			End If

			' A cancel from any earlier handler skips OnSave and all the done events, so the
			' record stays as it was.
			If (Not ce.Cancel) Then
				'Save Changes 
				OnSave(e)

				'Raise Saved events 
				Dim ea As EventArgs = EventArgs.Empty
				If bShouldInsert Then
					OnInsertedRecord(ea)
				Else
					OnUpdatedRecord(ea)
				End If
				OnSavedData(ea)
			End If
		End Sub

		Protected Overridable Sub OnSavingData(ByVal e As System.ComponentModel.CancelEventArgs)
			RaiseEvent SavingRecord(Me, e)
		End Sub
		''' <summary>
		''' The default path goes through OnSaveHelper. An override that does not call the base
		''' skips the table's permission checks and the insert or update.
		''' </summary>
		Protected Overridable Sub OnSave(ByVal e As EventArgs)
			Me.OnSaveHelper()
		End Sub
		Protected Overridable Sub OnSavedData(ByVal e As EventArgs)
			RaiseEvent SavedRecord(Me, e)
		End Sub

		Private _TableAccess As TableAccess
		''' <summary>
		''' Most members dereference TableAccess.TableDefinition, so this must be set before values
		''' are read, written or saved.
		''' </summary>
		Public Property TableAccess() As TableAccess
			Get
				Return Me._TableAccess
			End Get
			Set(ByVal Value As TableAccess)
				Me._TableAccess = Value
			End Set
		End Property

		''' <summary>
		''' The exact inverse of the internal IsWritable flag.
		''' </summary>
		Public Overridable ReadOnly Property IsReadOnly() As Boolean Implements IRecord.IsReadOnly
			Get
				Return Not (Me.IsWritable)
			End Get
		End Property

		''' <summary>
		''' Reports IsExistsInDatabase, so a record counts as created once it is known to exist,
		''' whether or not it has been saved since.
		''' </summary>
		Public Overridable ReadOnly Property IsCreated() As Boolean Implements IRecord.IsCreated
			Get
				Return Me.IsExistsInDatabase
			End Get
		End Property

		''' <summary>
		''' Passes Nothing as the second constructor argument.
		''' </summary>
		Protected Sub New(ByVal ta As TableAccess)
			Me.New(ta, Nothing)
		End Sub

		''' <summary>
		''' An existing record is updated only if the table allows modification, and only if some
		''' value changed; an unchanged record performs no write. A new record is inserted only if
		''' the table allows creation. An exception here escapes Save after the inserting or
		''' updating events have fired but before the done events.
		''' </summary>
		Private Sub OnSaveHelper()
			If Me.IsExistsInDatabase Then
				If (Not Me.TableAccess.TableDefinition.IsAllowsRecordModification()) Then
					Throw New InvalidOperationException(RU.GetErrMsg_TableDoesNotAllowRecordUpdate(Me.TableAccess.TableDefinition))
				End If
				If DirectCast(Me, ICacheableRecord).IsAnyValueChanged Then
					Me.UpdateRecordData()
				End If
			Else
				If (Not Me.TableAccess.TableDefinition.IsAllowsRecordCreation()) Then
					Throw New InvalidOperationException(RU.GetErrMsg_TableDoesNotAllowNewRecords(Me.TableAccess.TableDefinition))
				End If
				Me.InsertRecordData()
			End If
		End Sub
		''' <summary>
		''' The default throws the same "update not allowed" error, so only subclasses that override
		''' this can update rows.
		''' </summary>
		Protected Overridable Sub UpdateRecordData()
			Throw New InvalidOperationException(RU.GetErrMsg_TableDoesNotAllowRecordUpdate(Me.TableAccess.TableDefinition))
		End Sub
		''' <summary>
		''' A plain alias for Save, including its transaction requirement.
		''' </summary>
		<Obsolete("This member will be removed from future versions. Use the Save method instead.")> _
		Public Sub Create() Implements IRecord.Create
			Me.Save()
		End Sub

#Region " INTERNAL ICacheableRecord Implementation "

		''' <summary>
		''' Auto-implemented key value, reachable by subclasses and friend classes.
		''' </summary>
		Protected Friend Property PrimaryKeyValue() As KeyValue

		Private _TemporaryId As String
		Private Property VirtualID() As String Implements ICacheableRecord.VirtualID
			Get
				Return Me._TemporaryId
			End Get
			Set(ByVal Value As String)
				Me._TemporaryId = Value
			End Set
		End Property


		Private _RecordValue As RecordValue
		Private Property RecordValue() As RecordValue Implements ICacheableRecord.RecordValue
			Get
				Return Me._RecordValue
			End Get
			Set(ByVal Value As RecordValue)
				Me._RecordValue = Value
			End Set
		End Property


		''' <summary>
		''' Per-column changed flags exposed through ICacheableRecord; SetValue sets them through
		''' SetIsValueChanged.
		''' </summary>
		Private _ColumnChanged() As Boolean
		Private Property ValuesChanged() As Boolean() Implements ICacheableRecord.ValuesChanged
			Get
				Return Me._ColumnChanged
			End Get
			Set(ByVal Value As Boolean())
				Me._ColumnChanged = Value
			End Set
		End Property

		Private _IsValid As Boolean
		Private Property IsValid() As Boolean Implements ICacheableRecord.IsValid
			Get
				Return Me._IsValid
			End Get
			Set(ByVal Value As Boolean)
				' Like the other flag setters, this fires its change hook only on a real change,
				' so assigning the same value twice calls OnIsValidChanged once.
				If Me._IsValid = Value Then Return
				Me._IsValid = Value
				Me.OnIsValidChanged()
			End Set
		End Property
		Protected Overridable Sub OnIsValidChanged()
		End Sub

		Private _IsSaved As Boolean
		''' <summary>
		''' The getter returns False for a record not in the database, whatever the stored flag
		''' says.
		''' </summary>
		Protected Overridable Property IsSaved() As Boolean
			Get
				If Not Me.IsExistsInDatabase Then
					Return False
				End If
				Return Me._IsSaved
			End Get
			Set(ByVal Value As Boolean)
				If Me._IsSaved = Value Then Return
				Me._IsSaved = Value
				Me.OnIsSavedChanged()
			End Set
		End Property
		''' <summary>
		''' Marking a record saved also marks it as existing in the database. Clearing the flag
		''' leaves IsExistsInDatabase unchanged.
		''' </summary>
		Protected Overridable Sub OnIsSavedChanged()
			If Me._IsSaved Then
				Me.IsExistsInDatabase = True
			End If
		End Sub

		Private _IsWritable As Boolean
		Private Property IsWritable() As Boolean Implements ICacheableRecord.IsWritable
			Get
				Return Me._IsWritable
			End Get
			Set(ByVal Value As Boolean)
				If Me._IsWritable = Value Then Return
				Me._IsWritable = Value
				Me.OnIsWritableChanged()
			End Set
		End Property
		Protected Overridable Sub OnIsWritableChanged()
		End Sub

		Private _IsExistsInDatabase As Boolean
		Protected Overridable Property IsExistsInDatabase() As Boolean
			Get
				Return Me._IsExistsInDatabase
			End Get
			Set(ByVal Value As Boolean)
				If Me._IsExistsInDatabase = Value Then Return
				Me._IsExistsInDatabase = Value
				Me.OnIsExistsInDatabaseChanged()
			End Set
		End Property
		Protected Overridable Sub OnIsExistsInDatabaseChanged()
		End Sub

		Private _IsAutoSaveEnabled As Boolean
		Private Property IsAutoSaveEnabled() As Boolean Implements ICacheableRecord.IsAutoSaveEnabled
			Get
				Return Me._IsAutoSaveEnabled
			End Get
			Set(ByVal Value As Boolean)
				If Me._IsAutoSaveEnabled = Value Then Return
				Me._IsAutoSaveEnabled = Value
				Me.OnIsAutoSaveEnabledChanged()
			End Set
		End Property
		Protected Overridable Sub OnIsAutoSaveEnabledChanged()
		End Sub

		''' <summary>
		''' The index is the column's position in the table's column list, so
		''' RecordValue.ColumnValues must follow that order. GetColumnIndex gives -1 for a Nothing
		''' column.
		''' </summary>
		Private Function GetInternalValue(ByVal col As BaseColumn) As ColumnValue Implements ICacheableRecord.GetInternalValue
			Dim i As Integer = Me.GetColumnIndex(col)
			Dim cv As ColumnValue = Me.RecordValue.ColumnValues(i)
			Return cv
		End Function
		Private Sub SetInternalValue(ByVal col As BaseColumn, ByVal val As ColumnValue) Implements ICacheableRecord.SetInternalValue
			Dim i As Integer = Me.GetColumnIndex(col)
			Me.RecordValue.ColumnValues(i) = val
		End Sub

		''' <summary>
		''' Builds the key from this record's current values; the True argument differs from the
		''' public GetValue overload. A key that cannot be built (ArgumentException) or whose values
		''' are all null yields Nothing.
		''' </summary>
		Private Function GetInternalValue(ByVal key As ForeignKey) As KeyValue Implements ICacheableRecord.GetInternalValue
			If IsNothing(key) Then Throw New ArgumentNullException("key")
			Dim kv As New KeyValue
			Try
				kv.AddElements(key, Me, True)
			Catch ex As ArgumentException
				Return Nothing
			End Try
			If kv.IsNull Then Return Nothing
			Return kv
		End Function
		''' <summary>
		''' Writes raw values without the writable checks or changed flags of SetValue. Each
		''' foreign-key column takes the value of its parent column in val, so val must not be
		''' Nothing.
		''' </summary>
		Private Sub SetInternalValue(ByVal key As ForeignKey, ByVal val As KeyValue) Implements ICacheableRecord.SetInternalValue
			If IsNothing(key) Then Throw New ArgumentNullException("key")
			Dim c As BaseColumn
			For Each c In key.Columns
				Dim pc As BaseColumn = key.GetParentColumn(c)
				Dim cv As ColumnValue = val.GetColumnValue(pc)
				Me.SetInternalValue(c, cv)
			Next
		End Sub

		Private Function GetInternalValue(ByVal key As PrimaryKey) As KeyValue Implements ICacheableRecord.GetInternalValue
			If IsNothing(key) Then Throw New ArgumentNullException("key")
			Dim kv As New KeyValue
			Try
				kv.AddElements(key, Me, True)
			Catch ex As ArgumentException
				Return Nothing
			End Try
			If kv.IsNull Then Return Nothing
			Return kv
		End Function
		''' <summary>
		''' Unlike the foreign-key version, each column's value is looked up by that same column in
		''' val.
		''' </summary>
		Private Sub SetInternalValue(ByVal key As PrimaryKey, ByVal val As KeyValue) Implements ICacheableRecord.SetInternalValue
			If IsNothing(key) Then Throw New ArgumentNullException("key")
			Dim c As BaseColumn
			For Each c In key.Columns
				Dim cv As ColumnValue = val.GetColumnValue(c)
				Me.SetInternalValue(c, cv)
			Next
		End Sub

		''' <summary>
		''' The checksum lives on the RecordValue, not on the record.
		''' </summary>
		Private Sub SetInternalValue(ByVal val As CheckSumValue) Implements ICacheableRecord.SetInternalValue
			Me.RecordValue.CheckSumValue = val
		End Sub

#End Region ' Internal ICacheableRecord Implementation

#Region " IRecord Implementation "

		''' <summary>
		''' When no value is cached, the column parses Nothing, so each column type decides how a
		''' missing value looks. A cached value is returned as it is.
		''' </summary>
		Public Overridable Function GetValue(ByVal col As BaseColumn) As ColumnValue Implements IRecord.GetValue
			Dim cv As ColumnValue = DirectCast(Me, ICacheableRecord).GetInternalValue(col)
			If IsNothing(cv) Then
				Return col.ParseDatabaseValue(cv)
			Else
				Return cv
			End If
		End Function

		''' <summary>
		''' Rejects writes to a read-only record or a read-only column before comparing values.
		''' </summary>
		Public Overridable Sub SetValue(ByVal val As ColumnValue, ByVal col As BaseColumn) Implements IRecord.SetValue
			If (Not Me.IsWritable) Then
				Throw New InvalidOperationException("The object is ReadOnly and cannot be modified.")
			End If

			If (col.IsValuesReadOnly) Then
				Throw New ArgumentException("The specified column is ReadOnly and cannot be modified.", "col")
			End If

			Dim origvalue As ColumnValue = DirectCast(Me, ICacheableRecord).GetInternalValue(col)

			' Nothing over Nothing, or a value equal to the current one, is a no-op: no flag
			' changes and the record stays saved. Nothing over a real value still counts as a
			' change.
			If (IsNothing(val) AndAlso IsNothing(origvalue)) Then
				Return
			End If

			If Not IsNothing(val) AndAlso val.Equals(origvalue) Then
				Return
			End If


			' Storing the value, clearing IsSaved and flagging the column together make the next
			' Save write the row. They also make TransactionReleased and TransactionCommitting
			' treat the record as dirty.
			DirectCast(Me, ICacheableRecord).SetInternalValue(col, val)
			Me.IsSaved = False
			DirectCast(Me, ICacheableRecord).SetIsValueChanged(col, True)
		End Sub

		''' <summary>
		''' The key must belong to this record's table; a key from another table raises
		''' ArgumentOutOfRangeException rather than returning Nothing.
		''' </summary>
		Public Overridable Function GetValue(ByVal key As ForeignKey) As KeyValue Implements IRecord.GetValue
			If IsNothing(key) Then Throw New ArgumentNullException("key")
			If Not Me.TableAccess.TableDefinition.Equals(key.TableDefinition) Then
				Throw New ArgumentOutOfRangeException("key", key, RU.GetErrMsg(RU.ErrRes.InvalidRecordFK_WrongTable))
			End If

			Dim kv As New KeyValue()
			Try
				kv.AddElements(key, Me)
			Catch ex As ArgumentException
				Return Nothing
			End Try
			If kv.IsNull Then Return Nothing
			Return kv
		End Function
		''' <summary>
		''' Each foreign-key column takes the value of its referenced primary-key column by name,
		''' parsed by the foreign-key column. Each write goes through the public SetValue, so
		''' read-only checks and change flags apply. If one column fails, columns already written
		''' stay changed.
		''' </summary>
		Public Overridable Sub SetValue(ByVal val As KeyValue, ByVal key As ForeignKey) Implements IRecord.SetValue
			If IsNothing(key) Then Throw New ArgumentNullException("key")
			If Not Me.TableAccess.TableDefinition.Equals(key.TableDefinition) Then
				Throw New ArgumentOutOfRangeException("key", key, RU.GetErrMsg(RU.ErrRes.InvalidRecordFK_WrongTable))
			End If

			If Not key.IsValidValue(val) Then
				Throw New ArgumentOutOfRangeException("val", val, RU.GetErrMsg_InvalidFKValue(key))
			End If

			Dim fc As BaseColumn
			For Each fc In key.Columns
				Dim pcn As String = key.GetPrimaryKeyColumnName(fc)
				Dim fcv As ColumnValue = fc.ParseDatabaseValue(val.ColumnValueByName(pcn))
				Me.SetValue(fcv, fc)
			Next
		End Sub

		''' <summary>
		''' Formatting and parsing are delegated to the column; SetString therefore shares all of
		''' SetValue's checks.
		''' </summary>
		Public Overridable Function GetString(ByVal col As BaseColumn) As String Implements IRecord.GetString
			Dim s As String = col.FormatValue(Me.GetValue(col))
			Return s
		End Function
		Public Overridable Sub SetString(ByVal val As String, ByVal col As BaseColumn) Implements IRecord.SetString
			Me.SetValue(col.ParseValue(val), col)
		End Sub

		''' <summary>
		''' Uses the column's display formatting, which may differ from the GetString form.
		''' </summary>
		Public Function GetDisplayString(ByVal col As BaseColumn) As String
			Dim cv As ColumnValue = Me.GetValue(col)
			Dim s As String = col.ToDisplayString(cv)
			Return s
		End Function

		''' <summary>
		''' Returns Nothing when the record is not created, the table has no default key, or the key
		''' values are all null. Any exception is logged to the event log and also gives Nothing, so
		''' callers cannot tell a failure from a missing key.
		''' </summary>
		Public Overridable Function GetDefaultID() As KeyValue Implements IRecord.GetDefaultID
			Try
				If Me.IsCreated AndAlso Me.TableAccess.TableDefinition.IsHasDefaultKey Then
					Dim kv As New KeyValue()
					kv.AddElements(Me.TableAccess.TableDefinition.DefaultKey, Me)
					If kv.IsNull Then Return Nothing
					Return kv
				End If
			Catch ex As Exception
				Dim sMethod As String = "Error in {0}.GetDefaultID()."
				Dim sMsg As String = String.Format(sMethod, Me.GetType().ToString())
				MiscUtils.LogGalvaVikEvent(sMsg + vbCrLf + ex.ToString(), EventLogEntryType.Error)
			End Try
			Return Nothing
		End Function

#End Region ' IRecord Implementation

#Region " Transaction Event Handling "

#Region " Support Methods used only by friendly classes and subclasses "

		''' <summary>
		''' Read-only records listen only for Committed and RolledBack; writable records also get
		''' Committing (auto-save) and Released (dirty check).
		''' </summary>
		Protected Overridable Sub RegisterTransactionEventHandlers(ByVal trans As SqlTransaction)
			If Not Me.IsReadOnly Then
				AddHandler trans.Committing, AddressOf TransactionCommitting
				AddHandler trans.Released, AddressOf TransactionReleased
			End If

			AddHandler trans.Committed, AddressOf TransactionCommitted
			AddHandler trans.RolledBack, AddressOf TransactionRolledBack
		End Sub
		''' <summary>
		''' The interface member forwards to the overridable method so subclass overrides apply to
		''' calls from the cache.
		''' </summary>
		Private Sub ICacheableRecord_RegisterTransactionEventHandlers(ByVal trans As SqlTransaction) Implements ICacheableRecord.RegisterTransactionEventHandlers
			Me.RegisterTransactionEventHandlers(trans)
		End Sub

		''' <summary>
		''' IsReadOnly is checked again here, so it must have the same value as at registration for
		''' the same set of handlers to be removed.
		''' </summary>
		Protected Overridable Sub UnregisterTransactionEventHandlers(ByVal trans As SqlTransaction)
			If Not Me.IsReadOnly Then
				RemoveHandler trans.Committing, AddressOf TransactionCommitting
				RemoveHandler trans.Released, AddressOf TransactionReleased
			End If

			RemoveHandler trans.Committed, AddressOf TransactionCommitted
			RemoveHandler trans.RolledBack, AddressOf TransactionRolledBack
		End Sub
		Private Sub ICacheableRecord_UnregisterTransactionEventHandlers(ByVal trans As SqlTransaction) Implements ICacheableRecord.UnregisterTransactionEventHandlers
			Me.UnregisterTransactionEventHandlers(trans)
		End Sub

#End Region ' Support Methods used only by friendly classes and subclasses

#Region " Support Methods Only used by this class "

		''' <summary>
		''' These overloads use the ambient transaction and do nothing when there is none.
		''' </summary>
		Protected Sub RegisterTransactionEventHandlers()
			Dim trans As SqlTransaction = SqlTransaction.GetExistingTransaction()
			If Not IsNothing(trans) Then
				Me.RegisterTransactionEventHandlers(trans)
			End If
		End Sub

		Protected Sub UnregisterTransactionEventHandlers()
			Dim trans As SqlTransaction = SqlTransaction.GetExistingTransaction()
			If Not IsNothing(trans) Then
				Me.UnregisterTransactionEventHandlers(trans)
			End If
		End Sub

#End Region ' Support Methods Only used by this class

#Region " Default Transaction Event Handlers "

		''' <summary>The Default BaseRecord Transaction Committing processing is to
		''' save this record if IsValid and IsAutoSaveEnabled are both true.</summary>
		Protected Overridable Sub TransactionCommitting(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
			' Does nothing when there are no arguments or another handler already cancelled the
			' commit.
			If Not IsNothing(e) Then
				If e.Cancel Then Return

				' Auto-saves only a valid, auto-save-enabled, unsaved record. On failure it
				' cancels the commit and rethrows.
				If Me.IsValid AndAlso Me.IsAutoSaveEnabled AndAlso Not Me.IsSaved Then
					Try
						Me.Save()
					Catch ex As Exception
						e.Cancel = True
						Throw ex
					End Try
				End If
			End If
		End Sub

		''' <summary>If this object is not ReadOnly transitioned to the Committed state
		''' this IsValid flag is set to false.</summary>
		Protected Overridable Sub TransactionCommitted(ByVal sender As Object, ByVal e As System.EventArgs)
			' Committed and RolledBack both mark persisted records invalid so their cached
			' contents are not reused. New records that never reached the database keep their
			' flag.
			Me.InvalidateContentsIfExistsInDatabase()
		End Sub

		''' <summary>If this object is not ReadOnly transitioned to the RolledBack state
		''' this IsValid flag is set to false.</summary>
		Protected Overridable Sub TransactionRolledBack(ByVal sender As Object, ByVal e As System.EventArgs)
			Me.InvalidateContentsIfExistsInDatabase()
		End Sub

		''' <summary>Validates dirty state at Release time for AutoSave objects.</summary>
		Protected Overridable Sub TransactionReleased(ByVal sender As Object, ByVal e As System.EventArgs)
			' A writable auto-save record that is still valid and unsaved when the transaction is
			' released makes the release throw.
			If Me.IsValid AndAlso Me.IsAutoSaveEnabled AndAlso Not Me.IsSaved Then
				Throw New InvalidOperationException( _
				  "The transaction contains modified record objects and must be committed or rolled back.")
			End If
		End Sub

#End Region ' Default Transaction Event Handlers

#Region " Support Method for the Transaction Event Handlers "

		''' <summary>
		''' For example, a valid record loaded from the database becomes invalid; a valid record not
		''' yet inserted stays valid.
		''' </summary>
		Private Sub InvalidateContentsIfExistsInDatabase()
			If Me.IsValid AndAlso Me.IsExistsInDatabase Then
				Me.IsValid = False
			End If
		End Sub

#End Region ' Support Method for the Transaction Event Handlers

#End Region ' Transaction Event Handling

#Region " Record Helper Functions Shared by BaseRecord SubClasses "

		' Used by update methods to determine if this record has foreign keys to rec.
		Public Function HasForeignKeysToRecord(ByVal rec As BaseRecord) As Boolean
			' Compares tables only, not key values. It returns True if any foreign key of this
			' table references rec's table, even if the two records are unrelated.
			If rec Is Nothing OrElse rec.TableAccess Is Nothing OrElse rec.TableAccess.TableDefinition Is Nothing Then
				' Record is invalid and therefore can't have FKs into it.
				Return False
			End If
			Dim fk As ForeignKey
			For Each fk In Me.TableAccess.TableDefinition.ForeignKeys
				If Not fk Is Nothing AndAlso fk.PrimaryKeyTableDefinition.Equals(rec.TableAccess.TableDefinition) Then
					Return True
				End If
			Next
			Return False
		End Function

		' Used by subclasses and by the ICacheableRecord.GetInternalValue methods
		Protected Function GetColumnIndex(ByVal column As BaseColumn) As Integer
			' A Nothing column gives -1 without touching the column list.
			If Not IsNothing(column) Then
				Return Me.TableAccess.TableDefinition.ColumnList.IndexOf(column)
			Else
				Return -1
			End If
		End Function

		''' <summary>
		''' Resolves the record class by name, ignoring case, without throwing; an unresolved name
		''' gives a Nothing type. A table that does not implement ITableWithPrimaryKey yields a
		''' keyless hash key.
		''' </summary>
		Protected Friend Shared Function CreateHashKey(ByVal t As TableAccess, ByVal recordID As KeyValue, ByVal bIsWritable As Boolean) As RecordCacheHashKey
			Dim rt As Type = Type.GetType(t.RecordClassName, False, True)
			Dim isKeyless As Boolean = Not TypeOf t Is ITableWithPrimaryKey
			Dim RecHash As New RecordCacheHashKey(bIsWritable, isKeyless, rt, recordID, Nothing)
			Return RecHash
		End Function

		Public Function EvaluateExpression(ByVal expression As String) As Object Implements IRecord.EvaluateExpression
			Return BaseRecord.EvaluateExpression(Me, expression)
		End Function
		''' <summary>
		''' Case-insensitive: "fv" matches PREFIX_FV after upper-casing.
		''' </summary>
		Public Shared Function IsKnownExpressionPrefix(ByVal prefix As String) As Boolean
			If IsNothing(prefix) Then Return False
			Return (Array.IndexOf(KnownPrefixes, StringUtils.InvariantUCase(prefix)) >= 0)
		End Function
		''' <summary>
		''' A case-sensitive substring search over the whole value. "fv:Name" is not detected, while
		''' any text containing "ID", such as "VIDEO", is.
		''' </summary>
		Public Shared Function ContainsKnownExpressionPrefix(ByVal value As String) As Boolean
			If IsNothing(value) Then Return False
			Dim i As Integer
			For i = 0 To KnownPrefixes.Length - 1
				If value.IndexOf(KnownPrefixes(i)) >= 0 Then Return True
			Next
			Return False
		End Function
		Public Shared Function EvaluateExpression(ByVal r As IRecord, ByVal _
		  expression As String) As Object
			If IsNothing(r) Then Throw New ArgumentNullException("r")
			If IsNothing(expression) Then Throw New ArgumentNullException("expression")

			' Only the DK, ID and PK checks use this upper-cased copy, so "id" matches PK_CONST
			' while prefixes below must be upper case.
			Dim uec As String = expression.ToUpper(CultureInfo.InvariantCulture)

			Select Case uec
				Case DK_CONST
					Return r.GetDefaultID()

				Case PK_CONST, PK_CONST2
					If TypeOf r Is IRecordWithPrimaryKey Then
						Return (DirectCast(r, IRecordWithPrimaryKey)).GetID()
					Else
						Dim s As String = RU.GetErrMsg(RU.ErrRes.RecordMissingPK)
						Throw New InvalidOperationException(s)
					End If

			End Select

			' The prefix is the text before the first colon, compared case-sensitively. An
			' expression with no colon makes Substring get a length of -1 and throw
			' ArgumentOutOfRangeException.
			Dim ss As String = expression.Substring(0, expression.IndexOf(":"c))
			Select Case ss
				Case PREFIX_FK
					' For "FK:Owner", the key name is "Owner". An unknown name throws instead of
					' returning Nothing.
					Dim fkn As String = expression.Substring(ss.Length + 1)
					Dim fk As ForeignKey = r.TableAccess.TableDefinition.GetForeignKeyByKeyName(fkn)
					If IsNothing(fk) Then
						Dim m As String = RU.GetErrMsg_RecordMissingFK(fkn)
						Throw New InvalidOperationException(m)
					End If
					Dim kv As KeyValue = r.GetValue(fk)
					Return kv

				' For "FVS:Price", ss is "FVS" and cn is "Price". The column is found by any of
				' its names, then the inner Select picks the result form.
				Case PREFIX_FV, PREFIX_FV2, PREFIX_FVS, PREFIX_FVS2, PREFIX_FDV, PREFIX_FDV2
					Dim cn As String = expression.Substring(ss.Length + 1)
					Dim col As BaseColumn = r.TableAccess.TableDefinition.ColumnList.GetByAnyName(cn)
					If IsNothing(col) Then
						Dim m As String = RU.GetErrMsg_RecordMissingColumn(cn)
						Throw New InvalidOperationException(m)
					End If
					' FVS/CVS return the formatted string, FDV/CDV the display string, and FV/CV
					' the raw ColumnValue.
					Select Case ss
						Case PREFIX_FVS, PREFIX_FVS2
							Dim s As String = r.GetString(col)
							Return s
						Case PREFIX_FDV, PREFIX_FDV2
							Dim cv As ColumnValue = r.GetValue(col)
							Dim s As String = col.ToDisplayString(cv)
							Return s
						Case Else
							Dim cv As ColumnValue = r.GetValue(col)
							Return cv
					End Select

				Case Else
					Throw New ArgumentOutOfRangeException("expression", expression, RU.GetErrMsg_InvalidRecordExpression(expression))
			End Select
		End Function
		''' <summary>
		''' Results come back in the same order as the expressions. Each call goes through the
		''' record's own EvaluateExpression, so overrides apply.
		''' </summary>
		Public Shared Function EvaluateExpressions(ByVal r As IRecord, ByVal expressions() As String) As Object()
			Dim lst As New ArrayList(expressions.Length)
			Dim expression As String
			For Each expression In expressions
				lst.Add(r.EvaluateExpression(expression))
			Next
			Return lst.ToArray()
		End Function

		''' <summary>
		''' Creates a new record on the same table and copies every non-read-only column through
		''' SetValue, so the new record must be writable. Read-only columns keep whatever
		''' CreateRecord gave them.
		''' </summary>
		Public Shared Function Copy(ByVal r As IRecord, ByVal bCreateImmediately As Boolean) As IRecord
			If IsNothing(r) Then Throw New ArgumentNullException("r")
			If Not r.TableAccess.TableDefinition.IsAllowsRecordCreation Then _
			  Throw New ArgumentException("The record's table does not allow record creation.", "r")

			Dim ta As ITable = r.TableAccess
			Dim newr As IRecord = ta.CreateRecord(Nothing)
			Dim col As BaseColumn
			For Each col In ta.TableDefinition.ColumnList
				If Not col.IsValuesReadOnly Then
					newr.SetValue(r.GetValue(col), col)
				End If
			Next
			' Create calls Save, so copying with immediate creation needs an ambient
			' SqlTransaction.
			If bCreateImmediately Then _
			  newr.Create()

			Return newr
		End Function

#End Region ' Record Helper Functions Shared by BaseRecord SubClasses

	End Class

End Namespace
