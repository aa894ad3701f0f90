Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace BaseClasses
  '''	Implemented by field value componets that store list data in an Items collection.
  '''	They are not necessarily list-bound since data may be loaded into the list
  '''	explicitly or only the currently selected item may be represented in the
  '''	contained control.
  ''' <seealso cref="IFieldValueComponent"/>
  Public Interface IFieldValueListComponent
    Inherits IFieldValueComponent

    ''' <summary>
    ''' Set to False to disable automatic generation of items when data source is not defined. 
    ''' </summary>
    ''' In this case, the user must explicitly define the contents of the list or
    ''' the component will hade no possible values.
    Property AutoGenerateItems() As Boolean

    ''' <summary>
    ''' When AutoGenerateItems is true, this value controls the limit of how many items to statically
    ''' create in the list. The user is free to add items beyond this value.
    ''' </summary>
    Property MaxGeneratedItems() As Integer

    ''' <summary>
    ''' Holds whatever entries are present, whether generated, added explicitly or only the selected
    ''' one, so it may not list every possible value.
    ''' </summary>
    ReadOnly Property Items() As ListItemCollection
  End Interface

End Namespace
