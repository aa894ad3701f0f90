#Region " Imports "

Imports GalvaVik.Base.Resources
Imports System.Web
Imports System.Net
Imports System.Web.UI
Imports System.Text

#End Region

Namespace GalvaVik.Base.Utils

    Public Module NetUtils


#Region "Url Existence Checkers"

        ''' <summary>
        ''' Returns true if a page exists at the specified URL, by attempting to resolve the 
        ''' URL within the specified maximum number of attempts, using the specified delay between 
        ''' attempts, re-attempting only if no page was found and an attempt delay is specified.
        ''' </summary>
        Public Function TestUrl(ByVal fullUrl As String, ByVal maxAttempts As Integer, ByVal delayMillis As Integer) As Boolean
            ' Checked before any request is made. A delay of 0 or less retries at once.
            If maxAttempts < 1 Then
                Throw New ArgumentOutOfRangeException("maxAttempts", maxAttempts, RU.GetErrMsg(RU.ErrRes.MustBePositive))
            End If
            For i As Integer = 1 To maxAttempts
                If TestUrl(fullUrl) Then
                    Return True
                End If
                ' The delay also follows a failed last attempt. Example: 3 attempts with 500 ms
                ' spend up to 1500 ms sleeping, plus the time of the requests.
                If delayMillis > 0 Then
                    System.Threading.Thread.Sleep(delayMillis)
                End If
            Next
            Return False
        End Function


        ''' <summary>
        ''' Returns true if a page exists at the specified URL, using the specified option 
        ''' for handling redirects, and using a timeout for the request of the specified 
        ''' number of milliseconds.
        ''' </summary>
        Public Function TestUrl(ByVal fullUrl As String, ByVal bAllowAutoRedirect As Boolean, _
                                ByVal iTimeout As Integer) As Boolean
            Try
                ' An address that cannot be parsed, or a scheme that does not yield an
                ' HttpWebRequest, throws here. The outer Catch turns that into False, so this
                ' method never throws.
                Dim wreq As HttpWebRequest = CType(WebRequest.Create(fullUrl), HttpWebRequest)
                wreq.AllowAutoRedirect = bAllowAutoRedirect
                wreq.Timeout = iTimeout
                Dim wres As HttpWebResponse = Nothing
                Try
                    ' GetResponse throws WebException for error statuses such as 404 or 500, so
                    ' only success and redirect statuses reach the Select.
                    wres = CType(wreq.GetResponse(), HttpWebResponse)
                    Select Case wres.StatusCode
                        Case HttpStatusCode.OK
                            Return True
                        ' With bAllowAutoRedirect False a 301 or 302 comes back as the response
                        ' instead of being followed, and it still counts as an existing page.
                        Case HttpStatusCode.Found, HttpStatusCode.Moved
                            Return True
                        Case Else
                            Return False
                    End Select
                Catch ewe As WebException
                    Return False
                Finally
                    If Not IsNothing(wres) Then
                        wres.Close()
                    End If
                End Try
            Catch ex As Exception
                Return False
            End Try
        End Function


        ''' <summary>
        ''' Returns true if a page exists at the specified URL, using the specified option 
        ''' for handling redirects, and using the default timeout.
        ''' </summary>
        Public Function TestUrl(ByVal fullUrl As String, ByVal bAllowAutoRedirect As Boolean) As Boolean
            ' -1 is Timeout.Infinite for HttpWebRequest, so this overload waits with no time
            ' limit.
            Return TestUrl(fullUrl, bAllowAutoRedirect, -1)
        End Function

        ''' <summary>
        ''' Returns true if a page exists at the specified URL, automatically following redirects, 
        ''' using the default timeout.
        ''' </summary>
        Public Function TestUrl(ByVal fullUrl As String) As Boolean
            Return TestUrl(fullUrl, True)
        End Function

#End Region

#Region "Url Executors"

        ''' <summary>
        ''' Executes the URL and returns its contents, using the specified option for following 
        ''' redirects, and aborting the request if not completed within the specified timeout value.
        ''' </summary>
        Public Function ExecuteUrl(ByVal fullUrl As String, ByVal bAllowAutoRedirect As Boolean, _
                                   ByVal iTimeout As Integer) As String
            Try
                Dim wreq As HttpWebRequest = CType(WebRequest.Create(fullUrl), HttpWebRequest)
                wreq.AllowAutoRedirect = bAllowAutoRedirect
                wreq.Timeout = iTimeout
                Dim wres As HttpWebResponse = Nothing
                Try
                    wres = CType(wreq.GetResponse(), HttpWebResponse)
                    Select Case wres.StatusCode
                        Case HttpStatusCode.OK
                            Dim resStream As System.IO.Stream = wres.GetResponseStream()
                            ' The body is always decoded as UTF-8, whatever charset the response
                            ' declares.
                            Dim enc As Encoding = Encoding.UTF8
                            Dim resReader As System.IO.StreamReader = New System.IO.StreamReader(resStream, enc)
                            Dim html As String = resReader.ReadToEnd
                            ' Finally runs after ReadToEnd, so the content is fully read before
                            ' the response, and its stream, is closed.
                            Return html

                        Case HttpStatusCode.Found, HttpStatusCode.Moved
                            ' Status exceptions are not caught by the inner Catch, which only
                            ' takes WebException. The outer Catch wraps them, so callers get
                            ' "Unable to execute URL." with the real cause in InnerException.
                            Throw New Exception(String.Format("Unable to read response content.  URL has moved. StatusCode={0}.", _
                                wres.StatusCode))
                        Case HttpStatusCode.NotFound
                            Throw New Exception(String.Format("Unable to read response content. URL not found. StatusCode={0}.", _
                                wres.StatusCode))
                        Case Else
                            Throw New Exception(String.Format("Unable to read response content. StatusCode={0}.", _
                                wres.StatusCode))
                    End Select
                Catch ewe As WebException
                    Throw New Exception("Unable to execute URL.", ewe)
                Finally
                    If Not IsNothing(wres) Then
                        wres.Close()
                    End If
                End Try
            Catch ex As Exception
                ' A WebException arrives here already wrapped once, so it sits two levels deep in
                ' InnerException.
                Throw New Exception("Unable to execute URL.", ex)
            End Try
        End Function


        ''' <summary>
        ''' Executes the URL and returns its contents, using the specified 
        ''' option for handling redirects, using the default timeout.
        ''' </summary>
        Public Function ExecuteUrl(ByVal fullUrl As String, ByVal bAllowAutoRedirect As Boolean) As String
            Return ExecuteUrl(fullUrl, bAllowAutoRedirect, -1)
        End Function

        ''' <summary>
        ''' Executes the URL and returns its contents, automatically following redirects, 
        ''' using the default timeout.
        ''' </summary>
        Public Function ExecuteUrl(ByVal fullUrl As String) As String
            Return ExecuteUrl(fullUrl, True)
        End Function

#End Region

#Region "URL Querystring methods"

        Public Function AddUrlParam(ByVal url As String, ByVal paramName As String, ByVal paramValue As String) As String
            Return AddUrlParam(url, paramName, paramValue, True, True)
        End Function

        ''' <summary>
        ''' Add an individual querystring name-value to the passed URL (a value previously encoded if specified).
        ''' IMPORTANT: It is *highly* recommended that the url *not* already be encoded, 
        ''' otherwise any of its encoded parameter values will *not* be re-encoded.
        ''' </summary>
        ''' <param name="url">The URL to which the parameter should be added (should normally not be encoded).</param>
        ''' <param name="paramName">The name of the parameter to add (not yet encoded).</param>
        ''' <param name="paramValue">The value of the given parameter (not yet encoded).</param>
        ''' <param name="bEncodeParamName">Whether or not to encode the parameter's name.</param>
        ''' <param name="bEncodeParamValue">Whether or not to encode the parameter's value.</param>
        ''' <returns>The URL after having added the parameter; the given parameter's name and value are 
        ''' encoded prior to being URL-added.</returns>
        ''' <remarks>It is safe to pass a null or empty parameter value; it is added as an empty value. 
        ''' If the parameter's name already exists in the url
        ''' then this will result in a duplicate parameter name; no checks are made. 
        ''' The url need not already exist and url-encoded; for example, AddUrlParam("foo.aspx", "cow", "milk") => 
        ''' "foo.aspx?cow=milk". 
        ''' Note: This routine may not behave well in runtime contexts where fragment identifiers appear in the url,
        ''' or where URL querystring parameters contain "?" or "&amp;" characters in their form such that they 
        ''' are not encoded in their name or value.</remarks>
        Public Function AddUrlParam(ByVal url As String, ByVal paramName As String, ByVal paramValue As String, _
            ByVal bEncodeParamName As Boolean, ByVal bEncodeParamValue As Boolean) As String
            ' UrlEncode turns a space into "+". Example: AddUrlParam("foo.aspx?a=1", "b", "x y")
            ' gives "foo.aspx?a=1&b=x+y".
            If bEncodeParamName Then
                paramName = HttpUtility.UrlEncode(paramName)
            End If
            If bEncodeParamValue Then
                paramValue = HttpUtility.UrlEncode(paramValue)
            End If

            ' Only the presence of a "?" anywhere is checked, so a "?" inside a fragment or an
            ' unencoded value is taken as the start of the query. A Nothing value concatenates as
            ' empty and gives "name=".
            If Not url.IndexOf("?") >= 0 Then
                ' IE handles case in which no "?" is given (this will work as expected)
                url = url & "?" & paramName & "=" & paramValue
            ElseIf url.EndsWith("?") OrElse url.EndsWith("&") Then
                ' for case when "?" (or "&") is already given, just add name=value pair for param
                ' (IE handles this correctly)
                url = url & paramName & "=" & paramValue
            Else
                url = url & "&" & paramName & "=" & paramValue
            End If

            Return url
        End Function

        ''' <summary>
        ''' Removes the specified parameter from the passed URL and returns the result. 
        ''' </summary>
        ''' <param name="url">The URL from which the querystring parameter should be removed.</param>
        ''' <param name="paramName">The name of the querystring parameter, with URL encoding as desired.</param>
        ''' <param name="count">The maximum number of matching instances to remove (-1 for all).</param>
        ''' <param name="bRemoveFromRight">True to begin with the rightmost match, False for leftmost (most useful when count is specified).</param>
        ''' <param name="bMatchEncodedName">True to match the encoded version of the name.</param>
        ''' <param name="bMatchDecodedName">True to match the decoded version of the name.</param>
        ''' <returns>The original URL after removing the specified name.</returns>
        ''' <remarks>Pass in the 'paramName' argument with URL encoding as desired. Set 'bMatchEncodedName' 
        ''' and 'bMatchDecodedName' so that the parameter encoding results in a match. If the parameter name
        ''' is not found in the URL specified, the URL is returned unchanged. If after the name is removed
        ''' the remaining count of name=value pairs is 0, then the "?" is removed. If there are duplicate 
        ''' parameters, specify "true"/"false" for 'bRemoveFromRight' to remove the right/left-most matching
        ''' instance. Use 'count' to specify how many duplicates, if any, should be removed.
        ''' </remarks>
        Public Function RemoveUrlParam( _
          ByVal url As String, _
          ByVal paramName As String, _
          ByVal count As Integer, _
          ByVal bRemoveFromRight As Boolean, _
          ByVal bMatchEncodedName As Boolean, _
          ByVal bMatchDecodedName As Boolean _
          ) As String

            Dim nameEq As String ' fully-lowercased name given
            Dim nameEnc As String ' encoded, fully-lowercased name
            Dim nameDec As String ' decoded, fully-lowercased name

            Dim theUrl As String

            ' Splits at the first "?". A URL ending in "?" has an empty query and is returned
            ' unchanged.
            If url.IndexOf("?") >= 0 Then
                theUrl = url.Substring(1 + url.IndexOf("?"))
            Else
                theUrl = ""
            End If
            If theUrl.Length < 1 Then
                Return url ' entire url had no querystring, nothing to remove
            End If

            ' Get lowercased version of the name as passed
            nameEq = paramName.ToLower(Globalization.CultureInfo.InvariantCulture)
            ' Get encoded version of the name, lowercased so that it can be case-insensitively compared
            nameEnc = HttpUtility.UrlEncode(paramName).ToLower(Globalization.CultureInfo.InvariantCulture)
            ' Get decoded version of the name, lowercased so that it can be case-insensitively compared
            nameDec = HttpUtility.UrlDecode(paramName).ToLower(Globalization.CultureInfo.InvariantCulture)

            ' Example: "a.aspx?x=1&y=2&x=3" with name "x", count 1 and bRemoveFromRight True gives
            ' "a.aspx?x=1&y=2". With count -1 it gives "a.aspx?y=2", and if every pair is removed
            ' the "?" goes too.
            Dim parts() As String = theUrl.Split("&".ToCharArray())
            Dim t As ArrayList = New ArrayList(parts)
            If Not bRemoveFromRight Then
                t.Reverse()
            End If
            Dim i As Integer = t.Count - 1
            Dim removedCount As Integer = 0
            ' Bounds are fixed when the loop starts, and it runs from the end down to 0, so
            ' RemoveAt(i) only shifts entries that were already checked. When bRemoveFromRight is
            ' False the list was reversed first, so this downward walk meets the original leftmost
            ' entries first and count limits removals from the left.
            For i = t.Count - 1 To 0 Step -1
                'check the count for how many instances to remove
                If count >= 0 AndAlso removedCount >= count Then
                    Exit For
                End If
                Dim s As String
                s = CType(t.Item(i), String)
                Dim key As String
                ' A pair without "=" is compared as a whole, so a bare flag such as "debug"
                ' matches the name "debug". Keys are lowercased with the invariant culture, so
                ' matching ignores case.
                If s.IndexOf("=") >= 0 Then
                    key = s.Substring(0, s.IndexOf("=")).ToLower(Globalization.CultureInfo.InvariantCulture)
                Else
                    key = s.ToLower(Globalization.CultureInfo.InvariantCulture)
                End If
                If (key = nameEq) OrElse _
                     (bMatchEncodedName AndAlso key = nameEnc) OrElse _
                     (bMatchDecodedName AndAlso key = nameDec) Then
                    t.RemoveAt(i)
                    removedCount += 1
                End If
            Next
            If (removedCount < 1) Then
                Return url ' no parameters found
            End If
            ' Undo the earlier reversal so the pairs that remain keep their original order.
            If Not bRemoveFromRight Then
                t.Reverse()
            End If

            Dim qs As String
            If (t.Count > 0) Then
                qs = "?" & Join(t.ToArray(), "&")
            Else
                qs = ""
            End If
            ' Only reached when the URL holds a "?", because an empty query string returned
            ' earlier. Everything before the first "?" is kept as it was.
            Dim result As String = url.Substring(0, url.IndexOf("?")) & qs
            Return result
        End Function

        ''' <summary>
        ''' Returns the value of a parameter or an empty string if that is missing.
        ''' </summary>
        ''' <param name="requester">An instance of Page or a user control which represents the requester.</param>
        ''' <param name="paramName">The name of the parameter whose value is needed.</param>
        ''' <param name="bShowAlertIfEmpty">Shows an alert if the value returned is empty.</param>
        ''' <returns>The value of the parameter or an empty string.</returns>
        Public Function GetUrlParam(ByVal requester As Control, ByVal paramName As String, _
                    ByVal bShowAlertIfEmpty As Boolean) As String
            ' The querystring might not contain the parameter. It could be an 
            ' optional parameter.
            Dim paramValue As String = requester.Page.Request.QueryString(paramName.Replace(" ", "_"))
            ' QueryString gives Nothing for a missing parameter, and Len(Nothing) is 0, so a
            ' missing value and an empty value both raise the alert.
            If (bShowAlertIfEmpty AndAlso Len(paramValue) < 1) Then
                MiscUtils.RegisterJScriptAlert(requester, "InvalidUrlParam:" & paramName, _
                        RU.GetWrnMsg_MissingUrlParam(paramName))
            End If
            Return paramValue
        End Function

        ' overload for GetUrlParam() that also takes a wrong data type into account for those params
        ' that must be numeric in nature, if needed.
        Public Function GetUrlParam(ByVal requester As Control, ByVal paramName As String, _
            ByVal bShowAlertIfEmpty As Boolean, ByVal bShowAlertIfNonNumeric As Boolean, _
            ByVal bShowAlertIfNonInteger As Boolean) As String
            ' The querystring might not contain the parameter. It could be an 
            ' optional parameter.
            Dim paramValue As String = requester.Page.Request.QueryString(paramName.Replace(" ", "_"))
            ' Only the first condition that applies raises an alert, and all three use the same
            ' key for this parameter.
            If (bShowAlertIfEmpty AndAlso Len(paramValue) < 1) Then
                MiscUtils.RegisterJScriptAlert(requester, "InvalidUrlParam:" & paramName, _
                        RU.GetWrnMsg_MissingUrlParam(paramName))
            ElseIf (bShowAlertIfNonNumeric AndAlso (Not IsNumeric(paramValue))) Then
                MiscUtils.RegisterJScriptAlert(requester, "InvalidUrlParam:" & paramName, _
                        RU.GetWrnMsg_MissingUrlParam_Num(paramName))
            ElseIf (bShowAlertIfNonInteger AndAlso (Not IsNumeric(paramValue) OrElse _
                    CDbl(paramValue) <> Math.Truncate(CDbl(paramValue)))) Then
                MiscUtils.RegisterJScriptAlert(requester, "InvalidUrlParam:" & paramName, _
                        RU.GetWrnMsg_MissingUrlParam_Int(paramName))
            End If
            Return paramValue
        End Function

#End Region

#Region "Response/Redirect Methods"

        ''' <summary>
        ''' Sends an empty html response that sets window.location.href 
        ''' to the passed url. (Unlike Response.Redirect, this writes 
        ''' to the body, so this method *can* be called within a frame.)
        ''' </summary>
        ''' <param name="url">The url to which to redirect.</param>
        ''' <param name="response">The response object.</param>
        ''' <param name="preventResponseCaching">Whether or not 
        ''' to prevent the redirect webpage from being cached by browser (recommended).</param>
        ''' <remarks>
        ''' A generic implementation of client-side redirect, more suitable for 
        ''' framesets than Response.Redirect. If 'preventResponseCaching' is true,
        ''' the response is marked uncacheable. The current response 
        ''' is ended with a Response.End().
        ''' </remarks>
        Public Sub RedirectClientLocation(ByVal url As String, ByVal response As HttpResponse, _
                                          ByVal preventResponseCaching As Boolean)
            ' ClearContent drops the buffered body but keeps headers already set, including
            ' cookies.
            response.ClearContent()
            If preventResponseCaching Then
                SetResponseUncacheable(response)
            End If
            ' The order matters. The browser HTML-decodes the attribute value before the script
            ' runs, which gives back the JavaScript-escaped string, so quotes in the URL cannot
            ' end the string literal or the attribute.
            Dim safeUrl As String = HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(url))
            response.Write("<html>")
            response.Write("<body onload=""javascript:location.href='" & safeUrl & "'"">")
            response.Write("</body>")
            response.Write("</html>")
            ' Response.End stops the current request, so code after a call to this method does not
            ' run.
            response.End()
        End Sub

        ''' <summary>
        ''' Sends an empty html response that sets window.location.replace 
        ''' to the passed url. (Unlike Response.Redirect, this also writes 
        ''' to the body, so this method *can* be called within a frame.)
        ''' </summary>
        ''' <param name="url">The url to which to redirect.</param>
        ''' <param name="response">The response object.</param>
        ''' <param name="preventResponseCaching">Whether or not to 
        ''' prevent the redirect webpage from being cached by browser (recommended).</param>
        ''' <remarks>
        ''' A generic implementation of client-side redirect, more suitable for 
        ''' framesets than Response.Redirect. If 'preventResponseCaching' is true,
        ''' the response is marked uncacheable. The current response 
        ''' is ended with a Response.End().
        ''' </remarks>
        Public Sub ReplaceClientLocation(ByVal url As String, ByVal response As HttpResponse, _
                                         ByVal preventResponseCaching As Boolean)
            response.ClearContent()
            If preventResponseCaching Then
                SetResponseUncacheable(response)
            End If
            Dim safeUrl As String = HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(url))
            response.Write("<html>")
            ' location.replace does not add a history entry, so Back skips this blank page.
            response.Write("<body onload=""javascript:location.replace('" & safeUrl & "')"">")
            response.Write("</body>")
            response.Write("</html>")
            response.End()
        End Sub

        ''' <summary>
        ''' Adds headers to the passed response to prevent any caching by 
        ''' any proxies or the browser client.
        ''' </summary>
        Public Sub SetResponseUncacheable(ByVal response As HttpResponse)
            ' Tick zero lies long in the past, so Expires is already past. SetNoServerCaching
            ' keeps the output cache from storing this response.
            response.Cache.SetMaxAge(New System.TimeSpan(0)) ' "max-age=0"
            response.Cache.SetExpires(New System.DateTime(0)) ' already expired
            response.Cache.SetNoServerCaching()
            response.Cache.SetCacheability(HttpCacheability.NoCache) ' "no-cache"
        End Sub

        ''' <summary>
        ''' Adds headers to the passed response to allow client-side caching.
        ''' </summary>
        Public Sub SetResponseCacheable(ByVal response As HttpResponse)
            ' Private lets the browser store the response but not shared proxies. Max-age 0 and a
            ' past Expires mean the browser must revalidate before reusing it.
            response.Cache.SetCacheability(HttpCacheability.Private) ' "private"
            response.Cache.SetMaxAge(New System.TimeSpan(0)) ' "max-age=0"
            response.Cache.SetExpires(New System.DateTime(0)) ' already expired
            response.Cache.SetNoServerCaching()
        End Sub

        ''' <summary>
        ''' Writes the contents of 'fileContent' as a file attachment to the 
        ''' passed response with the specified name.
        ''' Then ends the response.
        ''' </summary>
        Public Sub WriteResponseAttachment(ByVal response As HttpResponse, _
                                           ByVal fileName As String, ByVal fileContent As String)
            ' Headers are cleared before the body so that nothing set earlier in the request, such
            ' as a content type, goes out with the download.
            response.ClearHeaders()
            response.Clear()

            ' Note: previously not canceling caching, but passing "inline" in content-disposition header
            SetResponseCacheable(response)

            response.ContentType = "APPLICATION/OCTET-STREAM"
            ' The file name is placed between quotes exactly as given.
            response.AppendHeader("Content-Disposition", "attachment; filename=""" & fileName & """")
            response.Write(fileContent)
            response.End()
        End Sub

        ''' <summary>
        ''' Writes the text 'fileContent' as a file attachment to the 
        ''' passed response with the specified name, using a content type 
        ''' detected from the file extension.
        ''' Then ends the response.
        ''' </summary>
        Public Sub WriteResponseTextAttachment(ByVal response As HttpResponse, _
                                               ByVal fileName As String, ByVal fileContent As String)
            response.ClearHeaders()
            response.Clear()

            ' Note: previously not canceling caching, but passing "inline" in content-disposition header
            SetResponseCacheable(response)

            ' detect content-type from given file extension
            Dim fileExt As String
            fileExt = GalvaVik.Base.Utils.FileUtils.GetFileExtension(fileName).ToLower(Globalization.CultureInfo.InvariantCulture)
            ' Extensions are matched lowercased, and anything unlisted is sent as text/plain.
            Select Case fileExt
                Case "txt"
                    response.ContentType = "text/plain"
                Case "htm", "html"
                    response.ContentType = "text/html"
                Case "xml"
                    response.ContentType = "text/xml"
                Case Else
                    response.ContentType = "text/plain"
            End Select

            response.AppendHeader("Content-Disposition", "attachment; filename=""" & fileName & """")

            response.Write(fileContent)
            response.End()

        End Sub

        ''' <summary>
        ''' Writes the contents of 'fileContent' (starting at 'offset') to the 
        ''' passed response with a content type detected from the file extension, 
        ''' as a file attachment with the specified name if 'asAttachment' is true.
        ''' Then ends the response.
        ''' </summary>
        Public Sub WriteResponseBinaryAttachment(ByVal response As HttpResponse, _
          ByVal fileName As String, ByVal fileContent As Byte(), ByVal offset As Integer, _
          ByVal asAttachment As Boolean)
            ' A Nothing array becomes an empty one, so an empty download is sent instead of
            ' failing.
            If IsNothing(fileContent) Then
                fileContent = CType(Array.CreateInstance(GetType(Byte), 0), Byte())
            End If
            ' Bytes are skipped only when offset is above 0 and below the length. Example: 10
            ' bytes with offset 4 sends the last 6. An offset of 0 or less, or one at or past the
            ' length, sends the whole array.
            If offset > 0 And fileContent.Length > offset Then
                Dim ms As New IO.MemoryStream
                ms.Write(fileContent, offset, fileContent.Length - offset)
                fileContent = ms.ToArray()
            End If

            response.ClearHeaders()
            response.Clear()

            ' Note: previously not canceling caching, but passing "inline" in content-disposition header
            SetResponseCacheable(response)

            ' determine the contentType of the response based on the fileName extension
            ' (Note: best for consistency to not use Win32 IsMIMEMimeFromData API to find
            ' contentType.)
            Dim fileExt As String
            fileExt = GalvaVik.Base.Utils.FileUtils.GetFileExtension(fileName).ToLower(Globalization.CultureInfo.InvariantCulture)

            Select Case fileExt
                Case "zip"
                    response.ContentType = "application/zip"
                Case "jpg", "jpeg"
                    response.ContentType = "image/jpeg"
                Case "gif"
                    response.ContentType = "image/gif"
                Case "bmp"
                    response.ContentType = "image/bmp"
                Case "pdf"
                    response.ContentType = "application/pdf"
                Case "doc"
                    response.ContentType = "application/msword"
                Case "xls"
                    response.ContentType = "application/vnd.ms-excel"
                Case Else
                    response.ContentType = "application/octet-stream"
            End Select

            ' Without the Content-Disposition header the browser may show the content inline,
            ' based on the content type chosen above.
            If asAttachment Then
                response.AppendHeader("Content-Disposition", "attachment; filename=""" & fileName & """")
            End If
            response.BinaryWrite(fileContent)
            response.End()
        End Sub
#End Region

#Region "Url Comparison"


        ''' <summary>
        ''' Returns true if two urls are equal (must be pathwise equivalent and have the identical 
        ''' set of parameters; the parameters need not be in the same sequence, but must have the
        ''' same parameter values).
        ''' </summary>
        Public Function IsEqual(ByVal r As System.Web.HttpRequest, ByVal urlString As String) As Boolean
            ' Two Nothing arguments are equal, and exactly one Nothing is unequal. Both checks
            ' come before any use of r.
            If IsNothing(r) AndAlso IsNothing(urlString) Then
                Return True ' two "nulls" are equal
            ElseIf IsNothing(r) OrElse IsNothing(urlString) Then
                Return False ' only one is null
            End If

            Try
                ' Resolve both urls relative to the base url of the request
                Dim res As New System.Xml.XmlUrlResolver()
                ' Both addresses are resolved against the request URL, so a relative urlString is
                ' compared as the absolute address it stands for on this request.
                Dim u1 As Uri = res.ResolveUri(r.Url, r.Url.ToString())
                Dim u2 As Uri = res.ResolveUri(r.Url, urlString)

                ' Uri.Equals compares the resolved paths, and the query pairs are compared in
                ' sorted order. Any failure while resolving falls through to False.
                Return Object.Equals(New Uri(u1.GetLeftPart(UriPartial.Path)), New Uri(u2.GetLeftPart(UriPartial.Path))) _
                    AndAlso SortedQuery(u1) = SortedQuery(u2)
            Catch
            End Try

            Return False
        End Function

        Private Function SortedQuery(ByVal u As Uri) As String
            Dim parts() As String = u.Query.TrimStart("?"c).Split("&"c)
            Array.Sort(parts, StringComparer.Ordinal)
            Return String.Join("&", parts)
        End Function


#End Region

#Region "Misc Text utils"

        ''' <summary>
        ''' Converts white space in the specified string to html encoded tab spaces, new-lines, and spaces.
        ''' </summary>
        Public Function HtmlEncodeWhiteSpace(ByVal s As String) As String
            ' Nothing or an empty string is returned as it is. Only whitespace is converted, and
            ' other characters pass through unchanged.
            If Len(s) > 0 Then
                ' Spaces are replaced first. The entities added here hold no whitespace, so the
                ' later replacements leave them alone.
                s = s.Replace(" ", "&nbsp;")
                s = s.Replace(vbTab, "&nbsp;&nbsp;&nbsp;&nbsp;")
                ' CRLF must be replaced before CR and LF alone, or each Windows line break would
                ' become two "<br>".
                s = s.Replace(vbCrLf, "<br>")
                s = s.Replace(vbCr, "<br>")
                s = s.Replace(vbLf, "<br>")
            End If
            Return s
        End Function

#End Region

    End Module

End Namespace
