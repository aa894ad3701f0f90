' Defines two ASP.NET controls. TextBox remembers the text it held when last reset and reports
' whether the current text still equals it; that value and its password-rendering flag survive
' postbacks in view state. ValidationSummary shows an alert box with a localized header by
' default. While rendering, it registers a startup script that calls ValidationSummaryOnSubmit,
' but only after validation has run and failed on the page.
Imports BaseClasses.Resources
Imports System.Net.Mail
Imports System.Windows
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports System.Drawing
Imports BaseClasses
Imports BaseClasses.Web.UI.WebControls
Imports BaseClasses.Web.UI.ViewState

Namespace BaseClasses.Web.UI.WebControls

	''' <summary>
	''' Text box that tracks its initial value, so callers can tell whether the user changed it. It
	''' can optionally write a password back into the page.
	''' </summary>
	<ToolboxData("<{0}:TextBox runat=server></{0}:TextBox>")> _
	<DefaultProperty("Text")> _
	Public Class TextBox
		Inherits System.Web.UI.WebControls.TextBox
        Implements ITracksInitialValue

#Region "ITracksInitialValue"

        Private _InitialValue As String

        ''' <summary>
        ''' Reports "unchanged" by comparing the saved initial value with the current text. An empty
        ''' password box whose text is not rendered also counts as unchanged, since its old text was
        ''' never written to the page.
        ''' </summary>
        Public Overridable Function IsInitialValueCurrentValue() As Boolean Implements BaseClasses.ITracksInitialValue.IsInitialValueCurrentValue
            'if password mode and the password text should not be rendered, do not write anything out to the user
            If Me.TextMode = TextBoxMode.Password AndAlso Not RenderPasswordText AndAlso Len(Me.Text) < 1 Then
                'Handle special case where the password should not be redisplayed
                Return True
            End If
            ' Object.Equals is True when both sides are Nothing and False when only one is. An
            ' initial value that was never set therefore compares unequal to any text, including
            ' empty text.
            Return Object.Equals(Me.InitialValue, Me.Text)
        End Function

        ''' <summary>
        ''' Call after loading data into the box, so later IsInitialValueCurrentValue calls measure
        ''' changes from this point.
        ''' </summary>
        Public Overridable Sub ResetInitialValue() Implements BaseClasses.ITracksInitialValue.ResetInitialValue
            Me.InitialValue = Me.Text
        End Sub

        ''' <summary>
        ''' Exposed as Object for the interface but stored in a String field, so a non-string value
        ''' is converted on assignment.
        ''' </summary>
        Public Overridable Property InitialValue() As Object Implements BaseClasses.ITracksInitialValue.InitialValue
            Get
                Return _InitialValue
            End Get
            Set(ByVal Value As Object)
                _InitialValue = Value
            End Set
        End Property

        ''' <summary>
        ''' Reads and writes Text directly; setting it does not touch InitialValue.
        ''' </summary>
        Public Overridable Property CurrentValue() As Object Implements BaseClasses.ITracksInitialValue.CurrentValue
            Get
                Return Me.Text
            End Get
            Set(ByVal Value As Object)
                Me.Text = Value
            End Set
        End Property

#End Region

#Region "HtmlAttributes"

        Private _HtmlAttributes As BaseClasses.Web.UI.AttributeCollectionWrapper

        ''' <summary>
        ''' Created on first access and then cached, so every caller shares one wrapper over the
        ''' control's Attributes.
        ''' </summary>
        Public ReadOnly Property HtmlAttributes() As BaseClasses.Web.UI.AttributeCollectionWrapper
            Get
                If IsNothing(_HtmlAttributes) Then
                    _HtmlAttributes = New BaseClasses.Web.UI.AttributeCollectionWrapper(MyBase.Attributes)
                End If
                Return _HtmlAttributes
            End Get
        End Property

#End Region

#Region "RenderPasswordText"

        ''' <summary>
        ''' False by default, so password boxes render without their value unless a page opts in.
        ''' </summary>
        Private _RenderPasswordText As Boolean = False

        <Bindable(True), _
        Category("Behavior"), _
        DefaultValue("False")> _
        Public Property RenderPasswordText() As Boolean
            Get
                Return _RenderPasswordText
            End Get
            Set(ByVal Value As Boolean)
                _RenderPasswordText = Value
            End Set
        End Property

#End Region

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            'if multiline and maxlength was set, must write out as an html attribute due to .Net bug
            If Me.TextMode = TextBoxMode.MultiLine AndAlso Me.MaxLength > 0 Then
                ' Writes the limit as a plain attribute in the multiline case; for example,
                ' MaxLength 200 renders as MaxLength="200".
                writer.AddAttribute("MaxLength", CStr(Me.MaxLength))
            ElseIf Me.TextMode = TextBoxMode.Password AndAlso Me.RenderPasswordText Then
                'Handle special case where the password should not be initialized
                writer.AddAttribute(HtmlTextWriterAttribute.Value, Me.Text)
            End If

            ' Attributes added above must be in place before the base render, which emits them on
            ' the element it opens.
            MyBase.Render(writer)
        End Sub

        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            ' The base call restores the ViewState bag first, and only then can the two fields be
            ' read back. They default to False and Nothing when absent.
            MyBase.LoadViewState(savedState)
            Me._RenderPasswordText = ViewStateUtils.GetBoolean(ViewState, "RenderPasswordText", False)
            Me._InitialValue = ViewStateUtils.GetString(ViewState, "InitialValue", Nothing)
        End Sub

        Protected Overloads Overrides Function SaveViewState() As Object
            ' Both fields are written into ViewState before the base call, which serializes the
            ' bag, so they reach the page's state. The defaults match those used when loading.
            ViewStateUtils.SaveItem(ViewState, "RenderPasswordText", Me._RenderPasswordText, False)
            ViewStateUtils.SaveItem(ViewState, "InitialValue", Me._InitialValue, Nothing)
            Return MyBase.SaveViewState()
        End Function

    End Class

    ''' <summary>
    ''' Validation summary shown as an alert box by default, with a localized header and the
    ''' "validation_summary" style.
    ''' </summary>
    <ToolboxData("<{0}:ValidationSummary runat=server></{0}:ValidationSummary>")> _
    Public Class ValidationSummary
        Inherits System.Web.UI.WebControls.ValidationSummary

#Region "HtmlAttributes"

        Private _HtmlAttributes As BaseClasses.Web.UI.AttributeCollectionWrapper

        Public ReadOnly Property HtmlAttributes() As BaseClasses.Web.UI.AttributeCollectionWrapper
            Get
                If IsNothing(_HtmlAttributes) Then
                    _HtmlAttributes = New BaseClasses.Web.UI.AttributeCollectionWrapper(MyBase.Attributes)
                End If
                Return _HtmlAttributes
            End Get
        End Property

#End Region

        Public Sub New()
            MyBase.New()
            MyBase.ShowMessageBox = True
            MyBase.ShowSummary = False

            'set locale-specific default in constructor as linked in Visual Studio WebForm designer is always ENU version
            Try
                ' The header is looked up at run time from RU's standard messages. If the lookup
                ' throws, a fixed English header is used instead.
                MyBase.HeaderText = RU.GetStdMsg(RU.StdMsg.ValidationSummaryHeaderText)
            Catch ex As System.Exception
                MyBase.HeaderText = "Please correct the following errors:"
            End Try

            MyBase.CssClass = "validation_summary"
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            ' Registration happens at render time, after validation has had its chance to run
            ' during the postback.
            Me.RegisterValidationSummaryOnSubmitScript()

            MyBase.Render(writer)
        End Sub

        ''' <summary>
        ''' Decides whether to register the onload script under the same three conditions as the
        ''' submit-script method below: the message box is on, a BasePage reports validation done,
        ''' and the page is invalid.
        ''' </summary>
        Private Sub RegisterValidatorOnLoadScript()
            Dim bValidate As Boolean = True

            bValidate = bValidate AndAlso MyBase.ShowMessageBox

            If bValidate AndAlso TypeOf Page Is BaseClasses.Web.UI.BasePage Then
                bValidate = bValidate AndAlso (CType(Me.Page, BaseClasses.Web.UI.BasePage)).IsValidated
            End If

            'Skip if the Page is already valid. 
            If bValidate Then
                'Don't perform check if the validators have not been initialized (client-side validation). 
                Try
                    ' Page.IsValid throws HttpException when validation was not run on this
                    ' request; that case is treated as nothing to report.
                    bValidate = bValidate AndAlso Not Me.Page.IsValid
                Catch ex As System.Web.HttpException
                    'Access to the Page.IsValid property is not possible. 
                    bValidate = False
                End Try
            End If

            If bValidate Then
                ValidationSummary.RegisterValidatorOnLoadScript(Me.Page)
            End If
        End Sub

        Private Sub RegisterValidationSummaryOnSubmitScript()
            Dim bValidate As Boolean = True

            bValidate = bValidate AndAlso MyBase.ShowMessageBox

            If bValidate AndAlso TypeOf Page Is BaseClasses.Web.UI.BasePage Then
                bValidate = bValidate AndAlso (CType(Me.Page, BaseClasses.Web.UI.BasePage)).IsValidated
            End If

            'Skip if the Page is already valid. 
            If bValidate Then
                'Don't perform check if the validators have not been initialized (client-side validation). 
                Try
                    bValidate = bValidate AndAlso Not Me.Page.IsValid
                Catch ex As System.Web.HttpException
                    'Access to the Page.IsValid property is not possible. 
                    bValidate = False
                End Try
            End If

            ' Only a page that was validated and failed, with the message box on, gets the script.
            ' A first visit or a valid postback gets none.
            If bValidate Then
                ValidationSummary.RegisterValidationSummaryOnSubmitScript(Me.Page)
            End If
        End Sub

        ''' <summary>
        ''' Shared so it can be called with any page; it adds a startup script that calls
        ''' ValidatorOnLoad.
        ''' </summary>
        Friend Shared Sub RegisterValidatorOnLoadScript(ByVal p As System.Web.UI.Page)
            If Not p.IsClientScriptBlockRegistered("ValidatorOnLoadScript") Then
                Dim strScript As String = vbCrLf & Web.AspxTextWriter.CreateJScriptBlock(vbTab & "ValidatorOnLoad();")
                p.RegisterStartupScript("ValidatorOnLoadScript", strScript)
            End If
        End Sub

        ''' <summary>
        ''' Adds a startup script block calling ValidationSummaryOnSubmit under a fixed key. ASP.NET
        ''' keeps only the first startup script registered under a given key.
        ''' </summary>
        Friend Shared Sub RegisterValidationSummaryOnSubmitScript(ByVal p As System.Web.UI.Page)
            If Not p.IsClientScriptBlockRegistered("ValidationSummaryOnSubmitScript") Then
                Dim strScript As String = vbCrLf & Web.AspxTextWriter.CreateJScriptBlock(vbTab & "ValidationSummaryOnSubmit();")
                p.RegisterStartupScript("ValidationSummaryOnSubmitScript", strScript)
            End If
        End Sub

    End Class

End Namespace
