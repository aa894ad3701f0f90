Imports FormSession = WebSiteTests.FormSession

''' <summary>
''' The database sign-in of the running site (SITE_URL): SignIn.aspx against the Users and
''' UserRoles tables of site/db.sql, Managers.aspx for the Managers role, sign-out.
''' </summary>
Public Class SecuritySiteTests

    Private Shared Sub SignIn(s As FormSession, user As String, password As String)
        s.Open("/SignIn.aspx")
        s.Fields("UserName") = user
        s.Fields("Password") = password
        s.Post(button:="SignIn")
    End Sub

    <Fact>
    Public Sub AWrongPasswordIsRefusedWithTheSignInMessage()
        Dim s As New FormSession("/SignIn.aspx")
        SignIn(s, "admin", "wrong")
        Assert.Equal(200, s.Status)
        Assert.Contains("The user name or password is not correct.", s.Html)
        ' Still nobody signed in: the Managers page sends to the sign-in page.
        s.Open("/Managers.aspx")
        Assert.EndsWith("/SignIn.aspx", s.Location)
    End Sub

    <Fact>
    Public Sub ASignedInUserIsLetInOrRefusedByRoleAndSignsOut()
        Dim s As New FormSession("/Managers.aspx")
        Assert.EndsWith("/SignIn.aspx", s.Location)

        ' clerk holds Sales only: back to the page asked for, which refuses.
        SignIn(s, "clerk", "clerk-pass")
        Assert.EndsWith("/Managers.aspx", s.Location)
        s.Open("/Managers.aspx")
        Assert.Contains("/Forbidden.aspx", s.Location)

        ' admin holds Managers.
        SignIn(s, "admin", "admin-pass")
        s.Open("/Managers.aspx")
        Assert.Equal(200, s.Status)
        Assert.Contains("<span id=""SignedInUser"" class=""user"">admin</span>", s.Html)

        s.Post(button:="SignOut")
        Assert.EndsWith("/SignIn.aspx", s.Location)
        s.Open("/Managers.aspx")
        Assert.EndsWith("/SignIn.aspx", s.Location)
    End Sub

End Class
