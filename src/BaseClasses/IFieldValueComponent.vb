Imports BaseClasses.Data
Imports System.Web.UI

Namespace BaseClasses
  '''	Implemented by components that interact with the value of a single field in a record.
  '''	This includes record field componets and parameter components.
  '''		<seealso cref="FieldColumn"/>
  Public Interface IFieldValueComponent
    Inherits IDataUpdater, IFieldSource, ILoadsData, IDataBoundComponent

    '''	Tells the control not to display the data or get the data from the end user
    Property LoadData() As Boolean
    '''	Tells the control not to write data to the database.
    Property SaveData() As Boolean

    '''	The field expression to use to refer to this field in expression property 
    '''	elements.
    '''	<seealso cref="BaseMethodExpression.FieldName"/>
    Property Field() As String
    '''	A format string to determine how to display the data.
    Property DataFormat() As String

    '''	Query method to return the component's container instance.
    Function GetContainer() As IFieldValueComponentContainer
    '''	Query method to return the representation of the control's current value.
    Function GetValue() As String
    '''	Command method to set the representation of the control's current value.
    Sub SetValue(ByVal value As String)
    '''	Query method to return the underlying field's representation of the control's 
    '''	current value.
    Function GetFieldValue() As ColumnValue
    '''	Command method to set the underlying field's representation
    '''	of the control's  current value.
    Sub SetFieldValue(ByVal value As ColumnValue)

  End Interface

End Namespace
