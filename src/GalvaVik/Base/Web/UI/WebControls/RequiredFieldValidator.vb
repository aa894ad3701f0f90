' Wraps the standard RequiredFieldValidator to implement IValidatorComponent and share the
' project's client script. The constructor gives dynamic display, a "*" marker and the "validator"
' CSS class. Binding runs the base first and then passes the validator to
' RecordControl.InitValidator. PreRender registers the shared script only when client script is
' enabled.
#Region " Import Statements "
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel

#End Region

Namespace GalvaVik.Base.Web.UI.WebControls

    <ToolboxData("<{0}:RequiredFieldValidator runat=server></{0}:RequiredFieldValidator>")> _
    Public Class RequiredFieldValidator
        Inherits System.Web.UI.WebControls.RequiredFieldValidator
        Implements IValidatorComponent

        ''' <summary>
        ''' The wrapper is built over Attributes the first time it is read and kept for later calls.
        ''' </summary>
        Public ReadOnly Property HtmlAttributes() As GalvaVik.Base.Web.UI.AttributeCollectionWrapper
            Get
                If IsNothing(_HtmlAttributes) Then
                    _HtmlAttributes = New GalvaVik.Base.Web.UI.AttributeCollectionWrapper(Me.Attributes)
                End If
                Return _HtmlAttributes
            End Get
        End Property
        Private _HtmlAttributes As GalvaVik.Base.Web.UI.AttributeCollectionWrapper

#Region " Class Methods "

        Public Sub New()
            Me.Display = ValidatorDisplay.Dynamic
            Me.Text = "*"
            Me.CssClass = "validator"
        End Sub

        Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
            MyBase.OnDataBinding(e)
            RecordControl.InitValidator(Me)
        End Sub

        Public Function GetValueToValidate() As String Implements IValidatorComponent.GetValueToValidate

            ' Returns Nothing when no target ID is set, without any lookup.
            If Len(ControlToValidate) > 0 Then
                Return GetControlValidationValue(ControlToValidate)
            End If

            Return Nothing
        End Function

        Public Function GetControlToValidate() As Control Implements IValidatorComponent.GetControlToValidate

            ' The ID is resolved through the naming container, as for other controls in the same
            ' container.
            If Len(ControlToValidate) > 0 Then
                Return NamingContainer.FindControl(ControlToValidate)
            End If

            Return Nothing
        End Function

        Protected Overridable Sub RegisterClientScript()
            BaseGalvaVikValidator.RegisterGalvaVikClientValidationScript(Page)
        End Sub

        Private Sub BaseGalvaVikValidator_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.PreRender

            ' Done in PreRender so registration precedes rendering; nothing is registered when
            ' client script is off.
            If Me.EnableClientScript Then
                Me.RegisterClientScript()
            End If
        End Sub

#End Region

    End Class 'RequiredFieldValidator
End Namespace 'GalvaVik.Base.Web.UI.WebControls
