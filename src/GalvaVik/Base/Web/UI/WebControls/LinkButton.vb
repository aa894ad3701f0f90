' Adds application behaviour to the standard link button: clicks raise GalvaVikEvent, let a
' consumer component rewrite the redirect, then redirect through the page, and rendering is
' suppressed for users without a required role. Button_Click builds one GalvaVikEventArgs that
' every later step shares. RaiseGalvaVikEvent then runs the handlers, the consumer's
' ModifyRedirectUrl and BasePage.RedirectAfterEvent, in that order. OnLoad registers the consumers
' named in Consumers with the shared Button helpers. The four string properties are kept in fields
' and copied into ViewState only when state is saved.
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports GalvaVik.Base
Imports GalvaVik.Base.Web.UI
Imports GalvaVik.Base.Utils

Namespace GalvaVik.Base.Web.UI.WebControls

''' <summary>
''' Link button that raises GalvaVikEvent on click, lets its consumer adjust the redirect, then
''' redirects through the BasePage. It is hidden from users without an allowed role.
''' </summary>
<ToolboxData("<{0}:LinkButton runat=server></{0}:LinkButton>")> _
<System.ComponentModel.DefaultProperty("Text")> _
Public Class LinkButton
	Inherits System.Web.UI.WebControls.LinkButton
    Implements IEventProducer

    Event GalvaVikEvent As IEventProducer.GalvaVikEventEventHandler Implements IEventProducer.GalvaVikEvent
    ''' <summary>
    ''' Handlers run first, so a consumer's ModifyRedirectUrl sees anything they put in args, and
    ''' the redirect uses the final values. The cast to BasePage throws InvalidCastException on any
    ''' other page type, and Button_Click's general Catch turns that into an alert.
    ''' </summary>
    Private Sub RaiseGalvaVikEvent(ByVal args As GalvaVikEventArgs)
        RaiseEvent GalvaVikEvent(args)

        ' Only RecordControl, TableControl and BasePage consumers get to adjust the redirect; any
        ' other consumer type, or none, leaves args as the handlers left it.
        Dim c As IEventConsumer = MiscUtils.GetEventConsumerComponent(Me)
        If Not IsNothing(c) Then
            If TypeOf c Is RecordControl Then
                CType(c, RecordControl).ModifyRedirectUrl(args)
            ElseIf TypeOf c Is TableControl Then
                CType(c, TableControl).ModifyRedirectUrl(args)
            ElseIf TypeOf c Is BasePage Then
                CType(c, BasePage).ModifyRedirectUrl(args)
            End If
        End If

        CType(Me.Page, BasePage).RedirectAfterEvent(args)
    End Sub

	Public Sub New()
		MyBase.New()
	End Sub

    Private Sub Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Click
        ' With validation on and the page invalid, no event is raised and no redirect happens.
        If Me.CausesValidation AndAlso Not Me.Page.IsValid Then Exit Sub
        Dim args As New GalvaVikEventArgs(Me, Me.CommandName, sender, e, Me.CommandArgument, Me.RedirectUrl, Nothing)
        ' RedirectArgument replaces the args default only when non-empty, so an empty or unset
        ' property never clears it.
        If Len(Me.RedirectArgument) > 0 Then args.RedirectArgument = Me.RedirectArgument

        Try
            RaiseGalvaVikEvent(args)
        Catch ex As System.Threading.ThreadAbortException
            Button.CachePageViewStateBeforeRedirecting(Me.Page)
            Throw ex
        Catch ex As System.Exception
            Button.RegisterButtonClickExceptionAlert(Me, Me.Text, ex)
        End Try
    End Sub

	Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' Consumers is read on every load, so a change to it applies from the next load onward.
        Button.RegisterButtonEventConsumers(Me, Me.Consumers)
	End Sub

	Private _HtmlAttributes As GalvaVik.Base.Web.UI.AttributeCollectionWrapper
	''' <summary>
	''' The wrapper is created on first access and reused, always over this control's own
	''' Attributes.
	''' </summary>
	Public ReadOnly Property HtmlAttributes() As GalvaVik.Base.Web.UI.AttributeCollectionWrapper
		Get
			If IsNothing(_HtmlAttributes) Then
				_HtmlAttributes = New GalvaVik.Base.Web.UI.AttributeCollectionWrapper(Me.Attributes)
			End If
			Return _HtmlAttributes
		End Get
	End Property

	Private _RequiredRoles As String
	<ComponentModel.DefaultValue("")> _
	<ComponentModel.Category("Appearance")> _
	<ComponentModel.Bindable(True)> _
	Public Property RequiredRoles() As String
		Get
			Return _RequiredRoles
		End Get
		Set(ByVal Value As String)
			' An empty string is stored as Nothing, so "" and unset are treated alike by the role
			' check.
			If Len(Value) < 1 Then Value = Nothing
			_RequiredRoles = Value
		End Set
	End Property

    Private _Consumers As String
	<ComponentModel.Bindable(True)> _
	<ComponentModel.Category("Behavior")> _
	<ComponentModel.DefaultValue("")> _
    Public Property Consumers() As String
        Get
            Return _Consumers
        End Get
        Set(ByVal Value As String)
            _Consumers = Value
        End Set
    End Property

	Private _RedirectUrl As String
	<ComponentModel.Bindable(True)> _
	<ComponentModel.Category("Behavior")> _
	<ComponentModel.DefaultValue("")> _
	Public Property RedirectUrl() As String
		Get
			Return _RedirectUrl
		End Get
        Set(ByVal Value As String)
            _RedirectUrl = Value
        End Set
    End Property

	Private _RedirectArgument As String
	<ComponentModel.Bindable(True)> _
	<ComponentModel.Category("Behavior")> _
	<ComponentModel.DefaultValue("")> _
	Public Property RedirectArgument() As String
		Get
			Return _RedirectArgument
		End Get
		Set(ByVal Value As String)
			_RedirectArgument = Value
		End Set
	End Property

	''' <summary>
	''' On a BasePage a user without an allowed role gets no markup at all. On any other page the
	''' link always renders.
	''' </summary>
	Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
		If TypeOf Me.Page Is BasePage Then
            Dim sysUtils As SystemUtils = CType(Me.Page, BasePage).SystemUtils
			If Not sysUtils.IsUserHasAllowedRole(Me.RequiredRoles, sysUtils.GetUserRole()) Then Return
		End If

		MyBase.Render(writer)
	End Sub

	Protected Overrides Sub LoadViewState(ByVal savedState As Object)
		MyBase.LoadViewState(savedState)
		' The fields are read after the base restores ViewState, mirroring SaveViewState, which
		' writes them before the base serialises it.
		_RequiredRoles = CType(ViewState("RequiredRoles"), String)
		_Consumers = CType(ViewState("Consumers"), String)
		_RedirectUrl = CType(ViewState("RedirectUrl"), String)
		_RedirectArgument = CType(ViewState("RedirectArgument"), String)
	End Sub

	Protected Overrides Function SaveViewState() As Object
		ViewState("RequiredRoles") = _RequiredRoles
		ViewState("Consumers") = _Consumers
		ViewState("RedirectUrl") = _RedirectUrl
		ViewState("RedirectArgument") = _RedirectArgument
		Return MyBase.SaveViewState()
	End Function

End Class

End Namespace
