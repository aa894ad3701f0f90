Imports System.Web.UI
Imports System.Collections

Namespace BaseClasses
  '''	Implemented in table components to enclose loading and refreshing of all
  '''	contained records and to respond to record events raised by them.
  ''' <seealso cref="IRecordComponentContainer">
  Public Interface ITableComponent
    Inherits IDataUpdater, IRecordComponentContainer, ITableSource, _
      IFilterable, IEventConsumer, IRebindableControl, IDataBoundComponent

    '''	Query method to retrieve one record from a datasource based on 
    '''	the index specifed. A RecordNotFound condition is raised when attempting
    '''	to access an RowError record.
    Function GetRecordData(ByVal recordIndex As Integer, _
      ByVal bReadWrite As Boolean) As IRecord

    '''	Query method to retrieve all records the current query returns
    Function GetRecords() As ICollection

  End Interface

End Namespace
