Imports System.ComponentModel

Namespace BaseClasses
  '''	Implemented by component containers that load data from their components.
  '''	This includes RecordControl and ParameterHandler which get data for their
  '''	children controls .
  ''' <seealso cref="IFieldValueComponentContainer"/>
  Public Interface ILoadsData

    '''	Fired before a component queries its contained components
    '''	for their latest UI value.
    Event PreGetUIData(ByVal sender As Object, ByVal e As CancelEventArgs)

    '''	Fired after a component querys its contained components
    '''	for their latest UI value.
    Event PostGetUIData(ByVal sender As Object, ByVal e As EventArgs)

    '''	Fired before a component tells its contained components
    '''	to display their values from the underlying datasource.
    Event PreSetUIData(ByVal sender As Object, ByVal e As CancelEventArgs)

    '''	Fired after a component tells its contained components
    '''	to display their values from the underlying datasource.
    Event PostSetUIData(ByVal sender As Object, ByVal e As EventArgs)

  End Interface

End Namespace
