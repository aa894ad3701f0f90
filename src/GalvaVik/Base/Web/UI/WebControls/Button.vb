' Button that, when clicked with valid input, packs the click into GalvaVikEventArgs and raises
' GalvaVikEvent. Handlers come from the comma-separated Consumers list and are attached on each
' Load. After raising the event, the nearest default consumer may rewrite the redirect, and the
' hosting BasePage then redirects. A ThreadAbortException is rethrown after page view state is
' cached; any other exception is logged and shown as a client alert. Rendering is suppressed when
' the page's SystemUtils rejects the user's role for RequiredRoles. The four string settings
' travel through view state.
Option Explicit On

Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports GalvaVik.Base.Web.UI
Imports GalvaVik.Base
Imports GalvaVik.Base.Utils
Imports System.Threading

Namespace GalvaVik.Base.Web.UI.WebControls
<ToolboxData("<{0}:Button runat=server></{0}:Button>"), _
 DefaultProperty("Text")> _
Public Class Button
Inherits System.Web.UI.WebControls.Button
Implements GalvaVik.Base.IEventProducer

    Public Event GalvaVikEvent(ByVal args As GalvaVikEventArgs) Implements IEventProducer.GalvaVikEvent
    ''' <summary>
    ''' Handlers attached by RegisterButtonEventConsumers run first. Then the default consumer, if
    ''' it is a RecordControl, TableControl or BasePage, may change the redirect carried in args.
    ''' Last, the page acts on that redirect.
    ''' </summary>
    Private Sub RaiseGalvaVikEvent(ByVal args As GalvaVikEventArgs)
        RaiseEvent GalvaVikEvent(args)
        ' Call the Default consumer if any
        Dim consumer As IEventConsumer = MiscUtils.GetEventConsumerComponent(Me)
        If Not IsNothing(consumer) Then
            If TypeOf consumer Is RecordControl Then
                CType(consumer, RecordControl).ModifyRedirectUrl(args)
            ElseIf TypeOf consumer Is TableControl Then
                CType(consumer, TableControl).ModifyRedirectUrl(args)
            ElseIf TypeOf consumer Is BasePage Then
                CType(consumer, BasePage).ModifyRedirectUrl(args)
            End If
        End If
        ' Reached even when no default consumer was found, so every raised event ends with the
        ' page's redirect step.
        CType(Page, BasePage).RedirectAfterEvent(args)
    End Sub

    Public Sub New()
    End Sub

    Private Sub Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Click
        ' When validation applies and failed, nothing is raised, so consumers never see an invalid
        ' submission.
        If Me.CausesValidation AndAlso Not Page.IsValid Then Exit Sub
        Dim args As New GalvaVikEventArgs(Me, CommandName, sender, e, CommandArgument, RedirectUrl, Nothing)
        ' Only a non-empty value overrides the args; Len of Nothing is 0, so an unset
        ' RedirectArgument leaves what the constructor set.
        If len(RedirectArgument)>0 Then args.RedirectArgument = RedirectArgument
        Try
            RaiseGalvaVikEvent(args)
        Catch ex As ThreadAbortException
            ' ok, let this one throgh because it's thrown by end response that happens with redirect
            ' right now the only reason why there would be an end response is a redirect
            ' This is commonly thrown at Button level, but it's inherent at page level
            CachePageViewStateBeforeRedirecting(Page)
            Throw ex
        Catch ex As Exception
            ' Any other failure is swallowed here: it is logged and turned into a JavaScript
            ' alert, so the page still renders after the click.
            RegisterButtonClickExceptionAlert(Me, Text, ex)
        End Try
    End Sub

    ''' <summary>
    ''' A failure while saving view state is only logged at Information level, so the caller can
    ''' still rethrow the pending ThreadAbortException.
    ''' </summary>
    Friend Shared Sub CachePageViewStateBeforeRedirecting(ByVal p As Page)
        Try
            BasePage.Reflection_Invoke_SavePageViewState(p)
        Catch ex As Exception
            MiscUtils.LogGalvaVikEvent(ex.ToString, EventLogEntryType.Information)
        End Try
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        ' Load follows LoadViewState in the page lifecycle, so on postback the Consumers value
        ' restored from view state is the one wired up.
        RegisterButtonEventConsumers(Me, Consumers)
    End Sub

#Region " HTML Pass-thru "
    Public ReadOnly Property HtmlAttributes() As AttributeCollectionWrapper
        Get
            If IsNothing(_HtmlAttributes) Then
                _HtmlAttributes = New AttributeCollectionWrapper(Attributes)
            End If
            Return _HtmlAttributes
        End Get
    End Property
    Private _HtmlAttributes As AttributeCollectionWrapper
#End Region

#Region " Required Roles "
    ' This will be a comma-separated list of strings
    <Bindable(True), DefaultValue(""), _
    Category("Appearance")> _
    Public Property RequiredRoles() As String
        Get
            Return _RequiredRoles
        End Get
        Set(ByVal Value As String)
            ' Empty strings are stored as Nothing, so blank and unset look the same to the role
            ' check.
            If Len(Value) < 1 Then Value = Nothing
            _RequiredRoles = Value
        End Set
    End Property

    Private _RequiredRoles As String
#End Region

#Region " Consumers "
    ''' <summary>
    ''' Each Consumers entry is lower-cased and compared with these values; any other non-empty
    ''' entry is treated as a control ID.
    ''' </summary>
    Public Const CONSUMER_PAGE As String = "page"
    Public Const CONSUMER_PARENT As String = "parent"
    Public Const CONSUMER_PARENT_RECORD As String = "parent:record"
    Public Const CONSUMER_PARENT_TABLE As String = "parent:table"

    ' This will be a comma-separated list of either of:
    '   CONSUMER_PAGE
    '   CONSUMER_PARENT
    '   CONSUMER_PARENT_RECORD
    '   CONSUMER_PARENT_TABLE
    '   ***specific id***
    <BindableAttribute(True), DefaultValueAttribute(""), CategoryAttribute("Behavior")> _
    Public Property Consumers() As String
        Get
            Return _Consumers
        End Get
        Set(ByVal Value As String)
            _Consumers = Value
        End Set
    End Property
    Private _Consumers As String
#End Region

#Region " Redirect "
    <Bindable(True), DefaultValue(""), _
    Category("Behavior")> _
    Public Property RedirectUrl() As String
        Get
            Return _RedirectUrl
        End Get
        Set(ByVal Value As String)
            _RedirectUrl = Value
        End Set
    End Property
    Private _RedirectUrl As String


    <DefaultValue(""), Bindable(True), _
    Category("Behavior")> _
    Public Property RedirectArgument() As String
        Get
            Return _RedirectArgument
        End Get
        Set(ByVal Value As String)
            _RedirectArgument = Value
        End Set
    End Property
    Private _RedirectArgument As String
#End Region

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        If Not IsNothing(Page) AndAlso TypeOf Page Is BasePage Then
            Dim utils As SystemUtils = CType(Page, BasePage).SystemUtils
            ' Returning without rendering hides the button entirely. On pages that are not
            ' BasePage the check is skipped.
            If Not utils.IsUserHasAllowedRole(RequiredRoles, utils.GetUserRole) Then
                Exit Sub
            End If
        End If
        MyBase.Render(writer)
    End Sub

    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        MyBase.LoadViewState(savedState)
        ' Read after the base restores ViewState, so the fields receive the values SaveViewState
        ' stored.
        Me._RequiredRoles = CType(ViewState("RequiredRoles"), String)
        Me._Consumers = CType(ViewState("Consumers"), String)
        Me._RedirectUrl = CType(ViewState("RedirectUrl"), String)
        Me._RedirectArgument = CType(Me.ViewState("RedirectArgument"), String)
    End Sub

    Protected Overrides Function SaveViewState() As Object
        ' Written into ViewState before the base call, so they are part of the state it returns.
        ViewState("RequiredRoles") = _Requiredroles
        ViewState("Consumers") = _Consumers
        ViewState("RedirectUrl") = _RedirectUrl
        ViewState("RedirectArgument") = _RedirectArgument
        Return MyBase.SaveViewState()
    End Function

    Friend Shared Sub RegisterButtonEventConsumers(ByVal producer As System.Web.UI.Control, ByVal consumers As String)
        ' Entries are not trimmed: "page, parent" yields "page" and " parent", and the second is
        ' looked up as a control ID. An unset list splits into one empty entry.
        Dim consumerNames() As String = Split(consumers, ",")
        For Each consumer As String In consumerNames
            Dim consumerNameL As String = StringUtils.InvariantLCase(consumer)
            Dim consumerControl As IEventConsumer = Nothing
            Select Case consumerNameL
                Case CONSUMER_PAGE
                    ' The page must implement IEventConsumer, or this cast throws.
                    consumerControl = CType(producer.Page, IEventConsumer)
                Case CONSUMER_PARENT
                    consumerControl = MiscUtils.GetEventConsumerComponent(producer)
                Case CONSUMER_PARENT_RECORD
                    consumerControl = MiscUtils.GetRecordComponent(producer, True)
                Case CONSUMER_PARENT_TABLE
                    consumerControl = MiscUtils.GetTableComponent(producer, True)
                Case Else
                    ' Skips empty entries, such as those from doubled commas or an unset list.
                    If Not IsNothing(consumer) AndAlso consumer.Length > 0 Then
                        ' Find by ID
                        consumerControl = MiscUtils.GetEventConsumerComponent(producer, consumer)
                    End If
            End Select
            If Not IsNothing(consumerControl) Then
                ' AddHandler runs once per matching entry, so listing "page" twice makes the page
                ' receive each event twice. The producer must implement IEventProducer.
                AddHandler CType(producer, GalvaVik.Base.IEventProducer).GalvaVikEvent, AddressOf consumerControl.OnGalvaVikEvent
            End If
        Next
    End Sub


    Friend Shared Sub RegisterButtonClickExceptionAlert(ByVal c As Control, ByVal buttonDescription As String, ByVal e As Exception)
        Dim message As String
        ' A message ending in "." is shown as is. Anything else shows the message alone; the full text is only logged.
        If Len(e.Message) > 0 AndAlso e.Message.EndsWith(".") Then
            message = e.Message
        Else
            message = e.Message
        End If

        ' Placeholders: {0} is a line break, {1} the executing page path, {2} the full request
        ' URL, {3} the exception text with stack trace, and {4} the control's UniqueID.
        Dim logMessage As String = _
            String.Format("Unhandled exception caused by a button click.{0}" & _
                          "Button.UniqueID: {4}.{0}" & _
                          "Page: {1}.{0}" & _
                          "URL: {2}.{0}" & _
                          "Details:{0}" & _
                          "{3}", vbCrLf, c.Page.Request.CurrentExecutionFilePath, c.page.Request.Url, e.ToString, c.UniqueID)

        Utils.MiscUtils.LogGalvaVikEvent(logMessage, EventLogEntryType.Warning)
        ' A button with no text is named by its ID instead, so the alert still identifies it.
        If len(buttonDescription)<1 Then buttonDescription = c.ID
        ' The script key is UniqueID plus a fixed suffix, so alerts from different buttons get
        ' different keys.
        Utils.MiscUtils.RegisterJScriptAlert(c, c.UniqueID + "ButtonClickErrorAlert", String.Format("The '{1}' button caused an error:{0}{2}", vbCrLf, buttonDescription, message))
    End Sub

End Class
End Namespace
