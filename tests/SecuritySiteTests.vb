Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' The database sign-in of the running site (SITE_URL): SignIn.aspx against the Users and
''' UserRoles tables of site/db.sql, Managers.aspx for the Managers role, sign-out.
''' </summary>
Public Class SecuritySiteTests

    Private ReadOnly _cookies As New CookieContainer()

    ''' <summary>Status, redirect target and body of a request; fields given make it a form post.</summary>
    Private Function Send(path As String, Optional fields As Dictionary(Of String, String) = Nothing) As Tuple(Of Integer, String, String)
        Dim req As HttpWebRequest = CType(WebRequest.Create(SiteClient.BaseUrl & path), HttpWebRequest)
        req.AllowAutoRedirect = False
        req.CookieContainer = _cookies
        If fields IsNot Nothing Then
            Dim body As New List(Of String)
            For Each kv As KeyValuePair(Of String, String) In fields
                body.Add(Uri.EscapeDataString(kv.Key) & "=" & Uri.EscapeDataString(kv.Value))
            Next
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(String.Join("&", body))
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            Using s As IO.Stream = req.GetRequestStream()
                s.Write(bytes, 0, bytes.Length)
            End Using
        End If
        Dim resp As HttpWebResponse
        Try
            resp = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = CType(ex.Response, HttpWebResponse)
        End Try
        Using resp
            Using r As New IO.StreamReader(resp.GetResponseStream())
                Return Tuple.Create(CInt(resp.StatusCode), resp.Headers("Location"), r.ReadToEnd())
            End Using
        End Using
    End Function

    ''' <summary>Posts the page's form back with these fields (and its hidden state fields).</summary>
    Private Function PostBack(path As String, ParamArray fields As String()) As Tuple(Of Integer, String, String)
        Dim page As String = Send(path).Item3
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(page, "<input type=""hidden"" name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Return Send(path, form)
    End Function

    Private Function SignIn(user As String, password As String) As Tuple(Of Integer, String, String)
        Return PostBack("/SignIn.aspx", "UserName", user, "Password", password, "SignIn", "Sign in")
    End Function

    <Fact>
    Public Sub AWrongPasswordIsRefusedWithTheSignInMessage()
        Dim result As Tuple(Of Integer, String, String) = SignIn("admin", "wrong")
        Assert.Equal(200, result.Item1)
        Assert.Contains("The user name or password is not correct.", result.Item3)
        ' Still nobody signed in: the Managers page sends to the sign-in page.
        Assert.EndsWith("/SignIn.aspx", Send("/Managers.aspx").Item2)
    End Sub

    <Fact>
    Public Sub ASignedInUserIsLetInOrRefusedByRoleAndSignsOut()
        Assert.EndsWith("/SignIn.aspx", Send("/Managers.aspx").Item2)

        ' clerk holds Sales only: back to the page asked for, which refuses.
        Assert.EndsWith("/Managers.aspx", SignIn("clerk", "clerk-pass").Item2)
        Assert.Contains("/Forbidden.aspx", Send("/Managers.aspx").Item2)

        ' admin holds Managers.
        SignIn("admin", "admin-pass")
        Dim managers As Tuple(Of Integer, String, String) = Send("/Managers.aspx")
        Assert.Equal(200, managers.Item1)
        Assert.Contains("<span id=""SignedInUser"" class=""user"">admin</span>", managers.Item3)

        Assert.EndsWith("/SignIn.aspx", PostBack("/Managers.aspx", "SignOut", "Sign out").Item2)
        Assert.EndsWith("/SignIn.aspx", Send("/Managers.aspx").Item2)
    End Sub

End Class
