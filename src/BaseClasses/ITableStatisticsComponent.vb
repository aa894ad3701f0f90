Namespace BaseClasses
  '''	Implemented by a component that shows statistics over a table: it applies its filters
  '''	and gives the table the statistics are read from.
  Public Interface ITableStatisticsComponent
    Inherits IFilterable

    '''	Command method to apply every filter the component takes part in.
    Sub ActivateAllFilters()

    '''	Query method to return the table the statistics are read from.
    Function GetTable() As BaseClasses.Data.BaseTable

  End Interface

End Namespace
