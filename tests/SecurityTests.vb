Imports System.Security.Principal
Imports BaseClasses.Utils
Imports BaseClasses.Web.UI
Imports R = BaseClasses.Utils.SecurityControls.ValidationResults

''' <summary>
''' The security modes BasePage chooses by the AuthenticationType setting, each with the role
''' management of the RoleManagement setting, on a request with a session of its own.
''' </summary>
Public Class SecurityTests

    ''' <summary>
    ''' Log events as "EventType:user name", in the order raised; xUnit builds a new instance per
    ''' test, so each test starts with an empty list.
    ''' </summary>
    Private ReadOnly _events As New List(Of String)

    ''' <summary>
    ''' Wraps a lambda in the delegate type BasePage uses for sign-in events, so a security object
    ''' reports into _events.
    ''' </summary>
    Private Function Delegated() As BasePage.RaiseLogEventDelegate
        Return New BasePage.RaiseLogEventDelegate(Sub(e As LogInEventArgs) _events.Add(e.EventType.ToString() & ":" & e.LoggedInUserName))
    End Function

    <Fact>
    Public Sub NoneLetsEveryoneIn()
        ' The pairs after the test name set AuthenticationType and RoleManagement to None for this
        ' run.
        If RunHosted(Me, NameOf(NoneLetsEveryoneIn), "AuthenticationType", "None", "RoleManagement", "None") Then Return
        NewRequestWithSession()
        Dim security As New NoneSecurity()
        security.InitializeDelegate(Delegated())
        Assert.Equal(R.Validated_inRole, security.ValidateCurrentUser("Managers"))
        Assert.True(SecurityControls.IsUserInRole("Managers"))
        Assert.IsType(Of NoneRoles)(BaseClasses.Configuration.ApplicationSettings.Current.CurrentRoleManagement)
    End Sub

    <Fact>
    Public Sub ProprietorySecurityLetsInOrRefusesBySignedInRoles()
        If RunHosted(Me, NameOf(ProprietorySecurityLetsInOrRefusesBySignedInRoles)) Then Return
        NewRequestWithSession()
        Dim security As New RoleBasedSecurity()
        security.InitializeDelegate(Delegated())
        ' Nobody signed in: BasePage sends such a user to the sign-in page.
        Assert.Equal(R.notValidated_useRedirect, security.ValidateCurrentUser("Sales"))
        ' SetUser takes the user name, an id and the roles, and raises SettingIn before and SetIn
        ' after storing the user, as the event list at the end shows.
        Assert.True(security.SetUser("alice", "7", "Sales"))
        Assert.Equal("alice", security.GetUserStatus())
        Assert.Equal(R.Validated_inRole, security.ValidateCurrentUser("Sales"))
        ' NOT_ANONYMOUS is met by any signed-in user.
        Assert.Equal(R.Validated_inRole, security.ValidateCurrentUser("NOT_ANONYMOUS"))
        ' Signed in without the role: BasePage sends such a user to the forbidden page.
        Assert.Equal(R.Validated_notInRole, security.ValidateCurrentUser("Managers"))
        ' Roles are separated by semicolons; although the user holds Sales, adding NO_ACCESS makes
        ' the whole list refuse.
        Assert.Equal(R.Validated_notInRole, security.ValidateCurrentUser("Sales;NO_ACCESS"))
        Assert.True(SecurityControls.IsUserInRole("Sales"))
        Assert.False(SecurityControls.IsUserInRole("Managers"))
        Assert.Equal({"SettingIn:alice", "SetIn:alice"}, _events.ToArray())
    End Sub

    <Fact>
    Public Sub DirectoryGroupsKeepAnAnonymousUserOffASignedInOnlyPage()
        If RunHosted(Me, NameOf(DirectoryGroupsKeepAnAnonymousUserOffASignedInOnlyPage)) Then Return
        NewRequestWithSession()
        ' On an anonymous request, a list naming only NOT_ANONYMOUS forms refuses, while adding
        ' ANONYMOUS to the same list lets the request in.
        Assert.Equal(R.NotValidated, New ActiveDirectoryGroups().ValidateUserRoles("NOT_ANONYMOUS;All Domains\NOT_ANONYMOUS"))
        Assert.Equal(R.Validated_inRole, New ActiveDirectoryGroups().ValidateUserRoles("NOT_ANONYMOUS;ANONYMOUS"))
    End Sub

    <Fact>
    Public Sub ACancelledSignInLeavesNobodySignedIn()
        If RunHosted(Me, NameOf(ACancelledSignInLeavesNobodySignedIn)) Then Return
        NewRequestWithSession()
        Dim security As New RoleBasedSecurity()
        ' The handler cancels only the SettingIn event, so SetUser returns False, stores no user,
        ' and the next validation asks for a redirect.
        security.InitializeDelegate(New BasePage.RaiseLogEventDelegate(Sub(e As LogInEventArgs) e.Cancel = (e.EventType = Events.SettingIn)))
        Assert.False(security.SetUser("alice", "7", "Sales"))
        Assert.Equal("", security.GetUserStatus())
        Assert.Equal(R.notValidated_useRedirect, security.ValidateCurrentUser("Sales"))
    End Sub

    <Fact>
    Public Sub WindowsSecurityTakesTheUserOfTheRequest()
        If RunHosted(Me, NameOf(WindowsSecurityTakesTheUserOfTheRequest), "AuthenticationType", "WindowsSecurity", "RoleManagement", "None") Then Return
        ' The identity name carries a domain prefix; the status and current user name are the part
        ' after the backslash.
        NewRequestWithSession(New GenericPrincipal(New GenericIdentity("CORP\jdoe", "Negotiate"), Nothing))
        Dim security As New WindowsSecurity()
        security.InitializeDelegate(Delegated())
        Assert.Equal(R.Validated_inRole, security.ValidateCurrentUser("NOT_ANONYMOUS"))
        Assert.Equal("jdoe", security.GetUserStatus())
        Assert.Equal("jdoe", SecurityControls.GetCurrentUserName())

        ' An anonymous request has no user to take.
        NewRequestWithSession(New GenericPrincipal(New GenericIdentity(""), Nothing))
        ' A new object is needed for the new request; an identity with an empty name gives no
        ' user.
        Dim anonymous As New WindowsSecurity()
        Assert.Equal(R.notValidated_useRedirect, anonymous.ValidateCurrentUser("NOT_ANONYMOUS"))
        Assert.Equal("", anonymous.GetUserStatus())
    End Sub

    <Fact>
    Public Sub WindowsSecurityWithAzManTakesTheRolesOfTheRoleProvider()
        If RunHosted(Me, NameOf(WindowsSecurityWithAzManTakesTheRolesOfTheRoleProvider), "AuthenticationType", "WindowsSecurity", "RoleManagement", "AzMan") Then Return
        NewRequestWithSession(New GenericPrincipal(New GenericIdentity("CORP\jdoe", "Negotiate"), Nothing))
        Dim security As New WindowsSecurity()
        security.InitializeDelegate(Delegated())
        Assert.Equal(R.Validated_inRole, security.ValidateCurrentUser("Buyers"))
        ' With AzMan the roles come from the role provider with the lower-case domain prefix, and
        ' each role, NOT_ANONYMOUS included, ends with a semicolon.
        Assert.Equal("corp\NOT_ANONYMOUS;corp\Buyers;", SecurityControls.GetCurrentUserRoles())
        Assert.Equal(R.Validated_notInRole, security.ValidateCurrentUser("Managers"))
    End Sub

    <Fact>
    Public Sub SharePointSecurityTakesTheUserAndGroupsOfTheSite()
        If RunHosted(Me, NameOf(SharePointSecurityTakesTheUserAndGroupsOfTheSite), "AuthenticationType", "SharePoint", "RoleManagement", "SharePoint") Then Return
        Dim web As New Microsoft.SharePoint.SPWeb() With {.ID = Guid.NewGuid(), .Title = "Shop"}
        web.CurrentUser = New Microsoft.SharePoint.SPUser() With {.LoginName = "corp\ann", .Name = "Ann"}
        web.CurrentUser.Groups.Add(New Microsoft.SharePoint.SPGroup() With {.Name = "Buyers"})
        NewRequestWithSession()
        ' SPContext.Current is shared by every request in the domain, so Finally clears it even
        ' when an assertion fails, and the check below sees no site.
        Microsoft.SharePoint.SPContext.Current = New Microsoft.SharePoint.SPContext() With {.Web = web}
        Try
            Dim security As New SharePointSecurity()
            security.InitializeDelegate(Delegated())
            ' A role is written as site title, then a pipe, then group name: "Shop|Buyers" matches
            ' the site and the user's group.
            Assert.Equal(R.Validated_inRole, security.ValidateCurrentUser("Shop|Buyers"))
            Assert.Equal("Ann", security.GetUserStatus())
            Assert.Equal(R.Validated_notInRole, security.ValidateCurrentUser("Shop|Admins"))
            ' LoggingIn is raised before the user is known, so its name is empty; LoggedIn carries
            ' the display name, not the login name.
            Assert.Equal({"LoggingIn:", "LoggedIn:Ann"}, _events.ToArray())
        Finally
            Microsoft.SharePoint.SPContext.Current = Nothing
        End Try

        ' Outside a SharePoint site nobody is signed in.
        NewRequestWithSession()
        Assert.Equal(R.notValidated_useRedirect, New SharePointSecurity().ValidateCurrentUser("Shop|Buyers"))
    End Sub

End Class
