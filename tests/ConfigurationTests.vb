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
        If RunHosted(Me, NameOf(PageUrlsKeepRootedOnesAndFallBackWhenNotSet)) Then Return
        Dim s As ApplicationSettings = ApplicationSettings.Current
        ' A relative URL gets the application root ("/" here; none outside a request).
        Assert.Equal(s.AppRootPath & "Security/SignIn.aspx", s.SignInPageUrl)
        Assert.Equal("/Shared/Error.aspx", s.ErrorPageUrl)
        Assert.Equal(s.AppRootPath & "Shared/Forbidden.aspx", s.ForbiddenPageUrl)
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
