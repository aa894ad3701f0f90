Imports System.Web.UI

Namespace BaseClasses

  ''' <summary>
  ''' Exposes a validator's value, target control and HTML attributes alongside the IValidator
  ''' members.
  ''' </summary>
  Public Interface IValidatorComponent
    Inherits IValidator

    Function GetValueToValidate() As String
    Function GetControlToValidate() As Control
    ReadOnly Property HtmlAttributes() As BaseClasses.Web.UI.AttributeCollectionWrapper
  End Interface

End Namespace
