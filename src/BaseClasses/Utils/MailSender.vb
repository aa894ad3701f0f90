' Builds an email on top of MailMessage and sends it through an SmtpClient, taking recipients as
' comma-separated strings. Send failures go to the application event log, not to the caller.
' SetContentFromUrl turns fetched page HTML into the body: it strips the view-state value and form
' action, optionally removes script, makes relative URLs absolute, and adds a plain-text view
' followed by an HTML view. With AreImagesEmbedded, each referenced image is downloaded as a
' linked resource, and only downloads from the content's own host carry SessionCookie and default
' credentials.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports System.Web
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Web.UI
Imports System.Diagnostics
Imports System.Text


Namespace BaseClasses.Utils
Public Class MailSender
    Inherits MailMessage

    ''' <summary>
    ''' Shared across instances; whenever it holds an address, the constructor adds it to the Bcc
    ''' list of every new message.
    ''' </summary>
    Private Shared emailErrorSupport As String = Nothing

    ''' <summary>
    ''' Attached by GetStreamFromURL only to requests whose host passes IsContentHost.
    ''' </summary>
    Dim _sessionCookie As Cookie = Nothing
    Public Property SessionCookie As Cookie
        Get
            Return _sessionCookie
        End Get
        Set(ByVal value As Cookie)
            _sessionCookie = value
        End Set
    End Property

    Dim _EmailServer As SmtpClient
    Public Property EmailServer As SmtpClient
        Get
            Return _EmailServer
        End Get
        Set(value As SmtpClient)
            _EmailServer = value
        End Set
    End Property

    ''' <summary>
    ''' SmtpClient takes its host and other settings from the application configuration; a host of
    ''' "localhost" switches delivery to the IIS pickup directory, so messages are written there
    ''' rather than sent over an SMTP connection.
    ''' </summary>
    Sub New()
        ' create a smtp client
        EmailServer = New SmtpClient()

        ' if the server is setup as localhost
        If EmailServer.Host = "localhost" Then
            ' set the delivery method to localhost
            EmailServer.DeliveryMethod = SmtpDeliveryMethod.PickupDirectoryFromIis
        End If

        ' add support mail
        If Not IsNothing(emailErrorSupport) Then

            Bcc.Add(emailErrorSupport)

        End If

        ' UTF-8 for body and subject keeps non-ASCII text intact; MailSenderInThread also passes
        ' BodyEncoding when it downloads the page content.
        BodyEncoding = Encoding.UTF8
        SubjectEncoding = Encoding.UTF8

    End Sub

    '// add -from and to-

    Public Overridable Sub AddFrom(ByVal fromAddress As String)
        From = New MailAddress(fromAddress)
    End Sub

    Public Overridable Sub AddTo(ByVal toAddress As String)
        ' Each comma-separated piece becomes one MailAddress; an empty piece, such as after a
        ' trailing comma, makes the MailAddress constructor throw, leaving the addresses added
        ' before it in the list.
        For Each email As String In toAddress.Split(",".ToCharArray())

            [To].Add(New MailAddress(email))

        Next

    End Sub

    Public Overridable Sub AddCC(ByVal ccAddress As String)
        ' Same splitting rule as AddTo, applied to the CC list.
        For Each email As String In ccAddress.Split(",".ToCharArray())

            CC.Add(New MailAddress(email))

        Next

    End Sub

    Public Overridable Sub AddBCC(ByVal bccAddress As String)

        For Each email As String In bccAddress.Split(",".ToCharArray())

            Bcc.Add(New MailAddress(email))

        Next

    End Sub

    '// add attachement
    Public Overridable Sub AddAttachment(ByVal attachmentFileName As String)

        Attachments.Add(New Attachment(attachmentFileName))

    End Sub

    '// add Subject
    Public Overridable Sub SetSubject(ByVal subject As String)

        Me.Subject = subject

    End Sub

    '// add content.
    Public Overridable Sub SetContent(ByVal content As String)

        Body = content

    End Sub

    '// False for plain text / True for HTML text
    Public Overridable Sub SetIsHtmlContent(ByVal isHtmlContent As Boolean)

        IsBodyHtml = isHtmlContent

    End Sub

    ''' <summary>
    ''' When True, SetContentFromUrl builds the HTML view through EmbedImages, which requires page
    ''' to be set because page.Server is read.
    ''' </summary>
    Property AreImagesEmbedded() As Boolean = False
    ''' <summary>
    ''' When True, SetContentFromUrl passes the HTML through RemoveJavascript before URL rewriting.
    ''' </summary>
    Private _RemoveJS As Boolean = False
    Public Property RemoveJS() As Boolean
        Get
            Return _RemoveJS
        End Get
        Set(ByVal value As Boolean)
            _RemoveJS = value
        End Set
    End Property

    ' Removes the javascript and unwanted tags from html page.
    ' Removes starting and ending Javascript tags (<script> </script>) and removes 
    ' '<a href="javascript :' from anchor link tags. 
    Private Function RemoveJavascript(html As String) As String

        ' remove javascript from html tag (e.g. onmouseover="MM_swap ...")
        Dim javascriptTagRegexR As String = "(\s)on[\w]+[\s]*=[\s]*((""[^""]*"")|('[^']*'))|(<script.*?>.*?</script>)"

        ' remove spaces new lines, and other separation characters and reduce all to one space
        html = Regex.Replace(html, "\s+", " ")

        ' Collapsing whitespace first lets the non-greedy script pattern match blocks that spanned
        ' several lines, since '.' does not cross newlines without RegexOptions.Singleline; as a
        ' result every line break in the HTML becomes a single space.
        Dim retStr As String = Regex.Replace(html, javascriptTagRegexR, "", RegexOptions.IgnoreCase Or RegexOptions.Multiline)

        ' remove javascript: instruction in href tag (e.g. href="javascript:YourFunc())
        Dim hrefJavascriptRegexR As String = """[\s]*javascript[\s]*:[\s]*[^""]*"""
        ' Any double-quoted value starting with javascript: is emptied, e.g.
        ' href="javascript:go()" becomes href=""; single-quoted values are left unchanged.
        retStr = Regex.Replace(retStr, hrefJavascriptRegexR, """""")
        Return retStr
    End Function

    ''' <summary>
    ''' With a non-empty contentUrl, content is treated as HTML from that page and turned into two
    ''' alternate views; otherwise content is added unchanged as one plain-text view and Body is not
    ''' touched. Each call appends views, so earlier ones stay until CleanAlternateViews.
    ''' </summary>
    Public Overridable Sub SetContentFromUrl(ByVal content As String, ByVal contentUrl As String)

        If Not (IsNothing(contentUrl) OrElse contentUrl = "") Then

            content = RemoveViewState(content)

            content = RemoveFormAction(content)

            If RemoveJS Then
                content = RemoveJavascript(content)
            End If

            ' Stored before EmbedImages runs, because IsContentHost compares each image host
            ' against it when deciding whether to send the session cookie and credentials.
            _contentSourceUrl = contentUrl

            Dim htmlContent As String = UpdateRelativeToFullUrls(content, contentUrl)

            Dim htmlConvertedToPlainText As String = StringUtils.ConvertHTMLToPlainText(htmlContent)


            Dim plainText As AlternateView = Nothing
            Dim HTMLTextWithImages As AlternateView = Nothing
            '// create the plain text version

            Try
                ' A failure here is swallowed and the message then carries only the HTML view.
                plainText = AlternateView.CreateAlternateViewFromString(htmlConvertedToPlainText, Nothing, MediaTypeNames.Text.Plain)
            Catch ex As Exception
            End Try

            '// create the HTML version
            If _AreImagesEmbedded Then
                HTMLTextWithImages = EmbedImages(htmlContent, page.Server)
            Else
                HTMLTextWithImages = AlternateView.CreateAlternateViewFromString(htmlContent, Nothing, MediaTypeNames.Text.Html)

            End If

            If plainText IsNot Nothing Then
                ' Quoted-printable keeps mostly-ASCII text readable while encoding long lines and
                ' non-ASCII bytes.
                plainText.TransferEncoding = System.Net.Mime.TransferEncoding.QuotedPrintable

                ' The plain view is added before the HTML view; in multipart/alternative the last
                ' part a client supports is the preferred one, so HTML-capable clients show the
                ' HTML.
                AlternateViews.Add(plainText)

            End If

            If HTMLTextWithImages IsNot Nothing Then
                HTMLTextWithImages.TransferEncoding = System.Net.Mime.TransferEncoding.QuotedPrintable

                AlternateViews.Add(HTMLTextWithImages)

            End If
        Else

            ' Plain-text branch: no HTML processing, and content is used exactly as given.
            Dim textAlternateView As AlternateView = AlternateView.CreateAlternateViewFromString(content, Nothing, MediaTypeNames.Text.Plain)

            AlternateViews.Add(textAlternateView)

        End If

    End Sub


    ''' <summary>
    ''' Each Clean method resets one part of the message, so the same instance can be filled and
    ''' sent again.
    ''' </summary>
    Public Overridable Sub CleanFrom()
        From = Nothing
    End Sub

    Public Overridable Sub CleanTo()
        [To].Clear()
    End Sub

    Public Overridable Sub CleanCC()
        CC.Clear()
    End Sub

    Public Overridable Sub CleanBCC()
        Bcc.Clear()
    End Sub

    Public Overridable Sub CleanAttachments()
        Attachments.Clear()
    End Sub

    Public Overridable Sub CleanAlternateViews()
        AlternateViews.Clear()
    End Sub

    ''' <summary>
    ''' Checks run in order From, recipients, subject and content, and the first missing one throws;
    ''' that exception, like any from Send itself, is caught and only its message is logged, so
    ''' callers get no error back.
    ''' </summary>
    Public Overridable Sub SendMessage()

        Try

            '// error control for minimum fields necessary for send an email

            If From Is Nothing Then
                Throw New InvalidOperationException("You need to set up (from).")
            End If

            ' At least one address across To, CC and Bcc is enough; the constructor's support Bcc
            ' alone also satisfies this.
            If (([To].Count + CC.Count + Bcc.Count) < 1) Then
                Throw New InvalidOperationException("You need to set up (to) and/or (cc) and/or (bcc).")
            End If

            If Subject.Length < 1 Then
                Throw New InvalidOperationException("You need to set up (subject).")
            End If

            ' Len returns 0 for Nothing, so content counts as present when Body is non-empty or at
            ' least one alternate view exists; SetContentFromUrl only adds views, which is why
            ' Body may stay empty.
            If (Len(Body) + AlternateViews.Count) < 1 Then
                Throw New InvalidOperationException("You need to set up (content).")
            End If

            EmailServer.Send(Me)

        Catch ex As Exception

            MiscUtils.LogApplicationEvent(ex.Message, EventLogEntryType.Error, False)

        End Try

    End Sub

    ''' <summary>
    ''' Only the first action="..." attribute anywhere in the page is removed, case-insensitively;
    ''' Nothing or an empty page is returned as it is. Example: &lt;form method="post"
    ''' action="./Page.aspx"&gt; becomes &lt;form method="post" &gt;.
    ''' </summary>
    Public Overridable Function RemoveFormAction(ByVal htmlPage As String) As String

        If htmlPage <> "" Then

            Dim actionRegex As Match = Regex.Match(htmlPage, "action[ \t\n]*=[ \t\n]*['""][^'""]+['""]", RegexOptions.IgnoreCase)

            If actionRegex.Success Then
                htmlPage = htmlPage.Remove(actionRegex.Index, actionRegex.Length)
            End If

        End If

        Return htmlPage
    End Function

    Public Overridable Function RemoveViewState(ByVal htmlPage As String) As String

        ' Finds the first input named __VIEWSTATE; '.*' is greedy and does not cross newlines, so
        ' the match runs to the last '/>' on that line and can include following tags.
        Dim viewstate As Match = Regex.Match(htmlPage, "<input.*name[ \t\n]*=[ \t\n]*['""]__VIEWSTATE['""].*/>", RegexOptions.IgnoreCase)

        Dim valueRegex As Match

        If viewstate.Success Then

            valueRegex = Regex.Match(viewstate.Value, "value[ \t\n]*=[ \t\n]*['""][^'""]+['""]", RegexOptions.IgnoreCase)

            ' Only a non-empty value attribute is removed; the tag is cut out and reinserted at
            ' the same index without it, e.g. <input type="hidden" name="__VIEWSTATE" value="abc"
            ' /> becomes <input type="hidden" name="__VIEWSTATE"  />.
            If valueRegex.Success Then
                htmlPage = htmlPage.Remove(viewstate.Index, viewstate.Length)
                htmlPage = htmlPage.Insert(viewstate.Index, viewstate.Value.Remove(valueRegex.Index, valueRegex.Length))
            End If

        End If

        Return htmlPage
    End Function

    ''' <summary>
    ''' Rewrites the src of img tags, image inputs and anchors to cid: references, then downloads
    ''' each collected URL and swaps it for the ContentId of a LinkedResource; the returned HTML
    ''' view holds those resources. A URL whose download fails is logged and restored, so that image
    ''' stays a remote link.
    ''' </summary>
    Public Overridable Function EmbedImages(ByVal content As String, ByVal Server As HttpServerUtility) As AlternateView

        Dim htmlView As AlternateView = Nothing
        Dim IDs As New ArrayList()
        Dim strUrl As String

        '// the regular expression will take into consideration 
        '// 3 different: <img>,<input>, and <a> patterns.

        UpdateSrcTag("<img[^>]*", content, IDs)
        UpdateSrcTag("<input[^>]*type[ \t\r]*=[ \t\r]*['""]image['""][^>]*", content, IDs)
        UpdateSrcTag("<a[^>]*", content, IDs)

        '// create an arraylist of the linked resources so 
        '// they can be added to the AlternateView

        Dim resources As New ArrayList()
        strUrl = ""
        Dim postion As Integer = 0

        For i As Integer = postion To IDs.Count - 1
            Try

                strUrl = IDs(i).ToString()

                Dim Url As String = strUrl

                '// create a new linked resource.
                '// save the content id for later

                Dim MyStream As Stream = GetStreamFromURL(strUrl)

                ' GetStreamFromURL returns Nothing on any failure, and LinkedResource rejects a
                ' null stream, so a failed download ends in the Catch below.
                Dim LinkedResource As New LinkedResource(MyStream)

                ' After UpdateSrcTag the content holds cid: plus the URL, so replacing every
                ' occurrence of the URL with the ContentId yields cid: plus the ContentId; other
                ' attributes holding the same URL text are replaced too.
                content = content.Replace(Url, LinkedResource.ContentId)

                resources.Add(LinkedResource)
            Catch ex As Exception
                Dim er As String = ex.Message
                MiscUtils.LogApplicationEvent(er, EventLogEntryType.Error, False)
                ' Undoes the earlier rewrite for this URL so the tag points at the original
                ' address again.
                content = content.Replace("cid:" & strUrl, strUrl)
            End Try
        Next

        '//create the html alternate view and add the 
        '//linkedresources
        htmlView = AlternateView.CreateAlternateViewFromString(content, Nothing, MediaTypeNames.Text.Html)

        ' Linked resources travel with the HTML view as related parts that the cid: references
        ' resolve to.
        For Each LinkedResource As LinkedResource In resources

            htmlView.LinkedResources.Add(LinkedResource)

        Next
        Return htmlView

    End Function

    ''' <summary>
    ''' Regex matches iterate over the string as it was before any edit, while content and
    ''' SrcContent grow four characters per rewritten src, so replacementShift and r map old indexes
    ''' onto the edited strings. Example: with two img tags of one src each, the first gains "cid:",
    ''' so the second tag now starts at its original Index plus 4.
    ''' </summary>
    Private Sub UpdateSrcTag(ByVal pattern As String, ByRef content As String, ByRef IDs As ArrayList)

        Dim matchPosition As Integer
        matchPosition = 0

        Dim tags As Match = Regex.Match(content, pattern, RegexOptions.IgnoreCase)

        Dim replacementShift As Integer = 0     ' hold the shift in the matchPosition
        Dim replacementLengthDifference As Integer
        Dim SrcContent As String, SrcRegex As Match
        Dim r As Integer
        While tags.Success

            matchPosition = tags.Index + replacementShift
            SrcContent = tags.Value

            Dim SrcRegExp As New Regex("(src[ \t\r]*=[ \t\r]*['""])([^'""]+)(['""])", RegexOptions.IgnoreCase)
            SrcRegex = SrcRegExp.Match(SrcContent)
            r = 0
            While SrcRegex.Success
                Dim Url As String = SrcRegex.Groups(2).Value
                Dim IndexOfQuestionMark As Integer = Url.IndexOf("?", StringComparison.InvariantCultureIgnoreCase)
                ' 4 is the length of the "cid:" prefix inserted before each URL.
                replacementLengthDifference = 4
                If IndexOfQuestionMark > 0 Then
                    replacementLengthDifference -=
                        (SrcRegex.Groups(2).Length - Url.Length)
                End If

                SrcContent = SrcContent.Remove(SrcRegex.Index + r, SrcRegex.Length)
                SrcContent = SrcContent.Insert(SrcRegex.Index + r, _
                    SrcRegex.Groups(1).Value + "cid:" + Url + SrcRegex.Groups(3).Value)

                ' The URL without the prefix is what EmbedImages later downloads and searches for.
                IDs.Add(SrcRegex.Groups(2).Value)
                r += replacementLengthDifference

                SrcRegex = SrcRegex.NextMatch()
            End While
            replacementShift += r

            content = content.Remove(matchPosition, tags.Length)
            content = content.Insert(matchPosition, SrcContent)
            tags = tags.NextMatch()
        End While

    End Sub

    '// get file stream from URL
    Private Function GetStreamFromURL(ByVal myURL As String) As Stream
        ' Downloads myURL into memory and returns it as a MemoryStream positioned at its start, or
        ' Nothing when anything fails; the exception text is discarded and the response is always
        ' closed.
        Dim response As HttpWebResponse

        Dim ContentStream As Stream = Nothing
        response = Nothing
        Try
            Dim httpReq As HttpWebRequest
            ' The URL comes from an HTML attribute, so entities such as &amp; are decoded back to
            ' & before the request.
            myURL = HttpUtility.HtmlDecode(myURL)
            httpReq = CType(WebRequest.Create(myURL), HttpWebRequest)


            ' The session cookie and the process's default network credentials go only to hosts
            ' that IsContentHost accepts; any other host receives an anonymous request.
            If IsContentHost(httpReq.RequestUri) Then
                If SessionCookie IsNot Nothing Then
                    httpReq.CookieContainer = New CookieContainer()
                    httpReq.CookieContainer.Add(SessionCookie)
                End If
                httpReq.Credentials = CredentialCache.DefaultNetworkCredentials
            End If
            response = CType(httpReq.GetResponse(), HttpWebResponse)

            Dim stream As Stream = response.GetResponseStream()

            Dim reader As New BinaryReader(stream)
            ' Reads exactly ContentLength bytes, or the whole stream when the length is unknown.
            ' Any exception here or above leaves ContentStream as Nothing.
            Dim imageraw As Byte()
            If response.ContentLength >= 0 Then
                imageraw = reader.ReadBytes(CInt(response.ContentLength))
            Else
                Using buffer As New MemoryStream()
                    stream.CopyTo(buffer)
                    imageraw = buffer.ToArray()
                End Using
            End If

            ' Copying into a MemoryStream lets the response be closed in Finally while the bytes
            ' stay usable by LinkedResource.
            ContentStream = New MemoryStream(imageraw)
        Catch ex As Exception
            Dim er As String = ex.Message
        Finally

            If Not IsNothing(response) Then
                response.Close()
            End If

        End Try

        Return ContentStream

    End Function

    ''' <summary>
    ''' Set by SetContentFromUrl; one of the three host candidates in IsContentHost.
    ''' </summary>
    Private _contentSourceUrl As String = Nothing

    '// true when the target is on the host the page content was loaded from
    Private Function IsContentHost(ByVal target As Uri) As Boolean
        If target Is Nothing Then
            Return False
        End If
        ' Only host names are compared, case-insensitively; scheme and port are ignored, and empty
        ' or non-absolute candidates are skipped, so matching any one of the three is enough.
        For Each candidate As String In New String() {_contentSourceUrl, contentUrl, BaseUrl}
            Dim candidateUri As Uri = Nothing
            If Not String.IsNullOrEmpty(candidate) AndAlso Uri.TryCreate(candidate, UriKind.Absolute, candidateUri) _
                AndAlso String.Equals(candidateUri.Host, target.Host, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Base URL (used to create full path from relative)
    ''' </summary>
    Public Property BaseUrl As String
    ''' <summary>
    ''' Site root worked out by MailSenderInThread.SetContentURL.
    ''' </summary>
    Friend Property RootUrl As String
    ''' <summary>
    ''' Absolute page URL set by MailSenderInThread.SetContentURL; SendMessageInThread fetches it
    ''' and IsContentHost matches against it.
    ''' </summary>
    Friend Property contentUrl As String = Nothing

    Dim _page As Page = Nothing
    ''' <summary>
    ''' Must be set before SetContentFromUrl when AreImagesEmbedded is True;
    ''' MailSenderInThread.SetContentURL sets it and later reads its Session.
    ''' </summary>
    Friend Property page As Page
        Get
            Return _page
        End Get
        Set(value As Page)
            _page = value
        End Set
    End Property

    ''' <summary>
    ''' Makes relative URLs absolute in three passes, over href attributes, src attributes and CSS
    ''' url(...) values, resolving each through GetFullPathFromRelativePathForMail. Values starting
    ''' with http (which includes https) or file: are left alone, and any query string is kept as
    ''' written. An exception stops further rewriting and returns the content with the replacements
    ''' made so far.
    ''' </summary>
    Public Overridable Function UpdateRelativeToFullUrls(ByVal content As String, ByVal contentUrl As String) As String
        Dim counter As Integer = 0

        Try
            Dim m As Match
            m = Regex.Match(content, "(href[ ]*=[ \t\r\n]*['""])([^'""]+)(['""])", RegexOptions.IgnoreCase)
            Dim localUrl As String
            While m.Success
                localUrl = m.Groups(2).ToString()
                If Not localUrl.StartsWith("http", StringComparison.InvariantCultureIgnoreCase) AndAlso Not localUrl.StartsWith("file:", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim before As String = m.Groups(1).ToString()
                    Dim after As String = m.Groups(3).ToString()
                    ' Matches index the string as it was when Regex.Match ran, so counter adds the
                    ' total length change of earlier replacements in this pass.
                    content = content.Remove(m.Index + counter, m.Length)
                    Dim fullUrl As String
                    Dim startOfParameters As Integer
                    Dim query As String = ""
                    ' InStr is 1-based, so startOfParameters - 1 is the zero-based index of '?';
                    ' the query is split off so only the path is resolved.
                    startOfParameters = InStr(localUrl, "?")
                    If startOfParameters > 0 Then
                        query = localUrl.Substring(startOfParameters - 1)
                        localUrl = localUrl.Substring(0, startOfParameters - 1)
                    End If
                    fullUrl = GetFullPathFromRelativePathForMail(contentUrl, localUrl)
                    ' Only the path part changes length. Example: "img/a.png?v=2" splits into
                    ' "img/a.png" (9 characters) and "?v=2"; if the full URL has 30 characters,
                    ' later matches shift by 21.
                    Dim difference As Integer = fullUrl.Length - localUrl.Length
                    content = content.Insert(m.Index + counter, before + fullUrl + query + after)
                    counter += difference
                End If

                m = m.NextMatch()
            End While

            m = Regex.Match(content, "(src[ ]*=[ \t\r\n]*['""])([^'""]+)(['""])", RegexOptions.IgnoreCase)
            ' Reset because this pass matches the content already updated by the href pass.
            counter = 0
            While m.Success
                localUrl = m.Groups(2).ToString()
                If Not localUrl.StartsWith("http", StringComparison.InvariantCultureIgnoreCase) AndAlso Not localUrl.StartsWith("file:", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim before As String = m.Groups(1).ToString()
                    Dim after As String = m.Groups(3).ToString()
                    content = content.Remove(m.Index + counter, m.Length)
                    Dim fullUrl As String
                    Dim startOfParameters As Integer
                    Dim query As String = ""
                    startOfParameters = InStr(localUrl, "?")
                    If startOfParameters > 0 Then
                        query = localUrl.Substring(startOfParameters - 1)
                        localUrl = localUrl.Substring(0, startOfParameters - 1)
                    End If
                    fullUrl = GetFullPathFromRelativePathForMail(contentUrl, localUrl)
                    Dim difference As Integer = fullUrl.Length - localUrl.Length
                    content = content.Insert(m.Index + counter, before + fullUrl + query + after)
                    counter += difference
                End If

                m = m.NextMatch()
            End While

            ' Quotes are optional in url(...); for url('img/bg.png') the groups are "url('",
            ' "img/bg.png" and "')".
            m = Regex.Match(content, "(url\(\s*['""]?)([^'""\)]*)(['""]?\s*\))", RegexOptions.IgnoreCase)
            counter = 0
            While m.Success
                localUrl = m.Groups(2).ToString()
                If Not localUrl.StartsWith("http", StringComparison.InvariantCultureIgnoreCase) AndAlso Not localUrl.StartsWith("file:", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim before As String = m.Groups(1).ToString()
                    Dim after As String = m.Groups(3).ToString()
                    content = content.Remove(m.Index + counter, m.Length)
                    Dim fullUrl As String
                    Dim startOfParameters As Integer
                    Dim query As String = ""
                    startOfParameters = InStr(localUrl, "?")
                    If startOfParameters > 0 Then
                        query = localUrl.Substring(startOfParameters - 1)
                        localUrl = localUrl.Substring(0, startOfParameters - 1)
                    End If
                    fullUrl = GetFullPathFromRelativePathForMail(contentUrl, localUrl)
                    Dim difference As Integer = fullUrl.Length - localUrl.Length
                    content = content.Insert(m.Index + counter, before + fullUrl + query + after)
                    counter += difference
                End If

                m = m.NextMatch()
            End While
        Catch ex As Exception
            Dim er As String = ex.Message
        End Try

        Return content

    End Function


    ''' <summary>
    ''' An absolute localUrl is returned normalized; a relative one, detected by the Uri constructor
    ''' throwing, is resolved against BaseUrl when set, otherwise against pageUrl without its query.
    ''' Example: a page ending in /shop/Cart.aspx?id=5 with localUrl ../img/a.png gives the site's
    ''' /img/a.png. An invalid pageUrl makes UriBuilder throw to the caller.
    ''' </summary>
    Public Function GetFullPathFromRelativePathForMail(ByVal pageUrl As String, ByVal localUrl As String) As String
        Dim finalUrl As Uri

        ' Remove query string
        Dim uriBuilder As New UriBuilder(pageUrl)
        uriBuilder.Query = ""
        pageUrl = uriBuilder.ToString()

        Try
            finalUrl = New Uri(localUrl)
        Catch ex As Exception
            If Not IsNothing(BaseUrl) AndAlso BaseUrl <> "" Then
                ' First try the user defined base url
                pageUrl = BaseUrl

            End If


            finalUrl = New Uri(New Uri(pageUrl), localUrl)
        End Try

        Return finalUrl.AbsoluteUri

    End Function

End Class

End Namespace
