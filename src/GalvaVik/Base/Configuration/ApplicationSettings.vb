#If Not BASECLASSES_NO_SYSTEM_CONFIGURATION Then
Namespace GalvaVik.Base.Configuration
#End If

    ''' <summary>
    ''' Summary of ApplicationSettings.
    ''' </summary>
    Public Class ApplicationSettings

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
        End Enum

        ''' <summary>
        ''' Created once, on first use of the class. The page URLs, user table and LogEvents are
        ''' read only at that point; GetAppSetting and the connection methods read appSettings on
        ''' every call.
        ''' </summary>
        Private Shared _Current As ApplicationSettings = New ApplicationSettings

        Public Shared ReadOnly Property Current() As ApplicationSettings
            Get
                Return _Current
            End Get
        End Property

        Private Sub New()
            ' AppRootPath is resolved while this first instance is built. Outside a request it is
            ' Nothing, and relative URLs are then kept exactly as configured.
            _DefaultPageUrl = AppendRootPathIfNecessary(Me.GetAppSetting(ConfigurationKey.DefaultPageUrl))
            _SignInPageUrl = AppendRootPathIfNecessary(Me.GetAppSetting(ConfigurationKey.SignInPageUrl))
            _SignedOutPageUrl = AppendRootPathIfNecessary(Me.GetAppSetting(ConfigurationKey.SignedOutPageUrl))
            _ForbiddenPageUrl = AppendRootPathIfNecessary(Me.GetAppSetting(ConfigurationKey.ForbiddenPageUrl))
            _ErrorPageUrl = AppendRootPathIfNecessary(Me.GetAppSetting(ConfigurationKey.ErrorPageUrl))
            _UserIdentityTable = Me.GetAppSetting(ConfigurationKey.UserIdentityTable)
            _LogEvents = Me.GetAppSetting(ConfigurationKey.LogEvents)
        End Sub

        Private Function AppendRootPathIfNecessary(ByVal url As String) As String
            ' Only non-empty relative values get the prefix. With AppRootPath "/Shop/",
            ' "Pages/Home.aspx" becomes "/Shop/Pages/Home.aspx". Values starting with "/" or
            ' "http:" (in any case) are kept as they are.
            If (Not IsNothing(url)) AndAlso _
               (url.Length > 0) AndAlso _
               (Not GalvaVik.Base.Utils.StringUtils.InvariantLCase(url).StartsWith("http:")) AndAlso _
               (Not url.StartsWith("/")) Then
                Return Me.AppRootPath & url
            Else
                Return url
            End If
        End Function

        ''' <summary>
        ''' The enum member name is the appSettings key, so renaming a member changes which key is
        ''' read.
        ''' </summary>
        Public Function GetAppSetting(ByVal key As ConfigurationKey) As String
            Return GetAppSetting(key.ToString)
        End Function

        Public Function GetAppSetting(ByVal key As String) As String
            ' A missing key returns Nothing.
            Return System.Configuration.ConfigurationSettings.AppSettings(key)
        End Function

        Public Function GetUserIdentityTable() As IUserTable
            If Not IsNothing(_UserIdentityTable) Then
                Try
                    ' Any failure to create the table or cast it to IUserTable returns Nothing,
                    ' just as an unset key does.
                    Dim ut As IUserTable = CType(GalvaVik.Base.Data.TableAccess.CreateInstance(_UserIdentityTable), IUserTable)
                    Return ut
                Catch
                    Return Nothing
                End Try
            Else
                Return Nothing
            End If
        End Function

        Private _AppRootPath As String

        Public Property AppRootPath() As String
            Get
                ' Caches the first resolved value. A failure, such as having no current request,
                ' leaves it Nothing so the next read tries again. "/Shop" is stored as "/Shop/",
                ' and "/" stays "/".
                If IsNothing(_AppRootPath) Then
                    Try
                        Dim absoluteUrl As String = System.Web.HttpContext.Current.Request.ApplicationPath
                        _AppRootPath = absoluteUrl
                    Catch
                        _AppRootPath = Nothing
                    End Try
                    If Not IsNothing(_AppRootPath) AndAlso Not _AppRootPath.EndsWith("/") Then _AppRootPath &= "/"
                End If
                Return _AppRootPath
            End Get
            Set(ByVal Value As String)
                If Not IsNothing(Value) AndAlso Not Value.EndsWith("/") Then Value &= "/"
                _AppRootPath = Value
            End Set
        End Property

        Private _DefaultPageUrl As String
        Public Property DefaultPageUrl() As String
            Get
                ' The default applies only when the setting is absent; an empty setting stays "".
                ' The other page URLs follow the same rule.
                If IsNothing(_DefaultPageUrl) Then _DefaultPageUrl = Me.AppRootPath & "Shared/Default.aspx"
                Return _DefaultPageUrl
            End Get
            Set(ByVal Value As String)
                ' The value is stored as given, with no root prefix.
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

        Private _UserIdentityTable As String
        ' no publically settable membership/Identity table.

        Private _LogEvents As String
        Public Property LogEvents() As String
            Get
                ' LogEvents is kept as text, and a missing setting reads as "true".
                If IsNothing(_LogEvents) Then _LogEvents = "true"
                Return _LogEvents
            End Get
            Set(ByVal Value As String)
                _LogEvents = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns a connection string given a connection name specified in the web.config file.
        ''' </summary>
        ''' <param name="connectionName">The connection name of the connection string.</param>
        ''' <param name="includeProvider">True if provider name should be included in the connection string.</param>
        ''' <returns>String</returns>
        Public Function GetConnectionString(ByVal connectionName As String, _
        ByVal includeProvider As Boolean) As String

            ' Connection strings are read from appSettings under the connection name.
            Dim configStr As String = _
                System.Configuration.ConfigurationSettings.AppSettings(connectionName)
            If Not IsNothing(configStr) Then
                'parse the configuration string into a database connection object
                Dim connection As DatabaseConnection = _
                    DatabaseConnection.Parse(connectionName, configStr)
                'return a connection string
                Return connection.ToConnectionString(includeProvider)
            Else
                ' A missing key returns GetErrMsg_MissingConnectionString's result rather than
                ' throwing.
                Return GalvaVik.Base.Resources.RU.GetErrMsg_MissingConnectionString(connectionName)
            End If
        End Function

        ''' <summary>
        ''' Returns a type of connection for specific connection name specified in the web.config file.
        ''' </summary>
        ''' <param name="connectionName">The connection name of the connection string.</param>
        ''' <returns>String</returns>
        Public Function GetConnectionType(ByVal connectionName As String) As DatabaseConnection.ServerType

            Dim configStr As String = _
                System.Configuration.ConfigurationSettings.AppSettings(connectionName)

            If Not IsNothing(configStr) Then
                Dim connection As DatabaseConnection = _
                    DatabaseConnection.Parse(connectionName, configStr)
                ' A string with no provider gives MS_SQL_SERVER, and an unrecognized provider
                ' gives 0. UNKNOWN comes back only when the key is missing.
                Return connection.TypeOfServer
            End If

            Return DatabaseConnection.ServerType.UNKNOWN
        End Function

    End Class
#If Not BASECLASSES_NO_SYSTEM_CONFIGURATION Then
End Namespace
#End If
