Imports BaseClasses.Configuration

''' <summary>The settings the library reads (the Web.config of a hosted test application, from tests/App.config).</summary>
Public Class ConfigurationTests

    <Fact>
    Public Sub SettingsAreReadUnderTheNamesOfTheirKeysAndProperties()
        If RunHosted(Me, NameOf(SettingsAreReadUnderTheNamesOfTheirKeysAndProperties)) Then Return
        Dim s As ApplicationSettings = ApplicationSettings.Current
        Assert.Equal("BackEndExample", s.GetAppSetting(ApplicationSettings.ConfigurationKey.ApplicationName))
        Assert.Equal("Session", s.GetAppSetting(ApplicationSettings.ConfigurationKey.ViewStateLocation))
        Assert.Equal("ProprietorySecurity", s.AuthenticationType)
        Assert.Equal("ProprietoryRoles", s.RoleManagement)
        Assert.False(s.SecurityDisabled)
        Assert.Equal(45, s.DbCommandTimeout)
        Assert.Equal("false", s.LogEvents)
    End Sub

    <Fact>
    Public Sub PageUrlsKeepRootedOnesAndFallBackWhenNotSet()
        ' The page URLs are resolved once, by the first use of the settings in an application;
        ' the repeated SignInPageUrl gives this test an application of its own, where that first
        ' use is in the request below, and not in a test beside it with or without a request.
        If RunHosted(Me, NameOf(PageUrlsKeepRootedOnesAndFallBackWhenNotSet), "SignInPageUrl", "Security/SignIn.aspx") Then Return
        System.Web.HttpContext.Current = New System.Web.HttpContext(New System.Web.Hosting.SimpleWorkerRequest("Default.aspx", "", New System.IO.StringWriter()))
        Dim s As ApplicationSettings = ApplicationSettings.Current
        ' A relative URL gets the application root, "/".
        Assert.Equal("/Security/SignIn.aspx", s.SignInPageUrl)
        Assert.Equal("/Shared/Error.aspx", s.ErrorPageUrl)
        Assert.Equal("/Shared/Forbidden.aspx", s.ForbiddenPageUrl)
        Assert.Equal(s.SignInPageUrl, s.MobileSignInPageUrl)
    End Sub

    <Fact>
    Public Sub ConnectionsComeFromTheConnectionStringsSection()
        If RunHosted(Me, NameOf(ConnectionsComeFromTheConnectionStringsSection)) Then Return
        Dim s As ApplicationSettings = ApplicationSettings.Current
        Assert.Equal(DatabaseConnection.ServerType.MYSQL, s.GetServerType("DatabaseBackEnd"))
        Assert.Equal(DatabaseConnection.ServerType.UNKNOWN, s.GetServerType("NoSuchConnection"))
        Assert.Contains("DatabaseBackEnd", s.GetConnections().Cast(Of DatabaseConnection)().Select(Function(c) c.ConnectionName))
    End Sub

End Class
