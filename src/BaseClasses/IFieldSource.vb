Imports System.Web.UI

Namespace BaseClasses
  '''	 Implemented in components fields, can be queried to return its associated
  '''	 datasource field.
  Public Interface IFieldSource
    ''' <summary>
    ''' Returns the datasource column bound to this component.
    ''' </summary>
    Function GetField() As Data.BaseColumn
  End Interface

End Namespace
