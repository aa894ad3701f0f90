Imports BaseClasses.Configuration

''' <summary>Part 3: the settings the library reads (tests/App.config stands for the site's Web.config).</summary>
Public Class ConfigurationTests

    <Fact>
    Public Sub SettingsAreReadUnderTheNamesOfTheirKeysAndProperties()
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
        Dim s As ApplicationSettings = ApplicationSettings.Current
        ' Outside a request there is no application root: a relative URL stays as configured.
        Assert.Equal("Security/SignIn.aspx", s.SignInPageUrl)
        Assert.Equal("/Shared/Error.aspx", s.ErrorPageUrl)
        Assert.Equal("Shared/Forbidden.aspx", s.ForbiddenPageUrl)
        Assert.Equal(s.SignInPageUrl, s.MobileSignInPageUrl)
    End Sub

    <Fact>
    Public Sub MissingSettingsGiveTheDocumentedDefaults()
        Dim s As ApplicationSettings = ApplicationSettings.Current
        Assert.Null(s.GetAppSetting("NoSuchKey"))
        Assert.Equal("", s.MobileUserAgents)
        Assert.False(s.UseSQLCE)
        Assert.False(s.SearchNestedGroups)
        Assert.Null(s.ADDomainControllers)
    End Sub

End Class
