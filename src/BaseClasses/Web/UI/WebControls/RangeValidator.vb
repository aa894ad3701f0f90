Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports BaseClasses.Web.UI

Namespace BaseClasses.Web.UI.WebControls
  ''' <summary>
  ''' Our subclassing of the ASP.NET Range Validator
  ''' </summary>
  <ToolboxData("<{0}:RangeValidator runat=server></{0}:RangeValidator>")> _
  Public Class RangeValidator
    Inherits System.Web.UI.WebControls.RangeValidator
    Implements IValidatorComponent

    Public Sub New()
      ' With Dynamic display the marker takes no space in the page until the validator fails.
      Display = System.Web.UI.WebControls.ValidatorDisplay.Dynamic
      Me.Text = "*"

      ' Set CSS Class
      Me.CssClass = "validator"

    End Sub ' New()

    Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
      MyBase.OnDataBinding(e)
      ' Called after the base binding, so any expressions bound on this validator are evaluated
      ' before the record control sees it.
      RecordControl.InitValidator(Me)
    End Sub

    Public ReadOnly Property HtmlAttributes() As AttributeCollectionWrapper Implements IValidatorComponent.HtmlAttributes
      Get
        ' Created on first use, and one wrapper over the base Attributes is reused for the life of
        ' this instance.
        If IsNothing(_HtmlAttributes) Then
          _HtmlAttributes = New AttributeCollectionWrapper(MyBase.Attributes)
        End If
        Return _HtmlAttributes
      End Get
    End Property
    Dim _HtmlAttributes As AttributeCollectionWrapper

    Public Function GetValueToValidate() As String Implements IValidatorComponent.GetValueToValidate
      ' With no ControlToValidate set this returns Nothing, instead of passing an empty ID to
      ' GetControlValidationValue.
      If Len(Me.ControlToValidate) > 0 Then
        Return GetControlValidationValue(Me.ControlToValidate)
      End If

      Return Nothing
    End Function

    Public Function GetControlToValidate() As System.Web.UI.Control Implements IValidatorComponent.GetControlToValidate
      If Len(Me.ControlToValidate) > 0 Then
        ' Searched within the naming container, the same scope in which ASP.NET resolves
        ' ControlToValidate. The result is Nothing if no control matches.
        Return Me.NamingContainer.FindControl(Me.ControlToValidate)
      End If

      Return Nothing
    End Function

    ''' <summary>
    '''	Determines if client script should be registered and, if so, calls the control
    '''	-specific registration routine.
    ''' </summary>
    Protected Overridable Sub RegisterClientScript()
      BaseValidator.RegisterClientValidationScript(Me.Page)
    End Sub

    ''' <summary>
    '''	Before rendering, attempt to register the control with the Page since
    '''	all validators must be known to the page to render client-side validation
    '''	properly.
    ''' </summary>
    Private Sub BaseValidator_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
      ' Nothing is registered when client script is off, so only the server-side check runs.
      If Me.EnableClientScript Then
        RegisterClientScript()
      End If
    End Sub

  End Class

End Namespace
