Imports System.IO
Imports System.Web

Public Class GlobalTests

    Private Shared Function Context(url As String) As HttpContext
        Return New HttpContext(New HttpRequest("", "http://localhost" & url, ""), New HttpResponse(New StringWriter()))
    End Function

    <Fact>
    Public Sub VaryByCustomStringKeepsOneSlotPerTokenInOrder()
        Dim g As New BaseClasses.Global()
        Assert.Equal("/shop/list.aspx;;/shop/list.aspx;", g.GetVaryByCustomString(Context("/shop/list.aspx"), "urlpath;nosuchtoken;URLPATH"))
        ' A request without a session still gets a key for a user token.
        Assert.NotEqual("", g.GetVaryByCustomString(Context("/shop/list.aspx"), "userid"))
    End Sub

    ' Global_BeginRequest_KB887459 runs in the host's pipeline: it is checked through the running site.
    <Fact>
    Public Sub BeginRequestEndsABackslashPathWithA404AndLetsACanonicalOneThrough()
        Assert.Equal(404, SiteClient.Status("/a%5Cb.aspx"))
        Assert.Equal(200, SiteClient.Status("/Default.aspx"))
    End Sub
End Class
