' A button that, after a valid click, raises ApplicationEvent to its subscribers and then asks the
' hosting BasePage to redirect based on the event arguments. The Consumers string names the
' handlers that RegisterEventConsumers hooks up. A thread abort thrown during the redirect is
' passed on, but the page view state is saved first; other exceptions are logged and shown to the
' user as a script alert. Rendering is skipped when the current user lacks RequiredRoles, and the
' four custom properties are carried across postbacks through ViewState.
Option Strict On
Option Explicit On

Imports BaseClasses.Data
Imports BaseClasses.Utils

Imports System
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing.Design

Namespace BaseClasses.Web.UI.WebControls

    ''' <summary>
    ''' Provides the <see cref="BaseClasses.Web.UI.WebControls.Button" /> web control.
    ''' </summary>
    ''' 
    <DefaultProperty("Text"), _
     ToolboxData("<{0}:Button runat=server></{0}:Button>")> _
    Public Class Button
        Inherits System.Web.UI.WebControls.Button
        Implements IEventProducer

#Region "Events"

        Public Event ApplicationEvent(ByVal args As ApplicationEventArgs) Implements IEventProducer.ApplicationEvent

        ''' <summary>
        ''' Subscribers run first. If the source control sits directly in a UserControl, the source
        ''' becomes that UserControl before the redirect. Page must be a BasePage, otherwise the
        ''' cast throws and Button_Click turns that into an alert.
        ''' </summary>
        Private Sub RaiseApplicationEvent(ByVal args As ApplicationEventArgs)

            RaiseEvent ApplicationEvent(args)

            'Redirect back to the calling Web Form in case the EventSource is a control within a User Control
            If TypeOf CType(args.EventSource, System.Web.UI.Control).Parent Is System.Web.UI.UserControl Then
                'consumer web form is caller
                args.EventSource = CType(args.EventSource, System.Web.UI.Control).Parent
            End If
            CType(Page, BasePage).RedirectAfterEvent(args)
        End Sub

#End Region  'Events

#Region "Event Consumer"

        ''' <summary>
        ''' Registers each event consumer object with the event producer. 
        ''' </summary>
        ''' <remarks>
        ''' This method parses the <b>Consumers</b> property, finds each consumer object instance in the page and
        ''' registers its <b>HandleEvent</b> method as a consumer of events.
        ''' </remarks>
        Protected Sub RegisterEventConsumers()
            ' Registers handlers from the Consumers string on this button.
            MiscUtils.RegisterEventConsumers(Me, Me.Consumers, False)
        End Sub

        Private Sub IEventProducer_RegisterEventConsumers() Implements IEventProducer.RegisterEventConsumers
            RegisterEventConsumers()
        End Sub

#End Region  'Event Consumer

#Region "Constructors"

        Public Sub New()
            MyBase.New()
        End Sub

        Private Sub Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
            If Me.CausesValidation Then
                ' With validation on, an invalid page raises no event and causes no redirect.
                If Not Page.IsValid Then
                    Return
                End If
            End If
            Dim args As ApplicationEventArgs = New ApplicationEventArgs(Me, Me.CommandName, sender, e, Me.CommandArgument, Me.RedirectUrl, Nothing)
            ' RedirectArgument is set only when it is non-empty, so an empty property does not
            ' overwrite what the arguments carry.
            If Len(Me.RedirectArgument) > 0 Then
                args.RedirectArgument = Me.RedirectArgument
            End If
            ' In ASP.NET, a redirect that ends the response does so with a ThreadAbortException,
            ' so that case is handled apart from real failures.
            Try
                RaiseApplicationEvent(args)
            Catch ex As Threading.ThreadAbortException
                'RedirectAfterEvent
                BaseClasses.Web.UI.WebControls.Button.CachePageViewStateBeforeRedirecting(Page)
                Throw ex
            Catch ex As Exception
                ' Other exceptions are not rethrown; the page keeps rendering and shows an alert
                ' instead.
                BaseClasses.Web.UI.WebControls.Button.RegisterButtonClickExceptionAlert(Me, Me.Text, ex)
            End Try
        End Sub

        ''' <summary>
        ''' A failure here is only logged, so the caller can still rethrow its thread abort.
        ''' </summary>
        Friend Shared Sub CachePageViewStateBeforeRedirecting(ByVal p As System.Web.UI.Page)
            Try
                'Preserve any change in the ViewState payload, when the app redirects, thread abort exception.
                BasePage.Reflection_Invoke_SavePageViewState(p)
            Catch ex As Exception
                MiscUtils.LogApplicationEvent(ex.ToString(), EventLogEntryType.Information)
            End Try
        End Sub

#End Region  'Constructors

#Region "HtmlAttributes"
        Private _HtmlAttributes As AttributeCollectionWrapper
        Public ReadOnly Property HtmlAttributes() As AttributeCollectionWrapper
            Get
                ' Created on first use and reused after that; it wraps this button's own
                ' Attributes collection.
                If IsNothing(_HtmlAttributes) Then
                    _HtmlAttributes = New AttributeCollectionWrapper(Me.Attributes)
                End If
                Return _HtmlAttributes
            End Get
        End Property
#End Region

#Region "RequiredRoles"

        Private _RequiredRoles As String

        <Bindable(True), _
         Category("Appearance"), _
         DefaultValue("")> _
        Public Property RequiredRoles() As String
            Get
                Return _RequiredRoles

            End Get
            Set(ByVal Value As String)
                ' An empty string is stored as Nothing, so "" and Nothing behave the same in the
                ' role check and in view state.
                If Len(Value) < 1 Then
                    Value = Nothing
                End If
                _RequiredRoles = Value
            End Set
        End Property

#End Region

#Region "Consumers"

        Private _Consumers As String

        <Bindable(True), _
        Category("Behavior"), _
        DefaultValue("")> _
        Public Property Consumers() As String Implements IEventProducer.Consumers
            Get
                Return _Consumers
            End Get
            Set(ByVal Value As String)
                _Consumers = Value
            End Set
        End Property

#End Region

#Region "RedirectUrl"

        Private _RedirectUrl As String

        <Bindable(True), _
        Category("Behavior"), _
        DefaultValue("")> _
        Public Property RedirectUrl() As String
            Get
                Return _RedirectUrl
            End Get
            Set(ByVal Value As String)
                _RedirectUrl = Value
            End Set
        End Property

#End Region

#Region "RedirectArgument"

        Private _RedirectArgument As String

        <Bindable(True), _
        Category("Behavior"), _
        DefaultValue("")> _
        Public Property RedirectArgument() As String
            Get
                Return _RedirectArgument
            End Get
            Set(ByVal Value As String)
                _RedirectArgument = Value
            End Set
        End Property

#End Region

#Region "Methods"

        Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
            ' The role check runs only on a BasePage; on any other page the button always renders.
            If TypeOf (Page) Is BasePage Then
                Dim u As BaseClasses.Utils.SystemUtils = CType(Page, BasePage).SystemUtils
                ' When the user's role is not allowed, nothing is written, so the button is absent
                ' from the page output.
                If Not u.IsUserHasAllowedRole(Me.RequiredRoles, u.GetUserRole()) Then
                    Return
                End If
            End If
            MyBase.Render(writer)
        End Sub

#End Region 'Methods

#Region "State Management"

        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            ' The base state is loaded first, so the bag holds the saved items before the four
            ' fields are read; a missing key gives Nothing.
            MyBase.LoadViewState(savedState)
            _RequiredRoles = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "RequiredRoles", Nothing)
            _Consumers = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "Consumers", Nothing)
            _RedirectUrl = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "RedirectUrl", Nothing)
            _RedirectArgument = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "RedirectArgument", Nothing)
        End Sub

        Protected Overrides Function SaveViewState() As Object
            ' Items go into the ViewState bag before the base call, because the base SaveViewState
            ' serializes that bag.
            BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "RequiredRoles", _RequiredRoles, Nothing)
            BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "Consumers", _Consumers, Nothing)
            BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "RedirectUrl", _RedirectUrl, Nothing)
            BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "RedirectArgument", _RedirectArgument, Nothing)
            Return MyBase.SaveViewState()
        End Function

#End Region

        ''' <summary>
        '''  Registers a javascript alert that describes the error.
        ''' </summary>
        ''' <param name="c"></param>
        ''' <param name="buttonDescription"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Friend Shared Sub RegisterButtonClickExceptionAlert(ByVal c As System.Web.UI.Control, ByVal buttonDescription As String, ByVal e As System.Exception)
            Dim strEx, errMsg As String
            ' Placeholders: {0} newline, {1} executing file path, {2} request URL, {3} full
            ' exception text, {4} the control's UniqueID.
            errMsg = "Unhandled exception caused by a button click.{0}Button.UniqueID: {4}.{0}Page: {1}.{0}URL: {2}.{0}Details:{0}{3}"
            strEx = String.Format(errMsg, New Object() {ControlChars.NewLine, c.Page.Request.CurrentExecutionFilePath, c.Page.Request.Url, e.ToString(), c.UniqueID})
            BaseClasses.Utils.MiscUtils.LogApplicationEvent(strEx, EventLogEntryType.Warning)
            ' The alert shows the message alone; the full exception text is only logged.
            Dim strMsg As String = e.Message
            ' Falls back to the control ID when the button has no text.
            If Len(buttonDescription) < 1 Then
                buttonDescription = c.ID
            End If
            ' The script key is built from UniqueID, so each control registers at most one error
            ' alert per page.
            BaseClasses.Utils.MiscUtils.RegisterJScriptAlert(c, c.UniqueID & "ButtonClickErrorAlert", String.Format("The '{1}' button caused an error:{0}{2}", ControlChars.NewLine, buttonDescription, strMsg))
        End Sub

    End Class
End Namespace
