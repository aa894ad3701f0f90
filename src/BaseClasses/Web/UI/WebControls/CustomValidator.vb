Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports System.Drawing
Imports BaseClasses.Resources
Imports BaseClasses.Web

Namespace BaseClasses.Web.UI.WebControls

    <ToolboxData("<{0}:CustomValidator runat=server></{0}:CustomValidator>")> _
    Public Class CustomValidator
        Inherits System.Web.UI.WebControls.CustomValidator
        Implements IValidatorComponent

#Region "IValidatorComponent"

        Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)
            MyBase.OnDataBinding(e)
            ' Runs after the base data binding so RecordControl.InitValidator sees the bound
            ' properties.
            RecordControl.InitValidator(Me)
        End Sub

        ' This property returns the value of the control to validate
        Public Function GetValueToValidate() As String Implements IValidatorComponent.GetValueToValidate
            ' Returns Nothing when ControlToValidate is not set, instead of asking the page for a
            ' value.
            If Len(Me.ControlToValidate) > 0 Then
                Return GetControlValidationValue(Me.ControlToValidate)
            End If
            Return Nothing
        End Function

        Public Function GetControlToValidate() As Control Implements IValidatorComponent.GetControlToValidate

            If Len(Me.ControlToValidate) > 0 Then
                ' The lookup is made in this validator's naming container, so the target must sit
                ' in the same container, for example the same repeater item. It returns Nothing
                ' when no control has that ID.
                Return Me.NamingContainer.FindControl(Me.ControlToValidate)
            End If

            Return Nothing

        End Function

#End Region

#Region "HtmlAttributes"

        Private _HtmlAttributes As AttributeCollectionWrapper

        Public ReadOnly Property HtmlAttributes() As AttributeCollectionWrapper Implements IValidatorComponent.HtmlAttributes
            Get
                If IsNothing(_HtmlAttributes) Then
                    _HtmlAttributes = New AttributeCollectionWrapper(MyBase.Attributes)
                End If
                Return _HtmlAttributes
            End Get
        End Property

#End Region

        Public Sub New()
            MyBase.New()
            ' Dynamic display takes no space on the page until the validator fails; the "*" marker
            ' stands in for the full ErrorMessage.
            MyBase.Display = ValidatorDisplay.Dynamic
            MyBase.Text = "*"
            MyBase.CssClass = "validator"
        End Sub

        ' Override the PreRender event so we can register the client-side code
        ' We only auto-register if the user has set EnableClientScript == True (the default). If the
        ' validator has EnableClientScript == False, then the user must register each type of client-side script manually.
        Private Sub BaseValidator_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.PreRender
            ' Client script is registered only when EnableClientScript is on; otherwise it has to
            ' be registered by hand.
            If MyBase.EnableClientScript Then
                Me.RegisterClientScript()
            End If
        End Sub

        Protected Overridable Sub RegisterClientScript()
            BaseValidator.RegisterClientValidationScript(Me.Page)
        End Sub

    End Class

End Namespace
