Imports System.Web.UI
Imports BaseClasses.Web.UI.WebControls

Namespace BaseClasses
  '''	Implemented by a component that interact with a record, groups those components'
  '''	values together into messages for the end user and validates RecordValue data.
  '''	(Typical record components include RecordControl, validator controls and
  '''	others interested in record events).
  ''' <seealso cref="IFieldValueComponent">
  Public Interface IRecordComponent
    Inherits IDataUpdater, IRecordSource, IFieldValueComponentContainer, _
      IEventConsumer, IRebindableControl, IDataBoundComponent

    '''	Query method to return the component's container instance.
    Function GetContainer() As IRecordComponentContainer

    '''	Command method to add a validator component to this record component.
    Sub ValidatorInitialized(ByVal v As IValidatorComponent)

    '''	Command method to validate the underlying record's data against the current
    '''	to verify the current state and return false in the eventual overall component
    ''' is to respond with a failed validation and not to post the live data to the
    ''' datasource.
    Function ValidateData(ByVal v As RecordControlCustomValidator) As Boolean

  End Interface

End Namespace
