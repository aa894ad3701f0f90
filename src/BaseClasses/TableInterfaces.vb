' Defines table-level contracts: ITable retrieves records, column values, statistics and exports,
' creates records and deletes by filter. Its GetRecordList overloads select by an id array, one id
' or a filter alone; the older ones order with SqlBuilderSortOrder, the newer ones add join and
' groupBy and order with OrderBy. Paging is by pageIndex and pageSize, with the total returned
' through a ByRef count where one is declared. The derived interfaces add key-based access and the
' columns that hold user data.
Imports System.Xml.Serialization

Imports BaseClasses.Data
Imports System.Web.UI


Namespace BaseClasses

  Public Interface ITable
    Property TableDefinition() As TableDefinition
    Function GetRecordList(ByVal ids() As KeyValue, ByVal filter As BaseFilter, ByVal orderBy As SqlBuilderSortOrder, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalItems As Integer) As ArrayList
    Function GetRecordList(ByVal id As KeyValue, ByVal filter As BaseFilter, ByVal orderBy As SqlBuilderSortOrder, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalItems As Integer) As ArrayList
    Function GetRecordList(ByVal filter As BaseFilter, ByVal orderBy As SqlBuilderSortOrder, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRows As Integer) As ArrayList
    ''' <summary>
    ''' Same as the overload above but without a total count.
    ''' </summary>
    Function GetRecordList(ByVal filter As BaseFilter, ByVal orderBy As SqlBuilderSortOrder, ByVal pageIndex As Integer, ByVal pageSize As Integer) As ArrayList
    ''' <summary>
    ''' Counts with filter and orderBy but takes no paging arguments.
    ''' </summary>
    Function GetRecordListCount(ByVal filter As BaseFilter, ByVal orderBy As SqlBuilderSortOrder) As Long
    Function GetColumnValues(ByVal selectCol As SqlBuilderColumnSelection, ByVal filter As BaseFilter, ByVal orderBy As SqlBuilderSortOrder, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalItems As Integer) As String()
    Function GetColumnValues(ByVal selectCol As SqlBuilderColumnSelection, ByVal filter As BaseFilter, ByVal orderBy As SqlBuilderSortOrder, ByVal pageIndex As Integer, ByVal pageSize As Integer) As String()
    ''' <summary>
    ''' Returns a single String, unlike GetColumnValues, which returns a String array.
    ''' </summary>
    Function GetColumnStatistics(ByVal selectCol As SqlBuilderColumnSelection, ByVal filter As BaseFilter, ByVal orderBy As SqlBuilderSortOrder, ByVal pageIndex As Integer, ByVal pageSize As Integer) As String
    Function ExportRecordData(ByVal filter As BaseFilter) As String
    Function CreateRecord() As IRecord
    Function CreateRecord(ByVal tempId As String) As IRecord
    Sub DeleteRecords(ByVal filter As BaseFilter)
    Function GetColumnValues(ByVal selectCol As SqlBuilderColumnSelection, ByVal filter As BaseFilter, ByVal orderBy As SqlBuilderSortOrder) As String()
    Function GetRecordList(ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal orderBy As OrderBy, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRows As Integer) As ArrayList
    ''' <summary>
    ''' totalRows is Optional ByRef; when a caller omits it, the count written by the implementation
    ''' is not seen by the caller.
    ''' </summary>
    Function GetRecordList(ByVal id As KeyValue, ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal orderBy As OrderBy, ByVal pageIndex As Integer, ByVal pageSize As Integer, Optional ByRef totalRows As Integer = 0) As ArrayList
    Function GetRecordList(ByVal ids() As KeyValue, ByVal join As BaseFilter, ByVal filter As BaseFilter, ByVal groupBy As GroupBy, ByVal orderBy As OrderBy, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRows As Integer) As ArrayList
  End Interface

  Public Interface IPrimaryKeyTable
    Inherits ITable


    Sub DeleteRecordData(ByVal id As KeyValue)
    ''' <summary>
    ''' The id comes as a String or a KeyValue; both overloads also take isWritable.
    ''' </summary>
    Function GetRecordData(ByVal id As String, ByVal isWritable As Boolean) As IRecord
    Function GetRecordData(ByVal id As KeyValue, ByVal isWritable As Boolean) As IRecord
  End Interface

  Public Interface IUserTable
    Inherits ITable

    ReadOnly Property UserIdColumn() As BaseColumn
  End Interface


  Public Interface IUserRoleTable
    Inherits IUserTable

    ReadOnly Property UserRoleColumn() As BaseColumn
  End Interface

  Public Interface IUserIdentityTable
    Inherits IUserTable

    ReadOnly Property UserNameColumn() As BaseColumn
    ReadOnly Property UserPasswordColumn() As BaseColumn
    ReadOnly Property UserEmailColumn() As BaseColumn
    ''' <summary>
    ''' Exposes an IUserRoleTable, so the identity table also reaches the role column declared
    ''' there.
    ''' </summary>
    ReadOnly Property UserRoleTable() As IUserRoleTable
  End Interface

End Namespace
