' Holds one process-wide settings object that reads the application's appSettings and
' connectionStrings configuration and turns it into typed values. The shared instance is built
' once, when the type is initialized. Its constructor reads the page URLs, the identity table
' name, LogEvents and the Restful values a single time, and puts the application root path, taken
' from the current HTTP request, in front of relative URLs. Switches such as AuthenticationType,
' RoleManagement, SecurityDisabled and DbCommandTimeout are read again on every access instead.
' Connection lookups parse the named connection string into a new DatabaseConnection on each call.
' The role management and SharePoint objects are created on first use and cached on the instance.
#If Not BASECLASSES_NO_SYSTEM_CONFIGURATION Then
Namespace BaseClasses.Configuration
#End If

    ''' <summary>
    ''' Summary of ApplicationSettings.
    ''' </summary>
    Public Class ApplicationSettings

        ''' <summary>
        ''' Each member's name is the appSettings key read for it, because GetAppSetting passes
        ''' key.ToString. Renaming a member therefore changes which configuration key is read.
        ''' </summary>
        <Serializable()> _
        Public Enum ConfigurationKey
            EmailFrom
            EmailServer
            WebServer
            FileCacheSize
            PrecompilePageFiles
            DefaultPageUrl
            SignInPageUrl
            SignedOutPageUrl
            ForbiddenPageUrl
            ErrorPageUrl
            UserIdentityTable
            LogEvents
            LogCommitExceptions
            LogDatabaseExceptions
            LogDatabaseCommands
            TraceDatabaseCommands
            TraceTransactionCache
            TraceDataAccessMethods
            RegenerateAll
            ApplicationName
            ApplicationNamespace
            ViewStateLocation
            MobileDefaultPageUrl
            MobileSignInPageUrl
            MobileSignedOutPageUrl
            MobileForbiddenPageUrl
            MobileUserAgents
            AuthenticationType
            RoleManagement
            SecurityDisabled
            SearchNestedGroups
            ADDomainControllers
            UseSQLCE
            RestfulEnabled
            RestfulHost
            DbCommandTimeout
            EncryptionKey
        End Enum

        ''' <summary>
        ''' Every caller shares this one instance, so a value assigned through any setter is seen by
        ''' all later callers in the process.
        ''' </summary>
        Private Shared _Current As ApplicationSettings = New ApplicationSettings

        Public Shared ReadOnly Property Current() As ApplicationSettings
            Get
                Return _Current
            End Get
        End Property

        ''' <summary>
        ''' The page URLs are fixed here, using whatever AppRootPath yields at construction time.
        ''' Assigning AppRootPath later does not change URLs already prefixed here; it only affects
        ''' defaults that a getter has not yet built.
        ''' </summary>
        Private Sub New()
            _DefaultPageUrl = AppendRootPathIfNecessary(Me.GetAppSetting(ConfigurationKey.DefaultPageUrl))
            _SignInPageUrl = AppendRootPathIfNecessary(Me.GetAppSetting(ConfigurationKey.SignInPageUrl))
            _SignedOutPageUrl = AppendRootPathIfNecessary(Me.GetAppSetting(ConfigurationKey.SignedOutPageUrl))
            _ForbiddenPageUrl = AppendRootPathIfNecessary(Me.GetAppSetting(ConfigurationKey.ForbiddenPageUrl))
            _ErrorPageUrl = AppendRootPathIfNecessary(Me.GetAppSetting(ConfigurationKey.ErrorPageUrl))
            _MobileDefaultPageUrl = AppendRootPathIfNecessary(Me.GetAppSetting(ConfigurationKey.MobileDefaultPageUrl))
            _MobileSignInPageUrl = AppendRootPathIfNecessary(Me.GetAppSetting(ConfigurationKey.MobileSignInPageUrl))
            _MobileSignedOutPageUrl = AppendRootPathIfNecessary(Me.GetAppSetting(ConfigurationKey.MobileSignedOutPageUrl))
            _MobileForbiddenPageUrl = AppendRootPathIfNecessary(Me.GetAppSetting(ConfigurationKey.MobileForbiddenPageUrl))
            _UserIdentityTable = Me.GetAppSetting(ConfigurationKey.UserIdentityTable)
            _LogEvents = Me.GetAppSetting(ConfigurationKey.LogEvents)
            _RestfulEnabled = IsTrue(Me.GetAppSetting(ConfigurationKey.RestfulEnabled))
            _RestfulHost = Me.GetAppSetting(ConfigurationKey.RestfulHost)
        End Sub

        ''' <summary>
        ''' A switch is on when its setting reads "true" in any case; missing or other text is off.
        ''' </summary>
        Private Shared Function IsTrue(ByVal value As String) As Boolean
            ' Trimming before the comparison means " TRUE " is on, while "1" or "yes" are off.
            Return Not IsNothing(value) AndAlso value.Trim().Equals("true", StringComparison.InvariantCultureIgnoreCase)
        End Function

        ''' <summary>
        ''' A missing setting stays Nothing, so the property getters can tell it apart and supply
        ''' their default page. An empty string is returned unchanged as "", and the getters then
        ''' keep it instead of using the default.
        ''' </summary>
        Private Function AppendRootPathIfNecessary(ByVal url As String) As String
            If (Not IsNothing(url)) AndAlso _
               (url.Length > 0) AndAlso _
               (Not BaseClasses.Utils.StringUtils.InvariantLCase(url).StartsWith("http:")) AndAlso _
               (Not url.StartsWith("/")) Then
                ' For example, a root of "/Shop/" and the value "Shared/Home.aspx" give
                ' "/Shop/Shared/Home.aspx". Values starting with "/" or "http:" (in any case) are
                ' not prefixed. If AppRootPath is Nothing, VB concatenation treats it as empty and
                ' the value stays relative.
                Return Me.AppRootPath & url
            Else
                Return url
            End If
        End Function

        Public Function GetAppSetting(ByVal key As ConfigurationKey) As String
            Return GetAppSetting(key.ToString)
        End Function

        ''' <summary>
        ''' A key that is absent from appSettings yields Nothing, and the callers in this class
        ''' treat Nothing as "not set".
        ''' </summary>
        Public Function GetAppSetting(ByVal key As String) As String
            Return System.Configuration.ConfigurationManager.AppSettings(key)
        End Function

        Private _AppRootPath As String

        Public Property AppRootPath() As String
            Get
                ' A failed lookup leaves the field Nothing rather than caching a failure, so the
                ' next access tries the request again.
                If IsNothing(_AppRootPath) Then
                    Try
                        ' Outside a request, HttpContext.Current is Nothing; the resulting
                        ' exception is caught and the root stays Nothing.
                        _AppRootPath = System.Web.HttpContext.Current.Request.ApplicationPath
                    Catch
                        _AppRootPath = Nothing
                    End Try
                    ' The trailing slash is required because AppendRootPathIfNecessary and the
                    ' default URLs join strings directly: "/Shop" becomes "/Shop/", and a root of
                    ' "/" is left as it is.
                    If Not IsNothing(_AppRootPath) AndAlso Not _AppRootPath.EndsWith("/") Then _AppRootPath &= "/"
                End If
                Return _AppRootPath
            End Get
            Set(ByVal Value As String)
                ' Assigning Nothing clears the cached root, so the next read derives it from the
                ' request again.
                If Not IsNothing(Value) AndAlso Not Value.EndsWith("/") Then Value &= "/"
                _AppRootPath = Value
            End Set
        End Property

        Private _DefaultPageUrl As String
        Public Property DefaultPageUrl() As String
            Get
                ' The default is built and cached on the first read, from the root known at that
                ' moment. A configured empty string is not Nothing, so it suppresses this default.
                If IsNothing(_DefaultPageUrl) Then _DefaultPageUrl = Me.AppRootPath & "Shared/Default.aspx"
                Return _DefaultPageUrl
            End Get
            Set(ByVal Value As String)
                _DefaultPageUrl = Value
            End Set
        End Property

        Private _SignInPageUrl As String
        Public Property SignInPageUrl() As String
            Get
                If IsNothing(_SignInPageUrl) Then _SignInPageUrl = Me.AppRootPath & "Shared/SignIn.aspx"
                Return _SignInPageUrl
            End Get
            Set(ByVal Value As String)
                _SignInPageUrl = Value
            End Set
        End Property

        Private _SignedOutPageUrl As String
        Public Property SignedOutPageUrl() As String
            Get
                If IsNothing(_SignedOutPageUrl) Then _SignedOutPageUrl = Me.AppRootPath & "Shared/SignOut.aspx"
                Return _SignedOutPageUrl
            End Get
            Set(ByVal Value As String)
                _SignedOutPageUrl = Value
            End Set
        End Property

        Private _ForbiddenPageUrl As String
        Public Property ForbiddenPageUrl() As String
            Get
                If IsNothing(_ForbiddenPageUrl) Then _ForbiddenPageUrl = Me.AppRootPath & "Shared/Forbidden.aspx"
                Return _ForbiddenPageUrl
            End Get
            Set(ByVal Value As String)
                _ForbiddenPageUrl = Value
            End Set
        End Property

        Private _ErrorPageUrl As String
        Public Property ErrorPageUrl() As String
            Get
                If IsNothing(_ErrorPageUrl) Then _ErrorPageUrl = Me.AppRootPath & "Shared/Show_Error.aspx"
                Return _ErrorPageUrl
            End Get
            Set(ByVal Value As String)
                _ErrorPageUrl = Value
            End Set
        End Property

        ''' <summary>
        ''' Read once by the constructor and used only by GetUserIdentityTable.
        ''' </summary>
        Private _UserIdentityTable As String
        ' no publically settable membership/Identity table.

        Private _LogEvents As String
        Public Property LogEvents() As String
            Get
                ' A missing LogEvents setting reads as the text "true". The value is kept as a
                ' string and never parsed here.
                If IsNothing(_LogEvents) Then _LogEvents = "true"
                Return _LogEvents
            End Get
            Set(ByVal Value As String)
                _LogEvents = Value
            End Set
        End Property

        Private _MobileDefaultPageUrl As String
        ''' <summary>
        ''' The mobile page URLs fall back to the page URLs when not set.
        ''' </summary>
        Public Property MobileDefaultPageUrl() As String
            Get
                ' The fallback is not cached. While the mobile URL is unset, it follows any later
                ' change to DefaultPageUrl, and assigning Nothing brings the fallback back.
                If IsNothing(_MobileDefaultPageUrl) Then Return Me.DefaultPageUrl
                Return _MobileDefaultPageUrl
            End Get
            Set(ByVal Value As String)
                _MobileDefaultPageUrl = Value
            End Set
        End Property

        Private _MobileSignInPageUrl As String
        Public Property MobileSignInPageUrl() As String
            Get
                If IsNothing(_MobileSignInPageUrl) Then Return Me.SignInPageUrl
                Return _MobileSignInPageUrl
            End Get
            Set(ByVal Value As String)
                _MobileSignInPageUrl = Value
            End Set
        End Property

        Private _MobileSignedOutPageUrl As String
        Public Property MobileSignedOutPageUrl() As String
            Get
                If IsNothing(_MobileSignedOutPageUrl) Then Return Me.SignedOutPageUrl
                Return _MobileSignedOutPageUrl
            End Get
            Set(ByVal Value As String)
                _MobileSignedOutPageUrl = Value
            End Set
        End Property

        Private _MobileForbiddenPageUrl As String
        Public Property MobileForbiddenPageUrl() As String
            Get
                If IsNothing(_MobileForbiddenPageUrl) Then Return Me.ForbiddenPageUrl
                Return _MobileForbiddenPageUrl
            End Get
            Set(ByVal Value As String)
                _MobileForbiddenPageUrl = Value
            End Set
        End Property

        ''' <summary>
        ''' "|"-separated parts of user agents that get the mobile pages; "" when not set.
        ''' </summary>
        Public ReadOnly Property MobileUserAgents() As String
            Get
                Dim value As String = Me.GetAppSetting(ConfigurationKey.MobileUserAgents)
                If IsNothing(value) Then Return ""
                Return value
            End Get
        End Property

        ''' <summary>
        ''' The security mode BasePage uses: None, ProprietorySecurity, WindowsSecurity,
        ''' ActiveDirectory or SharePoint. "None" when not set.
        ''' </summary>
        Public ReadOnly Property AuthenticationType() As String
            Get
                Dim value As String = Me.GetAppSetting(ConfigurationKey.AuthenticationType)
                ' Whitespace-only text also counts as unset. Other values come back trimmed, so "
                ' SharePoint " becomes "SharePoint" for the comparisons made elsewhere in this
                ' class.
                If IsNothing(value) OrElse value.Trim() = "" Then Return "None"
                Return value.Trim()
            End Get
        End Property

        ''' <summary>
        ''' The role management (see CurrentRoleManagement): None, ProprietoryRoles,
        ''' ActiveDirectory, SharePoint or AzMan. "None" when not set.
        ''' </summary>
        Public ReadOnly Property RoleManagement() As String
            Get
                Dim value As String = Me.GetAppSetting(ConfigurationKey.RoleManagement)
                If IsNothing(value) OrElse value.Trim() = "" Then Return "None"
                Return value.Trim()
            End Get
        End Property

        ''' <summary>
        ''' True makes BasePage use the None security mode whatever AuthenticationType says.
        ''' </summary>
        Public ReadOnly Property SecurityDisabled() As Boolean
            Get
                ' Like SearchNestedGroups and UseSQLCE, this is re-read from configuration on each
                ' access instead of being cached.
                Return IsTrue(Me.GetAppSetting(ConfigurationKey.SecurityDisabled))
            End Get
        End Property

        Public ReadOnly Property SearchNestedGroups() As Boolean
            Get
                Return IsTrue(Me.GetAppSetting(ConfigurationKey.SearchNestedGroups))
            End Get
        End Property

        ''' <summary>
        ''' The directory servers of Active Directory sign-in, ";"-separated; Nothing when not set.
        ''' </summary>
        Public ReadOnly Property ADDomainControllers() As String
            Get
                Return Me.GetAppSetting(ConfigurationKey.ADDomainControllers)
            End Get
        End Property

        Public ReadOnly Property UseSQLCE() As Boolean
            Get
                Return IsTrue(Me.GetAppSetting(ConfigurationKey.UseSQLCE))
            End Get
        End Property

        ''' <summary>
        ''' Set by the constructor through IsTrue, so a missing setting starts as False.
        ''' </summary>
        Private _RestfulEnabled As Boolean
        ''' <summary>
        ''' Read from the setting once; callers switch it off for a while and back.
        ''' </summary>
        Public Property RestfulEnabled() As Boolean
            Get
                Return _RestfulEnabled
            End Get
            Set(ByVal Value As Boolean)
                _RestfulEnabled = Value
            End Set
        End Property

        ''' <summary>
        ''' Nothing when the RestfulHost setting is absent. The setter changes it for every caller
        ''' of the shared instance.
        ''' </summary>
        Private _RestfulHost As String
        Public Property RestfulHost() As String
            Get
                Return _RestfulHost
            End Get
            Set(ByVal Value As String)
                _RestfulHost = Value
            End Set
        End Property

        ''' <summary>
        ''' Starts as True, so no refusal is assumed until a caller clears it.
        ''' </summary>
        Private _IsPermissionsEnoughForAzMan As Boolean = True
        ''' <summary>
        ''' Whether the role provider may be asked for any user's roles; AzManRoles turns it off
        ''' after the first refusal.
        ''' </summary>
        Public Property IsPermissionsEnoughForAzMan() As Boolean
            Get
                Return _IsPermissionsEnoughForAzMan
            End Get
            Set(ByVal Value As Boolean)
                _IsPermissionsEnoughForAzMan = Value
            End Set
        End Property

        ''' <summary>
        ''' The timeout in seconds of database commands; -1 (the provider's own) when not set or
        ''' not a number.
        ''' </summary>
        Public ReadOnly Property DbCommandTimeout() As Integer
            Get
                Dim value As Integer
                ' Integer.TryParse returns False for Nothing and for text such as "abc", which
                ' yields -1. A value such as " 30 " parses to 30 because surrounding whitespace is
                ' allowed.
                If Integer.TryParse(Me.GetAppSetting(ConfigurationKey.DbCommandTimeout), value) Then Return value
                Return -1
            End Get
        End Property

        Private _CurrentSharePointFunctions As BaseClasses.Utils.ISharePointFunctions
        ''' <summary>
        ''' The SharePoint site the application runs in, when the AuthenticationType or the
        ''' RoleManagement setting is "SharePoint"; Nothing otherwise.
        ''' </summary>
        Public ReadOnly Property CurrentSharePointFunctions() As BaseClasses.Utils.ISharePointFunctions
            Get
                ' Once created, the object stays cached even if the settings later stop naming
                ' SharePoint.
                If IsNothing(_CurrentSharePointFunctions) AndAlso (Me.AuthenticationType = "SharePoint" OrElse Me.RoleManagement = "SharePoint") Then
                    _CurrentSharePointFunctions = New BaseClasses.Utils.SharePointFunctions()
                End If
                Return _CurrentSharePointFunctions
            End Get
        End Property

        Public Function GetUserIdentityTable() As IUserTable
            If Not IsNothing(_UserIdentityTable) Then
                Try
                    ' Both a failure inside CreateInstance and a result that does not implement
                    ' IUserTable raise exceptions, and both are caught and turned into Nothing.
                    Dim ut As IUserTable = CType(BaseClasses.Data.BaseTable.CreateInstance(_UserIdentityTable), IUserTable)
                    Return ut
                Catch
                    Return Nothing
                End Try
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' The connections of the connectionStrings section, one DatabaseConnection each.
        ''' </summary>
        Public Function GetConnections() As ArrayList
            Dim result As New ArrayList()
            ' Entries come in the section's own order, and the result is untyped, so callers cast
            ' each element back to DatabaseConnection.
            For Each settings As System.Configuration.ConnectionStringSettings In System.Configuration.ConfigurationManager.ConnectionStrings
                result.Add(DatabaseConnection.Parse(settings.Name, settings.ConnectionString, settings.ProviderName))
            Next
            Return result
        End Function

        Friend Function GetConnection(ByVal connectionName As String) As DatabaseConnection
            ' The ConnectionStrings indexer gives Nothing for an unknown name, which is passed on
            ' to the callers as Nothing.
            Dim settings As System.Configuration.ConnectionStringSettings = System.Configuration.ConfigurationManager.ConnectionStrings(connectionName)
            If IsNothing(settings) Then Return Nothing
            Return DatabaseConnection.Parse(settings.Name, settings.ConnectionString, settings.ProviderName)
        End Function

        ''' <summary>
        ''' Returns a connection string given a connection name specified in the web.config file.
        ''' </summary>
        ''' <param name="connectionName">The connection name of the connection string.</param>
        ''' <param name="includeProvider">True if provider name should be included in the connection string.</param>
        ''' <returns>String</returns>
        Public Function GetConnectionString(ByVal connectionName As String, _
        ByVal includeProvider As Boolean) As String

            ' Like GetServerType, this parses the configured entry afresh on each call rather than
            ' reusing an earlier DatabaseConnection.
            Dim connection As DatabaseConnection = GetConnection(connectionName)
            If Not IsNothing(connection) Then
                'return a connection string
                If includeProvider Then Return connection.ToConnectionString()
                Return connection.ToConnectionString(connection.TypeOfConnection, False, False)
            Else
                ' A missing connection returns GetErrMsg_MissingConnectionString's result rather
                ' than throwing.
                Return BaseClasses.Resources.RU.GetErrMsg_MissingConnectionString(connectionName)
            End If
        End Function

        ''' <summary>
        ''' Returns the type of server for specific connection name specified in the web.config file.
        ''' </summary>
        ''' <param name="connectionName">The connection name of the connection string.</param>
        Public Function GetServerType(ByVal connectionName As String) As DatabaseConnection.ServerType

            Dim connection As DatabaseConnection = GetConnection(connectionName)
            If Not IsNothing(connection) Then
                ' UNKNOWN comes back only when the connection is missing.
                Return connection.TypeOfServer
            End If

            Return DatabaseConnection.ServerType.UNKNOWN
        End Function

        Private _CurrentRoleManagement As BaseClasses.Utils.IRolesManagement
        ''' <summary>
        ''' Records the setting text the cached instance was built for, so the getter can tell when
        ''' the setting has changed.
        ''' </summary>
        Private _CurrentRoleManagementName As String

        ''' <summary>
        ''' The role management named by the RoleManagement setting: ProprietoryRoles,
        ''' ActiveDirectory (ActiveDirectoryGroups), SharePoint (SharePointGroups), AzMan
        ''' (AzManRoles); NoneRoles for None or any other value.
        ''' </summary>
        Public ReadOnly Property CurrentRoleManagement() As BaseClasses.Utils.IRolesManagement
            Get
                Dim name As String = Me.RoleManagement
                ' The setting is re-read on every access. The cached instance is replaced only
                ' when its text differs from the recorded name, so a stable setting keeps one
                ' object and any state it holds.
                If IsNothing(_CurrentRoleManagement) OrElse name <> _CurrentRoleManagementName Then
                    Select Case name
                        Case "ProprietoryRoles"
                            _CurrentRoleManagement = New BaseClasses.Utils.ProprietoryRoles()
                        Case "ActiveDirectory"
                            _CurrentRoleManagement = New BaseClasses.Utils.ActiveDirectoryGroups()
                        Case "SharePoint"
                            _CurrentRoleManagement = New BaseClasses.Utils.SharePointGroups()
                        Case "AzMan"
                            _CurrentRoleManagement = New BaseClasses.Utils.AzManRoles()
                        Case Else
                            _CurrentRoleManagement = New BaseClasses.Utils.NoneRoles()
                    End Select
                    ' Stored after the Select so that the name and the instance always describe
                    ' the same choice, including the NoneRoles fallback used for unrecognized
                    ' text.
                    _CurrentRoleManagementName = name
                End If
                Return _CurrentRoleManagement
            End Get
        End Property

    End Class
#If Not BASECLASSES_NO_SYSTEM_CONFIGURATION Then
End Namespace
#End If
