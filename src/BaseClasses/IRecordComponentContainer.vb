Imports System.Web.UI

Imports BaseClasses.Data

Namespace BaseClasses
  '''	 Implemented by a component that form containers for record data components as well
  '''	 as to serve as an event listener
  ''' <seealso cref="IFieldValueComponent">
  Public Interface IRecordComponentContainer

    '''	Query method that returns a Record instance that contains data from the underlying
    '''	datasource.
    Function GetRecordData(ByVal bReadWrite As Boolean, ByVal requester As IRecordComponent) As IRecord

    ' Properties on the Container Interfaces should never return Site-specific 
    ' typed data since this would tightly bind IFieldValueComponetContainer
    ' interface to a particular typed table, defeating the purpose of Typed field 
    ' interfaces developed using this pattern.
    '	Queries the container for the table underlying a particular field value component.
    ' This value is not cached by the field value component and may change.
    Function GetTable(ByVal requester As IRecordComponent) As BaseClasses.Data.BaseTable

  End Interface

End Namespace
