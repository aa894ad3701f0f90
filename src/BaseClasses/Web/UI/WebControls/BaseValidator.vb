' Base of the library's validators. The constructor sets the defaults: dynamic display, "*" as
' text and the "validator" CSS class. At data binding, RecordControl.InitValidator is applied to
' the validator. While client script is enabled, each validator renders the shared evaluator name
' and its own client function as attributes, and in PreRender it registers the external validation
' script, which each page gets only once. Through IValidatorComponent it gives the control it
' validates and that control's value.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BaseClasses.Configuration

Namespace BaseClasses.Web.UI.WebControls

    <DefaultProperty("Text"), ToolboxData("<{0}:BaseValidator runat=server></{0}:BaseValidator>")> _
    Public MustInherit Class BaseValidator
        Inherits System.Web.UI.WebControls.BaseValidator
        Implements BaseClasses.IValidatorComponent

        Friend Const DEFAULT_CSS_CLASS As String = "validator"
        Friend Const DEFAULT_DISPLAY As ValidatorDisplay = ValidatorDisplay.Dynamic
        Friend Const DEFAULT_TEXT As String = "*"

        Protected EvaluationFunction As String
        Private _HtmlAttributes As BaseClasses.Web.UI.AttributeCollectionWrapper

        Public ReadOnly Property HtmlAttributes() As BaseClasses.Web.UI.AttributeCollectionWrapper Implements BaseClasses.IValidatorComponent.HtmlAttributes
            Get
                ' Created on first use and then reused; it wraps this control's own Attributes, so
                ' values set through it are rendered with the validator.
                If IsNothing(Me._HtmlAttributes) Then
                    _HtmlAttributes = New BaseClasses.Web.UI.AttributeCollectionWrapper(Me.Attributes)
                End If
                Return _HtmlAttributes
            End Get
        End Property

        ''' <summary>
        ''' When this is left empty, no clientvalidationfunction attribute is written.
        ''' </summary>
        <Bindable(True), DefaultValue(""), Category("Behavior")> _
        Protected Overridable Property ClientValidationFunction() As String

        Protected Sub New()
            MyBase.New()
            ' Every validator deriving from this class keeps this shared evaluator name; they differ only in
            ' ClientValidationFunction.
            EvaluationFunction = "Fev_BaseValidatorEvaluateIsValid"
            Me.Display = DEFAULT_DISPLAY
            Me.Text = DEFAULT_TEXT
            Me.CssClass = DEFAULT_CSS_CLASS
        End Sub

        Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)
            MyBase.OnDataBinding(e)

            ' InitValidator runs only after the base data binding has finished.
            RecordControl.InitValidator(Me)
        End Sub
        Protected Overrides Sub AddAttributesToRender(ByVal writer As System.Web.UI.HtmlTextWriter)

            MyBase.AddAttributesToRender(writer)

            ' With client script off, neither attribute is written and, see PreRender below, no
            ' script is registered.
            If EnableClientScript Then
                writer.AddAttribute("evaluationfunction", EvaluationFunction, False)
                If Len(ClientValidationFunction) > 0 Then
                    writer.AddAttribute("clientvalidationfunction", ClientValidationFunction, False)
                End If
            End If

        End Sub

        Public Function GetValueToValidate() As String Implements BaseClasses.IValidatorComponent.GetValueToValidate
            ' Without a ControlToValidate the result is Nothing, and no control lookup is tried.
            If Len(ControlToValidate) > 0 Then Return Me.GetControlValidationValue(ControlToValidate)
            Return Nothing
        End Function

        Public Function GetControlToValidate() As Control Implements BaseClasses.IValidatorComponent.GetControlToValidate
            ' The ID is resolved within this validator's naming container, not across the whole
            ' page.
            If Len(ControlToValidate) > 0 Then Return Me.NamingContainer.FindControl(ControlToValidate)
            Return Nothing
        End Function


        Friend Shared Sub RegisterClientValidationScript(ByVal p As Page)
            ' The key equals the file name and the page's type, as BasePage registers it, so one page
            ' emits the script reference once however many validators it holds.
            If Not p.ClientScript.IsClientScriptBlockRegistered(p.GetType(), "ApplicationWebUIValidation.js") Then
                Dim jsScript As String
                ' The file name is appended directly, so AppRootPath has to end with a path
                ' separator.
                Dim jsPath As String = _
                    ApplicationSettings.Current.AppRootPath + _
                    "ApplicationWebUIValidation.js"
                jsScript = BaseClasses.Web.AspxTextWriter.CreateJScriptExternalScriptReferenceBlock(jsPath)
                p.ClientScript.RegisterClientScriptBlock(p.GetType(), "ApplicationWebUIValidation.js", jsScript)
            End If
        End Sub

        Protected Overridable Sub RegisterClientScript()

            ' A derived validator that overrides this should call it as well, so the shared script
            ' still gets registered.
            RegisterClientValidationScript(Me.Page)

        End Sub

        Private Sub BaseValidator_PreRender(ByVal sender As Object, _
                ByVal e As System.EventArgs) Handles MyBase.PreRender
            ' Registration waits until PreRender, so a validator whose EnableClientScript is
            ' turned off after it was created adds no script reference.
            If EnableClientScript Then Me.RegisterClientScript()
        End Sub


    End Class

End Namespace
