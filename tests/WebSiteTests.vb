Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Linq
Imports System.Text.RegularExpressions

' The example site's table page (ShowProductsTable.aspx) and record page
' (EditProducts.aspx) on the Products table of site/db.sql, through the running site (SITE_URL).
Public Class WebSiteTests

    ' A browser session on one page: the last response, its form fields, and postbacks of them
    ' (SecuritySiteTests signs in through it too).
    Friend Class FormSession
        ''' <summary>
        ''' One container serves every request of the session, so the cookies the site sets (its
        ''' session cookie, a sign-in) go back with each later request. Page state, culture and
        ''' roles kept on the server then carry across Open and Post calls.
        ''' </summary>
        Private ReadOnly Cookies As New CookieContainer()
        Public Url As String
        Public Html As String
        Public Status As Integer
        Public ContentType As String
        Public Location As String
        Public CacheControl As String
        ''' <summary>
        ''' Send rebuilds this from the inputs and lists of each new response. A value set here
        ''' lasts only until the next response, and a test may swap in a whole saved dictionary to
        ''' post an older form.
        ''' </summary>
        Public Fields As New Dictionary(Of String, String)

        Public Sub New(path As String)
            Open(path)
        End Sub

        Public Sub Open(path As String)
            ' The full address, query string included, is kept so that Post and PostFile go back
            ' to the same page. Redirects are not followed, so after a 302 this still names the
            ' posted page.
            Url = SiteClient.BaseUrl & path
            Send(CType(WebRequest.Create(Url), HttpWebRequest))
        End Sub

        ' Posts the form back: as a click of the named submit button, or as __doPostBack(target).
        Public Sub Post(Optional button As String = Nothing, Optional target As String = Nothing)
            ' The copy takes the button and event entries, so Fields still holds only what the
            ' page rendered.
            Dim values As New Dictionary(Of String, String)(Fields)
            ' Send leaves submit buttons out of Fields, since a browser posts only the one
            ' clicked. The clicked one is added here with a placeholder value.
            If button IsNot Nothing Then values(button) = "x"
            ' Both event fields are always set here, overriding any hidden inputs of the same
            ' names parsed from the page.
            values("__EVENTTARGET") = If(target, "")
            values("__EVENTARGUMENT") = ""
            ' Every key and value is percent-encoded, so "Products$SearchButton" goes out as
            ' "Products%24SearchButton" and a space as %20.
            Dim body As String = String.Join("&", values.Select(Function(kv) Uri.EscapeDataString(kv.Key) & "=" & Uri.EscapeDataString(kv.Value)))
            Dim req As HttpWebRequest = CType(WebRequest.Create(Url), HttpWebRequest)
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            ' After escaping the body is plain ASCII, so UTF-8 adds nothing here.
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
            Using s As Stream = req.GetRequestStream()
                s.Write(bytes, 0, bytes.Length)
            End Using
            Send(req)
        End Sub

        ' Posts the form back as multipart data with a text file in the named file field.
        Public Sub PostFile(button As String, fileField As String, fileName As String, content As String)
            ' The boundary must not occur in any part. A fresh GUID in "N" format (32 hex digits,
            ' no hyphens) makes a clash with field values or file content unlikely.
            Dim boundary As String = "----part" & Guid.NewGuid().ToString("N")
            Dim body As New StringBuilder()
            Dim values As New Dictionary(Of String, String)(Fields)
            values(button) = "x"
            For Each kv As KeyValuePair(Of String, String) In values
                ' Each field becomes its own part, with CRLF line ends and an empty line before
                ' the raw, unescaped value. Unlike Post, no __EVENTTARGET is forced, so only a
                ' button click can be sent this way.
                body.Append("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & kv.Key & """" & vbCrLf & vbCrLf & kv.Value & vbCrLf)
            Next
            ' The file part comes last; its filename attribute is what makes the server treat it
            ' as an upload.
            body.Append("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & fileField & """; filename=""" & fileName & """" & vbCrLf)
            ' The closing delimiter is the boundary followed by "--", which ends the body.
            body.Append("Content-Type: text/plain" & vbCrLf & vbCrLf & content & vbCrLf & "--" & boundary & "--" & vbCrLf)
            Dim req As HttpWebRequest = CType(WebRequest.Create(Url), HttpWebRequest)
            req.Method = "POST"
            req.ContentType = "multipart/form-data; boundary=" & boundary
            ' Values here are raw rather than escaped, so UTF-8 matters for any non-ASCII text.
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(body.ToString())
            Using st As Stream = req.GetRequestStream()
                st.Write(bytes, 0, bytes.Length)
            End Using
            Send(req)
        End Sub

        ' The name attribute of the input whose id ends with the given id.
        Public Function FieldName(id As String) As String
            ' The name must end with id, which allows for the naming-container prefix. For
            ' example, "SearchText" finds "Products$SearchText". The first such tag in the page
            ' wins, even if a later field also ends with id.
            Dim m As Match = Regex.Match(Html, "<(?:input|select|textarea)[^>]*\bname=""([^""]*" & Regex.Escape(id) & ")""", RegexOptions.IgnoreCase)
            ' A missing field fails the test at once and names the page, rather than posting a
            ' wrong key.
            Assert.True(m.Success, "no field " & id & " in " & Url)
            Return m.Groups(1).Value
        End Function

        Public Sub SetField(id As String, value As String)
            ' The key is set even if the page did not render it into Fields, as with an unchecked
            ' box.
            Fields(FieldName(id)) = value
        End Sub

        Private Sub Send(req As HttpWebRequest)
            ' Automatic redirects are off, so a 302 stays visible in Status and Location. Html
            ' then holds the redirect's own body, not the target page, and tests call Open to see
            ' the result.
            req.CookieContainer = Cookies
            req.AllowAutoRedirect = False
            req.UserAgent = "Mozilla/5.0 (X11; Linux x86_64)"
            Dim resp As HttpWebResponse
            ' Error statuses (4xx, 5xx) throw a WebException. When that exception carries a
            ' response, it is read like any other so that tests can assert on Status. Failures
            ' with no response at all, such as a refused connection, still throw.
            Try
                resp = CType(req.GetResponse(), HttpWebResponse)
            Catch ex As WebException When ex.Response IsNot Nothing
                resp = CType(ex.Response, HttpWebResponse)
            End Try
            Using resp
                Status = CInt(resp.StatusCode)
                ContentType = resp.ContentType
                Location = resp.Headers("Location")
                CacheControl = resp.Headers("Cache-Control")
                Using r As New StreamReader(resp.GetResponseStream())
                    Html = r.ReadToEnd()
                End Using
            End Using
            ' Fields now mirrors what a browser would submit from the new page, hidden inputs such
            ' as __VIEWSTATE included. Every value a test set earlier is dropped.
            Fields.Clear()
            For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
                Dim name As String = Attr(m.Value, "name")
                ' An input with no type attribute is a text box in HTML.
                Dim type As String = If(Attr(m.Value, "type"), "text").ToLowerInvariant()
                ' Nameless inputs and buttons are never posted by a browser. Buttons come back
                ' only through Post's button argument, and image buttons through their .x/.y
                ' fields.
                If name Is Nothing OrElse type = "submit" OrElse type = "button" OrElse type = "image" Then Continue For
                ' Unchecked boxes and radios post nothing, so they are left out. Of a radio group,
                ' the checked one is the one that remains.
                If (type = "checkbox" OrElse type = "radio") AndAlso Not Regex.IsMatch(m.Value, "\bchecked\b", RegexOptions.IgnoreCase) Then Continue For
                ' A checked box without a value attribute posts "on", as browsers do; other inputs
                ' without a value post "". Attribute text is entity-decoded, so "&amp;" becomes
                ' "&".
                Fields(name) = WebUtility.HtmlDecode(If(Attr(m.Value, "value"), If(type = "checkbox", "on", "")))
            Next
            ' Singleline lets the lazy (.*?) run across lines up to the first </select>. The name
            ' attribute must sit in the opening tag for the list to be found.
            For Each m As Match In Regex.Matches(Html, "<select\b[^>]*\bname=""([^""]*)""[^>]*>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                ' The first alternative catches the selected attribute before value, the second
                ' after it. Only one group is filled, so joining the two gives the chosen value.
                Dim sel As Match = Regex.Match(m.Groups(2).Value, "<option\b[^>]*\bselected[^>]*\bvalue=""([^""]*)""|<option\b[^>]*\bvalue=""([^""]*)""[^>]*\bselected", RegexOptions.IgnoreCase)
                Dim first As Match = Regex.Match(m.Groups(2).Value, "<option\b[^>]*\bvalue=""([^""]*)""", RegexOptions.IgnoreCase)
                ' With no option selected, the first option's value is posted, as a browser does
                ' for a single-choice list. A list without options gives "".
                Fields(m.Groups(1).Value) = WebUtility.HtmlDecode(If(sel.Success, sel.Groups(1).Value & sel.Groups(2).Value, If(first.Success, first.Groups(1).Value, "")))
            Next
        End Sub

        Private Shared Function Attr(tag As String, name As String) As String
            ' Only double-quoted values are read. Nothing is returned when the attribute is
            ' absent, so a missing value attribute differs from value="".
            Dim m As Match = Regex.Match(tag, "\b" & name & "=""([^""]*)""", RegexOptions.IgnoreCase)
            Return If(m.Success, m.Groups(1).Value, Nothing)
        End Function

        ' The product names of the table page's rows, in order.
        Public Function Names() As List(Of String)
            ' Only cells of class "name" that wrap a span count, so the list is empty when the
            ' page shows no rows.
            Return Regex.Matches(Html, "<td class=""name""><span[^>]*>([^<]*)</span>").Cast(Of Match)().Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).ToList()
        End Function

        Public Function Label(id As String) As String
            ' The span's id need only end with id. Nothing, rather than an exception, comes back
            ' when no span matches, so Assert.Equal on the result simply fails.
            Dim m As Match = Regex.Match(Html, "<span id=""[^""]*" & Regex.Escape(id) & """[^>]*>([^<]*)</span>")
            Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
        End Function
    End Class

    ' The link buttons post back through __doPostBack with their UniqueID.
    Private Shared Function LinkTarget(s As FormSession, id As String) As String
        ' In an href attribute the quotes of the call may be written as &#39; or as plain
        ' apostrophes. One alternative covers each, and only one group is filled, so joining them
        ' gives the full UniqueID ending in id.
        Dim m As Match = Regex.Match(s.Html, "__doPostBack\(&#39;([^&]*" & Regex.Escape(id) & ")&#39;|__doPostBack\('([^']*" & Regex.Escape(id) & ")'")
        Assert.True(m.Success, "no link " & id)
        Return m.Groups(1).Value & m.Groups(2).Value
    End Function

    ' The rows of the first column that holds the given class, e.g. "price".
    Private Shared Function Column(s As FormSession, cls As String) As List(Of String)
        ' Every cell of that class is taken, in page order. cls goes into the pattern unescaped,
        ' so it must be a plain class name.
        Return Regex.Matches(s.Html, "<td class=""" & cls & """><span[^>]*>([^<]*)</span>").Cast(Of Match)().Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).ToList()
    End Function

    Private Shared Function Prices(s As FormSession) As List(Of Decimal)
        ' Empty price cells are skipped. Parsing fits the site's default currency format only:
        ' "$4.50" becomes 4.50, while a "4,50 €" cell would fail.
        Return Column(s, "price").Where(Function(p) p <> "").Select(Function(p) Decimal.Parse(p.Replace("$", ""), Globalization.CultureInfo.InvariantCulture)).ToList()
    End Function

    <Fact>
    Public Sub TablePageShowsTheFirstPageAndPagesOn()
        Dim s As New FormSession("/ShowProductsTable.aspx")
        Assert.Equal(200, s.Status)
        Dim firstPage As List(Of String) = s.Names()
        ' The table shows three rows per page; with at least five rows in all, a second page must
        ' exist.
        Assert.Equal(3, firstPage.Count)
        Assert.Equal("1", s.Label("CurrentPage"))
        Assert.Equal("1", s.Label("FirstRecord"))
        Assert.Equal("3", s.Label("LastRecord"))
        Dim total As Integer = Integer.Parse(s.Label("TotalRecords"))
        Assert.True(total >= 5)

        s.Post(target:=LinkTarget(s, "NextLink"))
        Assert.Equal("2", s.Label("CurrentPage"))
        ' The second page holds the rest up to three rows: for 5 rows in all that is 2, and for 8
        ' it is 3.
        Assert.Equal(Math.Min(3, total - 3), s.Names().Count)
        Assert.Empty(s.Names().Intersect(firstPage))

        s.Post(target:=LinkTarget(s, "FirstLink"))
        Assert.Equal("1", s.Label("CurrentPage"))
        Assert.Equal(firstPage, s.Names())

        ' The page keeps its latest state for the session and URL, so a post of the form of an
        ' earlier page goes on from the latest one.
        Dim firstForm As New Dictionary(Of String, String)(s.Fields)
        s.Post(target:=LinkTarget(s, "NextLink"))
        ' Replacing Fields makes the next Post send page one's saved fields, view state included,
        ' with no event target.
        s.Fields = firstForm
        s.Post()
        ' The page shows page two, not one, so the server's state decides, not the posted form's.
        Assert.Equal("2", s.Label("CurrentPage"))
    End Sub

    <Fact>
    Public Sub TablePageSortsByTheChosenFieldAndTurnsTheOrderOnASecondClick()
        Dim s As New FormSession("/ShowProductsTable.aspx")
        s.Post(target:=LinkTarget(s, "SortByNameLink"))
        ' Only the rows on the shown page are compared with their own sorted copy, ignoring case.
        Assert.Equal(s.Names().OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase), s.Names())
        Assert.Equal("Black coffee", s.Names()(0))

        s.Post(target:=LinkTarget(s, "SortByPriceLink"))
        Assert.Equal(Prices(s).OrderBy(Function(p) p), Prices(s))
        ' The second click on the same field reverses the order.
        s.Post(target:=LinkTarget(s, "SortByPriceLink"))
        Assert.Equal(Prices(s).OrderByDescending(Function(p) p), Prices(s))
        Assert.Contains("Cheddar", s.Names())
    End Sub

    <Fact>
    Public Sub TablePageSearchesAndFilters()
        Dim s As New FormSession("/ShowProductsTable.aspx")
        s.SetField("SearchText", "tea")
        ' The button is named by its full UniqueID, unlike SetField, which matches by suffix.
        s.Post(button:="Products$SearchButton")
        Assert.Contains("Green tea", s.Names())
        ' The match ignores case, so "Tea" in a name counts too.
        Assert.All(s.Names(), Sub(n) Assert.Contains("tea", n.ToLowerInvariant()))

        ' Products added from April on (the search box emptied again).
        s.SetField("SearchText", "")
        s.SetField("AddedFrom", "4/1/2026")
        s.Post(button:="Products$SearchButton")
        Assert.Contains("Butter", s.Names())
        Assert.Contains("Cheddar", s.Names())
        Assert.DoesNotContain("Green tea", s.Names())

        ' One category, picked from the values the list offers.
        s.SetField("AddedFrom", "")
        ' The option is checked first, so the value set next is one the list really offers.
        Assert.Contains("<option value=""Dairy"">", s.Html)
        s.SetField("CategoryList", "Dairy")
        s.Post(button:="Products$SearchButton")
        ' All passes on an empty list, so NotEmpty is what makes the filter check mean anything.
        Assert.NotEmpty(Column(s, "category"))
        Assert.All(Column(s, "category"), Sub(c) Assert.Equal("Dairy", c))
    End Sub

    <Fact>
    Public Sub TablePageExportsTheFilteredRowsAsCsv()
        Dim s As New FormSession("/ShowProductsTable.aspx")
        s.SetField("SearchText", "Dairy")
        s.Post(button:="Products$SearchButton")
        ' The export is posted from the searched page, so its search applies to the exported rows.
        s.Post(button:="Products$ExportButton")
        Assert.Equal(200, s.Status)
        Assert.Contains("Cheddar", s.Html)
        Assert.DoesNotContain("Green tea", s.Html)
        ' Html now holds the file's text instead of a page, and Send finds no fields in it.
        Assert.DoesNotContain("<html", s.Html)
        ' One title line, then the rows.
        Assert.Equal(1, Regex.Matches(s.Html, "ProductName").Count)
        Assert.StartsWith("""ProductID""", s.Html)
    End Sub

    <Fact>
    Public Sub RecordPageInsertsEditsAndDeletesARow()
        ' Insert, under a name no other row has.
        Dim name As String = "Oats " & DateTime.Now.Ticks.ToString()
        ' Without a ProductID the page shows an empty record, and saving it inserts a row.
        Dim s As New FormSession("/EditProducts.aspx")
        Assert.Equal(200, s.Status)
        s.SetField("ProductName", name)
        s.SetField("Category", "Cereal")
        s.SetField("UnitPrice", "1.25")
        s.Post(button:="ProductRecord$SaveButton")
        ' A saved record redirects; a page that fails validation answers 200 instead (see
        ' RecordPageRefusesAnEmptyNameAndAMalformedEmail).
        Assert.Equal(302, s.Status)

        Dim id As String = ProductId(name)

        ' Show and edit.
        Dim r As New FormSession("/EditProducts.aspx?ProductID=" & id)
        ' The field's value attribute was parsed into Fields, so this reads what the form shows.
        Assert.Equal(name, r.Fields(r.FieldName("ProductName")))
        r.SetField("ProductName", name & " rolled")
        r.Post(button:="ProductRecord$SaveButton")
        Assert.Equal(302, r.Status)
        ' The 302 body holds no form, so the record is opened again before it is read or deleted.
        r.Open("/EditProducts.aspx?ProductID=" & id)
        Assert.Equal(name & " rolled", r.Fields(r.FieldName("ProductName")))

        ' Delete.
        r.Post(button:="ProductRecord$DeleteButton")
        Assert.Equal(302, r.Status)
        ' A fresh session checks the table as the server now holds it.
        Dim list As New FormSession("/ShowProductsTable.aspx")
        list.SetField("SearchText", name)
        list.Post(button:="Products$SearchButton")
        Assert.Empty(list.Names())
    End Sub

    <Fact>
    Public Sub TableEditPageInsertsARowAddedAndFilledIn()
        Dim name As String = "Bagel " & DateTime.Now.Ticks.ToString()
        Dim s As New FormSession("/EditProductsTable.aspx")
        ' The Add button adds an empty row to the editable table.
        s.Post(button:="Products$Add")
        ' The added row is the last of the page.
        Dim row As String = Regex.Matches(s.Html, "name=""([^""]*\$Row\$)ProductName""").Cast(Of Match)().Last().Groups(1).Value
        ' Fields is set directly, because SetField would match the first row's field rather than
        ' the added one.
        s.Fields(row & "ProductName") = name
        s.Fields(row & "UnitPrice") = "1.10"
        s.Fields(row & "Category") = "Bakery"
        ' "on" is what a browser posts for a checked box without a value.
        s.Fields(row & "InStock") = "on"
        s.Post(button:="Products$Save")
        ' This page stays with 200 after saving, unlike the record page's 302.
        Assert.Equal(200, s.Status)

        Dim r As New FormSession("/EditProducts.aspx?ProductID=" & ProductId(name))
        Assert.Equal("Bakery", r.Fields(r.FieldName("Category")))
        ' The box is in Fields only if it rendered checked.
        Assert.True(r.Fields.ContainsKey(r.FieldName("InStock")))
        r.Post(button:="ProductRecord$DeleteButton")
        Assert.Equal(302, r.Status)
    End Sub

    <Fact>
    Public Sub RecordPageRefusesAnEmptyNameAndAMalformedEmail()
        Dim r As New FormSession("/EditProducts.aspx?ProductID=1")
        r.SetField("ProductName", "")
        r.SetField("ContactEmail", "not-an-address")
        r.Post(button:="ProductRecord$SaveButton")
        ' A 200 with the messages means no redirect happened and the page came back with errors.
        Assert.Equal(200, r.Status)
        Assert.Contains("Product name is required.", r.Html)
        Assert.Contains("Contact email is not a valid email address.", r.Html)
        ' The summary heads its list with the library's message and opens it in a message box.
        Assert.Contains("Please correct the following errors:", r.Html)
        Assert.Contains("ValidationSummaryOnSubmit();", r.Html)

        Dim again As New FormSession("/EditProducts.aspx?ProductID=1")
        ' A fresh session still sees the row's first name, so the refused post stored nothing.
        Assert.Equal("Green tea", again.Fields(again.FieldName("ProductName")))
    End Sub

    <Fact>
    Public Sub TablePageDrillsIntoACategoryAndBackToAll()
        Dim s As New FormSession("/ShowProductsTable.aspx")
        ' The drop-down's posted name is found by the suffix of its id.
        Dim list As String = s.FieldName("CategoryDrillSubcategoryDropDownList")
        s.Fields(list) = "Dairy"
        ' Naming the list itself as the event target posts a change of the list, as a selection
        ' change that posts back does.
        s.Post(target:=list)
        Assert.NotEmpty(Column(s, "category"))
        Assert.All(Column(s, "category"), Sub(c) Assert.Equal("Dairy", c))
        ' The path now reads "All categories > Dairy", the first part a link back.
        Assert.Equal("Dairy", s.Label("CategoryDrillCategoryPathLabel1"))
        ' The path's first part, index 0, is the link back to all categories.
        s.Post(target:=LinkTarget(s, "CategoryDrillCategoryPathButton0"))
        Assert.Equal("All categories", s.Label("CategoryDrillCategoryPathLabel0"))
        Assert.Contains("Drinks", Column(s, "category"))
    End Sub

    ' Adds a product through the record page.
    Private Shared Sub AddProduct(name As String, price As String)
        ' Only the name and price are set; every other field posts as the empty form rendered it.
        Dim r As New FormSession("/EditProducts.aspx")
        r.SetField("ProductName", name)
        r.SetField("UnitPrice", price)
        r.Post(button:="ProductRecord$SaveButton")
        Assert.Equal(302, r.Status)
    End Sub

    ' Checks the radio button of the row at the given position and posts the delete button.
    Private Shared Sub DeleteRow(s As FormSession, row As Integer)
        ' Only radios whose name comes right before value, and ends in "SelectedRecord", match,
        ' one per row in page order.
        Dim radios As MatchCollection = Regex.Matches(s.Html, "<input name=""([^""]*SelectedRecord)"" value=""([^""]*)""")
        ' Send leaves unchecked radios out of Fields, so checking one means adding its name and
        ' value here.
        s.Fields(radios(row).Groups(1).Value) = WebUtility.HtmlDecode(radios(row).Groups(2).Value)
        s.Post(button:="Products$DeleteButton")
    End Sub

    <Fact>
    Public Sub TablePageSumsAndCountsTheFoundRowsAndDeletesTheSelectedOne()
        Dim prefix As String = "Sum" & DateTime.Now.Ticks.ToString()
        For i As Integer = 1 To 4
            ' The prices are 1.00 to 4.00, so the four rows sum to 10.00.
            AddProduct(prefix & " " & i, i & ".00")
        Next
        ' The statistics label counts the rows of its own table; the sum label sums the found rows.
        Dim s As New FormSession("/ShowProductsTable.aspx")
        ' Unfiltered, the statistics label agrees with the total record count.
        Assert.Equal(s.Label("TotalRecords"), s.Label("ProductCount"))
        s.SetField("SearchText", prefix)
        s.Post(button:="Products$SearchButton")
        Assert.Equal("$10.00", s.Label("PriceSum"))

        ' The only row of the last page: once it is gone, the table steps back to the page before.
        s.Post(target:=LinkTarget(s, "NextLink"))
        ' Four found rows at three per page leave only the fourth for page two.
        Assert.Equal({prefix & " 4"}, s.Names())
        DeleteRow(s, 0)
        Assert.Equal("1", s.Label("CurrentPage"))
        Assert.Equal(3, s.Names().Count)
        ' With the fourth row gone, 1 + 2 + 3 = 6.
        Assert.Equal("$6.00", s.Label("PriceSum"))

        For i As Integer = 1 To 3
            ' Each delete removes the current first row, so three of them empty the search.
            DeleteRow(s, 0)
        Next
        Assert.Empty(s.Names())
    End Sub

    <Fact>
    Public Sub PagesShowTheCultureTheQueryStringNamesForTheRestOfTheSession()
        Dim s As New FormSession("/ShowProductsTable.aspx?culture=de-DE")
        ' With de-DE, a price of 4.50 is written with a decimal comma and a trailing euro sign.
        Assert.Contains("4,50 €", Column(s, "price"))
        ' No culture is named this time, yet German formatting stays, so the choice is held for
        ' the session.
        s.Open("/ShowProductsTable.aspx")
        Assert.Contains("4,50 €", Column(s, "price"))
        ' An empty value returns to the site's culture.
        s.Open("/ShowProductsTable.aspx?culture=")
        Assert.Contains("$4.50", Column(s, "price"))
    End Sub

    <Fact>
    Public Sub RecordPageIsNotCachedAndLoadsTheClientScripts()
        Dim r As New FormSession("/EditProducts.aspx?ProductID=1")
        Assert.Equal("no-cache", r.CacheControl)
        For Each script As String In {"ApplicationWebForm.js", "SetFocus.js", "ApplicationWebUIValidation.js", "JQuery.js"}
            Assert.Contains("src=""/" & script & """", r.Html)
            ' Each script must also be served with status 200, not just referenced.
            Assert.Equal(200, SiteClient.Status("/" & script))
        Next
    End Sub

    <Fact>
    Public Sub BackReturnsToThePageBeforeOrElseToTheDefaultPage()
        ' Opening the table page first gives the session a page to go back to.
        Dim s As New FormSession("/ShowProductsTable.aspx")
        s.Open("/EditProducts.aspx?ProductID=1")
        s.Post(button:="ProductRecord$BackButton")
        Assert.Equal(302, s.Status)
        Assert.EndsWith("/ShowProductsTable.aspx", s.Location)

        ' A session whose first page is the record page has nothing to go back to.
        Dim r As New FormSession("/EditProducts.aspx?ProductID=1")
        r.Post(button:="ProductRecord$BackButton")
        Assert.Equal(302, r.Status)
        ' The record page's query string is kept on the fallback address.
        Assert.EndsWith("/Default.aspx?ProductID=1", r.Location)
    End Sub

    <Fact>
    Public Sub PageStateStaysInTheSessionWhereTheFolderSettingSaysSo()
        Dim s As New FormSession("/StateInSession/Products.aspx")
        Dim firstPage As List(Of String) = s.Names()
        ' This folder's page shows two rows per page, not three.
        Assert.Equal(2, firstPage.Count)
        ' The form carries only the key of the state kept in the session.
        Assert.Equal("", s.Fields("__VIEWSTATE"))
        Assert.StartsWith("CachedPageState:", s.Fields("__VIEWSTATEKEY"))

        ' Paging still works with the view state taken from the session.
        s.Post(target:=LinkTarget(s, "NextLink"))
        Assert.Equal("2", s.Label("CurrentPage"))
        Assert.Empty(s.Names().Intersect(firstPage))
    End Sub

    ' The ID of the one product of this name, found through the table page's search.
    Private Shared Function ProductId(name As String) As String
        ' A separate session is used, so the caller's own page and state stay as they were.
        Dim list As New FormSession("/ShowProductsTable.aspx")
        list.SetField("SearchText", name)
        list.Post(button:="Products$SearchButton")
        ' Exactly one row must match, so a repeated name fails here instead of returning the wrong
        ' ID.
        Assert.Equal({name}, list.Names())
        Return Regex.Match(list.Html, "<td class=""id""><span[^>]*>(\d+)</span>").Groups(1).Value
    End Function

    <Fact>
    Public Sub ListControlsOfARecordShowItsValueAmongTheColumnsValuesAndSaveTheChosenOne()
        Dim name As String = "Muesli " & DateTime.Now.Ticks.ToString()
        Dim r As New FormSession("/EditProducts.aspx")
        r.SetField("ProductName", name)
        r.SetField("Category", "Cereal")
        r.Post(button:="ProductRecord$SaveButton")
        Dim id As String = ProductId(name)

        Dim c As New FormSession("/ProductChoices.aspx?ProductID=" & id)
        ' The name holds only letters, a space and digits, so it appears in the heading unencoded.
        Assert.Contains("<h1>" & name & "</h1>", c.Html)
        Dim drinks As String = "<option value=""Drinks"">Drinks</option>"
        ' Two list controls each offer the column's values, so Drinks appears once in each.
        Assert.Equal(2, Regex.Matches(c.Html, Regex.Escape(drinks)).Count)
        ' Both lists open on the record's stored category, and the radio list checks it too.
        Assert.Equal(2, Regex.Matches(c.Html, "<option selected=""selected"" value=""Cereal"">").Count)
        Assert.Contains("value=""Cereal"" checked=""checked""", c.Html)

        ' SetField changes only the first field whose name ends with "Category"; the other
        ' controls still post "Cereal" as parsed.
        c.SetField("Category", "Dairy")
        c.Post(button:="ProductRecord$SaveButton")
        Assert.Equal(302, c.Status)
        c.Open("/ProductChoices.aspx?ProductID=" & id)
        Assert.Equal(2, Regex.Matches(c.Html, "<option selected=""selected"" value=""Dairy"">").Count)
        Assert.Contains("value=""Dairy"" checked=""checked""", c.Html)

        ' Opening the record again resets r's fields to the page, so the delete posts a current
        ' form.
        r.Open("/EditProducts.aspx?ProductID=" & id)
        r.Post(button:="ProductRecord$DeleteButton")
        Assert.Equal(302, r.Status)
    End Sub

    <Fact>
    Public Sub RecordPageSavesTheCheckBoxBothWays()
        Dim name As String = "Rice " & DateTime.Now.Ticks.ToString()
        Dim r As New FormSession("/EditProducts.aspx")
        r.SetField("ProductName", name)
        ' An unchecked box is not in Fields after parsing, so checking it means adding its name
        ' with "on".
        r.Fields(r.FieldName("InStock")) = "on"
        r.Post(button:="ProductRecord$SaveButton")
        Dim id As String = ProductId(name)

        r.Open("/EditProducts.aspx?ProductID=" & id)
        Dim box As String = r.FieldName("InStock")
        ' The saved box comes back checked.
        Assert.True(r.Fields.ContainsKey(box))
        ' An unchecked box posts nothing.
        r.Fields.Remove(box)
        r.Post(button:="ProductRecord$SaveButton")
        r.Open("/EditProducts.aspx?ProductID=" & id)
        Assert.False(r.Fields.ContainsKey(box))

        r.Post(button:="ProductRecord$DeleteButton")
        Assert.Equal(302, r.Status)
    End Sub

    <Fact>
    Public Sub ImageAndButtonsOfARecordShowItsFieldValues()
        Dim c As New FormSession("/ProductChoices.aspx?ProductID=1")
        Assert.Contains("src=""images/product1.png""", c.Html)
        Assert.Contains("name=""ProductRecord$PriceButton"" value=""$4.50""", c.Html)
        Assert.Matches("<a id=""ProductRecord_EmailLink""[^>]*>tea@example.com</a>", c.Html)
        ' The image button raises its event and follows its redirect.
        c.Fields("ProductRecord$ListButton.x") = "3"
        c.Fields("ProductRecord$ListButton.y") = "4"
        ' With neither a button nor a target, only the fields, coordinates included, are posted.
        c.Post()
        Assert.Equal(302, c.Status)
        Assert.EndsWith("/ShowProductsTable.aspx", c.Location)
    End Sub

    <Fact>
    Public Sub ButtonsOfARecordRedirectWithTheTokensOfTheirUrlFilledFromIt()
        Dim s As New FormSession("/ProductPages.aspx?ProductID=4")
        s.Post(button:="ProductRecord$ChoicesButton")
        Assert.EndsWith("/ProductChoices.aspx?ProductID=4", s.Location)
        ' The 302 leaves no form to post from, so the page is opened again for the second button.
        s.Open("/ProductPages.aspx?ProductID=4")
        s.Post(button:="ProductRecord$ContactButton")
        Assert.EndsWith("/ProductContact.aspx?ProductID=4", s.Location)
    End Sub

    <Fact>
    Public Sub RecordPageSavesTheContentOfAnUploadedFile()
        Dim name As String = "Honey " & DateTime.Now.Ticks.ToString()
        Dim r As New FormSession("/EditProducts.aspx")
        r.SetField("ProductName", name)
        r.Post(button:="ProductRecord$SaveButton")
        Dim id As String = ProductId(name)

        Dim c As New FormSession("/ProductContact.aspx?ProductID=" & id)
        ' The file field's posted name is found by suffix, and its text content is what the page
        ' stores as the contact email.
        c.PostFile("ProductRecord$SaveButton", c.FieldName("ContactFile"), "contact.txt", "bees@example.com")
        Assert.Equal(302, c.Status)
        c.Open("/ProductContact.aspx?ProductID=" & id)
        Assert.Equal("bees@example.com", c.Label("ContactEmail"))

        ' The test row is removed again, as in the other tests that insert one.
        r.Open("/EditProducts.aspx?ProductID=" & id)
        r.Post(button:="ProductRecord$DeleteButton")
    End Sub

    <Fact>
    Public Sub UserControlsWrapTheirClassAndShowOnlyToTheirRoles()
        Dim s As New FormSession("/EditProducts.aspx?ProductID=1")
        ' A session that has not signed in gets the general links but not the managers' link.
        Assert.Contains("<span class=""links""><a href=""EditProducts.aspx"">Add a product</a>", s.Html)
        Assert.DoesNotContain("href=""Managers.aspx""", s.Html)

        ' Signing in on the same session puts its cookie in the shared container, so later pages
        ' see the role.
        s.Open("/SignIn.aspx")
        s.Fields("UserName") = "admin"
        s.Fields("Password") = "admin-pass"
        s.Post(button:="SignIn")
        s.Open("/EditProducts.aspx?ProductID=1")
        Assert.Contains("<a href=""Managers.aspx"">Managers</a>", s.Html)
    End Sub

End Class
