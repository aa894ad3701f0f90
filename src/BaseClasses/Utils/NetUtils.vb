' Provides module-level helpers for server-side web work: probing and downloading URLs with
' HttpWebRequest, editing and reading query strings, redirecting and streaming file attachments
' with cache headers, turning whitespace into HTML, building per-application cookie names, and
' calling a REST host. The REST path runs in order: PostGetCount or PostGetList encrypt the
' serialized XML of each query part into key/value pairs, PostRequest turns them into JSON, and
' PostFinalRequest posts that JSON to a URL built from ApplicationSettings. Failures become
' exception messages through the ConstructXxx helpers. The module keeps no mutable state; cookie
' and response helpers act on HttpContext.Current or on the HttpResponse passed in.
Option Strict On
Option Explicit On

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System
Imports System.Math
Imports Microsoft.VisualBasic
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Web.Configuration
Imports BaseClasses.Data
Imports BaseClasses.Configuration
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Xml
Imports System.Net.Http
Imports System.Threading

Namespace BaseClasses.Utils
''' <summary>
''' A collection of methods that perform advanced operations on a web server.
''' </summary>
Public Module NetUtils

#Region "Web API related"

    ''' <summary>
    ''' Name of the folder that contains Web API controllers.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const FOLDER_NAME_FOR_WEBAPI_CONTROLLERS As String = "Controllers"

#End Region 'Web API related

#Region "HTTP Request related"

    ''' <summary>
    ''' Calls the one-argument TestUrl, which follows redirects with an infinite timeout, up to
    ''' maxAttempts times and stops at the first success. It sleeps after every failed attempt,
    ''' including the last one. For example, maxAttempts 3 with delayMillis 500 and a dead URL sends
    ''' three requests and blocks the thread about 1.5 seconds before returning False.
    ''' </summary>
    Public Function TestUrl(ByVal fullUrl As String, ByVal maxAttempts As Integer, ByVal delayMillis As Integer) As Boolean

        ' Zero or negative attempt counts are rejected before any request is sent, so the loop
        ' below always runs at least once; the message comes from a resource template with its
        ' {Parameter} and {Value} placeholders filled in.
        If maxAttempts < 1 Then
            Throw New ArgumentOutOfRangeException( _
                Nothing, Global.BaseClasses.Resources.RU.GetErrMsg( _
                    Global.BaseClasses.Resources.RU.ErrRes.MustBePositive).Replace("{Parameter}", "maxattempts").Replace( _
                        "{Value}", maxAttempts.ToString()))
        End If

        For attempt As Integer = 1 To maxAttempts
            If TestUrl(fullUrl) Then
                Return True
            End If
            ' A zero or negative delay makes the retries run back to back with no pause.
            If delayMillis > 0 Then
                Thread.Sleep(delayMillis)
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Sends a single request and reports reachability. Status 200 counts as reachable, and so do
    ''' 301 and 302, which only show up here when bAllowAutoRedirect is False. Any other status and
    ''' any exception, including a malformed URL, yield False, so this overload never throws.
    ''' </summary>
    Public Function TestUrl(ByVal fullUrl As String, ByVal bAllowAutoRedirect As Boolean, _
                            ByVal iTimeout As Integer,                                     _
                            Optional ByVal userAgent As String = "",                       _
                            Optional ByVal proxyObj As WebProxy = Nothing) As Boolean

        Dim objResponse As HttpWebResponse = Nothing
        Try
            ' If the URL's scheme does not produce an HttpWebRequest, the DirectCast fails; the
            ' outer Catch turns that failure into False like every other setup error.
            Dim objRequest As HttpWebRequest = DirectCast(HttpWebRequest.Create(fullUrl), HttpWebRequest)
            objRequest.AllowAutoRedirect = bAllowAutoRedirect
            ' The timeout is in milliseconds; the shorter overloads pass -1, which HttpWebRequest
            ' treats as no timeout.
            objRequest.Timeout = iTimeout
            ' Sends the Windows identity the process or impersonated thread is running as, so
            ' endpoints that use integrated authentication can be probed.
            objRequest.Credentials = CredentialCache.DefaultNetworkCredentials

            If userAgent <> "" Then
                objRequest.UserAgent = userAgent
            End If

            If Not IsNothing(proxyObj) Then
                objRequest.Proxy = proxyObj
            End If

            'Try to retrieve a response from the URL.
            Try
                ' HttpWebRequest raises WebException for error statuses such as 404 or 500, so
                ' those reach the WebException Catch below rather than the Else branch.
                objResponse = DirectCast(objRequest.GetResponse(), HttpWebResponse)
                Dim status As HttpStatusCode = objResponse.StatusCode

                If status = HttpStatusCode.OK Then
                    Return True

                ElseIf status = HttpStatusCode.MovedPermanently OrElse _
                       status = HttpStatusCode.Found Then
                    Return True

                Else
                    Return False
                End If

            Catch ex As WebException
                'An exception was thrown, so the request failed.
                Return False
            Finally
                'Close the response.
                If Not IsNothing(objResponse) Then
                    ' The Finally also runs after the Return statements above, so the connection
                    ' is released on every path; leaving responses open can use up the pooled
                    ' connections to a host across repeated probes.
                    objResponse.Close()
                End If
            End Try

        Catch ex As Exception
            'Return a default value of false.
            Return False
        End Try

    End Function

    Public Function TestUrl(ByVal fullUrl As String, ByVal bAllowAutoRedirect As Boolean) As Boolean

        ' -1 means no timeout, so a server that never answers blocks the caller indefinitely.
        Return TestUrl(fullUrl, bAllowAutoRedirect, -1)

    End Function

    Public Function TestUrl(ByVal fullUrl As String) As Boolean

        ' Redirects are followed by default, so a URL that redirects to a reachable page reports
        ' True from the final 200.
        Return TestUrl(fullUrl, True)

    End Function

    ''' <summary>
    ''' Performs a full page request, and returns the response in a String.
    ''' </summary>
    ''' <param name="fullUrl"></param>
    ''' <param name="bAllowAutoRedirect"></param>
    ''' <param name="iTimeout"></param>
    ''' <param name="userAgent">The User-Agent string to be used for the request.  If given a value of empty string or not specified then a default value will be used.</param>
    ''' <param name="proxyObj">The proxy settings to use for the web request.  If given a value of Nothing or not specified, then no proxy will be used.</param>
    ''' <param name="sessionCookie">The user session's ASP.NET SessionId cookie.</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' If a sessionCookie is specified then the response's sessionCookie will be 
    ''' assigned back to the passed parameter value.  Callers can test the returned
    ''' value of the method or parameter value to determine if a new cookie was returned.</remarks>
    Public Function ExecuteUrl(ByVal fullUrl As String, ByVal bAllowAutoRedirect As Boolean, _
                            ByVal iTimeout As Integer,                                     _
                            Optional ByVal userAgent As String = "",                       _
                            Optional ByVal proxyObj As WebProxy = Nothing,         _
                            Optional ByVal responseEncoding As Text.Encoding = Nothing,    _
                            Optional ByRef sessionCookie As Cookie = Nothing) As String

        ' Fetches a URL and returns its body as text, or throws. Status exceptions raised inside
        ' the inner Try are caught again by the outer Catch, so their messages start with "Unable
        ' to execute URL. ". Transport failures (WebException) are wrapped by both Catch blocks
        ' and carry that prefix twice.
        Dim objRequest As HttpWebRequest = Nothing
        Dim objResponse As HttpWebResponse = Nothing
        Try
            objRequest = DirectCast(HttpWebRequest.Create(fullUrl), HttpWebRequest)
            objRequest.Credentials = CredentialCache.DefaultNetworkCredentials
            objRequest.AllowAutoRedirect = bAllowAutoRedirect
            ' The timeout is in milliseconds; -1 from the short overloads means wait indefinitely.
            objRequest.Timeout = iTimeout

            If userAgent <> "" Then
                objRequest.UserAgent = userAgent
            End If

            If Not IsNothing(proxyObj) Then
                objRequest.Proxy = proxyObj
            End If

            ' A CookieContainer is attached only when the caller passes a cookie; without a
            ' container HttpWebResponse leaves its Cookies collection empty, so the ByRef
            ' sessionCookie can only be replaced when one was supplied. CookieContainer.Add
            ' requires the cookie to have a Domain, and the resulting exception is wrapped by the
            ' outer Catch.
            If Not sessionCookie Is Nothing Then
                objRequest.CookieContainer = New CookieContainer
                objRequest.CookieContainer.Add(sessionCookie)
            End If

            'Retrieve the response from the URL.
            Try
                objResponse = DirectCast(objRequest.GetResponse(), HttpWebResponse)
                ' Writes the server's session cookie back through the ByRef parameter, replacing
                ' the caller's object; if the server sets no such cookie, the caller's original
                ' cookie is left in place.
                If Not objResponse.Cookies Is Nothing AndAlso objResponse.Cookies("ASP.NET_sessionID") IsNot Nothing Then
                    sessionCookie = objResponse.Cookies("ASP.NET_sessionID")
                End If

                Dim status As HttpStatusCode = objResponse.StatusCode
                If status = HttpStatusCode.OK Then
                    Dim objStream As Stream = objResponse.GetResponseStream()
                    ' With no encoding given, the body is decoded with Text.Encoding.Default
                    ' regardless of any charset in the response headers; pass responseEncoding
                    ' explicitly for UTF-8 pages.
                    If responseEncoding Is Nothing Then
                        responseEncoding = Text.Encoding.Default
                    End If
                    Dim objStreamReader As New StreamReader(objStream, responseEncoding)
                    ' The body is read completely before the Return leaves the Try, so the Finally
                    ' that closes the response cannot cut the stream short.
                    Dim responseString As String = objStreamReader.ReadToEnd()
                    Return responseString

                ElseIf status = HttpStatusCode.MovedPermanently OrElse _
                       status = HttpStatusCode.Found Then
                    ' This branch is only reachable when bAllowAutoRedirect is False; it turns a
                    ' redirect into an error instead of returning the redirect page's content.
                    Throw New Exception( _
                        String.Format( _
                            "Unable to read response content.  URL has moved. StatusCode={0}.", _
                                objResponse.StatusCode))
                ElseIf status = HttpStatusCode.NotFound Then
                    Throw New Exception( _
                        String.Format( _
                            "Unable to read response content. URL not found. StatusCode={0}.", _
                                objResponse.StatusCode))
                Else
                    Throw New Exception( _
                        String.Format( _
                            "Unable to read response content. StatusCode={0}.", _
                                objResponse.StatusCode))
                End If

            Catch ex As WebException
                ' WebException covers timeouts, name-resolution and connection failures as well as
                ' 4xx/5xx statuses; the original exception is kept as InnerException.
                Throw New Exception("Unable to execute URL. " + ex.Message, ex)
            Finally
                'Close the response.
                If Not IsNothing(objResponse) Then
                    objResponse.Close()
                End If
            End Try

        Catch ex As Exception
            Throw New Exception("Unable to execute URL. " + ex.Message, ex)
        End Try

    End Function

    Public Function ExecuteUrl(ByVal fullUrl As String, ByVal bAllowAutoRedirect As Boolean) As String

        ' Uses an infinite timeout (-1) and the default user agent, no proxy, Encoding.Default and
        ' no session cookie.
        Return ExecuteUrl(fullUrl, bAllowAutoRedirect, -1)

    End Function

    Public Function ExecuteUrl(ByVal fullUrl As String) As String

        ' Follows redirects, so a 301/302 from the target resolves to the final page's content
        ' rather than an exception.
        Return ExecuteUrl(fullUrl, True)

    End Function

    Public Function AddUrlParam(ByVal url As String, _
                                ByVal paramName As String, ByVal paramValue As String) As String

        ' Encodes both the name and the value, so AddUrlParam("p.aspx", "q", "a b") returns
        ' "p.aspx?q=a+b", because HttpUtility.UrlEncode turns a space into "+".
        Return AddUrlParam(url, paramName, paramValue, True, True)

    End Function

    ''' <summary>
    ''' Appends without checking for an existing parameter of the same name, so calling it twice
    ''' with "x" produces "x=1&amp;x=2". The separator depends on the URL's current end: "p.aspx"
    ''' becomes "p.aspx?q=2", "p.aspx?" or "p.aspx?a=1&amp;" get "q=2" with no extra separator, and
    ''' "p.aspx?a=1" becomes "p.aspx?a=1&amp;q=2".
    ''' </summary>
    Public Function AddUrlParam(ByVal url As String, _
                                ByVal paramName As String, ByVal paramValue As String, _
                                ByVal bEncodeParamName As Boolean, _
                                ByVal bEncodeParamValue As Boolean) As String

        'Encode parameter name and value.
        If bEncodeParamName Then paramName = HttpUtility.UrlEncode(paramName)
        If bEncodeParamValue Then paramValue = HttpUtility.UrlEncode(paramValue)

        'Add parameter to url.
        If url.IndexOf("?", StringComparison.InvariantCulture) < 0 Then
            url += "?" + paramName + "=" + paramValue
        ElseIf url.EndsWith("?", StringComparison.InvariantCulture) OrElse url.EndsWith("&", StringComparison.InvariantCulture) Then
            url += paramName + "=" + paramValue
        Else
            url += "&" + paramName + "=" + paramValue
        End If

        Return url

    End Function

    ''' <summary>
    ''' Removes up to count occurrences of a query parameter, matching names case-insensitively on
    ''' the text before "=". A negative count removes all matches, and a count of 0 removes none.
    ''' bRemoveFromRight picks which end the removal starts from. For "a?x=1&amp;y=2&amp;x=3" with
    ''' name "x" and count 1, removing from the right gives "a?x=1&amp;y=2", and removing from the
    ''' left gives "a?y=2&amp;x=3".
    ''' </summary>
    Public Function RemoveUrlParam(ByVal url As String, ByVal paramName As String, _
                            ByVal count As Integer, _
                            ByVal bRemoveFromRight As Boolean, _
                            ByVal bMatchEncodedName As Boolean, _
                            ByVal bMatchDecodedName As Boolean) As String

        'Find the querystring and exit if not found.
        Dim queryString As String
        If url.IndexOf("?", StringComparison.InvariantCulture) >= 0 Then
            ' Everything after the first "?" is treated as the query; a URL with no "?" or ending
            ' in "?" is returned unchanged.
            queryString = url.Substring(1 + url.IndexOf("?", StringComparison.InvariantCulture))
        Else
            queryString = ""
        End If
        If queryString.Length < 1 Then
            Return url
        End If

        'Get unencoded paramName.
        Dim unencodedName As String = paramName.ToLower( _
            System.Globalization.CultureInfo.InvariantCulture)

        'Get encoded paramName.
        Dim encodedName As String = _
            HttpUtility.UrlEncode(paramName). _
                ToLower(Globalization.CultureInfo.InvariantCulture)

        'Get decoded paramName.
        Dim decodedName As String = _
            HttpUtility.UrlDecode(paramName). _
                ToLower(Globalization.CultureInfo.InvariantCulture)

        'Get param strings and load into ArrayList.
        Dim params As String() = queryString.Split("&".ToCharArray())
        Dim list As New ArrayList(params)
        If Not bRemoveFromRight Then list.Reverse()

        'Remove param(s) that match paramName.
        Dim index As Integer
        Dim iRemoveCount As Integer = 0
        ' Walking backwards keeps RemoveAt from shifting entries that have not been visited yet.
        For index = list.Count - 1 To 0 Step -1
            ' The limit is checked before each entry, so count 0 exits at once, and any negative
            ' count never stops the loop early.
            If count >= 0 AndAlso iRemoveCount >= count Then
                Exit For
            End If

            Dim paramString = CType(list(index), String)

            'Get unencoded param name.
            Dim unencodedParamName As String
            If paramString.IndexOf("=", StringComparison.InvariantCulture) >= 0 Then
                unencodedParamName = paramString.Substring(0, paramString.IndexOf("=", StringComparison.InvariantCulture)).ToLower(System.Globalization.CultureInfo.InvariantCulture)
            Else
                ' A segment without "=" such as "flag" is treated as a bare name, so it can be
                ' removed just like "flag=1".
                unencodedParamName = paramString.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            End If

            'If the name matches the specified name then remove it.
            If (unencodedParamName = unencodedName) OrElse _
                (bMatchEncodedName AndAlso unencodedParamName = encodedName) OrElse _
                (bMatchDecodedName AndAlso unencodedParamName = decodedName) Then
                list.RemoveAt(index)
                iRemoveCount += 1
            End If
        Next

        'If nothing removed then exit.
        If iRemoveCount < 1 Then
            ' When nothing matched, the exact original URL comes back, with its casing and any
            ' empty segments intact.
            Return url
        End If

        'Create final querystring.
        Dim sQueryString As String
        If Not bRemoveFromRight Then list.Reverse()
        If list.Count > 0 Then
            ' If every parameter was removed, the "?" is dropped as well, so "a?x=1" becomes "a".
            sQueryString = "?" + Join(list.ToArray(), "&")
        Else
            sQueryString = ""
        End If

        'Create final url.
        Dim finalUrl As String
        ' Only the part before the first "?" is kept verbatim; the rebuilt query replaces the
        ' rest.
        finalUrl = url.Substring(0, url.IndexOf("?", StringComparison.InvariantCulture)) + _
                    sQueryString

        Return finalUrl

    End Function

    ''' <summary>
    ''' Returns the raw query-string value, or Nothing when the parameter is absent. The alert is
    ''' only registered on the page; it never stops the caller, which gets the value back
    ''' regardless.
    ''' </summary>
    Public Function GetUrlParam(ByVal requester As System.Web.UI.Control, _
                                ByVal paramName As String, _
                                ByVal bShowAlertIfEmpty As Boolean) As String

        Dim value As String
        'Since HttpRequest converts spaces to underscore but not the other way around,
        'we need to convert spaces to underscore for the following statement to work for case when the param value contains spaces
        value = requester.Page.Request.QueryString.Item(paramName.Replace(" ", "_")) 
        ' Len treats Nothing as length 0, so a missing parameter and an empty one both trigger the
        ' alert.
        If bShowAlertIfEmpty AndAlso Len(value) < 1 Then
            MiscUtils.RegisterJScriptAlert( _
                requester, _
                "InvalidUrlParam:" + paramName, _
                Global.BaseClasses.Resources.RU.GetWrnMsg_MissingUrlParam(paramName))
        End If

        Return value

    End Function

    ''' <summary>
    ''' Runs at most one check, in order: empty, non-numeric, non-integer; the first one that fails
    ''' registers its alert and the rest are skipped. With both numeric flags set, "2.5" passes
    ''' IsNumeric but fails the integer test, because CDbl gives 2.5 and Floor gives 2. If
    ''' bShowAlertIfEmpty is False, an empty value falls through to the numeric checks and is
    ''' reported as non-numeric.
    ''' </summary>
    Public Function GetUrlParam(ByVal requester As System.Web.UI.Control, _
                                ByVal paramName As String, _
                                ByVal bShowAlertIfEmpty As Boolean, _
                                ByVal bShowAlertIfNonNumeric As Boolean, _
                                ByVal bShowAlertIfNonInteger As Boolean) As String

        Dim value As String
        value = requester.Page.Request.QueryString.Item(paramName.Replace(" ", "_"))
        If bShowAlertIfEmpty AndAlso Len(value) < 1 Then
            MiscUtils.RegisterJScriptAlert( _
                requester, _
                "InvalidUrlParam:" + paramName, _
                Global.BaseClasses.Resources.RU.GetWrnMsg_MissingUrlParam(paramName))

        ElseIf bShowAlertIfNonNumeric AndAlso Not IsNumeric(value) Then
            MiscUtils.RegisterJScriptAlert( _
                requester, _
                "InvalidUrlParam:" + paramName, _
                Global.BaseClasses.Resources.RU.GetWrnMsg_MissingUrlParam_Num(paramName))

        ElseIf bShowAlertIfNonInteger AndAlso (Not IsNumeric(value) OrElse CDbl(value) <> Floor(CDbl(value))) Then
            MiscUtils.RegisterJScriptAlert( _
                requester, _
                "InvalidUrlParam:" + paramName, _
                Global.BaseClasses.Resources.RU.GetWrnMsg_MissingUrlParam_Int(paramName))
        End If

        Return value

    End Function

    ''' <summary>
    ''' Overcoming a known issue with Response.Redirect.
    ''' </summary>
    ''' <param name="url"></param>
    ''' <param name="response"></param>
    ''' <param name="preventResponseCaching">flag to prevent or not response caching</param>
    ''' <remarks></remarks>
    Public Sub RedirectClientLocation(ByVal url As String, ByVal response As System.Web.HttpResponse, ByVal preventResponseCaching As Boolean)
        ' See Accessing the Browser History After Calling ResponseRedirect in http://www.4guysfromrolla.com/articles/102403-1.aspx
        ' See http://support.microsoft.com/?kbid=312629
        response.ClearContent()
        ' Cache headers have to be set before Redirect, because Redirect ends the response and
        ' nothing after it runs.
        If preventResponseCaching Then
            SetResponseUncacheable(response)
        End If
        ' Response.Redirect with its default end-response behavior sends a 302 and stops page
        ' execution by raising ThreadAbortException, so code placed after this call never runs.
        response.Redirect(url)

    End Sub

    ''' <summary>
    ''' Overcoming a known issue with Response.Redirect.
    ''' </summary>
    ''' <param name="url"></param>
    ''' <param name="response"></param>
    ''' <param name="preventResponseCaching">flag to prevent or not response caching</param>
    ''' <remarks></remarks>
    Public Sub ReplaceClientLocation(ByVal url As String, ByVal response As System.Web.HttpResponse, ByVal preventResponseCaching As Boolean)
        ' Unlike a 302 redirect, this sends a tiny page that calls location.replace, so the
        ' browser swaps the current history entry instead of adding a new one. ClearContent drops
        ' any body already buffered but keeps headers.
        response.ClearContent()
        If preventResponseCaching Then
            SetResponseUncacheable(response)
        End If
        response.Write("<html>")
        ' The URL is encoded first for the single-quoted JavaScript string and then for the
        ' double-quoted HTML attribute. The browser undoes the attribute encoding before it runs
        ' the script, so swapping the two encodings would let quotes in the URL break out of the
        ' string.
        response.Write("<body onload=""javascript:location.replace('" + HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(url)) + "')"">")
        response.Write("</body>")
        response.Write("</html>")
        ' Ends the request immediately, so the caller's remaining page processing and rendering
        ' never run.
        response.End()

    End Sub

    ''' <summary>
    ''' A zero max-age plus an expiry of DateTime tick 0, which is far in the past, tells clients
    ''' and proxies the response is already stale; SetNoServerCaching also keeps it out of the
    ''' ASP.NET output cache.
    ''' </summary>
    Public Sub SetResponseUncacheable(ByVal response As System.Web.HttpResponse)
        response.Cache.SetMaxAge(New TimeSpan(0))
        response.Cache.SetExpires(New DateTime(0))
        response.Cache.SetNoServerCaching()
        response.Cache.SetCacheability(HttpCacheability.NoCache)

    End Sub

    ''' <summary>
    ''' Uses the same immediate expiry and no server caching as SetResponseUncacheable, except that
    ''' cacheability is Private rather than NoCache. Private lets only the client keep its own copy,
    ''' which the attachment writers below depend on when they call it.
    ''' </summary>
    Public Sub SetResponseCacheable(ByVal response As System.Web.HttpResponse)
        response.Cache.SetCacheability(HttpCacheability.Private)
        response.Cache.SetMaxAge(New TimeSpan(0))
        response.Cache.SetExpires(New DateTime(0))
        response.Cache.SetNoServerCaching()

    End Sub

    Public Sub WriteResponseAttachment( _
        ByVal response As System.Web.HttpResponse, ByVal fileName As String, _
        ByVal fileContent As String)

        ' NOTE: Tried but failed to show save-as dialog when opened 
        ' from href with same behavior in all browsers.

        ' Tried writing the file inside an Excel object model and then writing
        ' its contents to the response object.  Did not work because some characters
        ' simply don't display properly when directly injected into the browser
        ' output stream.  This is probably because lcid, codepage, encoding, etc
        ' need to be overridden inside response output stream -or- injected into
        ' the content itself.  Because it could not easily be determined how to do either
        ' of these we simply opted to dump the Excel file to the stream as UTF8 encoding.

        ' Define the output content type.
        response.ClearHeaders()
        ' ClearHeaders and Clear discard whatever the page had already buffered, so only the
        ' attachment is sent; this only works while the output is still buffered and unsent.
        response.Clear()
        SetResponseCacheable(response)
        ' Always octet-stream, whatever the file extension, so the browser treats the content as a
        ' download rather than rendering it.
        response.ContentType = "APPLICATION/OCTET-STREAM"

        ' Sets the HTTP response header to force IE to open a 'Save As'.
        response.AppendHeader("Content-Disposition", "attachment; filename=""" & fileName & """")

        ' Write the content to the output stream.
        response.ContentEncoding = System.Text.Encoding.UTF8
        ' ContentEncoding is set before Write so the string is turned into UTF-8 bytes; setting it
        ' afterwards would not change text already written. The file name goes inside the quotes
        ' exactly as given.
        response.Write(fileContent)

        ' End the response.
        response.End()

    End Sub

    Public Sub WriteResponseTextAttachment( _
        ByVal response As System.Web.HttpResponse, ByVal fileName As String, _
        ByVal fileContent As String)

        ' NOTE: When opened, the browser will display file according to 
        ' file extension provided in file name.

        ' Define the output content type.
        response.ClearHeaders()
        response.Clear()
        SetResponseCacheable(response)

        ' The extension is lowercased so "README.TXT" and "readme.txt" get the same type; any
        ' extension other than htm, html or xml, including none at all, is sent as text/plain.
        Dim ext As String = FileUtils.GetFileExtension(fileName).ToLower(System.Globalization.CultureInfo.InvariantCulture)
        Select Case ext
            Case "txt"
                response.ContentType = "text/plain"
            Case "htm", "html"
                response.ContentType = "text/html"
            Case "xml"
                response.ContentType = "text/xml"
            Case Else
                response.ContentType = "text/plain"
        End Select

        ' Sets the HTTP response header to force IE to open a 'Save As'.
        response.AppendHeader("Content-Disposition", "attachment; filename=""" & fileName & """")
        response.ContentEncoding = System.Text.Encoding.UTF8
        response.Write(fileContent)

        ' End the reponse.    
        response.End()

    End Sub

    ''' <summary>
    ''' Sends a byte array, skipping its first offset bytes when 0 &lt; offset &lt; length. A
    ''' Nothing array becomes an empty body. For 10 bytes with offset 4, bytes 4 to 9 (six bytes)
    ''' are sent; an offset of 0, a negative offset, or one of 10 or more sends all 10 bytes.
    ''' </summary>
    Public Sub WriteResponseBinaryAttachment( _
        ByVal response As System.Web.HttpResponse, ByVal fileName As String, _
        ByVal fileContent As Byte(), ByVal offset As Integer, _
        ByVal asAttachment As Boolean)

        ' If fileContnet is not present then generate something that
        ' should result in a zero length contentbody.
        If IsNothing(fileContent) Then
            fileContent = CType(Array.CreateInstance(GetType(Byte), 0), Byte())
        End If

        ' Adjust for offset, if any.
        If offset > 0 And fileContent.Length > offset Then
            ' Copies the tail through a MemoryStream so fileContent becomes a new array holding
            ' just the bytes after offset.
            Dim ms As New System.IO.MemoryStream()
            ms.Write(fileContent, offset, fileContent.Length - offset)
            fileContent = ms.ToArray()
        End If

        ' Define the output content type.
        response.ClearHeaders()
        response.Clear()
        SetResponseCacheable(response)
        ' GetContentType compares exact lowercase strings with no leading dot, so lowercasing here
        ' is what lets "REPORT.PDF" map to application/pdf.
        Dim ext As String = FileUtils.GetFileExtension(fileName).ToLower(System.Globalization.CultureInfo.InvariantCulture)
        response.ContentType = GetContentType(ext)

        ' Optionally sets the HTTP response header to force IE to open a 'Save As'.
        If asAttachment Then
            ' Without this header the browser is free to show the content inline according to its
            ' content type, for example displaying a PDF in the window.
            response.AppendHeader("Content-Disposition", "attachment; filename=""" & fileName & """")
        End If

        ' Write the content to the output stream.
        response.BinaryWrite(fileContent)

        ' End the reponse.    
        response.End()

    End Sub

    ''' <summary>
    ''' Maps an extension to a MIME type by exact, case-sensitive match; pass it lowercased and
    ''' without the dot. Unknown, empty or uppercase extensions fall back to
    ''' application/octet-stream. Select Case uses the first clause that matches, so an extension
    ''' listed twice takes the earlier mapping; "cdf", for instance, resolves to application/x-cdf.
    ''' </summary>
    Public Function GetContentType(ByVal ext As String) As String

        ' Initialize to default
        Dim contentType As String = "application/octet-stream"

        Select Case ext
            Case "evy"
                contentType = "application/envoy"
            Case "fif"
                contentType = "application/fractals"
            Case "spl"
                contentType = "application/futuresplash"
            Case "hta"
                contentType = "application/hta"
            Case "acx"
                contentType = "application/internet-property-stream"
            Case "hqx"
                contentType = "application/mac-binhex40"
            Case "doc", "dot"
                contentType = "application/msword"
            Case "docx"
                contentType = "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
            Case "dotx"
                contentType = "application/vnd.openxmlformats-officedocument.wordprocessingml.template"
            Case "*", "bin", "class", "dms", "exe", "lha", "lzh"
                contentType = "application/octet-stream"
            Case "oda"
                contentType = "application/oda"
            Case "axs"
                contentType = "application/olescript"
            Case "pdf"
                contentType = "application/pdf"
            Case "prf"
                contentType = "application/pics-rules"
            Case "p10"
                contentType = "application/pkcs10"
            Case "crl"
                contentType = "application/pkix-crl"
            Case "ai", "eps", "ps"
                contentType = "application/postscript"
            Case "rtf"
                contentType = "application/rtf"
            Case "setpay"
                contentType = "application/set-payment-initiation"
            Case "setreg"
                contentType = "application/set-registration-initiation"
            Case "xla", "xlc", "xlm", "xls", "xlt", "xlw"
                contentType = "application/vnd.ms-excel"
            Case "xlsx"
                contentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
            Case "xltx"
                contentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.template"
            Case "msg"
                contentType = "application/vnd.ms-outlook"
            Case "sst"
                contentType = "application/vnd.ms-pkicertstore"
            Case "cat"
                contentType = "application/vnd.ms-pkiseccat"
            Case "stl"
                contentType = "application/vnd.ms-pkistl"
            Case "pot", "pps", "ppt"
                contentType = "application/vnd.ms-powerpoint"
            Case "pptx"
                contentType = "application/vnd.openxmlformats-officedocument.presentationml.presentation"
            Case "potx"
                contentType = "application/vnd.openxmlformats-officedocument.presentationml.template"
            Case "ppsx"
                contentType = "application/vnd.openxmlformats-officedocument.presentationml.slideshow"
            Case "mpp"
                contentType = "application/vnd.ms-project"
            Case "wcm", "wdb", "wks", "wps"
                contentType = "application/vnd.ms-works"
            Case "hlp"
                contentType = "application/winhlp"
            Case "bcpio"
                contentType = "application/x-bcpio"
            Case "cdf"
                contentType = "application/x-cdf"
            Case "z"
                contentType = "application/x-compress"
            Case "tgz"
                contentType = "application/x-compressed"
            Case "cpio"
                contentType = "application/x-cpio"
            Case "csh"
                contentType = "application/x-csh"
            Case "dcr", "dir", "dxr"
                contentType = "application/x-director"
            Case "dvi"
                contentType = "application/x-dvi"
            Case "gtar"
                contentType = "application/x-gtar"
            Case "gz"
                contentType = "application/x-gzip"
            Case "hdf"
                contentType = "application/x-hdf"
            Case "ins", "isp"
                contentType = "application/x-internet-signup"
            Case "iii"
                contentType = "application/x-iphone"
            Case "js"
                contentType = "application/x-javascript"
            Case "latex"
                contentType = "application/x-latex"
            Case "mdb"
                contentType = "application/x-msaccess"
            Case "crd"
                contentType = "application/x-mscardfile"
            Case "clp"
                contentType = "application/x-msclip"
            Case "dll"
                contentType = "application/x-msdownload"
            Case "m13", "m14", "mvb"
                contentType = "application/x-msmediaview"
            Case "wmf"
                contentType = "application/x-msmetafile"
            Case "mny"
                contentType = "application/x-msmoney"
            Case "pub"
                contentType = "application/x-mspublisher"
            Case "scd"
                contentType = "application/x-msschedule"
            Case "trm"
                contentType = "application/x-msterminal"
            Case "wri"
                contentType = "application/x-mswrite"
            Case "cdf", "nc"
                contentType = "application/x-netcdf"
            Case "pma", "pmc", "pml", "pmr", "pmw"
                contentType = "application/x-perfmon"
            Case "p12", "pfx"
                contentType = "application/x-pkcs12"
            Case "p7b", "spc"
                contentType = "application/x-pkcs7-certificates"
            Case "p7r"
                contentType = "application/x-pkcs7-certreqresp"
            Case "p7c", "p7m"
                contentType = "application/x-pkcs7-mime"
            Case "p7s"
                contentType = "application/x-pkcs7-signature"
            Case "sh"
                contentType = "application/x-sh"
            Case "shar"
                contentType = "application/x-shar"
            Case "swf"
                contentType = "application/x-shockwave-flash"
            Case "sit"
                contentType = "application/x-stuffit"
            Case "sv4cpio"
                contentType = "application/x-sv4cpio"
            Case "sv4crc"
                contentType = "application/x-sv4crc"
            Case "tar"
                contentType = "application/x-tar"
            Case "tcl"
                contentType = "application/x-tcl"
            Case "tex"
                contentType = "application/x-tex"
            Case "texi", "texinfo"
                contentType = "application/x-texinfo"
            Case "roff", "t", "tr"
                contentType = "application/x-troff"
            Case "man"
                contentType = "application/x-troff-man"
            Case "me"
                contentType = "application/x-troff-me"
            Case "ms"
                contentType = "application/x-troff-ms"
            Case "ustar"
                contentType = "application/x-ustar"
            Case "src"
                contentType = "application/x-wais-source"
            Case "cer", "crt", "der"
                contentType = "application/x-x509-ca-cert"
            Case "pko"
                contentType = "application/ynd.ms-pkipko"
            Case "zip"
                contentType = "application/zip"
            Case "au", "snd"
                contentType = "audio/basic"
            Case "mid", "rmi"
                contentType = "audio/mid"
            Case "mp3"
                contentType = "audio/mpeg"
            Case "aif", "aifc", "aiff"
                contentType = "audio/x-aiff"
            Case "m3u"
                contentType = "audio/x-mpegurl"
            Case "ra", "ram"
                contentType = "audio/x-pn-realaudio"
            Case "wav"
                contentType = "audio/x-wav"
            Case "bmp"
                contentType = "image/bmp"
            Case "cod"
                contentType = "image/cis-cod"
            Case "gif"
                contentType = "image/gif"
            Case "ief"
                contentType = "image/ief"
            Case "jpe", "jpeg", "jpg"
                contentType = "image/jpeg"
            Case "jfif"
                contentType = "image/pipeg"
            Case "svg"
                contentType = "image/svg+xml"
            Case "tif", "tiff"
                contentType = "image/tiff"
            Case "ras"
                contentType = "image/x-cmu-raster"
            Case "cmx"
                contentType = "image/x-cmx"
            Case "ico"
                contentType = "image/x-icon"
            Case "pnm"
                contentType = "image/x-portable-anymap"
            Case "pbm"
                contentType = "image/x-portable-bitmap"
            Case "pgm"
                contentType = "image/x-portable-graymap"
            Case "ppm"
                contentType = "image/x-portable-pixmap"
            Case "rgb"
                contentType = "image/x-rgb"
            Case "xbm"
                contentType = "image/x-xbitmap"
            Case "xpm"
                contentType = "image/x-xpixmap"
            Case "xwd"
                contentType = "image/x-xwindowdump"
            Case "mht", "mhtml", "nws"
                contentType = "message/rfc822"
            Case "css"
                contentType = "text/css"
            Case "323"
                contentType = "text/h323"
            Case "htm", "html", "stm"
                contentType = "text/html"
            Case "uls"
                contentType = "text/iuls"
            Case "bas", "c", "h", "txt"
                contentType = "text/plain"
            Case "rtx"
                contentType = "text/richtext"
            Case "sct"
                contentType = "text/scriptlet"
            Case "tsv"
                contentType = "text/tab-separated-values"
            Case "htt"
                contentType = "text/webviewhtml"
            Case "htc"
                contentType = "text/x-component"
            Case "etx"
                contentType = "text/x-setext"
            Case "vcf"
                contentType = "text/x-vcard"
            Case "mp2", "mpa", "mpe", "mpeg", "mpg", "mpv2"
                contentType = "video/mpeg"
            Case "mov", "qt"
                contentType = "video/quicktime"
            Case "lsf", "lsx"
                contentType = "video/x-la-asf"
            Case "asf", "asr", "asx"
                contentType = "video/x-ms-asf"
            Case "avi"
                contentType = "video/x-msvideo"
            Case "movie"
                contentType = "video/x-sgi-movie"
            Case "flr", "vrml", "wrl", "wrz", "xaf", "xof"
                contentType = "x-world/x-vrml"
            Case Else
                contentType = "application/octet-stream"
        End Select

        Return contentType

    End Function

    ''' <summary>
    ''' Two Nothing arguments compare equal, and exactly one Nothing compares unequal. Otherwise
    ''' both the request URL and urlString are resolved against the request URL, so a relative
    ''' string such as "a.aspx" on a request for ".../app/a.aspx" resolves to the same absolute Uri
    ''' and compares True. Any resolution error gives False.
    ''' </summary>
    Public Function IsEqual(ByVal r As HttpRequest, ByVal urlString As String) As Boolean
        If IsNothing(r) AndAlso IsNothing(urlString) Then
            Return True
        ElseIf IsNothing(r) OrElse IsNothing(urlString) Then
            Return False
        Else
            Try
                Dim urlResolver As New XmlUrlResolver
                Dim uriRequest As Uri = urlResolver.ResolveUri(r.Url, r.Url.ToString)
                Dim uriCompare As Uri = urlResolver.ResolveUri(r.Url, urlString)
                ' Object.Equals calls Uri.Equals, so the comparison is between the resolved
                ' absolute URIs rather than the raw strings.
                Return Object.Equals(uriRequest, uriCompare)
            Catch
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Only whitespace is replaced; characters such as "&lt;" and "&amp;" pass through untouched,
    ''' so the input must already be HTML-encoded if it can contain markup. Nothing and empty
    ''' strings are returned unchanged because Len treats both as 0.
    ''' </summary>
    Public Function HtmlEncodeWhiteSpace(ByVal s As String) As String
        If Len(s) > 0 Then
            s = s.Replace(" ", "&nbsp;")
            s = s.Replace(vbTab, "&nbsp;&nbsp;&nbsp;&nbsp;")
            ' CRLF is replaced before lone CR and LF so a Windows line break yields one <br>
            ' rather than two; "a  b" & vbCrLf & "c" becomes "a&nbsp;&nbsp;b<br>c".
            s = s.Replace(vbCrLf, "<br>")
            s = s.Replace(vbCr, "<br>")
            s = s.Replace(vbLf, "<br>")
        End If

        Return s

    End Function

    ''' <summary>
    ''' Same as HtmlEncodeWhiteSpace, except the first space of each run stays a real space so the
    ''' browser can still wrap lines there: "a   b" becomes "a &amp;nbsp;&amp;nbsp;b".
    ''' </summary>
    Public Function HtmlEncodeWhiteSpaceAllowWrap(ByVal s As String) As String
        If Len(s) > 0 Then
            s = ReplaceSpacesExceptOne(s)
            s = s.Replace(vbTab, "&nbsp;&nbsp;&nbsp;&nbsp;")
            s = s.Replace(vbCrLf, "<br>")
            s = s.Replace(vbCr, "<br>")
            s = s.Replace(vbLf, "<br>")
        End If

        Return s

    End Function

    ''' <summary>
    ''' Copies the string one character at a time, keeping the first space of each run and writing
    ''' the six characters of "&amp;nbsp;" for each later space in the same run.
    ''' </summary>
    Private Function ReplaceSpacesExceptOne(ByVal s As String) As String

        If String.IsNullOrEmpty(s) Then
            Return s
        End If

        Dim sArray As Char() = s.ToCharArray()
        Dim newList As New Generic.List(Of Char)

        Dim lastWasSpace As Boolean = False
        Dim nbsp As Char() = "&nbsp;".ToCharArray()

        For Each c As Char In sArray
            If c = " "c Then
                If lastWasSpace Then
                    newList.AddRange(nbsp)
                Else
                    newList.Add(c)
                    lastWasSpace = True
                End If
            Else
                newList.Add(c)
                ' Any non-space character, including a tab or line break, ends a run, so the next
                ' space is kept as a real space.
                lastWasSpace = False
            End If
        Next

        Return New String(newList.ToArray)

    End Function

    ''' <summary>
    ''' Requests the URL with a one-second timeout and returns the cookies the server set, as held
    ''' in the CookieContainer for the request URI. Any failure returns Nothing instead of throwing,
    ''' including a timeout, an error status or a bad URL.
    ''' </summary>
    Public Function GetUrlCookies(ByVal fullUrl As String) As CookieCollection

        Dim objResponse As HttpWebResponse = Nothing
        Try
            Dim objRequest As HttpWebRequest = DirectCast(HttpWebRequest.Create(fullUrl), HttpWebRequest)
            objRequest.Timeout = 1000
            ' The container is what makes HttpWebRequest capture Set-Cookie headers; without it
            ' the returned collection would always be empty.
            objRequest.CookieContainer = New CookieContainer
            objRequest.Credentials = CredentialCache.DefaultNetworkCredentials
            objResponse = DirectCast(objRequest.GetResponse(), HttpWebResponse)
            ' Replaces the response's collection with the container's cookies for the original
            ' request URI, and returns that collection.
            objResponse.Cookies = objRequest.CookieContainer.GetCookies(objRequest.RequestUri)
            Return objResponse.Cookies

        Catch
            Return Nothing

        Finally
            If Not IsNothing(objResponse) Then
                objResponse.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Prepares general client data for html display.
    ''' </summary>
    ''' <param name="stringToEncode">string to format for html display.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EncodeStringForHtmlDisplay(ByVal stringToEncode As String) As String
        ' Nothing is passed back as Nothing; an empty string goes through the replacements and
        ' comes back empty.
        If IsNothing(stringToEncode) Then
            Return stringToEncode
        End If
        Dim sb As New System.Text.StringBuilder(stringToEncode)
        ' Line breaks are handled before tabs and spaces, CRLF first so that a Windows line break
        ' becomes a single <br>.
        sb.Replace(vbCrLf, "<br>")  ' Windows
        sb.Replace(vbCr, "<br>")    ' Mac
        sb.Replace(vbLf, "<br>")    ' Unix
        sb.Replace(vbTab, "&nbsp;&nbsp;&nbsp;&nbsp;")
        ' Only pairs of spaces are replaced, left to right, so a single space stays breakable and
        ' three spaces become "&nbsp;&nbsp; ".
        sb.Replace("  ", "&nbsp;&nbsp;")
        Return sb.ToString()
    End Function

#End Region 'HTTP Request related

#Region "Specific Cookie related"

    ''' <summary>
    ''' These cookie names are fixed strings shared by every application on the host, unlike the
    ''' functions below, which prefix the configured application name.
    ''' </summary>
    Public Const COOKIE_PRODUCT_VERSION As String = "Support1ProductVersion"
    Public Const COOKIE_DATABASE As String = "Support1Database"
    Public Const COOKIE_LANGUAGE As String = "Support1Language"
    Public Const COOKIE_TELEPHONE As String = "Support1Telephone"
    Public Const COOKIE_TIMEZONE As String = "Support1Timezone"

    ''' <summary>
    ''' Reads the application name from settings on every call and appends a suffix, so an
    ''' application named "Sales" gets the cookie name "Sales_RememberName" and separate
    ''' applications on one host keep separate cookies. The functions that follow use the same
    ''' pattern with their own suffixes.
    ''' </summary>
    Public Function CookieRememberName() As String

        Dim applicationName As String = _
            ApplicationSettings.Current.GetAppSetting(ApplicationSettings.ConfigurationKey.ApplicationName)
        Return applicationName + "_RememberName"

    End Function

    Public Function CookieRememberPassword() As String

        Dim applicationName As String = _
            ApplicationSettings.Current.GetAppSetting(ApplicationSettings.ConfigurationKey.ApplicationName)
        Return applicationName + "_RememberPassword"

    End Function

    Public Function CookieAutoLogin() As String

        Dim applicationName As String = _
            ApplicationSettings.Current.GetAppSetting(ApplicationSettings.ConfigurationKey.ApplicationName)
        Return applicationName + "_AutoLogin"

    End Function

    Public Function CookieUserName() As String

        Dim applicationName As String = _
            ApplicationSettings.Current.GetAppSetting(ApplicationSettings.ConfigurationKey.ApplicationName)
        Return applicationName + "_UserName"

    End Function

    Public Function CookiePassword() As String

        Dim applicationName As String = _
            ApplicationSettings.Current.GetAppSetting(ApplicationSettings.ConfigurationKey.ApplicationName)
        Return applicationName + "_Password"

    End Function

    Public Function CookieSelectedTheme() As String

        Dim applicationName As String = _
            ApplicationSettings.Current.GetAppSetting(ApplicationSettings.ConfigurationKey.ApplicationName)
        Return applicationName + "_SelectedTheme"

    End Function

    Public Function CookieSelectedLanguage() As String

        Dim applicationName As String = _
            ApplicationSettings.Current.GetAppSetting(ApplicationSettings.ConfigurationKey.ApplicationName)
        Return applicationName + "_SelectedLanguage"

    End Function

    ''' <summary>
    ''' Makes a persistent cookie, since an expiry of DateTime.MaxValue never passes, and marks it
    ''' HttpOnly so page script cannot read it. Every exception is swallowed, so outside a request
    ''' (no HttpContext) the call does nothing.
    ''' </summary>
    Public Sub SetCookie(ByVal Name As String, ByVal Value As String)
        Try
            Dim cookie As New HttpCookie(Name, Value)
            cookie.Expires = DateTime.MaxValue
            cookie.HttpOnly = True
            HttpContext.Current.Response.AppendCookie(cookie)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same as the two-argument SetCookie, but the caller chooses whether client script may read
    ''' the cookie.
    ''' </summary>
    Public Sub SetCookie(ByVal Name As String, ByVal Value As String, ByVal httpOnly As Boolean)
        Try
            Dim cookie As New HttpCookie(Name, Value)
            cookie.Expires = DateTime.MaxValue
            cookie.HttpOnly = httpOnly
            HttpContext.Current.Response.AppendCookie(cookie)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads from the cookies the browser sent with the current request; a missing cookie gives an
    ''' empty string rather than Nothing.
    ''' </summary>
    Public Function GetCookie(ByVal Name As String) As String

        Dim value As String = ""
        Dim cc As HttpCookie = HttpContext.Current.Request.Cookies.[Get](Name)
        If Not IsNothing(cc) Then
            value = cc.Value
        End If

        Return value

    End Function

#End Region 'Specific Cookie related

#Region "WebApi related"

#Region "Get Methods"

    ''' <summary>
    ''' Asks the REST host for a row count. distinctSelection and filter are serialized to XML under
    ''' a "rootnode" root and encrypted, and a Nothing join is sent as an empty string. Both
    ''' distinctSelection and filter must be non-Nothing. The endpoint is PostGetCount under the
    ''' table's TableCodeName.
    ''' </summary>
    Public Function PostGetCount(ByVal table As TableDefinition, ByVal distinctSelection As BaseClasses.Data.SqlBuilderColumnSelection, _
                          ByVal join As BaseFilter, ByVal filter As BaseFilter) As Long

        Dim result As String
        Try
            Dim forJSON As New List(Of KeyValuePair(Of String, String))
            forJSON.Add(New KeyValuePair(Of String, String)("distinctSelection", Encrypt(distinctSelection.SerializeToXml("rootnode").OuterXml)))
            forJSON.Add(New KeyValuePair(Of String, String)("join", If(IsNothing(join), "", Encrypt(join.SerializeToXml("rootnode").OuterXml))))
            forJSON.Add(New KeyValuePair(Of String, String)("filter", Encrypt(filter.SerializeToXml("rootnode").OuterXml)))

            result = PostRequest(forJSON, "PostGetCount", table.TableCodeName)
            ' The host returns the count as a JSON string, so the double-quote characters are
            ' stripped before conversion; a body of "42" in quotes becomes 42.
            Return CInt(result.Replace(Global.Microsoft.VisualBasic.ChrW(34), System.String.Empty))

        Catch ex As AggregateException
        End Try

    End Function

    ''' <summary>
    ''' Fetches one page of records from the REST host. Each query part is sent as encrypted XML,
    ''' and the optional parts (join, groupBy, orderBy) are sent as empty strings when Nothing. The
    ''' result becomes a list of RecordValue, and totalRows is updated ByRef when the response
    ''' includes a "totalRows" entry.
    ''' </summary>
    Public Function PostGetList(ByVal table As TableDefinition, ByVal requestedCols As BaseClasses.Data.SqlBuilderColumnSelection, ByVal workingSelCols As BaseClasses.Data.SqlBuilderColumnSelection, _
                                ByVal distinctSelCols As BaseClasses.Data.SqlBuilderColumnSelection, ByVal join As BaseFilter, ByVal finalFilter As BaseFilter, _
                                ByVal groupBy As BaseClasses.Data.GroupBy, ByVal orderBy As BaseClasses.Data.OrderBy, ByVal startIndex As Integer, _
                                ByVal pageSize As Integer, ByRef totalRows As Integer, ByVal isVirtualDataSource As Boolean) As System.Collections.ArrayList

        Dim recordList As New System.Collections.ArrayList
        Dim jsonResult As Newtonsoft.Json.Linq.JArray
        Dim requestValues As New List(Of KeyValuePair(Of String, String))
        requestValues.Add(New KeyValuePair(Of String, String)("requestedSelection", Encrypt(requestedCols.SerializeToXml("rootnode").OuterXml)))
        requestValues.Add(New KeyValuePair(Of String, String)("workingSelection", Encrypt(workingSelCols.SerializeToXml("rootnode").OuterXml)))
        requestValues.Add(New KeyValuePair(Of String, String)("distinctSelection", Encrypt(distinctSelCols.SerializeToXml("rootnode").OuterXml)))
        If Not IsNothing(join) Then
            requestValues.Add(New KeyValuePair(Of String, String)("join", Encrypt(join.SerializeToXml("rootnode").OuterXml)))
        Else
            requestValues.Add(New KeyValuePair(Of String, String)("join", ""))
        End If

        requestValues.Add(New KeyValuePair(Of String, String)("filter", Encrypt(finalFilter.SerializeToXml("rootnode").OuterXml)))
        If Not IsNothing(groupBy) Then
            requestValues.Add(New KeyValuePair(Of String, String)("groupBy", Encrypt(groupBy.SerializeToXml("rootnode").OuterXml)))
        Else
            requestValues.Add(New KeyValuePair(Of String, String)("groupBy", ""))
        End If

        ' GeoOrderBy is tested first so it is posted under the key "GeoOrderBy"; any other OrderBy
        ' goes under "OrderBy", and Nothing sends an empty "OrderBy".
        If Not IsNothing(orderBy) AndAlso TypeOf (orderBy) Is GeoOrderBy Then
            requestValues.Add(New KeyValuePair(Of String, String)("GeoOrderBy", Encrypt(orderBy.SerializeToXml("rootnode").OuterXml)))

        ElseIf Not IsNothing(orderBy) AndAlso TypeOf (orderBy) Is BaseClasses.Data.OrderBy Then
            requestValues.Add(New KeyValuePair(Of String, String)("OrderBy", Encrypt(orderBy.SerializeToXml("rootnode").OuterXml)))

        Else
            requestValues.Add(New KeyValuePair(Of String, String)("OrderBy", ""))
        End If

        requestValues.Add(New KeyValuePair(Of String, String)("startIndex", startIndex.ToString()))
        requestValues.Add(New KeyValuePair(Of String, String)("pageSize", pageSize.ToString()))
        ' The caller's current totalRows is sent along and may be overwritten from the response
        ' further down.
        requestValues.Add(New KeyValuePair(Of String, String)("totalRows", totalRows.ToString()))
        requestValues.Add(New KeyValuePair(Of String, String)("isVirtualDataSource", isVirtualDataSource.ToString()))

        Dim result As String = PostRequest(requestValues, "PostGetRecordList", table.TableCodeName)

        'Deserialize values from request string
        jsonResult = JArray.Parse(CStr(JsonConvert.DeserializeObject(result)))
        If jsonResult.Count = 0 Then
            Return recordList
        End If

        Dim colCount As Integer = 0

        Try
            ' The column count is taken from the first element's ColumnValues; if that element has
            ' none, for example because it is the totalRows entry, the error is ignored and
            ' colCount stays 0.
            colCount = jsonResult(0)("ColumnValues").Count
        Catch ex As Exception
            'No need to catch exception here
        End Try

        ' Each array element is either a record object, whose properties are only ColumnValues and
        ' CheckSumValue, or a key/value pair. Any other property name marks the element as a
        ' non-record.
        For rowIndex As Integer = 0 To jsonResult.Count - 1
            Dim isColumnValue As Boolean = True
            Dim json_Values As List(Of JToken) = jsonResult(rowIndex).Children.ToList
            Dim rv As New RecordValue(colCount)

            For tokenIndex As Integer = 0 To json_Values.Count - 1
                Dim json_jkey_prop As JProperty = CType(json_Values(tokenIndex), JProperty)
                json_jkey_prop.CreateReader()


                Select Case json_jkey_prop.Name
                    Case "ColumnValues"
                        ' Flattens the ColumnValues array to its column objects. Each must start
                        ' with a "Value" property, followed by "ValueType". i advances only for
                        ' entries that have a Value, so filled positions stay consecutive.
                        Dim colValues As List(Of JToken) = json_jkey_prop.Children.ToList.Children.ToList
                        Dim i As Integer = 0
                        For j As Integer = 0 To colValues.Count - 1
                            If colValues(j).HasValues Then
                                Dim colValue As JProperty = CType(CType(colValues(j), JObject).First, JProperty)

                                If colValue.Name = "Value" Then
                                    rv.ColumnValues(i) = New ColumnValue

                                    ' An empty value becomes Nothing, and its ValueType is never
                                    ' read.
                                    If String.IsNullOrEmpty(colValue.Value.ToString()) Then
                                        rv.ColumnValues(i).Value = Nothing

                                    Else
                                        ' ValueType must be the property immediately after Value;
                                        ' if it has another name, valueType stays 0 and the value
                                        ' is left unset.
                                        Dim valueTypeProp As JProperty = CType(colValue.Next, JProperty)
                                        Dim valueType As Integer = 0
                                        If valueTypeProp.Name = "ValueType" Then
                                            valueType = CInt(valueTypeProp.Value.ToString)
                                        End If

                                        ' Each type code picks a conversion of the JSON text.
                                        ' Codes 7, 11 and 9 go through CInt, and DateTime and
                                        ' Decimal conversions use the current culture. Codes with
                                        ' no statement, and codes not listed, leave the new
                                        ' ColumnValue's Value unset.
                                        Select Case valueType
                                            Case 7, 11, 9
                                                rv.ColumnValues(i).Value = CInt(colValue.Value.ToString())
                                            Case 18 ''String
                                                rv.ColumnValues(i).Value = colValue.Value.ToString()
                                            Case 6 ' BLOB (if BaseClasses Column.DataTypeId = 6; if Database is Sql Server, Column BaseType could be Datetime)
                                                rv.ColumnValues(i).Value = System.Convert.FromBase64String(colValue.Value.ToString())
                                            Case 1 ' ByteArray 
                                                Try
                                                    rv.ColumnValues(i).Value = System.Convert.FromBase64String(colValue.Value.ToString())
                                                Catch
                                                    ' cannot convert the original value to a byte array so just convert to a string and use that instead
                                                    rv.ColumnValues(i).Value = colValue.Value.ToString()
                                                    ' this is maybe not the best way to handle a cast exception, but cannot be sure of the root cause of this exception
                                                End Try
                                            Case 3 'Bool
                                                rv.ColumnValues(i).Value = Convert.ToBoolean(colValue.Value.ToString())
                                            Case 4 'Char
                                                rv.ColumnValues(i).Value = Convert.ToChar(colValue.Value.ToString())
                                            Case 16 'DateTime
                                                rv.ColumnValues(i).Value = Convert.ToDateTime(colValue.Value.ToString())
                                            Case 2 'Date
                                            Case 15 'Decimal
                                                rv.ColumnValues(i).Value = Convert.ToDecimal(colValue.Value.ToString())
                                            Case 14 'Float
                                                rv.ColumnValues(i).Value = Convert.ToDouble(colValue.Value.ToString())
                                            Case 0 'Object
                                                'Unknown
                                            Case 5 'Image
                                            Case 13 'Guid
                                            Case 8 'Word
                                        End Select
                                    End If
                                    i += 1
                                End If
                            End If
                        Next
                    Case "CheckSumValue"
                        ' For CheckSumValue the children are the properties themselves; a
                        ' non-empty "Value" becomes a CheckSumValue, and an empty one sets it to
                        ' Nothing.
                        Dim colValues As List(Of JToken) = json_jkey_prop.Children.ToList.Children.ToList
                        For j As Integer = 0 To colValues.Count - 1
                            If colValues(j).HasValues Then
                                Dim colValue As JProperty = CType(colValues(j), JProperty)
                                If colValue.Name = "Value" Then
                                    If String.IsNullOrEmpty(colValue.Value.ToString()) Then
                                        rv.CheckSumValue = Nothing
                                    Else
                                        rv.CheckSumValue = New CheckSumValue(colValue.Value.ToString())
                                    End If
                                End If
                            End If
                        Next
                    Case Else
                        isColumnValue = False
                End Select
            Next

            If isColumnValue Then
                ' Records are appended in the order the host returned them.
                recordList.Add(rv)
            Else
                ' Non-record elements are read as a Key/Value pair; only the key "totalRows" is
                ' used, and its value is written back through the ByRef parameter.
                Dim jsonJkeyPropValue As KeyValuePair(Of String, String) = JsonConvert.DeserializeObject(Of KeyValuePair(Of String, String))(jsonResult(rowIndex).ToString())
                If jsonJkeyPropValue.Key = "totalRows" Then
                    totalRows = CInt(jsonJkeyPropValue.Value)
                End If
            End If
        Next

        Return recordList

    End Function

    ''' <summary>
    ''' Newtonsoft serializes each KeyValuePair as an object with Key and Value properties, so the
    ''' body is a JSON array of those objects. Any failure is rethrown carrying only its message,
    ''' without the original type, inner exception or stack trace.
    ''' </summary>
    Public Function PostRequest(ByVal values As List(Of KeyValuePair(Of String, String)), ByVal methodName As String, ByVal tablename As String) As String

        Try
            Dim jsonString As String = JsonConvert.SerializeObject(values)

            Return PostFinalRequest(jsonString, methodName, tablename)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' The whole string is serialized as one JSON string literal, so its quotes and backslashes are
    ''' escaped and it arrives wrapped in quotes: abc is posted as "abc" including the quote
    ''' characters.
    ''' </summary>
    Public Function PostRequest(ByVal values As String, ByVal methodName As String, ByVal tablename As String) As String

        Try
            Dim jsonString As String = JsonConvert.SerializeObject(values)

            Return PostFinalRequest(jsonString, methodName, tablename)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Posts JSON to RestfulHost + "Controllers/" + table + "/" + method and returns the body on
    ''' success. RestfulHost must end with "/", because the parts are joined without a separator. A
    ''' non-success status throws, using the body's error text if there is any and the status code
    ''' otherwise.
    ''' </summary>
    Public Function PostFinalRequest(ByVal jsonString As String, ByVal methodName As String, ByVal tablename As String) As String

        Try
            ' StringContent built from just a string sends the body as UTF-8 with a text/plain
            ' content type.
            Dim content As StringContent = New StringContent(jsonString)

            Dim uri As String = ApplicationSettings.Current.RestfulHost & "Controllers/" & tablename & "/" & methodName

            Dim request As HttpRequestMessage = New HttpRequestMessage(HttpMethod.Post, uri)
            request.Content = content

            Using client As HttpClient = New HttpClient
            ' Each call creates and disposes its own HttpClient and blocks on .Result; a failure
            ' inside the task surfaces as an AggregateException, which is caught below.
            Using response As HttpResponseMessage = client.SendAsync(request, HttpCompletionOption.ResponseContentRead).Result
            Dim dataFromWebApi As String = response.Content.ReadAsStringAsync().Result

            If response.IsSuccessStatusCode Then
                Return dataFromWebApi
            Else
                ' An error body that parses to JSON text wins; only when it gives nothing is the
                ' status-code description used.
                Dim errorMessage As String = ConstructResponseErrorUsingData(dataFromWebApi)
                If String.IsNullOrEmpty(errorMessage) Then
                    Throw New Exception(ConstructResponseErrorUsingStatusCode(response))
                Else
                    Throw New Exception(errorMessage)
                End If
            End If
            End Using
            End Using


        Catch ae As AggregateException
            ' Merges the task's inner exception messages into one line-separated message.
            Throw New Exception(ConstructAggregateExceptionError(ae))

        Catch ex As Exception
            ' Also catches the exceptions thrown in the non-success branch above and rethrows them
            ' with the same message.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Builds an error message from a JSON object body. The first property's value is used whatever
    ''' its key, and later properties are appended on new lines, skipping ExceptionType and
    ''' StackTrace. For example, {"Message":"Bad","ExceptionMessage":"X","ExceptionType":"T"} gives
    ''' "Bad" + CRLF + "X". A body that is not a JSON object gives an empty string.
    ''' </summary>
    Public Function ConstructResponseErrorUsingData(ByVal data As String) As String

        Dim errorString As String = String.Empty

        Try
            Dim obj As JObject = JObject.Parse(data)

            If obj.HasValues Then
                For Each [property] As KeyValuePair(Of String, JToken) In obj
                    ' While errorString is still empty (for example when the first value was empty
                    ' text), the next property is treated as the first, so even ExceptionType can
                    ' end up included.
                    If errorString = String.Empty Then
                        errorString = [property].Value.ToString()
                    ElseIf [property].Key <> "ExceptionType" AndAlso [property].Key <> "StackTrace" Then
                        errorString += vbCrLf + [property].Value.ToString()
                    End If
                Next
            End If

        Catch ex As Exception
            'No need to throw error. Return empty error message
        End Try

        Return errorString

    End Function

    ''' <summary>
    ''' Builds a message from the status code: a fixed text for 404, with a rebuild hint added only
    ''' when the web configuration defines at least one connection string, and the server's
    ''' ReasonPhrase for any other status. Errors are swallowed and give an empty string.
    ''' </summary>
    Public Function ConstructResponseErrorUsingStatusCode(ByVal response As System.Net.Http.HttpResponseMessage) As String

        Dim errorString As String = String.Empty

        Try
            Select Case response.StatusCode
                Case HttpStatusCode.NotFound
                    errorString = "HTTP Error 404.0 - Not Found. The resource you are looking for has been removed, had its name changed, or is unavailable."
                    If Not WebConfigurationManager.ConnectionStrings Is Nothing AndAlso WebConfigurationManager.ConnectionStrings.Count > 0 Then
                        errorString +=
                            vbCrLf & vbCrLf & "Please Rebuild All to generate resources."
                    End If

                Case Else
                    errorString = response.ReasonPhrase
            End Select

        Catch ex As Exception
            'No need to throw error. Return empty error message
        End Try

        Return errorString

    End Function

    ''' <summary>
    ''' Joins the messages of all inner exceptions with CRLF in order; an exception with no inner
    ''' exceptions gives an empty string.
    ''' </summary>
    Public Function ConstructAggregateExceptionError(ByVal ae As AggregateException) As String

        Dim errorString As String = String.Empty

        For Each ex As Exception In ae.InnerExceptions
            If errorString = String.Empty Then
                errorString = ex.Message
            Else
                errorString += vbCrLf + ex.Message
            End If
        Next

        Return errorString

    End Function

#End Region 'GET Methods

#Region "Encrypt/Decrypt"
    ''' <summary>
    ''' Used by PostGetCount and PostGetList on every serialized XML part before it is posted; each
    ''' call creates a new Crypto and passes False as its second argument.
    ''' </summary>
    Public Function Encrypt(ByVal source As String) As String
        Dim c As New Crypto()
        Return CStr(c.Encrypt(source, False))
    End Function

    ''' <summary>
    ''' Creates a new Crypto for each call and passes the same False flag that Encrypt uses.
    ''' </summary>
    Public Function Decrypt(ByVal source As String) As String
        Dim c As New Crypto()
        Return CStr(c.Decrypt(source, False))
    End Function


#End Region 'Encrypt/Decrypt

#End Region 'WebApi related

End Module
End Namespace
