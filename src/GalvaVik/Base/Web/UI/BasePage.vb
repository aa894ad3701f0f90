' Serves as a common ASP.NET page base that wraps each request in a transaction, runs cancelable
' load and save pipelines, reacts to framework events (update, reset, log out), and rewrites and
' performs redirects. Page_Init_InitSystem creates the SystemUtils instance, logs the request into
' a per-session navigation history and starts the transaction. Render ends the transaction, and
' Unload ends it again in case Render did not run. Calling DataBind on the page runs LoadData
' through OnDataBinding. SaveData walks the control tree calling IDataUpdater implementations and
' then commits. View state is also cached in the application Cache under the session ID and the
' URL without "rpv", so a later GET carrying rpv=y or rpv=p is treated as a postback that reuses
' that cached state.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports GalvaVik.Base.Utils
Imports GalvaVik.Base.Configuration
Imports GalvaVik.Base.Web.UI.WebControls

Imports System.IO
Imports System.ComponentModel


Namespace GalvaVik.Base.Web.UI
''' <summary>
''' Page base class whose members share two pieces of state: the SystemUtils instance created during
''' Init, which the transaction, access and redirect methods rely on, and the IsSessionValid flag,
''' which LogOut clears so the cache-keyed features stop working for the rest of the request.
''' </summary>
Public Class BasePage

	Inherits System.Web.UI.Page

	Implements GalvaVik.Base.Web.UI.IDataUpdater
    Implements GalvaVik.Base.Web.UI.IEventConsumer, IRecordComponentContainer, IPostBackRedirectEventProducer
    Implements ILoadsData, ISavesData, IDataBoundComponent

    Public Event SavedData(ByVal source As Object, ByVal e As System.EventArgs) Implements ISavesData.SavedData

    ''' <summary>
    ''' Handlers receive the URL by reference, so any of them can replace the redirect target seen
    ''' by later handlers and by the raiser.
    ''' </summary>
    Public Event GalvaVikPostBackRedirectEvent(ByVal source As BasePage, ByRef url As String) Implements IPostBackRedirectEventProducer.GalvaVikPostBackRedirectEvent
    ''' <summary>
    ''' Cancelable; a handler setting Cancel skips OnSaveData and the SavedData event.
    ''' </summary>
    Public Event SavingData(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements ISavesData.SavingData
    ''' <summary>
    ''' Handlers receive the flag by reference; setting it to True tells the raiser to cancel the
    ''' redirect.
    ''' </summary>
    Public Event GalvaVikPrePostBackRedirectEvent(ByVal source As BasePage, ByRef bCancelRedirect As Boolean) Implements IPostBackRedirectEventProducer.GalvaVikPrePostBackRedirectEvent

    ''' <summary>
    ''' Cancelable; a handler setting Cancel skips OnLoadData and the LoadedData event.
    ''' </summary>
    Public Event LoadingData(ByVal source As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements ILoadsData.LoadingData
    Public Event LoadedData(ByVal source As Object, ByVal e As System.EventArgs) Implements ILoadsData.LoadedData

    ''' <summary>
    ''' Any exception from a handler is treated as a cancellation: the flag is set, the error is
    ''' logged and the exception is rethrown to the caller.
    ''' </summary>
    Private Sub RaiseGalvaVikPrePostBackRedirectEvent(ByVal source As BasePage, _
                ByRef bCancelRedirect As Boolean)
        Try
            RaiseEvent GalvaVikPrePostBackRedirectEvent(source, bCancelRedirect)
        Catch ex As Exception
            ' Set before rethrowing, so a caller inspecting the ByRef variable sees the redirect
            ' as cancelled.
            bCancelRedirect = True
            Dim s As String = String.Format( _
                "Error in BasePage.RaiseGalvaVikPrePostBackRedirectEvent(). Exception details: {0}{1}.", _
                vbCrLf, ex.ToString())
            MiscUtils.LogGalvaVikEvent(s, EventLogEntryType.Error)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Logs the URL as it stood when the failing handler ran, then rethrows so the caller still
    ''' sees the failure.
    ''' </summary>
    Private Sub RaiseGalvaVikPostBackRedirectEvent(ByVal source As BasePage, _
                                                    ByRef url As String)
        Try
            RaiseEvent GalvaVikPostBackRedirectEvent(source, url)
        Catch ex As Exception
            Dim s As String = String.Format( _
                "Error in BasePage.GalvaVikPostBackRedirectEvent({0}). Exception details: {1}{2}.", _
                url, vbCrLf, ex.ToString())
            MiscUtils.LogGalvaVikEvent(s, EventLogEntryType.Error)
            Throw ex
        End Try
    End Sub

    ' Query string parameters handling reuse of ViewState
	Private Const REUSE_VIEWSTATE_URL_PARAM As String = "rpv"
	''' <summary>
	''' "y" restores the cached view state unchanged; "p" (partial) also resets every table
	''' control's filters and re-binds the rebindable controls in Page_Load_DataBindReRequest.
	''' RedirectBack picks "p" when asked to update data.
	''' </summary>
	Private Const REUSE_VIEWSTATE_YES As String = "y"
	Private Const REUSE_VIEWSTATE_PARTIAL As String = "p"

    ' Query string parameters handling prevention of SessionNavigationHistory updates 
    Private Const UPDATE_SESSION_NAV_HISTORY_URL_PARAM As String = "usnh"
    ''' <summary>
    ''' A request carrying usnh=n is not logged into the navigation history; RedirectToLoginPage
    ''' adds it to the sign-in URL.
    ''' </summary>
    Private Const UPDATE_SESSION_NAV_HISTORY_NO As String = "n"

    ''' <summary>
    ''' Round-trips through view state via SaveViewState and LoadViewState, so a value set on one
    ''' request still holds on postbacks.
    ''' </summary>
    <Bindable(True), _
     Category("Behavior"), _
      DefaultValue("True")> _
    Property EnableLoadData() As Boolean
        Get
            Return _EnableLoadData
        End Get
        Set(ByVal Value As Boolean)
            _EnableLoadData = Value
        End Set
    End Property
    Private _EnableLoadData As Boolean = True

    ''' <summary>
    ''' Entry point used by OnDataBinding, so each page DataBind runs this pipeline.
    ''' </summary>
    Public Overridable Sub LoadData()
        LoadData(System.EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Order is LoadingData (cancelable), then OnLoadData with the caller's args, then LoadedData
    ''' with empty args. With EnableLoadData off, no event is raised at all.
    ''' </summary>
    Public Overridable Sub LoadData(ByVal e As System.EventArgs)

        If EnableLoadData Then

            ' Raise a cancelable "loading data" event
            Dim eInner As New CancelEventArgs()
            OnLoadingData(eInner)

            ' Only load data if the event was not canceled
            If Not eInner.Cancel Then
                ' Call the main LoadData method
                OnLoadData(e)

                ' Raise a "loaded data" event
                OnLoadedData(System.EventArgs.Empty)
            End If

        End If

    End Sub

    Protected Overridable Sub OnLoadingData(ByVal e As CancelEventArgs)
        RaiseEvent LoadingData(Me, e)
    End Sub

    ''' <summary>
    ''' Empty hook in this class; derived pages put their actual loading code here.
    ''' </summary>
    Protected Overridable Sub OnLoadData(ByVal e As System.EventArgs)
    End Sub

    Protected Overridable Sub OnLoadedData(ByVal e As System.EventArgs)
        RaiseEvent LoadedData(Me, e)
    End Sub

    ''' <summary>
    ''' Persisted in view state like EnableLoadData.
    ''' </summary>
    <Bindable(True), _
     Category("Behavior"), _
      DefaultValue("True")> _
    Property EnableSaveData() As Boolean
        Get
            Return _EnableSaveData
        End Get
        Set(ByVal Value As Boolean)
            _EnableSaveData = Value
        End Set
    End Property
    Private _EnableSaveData As Boolean = True

    Public Overloads Sub SaveData()
        SaveData(System.EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The IDataUpdater entry point maps onto SaveData, so the obsolete UpdateData and any
    ''' container calling this interface go through the same cancelable save pipeline.
    ''' </summary>
    Private Sub IDataUpdater_UpdateData() Implements IDataUpdater.UpdateData
        SaveData()
    End Sub

    ''' <summary>
    ''' Same three-step pattern as LoadData: SavingData (cancelable), then OnSaveData, then
    ''' SavedData. The default OnSaveData pushes every IDataUpdater in the control tree and commits
    ''' the transaction.
    ''' </summary>
    Public Overloads Sub SaveData(ByVal e As System.EventArgs)

        If EnableSaveData Then

            ' Raise a cancelable "saving data" event
            Dim eInner As New CancelEventArgs()
            OnSavingData(eInner)

            ' Only save data if the event was not canceled
            If Not eInner.Cancel Then
                ' Call the main SaveData method
                OnSaveData(e)

                ' Raise a "saved data" event
                OnSavedData(System.EventArgs.Empty)
            End If

        End If

    End Sub

    Protected Overridable Sub OnSavingData(ByVal e As CancelEventArgs)
        RaiseEvent SavingData(Me, e)
    End Sub

    Protected Overridable Sub OnSaveData(ByVal e As System.EventArgs)
        OnSaveDataHelper()
    End Sub

    Protected Overridable Sub OnSavedData(ByVal e As System.EventArgs)
        RaiseEvent SavedData(Me, e)
    End Sub

    ''' <summary>
    ''' For UpdateData, a save failure clears RedirectUrl so no redirect follows, shows an alert and
    ''' returns without re-binding. ResetData re-binds the page, which reruns LoadData. LogOut ends
    ''' the session. Other event types are ignored.
    ''' </summary>
    Public Overridable Sub OnGalvaVikEvent(ByVal args As GalvaVikEventArgs) Implements IEventConsumer.OnGalvaVikEvent

        Select Case args.EventType

            Case GalvaVikEventArgs.EventTypes.UpdateData
                Try
                    SaveData(args)
                    SystemUtils.CommitTransaction(True)
                Catch ex As Exception
                    args.RedirectUrl = Nothing
                    GalvaVik.Base.Web.UI.WebControls.RecordControl.RegisterUpdateDataExceptionAlert(Me, ex)
                    Exit Sub
                End Try

                ' Len of Nothing is 0, so both a missing and an empty redirect URL lead to a full
                ' re-bind after the commit.
                If Len(args.RedirectUrl) < 1 Then
                    ' After commit; need to refresh entire page.
                    ' Don't do this if there is a redirect that will cause a refresh of dependent data
                    DataBind()
                End If

            Case GalvaVikEventArgs.EventTypes.ResetData
                DataBind()

            Case GalvaVikEventArgs.EventTypes.LogOut
                LogOut()

            Case Else
                ' Nothing else for now.

        End Select

    End Sub

    ''' <summary>
    ''' Re-entrancy guard: while a rewrite is running, any nested call to ModifyRedirectUrl returns
    ''' at once.
    ''' </summary>
    Private _modifyRedirectUrlInProgress As Boolean = False
    ''' <summary>
    ''' Rewrites placeholders in args.RedirectUrl. First, positional {0}, {1}… become the
    ''' comma-separated RedirectArgument values in braces: "Edit.aspx?id={0}&amp;n={1}" with
    ''' argument "Id,Name" becomes "Edit.aspx?id={Id}&amp;n={Name}", and the argument is cleared.
    ''' Then record and table controls named by a "Control:..." placeholder rewrite the URL first,
    ''' in order of first mention. After that, every other record or table naming container rewrites
    ''' it.
    ''' </summary>
    Public Overridable Sub ModifyRedirectUrl(ByVal args As GalvaVikEventArgs)
        If _modifyRedirectUrlInProgress = True Then Exit Sub

        _modifyRedirectUrlInProgress = True

        ' If the RedirectArgument passed in has comma-separated values, make URL ref to {0}, {1} etc.
        ' into {RedirectArgument.1}, {RedirectArgument.2} etc.
        If Not IsNothing(args) AndAlso Not IsNothing(args.RedirectUrl) Then
            ' URLs with no "{" are left untouched and no control is consulted.
            If args.RedirectUrl.IndexOf("{"c) >= 0 Then

                If Len(args.RedirectArgument) > 0 Then
                    Dim ParameterNumber As Integer
                    ' Split does not trim, so "Id, Name" yields " Name" with its leading space
                    ' inside the braces.
                    Dim paramValues() As String = Split(args.RedirectArgument, ",")
                    For ParameterNumber = 0 To paramValues.Length - 1
                        args.RedirectUrl = args.RedirectUrl.Replace( _
                                           "{" & ParameterNumber.ToString & "}", "{" & paramValues(ParameterNumber) & "}")
                    Next
                    args.RedirectArgument = ""
                End If


                ' Hashtable of all named naming containers in the page
                Dim namingContainerControls As New ArrayList
                ' Keyed by UniqueID, the same string that a placeholder prefix must equal.
                ' Hashtable lookups are case-sensitive, so the prefix must match the ID's case
                ' exactly.
                Dim namedRecordControls As New Hashtable
                MiscUtils.FindContainedNamingContainers(Me, True, namingContainerControls)
                Dim item As Control
                For Each item In namingContainerControls
                    If GetType(RecordControl).IsInstanceOfType(item) _
                    Or GetType(TableControl).IsInstanceOfType(item) Then
                        namedRecordControls.Add(item.UniqueID, item)
                    End If
                Next
                Dim named As New ArrayList
                Dim s As String = args.RedirectUrl
                ' Each pass takes the first "{...}" pair and drops the text through its "}". For
                ' "a{Rec1:Id}b{Name}" the values are "Rec1:Id" and then "Name". The loop stops
                ' once no "{" precedes the first "}".
                While (s.IndexOf("{"c) >= 0) And (s.IndexOf("}"c) > 0) And (s.IndexOf("{"c) < s.IndexOf("}"c))

                    Dim nStart As Integer = s.IndexOf("{"c)
                    Dim nEnd As Integer = s.IndexOf("}"c)
                    Dim GotValue As String = s.Substring(nStart + 1, nEnd - nStart - 1)
                    s = s.Substring(nEnd + 1)

                    Dim sRecCntlName As String = Nothing
                    ' Only text before the first colon, at index 1 or later, counts as a control
                    ' name; "{Name}" and "{:x}" yield none.
                    If GotValue.IndexOf(":") > 0 Then
                        sRecCntlName = GotValue.Substring(0, GotValue.IndexOf(":"))
                    End If

                    ' "NoUrlEncode" (any case) and known expression prefixes are skipped because
                    ' they are not control references.
                    If Not IsNothing(sRecCntlName) _
                    AndAlso sRecCntlName.Length > 0 _
                    AndAlso StringUtils.InvariantLCase(sRecCntlName) <> StringUtils.InvariantLCase("NoUrlEncode") _
                    AndAlso Not GalvaVik.Base.Data.BaseRecord.IsKnownExpressionPrefix(sRecCntlName) Then


                        ' Keeps only names of existing record or table controls, once each, in
                        ' order of first appearance.
                        If namedRecordControls.Contains(sRecCntlName) And Not named.Contains(sRecCntlName) Then
                            named.Add(sRecCntlName)
                        End If
                    End If

                End While

                For Each key As String In named
                    item = CType(namedRecordControls(key), Control)
                    If Not IsNothing(item) Then

                        If GetType(RecordControl).IsInstanceOfType(item) Then
                            CType(item, RecordControl).ModifyRedirectUrl(args)
                        ElseIf GetType(TableControl).IsInstanceOfType(item) Then
                            CType(item, TableControl).ModifyRedirectUrl(args)

                        End If

                    End If
                Next

                ' In the end, process all container record/table controls that were not explicitly referred in the redirect URL
                For Each item In namingContainerControls
                    ' Controls already handled above are skipped, so each record or table control
                    ' rewrites the URL at most once per call.
                    If Not named.Contains(item.UniqueID) Then
                        If GetType(RecordControl).IsInstanceOfType(item) Then
                            CType(item, RecordControl).ModifyRedirectUrl(args)
                        ElseIf GetType(TableControl).IsInstanceOfType(item) Then
                            CType(item, TableControl).ModifyRedirectUrl(args)
                        End If
                    End If
                Next
            End If
        End If

        ' Cleared only on normal completion; the guard is not reset inside a Finally block.
        _modifyRedirectUrlInProgress = False
    End Sub

	''' <summary>
	''' Assigned in Page_Init_InitSystem; it stays Nothing in design mode because that handler
	''' returns early.
	''' </summary>
	Public Property SystemUtils() As GalvaVik.Base.Utils.SystemUtils
        Get
            Return _SystemUtils
        End Get
        Set(ByVal Value As GalvaVik.Base.Utils.SystemUtils)
            _SystemUtils = Value
        End Set
    End Property
	Private _SystemUtils As GalvaVik.Base.Utils.SystemUtils

	''' <summary>
	''' Reports whether Validate has been called, not whether validation passed.
	''' </summary>
	Public ReadOnly Property IsValidated() As Boolean
		Get
			Return _IsValidated
		End Get
	End Property
	Private _IsValidated As Boolean = False

	Public Overrides Sub Validate()
		' Set before base validation runs, so it is True even if validation throws.
		_IsValidated = True
		MyBase.Validate()
	End Sub

    Public Property IsSessionValid() As Boolean
        Get
            Return _IsSessionValid
        End Get
        Set(ByVal Value As Boolean)
            _IsSessionValid = Value
        End Set
    End Property
    ''' <summary>
    ''' Starts True; LogOut sets it False after abandoning the session, after which both cache-key
    ''' builders return Nothing and history or view-state caching is skipped.
    ''' </summary>
    Private _IsSessionValid As Boolean = True

	'NOTE: The following procedure is required by the Web Form Designer
	'DO NOT MODIFY it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()


	End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        ' CODEGEN: This method call is required by the Web Form Designer
        ' Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Order matters here: SystemUtils must exist before the transaction starts and before
    ''' query-string parameters are applied. The error page URL is assigned only when the request is
    ''' not for the error page itself. The comparison uses RawUrl, so the same page with a different
    ''' query string still gets ErrorPage set.
    ''' </summary>
    Protected Overridable Sub Page_Init_InitSystem(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        If ((Not IsNothing(Me.Site)) AndAlso (Me.Site.DesignMode = True)) Then
            Return
        End If
        '
        ' Update the current SessionNavigationHistory with this request.
        '
        If IsUpdatesSessionNavigationHistory() Then
            UpdateSessionNavigationHistory()
        End If

        SystemUtils = New GalvaVik.Base.Utils.SystemUtils(Me)

        ' In case of database failures, it is critical to redirect users away from requesting
        ' the ErrorPage, otherwise there could be deadlock.
        Dim errorPageUrl As String = ApplicationSettings.Current.ErrorPageUrl
        If Request.RawUrl <> errorPageUrl Then
            ErrorPage = errorPageUrl
        End If

        ' start the page transaction
        SystemUtils.StartTransaction()

        ' set data access settings
        SystemUtils.SetDataAccessSettings()

        ' set page parameters from query string
        LoadDataAccessSettings()

    End Sub

    ''' <summary>
    ''' Looks only among controls in the page's own naming scope for the ID "PageSettings". A
    ''' control with that ID of another type makes the CType throw.
    ''' </summary>
    Protected Overridable Sub Page_Load_InitPageSettings(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim pageSettings As GalvaVik.Base.Web.UI.WebControls.BasePageSettings = CType(Me.FindControl("PageSettings"), GalvaVik.Base.Web.UI.WebControls.BasePageSettings)
        If Not IsNothing(pageSettings) Then
            pageSettings.InitPageSettings()
        End If
    End Sub

    ''' <summary>
    ''' Key form "SessionNavigationHistory:&lt;SessionID&gt;"; Nothing once the session is marked
    ''' invalid.
    ''' </summary>
    Private Function GetSessionNavigationHistoryCacheKey() As String
        If Not IsSessionValid Then Return Nothing
        Return "SessionNavigationHistory:" & Session.SessionID
    End Function

    ''' <summary>
    ''' The history lives in the application Cache, not in Session. It is created lazily with no
    ''' absolute expiry and a sliding expiry of Session.Timeout + 1 minutes. For example, a
    ''' 20-minute timeout gives 21 idle minutes. A timeout of 0 or less gives one day. The item has
    ''' High cache priority.
    ''' </summary>
    Public Overridable Function GetSessionNavigationHistory() As SessionNavigationHistory
        If Not IsSessionValid Then Return Nothing
        Dim navHist As SessionNavigationHistory = CType(Cache.Get(GetSessionNavigationHistoryCacheKey()), SessionNavigationHistory)
        If IsNothing(navHist) Then
            navHist = New SessionNavigationHistory
            If Session.Timeout > 0 Then
                Dim cacheExpiration As TimeSpan = New TimeSpan(0, Session.Timeout + 1, 0)
                Cache.Insert(GetSessionNavigationHistoryCacheKey(), navHist, Nothing, DateTime.MaxValue, cacheExpiration, System.Web.Caching.CacheItemPriority.High, Nothing)
            Else
                Dim cacheExpiration As TimeSpan = New TimeSpan(1, 0, 0, 0)
                Cache.Insert(GetSessionNavigationHistoryCacheKey(), navHist, Nothing, DateTime.MaxValue, cacheExpiration, System.Web.Caching.CacheItemPriority.High, Nothing)
            End If
        End If
        Return navHist
    End Function

    ''' <summary>
    ''' Only the exact value "n" disables logging; a missing parameter compares as an empty string
    ''' and returns True.
    ''' </summary>
    Protected Overridable Function IsUpdatesSessionNavigationHistory() As Boolean
        Dim usnh As String = Request.QueryString(UPDATE_SESSION_NAV_HISTORY_URL_PARAM)
        If (usnh = UPDATE_SESSION_NAV_HISTORY_NO) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Any exception is logged and swallowed, so history problems never stop the page.
    ''' </summary>
    Protected Overridable Sub UpdateSessionNavigationHistory()
        ' Wrap entire function in an error handler so that this feature won't break in case
        ' some future/account-specific piece of code out there will have trouble with it.
        Try
            ' Log the request
            Dim navHist As SessionNavigationHistory = GetSessionNavigationHistory()
            If Not IsNothing(navHist) Then
                navHist.LogRequest(Me, Nothing)
            End If
        Catch ex As Exception
            MiscUtils.LogGalvaVikEvent(String.Format("Can't update SessionNavigationHistory.{0}{1}", vbCrLf, ex.ToString()), EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the last history entry only when its URL equals the current request URL, so a
    ''' repeated call or a different last entry leaves the history unchanged. Errors are logged, not
    ''' thrown.
    ''' </summary>
    Public Overridable Sub RemoveCurrentRequestFromSessionNavigationHistory()
        Try
            Dim navHist As SessionNavigationHistory = GetSessionNavigationHistory()
            If Not IsNothing(navHist) AndAlso Request.Url.Equals(navHist.GetCurrentRequest()._Url) Then
                navHist.RemoveRequests(1)
            End If
        Catch ex As Exception
            MiscUtils.LogGalvaVikEvent(String.Format("Can't remove current request from SessionNavigationHistory.{0}{1}", vbCrLf, ex.ToString()), EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' With view state disabled, controls keep no data across a postback, so the page re-binds
    ''' before rendering; this also reruns LoadData.
    ''' </summary>
    Protected Overridable Sub Page_PreRender_DataBindOnPostBack(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.PreRender
        If IsPostBack AndAlso Not EnableViewState Then
            DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Empty hook called from Render on postbacks, after the page output has been written.
    ''' </summary>
    Protected Overridable Sub AutoRedirectPostBack()
    End Sub

    ''' <summary>
    ''' Keywords are matched trimmed and case-insensitive. "back" goes back with partial view-state
    ''' reuse when RedirectArgument is "updatedata", and with full reuse otherwise. "backwithupdate"
    ''' always uses partial reuse. "close" or "closewindow" closes the window, deferring the close
    ''' to page load when the argument is "afterload". Any other value is passed untrimmed to
    ''' Response.Redirect.
    ''' </summary>
    Protected Friend Overridable Sub RedirectAfterEvent(ByVal args As GalvaVikEventArgs)

        Dim redirectUrl As String = args.RedirectUrl
        If IsNothing(redirectUrl) Then Return
        ' URLs longer than 1800 characters are dropped silently and no redirect happens.
        If redirectUrl.Length > 1800 Then Exit Sub
        Dim lowercaseTrimmedUrl As String = StringUtils.InvariantLCase(Trim(redirectUrl))

        If lowercaseTrimmedUrl = "back" Then
            Dim bUpdateData As Boolean = StringUtils.InvariantLCase(args.RedirectArgument) = "updatedata"
            RedirectBack(bUpdateData)
        ElseIf lowercaseTrimmedUrl = "backwithupdate" Then
            RedirectBack(True)

        ElseIf lowercaseTrimmedUrl = "close" OrElse lowercaseTrimmedUrl = "closewindow" Then
            Dim bCloseAfterPageLoads As Boolean = StringUtils.InvariantLCase(args.RedirectArgument) = "afterload"
            CloseWindow(bCloseAfterPageLoads)

        Else
            Response.Redirect(redirectUrl)

        End If

    End Sub

	''' <summary>
	''' The transaction stays open through rendering, so data read while rendering is still inside
	''' it; it ends only after the output and the postback hook have run.
	''' </summary>
	Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
		MyBase.Render(writer)

        If IsPostBack Then
            AutoRedirectPostBack()
        End If

		SystemUtils.EndTransaction()
	End Sub

    ''' <summary>
    ''' SystemUtils is Nothing in design mode, hence the check.
    ''' </summary>
    Protected Overridable Sub Page_Unload_EndTransaction(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        ' force an end to the page transaction if it has not yet been concluded
        ' (normally takes place during the Render method).
        If Not IsNothing(SystemUtils) Then
            SystemUtils.EndTransaction()
        End If
    End Sub

    Public Overridable Sub SetResponseUncacheable()
      Base.Utils.NetUtils.SetResponseUncacheable(Response)
    End Sub

    ''' <summary>
    ''' A user without an allowed role is sent to the sign-in page if not logged in, or to the
    ''' forbidden page if logged in.
    ''' </summary>
    Protected Friend Overridable Sub EnforceAccessRequirements(ByVal loginRequired As String)
        If Not SystemUtils.IsUserHasAllowedRole(loginRequired, SystemUtils.GetUserRole()) Then
            If Not SystemUtils.IsLoggedIn Then
                RedirectToLoginPage()
            Else
                RedirectToForbiddenPage()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Redirects to HTTPS only when all three hold: loginRequired is non-empty, the request arrived
    ''' on port 80, and the configured WebServer URL starts with "https:" (any case). A request on
    ''' port 8080 or 443 is never redirected.
    ''' </summary>
    Protected Friend Overridable Sub EnforceAccessProtocol(ByVal loginRequired As String)
        Dim sServerURL As String = ApplicationSettings.Current.GetAppSetting(ApplicationSettings.ConfigurationKey.WebServer.ToString)
        Dim SSLRequired As String = loginRequired

        If SSLRequired <> "" AndAlso Request.ServerVariables("SERVER_PORT") = "80" AndAlso StringUtils.InvariantLCase(sServerURL).StartsWith("https:") Then
            RedirectToSSLPage()
        End If

    End Sub


    ''' <summary>
    ''' Drops the current request from the history first, so the chosen target cannot be this same
    ''' page. The referrer is preferred when it differs from the current path and query. Otherwise
    ''' the history's latest entry, or that entry's referrer, is used if it differs.
    ''' Response.Redirect with one argument ends the response, so RedirectToDefaultPage is reached
    ''' only when no target was found.
    ''' </summary>
    Public Overridable Sub RedirectBack(ByVal bUpdateData As Boolean)

        ' ok, IMO we should remove the current request from the SessionNavigationHistory,
        ' as otherwise some pages may redirect back to themselves (e.g. non-robust apps or 2-step apps)
        RemoveCurrentRequestFromSessionNavigationHistory()

        ' locate the desired URL 
        Dim navHist As SessionNavigationHistory = GetSessionNavigationHistory()
        Dim targetUrl As String = Nothing
        ' Only AbsolutePath and Query are kept, so the target is a path on the current host, not
        ' the referrer's full URL.
        If Not IsNothing(Request.UrlReferrer) AndAlso Request.Url.PathAndQuery <> Request.UrlReferrer.PathAndQuery Then
            ' primary source: UrlReferrer, if requesting a different URL
            targetUrl = Request.UrlReferrer.AbsolutePath
            If Len(Request.UrlReferrer.Query) > 0 Then
                targetUrl &= Request.UrlReferrer.Query
            End If
        ElseIf Not IsNothing(navHist) Then
            ' secondary source: second from last request in SessionNavigationHistory
            Dim previousRequest As SessionNavigationHistory.RequestInfo = navHist.GetCurrentRequest()
            If Not IsNothing(previousRequest) Then
                If Request.Url.PathAndQuery <> previousRequest._Url.PathAndQuery Then
                    ' The entry being returned to is popped, so a second RedirectBack from the
                    ' target goes one step further back.
                    navHist.RemoveRequests(1)
                    targetUrl = previousRequest._Url.PathAndQuery
                ElseIf Not IsNothing(previousRequest._UrlReferrer) AndAlso Request.Url.PathAndQuery <> previousRequest._UrlReferrer.PathAndQuery Then
                    navHist.RemoveRequests(1)
                    targetUrl = previousRequest._UrlReferrer.PathAndQuery
                End If
            End If
        End If

        ' "jump back" to the target URL
        If Not IsNothing(targetUrl) Then
            ' make sure that the query string is fine
            targetUrl = Base.Utils.NetUtils.RemoveUrlParam(targetUrl, REUSE_VIEWSTATE_URL_PARAM, 1, True, False, False)
            ' The target carries rpv=p when data was updated and rpv=y otherwise, which makes
            ' IsReRequest on the target treat the GET as a postback using cached view state.
            Dim reUse As String = MiscUtils.IIff(bUpdateData, REUSE_VIEWSTATE_PARTIAL, REUSE_VIEWSTATE_YES)
            targetUrl = Base.Utils.NetUtils.AddUrlParam(targetUrl, REUSE_VIEWSTATE_URL_PARAM, reUse, False, False)

            ' go for it
            Response.Redirect(targetUrl)
        End If

        ' Fallback when neither the referrer nor the history offers a different URL.
        RedirectToDefaultPage()

    End Sub

    Public Sub RedirectBack()
        RedirectBack(False)
    End Sub

    ''' <summary>
    ''' The sign-in URL gets usnh=n so the sign-in page is not logged into the history. The method
    ''' returns if the sign-in page is already being requested, to avoid a redirect loop. Otherwise
    ''' the transaction is rolled back silently before the client is sent there.
    ''' </summary>
    Public Overridable Sub RedirectToLoginPage()
        Dim loginUrl As String = ApplicationSettings.Current.SignInPageUrl
        loginUrl = NetUtils.RemoveUrlParam(loginUrl, UPDATE_SESSION_NAV_HISTORY_URL_PARAM, -1, False, False, False)
        loginUrl = NetUtils.AddUrlParam(loginUrl, UPDATE_SESSION_NAV_HISTORY_URL_PARAM, UPDATE_SESSION_NAV_HISTORY_NO)
        If NetUtils.IsEqual(Request, loginUrl) Then Return
        SystemUtils.shouldRollBackTransaction = True
        SystemUtils.shouldDisplayTransactionError = False
        SystemUtils.EndTransaction()
        NetUtils.RedirectClientLocation(loginUrl, Response, True)
    End Sub

    ''' <summary>
    ''' Returns when already on the default page. Otherwise the buffered output is discarded before
    ''' redirecting, and the response ends.
    ''' </summary>
    Public Overridable Sub RedirectToDefaultPage()
        Dim defaultPage As String = ApplicationSettings.Current.DefaultPageUrl
        If NetUtils.IsEqual(Request, defaultPage) Then Return
        Response.ClearContent()
        Response.Redirect(defaultPage)
        Response.End()
    End Sub

    ''' <summary>
    ''' Returns when already on the error page, avoiding a redirect loop; otherwise it clears the
    ''' output and redirects.
    ''' </summary>
    Public Overridable Sub RedirectToErrorPage(ByVal errorDescription As String, ByVal e As Exception)
        Dim errorPageUrl As String = ApplicationSettings.Current.ErrorPageUrl
        If NetUtils.IsEqual(Request, errorPageUrl) Then Return
        Response.ClearContent()
        Response.Redirect(errorPageUrl)
        Response.End()
    End Sub

    ''' <summary>
    ''' The next-page value is the raw path without its query, URL-encoded. "/app/Orders.aspx?id=5"
    ''' becomes "nextPage=%2fapp%2fOrders.aspx" on the configured forbidden page. The transaction is
    ''' rolled back without showing an error.
    ''' </summary>
    Public Overridable Sub RedirectToForbiddenPage()
        Dim nextPage As String = Request.RawUrl
        If nextPage.IndexOf("?") >= 0 Then
            nextPage = nextPage.Substring(0, nextPage.IndexOf("?"))
        End If
        nextPage = Server.UrlEncode(nextPage)
        Dim nextPageUrlParam As String = IIf(nextPage = "", "", "nextPage=" & nextPage)
        Dim forbiddenPage As String = ApplicationSettings.Current.ForbiddenPageUrl & "?" & nextPageUrlParam
        If NetUtils.IsEqual(Request, forbiddenPage) Then Return

        RemoveCurrentRequestFromSessionNavigationHistory()

        SystemUtils.shouldRollBackTransaction = True
        SystemUtils.shouldDisplayTransactionError = False
        SystemUtils.EndTransaction()

        Response.ClearContent()
        Response.Redirect(forbiddenPage)
        Response.End()
    End Sub

    Public Overridable Sub RedirectToSSLPage()
    	' The secure URL is built from the server name, path and query string. Any port is not
    	' carried over.
    	Dim secureUrl As String = "https://" & Request.ServerVariables("SERVER_NAME") & Request.ServerVariables("URL") & Request.Url.Query
    	' Returns when the secure URL is already the current one, so the check cannot redirect in
    	' a loop.
    	If NetUtils.IsEqual(Request, secureUrl) Then Return

        RemoveCurrentRequestFromSessionNavigationHistory()

        Response.Redirect(secureUrl)
        Response.End()
    End Sub
    ''' <summary>
    ''' A startup script runs after the form's contents have rendered in the browser; a client
    ''' script block runs near the start of the form, closing the window before the rest loads.
    ''' </summary>
    Public Overridable Sub CloseWindow(ByVal bCloseAfterPageLoads As Boolean)

        ' IMO this should be made a little more graceful in the future
        '     (or full browser ingratiation support would require more code)
        Dim sScript As String = Base.Web.UI.AspxTextWriter.CreateJScriptWindowCloseScript()

        If bCloseAfterPageLoads Then
            Page.RegisterStartupScript("CloseWindowScript", sScript)
        Else
            Page.RegisterClientScriptBlock("CloseWindowScript", sScript)
        End If

    End Sub

    ''' <summary>
    ''' Routed through IDataUpdater, so it runs the same SaveData pipeline.
    ''' </summary>
    <Obsolete("This member will be removed from future versions. Use/override the SaveData/OnSaveData methods instead.", False)> _
    Public Sub UpdateData()
        CType(Me, IDataUpdater).UpdateData()
    End Sub

    ''' <summary>
    ''' Default save: pushes data from the control tree, then commits the page transaction.
    ''' </summary>
    Private Sub OnSaveDataHelper()
        UpdateDataHelper(Me.Controls)
        SystemUtils.CommitTransaction(True)
    End Sub

    ''' <summary>
    ''' Recursion stops at the first IDataUpdater on each branch; that control is handed the whole
    ''' subtree below it.
    ''' </summary>
    Private Sub UpdateDataHelper(ByVal c As Control)
        If TypeOf c Is IDataUpdater Then
            CType(c, IDataUpdater).UpdateData()
        Else
            UpdateDataHelper(c.Controls)
        End If
    End Sub

    Private Sub UpdateDataHelper(ByVal cc As ControlCollection)
        Dim c As Control
        For Each c In cc
            UpdateDataHelper(c)
        Next
    End Sub

	''' <summary>
	''' On Error Resume Next makes every failing statement be skipped silently, so log out continues
	''' past errors. Cached view states are removed only for keys starting with "CachedPageState:"
	''' plus this session ID, the prefix built by GetCachedPageStateCacheKey.
	''' </summary>
	Public Sub LogOut()

		On Error Resume Next
		If SystemUtils.IsLoggedIn Then

            ' remove all model-view states of the current user from Cache, placing them in a transient ArrayList
            ' because we can't delete them while enumerating the collection
            Dim CacheRecordsToDelete As New ArrayList()

            Dim de As IDictionaryEnumerator = Cache.GetEnumerator()

            While de.MoveNext()
                If CType(de.Key, String).StartsWith("CachedPageState:" & Session.SessionID) Then
                    CacheRecordsToDelete.Add(CType(de.Key, String))
                End If
            End While

            ' delete all model-view states for this user
            For Each cr As String In CacheRecordsToDelete
                Cache.Remove(CType(cr, String))
            Next

            ' abandon the session
			Session.Abandon()

            ' Marks the session unusable for the rest of this request, so later cache-key builders
            ' return Nothing.
            IsSessionValid = False

			Dim eventDescription As String = "User logged out (" & SystemUtils.pageApplicationId & "," & SystemUtils.GetUserID() & "," & SystemUtils.GetLoginId() & ")"
			MiscUtils.LogGalvaVikLoginEvent(eventDescription, EventLogEntryType.SuccessAudit, GalvaVikEventID.LoginEventID_LogOut)
		End If

	End Sub

    ''' <summary>
    ''' An empty ID is rejected like a null one. The page's own scope is searched first, then each
    ''' naming container in the order FindContainedNamingContainers returned them, and the first
    ''' match wins.
    ''' </summary>
    Public Overridable Function FindControlInPage(ByVal id As String) As Control
        If IsNothing(id) OrElse id.Length = 0 Then
            Throw New ArgumentNullException()
        Else
            Dim c As Control = Me.FindControl(id)

            ' Search for a known naming container (e.g. table, record or form)
            If Not IsNothing(c) Then
                Return c
            End If

            Dim namingContainerControls As New ArrayList
            MiscUtils.FindContainedNamingContainers(Me, True, namingContainerControls)
            Dim item As Control
            For Each item In namingContainerControls
                c = item.FindControl(id)
                If Not IsNothing(c) Then
                    Return c
                End If
            Next item
        End If
        Return Nothing
    End Function

	' default interface implementation
    Public Overridable Function GetRecord(ByVal bReadWrite As Boolean, ByVal requester As IRecordComponent) As IRecord _
     Implements IRecordComponentContainer.GetRecord
        ' The base page has no record source, so a request for a record always throws unless a
        ' derived page overrides this method.
        Throw New Exception("Cannot get Record object.")
    End Function

    Public Overridable Function GetTable(ByVal requester As IRecordComponent) As GalvaVik.Base.Data.TableAccess _
     Implements IRecordComponentContainer.GetTable
        ' Always throws in this class; derived pages supply the table.
        Throw New Exception("Cannot get Table object.  Insufficient data.")
    End Function

    Public Overridable ReadOnly Property BindingHierarchyParent() As System.Web.UI.Control _
     Implements IDataBoundComponent.BindingHierarchyParent
        Get
            ' The page is the root of the binding hierarchy, so it has no parent.
            Return Nothing
        End Get
    End Property

    Protected Overridable Sub RegisterClientScript()
        ' Registered at most once per page under the script's file name, with the path taken from
        ' the configured application root.
        If Not Me.Page.IsClientScriptBlockRegistered("GalvaVikWebForm.js") Then
            Dim includeSource As String = ApplicationSettings.Current.AppRootPath & "GalvaVikWebForm.js"
            Dim s As String
            s = GalvaVik.Base.Web.UI.AspxTextWriter.CreateJScriptExternalScriptReferenceBlock(includeSource)
            Me.Page.RegisterClientScriptBlock("GalvaVikWebForm.js", s)
        End If
    End Sub

    Protected Overridable Sub RegisterClientFocusScript()
        Dim javaScriptSource As String = vbCrLf & AspxTextWriter.CreateJScriptBlock( _
                       vbTab & "Fev_FocusOnFirstFocusableFormElement();")
        ' Registered as a startup script so it runs after the form's elements exist in the
        ' browser.
        Me.RegisterStartupScript("ClientSideFocusScript", javaScriptSource)
    End Sub

    ''' <summary>
    ''' Base DataBinding runs first, then LoadData. Child controls are bound only after this method
    ''' returns, so they see the loaded data.
    ''' </summary>
    Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)
        MyBase.OnDataBinding(e)
        LoadData()
    End Sub

    ''' <summary>
    ''' Runs on every request, postback or not.
    ''' </summary>
    Protected Overridable Sub BasePage_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.PreRender
        RegisterClientScript()
        RegisterClientFocusScript()
    End Sub

    ''' <summary>
    ''' Restores both flags after the base state, overriding their field defaults.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        MyBase.LoadViewState(savedState)
        _EnableLoadData = ViewState("EnableLoadData")
        _EnableSaveData = ViewState("EnableSaveData")
    End Sub

    Protected Overrides Function SaveViewState() As Object
        ' Written into ViewState before the base serializes it, so the flags travel with the page.
        ViewState("EnableLoadData") = _EnableLoadData
        ViewState("EnableSaveData") = _EnableSaveData
        Return MyBase.SaveViewState()
    End Function


    ' Calls the protected Page.SavePageViewState method using reflection.
    ' This can be used to force saving the current page state before it's done.
    Public Shared Sub Reflection_Invoke_SavePageViewState(ByVal p As System.Web.UI.Page)

        Dim retObj As Object

        Try
            Dim t As Type = GetType(System.Web.UI.Page)
            ' DeclaredOnly with NonPublic and Instance finds the protected method declared on
            ' Page. ExactBinding with an empty argument array matches its parameterless form. The
            ' return value is not used.
            retObj = t.InvokeMember("SavePageViewState", _
                    Reflection.BindingFlags.DeclaredOnly Or _
                    Reflection.BindingFlags.Instance Or _
                    Reflection.BindingFlags.NonPublic Or _
                    Reflection.BindingFlags.InvokeMethod Or _
                    Reflection.BindingFlags.ExactBinding, _
                    Nothing, p, New [Object]() {})

        Catch ex As Exception
            ' If the method call throws an exception, wrap it in a descriptive exception.
            Throw (New Exception("Failed to invoke Page.SavePageViewState using reflection.", ex))
        End Try


    End Sub

    ' Overrides default view state saving behavior when handling ReDATA bind requests. Rather than less saved view state
    ' from the client, looks it up on the server instead. This way a malicious client cannot modify the view state in ways
    ' inconsistent with recent user activity or server state.
    Protected Overrides Function LoadPageStateFromPersistenceMedium() As Object
        ' For a re-request, the cached state replaces whatever the client posted. A missing cache
        ' entry falls back to the normal medium.
        If IsReRequest() Then
            ' This is a re-request of a cached page view - load the saved view state from Cache and RETURN it.
            Dim viewState As Object = LoadPageStateFromCache()
            If Not IsNothing(viewState) Then
                Return viewState
            End If
            ' If there is no view state in cache, fall back on inherited behavior
        End If
        Return MyBase.LoadPageStateFromPersistenceMedium()
    End Function

    Protected Overrides Sub SavePageStateToPersistenceMedium(ByVal viewState As Object)
        ' The state is written both to the normal medium and to the cache, so a later GET with rpv
        ' can restore it without a post.
        MyBase.SavePageStateToPersistenceMedium(viewState)
        SavePageStateToCache(viewState)
    End Sub

    ' Overrides server-side post-back detection mechanism when handling re-DATA-bind requests. Instead of relying
    ' on client submitting HTTP POST with VIEWSTATE information, re-writes the system to use server side VIEWSTATE information
    ' (see LoadPageStateFromPersistenceMedium).
    Protected Overrides Function DeterminePostBackMode() As System.Collections.Specialized.NameValueCollection
        ' On a re-request GET, Request.Form is empty but not Nothing. Returning it makes
        ' IsPostBack True and triggers view-state loading from the cache.
        If IsReRequest() Then
            ' Behave as if we are doing an inner (raise-after-postback) redirect caused by some kind of user interaction
            Return Request.Form
        End If
        Return MyBase.DeterminePostBackMode()
    End Function

    ' Determines if the current request is a control tree re-request.
    Protected Friend Overridable Function IsReRequest() As Boolean
		' True only for a GET whose rpv is "y" or "p" and whose cache entry exists. The key drops
		' rpv, so "Orders.aspx?id=5&rpv=y" finds the state saved for "Orders.aspx?id=5".
		If Request.RequestType = "GET" Then
			Dim reuseViewState As String = Request.QueryString(REUSE_VIEWSTATE_URL_PARAM)
			If (reuseViewState = REUSE_VIEWSTATE_YES OrElse reuseViewState = REUSE_VIEWSTATE_PARTIAL) Then
				Dim cacheKey As String = GetCachedPageStateCacheKey()
				Dim savedViewState As String = CType(Cache.Get(cacheKey), String)
				If Not IsNothing(savedViewState) Then
					Return True
				End If
			End If
		End If
		Return False
	End Function

    ''' <summary>
    ''' Partial reuse resets the filters on every table control found, then re-binds; full reuse
    ''' ("y") leaves the restored state as is.
    ''' </summary>
    Protected Overridable Sub Page_Load_DataBindReRequest(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        If Me.IsReRequest() Then
            Dim reuseViewState As String = Request.QueryString(REUSE_VIEWSTATE_URL_PARAM)
            If (reuseViewState = REUSE_VIEWSTATE_PARTIAL) Then
                Dim namingContainerControls As New ArrayList
                MiscUtils.FindContainedNamingContainers(Me, True, namingContainerControls)
                Dim item As Control
                For Each item In namingContainerControls
                    If TypeOf item Is TableControl Then
                        CType(item, TableControl).ResetFilters()
                    End If
                Next item
                ' This is a re-request of a cached page, re-bind all root controls
                ReDataBind()
            End If
        End If
    End Sub

    Public Overridable Sub ReDataBind()
        ReDataBind(Me)
    End Sub

    ''' <summary>
    ''' Recursion stops at the first IRebindableControl on each branch, whose DataBind covers its
    ''' own subtree.
    ''' </summary>
    Protected Overridable Sub ReDataBind(ByVal c As Control)
        If Not IsNothing(c) Then
            If TypeOf c Is IRebindableControl Then
                c.DataBind()
            Else
                Dim cc As Control
                For Each cc In c.Controls
                    ReDataBind(cc)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reaches the base medium directly, bypassing the cache-aware override.
    ''' </summary>
    Protected Function LoadPageStateFromDefaultPersistenceMedium() As Object
        Return MyBase.LoadPageStateFromPersistenceMedium()
    End Function

    Protected Sub SavePageStateToDefaultPersistenceMedium(ByVal viewState As Object)
        MyBase.SavePageStateToPersistenceMedium(viewState)
    End Sub

    ''' <summary>
    ''' The reader is closed in Finally, even when deserialization fails.
    ''' </summary>
    Protected Overridable Function LoadPageStateFromFile(ByVal filepath As String) As Object
        Dim sr As StreamReader = Nothing
        Try
            sr = New StreamReader(filepath)
            Dim format As New LosFormatter()
            Return format.Deserialize(sr)
        Finally
            If Not IsNothing(sr) Then
                sr.Close()
            End If
        End Try
    End Function

    Protected Overridable Sub SavePageStateToFile(ByVal viewState As Object, ByVal filepath As String)
        Dim sw As StreamWriter = Nothing
        Try
            sw = New StreamWriter(filepath)
            Dim format As New LosFormatter()
            format.Serialize(sw, viewState)
        Finally
            If Not IsNothing(sw) Then
                sw.Close()
            End If
        End Try
    End Sub

    Protected Overridable Function LoadPageStateFromString(ByVal stateString As String) As Object
        Dim format As New LosFormatter()
        Return format.Deserialize(stateString)
    End Function

    ''' <summary>
    ''' Produces the LosFormatter text that SavePageStateToCache stores.
    ''' </summary>
    Protected Overridable Function SavePageStateToString(ByVal viewState As Object) As String
        Dim sw As StringWriter = Nothing
        Try
            sw = New StringWriter()
            Dim format As New LosFormatter()
            format.Serialize(sw, viewState)
            Return sw.ToString()
        Finally
            If Not IsNothing(sw) Then
                sw.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when no entry exists, which makes the caller fall back to the posted state.
    ''' </summary>
    Protected Overridable Function LoadPageStateFromCache() As Object
		Dim cacheKey As String = GetCachedPageStateCacheKey()
		Dim sReadViewState As String = CType(Cache.Get(cacheKey), String)
		If Not IsNothing(sReadViewState) Then
			Return LoadPageStateFromString(sReadViewState)
		End If
		Return Nothing
	End Function

    ''' <summary>
    ''' Nothing is cached after log out. The expiry follows the navigation-history scheme:
    ''' Session.Timeout + 1 sliding minutes, or one day when the timeout is 0 or less.
    ''' </summary>
    Protected Overridable Sub SavePageStateToCache(ByVal viewState As Object)
        If Not IsSessionValid Then Exit Sub
        Dim stringViewState As String = SavePageStateToString(viewState)
        If Not IsNothing(stringViewState) Then
            Dim cacheKey As String = GetCachedPageStateCacheKey()
            If Session.Timeout > 0 Then
                Dim cacheExpiration As TimeSpan = New TimeSpan(0, Session.Timeout + 1, 0)
                Cache.Insert(cacheKey, stringViewState, Nothing, DateTime.MaxValue, cacheExpiration, System.Web.Caching.CacheItemPriority.High, Nothing)
            Else
                Dim cacheExpiration As TimeSpan = New TimeSpan(1, 0, 0, 0)
                Cache.Insert(cacheKey, stringViewState, Nothing, DateTime.MaxValue, cacheExpiration, System.Web.Caching.CacheItemPriority.High, Nothing)
            End If
        End If
    End Sub

	''' <summary>
	''' Key form "CachedPageState:&lt;SessionID&gt;:&lt;path and query without rpv&gt;", so each
	''' session keeps one entry per distinct URL.
	''' </summary>
	Private Function GetCachedPageStateCacheKey() As String
        If Not IsSessionValid Then Return Nothing
		Return "CachedPageState:" & Session.SessionID & ":" & GalvaVik.Base.Utils.NetUtils.RemoveUrlParam(Request.Url.PathAndQuery, REUSE_VIEWSTATE_URL_PARAM, -1, True, False, False)
	End Function

    ''' <summary>
    ''' A Nothing exception is ignored; otherwise the file path, URL and full details are logged as
    ''' a warning.
    ''' </summary>
    Protected Overridable Sub LogUnhandledException(ByVal e As Exception)
        If Not IsNothing(e) Then
            Dim errMessage As String = String.Format("Unhandled exception in page.{0}Page: {1}.{0}URL: {2}.{0}Details:{0}{3}", vbCrLf, Request.CurrentExecutionFilePath, Request.Url, e.ToString())
            MiscUtils.LogGalvaVikEvent(errMessage, EventLogEntryType.Warning)
        End If
    End Sub

    Protected Overridable Sub LoadDataAccessSettings()
        Dim sParameterName As String
        Dim sParameterValue As String
        ' Every query-string parameter is forwarded, including rpv and usnh.
        For Each sParameterName In Request.QueryString
            sParameterValue = Request.QueryString(sParameterName)
            SystemUtils.SetDataAccessSettingsParameterValue(sParameterName, sParameterValue)
        Next
    End Sub

    ''' <summary>
    ''' Logs the last server error before the base raises the Error event.
    ''' </summary>
    Protected Overrides Sub OnError(ByVal e As System.EventArgs)
        Dim exception As Exception = Server.GetLastError()
        LogUnhandledException(exception)
        MyBase.OnError(e)
    End Sub

    ''' <summary>
    ''' The log entry gets the full exception. The alert shows only the message when it ends with a
    ''' period, otherwise the full ToString text. The alert key includes the control's UniqueID, so
    ''' each control gets its own alert.
    ''' </summary>
    Friend Shared Sub RegisterLoadViewStateExceptionAlert(ByVal c As Control, ByVal e As Exception)
        Dim errMessage As String = String.Format( _
                "Unhandled exception while loading a control's ViewState.{0}Control.UniqueID: {4}.{0}Page: {1}.{0}URL: {2}.{0}Details:{0}{3}", _
                vbCrLf, c.Page.Request.CurrentExecutionFilePath, c.Page.Request.Url, e.ToString(), c.UniqueID)
        MiscUtils.LogGalvaVikEvent(errMessage, EventLogEntryType.Warning)

        Dim alertMsg As String
        If Len(e.Message) > 0 AndAlso e.Message.EndsWith(".") Then
            alertMsg = e.Message
        Else
            alertMsg = e.ToString()
        End If
        MiscUtils.RegisterJScriptAlert(c, c.UniqueID & "ButtonClickErrorAlert", String.Format("An error occurred while loading the '{1}' control's ViewState data:{0}{2}", vbCrLf, c.UniqueID, alertMsg))
    End Sub
End Class
End Namespace
