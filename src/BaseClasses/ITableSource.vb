Namespace BaseClasses
  '''	IFilterable interface are components that contain table components and wish
  '''	to allow their children to execute SQL statements.
  Public Interface ITableSource

    '''	Query method to retrieve a BaseTable instance create by the Page
    ''' instance to allow child components to root statements correctly.
    '''	<seealso cref="ITableComponent">
    Function GetTable() As BaseClasses.Data.BaseTable

  End Interface

End Namespace
