' Fetches the message body from a page URL on a separate thread and then sends it. SetContentURL
' must run first: it stores the page, derives the site root from the current request and makes
' contentUrl absolute. SendMessage hands SendMessageInThread to ThreadWithTimeout with a 3000 ms
' limit. That method downloads the page with the caller's session ID, passes the HTML to
' SetContentFromUrl and sends.
Option Strict On
Option Explicit On

Imports System.Web.UI
Imports System.Net
Imports System.Threading

Namespace BaseClasses.Utils
Public Class MailSenderInThread
    Inherits MailSender

    Const threadTimeout As Integer = 3000
    Friend Const executeUrlTimeout As Integer = 30000
    Public Sub New()

        MyBase.New()

    End Sub
    Public Sub SetContentURL(ByVal contentUrl As String, ByVal page As Page)

        Me.page = page

        Dim relativeUrl As String = page.Request.Url.LocalPath
        Dim urlParts As String() = relativeUrl.Split("/"c)
        If urlParts.Length >= 2 Then
            ' Keeps the last two path segments, e.g. /App/Admin/Page.aspx gives Admin/Page.aspx.
            relativeUrl = (urlParts(urlParts.Length - 2) + "/" + urlParts(urlParts.Length - 1)).TrimStart("/"c)
        End If

        Dim siteRootUrl As String = ""

        If urlParts.Length >= 1 Then

            ' The site root is the unescaped absolute request URI cut just before the first
            ' case-insensitive occurrence of those segments, so the example yields scheme, host
            ' and /App/.
            siteRootUrl = Uri.UnescapeDataString(page.Request.Url.AbsoluteUri.ToString()).Substring(0, (InStr(StringUtils.InvariantLCase((Uri.UnescapeDataString((page.Request.Url.AbsoluteUri.ToString())))), StringUtils.InvariantLCase(relativeUrl))) - 1)

        Else

            siteRootUrl = page.Request.Url.AbsoluteUri.ToString()

        End If

        RootUrl = siteRootUrl

        ' A contentUrl not starting with http is taken as relative to that site root.
        If Not contentUrl.StartsWith("http") Then

            Me.contentUrl = siteRootUrl + contentUrl

        Else

            Me.contentUrl = contentUrl

        End If

    End Sub

    ''' <summary>
    ''' Joins every '/'-separated segment except the last and appends '/', e.g. a/b/c.aspx gives
    ''' a/b/.
    ''' </summary>
    Friend Function GetBasePath(ByVal fullUrl As String) As String
        Dim nLen As Integer = fullUrl.Split("/"c).Length

        Dim basePath As String = Nothing

        For i As Integer = 0 To nLen - 2

            If Not IsNothing(basePath) AndAlso basePath.Length > 0 Then
                basePath &= "/"
            End If

            basePath &=
                fullUrl.Split("/"c)(i)

        Next

        Return basePath & "/"
    End Function

    Public Overrides Sub SendMessage()

        Dim ts As New ThreadStart(AddressOf SendMessageInThread)

        Dim t As New ThreadWithTimeout()
        t.Run(ts, threadTimeout, ThreadPriority.Normal)

    End Sub

    Private Sub SendMessageInThread()

        ' Without SetContentURL there is nothing to fetch, and the message goes out with whatever
        ' content was set directly.
        If contentUrl IsNot Nothing Then

            ' try to copy session.sessionId to cookie
            Dim cookie As Cookie = Nothing
            ' The current session ID goes into an ASP.NET session cookie so the page request
            ' carries it.
            If page.Session.SessionID IsNot Nothing Then
                cookie = New Cookie("ASP.NET_sessionID", page.Session.SessionID)
                cookie.Domain = "microsoft.com"
            End If

            Try
                ' request the page from its url
                Dim content As String = NetUtils.ExecuteUrl(contentUrl, True, executeUrlTimeout, "", Nothing, BodyEncoding, _
                            cookie)
                ' Kept so GetStreamFromURL can send the same cookie when it downloads embedded
                ' images.
                SessionCookie = cookie
                MyBase.SetContentFromUrl(content, contentUrl)
            Catch e1 As Exception
                Dim err As String = e1.Message
                err += vbCrLf & "for url: " & contentUrl
                MiscUtils.LogApplicationEvent(err, EventLogEntryType.Error, False)
                ' On failure the error text with the URL becomes the body, and the message is
                ' still sent.
                MyBase.SetContent(err)
            End Try
        End If

        MyBase.SendMessage()

    End Sub

End Class

End Namespace
