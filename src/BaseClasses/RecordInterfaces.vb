' Defines the record contracts the data layer works with, layered by inheritance on IRecord.
' IRecord reads and writes values per BaseColumn as ColumnValue or String and per ForeignKey as
' KeyValue, and saves or creates the record. The user interfaces add identity and role lookups;
' IPrimaryKeyRecord adds key access, copying and deletion; the trigger interface adds paired
' before and after events; and the checksum and cacheable interfaces add state tracking.
' ISavesData stands apart and only declares save events.
Imports System.Xml.Serialization 
Imports System.ComponentModel

Imports BaseClasses.Data
Imports BaseClasses.Data.SqlProvider

Namespace BaseClasses


  Public Interface IRecord

    ReadOnly Property IsReadOnly() As Boolean
    ReadOnly Property IsCreated() As Boolean
    ''' <summary>
    ''' Overloaded by key type: a BaseColumn gives a ColumnValue and a ForeignKey gives a KeyValue;
    ''' SetValue follows the same split with the value first.
    ''' </summary>
    Function GetValue(ByVal col As BaseColumn) As ColumnValue
    Sub SetValue(ByVal val As ColumnValue, ByVal col As BaseColumn)
    Function GetValue(ByVal key As ForeignKey) As KeyValue
    Sub SetValue(ByVal val As KeyValue, ByVal key As ForeignKey)
    Function GetString(ByVal col As BaseColumn) As String
    Sub SetString(ByVal val As String, ByVal col As BaseColumn)
    Sub Save()
    Sub Create()
    Function GetDefaultID() As KeyValue
    Function EvaluateExpression(ByVal expression As String) As Object
    Property TableAccess() As BaseTable

  End Interface


  Public Interface IUserRecord
    Inherits IRecord

    'This function can return any unique identifier, not necessarily the userid primary key value
    Function GetUserId() As String
  End Interface


  Public Interface IUserRoleRecord
    Inherits IUserRecord

    Function GetUserRole() As String
  End Interface


  ''' <summary>
  ''' Inherits IUserRecord alongside IUserRoleRecord, and returns all roles as an array where
  ''' IUserRoleRecord returns a single String.
  ''' </summary>
  Public Interface IUserIdentityRecord
    Inherits IUserRecord

    Function GetUserName() As String
    Function GetUserPassword() As String
    Function GetUserEmail() As String
    Function GetUserRoles() As String()
  End Interface

  Public Interface IPrimaryKeyRecord
    Inherits IRecord

    Sub DeleteRecord()
    ''' <summary>
    ''' Both return IRecord, so callers need a cast to reach primary-key members on the result.
    ''' </summary>
    Function CopyRecord() As IRecord
    Function GetWritableRecord() As IRecord

	Function GetID() As KeyValue
    Sub SetID(ByVal val As KeyValue)
  End Interface

  Public Interface IRecordWithTriggerEvents
    Inherits IRecord

    ''' <summary>
    ''' Each before-event takes CancelEventArgs so a handler can set Cancel, and each is matched by
    ''' an after-event taking plain EventArgs.
    ''' </summary>
    Event DeletingRecord(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
    Event InsertedRecord(ByVal sender As Object, ByVal e As EventArgs)
    Event InsertingRecord(ByVal sender As Object, ByVal e As CancelEventArgs)
    Event DeletedRecord(ByVal sender As Object, ByVal e As EventArgs)
    Event UpdatingRecord(ByVal sender As Object, ByVal e As CancelEventArgs)
    Event UpdatedRecord(ByVal sender As Object, ByVal e As EventArgs)
    Event ReadingRecord(ByVal sender As Object, ByVal e As CancelEventArgs)
    Event ReadRecord(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Only the read notification has a public raising method here; the other events can be raised
    ''' only by the implementing class.
    ''' </summary>
    Sub OnReadRecord(ByVal e As EventArgs)
  End Interface


  Public Interface ICheckSumRecord
    Inherits IRecord

    Function GetCheckSumValue() As CheckSumValue
    Sub SetCheckSumValue(ByVal val As CheckSumValue)
  End Interface

  Public Interface ICacheableRecord
    Inherits IRecord

    Property IsValid() As Boolean
    Property IsWritable() As Boolean
    Property IsAutoSaveEnabled() As Boolean
    Property IsSaved() As Boolean
    Property IsExistsInDatabase() As Boolean
    Property VirtualID() As String
    Property RecordValue() As RecordValue
    Property ValuesChanged() As Boolean()
    Function GetCacheHashKey() As RecordCacheHashKey
    ''' <summary>
    ''' The internal accessors mirror GetValue and SetValue but put the column or key first and add
    ''' PrimaryKey and CheckSumValue overloads.
    ''' </summary>
    Function GetInternalValue(ByVal col As BaseColumn) As ColumnValue
    Sub SetInternalValue(ByVal col As BaseColumn, ByVal val As ColumnValue)
    Function GetInternalValue(ByVal key As ForeignKey) As KeyValue
    Sub SetInternalValue(ByVal key As ForeignKey, ByVal val As KeyValue)
    Function GetInternalValue(ByVal key As PrimaryKey) As KeyValue
    Sub SetInternalValue(ByVal key As PrimaryKey, ByVal val As KeyValue)
    Sub SetInternalValue(ByVal val As CheckSumValue)
    Function IsValueChanged(ByVal col As BaseColumn) As Boolean
    Sub SetIsValueChanged(ByVal col As BaseColumn, ByVal bIsChanged As Boolean)
    ReadOnly Property IsAnyValueChanged() As Boolean
    Sub ClearValuesChanged()
    Sub RegisterTransactionEventHandlers(ByVal trans As SqlTransaction)
    Sub UnregisterTransactionEventHandlers(ByVal trans As SqlTransaction)
  End Interface

  Public Interface ISavesData
    Event SavingData(ByVal sender As Object, ByVal e As CancelEventArgs)
    ' Note that Insert/Update trigger events occur before this
    ' This event occurs after the Insert/Update event
    Event SavedData(ByVal sender As Object, ByVal e As EventArgs)
  End Interface

End Namespace
