Imports System.Xml.Serialization 
Imports System.ComponentModel

Imports GalvaVik.Base.Data

Namespace GalvaVik.Base


  Public Interface IRecord

    ReadOnly Property IsReadOnly() As Boolean
    ReadOnly Property IsCreated() As Boolean
    Function GetValue(ByVal col As BaseColumn) As ColumnValue
    ''' <summary>
    ''' The value comes first and the column second, the reverse of GetValue. The same order applies
    ''' to the ForeignKey overload and to SetString.
    ''' </summary>
    Sub SetValue(ByVal val As ColumnValue, ByVal col As BaseColumn)
    Function GetValue(ByVal key As ForeignKey) As KeyValue
    Sub SetValue(ByVal val As KeyValue, ByVal key As ForeignKey)
    Function GetString(ByVal col As BaseColumn) As String
    Sub SetString(ByVal val As String, ByVal col As BaseColumn)
    Sub Save()
    Sub Create()
    Function GetDefaultID() As KeyValue
    Function EvaluateExpression(ByVal expression As String) As Object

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


  Public Interface IUserIdentityRecord
    Inherits IUserRecord

    Function GetUserName() As String
    Function GetUserPassword() As String
    Function GetUserEmail() As String
    ''' <summary>
    ''' Returns every role as an array, unlike IUserRoleRecord.GetUserRole, which returns a single
    ''' string.
    ''' </summary>
    Function GetUserRoles() As String()
  End Interface

  Public Interface IRecordWithPrimaryKey
    Inherits IRecord

    Sub DeleteRecord()
    Function CopyRecord() As IRecord

	Function GetID() As KeyValue
    Sub SetID(ByVal val As KeyValue)
  End Interface

  ''' <summary>
  ''' Each -ing event carries CancelEventArgs so a handler can ask to cancel. The -ed events follow
  ''' the action and take plain EventArgs.
  ''' </summary>
  Public Interface IRecordWithTriggerEvents
    Inherits IRecord

    Event DeletingRecord(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
    Event InsertedRecord(ByVal sender As Object, ByVal e As EventArgs)
    Event InsertingRecord(ByVal sender As Object, ByVal e As CancelEventArgs)
    Event DeletedRecord(ByVal sender As Object, ByVal e As EventArgs)
    Event UpdatingRecord(ByVal sender As Object, ByVal e As CancelEventArgs)
    Event UpdatedRecord(ByVal sender As Object, ByVal e As EventArgs)
  End Interface


  Public Interface IRecordWithCheckSum
    Inherits IRecord

    Function GetCheckSumValue() As CheckSumValue
    Sub SetCheckSumValue(ByVal val As CheckSumValue)
  End Interface

End Namespace
