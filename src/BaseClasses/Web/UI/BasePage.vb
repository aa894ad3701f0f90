Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BaseClasses.Utils
Imports BaseClasses.Configuration
Imports BaseClasses.Web.UI.WebControls
Imports BaseClasses.Web.UI.ViewState


Namespace BaseClasses.Web.UI
''' <summary>
''' BasePage object which is the base class for all web pages.
''' </summary>
    Public Class BasePage
        Inherits System.Web.UI.Page
        Implements IPostBackRedirectEventProducer

        ' The field value controls subscribe to these when they initialize (as on the older page base).
        Public Event PrePostBackRedirectEvent(ByVal source As BasePage, ByRef bCancelRedirect As Boolean) Implements IPostBackRedirectEventProducer.PrePostBackRedirectEvent
        Public Event PostBackRedirectEvent(ByVal source As BasePage, ByRef url As String) Implements IPostBackRedirectEventProducer.PostBackRedirectEvent

        Public Overridable Sub CommitTransaction(sender As Object)

            Utils.DbUtils.CommitTransaction()

        End Sub

        Public Overridable Sub RollBackTransaction(sender As Object)

            Utils.DbUtils.RollBackTransaction()

        End Sub

    Private _CurrentSecurity As BaseClasses.Utils.ISecurity
    Private _RBSecurity As BaseClasses.Utils.RoleBasedSecurity
    Private _ADSecurity As BaseClasses.Utils.ActiveDirectorySecurity
    Private _SPSecurity As BaseClasses.Utils.SharePointSecurity
    Private _NoneSecurity As BaseClasses.Utils.NoneSecurity
    Private _WindowsSecurity As BaseClasses.Utils.WindowsSecurity
    Private _SystemUtils As BaseClasses.Utils.SystemUtils
    Private _IsSessionValid As Boolean = True
    Private _ErrorOnPage As Boolean = False


    Public Property CurrentSecurity() As BaseClasses.Utils.ISecurity
        Get
            Return _CurrentSecurity
        End Get
        Set(ByVal Value As BaseClasses.Utils.ISecurity)
            _CurrentSecurity = Value
        End Set
    End Property


    Private Sub UpdateSecuritySettings(ByVal AuthType As String)
        Select Case AuthType
            Case "ActiveDirectory"
                _ADSecurity = New BaseClasses.Utils.ActiveDirectorySecurity
                If Not _ADSecurity Is Nothing Then
                    Me.CurrentSecurity = _ADSecurity
                End If
            Case "ProprietorySecurity"
                _RBSecurity = New BaseClasses.Utils.RoleBasedSecurity
                If Not _RBSecurity Is Nothing Then
                    Me.CurrentSecurity = _RBSecurity
                End If
            Case "WindowsSecurity"
                _WindowsSecurity = New BaseClasses.Utils.WindowsSecurity
                If Not _WindowsSecurity Is Nothing Then
                    Me.CurrentSecurity = _WindowsSecurity
                End If
            Case "None"
                _NoneSecurity = New BaseClasses.Utils.NoneSecurity
                If Not _NoneSecurity Is Nothing Then
                    Me.CurrentSecurity = _NoneSecurity
                End If
            Case "SharePoint"
                _SPSecurity = New BaseClasses.Utils.SharePointSecurity
                If Not _SPSecurity Is Nothing Then
                    Me.CurrentSecurity = _SPSecurity
                End If
        End Select

        Me.CurrentSecurity.InitializeDelegate(New RaiseLogEventDelegate(AddressOf RaiseLogEvent))

    End Sub


    Public Property SystemUtils() As BaseClasses.Utils.SystemUtils
        Get
            Return _SystemUtils
        End Get
        Set(ByVal Value As BaseClasses.Utils.SystemUtils)
            _SystemUtils = Value
        End Set
    End Property
    Public Property IsSessionValid() As Boolean
        Get
            Return _IsSessionValid
        End Get
        Set(ByVal value As Boolean)
            _IsSessionValid = value
        End Set
    End Property

    Public Property ErrorOnPage() As Boolean
        Get
            Return _ErrorOnPage
        End Get
        Set(ByVal value As Boolean)
            _ErrorOnPage = value
        End Set
    End Property
#Region "Web Form Designer Generated Code"
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Forms Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Public Sub New()
        RegisterViewStateEventHandlers()
    End Sub

    'For geolocation privided for the browser. Has to be called on postback of each page (or callback)
    Public Shared Sub SetGeolocation()
        If Not IsNothing(HttpContext.Current.Request.Form(GEO_LOCATION_NAME)) Then
            Dim ll As String
            Dim geo As String = HttpContext.Current.Request.Form(GEO_LOCATION_NAME).ToString()
            Dim local_decimal_separator As String = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            ll = geo.Replace(".", local_decimal_separator).Replace(",", local_decimal_separator)
            HttpContext.Current.Session(GEO_LOCATION_NAME) = ll
        End If
    End Sub
    Private Const GEO_LOCATION_NAME As String = "isd_geo_location"

    Public Shared Function GetGeolocationLatitude() As Decimal
        Dim value As Decimal = GEO_LOCATION_INVALID_ORDINATE
        If Not IsNothing(HttpContext.Current.Session(GEO_LOCATION_NAME)) Then
            Dim geo As String = HttpContext.Current.Session(GEO_LOCATION_NAME).ToString()
            Dim stIdx, endIdx As Integer
            stIdx = geo.IndexOf("<latitude>")
            endIdx = geo.IndexOf("</latitude>")
            If stIdx >= 0 AndAlso endIdx >= 0 AndAlso stIdx < endIdx Then
                value = Utils.StringUtils.ParseDecimal(geo.Substring(stIdx + "<latitude>".Length, endIdx - stIdx - "</latitude>".Length + 1))
            End If
        End If
        Return value
    End Function

    Public Shared Function GetGeolocationLongitude() As Decimal
        Dim value As Decimal = GEO_LOCATION_INVALID_ORDINATE
        If Not IsNothing(HttpContext.Current.Session(GEO_LOCATION_NAME)) Then
            Dim geo As String = HttpContext.Current.Session(GEO_LOCATION_NAME).ToString()
            Dim stIdx, endIdx As Integer
            stIdx = geo.IndexOf("<longitude>")
            endIdx = geo.IndexOf("</longitude>")
            If stIdx >= 0 AndAlso endIdx >= 0 AndAlso stIdx < endIdx Then
                value = Utils.StringUtils.ParseDecimal(geo.Substring(stIdx + "<longitude>".Length, endIdx - stIdx - "</longitude>".Length + 1))
            End If
        End If
        Return value
    End Function

    Public Const GEO_LOCATION_ERRORS As Decimal = -60000D
    Public Const GEO_LOCATION_CANNOT_GEOCODE As Decimal = -61111D
    Public Const GEO_LOCATION_INVALID_ORDINATE As Decimal = -62222D


    Protected Overridable Sub Page_Init_InitSystem(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles MyBase.Init
        If Not Me.Site Is Nothing AndAlso Me.Site.DesignMode Then
            Return
        End If

        Dim errorPage As String =
            ApplicationSettings.Current.AppRootPath

        If IsUpdatesSessionNavigationHistory Then
            UpdateSessionNavigationHistory()
        End If

        If Me.IsPostBack Then
            SetGeolocation()
        End If

        ' System Utilities must be initialized before any other class that needs the cached data access settings.
        SetPageCulture()
        Me.SystemUtils = New Utils.SystemUtils(Me)

        If (BaseClasses.Configuration.ApplicationSettings.Current.SecurityDisabled = True) Then
            UpdateSecuritySettings("None")
        Else
            UpdateSecuritySettings(BaseClasses.Configuration.ApplicationSettings.Current.AuthenticationType)
        End If

        With Request
            Dim strErrorPageUrl As String = BaseClasses.Configuration.ApplicationSettings.Current.ErrorPageUrl

            If .RawUrl <> strErrorPageUrl Then
                Me.ErrorPage = strErrorPageUrl
            End If
        End With

        Me.SystemUtils.SetDataAccessSettings()
        Me.LoadDataAccessSettings()

    End Sub

    Protected Overridable Sub Page_Load_InitPageSettings(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles MyBase.Load
        Dim PageSettingsCtl As BasePageSettings

        PageSettingsCtl = CType(Me.FindControl("PageSettings"), BasePageSettings)
        If Not IsNothing(PageSettingsCtl) Then
            PageSettingsCtl.InitPageSettings()
        End If
    End Sub

    Private Function GetSessionNavigationHistoryCacheKey() As String
        If Not Me.IsSessionValid Then
            Return Nothing
        End If
        Return "SessionNavigationHistory:" & Session.SessionID
    End Function

    Public Function GetResxValue(Name As String, Key As String) As String
        Dim ret = GetGlobalResourceObject(Name, Key)
        If ret IsNot Nothing Then
            Return ret.ToString()
        End If
        Return Nothing
    End Function

    Private _IsUpdatesSessionNavigationHistory As Boolean = True

    Public Overridable Function GetSessionNavigationHistory() As SessionNavigationHistory
        If Not IsSessionValid Then
            Return Nothing
        End If
        Dim sessionNavigationHistory As SessionNavigationHistory = _
            CType(Cache.Get(GetSessionNavigationHistoryCacheKey()), SessionNavigationHistory)
        If IsNothing(sessionNavigationHistory) Then
            sessionNavigationHistory = New SessionNavigationHistory()
            If Session.Timeout > 0 Then
                Dim sessionNavigationHistorySlidingDuration As TimeSpan =
                    New TimeSpan(0, (Session.Timeout + 1), 0)
                Cache.Insert(GetSessionNavigationHistoryCacheKey(),
                    sessionNavigationHistory, Nothing, DateTime.MaxValue,
                    sessionNavigationHistorySlidingDuration,
                    System.Web.Caching.CacheItemPriority.High, Nothing)
            Else
                Dim sessionNavigationHistorySlidingDuration As TimeSpan = New TimeSpan(24, 0, 0)
                Cache.Insert(GetSessionNavigationHistoryCacheKey(),
                    sessionNavigationHistory, Nothing, DateTime.MaxValue,
                    sessionNavigationHistorySlidingDuration,
                    System.Web.Caching.CacheItemPriority.High, Nothing)
            End If

        End If
        Return sessionNavigationHistory
    End Function

    Public Property IsUpdatesSessionNavigationHistory() As Boolean
        Get
            Return _IsUpdatesSessionNavigationHistory
        End Get
        Set(value As Boolean)
            _IsUpdatesSessionNavigationHistory = value
        End Set
    End Property

    Protected Overridable Function GetBrowserLanguages() As String()
        Return Request.UserLanguages
    End Function

    Public Const APPLICATION_CULTURE_UI_URL_PARAM As String = "cultureui"
    Public Const APPLICATION_CULTURE_URL_PARAM As String = "culture"

    Protected Overridable Sub SetPageCulture()
        Dim cultureUI As String = Request.QueryString(APPLICATION_CULTURE_UI_URL_PARAM)
        If Not String.IsNullOrEmpty(cultureUI) Then
            Session("AppCultureUI") = cultureUI
        ElseIf cultureUI IsNot Nothing AndAlso cultureUI.Trim() = "" Then
            Session.Remove("AppCultureUI")
        End If

        Dim culture As String = Request.QueryString(APPLICATION_CULTURE_URL_PARAM)
        If Not String.IsNullOrEmpty(culture) Then
            Session("AppCulture") = culture
        ElseIf culture IsNot Nothing AndAlso culture.Trim() = "" Then
            Session.Remove("AppCulture")
        End If

        If Not String.IsNullOrEmpty(Session("AppCultureUI")) Then
            Try
                System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(CStr(Session("AppCultureUI")))
            Catch ex As Exception
            End Try
        End If

        If Not String.IsNullOrEmpty(Session("AppCulture")) Then
            Try
                System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(CStr(Session("AppCulture")))
            Catch ex As Exception
            End Try
        End If
    End Sub

    Protected Overridable Sub UpdateSessionNavigationHistory()
        Try
            Dim sessionNavigationHistory As SessionNavigationHistory = GetSessionNavigationHistory()
            If Me.IsPostBack Then
                Dim lastPostBackUrl As String = Nothing
                Dim isPrevPageRefreshed As Boolean = False
                If Not IsNothing(sessionNavigationHistory) AndAlso IsUpdatesSessionNavigationHistory Then
                    Dim currentRequest As New SessionNavigationHistory.RequestInfo(Me)
                    While sessionNavigationHistory.ContainsRequest(currentRequest)
                        sessionNavigationHistory.RemoveRequests(1)
                    End While
                End If
            End If
            sessionNavigationHistory.LogRequest(Me)
        Catch ex As Exception
            MiscUtils.LogApplicationEvent(
                String.Format("Can't update SessionNavigationHistory.{0}{1}", vbNewLine, ex.ToString()),
                EventLogEntryType.Error, False)
        End Try
    End Sub

    Public Overridable Sub RemoveCurrentRequestFromSessionNavigationHistory()
        Try
            If Not IsUpdatesSessionNavigationHistory Then
                Return
            End If
            Dim sessionNavigationHistory As SessionNavigationHistory = GetSessionNavigationHistory()
            If Not IsNothing(sessionNavigationHistory) Then
                Dim currentRequest As SessionNavigationHistory.RequestInfo = sessionNavigationHistory.GetCurrentRequest()
                If Not IsNothing(currentRequest) Then
                    Dim requestUrl As Uri = currentRequest._Url
                    If Not IsNothing(requestUrl) Then
                        If StringUtils.InvariantUCase(Request.Url.AbsolutePath).Equals(StringUtils.InvariantUCase(requestUrl.AbsolutePath)) Then
                            sessionNavigationHistory.RemoveRequests(1)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            MiscUtils.LogApplicationEvent(
                String.Format("Can't remove current request from SessionNavigationHistory.{0}{1}", vbNewLine, ex.ToString()),
                EventLogEntryType.Error, False)
        End Try
    End Sub

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        MyBase.Render(writer)
        If Me.IsPostBack Then
        End If

    End Sub

    Public Overridable Sub SetResponseUncacheable()
        Utils.NetUtils.SetResponseUncacheable(Response)
    End Sub


    Public Event LogEvent(args As Utils.LogInEventArgs)

    'Some events may be raised from classes that do not reference the page directly. In those cases, since there is
    'no direct reference to the page, its not possible to add delegate code in the aspx.vb file that would get attached
    'to the page's instance of the class. Instead, the class should raise the event as a pass through delegate
    'e.g., CurrentSecurity.LogEvent(args) instead of this.LogEvent(args)
    Public Sub RaiseLogEventHandle(args As Utils.LogInEventArgs)
        RaiseEvent LogEvent(args)
    End Sub

    Dim _raiseLogEvent As New RaiseLogEventDelegate(AddressOf RaiseLogEventHandle)

    Public Delegate Sub RaiseLogEventDelegate(args As Utils.LogInEventArgs)
    Public Sub RaiseLogEvent(args As Utils.LogInEventArgs)
        _raiseLogEvent.Invoke(args)
    End Sub

    Public Overridable Function GetAuthorizedRoles() As String
        Dim AuthorizedRoles As String = ""
        Dim PageSettingsCtl As BasePageSettings = CType(Me.FindControl("PageSettings"), BasePageSettings)
        If Not PageSettingsCtl Is Nothing Then
            Return PageSettingsCtl.LoginRequired
        End If
        Return Nothing
    End Function

    '/// <summary>
    '/// Checks Masterpage and page settings to see whether device size is small and returns it as a string.
    '/// </summary>
    Public Overridable Function CheckDeviceSize() As String
        Dim result As String = ""
        Dim currentSession As Object
        currentSession = HttpContext.Current.Session("LastPageDeviceSize")
        If Not IsNothing(currentSession) Then
            result = CType(currentSession, String)
        End If
        If Me.AppRelativeVirtualPath.Contains("Mobile.aspx") Then
            result = "Small"
        ElseIf IsNothing(Me.Master) Then
            result = "Large"
        ElseIf Not IsNothing(Me.Master.AppRelativeVirtualPath) AndAlso Me.Master.AppRelativeVirtualPath.Contains("Mobile.master") OrElse
                Not Me.Master.AppRelativeVirtualPath.Contains("/Shared/") Then
            result = "Small"
        Else
            result = "Large"
        End If
        'Reset the last page session for small devices.
        HttpContext.Current.Session("LastPageDeviceSize") = result
        Return result
    End Function

    Public Overridable Sub Authorize(ByVal roles As System.String)
        Select Case (CurrentSecurity.ValidateCurrentUser(roles))
            Case Utils.SecurityControls.ValidationResults.Validated_inRole
            Case Utils.SecurityControls.ValidationResults.Validated_notInRole
                Me.RedirectToForbiddenPage()
            Case Utils.SecurityControls.ValidationResults.notValidated_useRedirect
                HttpContext.Current.Session("LastPageBeforeLogin") = Request.Url.PathAndQuery
                CheckDeviceSize()
                Me.RedirectToLoginPage()
        End Select
    End Sub

    Public Overridable Sub Authorize(ByVal control As Control, ByVal roles As System.String)
        If Not control Is Nothing AndAlso control.Visible = True Then
            If CurrentSecurity.ValidateCurrentUser(roles) = Utils.SecurityControls.ValidationResults.Validated_inRole Then
                control.Visible = True
            Else
                control.Visible = False
            End If
        End If
    End Sub

    Public Overridable Function IsAuthorizedRoles(ByVal roles As System.String) As Boolean
        If CurrentSecurity.ValidateCurrentUser(roles) = Utils.SecurityControls.ValidationResults.Validated_inRole Then
            Return True
        Else
            Return False
        End If
    End Function

    Protected Friend Overridable Sub EnforceSSL(ByVal loginRequired As String)
        Dim sWebServer As String = ApplicationSettings.Current.GetAppSetting(ApplicationSettings.ConfigurationKey.WebServer.ToString)
        If loginRequired <> "" AndAlso
                Request.ServerVariables("SERVER_PORT") = "80" AndAlso
                StringUtils.InvariantLCase(sWebServer).StartsWith("https:", StringComparison.InvariantCulture) Then
            Me.RedirectToSSLPage()
        End If
    End Sub

    Public Overridable Function GetSignedOutPageURL() As String
        Dim requestedUrl As String = ApplicationSettings.Current.SignedOutPageUrl
        Dim deviceSize As String = Me.CheckDeviceSize()
        If StringUtils.InvariantUCase(deviceSize).Equals(StringUtils.InvariantUCase("Small")) Then
            requestedUrl = ApplicationSettings.Current.MobileSignedOutPageUrl
        End If
        Return requestedUrl
    End Function


    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   See RedirectBack().  The bUpdateData parameter is used to check if the user data was updated.
    ''' </summary>
    ''' <param name="bUpdateData"> 
    '''   A <see cref="System.Boolean" /> that specifies if all the data on the page has 
    '''   been saved in the current round trip; otherwise, <c>False</c>.
    ''' </param>
    ''' <remarks>
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    Public Overridable Sub RedirectBack(ByVal bUpdateData As Boolean)
        Dim strLastPageBeforeLogin As String
        Dim sessionNavigationHistory As SessionNavigationHistory = GetSessionNavigationHistory()
        Dim requestedUrl As String = Nothing
        Dim tryToRemoveOneRequest As Boolean = False
        If Not sessionNavigationHistory Is Nothing Then
            If IsUpdatesSessionNavigationHistory Then
                Dim currentRequest As New SessionNavigationHistory.RequestInfo(Me)
                While sessionNavigationHistory.ContainsRequest(currentRequest)
                    sessionNavigationHistory.RemoveRequests(1)
                End While
            End If

            Dim lastInfo As SessionNavigationHistory.RequestInfo = sessionNavigationHistory.GetCurrentRequest()
            If Not IsNothing(lastInfo) Then
                If StringUtils.InvariantUCase(Request.Url.PathAndQuery) _
                        <> StringUtils.InvariantUCase(lastInfo._Url.PathAndQuery) Then
                    tryToRemoveOneRequest = True
                    requestedUrl = lastInfo._Url.PathAndQuery
                ElseIf Not IsNothing(lastInfo._UrlReferrer) AndAlso StringUtils.InvariantUCase(Request.Url.PathAndQuery) <> StringUtils.InvariantUCase(lastInfo._UrlReferrer.PathAndQuery) Then
                    tryToRemoveOneRequest = True
                    requestedUrl = lastInfo._UrlReferrer.PathAndQuery
                End If
            End If
        End If
        strLastPageBeforeLogin = HttpContext.Current.Session("LastPageBeforeLogin")
        HttpContext.Current.Session("LastPageBeforeLogin") = ""
        If Not strLastPageBeforeLogin Is Nothing _
                AndAlso strLastPageBeforeLogin.Trim() <> "" AndAlso
                (Request.Path = ApplicationSettings.Current.SignInPageUrl OrElse
                Request.Path = ApplicationSettings.Current.MobileSignInPageUrl) Then
            If Not requestedUrl Is Nothing _
                    AndAlso requestedUrl.Trim() = strLastPageBeforeLogin.Trim() _
                    AndAlso tryToRemoveOneRequest Then
                sessionNavigationHistory.RemoveRequests(1)
            End If
            requestedUrl = strLastPageBeforeLogin
        Else
            If tryToRemoveOneRequest Then
                sessionNavigationHistory.RemoveRequests(1)
            End If
        End If
        If Not IsNothing(requestedUrl) Then
            Dim signedoutpage As String = GetSignedOutPageURL()
            If IsNothing(signedoutpage) Then
                Response.Redirect(requestedUrl)
            Else
                Dim tmpReqUrl As String = requestedUrl
                Dim tmpSignOutUrl As String = signedoutpage
                If tmpReqUrl.Contains("?") Then
                    tmpReqUrl = tmpReqUrl.Substring(0, tmpReqUrl.IndexOf("?"c))
                End If
                If tmpSignOutUrl.Contains("?") Then
                    tmpSignOutUrl = tmpSignOutUrl.Substring(0, tmpSignOutUrl.IndexOf("?"c))
                End If
                If StringUtils.InvariantUCase(tmpReqUrl) <> StringUtils.InvariantUCase(tmpSignOutUrl) Then
                    Response.Redirect(requestedUrl)
                End If
            End If
        End If

        RedirectToDefaultPage(Request, Response)
    End Sub

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''  <para>The RedirectBack function will redirect to the next page based on a prioritized
    '''  order of what should be selected, as follows:</para>
    '''  <para>1) Go back to the requested page if the user was redirected to the login page.</para>
    '''  <para>2) Go back to the last valid page viewed by the user, if the user pressed the back 
    '''  button while the system redirected the user to the login page.</para>
    '''  <para>3) Go to the Signed Out page, if an alternative page different from the Default page 
    '''  has been designated as the page to show after the user signs out.</para>
    '''  <para>4) Go back to the last valid page viewed by the user before clicking a Signin
    '''  or menu option to go to the Signin page.</para>
    '''  <para>5) Go to the Default page, if it has been designated as the page to show when the
    '''  user explicitly clicks on the Signin or menu option in his browser to go to the Signin
    '''  page.</para>
    ''' </summary>
    ''' <remarks>The following are cases when the page will not redirect anywhere:
    ''' 1) The original user request came from the Signin or Default pages, unless the Signed Out page is
    ''' defined different than the Default page, in which case the page will redirect to the Signed Out page.
    ''' 2) A login is not required for the current page and the user is already signed in.
    ''' 3) The current request is for the login page and the user is already signed in.</remarks>
    ''' ---------------------------------------------------------------------------------
    Public Overridable Sub RedirectBack()
        Me.RedirectBack(False)
    End Sub

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Redirects the user to the application's login page.
    '''   To support going back after logging in to the page that originally needed authentication,
    '''   a RedirectStyle hint is passed to the login page via the RedirectStyle query string parameter.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    Public Overridable Sub RedirectToLoginPage()
        Dim aspxLoginPage As String
        aspxLoginPage = ApplicationSettings.Current.SignInPageUrl
        If Request.Item("RedirectStyle") <> "" Then
            If aspxLoginPage.Contains("?") Then
                aspxLoginPage &= "&RedirectStyle=" & HttpUtility.UrlEncode(Request.Item("RedirectStyle"))
            Else
                aspxLoginPage &= "?RedirectStyle=" & HttpUtility.UrlEncode(Request.Item("RedirectStyle"))
            End If
        End If

        Dim deviceSize As String = Me.CheckDeviceSize()
        If StringUtils.InvariantUCase(deviceSize).Equals(StringUtils.InvariantUCase("Small")) Then
            aspxLoginPage = ApplicationSettings.Current.MobileSignInPageUrl
        End If
        If NetUtils.IsEqual(Request, aspxLoginPage) Then
            Return
        End If
        Me.SystemUtils.shouldRollBackTransaction = True
        Me.SystemUtils.shouldDisplayTransactionError = False
        NetUtils.RedirectClientLocation(aspxLoginPage, Response, True)
    End Sub

    Public Shared Sub RedirectToDefaultPage(ByVal request As HttpRequest, ByVal response As HttpResponse)
        Dim userAgent As String = _
                If(request.ServerVariables("HTTP_USER_AGENT"), "").ToLowerInvariant().Trim()
        Dim aspxDefaultPage As String = ApplicationSettings.Current.DefaultPageUrl
        Dim mobileUserAgents As String = ApplicationSettings.Current.MobileUserAgents
        Dim mobileUserAgentArray() As String = mobileUserAgents.Split("|"c)
        Dim mobileClientURI As String
        Dim mobileDetected As Boolean = False

        If userAgent.Length > 0 Then
            For Each mobileUserAgent As String In mobileUserAgentArray
                mobileUserAgent = mobileUserAgent.Trim()
                If mobileUserAgent.Length > 0 AndAlso userAgent.IndexOf(mobileUserAgent.ToLowerInvariant()) >= 0 Then
                    mobileDetected = True
                    Exit For
                End If
            Next
        End If

        If IsNothing(aspxDefaultPage) Then
            aspxDefaultPage = ApplicationSettings.Current.MobileDefaultPageUrl
        End If

        If mobileDetected Then
            mobileClientURI = ApplicationSettings.Current.MobileDefaultPageUrl
            If Not IsNothing(mobileClientURI) AndAlso mobileClientURI <> "" AndAlso
                    mobileClientURI <> "/Shared/Default.aspx" Then
                aspxDefaultPage = mobileClientURI
            End If
        End If

        If NetUtils.IsEqual(request, aspxDefaultPage) Then
            Return
        End If
        response.ClearContent()
        response.Redirect(aspxDefaultPage & request.Url.Query)
        response.End()
    End Sub

    ''' ---------------------------------------------------------------------------------
    ''' <summary>Redirects the user to the application's error page.  The error
    '''  page can report technical details of an Exception in development times, but not
    '''  in production or beta.</summary>
    ''' <param name="errorDescription"></param>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------------------
    Public Overridable Sub RedirectToErrorPage(ByVal errorDescription As String, ByVal e As System.Exception)
        Dim aspxErrorPage As String
        aspxErrorPage = ApplicationSettings.Current.ErrorPageUrl
        If NetUtils.IsEqual(Request, aspxErrorPage) Then
            Return
        End If

        Response.ClearContent()
        Response.Redirect(aspxErrorPage)
        Response.End()
    End Sub

    Public Overridable Function GetDecryptedURLParameter(ByVal name As String) As String
        Dim crypt As New Crypto
        Return crypt.GetDecryptedURLParameter(name, Request)

    End Function

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Redirects the user to a page indicating that access to the current page is 
    '''   forbidden to the signed in user.  The requested page is passed to the forbidden page
    '''   via the nextPage query string parameter.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    Public Overridable Sub RedirectToForbiddenPage()
        Dim aspxForbiddenPage As String
        Dim nextPage As String = Request.RawUrl
        If nextPage.IndexOf("?") >= 0 Then
            nextPage = nextPage.Substring(0, nextPage.IndexOf("?"))
        End If
        Dim nextPageQueryString As String
        nextPageQueryString = IIf(nextPage = "", "", "nextPage=" & nextPage)

        aspxForbiddenPage = ""
        Dim deviceSize As String = Me.CheckDeviceSize()
        If StringUtils.InvariantUCase(deviceSize).Equals(StringUtils.InvariantUCase("Small")) Then
            aspxForbiddenPage = ApplicationSettings.Current.MobileForbiddenPageUrl & "?" & nextPageQueryString
        Else
            aspxForbiddenPage = ApplicationSettings.Current.ForbiddenPageUrl & "?" & nextPageQueryString
        End If

        If Request.Item("RedirectStyle") <> "" Then
            If aspxForbiddenPage.Contains("?") Then
                aspxForbiddenPage &= "&RedirectStyle=" & HttpUtility.UrlEncode(Request.Item("RedirectStyle"))
            Else
                aspxForbiddenPage &= "?RedirectStyle=" & HttpUtility.UrlEncode(Request.Item("RedirectStyle"))
            End If
        End If

        If NetUtils.IsEqual(Request, aspxForbiddenPage) Then
            Return
        End If
        Me.RemoveCurrentRequestFromSessionNavigationHistory()
        HttpContext.Current.Session("LastPageBeforeLogin") = ""
        Me.SystemUtils.shouldRollBackTransaction = True
        Me.SystemUtils.shouldDisplayTransactionError = False
        Response.ClearContent()
        Response.Redirect(aspxForbiddenPage)
        Response.End()
    End Sub

    ''' <summary>
    ''' Redirects to the 'https' version of the URL.
    ''' This is only intended to be called if the application is configured to enforce SSL.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overridable Sub RedirectToSSLPage()
        Dim NewURL As String
        NewURL = "https://" + Request.ServerVariables("SERVER_NAME") + Request.ServerVariables("URL") + Request.Url.Query

        If NetUtils.IsEqual(Request, NewURL) Then
            Return
        End If
        Me.RemoveCurrentRequestFromSessionNavigationHistory()
        Response.Redirect(NewURL)
        Response.End()
    End Sub

    Public Overridable Sub CloseWindow(ByVal bCloseAfterPageLoads As Boolean)
        Dim CloseWindowStartupScript As String = "window.close();"
        If bCloseAfterPageLoads Then
            ScriptManager.RegisterStartupScript(Page, Page.GetType(), "CloseWindowScript", CloseWindowStartupScript, True)
        Else
            ScriptManager.RegisterClientScriptBlock(Page, Page.GetType(), "CloseWindowScript", CloseWindowStartupScript, True)
        End If
    End Sub

    ''' <summary>
    ''' The logout function abandons and invalidates the session.
    ''' </summary>
    ''' <remarks>
    ''' The session state should be treated as immutable after this function
    ''' is executed.
    ''' </remarks>
    Public Overridable Sub LogOut()
        On Error Resume Next

        If Not Me.SystemUtils.IsLoggedIn() Then
            Return
        End If
        'Clear this user's page data from the Cache
        Dim removeKeys As New ArrayList
        Dim removeKeysEnum As IDictionaryEnumerator = Cache.GetEnumerator()

        Do While removeKeysEnum.MoveNext()
            If CType(removeKeysEnum.Key, String).StartsWith("CachedPageState:" & Session.SessionID, StringComparison.InvariantCulture) Then
                removeKeys.Add(CStr(removeKeysEnum.Key))
            End If
        Loop
        For Each removeKey As String In removeKeys
            Cache.Remove(removeKey)
        Next removeKey
        Session.Abandon()
        Me.IsSessionValid = False

        ' Log this information after calling Session.Abandon() to discourage the 
        ' caller from relying on the Session state after having called LogOut().
        MiscUtils.LogApplicationEvent(
            "User logged out (" & CStr(Me.SystemUtils.pageApplicationId) &
            "," & Me.SystemUtils.GetUserID() & "," & Me.SystemUtils.GetLoginId() & ")",
            EventLogEntryType.SuccessAudit, False)
    End Sub

    ' Finds a control recursively by searching inside Controls collections until the control is found.
    Public Overridable Function FindControlRecursively(ByVal id As String) As Control
        Return MiscUtils.FindControlRecursively(Me, id)
    End Function

    ' Finds a control recursively by searching inside Controls collections until the control is found.
    Public Overridable Function FindControlRecursively(ByVal parentControl As Control, ByVal id As String) _
            As Control
        Return MiscUtils.FindControlRecursively(parentControl, id)
    End Function

    ' Registers all the client scripts common to all pages.
    Protected Overridable Sub RegisterClientScript()
        Dim key As String
        Dim clientScriptBlock As String
        Dim clientScriptUrl As String

        key = "ApplicationWebForm.js"

        If Not ClientScript.IsClientScriptBlockRegistered(key) Then
            clientScriptUrl = ApplicationSettings.Current.AppRootPath & "ApplicationWebForm.js"
            clientScriptBlock = AspxTextWriter.CreateJScriptExternalScriptReferenceBlock(clientScriptUrl)
            ClientScript.RegisterClientScriptBlock(Page.GetType(), key, clientScriptBlock)
        End If

        key = "SetFocus.js"

        If Not ClientScript.IsClientScriptBlockRegistered(key) Then
            clientScriptUrl = ApplicationSettings.Current.AppRootPath & "SetFocus.js"
            clientScriptBlock = AspxTextWriter.CreateJScriptExternalScriptReferenceBlock(clientScriptUrl)
            ClientScript.RegisterClientScriptBlock(Page.GetType(), key, clientScriptBlock)
        End If

        key = "ApplicationWebUIValidation.js"

        If Not ClientScript.IsClientScriptBlockRegistered(key) Then
            clientScriptUrl = ApplicationSettings.Current.AppRootPath & "ApplicationWebUIValidation.js"
            clientScriptBlock = AspxTextWriter.CreateJScriptExternalScriptReferenceBlock(clientScriptUrl)
            ClientScript.RegisterClientScriptBlock(Page.GetType(), key, clientScriptBlock)
        End If

        key = "JQuery"

        If Not ClientScript.IsClientScriptBlockRegistered(key) Then
            clientScriptUrl = ApplicationSettings.Current.AppRootPath & "JQuery.js"
            clientScriptBlock = AspxTextWriter.CreateJScriptExternalScriptReferenceBlock(clientScriptUrl)
            ClientScript.RegisterClientScriptBlock(Page.GetType(), key, clientScriptBlock)
        End If

    End Sub

    ' Registers the script to set the focus to the first form element.
    Protected Overridable Sub RegisterClientFocusScript()
        Dim clientFocusScriptBlock As String = vbCrLf & AspxTextWriter.CreateJScriptBlock(vbTab & "Fev_FocusOnFirstFocusableFormElement();")
        ClientScript.RegisterStartupScript(Page.GetType(), "ClientSideFocusScript", clientFocusScriptBlock)
    End Sub

    Protected Overridable Sub BasePage_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        RegisterClientScript()
    End Sub

#Region "ViewState Pluggability"

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Specifies the different locations available for storing ViewState.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    Public Enum ViewStateLocation
        '''<summary>ViewState is stored in the Page.</summary>
        Page
        '''<summary>ViewState is stored in the Session.</summary>
        Session
        '''<summary>ViewState is stored in the Cache.</summary>
        Cache
        '''<summary>ViewState is stored in a temporary File.</summary>
        File
    End Enum

    ' Triggers

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Event that triggers just before deciding the PostBackMode (GET or POST) 
    '''   during the PageStatePersister-triggered loading life cycle.
    ''' </summary>
    ''' <remarks>
    '''   This event is necessary to avoid EnableViewState errors 
    '''   coming from the Xml Parser from trying
    '''   to load the PageState from the Page into EnableViewState's
    '''   viewstate key.
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    Public Event DeterminingPostBackMode(
        sender As Object,
        e As BaseClasses.Web.UI.ViewState.DeterminingPostBackModeEventArgs)

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Event that triggers just before the ViewState is loaded during the 
    '''   PageStatePersister-triggered loading life cycle.
    ''' </summary>
    ''' <remarks>
    '''   This event is optional to avoid EnableViewState errors coming from the Xml Parser
    '''   from trying to load the PageState from the Page into EnableViewState's
    '''   viewstate key.  However, it could also be used to preload some parsed
    '''   ViewState from cache in a homebrew solution.
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    Public Event LoadingPageStateFromPersistenceMedium(
        sender As Object,
        e As BaseClasses.Web.UI.ViewState.LoadingPageStateFromPersistenceMediumEventArgs)

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Event that triggers right after the ViewState is loaded during the 
    '''   PageStatePersister-triggered loading life cycle.
    ''' </summary>
    ''' <remarks>
    '''   This event is optional.
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    Public Event LoadedPageStateFromPersistenceMedium(
        sender As Object,
        e As BaseClasses.Web.UI.ViewState.LoadedPageStateFromPersistenceMediumEventArgs)

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Event that triggers just before the ViewState is saved during the 
    '''   PageStatePersister-triggered saving life cycle.
    ''' </summary>
    ''' <remarks>
    '''   This event is optional.
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    Public Event SavingPageStateToPersistenceMedium(
        sender As Object,
        e As BaseClasses.Web.UI.ViewState.SavingPageStateToPersistenceMediumEventArgs)

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Event that triggers just after the ViewState is saved during the 
    '''   PageStatePersister-triggered saving life cycle.
    ''' </summary>
    ''' <remarks>
    '''   This event is optional.
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    Public Event SavedPageStateToPersistenceMedium(
        sender As Object,
        e As BaseClasses.Web.UI.ViewState.SavedPageStateToPersistenceMediumEventArgs)

    ' Handlers

    <CLSCompliant(False)>
    Public _refreshState As Boolean = True
    <CLSCompliant(False)>
    Public _isPageRefresh As Boolean = False
    <CLSCompliant(False)>
    Public _pgVarName As String = ""

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Begins the registration of the ViewState event handlers to load and save pages using the 
    '''   re-request technique.
    ''' </summary>
    ''' <remarks>
    '''   This method is called from this page's constructor.
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    Protected Overridable Sub RegisterViewStateEventHandlers()
        RegisterViewStateEventHandlers_ReRequest()
    End Sub

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Registers the ViewState event handlers to load and save pages using the 
    '''   re-request technique.
    ''' </summary>
    ''' <remarks>
    '''   This method can be called from OnInitComplete as follows:
    '''       Protected Overrides Sub OnInitComplete(ByVal e As System.EventArgs)
    '''           MyBase.OnInitComplete(e)
    '''           Me.RegisterViewStateEventHandlers_ReRequest()
    '''       End Sub
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    Protected Overridable Sub RegisterViewStateEventHandlers_ReRequest()
        AddHandler LoadingPageStateFromPersistenceMedium, AddressOf Page_LoadingPageStateFromPersistenceMedium_ReRequest
        AddHandler SavedPageStateToPersistenceMedium, AddressOf Page_SavedPageStateToPersistenceMedium_ReRequest
    End Sub

    Protected Overridable Sub Page_LoadingPageStateFromPersistenceMedium_ReRequest(
            sender As Object,
            e As BaseClasses.Web.UI.ViewState.LoadingPageStateFromPersistenceMediumEventArgs)
        Dim currentPage As BasePage = DirectCast(sender, BasePage)
        Dim defaultKey As String = ViewStateUtils.GetDefaultKey(currentPage.Session, currentPage.Request.Url)
        Dim viewState As Object = ViewStateUtils.LoadViewStateFromCache(currentPage, defaultKey)
        If Not IsNothing(viewState) Then
            e.ViewState = viewState
            e.Cancel = True
        End If
    End Sub

    Protected Overridable Sub Page_SavedPageStateToPersistenceMedium_ReRequest(
            sender As Object,
            e As BaseClasses.Web.UI.ViewState.SavedPageStateToPersistenceMediumEventArgs)
        Dim currentPage As BasePage = DirectCast(sender, BasePage)
        If Not currentPage.IsSessionValid Then
            Return
        End If
        Dim defaultKey As String = ViewStateUtils.GetDefaultKey(currentPage.Session, currentPage.Request.Url)
        ViewStateUtils.SaveViewStateToCache(e.ViewState, currentPage, defaultKey)
    End Sub

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Registers the ViewState event handlers to load and save pages stored in the Cache.
    ''' </summary>
    ''' <remarks>
    '''   This method can be called from OnInitComplete as follows:
    '''       Protected Overrides Sub OnInitComplete(ByVal e As System.EventArgs)
    '''           MyBase.OnInitComplete(e)
    '''           Me.RegisterViewStateEventHandlers_StoredInCache()
    '''       End Sub
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    Protected Overridable Sub RegisterViewStateEventHandlers_StoredInCache()
        AddHandler DeterminingPostBackMode, AddressOf Page_DeterminingPostBackMode_StoredInCache
        AddHandler LoadingPageStateFromPersistenceMedium, AddressOf Page_LoadingPageStateFromPersistenceMedium_StoredInCache
        AddHandler SavingPageStateToPersistenceMedium, AddressOf Page_SavingPageStateToPersistenceMedium_StoredInCache
    End Sub

    Protected Overridable Sub Page_DeterminingPostBackMode_StoredInCache(
            sender As Object,
            e As BaseClasses.Web.UI.ViewState.DeterminingPostBackModeEventArgs)
        ' Decide postback mode (POST or GET) based on the existence of a viewstate key on a POST request
        If Me.Request.RequestType = "GET" Then
            ' Ignore this handler for GET requests because the existence of a ViewStateKey does not necessarily mean the postback mode is POST.
        Else
            Dim currentPage As BasePage = DirectCast(sender, BasePage)
            Dim viewStateKey As String = ViewStateUtils.GetViewStateKeyFormFieldValue(currentPage)
            Dim viewState As Object = ViewStateUtils.LoadViewStateFromCache(currentPage, viewStateKey)
            If IsNothing(viewState) Then
                ' No need to continue trying to load the page's viewstate from the cache if there is nothing in the cache.
                e.Output = currentPage.Request.QueryString
                e.Cancel = True
            End If
        End If
    End Sub

    Protected Overridable Sub Page_LoadingPageStateFromPersistenceMedium_StoredInCache(
            sender As Object,
            e As BaseClasses.Web.UI.ViewState.LoadingPageStateFromPersistenceMediumEventArgs)
        Dim currentPage As BasePage = DirectCast(sender, BasePage)
        Dim viewStateKey As String = ViewStateUtils.GetViewStateKeyFormFieldValue(currentPage)
        Dim viewState As Object = ViewStateUtils.LoadViewStateFromCache(currentPage, viewStateKey)
        If Not IsNothing(viewState) Then
            e.ViewState = viewState
            e.Cancel = True
        End If
    End Sub

    Protected Overridable Sub Page_SavingPageStateToPersistenceMedium_StoredInCache(
            sender As Object,
            e As BaseClasses.Web.UI.ViewState.SavingPageStateToPersistenceMediumEventArgs)
        Dim currentPage As BasePage = DirectCast(sender, BasePage)
        If Not currentPage.IsSessionValid Then
            Return
        End If
        Dim viewStateKey As String = ViewStateUtils.SaveViewStateToCache(e.ViewState, currentPage)
        ViewStateUtils.SetViewStateKeyFormFieldValue(currentPage, viewStateKey)
        e.Cancel = True
    End Sub

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Registers the ViewState event handlers to load and save pages stored in the Session.
    ''' </summary>
    ''' <remarks>
    '''   This method can be called from OnInitComplete as follows:
    '''       Protected Overrides Sub OnInitComplete(ByVal e As System.EventArgs)
    '''           MyBase.OnInitComplete(e)
    '''           Me.RegisterViewStateEventHandlers_StoredInSession()
    '''       End Sub
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    Protected Overridable Sub RegisterViewStateEventHandlers_StoredInSession()
        AddHandler DeterminingPostBackMode, AddressOf Page_DeterminingPostBackMode_StoredInSession
        AddHandler LoadingPageStateFromPersistenceMedium, AddressOf Page_LoadingPageStateFromPersistenceMedium_StoredInSession
        AddHandler SavingPageStateToPersistenceMedium, AddressOf Page_SavingPageStateToPersistenceMedium_StoredInSession
    End Sub

    Protected Overridable Sub Page_DeterminingPostBackMode_StoredInSession(
            sender As Object,
            e As BaseClasses.Web.UI.ViewState.DeterminingPostBackModeEventArgs)
        ' Decide postback mode (POST or GET) based on the existence of a viewstate key on a POST request
        If Me.Request.RequestType = "GET" Then
            ' Ignore this handler for GET requests because the existence of a ViewStateKey does not necessarily mean the postback mode is POST.
        Else
            Dim currentPage As BasePage = DirectCast(sender, BasePage)
            Dim viewStateKey As String = ViewStateUtils.GetViewStateKeyFormFieldValue(currentPage)
            Dim viewState As Object = ViewStateUtils.LoadViewStateFromSession(currentPage, viewStateKey)
            If IsNothing(viewState) Then
                ' No need to continue trying to load the page's viewstate from the session if there is nothing in the session.
                e.Output = currentPage.Request.QueryString
                e.Cancel = True
            End If
        End If
    End Sub

    Protected Overridable Sub Page_LoadingPageStateFromPersistenceMedium_StoredInSession(
            sender As Object,
            e As BaseClasses.Web.UI.ViewState.LoadingPageStateFromPersistenceMediumEventArgs)
        Dim currentPage As BasePage = DirectCast(sender, BasePage)
        Dim viewStateKey As String = ViewStateUtils.GetViewStateKeyFormFieldValue(currentPage)
        Dim viewState As Object = ViewStateUtils.LoadViewStateFromSession(currentPage, viewStateKey)
        If Not IsNothing(viewState) Then
            e.ViewState = viewState
            e.Cancel = True
        End If
    End Sub

    Protected Overridable Sub Page_SavingPageStateToPersistenceMedium_StoredInSession(
            sender As Object,
            e As BaseClasses.Web.UI.ViewState.SavingPageStateToPersistenceMediumEventArgs)
        Dim currentPage As BasePage = DirectCast(sender, BasePage)
        If Not currentPage.IsSessionValid Then
            Return
        End If
        Dim viewStateKey As String = ViewStateUtils.SaveViewStateToSession(e.ViewState, currentPage)
        ViewStateUtils.SetViewStateKeyFormFieldValue(currentPage, viewStateKey)
        e.Cancel = True
    End Sub

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Registers the ViewState event handlers to load and save pages stored in a temporary File.
    ''' </summary>
    ''' <remarks>
    '''   This method can be called from OnInitComplete as follows:
    '''       Protected Overrides Sub OnInitComplete(ByVal e As System.EventArgs)
    '''           MyBase.OnInitComplete(e)
    '''           Me.RegisterViewStateEventHandlers_StoredInTempFile()
    '''       End Sub
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    Protected Overridable Sub RegisterViewStateEventHandlers_StoredInTempFile()
        AddHandler DeterminingPostBackMode, AddressOf Page_DeterminingPostBackMode_StoredInTempFile
        AddHandler LoadingPageStateFromPersistenceMedium, AddressOf Page_LoadingPageStateFromPersistenceMedium_StoredInTempFile
        AddHandler SavingPageStateToPersistenceMedium, AddressOf Page_SavingPageStateToPersistenceMedium_StoredInTempFile
    End Sub

    Protected Overridable Sub Page_DeterminingPostBackMode_StoredInTempFile(
            sender As Object,
            e As BaseClasses.Web.UI.ViewState.DeterminingPostBackModeEventArgs)
        ' Decide postback mode (POST or GET) based on the existence of a viewstate key on a POST request
        If Me.Request.RequestType = "GET" Then
            ' Ignore this handler for GET requests because the existence of a ViewStateKey does not necessarily mean the postback mode is POST.
        Else
            Dim currentPage As BasePage = DirectCast(sender, BasePage)
            Dim viewStateKey As String = ViewStateUtils.GetViewStateKeyFormFieldValue(currentPage)
            Dim viewState As Object = ViewStateUtils.LoadViewStateFromFile(viewStateKey)
            If IsNothing(viewState) Then
                ' No need to continue trying to load the page's viewstate from the file if there is nothing in the file.
                e.Output = currentPage.Request.QueryString
                e.Cancel = True
            End If
        End If
    End Sub

    Protected Overridable Sub Page_LoadingPageStateFromPersistenceMedium_StoredInTempFile(
            sender As Object,
            e As BaseClasses.Web.UI.ViewState.LoadingPageStateFromPersistenceMediumEventArgs)
        Dim currentPage As BasePage = DirectCast(sender, BasePage)
        Dim viewStateKey As String = ViewStateUtils.GetViewStateKeyFormFieldValue(currentPage)
        Dim viewState As Object = ViewStateUtils.LoadViewStateFromFile(viewStateKey)
        If Not IsNothing(viewState) Then
            e.ViewState = viewState
            e.Cancel = True
        End If
    End Sub

    Protected Overridable Sub Page_SavingPageStateToPersistenceMedium_StoredInTempFile(
            sender As Object,
            e As BaseClasses.Web.UI.ViewState.SavingPageStateToPersistenceMediumEventArgs)
        Dim currentPage As BasePage = DirectCast(sender, BasePage)
        If Not currentPage.IsSessionValid Then
            Return
        End If
        Dim viewStateKey As String = ViewStateUtils.SaveViewStateToTempFile(e.ViewState)
        ViewStateUtils.SetViewStateKeyFormFieldValue(currentPage, viewStateKey)
        e.Cancel = True
    End Sub

#End Region

#Region "Empty Overrides - Those that call the 'OnXXXPageStateXXX' Methods"

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Overrides <see cref="System.Web.UI.Page.LoadPageStateFromPersistenceMedium" /> 
    '''   to call <see cref="BaseClasses.Web.UI.BasePage.OnLoadPageStateFromPersistenceMedium" /> 
    '''   which allows for a bubbling-up of the load ViewState call.
    ''' </summary>
    ''' <remarks>
    '''   This method replaces the default PageStatePersister load paradigm with a new PageStatePersister
    '''   so long as the triggered event handlers handle or cancel the methods.  
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    Protected Overrides Function LoadPageStateFromPersistenceMedium() As Object
        Dim args As New BaseClasses.Web.UI.ViewState.LoadingPageStateFromPersistenceMediumEventArgs(False, Nothing)
        RaiseEvent LoadingPageStateFromPersistenceMedium(Me, args)
        Dim viewState As Object = If(args.Cancel, args.ViewState, OnLoadPageStateFromPersistenceMedium())
        RaiseEvent LoadedPageStateFromPersistenceMedium(Me, New BaseClasses.Web.UI.ViewState.LoadedPageStateFromPersistenceMediumEventArgs(viewState))
        Return viewState
    End Function

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Overrides <see cref="System.Web.UI.Page.SavePageStateToPersistenceMedium" /> 
    '''   to call <see cref="BaseClasses.Web.UI.BasePage.OnSavePageStateToPersistenceMedium" /> 
    '''   which allows for a bubbling-up of the save ViewState call.
    ''' </summary>
    ''' <remarks>
    '''   This method replaces the default PageStatePersister save paradigm with a new PageStatePersister
    '''   so long as the triggered event handlers handle or cancel the methods.  
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    Protected Overrides Sub SavePageStateToPersistenceMedium(viewState As Object)
        Dim args As New BaseClasses.Web.UI.ViewState.SavingPageStateToPersistenceMediumEventArgs(False, viewState)
        RaiseEvent SavingPageStateToPersistenceMedium(Me, args)
        If Not args.Cancel Then OnSavePageStateToPersistenceMedium(viewState)
        RaiseEvent SavedPageStateToPersistenceMedium(Me, New BaseClasses.Web.UI.ViewState.SavedPageStateToPersistenceMediumEventArgs(viewState))
    End Sub

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Overrides <see cref="System.Web.UI.Page.DeterminePostBackMode" /> 
    '''   to call <see cref="BaseClasses.Web.UI.BasePage.OnDeterminePostBackMode" /> 
    '''   which allows for a bubbling-up of PostBackMode query.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    Protected Overrides Function DeterminePostBackMode() As System.Collections.Specialized.NameValueCollection
        Dim args As New BaseClasses.Web.UI.ViewState.DeterminingPostBackModeEventArgs(False, Nothing)
        RaiseEvent DeterminingPostBackMode(Me, args)
        If args.Cancel Then
            Return args.Output
        Else
            Return OnDeterminePostBackMode()
        End If
    End Function

#End Region

#Region "Overridable Methods for the ReRequests Technique (And Some Not ReRequests)"

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Bubbles up the <see cref="System.Web.UI.Page.DeterminePostBackMode" /> call 
    '''   for the <see cref="System.Web.UI.Page.LoadPageStateFromPersistenceMedium" /> call.
    ''' </summary>
    ''' <remarks>
    '''   Cannot continue until PostBackMode is known.  However, PostBackMode can only
    '''   be known by overriding the default PostBackMode function and preloading it.
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    Protected Overridable Function OnDeterminePostBackMode() As System.Collections.Specialized.NameValueCollection
        Return MyBase.DeterminePostBackMode()
    End Function

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Looks up the ViewStateLocation settings in the Web.Config and returns the
    '''   associated enumerated value.
    ''' </summary>
    ''' <remarks>
    '''   Should be defined at the top of every system in Web.Config:
    '''   
    '''     <add key="ViewStateLocation" value="Page" />
    '''     <add key="ViewStateLocation" value="Session" />
    '''     <add key="ViewStateLocation" value="Cache" />
    '''     <add key="ViewStateLocation" value="File" />
    '''     
    '''   If not defined, the default setting is to store ViewState in the Page.
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    Protected Overridable Function GetViewStateLocation() As ViewStateLocation
        Dim Storage As String =
            ApplicationSettings.Current.GetAppSetting(ApplicationSettings.ConfigurationKey.ViewStateLocation)
        If Not IsNothing(Storage) AndAlso Storage <> "" Then
            Try
                Return CType(System.Enum.Parse(GetType(ViewStateLocation), Storage, True), ViewStateLocation)
            Catch ex As Exception
                Return ViewStateLocation.Page
            End Try
        Else
            Return ViewStateLocation.Page
        End If
    End Function

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Bubbles up the <see cref="System.Web.UI.Page.LoadPageStateFromPersistenceMedium" /> 
    '''   call so that controllers can choose to handle it (or not) using this system's
    '''   default ViewState persister.
    ''' </summary>
    ''' <remarks>
    '''   This replaces the original <see cref="System.Web.UI.Page.LoadPageStateFromPersistenceMedium" /> 
    '''   call and will by default call the Base call if no controller handles it.
    '''   
    '''   This method refrains from calling the Base method until all subscribers of
    '''   the bubbled-up event have their chance.  This method then subscribes 
    '''   to the event first to act as the default in case a controller does not
    '''   handle it.
    '''   
    '''   Once the deferred Base call is made, an implementing controller has the
    '''   chance to override the default container handling strategy by calling
    '''   e.Cancel = True in its event handler.
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    Protected Overridable Function OnLoadPageStateFromPersistenceMedium() As Object
        ' Key Value Pairs
        ' BasePage.ViewStateKey - Only needed in POST back or GET partial RTs

        Dim strViewStateKeyFromQueryString As String

        Select Case GetViewStateLocation()
            Case ViewStateLocation.Page
                Return MyBase.LoadPageStateFromPersistenceMedium()
            Case ViewStateLocation.Session
                strViewStateKeyFromQueryString = ViewStateUtils.GetViewStateKeyFormFieldValue(Me)
                If Not IsNothing(strViewStateKeyFromQueryString) AndAlso strViewStateKeyFromQueryString <> "" Then
                    Return ViewStateUtils.LoadViewStateFromSession(Me, strViewStateKeyFromQueryString)
                End If
            Case ViewStateLocation.Cache
                strViewStateKeyFromQueryString = ViewStateUtils.GetViewStateKeyFormFieldValue(Me)
                If Not IsNothing(strViewStateKeyFromQueryString) AndAlso strViewStateKeyFromQueryString <> "" Then
                    Return ViewStateUtils.LoadViewStateFromCache(Me, strViewStateKeyFromQueryString)
                End If
            Case ViewStateLocation.File
                strViewStateKeyFromQueryString = ViewStateUtils.GetViewStateKeyFormFieldValue(Me)
                If Not IsNothing(strViewStateKeyFromQueryString) AndAlso strViewStateKeyFromQueryString <> "" Then
                    Return ViewStateUtils.LoadViewStateFromFile(strViewStateKeyFromQueryString)
                End If
        End Select
        Return Nothing
    End Function

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Bubbles up the <see cref="System.Web.UI.Page.SavePageStateToPersistenceMedium" /> 
    '''   call so that controllers can choose to handle it (or not) using this system's
    '''   default ViewState persister.
    ''' </summary>
    ''' <remarks>
    '''   This replaces the original <see cref="System.Web.UI.Page.SavePageStateToPersistenceMedium" /> 
    '''   call and will by default call the Base call if no controller handles it.
    '''   
    '''   This method refrains from calling the Base method until all subscribers of
    '''   the bubbled-up event have their chance.  This method then subscribes 
    '''   to the event first to act as the default in case a controller does not
    '''   handle it.
    '''   
    '''   Once the deferred Base call is made, an implementing controller has the
    '''   chance to override the default container handling strategy by calling
    '''   e.Cancel = True in its event handler.
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    Protected Overridable Sub OnSavePageStateToPersistenceMedium(viewState As Object)
        Select Case GetViewStateLocation()
            Case ViewStateLocation.Page
                MyBase.SavePageStateToPersistenceMedium(viewState)
            Case ViewStateLocation.Session
                Dim strViewStateKey As String = ViewStateUtils.SaveViewStateToSession(viewState, Me)
                ViewStateUtils.SetViewStateKeyFormFieldValue(Me, strViewStateKey)
            Case ViewStateLocation.Cache
                Dim strViewStateKey As String = ViewStateUtils.SaveViewStateToCache(viewState, Me)
                ViewStateUtils.SetViewStateKeyFormFieldValue(Me, strViewStateKey)
            Case ViewStateLocation.File
                Dim strViewStateKey = ViewStateUtils.SaveViewStateToTempFile(viewState)
                ViewStateUtils.SetViewStateKeyFormFieldValue(Me, strViewStateKey)
        End Select
    End Sub

#End Region

#Region "Old Obsolete Methods - Examples of Code Re-organization"

    ' Methods that have been replaced with more precise methods
    ' The [Obsolete] flags leave these methods temporarily for Backwards Compatibility
    ' They should be removed on the final revision or certified if their existence is desired



#Region "ViewState Pluggability"


    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Returns the ViewState object from the PageStatePersister->Page Default Persistence Management.
    ''' </summary>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------------------
    <Obsolete("Use OnLoadPageStateFromPersistenceMedium() instead.", False)>
    Protected Function LoadPageStateFromDefaultPersistenceMedium() As Object
        Return OnLoadPageStateFromPersistenceMedium()
    End Function

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Sets the ViewState object to the PageStatePersister->Page Default Persistence Management.
    ''' </summary>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------------------
    <Obsolete("Use OnSavePageStateToPersistenceMedium() instead.", False)>
    Protected Sub SavePageStateToDefaultPersistenceMedium(viewState As Object)
        OnSavePageStateToPersistenceMedium(viewState)
    End Sub

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Deserializes a file stream into a viewstate object.
    ''' </summary>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------------------
    <Obsolete("Use BaseClasses.Web.UI.ViewState.ViewStateUtils.LoadViewStateFromFile() instead.", False)>
    Protected Overridable Function LoadPageStateFromFile(filepath As String) As Object
        Return ViewStateUtils.LoadViewStateFromFile(filepath)
    End Function

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Serializes a viewstate object into a file stream.
    ''' </summary>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------------------
    <Obsolete("Use BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveViewStateToFile() instead.", False)>
    Protected Overridable Sub SavePageStateToFile(viewState As Object, filepath As String)
        ViewStateUtils.SaveViewStateToFile(viewState, filepath)
    End Sub

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''  Deserializes a state string into a viewstate object.
    ''' </summary>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------------------
    <Obsolete("Use BaseClasses.Web.UI.ViewState.ViewStateUtils.DeserializeViewStateFromString() instead.", False)>
    Protected Overridable Function LoadPageStateFromString(stateString As String) As Object
        Return ViewStateUtils.DeserializeViewStateFromString(stateString)
    End Function

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''  Serializes a viewstate object into a state string.
    ''' </summary>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------------------
    <Obsolete("Use BaseClasses.Web.UI.ViewState.ViewStateUtils.SerializeViewStateToString() instead.", False)>
    Protected Overridable Function SavePageStateToString(viewState As Object) As String
        Return ViewStateUtils.SerializeViewStateToString(viewState)
    End Function

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Retrieves the ViewState object from the cache.
    ''' </summary>
    ''' <remarks>
    '''   Do not call this method from a handler of the PageStatePersister->Page Default
    '''   Persistence Management.  Doing so will create an endless call loop.
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    <Obsolete("Use BaseClasses.Web.UI.ViewState.ViewStateUtils.LoadViewStateFromCache() instead.", False)>
    Protected Overridable Function LoadPageStateFromCache() As Object
        Dim cacheKey As String = ViewStateUtils.GetDefaultKey(Me.Session, Me.Request.Url)
        Return ViewStateUtils.LoadViewStateFromCache(Me, cacheKey)
    End Function

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Stores the ViewState object from the cache.
    ''' </summary>
    ''' <remarks>
    '''   Do not call this method from a handler of the PageStatePersister->Page Default
    '''   Persistence Management.  Doing so will create an endless call loop.
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    <Obsolete("Use BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveViewStateToCache() instead.", False)>
    Protected Overridable Sub SavePageStateToCache(viewState As Object)
        Dim cacheKey As String = ViewStateUtils.GetDefaultKey(Me.Session, Me.Request.Url)
        ViewStateUtils.SaveViewStateToCache(viewState, Me, cacheKey)
    End Sub

    <Obsolete("Use BaseClasses.Web.UI.ViewState.ViewStateUtils.GetDefaultKey() instead.", False)>
    Private Function GetCachedPageStateCacheKey() As String
        If Not Me.IsSessionValid Then
            Return Nothing
        End If
        Return ViewStateUtils.GetDefaultKey(Me.Session, Me.Request.Url)
    End Function

#End Region

#End Region

    Protected Overridable Sub LogUnhandledException(e As Exception)

        If Not IsNothing(e) Then
            Dim EMessage As String = "Unhandled exception in page.{0}Page: {1}.{0}URL: {2}.{0}Details:{0}{3}"

            Utils.MiscUtils.LogApplicationEvent(
                String.Format(EMessage, vbNewLine, Me.Request.CurrentExecutionFilePath, Me.Request.Url, e.ToString()),
                EventLogEntryType.Warning, False)
        End If

    End Sub

    ''' ---------------------------------------------------------------------------------
    ''' <summary>
    '''   Loads data access settings values from the query string substituting in any
    '''   values that already exist in the cached data access settings structure.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------
    Protected Overridable Sub LoadDataAccessSettings()
        Dim QS_Key, QS_Value As String
        For Each QS_Key In Request.QueryString.Keys
            If Len(QS_Key) > 0 Then
                QS_Value = Request.QueryString(QS_Key)
                Me.SystemUtils.SetDataAccessSettingsParameterValue(QS_Key, QS_Value)
            End If
        Next
    End Sub

    Protected Overrides Sub OnError(e As System.EventArgs)

        Dim currentErr As Exception = Server.GetLastError()

        LogUnhandledException(currentErr)

        MyBase.OnError(e)

    End Sub

    Friend Shared Sub RegisterLoadViewStateExceptionAlert(c As Control, e As Exception)
        Dim Msg As String

        Msg = "Unhandled exception while loading a control's ViewState.{0}Control.UniqueID: {4}.{0}Page: {1}.{0}URL: {2}.{0}Details:{0}{3}"
        Msg = String.Format(Msg, vbNewLine, c.Page.Request.CurrentExecutionFilePath, c.Page.Request.Url, e.ToString(),
                            c.UniqueID)

        MiscUtils.LogApplicationEvent(Msg, EventLogEntryType.Warning, False)

        Dim AlertMessage As String
        If Len(e.Message) > 0 AndAlso e.Message.EndsWith(".", StringComparison.InvariantCulture) Then
            AlertMessage = e.Message
        Else
            AlertMessage = e.ToString()
        End If
        MiscUtils.RegisterJScriptAlert(c, c.UniqueID & "ButtonClickErrorAlert",
                                       String.Format(
                                           "An error occurred while loading the '{1}' control's ViewState data:{0}{2}",
                                           vbNewLine, c.UniqueID, AlertMessage))
    End Sub

    Public Overridable Function GetUrlParam(ByVal paramName As String) As String

        Return NetUtils.GetUrlParam(Me, paramName, True)

    End Function

    Public Overridable Function GetUrlParam(ByVal paramName As String, showAlertIfMissing As Boolean) As String

        Return NetUtils.GetUrlParam(Me, paramName, showAlertIfMissing)

    End Function

    Public Overridable Sub AttachFile(ByVal fileName As String, ByVal fileContent As String)
        NetUtils.WriteResponseAttachment(Response, fileName, fileContent)
    End Sub

    Public Overridable Sub AttachTextFile(ByVal fileName As String, ByVal fileContent As String)
        NetUtils.WriteResponseTextAttachment(Response, fileName, fileContent)
    End Sub

    Public Overridable Sub AttachBinaryFile(ByVal fileName As String, ByVal fileContent As Byte(), ByVal offset As Integer)
        NetUtils.WriteResponseBinaryAttachment(Response, fileName, fileContent, offset, True)
    End Sub

    ''' <summary>
    ''' Efficient fetching of display field related to record values which need to be displayed
    ''' </summary>
    ''' <param name="col">Column instance of which display value needs to be retrieved. Must be an Fkey column</param>
    ''' <param name="recs">Records which would be displayed. Array is used because this is usuall how BaseRecord arrays loaded by ORM browse function come. </param>
    ''' <remarks>Do not instantiate by hand. rec array should come from GetRecordList method of BaseTable and contain all the records which would be displayed</remarks>
    Public Sub PregetDfkaRecords(ByVal col As Data.BaseColumn, ByVal recs As Data.BaseRecord())
        If col Is Nothing Then Return

        If Not col.IsApplyDisplayAs Then Return

        Dim i As Integer
        Dim NewList(recs.Length) As String
        Dim rec As Data.BaseRecord

        i = 0
        For Each rec In recs
            NewList(i) = rec.GetValue(col).ToString
            i += 1
        Next
        If NewList.Length > 0 Then PregetDfkaRecords(col, NewList)
    End Sub

    ''' <summary>
    ''' Efficient fetching of display field related to record values which need to be displayed
    ''' </summary>
    ''' <param name="col">Column instance of which display value needs to be retrieved. Must be an Fkey column</param>
    ''' <param name="vals">Primary table keys for which the display data needs to be loaded. Can be the list of selected values for a single value Fkey</param>
    ''' <remarks>Values are passed by string key</remarks>
    Public Sub PregetDfkaRecords(ByVal col As Data.BaseColumn, ByVal vals() As String)
        If col Is Nothing Then Return

        If Not col.IsApplyDisplayAs Then Return

        If vals.Length > 1 AndAlso col.TableDefinition.IsExpandableNonCompositeForeignKey(col) Then
            Try
                Dim fkey As Data.ForeignKey = col.TableDefinition.GetExpandableNonCompositeForeignKey(col)
                Dim pkeycolname = fkey.GetPrimaryKeyColumnName(col)
                Dim FilterArrayList As New ArrayList(50)
                Dim pfkey_table = fkey.PrimaryKeyTableDefinition.CreateBaseTable
                For Each val As String In vals
                    If Len(val) > 0 Then
                        Dim KV As New Data.KeyValue
                        KV.AddElement(pkeycolname, val)
                        FilterArrayList.Add(KV)
                        If FilterArrayList.Count >= 50 Then
                            Dim kvl() As Data.KeyValue = CType(FilterArrayList.ToArray(GetType(Data.KeyValue)), Data.KeyValue())
                            Dim dumfilter As Data.BaseFilter
                            Dim ds = pfkey_table.GetRecordList(kvl, dumfilter, Nothing, Nothing, Nothing, 0, kvl.Length, 0)
                            'this reocrd are prefetced in cache and this ds can be discarded, but load is assumed anyway
                            FilterArrayList.Clear()
                        End If
                    End If
                Next
                If FilterArrayList.Count > 1 Then
                    Dim kvl() As Data.KeyValue = CType(FilterArrayList.ToArray(GetType(Data.KeyValue)), Data.KeyValue())
                    Dim dumfilter As Data.BaseFilter
                    Dim ds = pfkey_table.GetRecordList(kvl, dumfilter, Nothing, Nothing, Nothing, 0, kvl.Length, 0)
                    'this reocrd are prefetced in cache and this ds can be discarded, but load is assumed anyway
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End If
    End Sub

    Protected Overrides Sub LoadViewState(savedState As Object)
        If Not Me.EnableViewState Then
            MyBase.LoadViewState(savedState)
        Else
            Dim PageState As Object() = DirectCast(savedState, Object())
            MyBase.LoadViewState(PageState(0))

            If _pgVarName = "" Then
                Dim varName As String = ""
                If Me.Page.ClientQueryString <> "" Then
                    varName = Request.Path & "?" & Me.Page.ClientQueryString
                Else
                    varName = Request.Path
                End If
                _pgVarName = varName & "__IsPageRefresh"
            End If
            Dim isPageRefresh As Boolean = Boolean.Parse(PageState(1))

            If isPageRefresh = CType(Session(_pgVarName & " AllState(1)"), Boolean) Then
                _refreshState = Boolean.Parse(PageState(1))
            Else
                _refreshState = CType(Session(_pgVarName & " AllState(1)"), Boolean)
            End If
            Dim prevpagestate As Boolean = CBool(Session(_pgVarName))
            _isPageRefresh = CBool(_refreshState = prevpagestate)
        End If
    End Sub

    Protected Overrides Function SaveViewState() As Object
        If Not Me.EnableViewState Then
            Return MyBase.SaveViewState()
        End If
        If _pgVarName = "" Then
            Dim varName As String = ""
            If Me.Page.ClientQueryString <> "" Then
                varName = Request.Path & "?" & Me.Page.ClientQueryString
            Else
                varName = Request.Path
            End If
            _pgVarName = varName & "__IsPageRefresh"
        End If
        Dim RefreshStatePage As Boolean = Not _refreshState
        Session(_pgVarName) = _refreshState
        Dim PageState As Object() = New Object(2) {}
        PageState(0) = MyBase.SaveViewState()
        PageState(1) = RefreshStatePage
        Session(_pgVarName & " AllState(1)") = PageState(1)
        Return PageState
    End Function

#Region "Events, redirects and rebinding"

    ''' <summary>
    ''' Registers each event producer of the page with the consumers its Consumers property
    ''' names, before the postback events are raised.
    ''' </summary>
    Protected Overridable Sub Page_Load_RegisterEventConsumers(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        RegisterEventConsumers(Me)
    End Sub

    Private Sub RegisterEventConsumers(ByVal c As Control)
        For Each child As Control In c.Controls
            If TypeOf child Is IEventProducer Then
                CType(child, IEventProducer).RegisterEventConsumers()
            End If
            RegisterEventConsumers(child)
        Next
    End Sub

    ''' <summary>
    ''' True once Validate has run on this request.
    ''' </summary>
    Public ReadOnly Property IsValidated() As Boolean
        Get
            Return _IsValidated
        End Get
    End Property
    Private _IsValidated As Boolean = False

    Public Overrides Sub Validate()
        _IsValidated = True
        MyBase.Validate()
    End Sub

    ' Buttons validate through this overload, which on Mono does not go through Validate().
    Public Overrides Sub Validate(ByVal validationGroup As String)
        _IsValidated = True
        MyBase.Validate(validationGroup)
    End Sub

    ''' <summary>
    ''' Follows the redirect an event asks for: "back" and "backwithupdate" return to the previous
    ''' page, "close" and "closewindow" close the window, any other URL is redirected to. A URL
    ''' longer than 1800 characters is ignored. The {tokens} of the URL are first resolved by the
    ''' record or table control that is the default consumer of the event's source, if any.
    ''' </summary>
    Protected Friend Overridable Sub RedirectAfterEvent(ByVal args As ApplicationEventArgs)
        ModifyRedirectUrl(TryCast(MiscUtils.GetEventConsumerComponent(TryCast(args.EventSource, Control)), Control), args)
        Dim redirectUrl As String = args.RedirectUrl
        If IsNothing(redirectUrl) Then Return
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

    Private _modifyRedirectUrlInProgress As Boolean = False

    ''' <summary>
    ''' Resolves the {...} tokens of a redirect URL: positional tokens take the values of
    ''' RedirectArgument, then the record and table controls named in the tokens, and after them
    ''' the others, replace the tokens they own.
    ''' </summary>
    Public Overridable Sub ModifyRedirectUrl(ByVal args As ApplicationEventArgs)
        If _modifyRedirectUrlInProgress = True Then Exit Sub

        _modifyRedirectUrlInProgress = True
        Try
            If Not IsNothing(args) AndAlso Not IsNothing(args.RedirectUrl) AndAlso args.RedirectUrl.IndexOf("{"c) >= 0 Then

                If Len(args.RedirectArgument) > 0 Then
                    Dim paramValues() As String = Split(args.RedirectArgument, ",")
                    For parameterNumber As Integer = 0 To paramValues.Length - 1
                        args.RedirectUrl = args.RedirectUrl.Replace(
                            "{" & parameterNumber.ToString & "}", "{" & paramValues(parameterNumber) & "}")
                    Next
                    args.RedirectArgument = ""
                End If

                Dim namingContainerControls As New ArrayList
                Dim namedRecordControls As New Hashtable
                MiscUtils.FindContainedNamingContainers(Me, True, namingContainerControls)
                For Each item As Control In namingContainerControls
                    If TypeOf item Is RecordControl OrElse TypeOf item Is TableControl Then
                        namedRecordControls(item.UniqueID) = item
                    End If
                Next

                Dim named As New ArrayList
                Dim s As String = args.RedirectUrl
                While (s.IndexOf("{"c) >= 0) AndAlso (s.IndexOf("}"c) > 0) AndAlso (s.IndexOf("{"c) < s.IndexOf("}"c))
                    Dim nStart As Integer = s.IndexOf("{"c)
                    Dim nEnd As Integer = s.IndexOf("}"c)
                    Dim gotValue As String = s.Substring(nStart + 1, nEnd - nStart - 1)
                    s = s.Substring(nEnd + 1)

                    Dim sRecCntlName As String = Nothing
                    If gotValue.IndexOf(":") > 0 Then
                        sRecCntlName = gotValue.Substring(0, gotValue.IndexOf(":"))
                    End If

                    If Not IsNothing(sRecCntlName) _
                      AndAlso sRecCntlName.Length > 0 _
                      AndAlso StringUtils.InvariantLCase(sRecCntlName) <> StringUtils.InvariantLCase("NoUrlEncode") _
                      AndAlso Not BaseClasses.Data.BaseRecord.IsKnownExpressionPrefix(sRecCntlName) Then
                        If namedRecordControls.Contains(sRecCntlName) AndAlso Not named.Contains(sRecCntlName) Then
                            named.Add(sRecCntlName)
                        End If
                    End If
                End While

                For Each key As String In named
                    ModifyRedirectUrl(CType(namedRecordControls(key), Control), args)
                Next

                For Each item As Control In namingContainerControls
                    If Not named.Contains(item.UniqueID) Then
                        ModifyRedirectUrl(item, args)
                    End If
                Next
            End If
        Finally
            _modifyRedirectUrlInProgress = False
        End Try
    End Sub

    Private Sub ModifyRedirectUrl(ByVal item As Control, ByVal args As ApplicationEventArgs)
        If TypeOf item Is RecordControl Then
            CType(item, RecordControl).ModifyRedirectUrl(args)
        ElseIf TypeOf item Is TableControl Then
            CType(item, TableControl).ModifyRedirectUrl(args)
        End If
    End Sub

    ''' <summary>
    ''' True for a GET that asks (rpv=y or rpv=p) to reuse the page state cached for this session
    ''' and URL, when that state is still in the cache.
    ''' </summary>
    Protected Friend Overridable Function IsReRequest() As Boolean
        If Request.RequestType = "GET" AndAlso IsSessionValid Then
            Dim reuseViewState As String = Request.QueryString(ViewStateUtils.REUSE_VIEWSTATE_URL_PARAM)
            If reuseViewState = ViewStateUtils.REUSE_VIEWSTATE_YES OrElse reuseViewState = ViewStateUtils.REUSE_VIEWSTATE_PARTIAL Then
                Dim defaultKey As String = ViewStateUtils.GetDefaultKey(Session, Request.Url)
                If Not IsNothing(Cache.Get(defaultKey)) Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Binds again every control of the page that reloads its own data (IRebindableControl).
    ''' </summary>
    Public Overridable Sub ReDataBind()
        ReDataBind(Me)
    End Sub

    Protected Overridable Sub ReDataBind(ByVal c As Control)
        If Not IsNothing(c) Then
            If TypeOf c Is IRebindableControl Then
                c.DataBind()
            Else
                For Each cc As Control In c.Controls
                    ReDataBind(cc)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Calls the protected Page.SavePageViewState through reflection, to save the page state
    ''' before the page would.
    ''' </summary>
    Public Shared Sub Reflection_Invoke_SavePageViewState(ByVal p As System.Web.UI.Page)
        Try
            GetType(System.Web.UI.Page).InvokeMember("SavePageViewState",
                    Reflection.BindingFlags.DeclaredOnly Or
                    Reflection.BindingFlags.Instance Or
                    Reflection.BindingFlags.NonPublic Or
                    Reflection.BindingFlags.InvokeMethod,
                    Nothing, p, New [Object]() {})
        Catch ex As Exception
            Throw New Exception("Failed to invoke Page.SavePageViewState using reflection.", ex)
        End Try
    End Sub

#End Region

    Public ReadOnly Property IsPageRefresh As Boolean
        Get
            Return _isPageRefresh
        End Get
    End Property

End Class

End Namespace
