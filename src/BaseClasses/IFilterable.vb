Namespace BaseClasses
  '''	 Implemented in table components to indicate a limitation in the data available
  '''	 from the underlying table.
  Public Interface IFilterable

    '''	Query method to retrieve DataReader containing the data that resides in the
    '''	underlying datasource. Since DataReaders are read-only cnd forward-only, the DataReader
    '''	 returned by successive calls may not be the same and should not neccessarily be
    '''	 cached.
    '''	<seealso cref="ITableComponent">
    Function GetDataReader() As BaseClasses.Data.DataReader

    ''' <summary>
    ''' Raised when a reader is created or replaced. Readers are forward-only, so listeners should
    ''' call GetDataReader again instead of reusing an old one.
    ''' </summary>
    Event DataReaderCreated(ByVal source As Object, ByVal args As EventArgs)
    Event DataReaderChanged(ByVal source As Object, ByVal args As EventArgs)

  End Interface

End Namespace
