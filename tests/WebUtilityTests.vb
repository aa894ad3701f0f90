Imports System.IO
Imports System.Web
Imports BaseClasses.Utils
Imports BaseClasses.Web

' The URL, cookie and script helpers the pages and controls use.
Public Class WebUtilityTests

    <Fact>
    Public Sub AspxTextWriterDropsEmptyNamedAttributesAndKeepsTagsOnOneLine()
        Dim sw As New StringWriter()
        ' With this flag set, an attribute whose value is empty is dropped unless it is a known
        ' one.
        Dim w As New AspxTextWriter(sw) With {.IgnoreAttributeValueEmpty = True}
        w.AddAttribute("data-empty", "")
        w.AddAttribute("data-kept", "x")
        ' A known attribute passes even when empty.
        w.AddAttribute("title", "")
        w.RenderBeginTag("span")
        w.Write("a")
        w.RenderEndTag()
        ' The tag, its content and the end tag stay on one line with no added whitespace.
        Assert.Equal("<span data-kept=""x"" title="""">a</span>", sw.ToString())
    End Sub

    <Fact>
    Public Sub ScriptLiteralsPickTheQuoteTheTextLacksAndHideScriptTags()
        ' The text holds only an apostrophe, so double quotes need no escaping.
        Assert.Equal("""it's""", AspxTextWriter.CreateJScriptStringLiteral("it's"))
        ' With both quote kinds present, single quotes are used and the apostrophe is escaped.
        Assert.Equal("'say ""it\'s""'", AspxTextWriter.CreateJScriptStringLiteral("say ""it's"""))
        Assert.Equal("null", AspxTextWriter.CreateJScriptStringLiteral(Nothing))
        Dim alert As String = AspxTextWriter.CreateJScriptAlertScript("a</script>b" & vbCrLf & "c", True)
        ' "</script>" is written with hex escapes so it cannot close the script block early, and
        ' the CRLF becomes \n.
        Assert.Contains("alert('a\x3C\x2Fscript>b\nc');", alert)
        Assert.StartsWith("<script language=""javascript"" type=""text/javascript"">", alert)
    End Sub

    <Fact>
    Public Sub UrlParametersAreAddedEncodedAndRemovedByName()
        ' Form encoding turns a space into + and & into %26, and a URL with no query gets "?".
        Assert.Equal("p.aspx?a+b=x%26y", NetUtils.AddUrlParam("p.aspx", "a b", "x&y"))
        Assert.Equal("p.aspx?a=1&id=5", NetUtils.AddUrlParam("p.aspx?a=1", "id", "5"))
        ' A bare trailing "?" is reused rather than doubled.
        Assert.Equal("p.aspx?id=5", NetUtils.AddUrlParam("p.aspx?", "id", "5"))

        Dim url As String = "p.aspx?a=1&b=2&A=3"
        ' With the fourth argument True, a and A both match, and a count of 1 removes the later
        ' one, A=3. With False, only a=1 matches; -1 removes every match.
        Assert.Equal("p.aspx?a=1&b=2", NetUtils.RemoveUrlParam(url, "a", 1, True, False, False))
        Assert.Equal("p.aspx?b=2&A=3", NetUtils.RemoveUrlParam(url, "a", 1, False, False, False))
        Assert.Equal("p.aspx?b=2", NetUtils.RemoveUrlParam(url, "a", -1, True, False, False))
        ' Removing the last parameter also drops the "?".
        Assert.Equal("p.aspx", NetUtils.RemoveUrlParam("p.aspx?a=1", "a", -1, True, False, False))
        Assert.Equal("p.aspx?my+name=1", NetUtils.RemoveUrlParam("p.aspx?my+name=1", "my name", -1, True, False, False))
        ' With the fifth argument True the plain name "my name" matches its encoded form
        ' "my+name"; with False it does not.
        Assert.Equal("p.aspx", NetUtils.RemoveUrlParam("p.aspx?my+name=1", "my name", -1, True, True, False))
    End Sub

    <Fact>
    Public Sub CookiesAreSetOnTheResponseAndReadFromTheRequest()
        If RunHosted(Me, NameOf(CookiesAreSetOnTheResponseAndReadFromTheRequest)) Then Return
        Dim ctx As HttpContext = NewRequestWithSession()
        Assert.Equal("BackEndExample_UserName", NetUtils.CookieUserName())

        NetUtils.SetCookie(NetUtils.CookieUserName(), "ann")
        Dim sent As HttpCookie = ctx.Response.Cookies(NetUtils.CookieUserName())
        Assert.Equal("ann", sent.Value)
        ' By default the cookie is HttpOnly and its expiry is DateTime.MaxValue.
        Assert.True(sent.HttpOnly)
        Assert.Equal(DateTime.MaxValue, sent.Expires)
        ' A third argument of False leaves the cookie readable by scripts.
        NetUtils.SetCookie("Theme", "dark", False)
        Assert.False(ctx.Response.Cookies("Theme").HttpOnly)

        ctx.Request.Cookies.Add(New HttpCookie("Theme", "light"))
        Assert.Equal("light", NetUtils.GetCookie("Theme"))
        ' A missing cookie reads as "", not Nothing.
        Assert.Equal("", NetUtils.GetCookie("Missing"))
    End Sub

    <Fact>
    Public Sub UrlCookiesAreTheOnesTheSiteSets()
        ' GetUrlCookies gives up after one second: the page is requested once before, so that a
        ' slow first answer (compilation, a busy database) does not meet that limit.
        SiteClient.Status("/EditProducts.aspx?ProductID=1")
        Dim cookies As Net.CookieCollection = NetUtils.GetUrlCookies(SiteClient.BaseUrl & "/EditProducts.aspx?ProductID=1")
        ' The site's session cookie appears on the very first response to the page.
        Assert.NotNull(cookies("ASP.NET_SessionId"))
        ' A site that cannot be reached gives no collection.
        Assert.Null(NetUtils.GetUrlCookies("http://127.0.0.1:1/"))
    End Sub

End Class
