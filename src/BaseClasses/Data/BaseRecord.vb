Imports System.ComponentModel
Imports BaseClasses.Utils
Imports BaseClasses.Data.SqlProvider

Namespace BaseClasses.Data

    ''' <summary>
    ''' Represents a single database record and its data.
    ''' </summary>
    Partial Public MustInherit Class BaseRecord
        Implements IRecord, ICacheableRecord, ISavesData, IRecordWithTriggerEvents

#Region "Trigger event definitions"

#Region "ReadingRecord"

        Public Event ReadingRecord(ByVal sender As Object, ByVal e As CancelEventArgs) _
 Implements IRecordWithTriggerEvents.ReadingRecord

        ''' <summary>
        ''' Triggered before reading record data. 
        ''' This event can be canceled to prevent loading this record's data.
        ''' </summary>
        Protected Overridable Sub OnReadingRecord(ByVal e As CancelEventArgs)
            RaiseEvent ReadingRecord(Me, e)
        End Sub

#End Region

#Region "ReadRecord"

        Public Event ReadRecord(ByVal sender As Object, ByVal e As EventArgs) _
 Implements IRecordWithTriggerEvents.ReadRecord

        ''' <summary>
        ''' Triggered after reading record data.
        ''' </summary>
        ''' <remarks>
        ''' Do not perform UI logic; this is executed both for interactive and non-interactive
        ''' callers, such as the exporting template and from a RecordManager.
        ''' </remarks>
        Public Overridable Sub OnReadRecord(ByVal e As EventArgs) Implements IRecordWithTriggerEvents.OnReadRecord
            RaiseEvent ReadRecord(Me, e)
        End Sub

#End Region

#Region "InsertingRecord"

        Public Event InsertingRecord(ByVal sender As Object, ByVal e As CancelEventArgs) _
 Implements IRecordWithTriggerEvents.InsertingRecord

        ''' <summary>
        ''' Triggered before creating the record in the database.
        ''' This event can be canceled to prevent record creation.
        ''' </summary>
        ''' <remarks>
        ''' This event is executed only when using the CheckoutRecord function.
        ''' To create records via non-interactive callers use either the
        ''' Record.Save function from within a table trigger or write the
        ''' appropriate policy code in the derived table in the Data Access Layer.
        ''' </remarks>
        Protected Overridable Sub OnInsertingRecord(ByVal e As CancelEventArgs)
            RaiseEvent InsertingRecord(Me, e)
        End Sub

#End Region

#Region "InsertedRecord"

        Public Event InsertedRecord(ByVal sender As Object, ByVal e As EventArgs) _
 Implements IRecordWithTriggerEvents.InsertedRecord

        ''' <summary>
        ''' Triggered after a record is created in the database.
        ''' </summary>
        ''' <remarks>
        ''' Do not perform UI logic; this is executed both for interactive
        ''' and non-interactive callers, such as a RecordManager.
        ''' </remarks>
        Protected Overridable Sub OnInsertedRecord(ByVal e As EventArgs)
            RaiseEvent InsertedRecord(Me, e)
        End Sub

#End Region

#Region "UpdatingRecord"

        Public Event UpdatingRecord(ByVal sender As Object, ByVal e As CancelEventArgs) _
 Implements IRecordWithTriggerEvents.UpdatingRecord

        ''' <summary>
        ''' Triggered before saving changes to the database.
        ''' This event can be canceled to prevent saving changes.
        ''' </summary>
        ''' <remarks>
        ''' This event is executed only when using the CheckoutRecord function.
        ''' To save record changes via non-interactive callers use either the
        ''' Record.Save function in a table trigger or write the appropriate
        ''' policy code in the derived table in the Data Access Layer.
        ''' </remarks>
        Protected Overridable Sub OnUpdatingRecord(ByVal e As CancelEventArgs)
            RaiseEvent UpdatingRecord(Me, e)
        End Sub

#End Region

#Region "UpdatedRecord"

        Public Event UpdatedRecord(ByVal sender As Object, ByVal e As EventArgs) _
 Implements IRecordWithTriggerEvents.UpdatedRecord

        ''' <summary>
        ''' Triggered after saving changes to the database.
        ''' </summary>
        ''' <remarks>
        ''' Do not perform UI logic; this is executed both for interactive
        ''' and non-interactive callers, such as a RecordManager.
        ''' </remarks>
        Protected Overridable Sub OnUpdatedRecord(ByVal e As EventArgs)
            RaiseEvent UpdatedRecord(Me, e)
        End Sub

#End Region

#Region "DeletingRecord"

        Public Event DeletingRecord(ByVal sender As Object, ByVal e As CancelEventArgs) _
 Implements IRecordWithTriggerEvents.DeletingRecord

        ''' <summary>
        ''' Triggered before deleting a record from the database.
        ''' This event can be canceled to prevent the record deletion.
        ''' </summary>
        ''' <remarks>
        ''' This event is executed only when using the CheckoutRecord function.
        ''' To delete a record via non-interactive callers use either the
        ''' Record.Delete command from within a table trigger or write the
        ''' appropriate policy code in the derived table in the Data Access Layer.
        ''' </remarks>
        Protected Overridable Sub OnDeletingRecord(ByVal e As CancelEventArgs)
            RaiseEvent DeletingRecord(Me, e)
        End Sub

#End Region

#Region "DeletedRecord"

        Public Event DeletedRecord(ByVal sender As Object, ByVal e As EventArgs) _
 Implements IRecordWithTriggerEvents.DeletedRecord

        ''' <summary>
        ''' Triggered after deleting a record from the database.
        ''' </summary>
        ''' <remarks>
        ''' Do not perform UI logic; this is executed both for interactive
        ''' and non-interactive callers, such as a RecordManager.
        ''' </remarks>
        Protected Overridable Sub OnDeletedRecord(ByVal e As EventArgs)
            RaiseEvent DeletedRecord(Me, e)
        End Sub

#End Region

#End Region

#Region "ISavesData data life cycle events"

        ''' <summary>
        ''' These events are private, so handlers can attach only through the ISavesData interface.
        ''' </summary>
        Private Event SavingRecord As ISavesData.SavingDataEventHandler Implements ISavesData.SavingData

        Private Event SavedRecord As ISavesData.SavedDataEventHandler Implements ISavesData.SavedData

        ''' <summary>
        ''' Triggered before saving changes to the database. 
        ''' This event can be canceled to prevent saving changes.
        ''' </summary>
        ''' <remarks>
        ''' The Saving event applies to both reading and non-interactive callers 
        ''' including using datagrids, RecordManagers and exporting templates in addition 
        ''' to using the CheckoutRecord function. This event can be used to also handle
        ''' inserting new rows to the database.
        ''' </remarks>
        Protected Overridable Sub OnSavingData(ByVal e As CancelEventArgs)
            RaiseEvent SavingRecord(Me, e)
        End Sub

        ''' <summary>
        ''' Performs the application specific logic for saving changes to the database.
        ''' </summary>
        ''' <remarks>
        ''' When creating a new record, use this instead of the OnInserting event.
        ''' </remarks>
        Protected Overridable Sub OnSave(ByVal e As EventArgs)
            ' An override that does not call the base skips OnSaveHelper, and no insert or update
            ' happens.
            Me.OnSaveHelper()
        End Sub

        ''' <summary>
        ''' Triggered after saving changes to the database.
        ''' </summary>
        ''' <remarks>
        ''' Do not perform UI logic; this is executed both for interactive
        ''' and non-interactive callers, such as a RecordManager.
        ''' </remarks>
        Protected Overridable Sub OnSavedData(ByVal e As EventArgs)
            RaiseEvent SavedRecord(Me, e)
        End Sub


#End Region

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
        ''' All entries are upper case; IsKnownExpressionPrefix depends on this because it
        ''' upper-cases its input.
        ''' </summary>
        Private Shared KnownPrefixes() As String = _
            New String() {DK_CONST, PK_CONST, PK_CONST2, _
                          PREFIX_FK, PREFIX_FV, PREFIX_FV2, _
                          PREFIX_FVS, PREFIX_FVS2, PREFIX_FDV, _
                          PREFIX_FDV2}

        ''' <summary>
        ''' Create and associate a new record with parent table access object.
        ''' </summary>
        ''' <param name="ta">The parent table pointer.</param>
        Public Sub New(ByVal ta As BaseTable)
            Me.New(ta, Nothing)
        End Sub

        ''' <summary>
        ''' Create a record of the table ta: a new, writable record with all values null when rec
        ''' is Nothing, else a copy of rec's values and state.
        ''' </summary>
        Protected Sub New(ByVal ta As BaseTable, ByVal rec As BaseRecord)
            Me.TableAccess = ta
            If IsNothing(rec) Then
                Me._RecordValue = New RecordValue(ta.SelectedColumns.Count)
                Me._ColumnChanged = New Boolean(ta.SelectedColumns.Count - 1) {}
                Me._IsWritable = True
                Me._IsValid = True
            Else
                If Not IsNothing(rec._RecordValue) Then
                    Me._RecordValue = New RecordValue(CType(rec._RecordValue.ColumnValues.Clone, ColumnValue()), rec._RecordValue.CheckSumValue)
                End If
                If Not IsNothing(rec._ColumnChanged) Then Me._ColumnChanged = CType(rec._ColumnChanged.Clone, Boolean())
                Me._PrimaryKeyValue = rec._PrimaryKeyValue
                Me._TemporaryId = rec._TemporaryId
                Me._IsValid = rec._IsValid
                Me._IsSaved = rec._IsSaved
                Me._IsWritable = rec._IsWritable
                Me._IsExistsInDatabase = rec._IsExistsInDatabase
                Me._IsAutoSaveEnabled = rec._IsAutoSaveEnabled
            End If
        End Sub

#Region "Save data methods"

        Private Sub OnSaveHelper()
            If Me.IsExistsInDatabase Then
                'If the table definition does not allow record modification, this is an error.
                If Not Me.TableAccess.TableDefinition.IsAllowsRecordModification Then
                    Throw New InvalidOperationException(BaseClasses.Resources.RU.GetErrMsg_TableDoesNotAllowRecordUpdate(Me.TableAccess.TableDefinition))
                End If
                'if there are no values to save, do nothing.
                If Me.IsAnyValueChanged Then
                    'update the record data in the database.
                    UpdateRecordData()
                End If
            Else
                'If the table definition does not allow new records to created, this is an error.
                If Not Me.TableAccess.TableDefinition.IsAllowsRecordCreation Then
                    Throw New InvalidOperationException(BaseClasses.Resources.RU.GetErrMsg_TableDoesNotAllowNewRecords(Me.TableAccess.TableDefinition))
                End If
                InsertRecordData()
            End If
        End Sub

        ''' <summary>
        ''' Write the current values to the database.
        ''' </summary>
        ''' <remarks>Does nothing if values have not changed.</remarks>
        Protected Overridable Sub UpdateRecordData()
            ' The base implementation always throws, so a record type whose table allows
            ' modification needs to override this.
            Throw New InvalidOperationException(BaseClasses.Resources.RU.GetErrMsg_TableDoesNotAllowRecordUpdate(Me.TableAccess.TableDefinition))
        End Sub

        ''' <summary>
        ''' Insert the current values into the database as a new row.
        ''' </summary>
        Protected Overridable Sub InsertRecordData()
            Try
                Dim id As KeyValue = TableAccess.DataAdapter.InsertRecord(TableAccess.TableDefinition, Me.RecordValue, Me.ValuesChanged)
                Me.PrimaryKeyValue = id
                Me.IsExistsInDatabase = True
                Me.IsSaved = True
                Me.ClearValuesChanged()

                SqlTransaction.GetExistingTransaction().CacheRecord(Me, False)
            Finally
                ' The row is read back on the next use, with the values the database gave it.
                Me.IsValid = False
            End Try
        End Sub

#End Region

#Region "IRecord"

        ''' <summary>
        ''' A reference to the parent TableAccess object.
        ''' </summary>
        Public Property TableAccess() As BaseTable Implements IRecord.TableAccess

        Public Overridable ReadOnly Property IsReadOnly() As Boolean Implements IRecord.IsReadOnly
            Get
                Return Not Me.IsWritable
            End Get
        End Property

        Public Overridable ReadOnly Property IsCreated() As Boolean Implements IRecord.IsCreated
            Get
                Return Me.IsExistsInDatabase
            End Get
        End Property

        ''' <summary>
        ''' Write the current column values in this record to the database.
        ''' </summary>
        ''' <remarks>
        ''' Typically used with a newly instantiated record that is not yet written to database.
        '''The record will be inserted into the parent table and  record data columns values will be uploaded.
        ''' </remarks>
        <Obsolete("This member will be removed from future versions. Use the Save method instead.")> _
        Public Sub Create() Implements IRecord.Create
            ' Routed through the IRecord interface, so an overriding Save() in a derived class is
            ' used.
            CType(Me, IRecord).Save()
        End Sub

        ''' <summary>
        ''' Save the record.
        ''' </summary>
        ''' <remarks>
        ''' If the record data is changed and needs to be persisted in database, you
        ''' can use the Save method to persist this change. If the record is not yet inserted into database, 
        ''' Save method will insert it.
        ''' </remarks>
        Public Overridable Sub Save() Implements IRecord.Save
            ' In RESTful mode the record is posted as XML to a web service instead of being saved
            ' locally. No transaction is required, no Saving/Saved events are raised here, and an
            ' empty response leaves the record as it was.
            If BaseClasses.Configuration.ApplicationSettings.Current.RestfulEnabled Then
                Dim rootElem As System.Xml.XmlElement
                rootElem = Me.SerializeXML("rootnode")
                Dim responseResultString As String = Utils.NetUtils.PostRequest(rootElem.OuterXml, "PostEditRecord", Me.TableAccess.TableDefinition.TableCodeName)
                If (Not String.IsNullOrEmpty(responseResultString)) Then
                    'remove double quotes
                    responseResultString = responseResultString.Replace("""", String.Empty)
                    Me.DeSerializeFromXml(responseResultString)
                End If
            Else
                Save(EventArgs.Empty)
            End If
        End Sub

        ''' <summary>
        ''' Save the record
        ''' </summary>
        ''' <param name="e">
        ''' The event object to be used when calling events associated with saving the record.
        ''' If the saving of the record is caused by Record.Save() call, it can be Nothing or an
        ''' instance of EventArgs. If it is cased by CheckoutRecord() call, then this must be 
        ''' the CheckoutRecordEventArgs instance associated with that call, so that any changes
        ''' made after the record is opened can be recorded with it.
        ''' </param>
        Public Overridable Sub Save(ByVal e As EventArgs)
            'Only save the record if it is not saved.
            If CType(Me, ICacheableRecord).IsSaved Then
                ' IsSaved is False for any record not yet in the database, so this early exit can
                ' skip only existing records with no pending changes, never an insert.
                Return
            End If

            'Only save the record if we are currently in a transaction boundary.
            If IsNothing(SqlTransaction.GetExistingTransaction) Then
                Throw New InvalidOperationException("BaseRecord.Save() called with no surrounding SqlTransaction boundary.")
            End If

            ' Captured before OnSave so that the after-event chosen below (Updated or Inserted)
            ' matches the before-event raised above, even if saving changes IsExistsInDatabase.
            Dim bRecordExistsInDatabase As Boolean = CType(Me, ICacheableRecord).IsExistsInDatabase

            ' Check if the record is ready to be saved
            Dim cea As New CancelEventArgs()
            ' The same CancelEventArgs is passed on, so a cancel from SavingData suppresses the
            ' Updating/Inserting event, and a cancel from either one skips OnSave and every
            ' after-event.
            Me.OnSavingData(cea)

            If Not cea.Cancel Then
                If bRecordExistsInDatabase Then
                    Me.OnUpdatingRecord(cea)
                Else
                    Me.OnInsertingRecord(cea)
                End If
            End If

            ' Check if creation or update is Allowed
            If Not cea.Cancel Then

                'persist the data to the database.

                ' Save or update the record
                Me.OnSave(e)

                ' Raise the After events
                Dim bEventArgs As New EventArgs()
                If bRecordExistsInDatabase Then
                    Me.OnUpdatedRecord(bEventArgs)
                Else
                    Me.OnInsertedRecord(bEventArgs)
                End If

                'fire the SavedData event for Interactive and non-Interactive callers.
                Me.OnSavedData(bEventArgs)

            End If
        End Sub

#End Region

#Region "ICacheableRecord"

        Private _PrimaryKeyValue As KeyValue
        Private _TemporaryId As String
        Private _RecordValue As RecordValue
        Private _ColumnChanged As Boolean()

        Protected Friend Property PrimaryKeyValue() As KeyValue
            Get
                Return Me._PrimaryKeyValue
            End Get
            Set(ByVal Value As KeyValue)
                Me._PrimaryKeyValue = Value
            End Set
        End Property

        Private Property VirtualID() As String Implements ICacheableRecord.VirtualID
            Get
                Return Me._TemporaryId
            End Get
            Set(ByVal Value As String)
                Me._TemporaryId = Value
            End Set
        End Property

        Private Property RecordValue() As RecordValue Implements ICacheableRecord.RecordValue
            Get
                Return Me._RecordValue
            End Get
            Set(ByVal Value As RecordValue)
                Me._RecordValue = Value
            End Set
        End Property

        Private Property ValuesChanged() As Boolean() Implements ICacheableRecord.ValuesChanged
            Get
                Return Me._ColumnChanged
            End Get
            Set(ByVal Value As Boolean())
                Me._ColumnChanged = Value
            End Set
        End Property

        Private _IsValid As Boolean

        Protected Property IsValid() As Boolean Implements ICacheableRecord.IsValid
            Get
                Return Me._IsValid
            End Get
            Set(ByVal Value As Boolean)
                ' Assigning the current value is a no-op, so OnIsValidChanged runs only on a real
                ' change. The other flag properties follow the same pattern.
                If Me._IsValid = Value Then
                    Return
                End If

                Me._IsValid = Value

                Me.OnIsValidChanged()
            End Set
        End Property

        Protected Overridable Sub OnIsValidChanged()

        End Sub

        Private _IsSaved As Boolean

        Protected Overridable Property IsSaved() As Boolean Implements ICacheableRecord.IsSaved
            Get
                'check if the record is saved (but only if record exists in the database.)
                If IsExistsInDatabase Then
                    Return Me._IsSaved
                End If
                Return False
            End Get
            Set(ByVal Value As Boolean)
                If Me._IsSaved = Value Then
                    Return
                End If

                Me._IsSaved = Value

                Me.OnIsSavedChanged()
            End Set
        End Property

        Protected Overridable Sub OnIsSavedChanged()
            ' Marking a record saved also marks it as existing in the database. An override that
            ' does not call the base loses this link.
            If (_IsSaved) Then
                'if the record is saved then it must also exist int he database.
                IsExistsInDatabase = True
            End If
        End Sub

        Private _IsWritable As Boolean

        Private Property IsWritable() As Boolean Implements ICacheableRecord.IsWritable
            Get
                Return Me._IsWritable
            End Get
            Set(ByVal Value As Boolean)
                If Me._IsWritable = Value Then
                    Return
                End If

                Me._IsWritable = Value

                Me.OnIsWritableChanged()
            End Set
        End Property

        Protected Overridable Sub OnIsWritableChanged()

        End Sub

        Private _IsExistsInDatabase As Boolean

        Protected Overridable Property IsExistsInDatabase() As Boolean Implements ICacheableRecord.IsExistsInDatabase
            Get
                Return Me._IsExistsInDatabase
            End Get
            Set(ByVal Value As Boolean)
                If Me._IsExistsInDatabase = Value Then
                    Return
                End If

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
                If Me._IsAutoSaveEnabled = Value Then
                    Return
                End If

                Me._IsAutoSaveEnabled = Value

                Me.OnIsAutoSaveEnabledChanged()
            End Set
        End Property

        Protected Overridable Sub OnIsAutoSaveEnabledChanged()

        End Sub

        Protected Function GetInternalValue(ByVal col As BaseColumn) As ColumnValue Implements ICacheableRecord.GetInternalValue
            Dim colIndex As Integer = Me.GetColumnIndex(col)

            ' A column that was not selected for this table access has no slot, so Nothing is
            ' returned instead of throwing.
            If colIndex < 0 Then
                Return Nothing
            End If

            Dim rval As ColumnValue
            rval = Me.RecordValue.ColumnValues(colIndex)
            Return rval
        End Function

        Protected Sub SetInternalValue(ByVal col As BaseColumn, ByVal val As ColumnValue) Implements ICacheableRecord.SetInternalValue
            ' Unlike GetInternalValue, there is no range check here: a column outside
            ' TableAccess.SelectedColumns gives index -1, and the array assignment throws
            ' IndexOutOfRangeException.
            Dim colIndex As Integer = Me.GetColumnIndex(col)
            Me.RecordValue.ColumnValues(colIndex) = val
        End Sub

        Public Overridable Sub Parse(ByVal val As Object, ByVal col As BaseColumn)
            Dim cval As ColumnValue
            If Not IsNothing(col) Then
                cval = col.ParseValue(CType(val, String))
            Else
                cval = New ColumnValue()
            End If

            Me.SetValue(cval, col)
        End Sub

        Public Overridable Sub SetValue(ByVal val As Object, ByVal colName As String)
            Dim cval As New ColumnValue(val)

            Dim columnList As ColumnList = Me.TableAccess.TableDefinition.ColumnList

            Dim column As BaseColumn = Me.TableAccess.TableDefinition.ColumnList.GetByUniqueName(colName)
            ' An unknown unique name is ignored silently and nothing is set.
            If Not IsNothing(column) Then
                Me.SetValue(cval, column)
            End If
        End Sub

        Protected Function GetInternalValue(ByVal key As ForeignKey) As KeyValue Implements ICacheableRecord.GetInternalValue
            If IsNothing(key) Then
                Throw New ArgumentNullException("key")
            End If

            Dim recKey As New KeyValue()

            ' Both an ArgumentException while building the key and an all-null key yield Nothing,
            ' so callers cannot tell an unresolvable key from an empty one.
            Try
                recKey.AddElements(key, Me)
            Catch ex As ArgumentException
                Return Nothing
            End Try

            If recKey.IsNull Then
                Return Nothing
            End If

            Return recKey
        End Function

        Protected Sub SetInternalValue(ByVal key As ForeignKey, ByVal val As KeyValue) Implements ICacheableRecord.SetInternalValue
            If IsNothing(key) Then
                Throw New ArgumentNullException("key")
            End If

            Dim col As BaseColumn
            ' This writes raw values through SetInternalValue, bypassing SetValue. There are no
            ' read-only checks, IsSaved is not cleared, and no column is flagged as changed.
            For Each col In key.Columns
                Dim wpkcol As BaseColumn = key.GetParentColumn(col)
                Dim colval As ColumnValue = val.GetColumnValue(wpkcol)
                Me.SetInternalValue(col, colval)
            Next
        End Sub

        Protected Function GetInternalValue(ByVal key As PrimaryKey) As KeyValue Implements ICacheableRecord.GetInternalValue
            If IsNothing(key) Then
                Throw New ArgumentNullException("key")
            End If

            Dim recKey As New KeyValue()

            Try
                recKey.AddElements(key, Me)
            Catch ex As ArgumentException
                Return Nothing
            End Try

            If recKey.IsNull Then
                Return Nothing
            End If

            Return recKey
        End Function

        Protected Sub SetInternalValue(ByVal key As PrimaryKey, ByVal val As KeyValue) Implements ICacheableRecord.SetInternalValue
            If IsNothing(key) Then
                Throw New ArgumentNullException("key")
            End If

            Dim col As BaseColumn
            ' Like the foreign-key overload, this bypasses change tracking and read-only checks.
            ' Each column's value is taken from val by the same column.
            For Each col In key.Columns
                Dim colval As ColumnValue = val.GetColumnValue(col)
                Me.SetInternalValue(col, colval)
            Next
        End Sub

        Protected Sub SetInternalValue(ByVal val As CheckSumValue) Implements ICacheableRecord.SetInternalValue
            Me.RecordValue.CheckSumValue = val
        End Sub

        Public Function GetCacheHashKey() As RecordCacheHashKey Implements ICacheableRecord.GetCacheHashKey
            Dim id As KeyValue = Nothing
            If Me.IsExistsInDatabase Then id = Me.GetDefaultID()
            Return New RecordCacheHashKey(Me.IsWritable, Not (TypeOf Me.TableAccess Is IPrimaryKeyTable), Me.GetType, id, Me.VirtualID)
        End Function

        Public Function IsValueChanged(ByVal col As BaseColumn) As Boolean Implements ICacheableRecord.IsValueChanged
            Dim colIndex As Integer = Me.GetColumnIndex(col)
            If colIndex < 0 OrElse IsNothing(Me._ColumnChanged) OrElse colIndex >= Me._ColumnChanged.Length Then Return False
            Return Me._ColumnChanged(colIndex)
        End Function

        Protected Sub SetIsValueChanged(ByVal col As BaseColumn, ByVal bIsChanged As Boolean) Implements ICacheableRecord.SetIsValueChanged
            Dim colIndex As Integer = Me.GetColumnIndex(col)
            If colIndex < 0 Then Return
            If IsNothing(Me._ColumnChanged) OrElse Me._ColumnChanged.Length <= colIndex Then
                Dim changed As Boolean() = New Boolean(Me.TableAccess.SelectedColumns.Count - 1) {}
                If Not IsNothing(Me._ColumnChanged) Then Array.Copy(Me._ColumnChanged, changed, Me._ColumnChanged.Length)
                Me._ColumnChanged = changed
            End If
            Me._ColumnChanged(colIndex) = bIsChanged
        End Sub

        Public ReadOnly Property IsAnyValueChanged() As Boolean Implements ICacheableRecord.IsAnyValueChanged
            Get
                If IsNothing(Me._ColumnChanged) Then Return False
                Return Array.IndexOf(Me._ColumnChanged, True) >= 0
            End Get
        End Property

        Public Sub ClearValuesChanged() Implements ICacheableRecord.ClearValuesChanged
            Me._ColumnChanged = New Boolean(Me.TableAccess.SelectedColumns.Count - 1) {}
        End Sub

#End Region

#Region "GetValue / SetValue for column"

        Public Overridable Function GetValue(ByVal col As BaseColumn) As ColumnValue Implements IRecord.GetValue
            Dim rval As ColumnValue = Me.GetInternalValue(col)

            If rval Is Nothing Then
                ' Reached only when the column has no slot; the value comes from the column's own
                ' parsing of Nothing.
                Return col.ParseDatabaseValue(rval)
            End If

            Return rval
        End Function

        ''' <summary>
        ''' Called to retrieve value of a column for a given a column index.
        ''' </summary>
        ''' <param name="columnIndex">The index of the column for which the value is needed.</param>
        ''' <returns>Value of the column. Null if column index is invalid or broken.</returns>
        Public Overridable Function GetValue(ByVal columnIndex As Integer) As ColumnValue
            ' Any index outside the value array returns Nothing instead of throwing.
            If columnIndex < 0 OrElse columnIndex >= Me.RecordValue.ColumnValues.Length Then
                Return Nothing
            End If

            Return Me.RecordValue.ColumnValues(columnIndex)
        End Function

        Public Overridable Sub SetValue(ByVal val As ColumnValue, ByVal col As BaseColumn) Implements IRecord.SetValue
            ' A record opened read-only rejects every change, before the column itself is checked.
            If Not Me.IsWritable Then
                Throw New InvalidOperationException("The object is ReadOnly and cannot be modified.")
            End If

            If col.IsValuesReadOnly Then
                Throw New ArgumentException("The " & col.InternalName & " column is ReadOnly and cannot be modified.", "col")
            End If

            Dim origval As ColumnValue = Me.GetInternalValue(col)
            If (IsNothing(val) AndAlso IsNothing(origval)) Then
                'if both values are Nothing then no need to do anything here
                Exit Sub
            ElseIf (IsNothing(val) OrElse IsNothing(origval)) Then
                'only one of them is Nothing, so the value is changed
                GoTo Lset
            End If

            'Handle String ColumnValue differently because original value might have not gone through 
            'FormatValue/ParseValue strip line so in order to avoid unwanted updates, ignore
            'true update events.
            Dim newvalInactive As ColumnValue = col.ConvertToNativeFormat(val)
            Dim origvalInactive As ColumnValue = col.ConvertToNativeFormat(origval)

            ' A change from an empty string, or from a string that formats to "", to null is
            ' treated as no change, so the column is not flagged and IsSaved stays as it was.
            If newvalInactive.IsNull AndAlso Not origval.IsNull Then
                If origvalInactive.IsEmptyString Then
                    Exit Sub
                End If
                If origvalInactive.IsValueTypeString Then
                    Dim value As String = col.FormatValue(origvalInactive)
                    If value = "" Then
                        Exit Sub
                    End If
                End If
            End If

            ' Two string values that format to the same text count as equal, so reformatting alone
            ' never marks the record dirty.
            If newvalInactive.IsValueTypeString AndAlso origvalInactive.IsValueTypeString AndAlso _
            Object.Equals(col.FormatValue(newvalInactive), col.FormatValue(origvalInactive)) Then
                Exit Sub
            End If

            'if the value is not actually changed, don't do anything.
            If newvalInactive.Equals(origvalInactive) Then
                Exit Sub
            End If

' Every real change clears IsSaved and flags the column. Setting IsSaved to False never resets
' IsExistsInDatabase, because OnIsSavedChanged acts only on True.
Lset:
            Me.SetInternalValue(col, val)
            Me.IsSaved = False
            Me.SetIsValueChanged(col, True)
        End Sub

#End Region

#Region "GetValue / SetValue for foreign and primary keys"

        ''' <summary>
        ''' Get the value to update the foreign key columns referencing
        ''' the rec record (this record for a readonly rec value) in
        ''' this record.
        ''' </summary>
        ''' <param name="key">The foreign key object</param>
        ''' <returns>The foreign key value to update the ForeignKey (in this record)</returns>
        Public Overridable Function GetValue(ByVal key As ForeignKey) As KeyValue Implements IRecord.GetValue
            'Error Check
            If IsNothing(key) Then
                Throw New System.ArgumentNullException("key")
            End If

            ' The key must belong to this record's own table, not to the table it references.
            If (Not Me.TableAccess.TableDefinition.Equals(key.TableDefinition)) Then
                Throw New System.ArgumentOutOfRangeException("key", key, Resources.RU.GetErrMsg(Resources.RU.ErrRes.InvalidRecordFK_WrongTable))
            End If

            Dim rval As KeyValue = New KeyValue()

            Try
                rval.AddElements(key, Me)
            Catch ex As ArgumentException
                Return Nothing
            End Try

            If rval.IsNull Then
                Return Nothing
            End If

            Return rval
        End Function

        ''' <summary>
        ''' Updates the recSet record (this record for a readonly rec value) with the value that
        ''' was retrieved from the table owning this record via the key ForeignKey.
        ''' </summary>
        ''' <param name="val">The value matching this ForeignKey to set (on this record) </param>
        ''' <param name="key">The foreign key object</param>
        ''' <remarks>
        ''' An exception is thrown if the key does not belong to the record
        ''' </remarks>
        Public Overridable Sub SetValue(ByVal val As KeyValue, ByVal key As ForeignKey) Implements IRecord.SetValue
            'Error-checking code
            If IsNothing(key) Then
                Throw New System.ArgumentNullException("key")
            End If

            If (Not Me.TableAccess.TableDefinition.Equals(key.TableDefinition)) Then
                Throw New System.ArgumentOutOfRangeException("key", key, Resources.RU.GetErrMsg(Resources.RU.ErrRes.InvalidRecordFK_WrongTable))
            End If

            'First, validate that this value actually is in the table
            If Not key.IsValidValue(val) Then
                Throw New ArgumentOutOfRangeException("val", val, Resources.RU.GetErrMsg_InvalidFKValue(key))
            End If

            'Now prepare the columnValues data whose columns belong to the ForeignKey
            Dim col As BaseColumn
            Dim pkcolName As String
            ' Each column goes through SetValue and gets read-only checks and change tracking. If
            ' one column throws, the columns set before it stay set.
            For Each col In key.Columns
                pkcolName = key.GetPrimaryKeyColumnName(col)
                Dim colValue As ColumnValue = col.ParseDatabaseValue(val.ColumnValueByName(pkcolName))
                Me.SetValue(colValue, col)
            Next
        End Sub

#End Region

#Region "GetString / SetString: Conveniences"

        Public Overridable Function GetString(ByVal col As BaseColumn) As String Implements IRecord.GetString
            Return col.FormatValue(Me.GetValue(col))
        End Function

        Public Overridable Sub SetString(ByVal val As String, ByVal col As BaseColumn) Implements IRecord.SetString
            Me.SetValue(col.ParseValue(val), col)
        End Sub

        Public Function GetDisplayString(ByVal col As BaseColumn) As String
            Return col.ToDisplayString(Me.GetValue(col))
        End Function

#End Region

#Region "Image handling helpers"

        Public Function FormatImageUrl(ByVal col As BaseColumn, ByVal tblname As String, ByVal fldname As String, ByVal recid As String) As String
            ' A string-typed column is returned as its display text. Any other type is served
            ' through the ExportFieldValue page, addressed by table, field and record.
            If col.ColumnValueType = TypeCode.String Then
                Return col.ToDisplayString(Me.GetValue(col))
            Else
                Return "../Shared/ExportFieldValue.aspx?Table=" & tblname & "&Field=" & fldname & "&Record=" & recid
            End If
        End Function

        Public Function FormatImageUrl(ByVal col As BaseClasses.Data.BaseColumn, ByVal tblname As String, ByVal fldname As String, ByVal recid As String, ByVal ImageHeight As Integer, ByVal ImageWidth As Integer, ByVal ImagePercentSize As Double) As String
            If col.ColumnValueType = TypeCode.String Then
                Return col.ToDisplayString(Me.GetValue(col))
            Else
                Return "../Shared/ExportFieldValue.aspx?Table=" & tblname & "&Field=" & fldname & "&Record=" & recid & "&ImageHeight=" & ImageHeight & "&ImageWidth=" & ImageWidth & "&ImagePercentSize=" & ImagePercentSize
            End If
        End Function

        Public Function FormatImageUrl(ByVal col As BaseClasses.Data.BaseColumn, ByVal tblname As String, ByVal fldname As String, ByVal recid As String, ByVal ImagePercentSize As Double) As String
            If col.ColumnValueType = TypeCode.String Then
                Return col.ToDisplayString(Me.GetValue(col))
            Else
                Return "../Shared/ExportFieldValue.aspx?Table=" & tblname & "&Field=" & fldname & "&Record=" & recid & "&ImagePercentSize=" & ImagePercentSize
            End If
        End Function

        Public Function FormatImageUrl(ByVal col As BaseColumn, ByVal tblname As String, ByVal fldname As String, ByVal recid As String, ByVal ImageHeight As Integer, ByVal ImageWidth As Integer) As String
            If col.ColumnValueType = TypeCode.String Then
                Return col.ToDisplayString(Me.GetValue(col))
            Else
                Return "../Shared/ExportFieldValue.aspx?Table=" & tblname & "&Field=" & fldname & "&Record=" & recid & "&ImageHeight=" & ImageHeight & "&ImageWidth=" & ImageWidth
            End If
        End Function

#End Region

#Region "Format: Conveniences"

        Public Overridable Function Format(ByVal col As BaseColumn) As String
            Return col.ToDisplayString(Me.GetValue(col))
        End Function

        Public Function Format(ByVal col As BaseColumn, ByVal formatPattern As String) As String
            Return col.ToDisplayString(Me.GetValue(col), formatPattern)
        End Function

#End Region

#Region "GetDefaultID"

        Public Overridable Function GetDefaultID() As KeyValue Implements IRecord.GetDefaultID
            ' Returns Nothing for a record not yet created, for a table without a default key, and
            ' for an all-null key. Any exception is logged and also ends in Nothing.
            Try
                If Not Me.IsCreated Then
                    Return Nothing
                End If

                If Me.TableAccess.TableDefinition.IsHasDefaultKey Then
                    Dim defId As New KeyValue()
                    defId.AddElements(Me.TableAccess.TableDefinition.DefaultKey, Me)

                    If defId.IsNull Then
                        Return Nothing
                    End If

                    Return defId
                End If

            Catch e As Exception
                Dim eventMessage As String = String.Format("Error in {0}.GetDefaultID().", Me.GetType().ToString())
                Utils.MiscUtils.LogApplicationEvent(eventMessage & ControlChars.NewLine & e.ToString(), EventLogEntryType.Error)
            End Try

            Return Nothing
        End Function

#End Region

#Region "Item dependency helpers"

        Protected Overridable Sub RegisterTransactionEventHandlers(ByVal trans As BaseClasses.Data.SqlProvider.SqlTransaction)
            ' WriteData and Released are hooked only for writable records. IsReadOnly must have
            ' the same value when unregistering, or those handlers stay attached.
            If Not IsReadOnly Then
                AddHandler trans.WriteData, AddressOf Me.TransactionWriteData
                AddHandler trans.Released, AddressOf Me.TransactionReleased
            End If

            AddHandler trans.PostCommit, AddressOf Me.TransactionPostCommit
            AddHandler trans.PostRollback, AddressOf Me.TransactionPostRollback
        End Sub

        Private Sub ICacheableRecord_RegisterTransactionEventHandlers(ByVal trans As BaseClasses.Data.SqlProvider.SqlTransaction) Implements ICacheableRecord.RegisterTransactionEventHandlers
            Me.RegisterTransactionEventHandlers(trans)
        End Sub

        Protected Overridable Sub UnregisterTransactionEventHandlers(ByVal trans As BaseClasses.Data.SqlProvider.SqlTransaction)
            If Not IsReadOnly Then
                RemoveHandler trans.WriteData, AddressOf Me.TransactionWriteData
                RemoveHandler trans.Released, AddressOf Me.TransactionReleased
            End If

            RemoveHandler trans.PostCommit, AddressOf Me.TransactionPostCommit
            RemoveHandler trans.PostRollback, AddressOf Me.TransactionPostRollback
        End Sub

        Private Sub ICacheableRecord_UnregisterTransactionEventHandlers(ByVal trans As BaseClasses.Data.SqlProvider.SqlTransaction) Implements ICacheableRecord.UnregisterTransactionEventHandlers
            Me.UnregisterTransactionEventHandlers(trans)
        End Sub

        Protected Sub RegisterTransactionEventHandlers()
            Dim tran As SqlTransaction = SqlTransaction.GetExistingTransaction()

            ' Outside a transaction, nothing is registered and no error is raised.
            If Not IsNothing(tran) Then
                Me.RegisterTransactionEventHandlers(tran)
            End If
        End Sub

        Protected Sub UnregisterTransactionEventHandlers()
            Dim tran As SqlTransaction = SqlTransaction.GetExistingTransaction()

            If Not IsNothing(tran) Then
                Me.UnregisterTransactionEventHandlers(tran)
            End If
        End Sub

        Protected Overridable Sub TransactionWriteData(ByVal sender As Object, ByVal e As CancelEventArgs)
            ' A cancel set by an earlier WriteData handler stops this record from saving.
            If (Not IsNothing(e)) AndAlso e.Cancel Then
                Return
            End If

            ' Only valid, auto-save-enabled, unsaved records are written when the transaction asks
            ' for data. A failure sets Cancel for the remaining handlers and is then rethrown.
            If (Me.IsValid AndAlso Me.IsAutoSaveEnabled AndAlso (Not Me.IsSaved)) Then
                Try
                    Me.Save()
                Catch ex As Exception
                    e.Cancel = True
                    Throw ex
                End Try
            End If
        End Sub

        Protected Overridable Sub TransactionPostCommit(ByVal sender As Object, ByVal e As EventArgs)
            Me.InvalidateContentsIfExistsInDatabase()
        End Sub

        Protected Overridable Sub TransactionPostRollback(ByVal sender As Object, ByVal e As EventArgs)
            Me.InvalidateContentsIfExistsInDatabase()
        End Sub

        Protected Overridable Sub TransactionReleased(ByVal sender As Object, ByVal e As EventArgs)

        End Sub

        Private Sub InvalidateContentsIfExistsInDatabase()
            ' After a commit or a rollback, cached values of a stored record may differ from the
            ' database, so it is marked invalid. Records not in the database keep their state.
            If Me.IsValid AndAlso Me.IsExistsInDatabase Then
                Me.IsValid = False
            End If
        End Sub

#End Region

#Region "Utility functions"

        Public Function HasForeignKeysToRecord(ByVal rec As BaseRecord) As Boolean
            If rec Is Nothing OrElse rec.TableAccess Is Nothing OrElse rec.TableAccess.TableDefinition Is Nothing Then
                Return False
            End If

            Dim fkey As ForeignKey
            For Each fkey In Me.TableAccess.TableDefinition.ForeignKeys
                If Not (fkey Is Nothing) Then
                    ' True when any foreign key of this table points at rec's table, whatever the
                    ' key values are.
                    If fkey.PrimaryKeyTableDefinition.Equals(rec.TableAccess.TableDefinition) Then
                        Return True
                    End If
                End If
            Next

            Return False
        End Function

#End Region

#Region "Implementation functions"

        ''' <summary>
        ''' Get the connection for not-in-transaction work.
        ''' </summary>
        Public Function GetConnection() As IDbConnection
            ' This connection is for work outside a transaction; Save requires an existing
            ' SqlTransaction instead.
            Return Me.TableAccess.GetConnection()
        End Function

        Protected Function GetColumnIndex(ByVal column As BaseColumn) As Integer
            ' Column positions follow TableAccess.SelectedColumns, not the table definition's
            ' column order, and RecordValue.ColumnValues is indexed the same way.
            If Not IsNothing(column) Then
                Return Me.TableAccess.SelectedColumns.IndexOf(column)
            End If

            Return -1
        End Function

        Protected Friend Shared Function CreateHashKey(ByVal t As BaseTable, ByVal recordID As KeyValue, ByVal bIsWritable As Boolean) As RecordCacheHashKey
            ' The record class is looked up case-insensitively and without throwing, so an unknown
            ' class name gives a Nothing type.
            Dim type As System.Type = System.Type.GetType(t.RecordClassName, False, True)
            Return New RecordCacheHashKey(bIsWritable, ((TypeOf (t) Is IPrimaryKeyTable) = False), type, recordID, Nothing)
        End Function

#End Region

#Region "Implementation of Expression Support"

        ''' <summary>
        ''' Use EvaluateExpression to retrieve values of columns and foreign keys.
        ''' </summary>
        ''' <param name="expression">
        ''' The string expression. Use FV:&lt;column internal name&gt; to retrieve the value 
        ''' of the column in raw format. Use CV:&lt;column internal name&gt; to 
        ''' retrieve the formatted value of the column.
        ''' </param>
        ''' <returns>
        ''' The value of retrieved column if a valid column reference was given in the 
        ''' expression. If invalid expression was given then throws exceptions.
        ''' </returns>
        Public Function EvaluateExpression(ByVal expression As String) As Object Implements IRecord.EvaluateExpression
            Return EvaluateExpression(Me, expression)
        End Function

        Public Shared Function IsKnownExpressionPrefix(ByVal prefix As String) As Boolean
            If IsNothing(prefix) Then
                Return False
            Else
                ' The input is upper-cased before lookup, so "fv" and "FV" both count. DK, ID and
                ' PK are included even though they are used without a colon.
                Return (Array.IndexOf(Of String)(KnownPrefixes, Utils.StringUtils.InvariantUCase(prefix)) >= 0)
            End If
        End Function

        Public Shared Function ContainsKnownExpressionPrefix(ByVal value As String) As Boolean
            If IsNothing(value) Then
                Return False
            Else
                For i As Integer = 0 To KnownPrefixes.Length - 1
                    ' Unlike IsKnownExpressionPrefix, this is a case-sensitive substring search
                    ' at any position. For example, "FV:Name" and "=FV:Name" both return True, as
                    ' does any word containing "ID".
                    If (value.IndexOf(KnownPrefixes(i)) >= 0) Then
                        Return True
                    End If
                Next
                Return False
            End If
        End Function

        Public Shared Function EvaluateExpression(ByVal r As IRecord, ByVal expression As String) As Object
            If IsNothing(r) Then
                Throw New ArgumentNullException("r")
            End If

            If IsNothing(expression) Then
                Throw New ArgumentNullException("expression")
            End If

            ' DK, ID and PK must be the whole expression; they are matched case-insensitively.
            Dim test As String = expression.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
            Select Case test
                Case DK_CONST
                    Return r.GetDefaultID()

                Case PK_CONST, PK_CONST2
                    If TypeOf r Is IPrimaryKeyRecord Then
                        Return CType(r, IPrimaryKeyRecord).GetID()
                    Else
                        Dim str As String = BaseClasses.Resources.RU.GetErrMsg(Resources.RU.ErrRes.RecordMissingPK)
                        Throw New InvalidOperationException(str)
                    End If
            End Select

            ' An expression that is not DK, ID or PK and has no colon names a column, as the tokens
            ' of a redirect URL do: "ProductID" is read as "FV:ProductID". The prefix is compared
            ' case-sensitively here, although DK, ID and PK were matched case-insensitively above,
            ' so "fv:Price" reaches Case Else while "FV:Price" gives prefix "FV" and column name
            ' "Price".
            If expression.IndexOf(":"c) < 0 Then expression = PREFIX_FV & ":" & expression
            Dim prefix As String = expression.Substring(0, expression.IndexOf(":"c))
            Select Case prefix

                Case PREFIX_FK
                    Dim keyName As String = expression.Substring(prefix.Length + 1)
                    Dim fkey As ForeignKey = r.TableAccess.TableDefinition.GetForeignKeyByKeyName(keyName)
                    If IsNothing(fkey) Then
                        Dim str As String = BaseClasses.Resources.RU.GetErrMsg_RecordMissingFK(keyName)
                        Throw New InvalidOperationException(str)
                    End If
                    Dim kval As KeyValue = r.GetValue(fkey)
                    Return kval

                Case PREFIX_FV, PREFIX_FV2, PREFIX_FVS, PREFIX_FVS2, _
                     PREFIX_FDV, PREFIX_FDV2
                    Dim columnName As String = expression.Substring(prefix.Length + 1)
                    Dim column As BaseColumn = r.TableAccess.TableDefinition.ColumnList.GetByAnyName(columnName)
                    If IsNothing(column) Then
                        Dim str As String = BaseClasses.Resources.RU.GetErrMsg_RecordMissingColumn(columnName)
                        Throw New InvalidOperationException(str)
                    End If
                    ' FVS/CVS return the column's formatted string, FDV/CDV return its display
                    ' string, and FV/CV return the raw ColumnValue.
                    Select Case prefix
                        Case PREFIX_FVS, PREFIX_FVS2
                            Dim s As String = r.GetString(column)
                            Return s
                        Case PREFIX_FDV, PREFIX_FDV2
                            Dim cv As ColumnValue = r.GetValue(column)
                            Dim s As String = column.ToDisplayString(cv)
                            Return s
                        Case Else
                            Dim cv As ColumnValue = r.GetValue(column)
                            Return cv
                    End Select

                Case Else
                    Throw New ArgumentOutOfRangeException("expression", expression, Resources.RU.GetErrMsg_InvalidRecordExpression(expression))
            End Select
        End Function

        Public Shared Function EvaluateExpressions(ByVal r As IRecord, ByVal expressions() As String) As Object()
            Dim vals As New ArrayList(expressions.Length)
            For Each expression As String In expressions
                ' Results keep the order of the input expressions. The instance method is called,
                ' so an override in the record type is used.
                vals.Add(r.EvaluateExpression(expression))
            Next
            Return vals.ToArray()
        End Function

        Public Shared Function Copy(ByVal r As IRecord, ByVal bCreateImmediately As Boolean) As IRecord
            If IsNothing(r) Then
                Throw New ArgumentNullException("r")
            End If

            If Not (r.TableAccess.TableDefinition.IsAllowsRecordCreation) Then
                Throw New ArgumentException("The record's table does not allow record creation.", "r")
            End If

            Dim ta As ITable = r.TableAccess
            Dim newrec As IRecord = ta.CreateRecord(Nothing)
            Dim col As BaseColumn
            For Each col In ta.TableDefinition.ColumnList
                ' Read-only and primary-key columns are skipped, so the new record gets its own
                ' key instead of the source's.
                If Not col.IsValuesReadOnly AndAlso Not col.IsPrimaryKeyElement Then
                    newrec.SetValue(r.GetValue(col), col)
                End If
            Next

            If bCreateImmediately Then
                ' Create goes through Save, which throws unless a SqlTransaction surrounds the
                ' call, except in RESTful mode.
                newrec.Create()
            End If

            Return newrec
        End Function

#End Region

#Region "RecordBase methods"
        ''' <summary>
        ''' The record as an element named name, holding its RecordValue as
        ''' XmlDataObjectDefinition.SerializeRecordValueToXmlElement writes it.
        ''' </summary>
        Public Function SerializeXML(ByVal name As String) As System.Xml.XmlElement
            Dim elem As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
            elem.AppendChild(XmlDataObjectDefinition.SerializeRecordValueToXmlElement(Me.RecordValue))
            Return elem
        End Function

        ''' <summary>
        ''' Read the record's values back from the form SerializeXML writes.
        ''' </summary>
        Public Sub DeSerializeFromXml(ByVal xml As String)
            Me.RecordValue = XmlDataObjectDefinition.DeserializeRecordValueFromXmlElement(XmlDataObjectDefinition.MakeXmlElementFromString(xml), XmlDataObjectDefinition.IML_TAG_RECORDVALUE)
        End Sub

        Public Function GetValue(fieldName As String) As ColumnValue

            Dim colarr() As BaseColumn
            colarr = TableAccess.TableDefinition.Columns
            Dim col As BaseColumn
            For Each col In colarr
                ' Columns are matched by CodeName, not by unique name as in SetValue(Object,
                ' String). The first match wins, and Nothing is returned when none matches.
                If col.CodeName = fieldName Then
                    Return GetValue(col)
                End If
            Next

            Return Nothing

        End Function
#End Region

    End Class

End Namespace
