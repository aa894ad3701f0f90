Imports System.ComponentModel
Imports System.Web.UI
Imports BaseClasses.Data

Namespace BaseClasses
  '''	 Implemented by FieldValue components to indicate that it can act as a field
  '''	 value component's container. This includes record handler components, which
  '''	 act as a container of field value components.
  '''	         <seealso cref="IFieldValueComponent"/>
  Public Interface IFieldValueComponentContainer

    '''	Handler called before a component writes its value to its datasource.
    Sub PreSetUIDataEventHandler(ByVal sender As Object, ByVal e As CancelEventArgs)

    '''	Handler called after a component writes its value to its datasource.
    Sub PostSetUIDataEventHandler(ByVal sender As Object, ByVal e As EventArgs)

    '''	Handler called before a component reads its value from its datasource.
    Sub PreGetUIDataEventHandler(ByVal sender As Object, ByVal e As CancelEventArgs)

    '''	Handler called after a component reads its value from its datasource.
    Sub PostGetUIDataEventHandler(ByVal sender As Object, ByVal e As EventArgs)

    '''	Used so a component a field value component can notify its container
    ' that it has been initialized and
    '''	request initialization of itself and its field value component.
    ''' This typically occurs at the end of GetField().
    Sub InitializeFieldControl(ByVal fvc As IFieldValueComponent)

    '''	Used by a field value component to update its container's underlying field with
    '''	it's value.
    Sub UpdateData(ByVal fvc As IFieldValueComponent)

    '''	Queries the container for the field underlying a particular field value component.
    ''' This value is not cached by the field value component and may change.
    Function GetField(ByVal fvc As IFieldValueComponent) As BaseColumn

    '''	Queries the container if the datasource is accessible.
    Function IsDataExists() As Boolean

  End Interface

End Namespace
