Imports System.ComponentModel

Namespace BaseClasses
  '''	Represents a component that performs a query
  Public Interface IRunsQuery
    ''' <summary>
    ''' PreRunQuery takes CancelEventArgs so a handler can stop the query.
    ''' </summary>
    Event PreRunQuery(ByVal sender As Object, ByVal e As CancelEventArgs)
    Event PostRunQuery(ByVal sender As Object, ByVal e As EventArgs)
  End Interface

End Namespace
