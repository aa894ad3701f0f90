Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BaseClasses
Imports BaseClasses.Utils
Imports BaseClasses.Data
Imports BaseClasses.Web.UI
Imports BaseClasses.Web.UI.ViewState
Imports BackEndExample.Business
Imports WC = BaseClasses.Web.UI.WebControls

' The page base, the control-hierarchy helpers, event registration and the view state of
' the table controls, through the library's own classes.
Public Class WebPageTests

    ' A control that rebinds itself (a table or record component in the library) and counts its binds.
    Private Class Rebindable
        Inherits Panel
        Implements IRebindableControl
        ''' <summary>
        ''' Counts OnDataBinding calls, one for each time DataBind reaches this control.
        ''' </summary>
        Public Binds As Integer
        Protected Overrides Sub OnDataBinding(e As EventArgs)
            Binds += 1
            MyBase.OnDataBinding(e)
        End Sub
    End Class

    ' A record control that notes the application events it receives.
    Private Class NotingRecordControl
        Inherits WC.RecordControl
        ''' <summary>
        ''' Records each event type without calling the base handler, so the list holds exactly what
        ''' was delivered.
        ''' </summary>
        Public Received As New List(Of ApplicationEventArgs.EventTypes)
        Public Overrides Sub OnApplicationEvent(args As ApplicationEventArgs)
            Received.Add(args.EventType)
        End Sub
    End Class

    ' A part of the page that saves its own data and counts the calls.
    Private Class Updater
        Inherits Panel
        Implements IDataUpdater
        ''' <summary>
        ''' Counts the calls made by UpdateDataHelper.
        ''' </summary>
        Public Updates As Integer
        Public Sub UpdateData() Implements IDataUpdater.UpdateData
            Updates += 1
        End Sub
    End Class

    <Fact>
    Public Sub FindersClimbToTheNearestRecordAndTableComponents()
        ' The tree is table, then row, then a plain panel, then the label, so each finder has to
        ' climb past a control that is neither kind.
        Dim table As New WC.TableControl With {.ID = "Products"}
        Dim row As New WC.RecordControl With {.ID = "Row"}
        Dim cell As New Panel()
        Dim label As New Label()
        table.Controls.Add(row)
        row.Controls.Add(cell)
        cell.Controls.Add(label)

        Assert.Same(row, MiscUtils.GetRecordComponent(label, False))
        Assert.Same(row, MiscUtils.GetRecordComponentContainer(label, False))
        Assert.Same(table, MiscUtils.GetTableComponent(label, False))
        ' GetTableSource from the label stops at the row, the nearer of the two components.
        Assert.Same(row, MiscUtils.GetTableSource(label, False))
        ' The search starts at the control itself and ends at the top of the tree.
        Assert.Same(table, MiscUtils.GetTableComponent(table, False))
        ' The table has no record component above it, so this search finds nothing. A label with
        ' no parents has no field container.
        Assert.Null(MiscUtils.GetRecordComponent(table, False))
        Assert.Null(MiscUtils.GetFieldValueComponentContainer(New Label()))
    End Sub

    <Fact>
    Public Sub ChildRecordComponentsAreTheOutermostOnes()
        Dim table As New WC.TableControl()
        Dim first As New WC.RecordControl()
        Dim nested As New WC.RecordControl()
        Dim second As New WC.RecordControl()
        Dim wrapper As New Panel()
        table.Controls.Add(first)
        first.Controls.Add(nested)
        table.Controls.Add(wrapper)
        wrapper.Controls.Add(second)

        ' nested sits inside first and is skipped, while second is found through the plain
        ' wrapper. The search descends through other controls but not into a record component.
        Assert.Equal(New IRecordComponent() {first, second}, MiscUtils.GetChildRecordComponents(table))
    End Sub

    <Fact>
    Public Sub UpdateDataHelperLeavesTheChildrenOfAnUpdaterToIt()
        Dim root As New Panel()
        Dim outer As New Updater()
        Dim inner As New Updater()
        Dim sibling As New Updater()
        root.Controls.Add(outer)
        outer.Controls.Add(inner)
        root.Controls.Add(New Panel())
        root.Controls(1).Controls.Add(sibling)

        ' outer is updated once and its child inner is left to it, while sibling is reached
        ' through a plain panel.
        MiscUtils.UpdateDataHelper(root)

        Assert.Equal(1, outer.Updates)
        Assert.Equal(0, inner.Updates)
        Assert.Equal(1, sibling.Updates)
    End Sub

    <Fact>
    Public Sub ButtonDeliversItsEventToTheRecordControlItNames()
        Dim page As New BasePage()
        Dim record As New NotingRecordControl With {.ID = "Record"}
        Dim other As New NotingRecordControl With {.ID = "Other"}
        ' Consumers names two receivers separated by a semicolon: the enclosing record control and
        ' the control with ID Other. CausesValidation is off, so no validation runs before the
        ' event.
        Dim button As New WC.Button With {.ID = "Save", .CommandName = "UpdateData", .CausesValidation = False,
                                          .Consumers = "parent:record; Other"}
        page.Controls.Add(record)
        page.Controls.Add(other)
        record.Controls.Add(button)

        ' The consumers are registered first; raising the postback event then delivers UpdateData
        ' to each of them.
        MiscUtils.RegisterEventConsumers(button, button.Consumers, False)
        CType(button, IPostBackEventHandler).RaisePostBackEvent("")

        Dim once As ApplicationEventArgs.EventTypes() = {ApplicationEventArgs.EventTypes.UpdateData}
        Assert.Equal(once, record.Received.ToArray())
        Assert.Equal(once, other.Received.ToArray())
    End Sub

    <Fact>
    Public Sub ReDataBindStopsAtTheControlsThatRebindThemselves()
        Dim page As New BasePage()
        Dim holder As New Panel()
        Dim outer As New Rebindable()
        Dim inner As New Rebindable()
        Dim plainBinds As Integer
        Dim plain As New Label()
        AddHandler plain.DataBinding, Sub(s, e) plainBinds += 1
        page.Controls.Add(holder)
        holder.Controls.Add(outer)
        outer.Controls.Add(inner)
        page.Controls.Add(plain)

        ' inner's single bind comes from outer's DataBind reaching its children; a separate direct
        ' bind would make it 2. plain is not a self-rebinding control and is not bound at all.
        page.ReDataBind()

        Assert.Equal(1, outer.Binds)
        Assert.Equal(1, inner.Binds)
        Assert.Equal(0, plainBinds)
    End Sub

    <Fact>
    Public Sub ModifyRedirectUrlPutsTheRedirectArgumentIntoPositionalTokens()
        Dim page As New BasePage()
        Dim args As New ApplicationEventArgs(page, ApplicationEventArgs.EventTypes.Redirect, Nothing, Nothing) With {
            .RedirectUrl = "EditProducts.aspx?ProductID={0}&Category={1}", .RedirectArgument = "5,Dairy"}

        ' RedirectArgument is split at the comma and its parts go into the positional tokens in
        ' order, with the braces kept: {0} takes 5 and {1} takes Dairy. The argument is then
        ' emptied.
        page.ModifyRedirectUrl(args)

        Assert.Equal("EditProducts.aspx?ProductID={5}&Category={Dairy}", args.RedirectUrl)
        Assert.Equal("", args.RedirectArgument)
    End Sub

    <Fact>
    Public Sub FilterAndSortControlsKeepTheirSettingsInViewState()
        ' The values set here must survive a save into view state and a load into new, empty
        ' controls.
        Dim custom As New WC.CustomFilterControl With {.Field = "Category", .FilterOperator = "Contains"}
        Dim sort As New WC.FieldSortControl With {.Consumers = "Products"}
        Dim dateFilter As New WC.DateFieldValueFilterControl With {.TimeString = "23:59"}

        Dim customAgain As New WC.CustomFilterControl()
        Dim sortAgain As New WC.FieldSortControl()
        Dim dateAgain As New WC.DateFieldValueFilterControl()
        RoundTrip(custom, customAgain)
        RoundTrip(sort, sortAgain)
        RoundTrip(dateFilter, dateAgain)

        Assert.Equal("Category", customAgain.Field)
        Assert.Equal("Contains", customAgain.FilterOperator)
        Assert.Equal("Products", sortAgain.Consumers)
        Assert.Equal("23:59", dateAgain.TimeString)
    End Sub

    <Fact>
    Public Sub DataReaderTravelsThroughViewStateWithItsTableAndSort()
        Dim bag As New StateBag()
        ' The reader carries its table and a descending sort on ProductName.
        Dim reader As New DataReader(ProductsTable.Instance)
        Dim sort As New SqlBuilderSortOrder(True, False)
        sort.AddColumn(ProductsTable.ProductNameColumn, SqlBuilderSortDirection.OrderDir.Desc)
        reader.SetSortBy(sort)

        ' Saved with Nothing as the default. Reading it back gives a reader of the same table type
        ' with the same sort direction.
        ViewStateUtils.SaveItem(bag, "DataReader", reader, CType(Nothing, DataReader))
        Dim back As DataReader = ViewStateUtils.GetDataReader(bag, "DataReader", Nothing)

        Assert.IsType(Of ProductsTable)(back.GetTable())
        Assert.Equal(SqlBuilderSortDirection.OrderDir.Desc, back.GetSortBy().GetColumn(ProductsTable.ProductNameColumn).OrderDirection)
        ' Saving Nothing clears the item, and a missing item reads as the default.
        ViewStateUtils.SaveItem(bag, "DataReader", CType(Nothing, DataReader), CType(Nothing, DataReader))
        Assert.Same(reader, ViewStateUtils.GetDataReader(bag, "DataReader", reader))
    End Sub

    ' Saves the view state of one control and loads it into another, as a postback does.
    Private Shared Sub RoundTrip(source As Control, target As Control)
        ' The three view-state methods are protected on Control, so they are called through
        ' reflection. Tracking is turned on before saving, as a page does.
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        GetType(Control).GetMethod("TrackViewState", flags).Invoke(source, Nothing)
        Dim state As Object = GetType(Control).GetMethod("SaveViewState", flags).Invoke(source, Nothing)
        GetType(Control).GetMethod("LoadViewState", flags).Invoke(target, New Object() {state})
    End Sub

    ' A request in the hosted test application that keeps the status and headers of its response.
    Private Class RecordingRequest
        Inherits System.Web.Hosting.SimpleWorkerRequest
        Public Status As Integer
        Public ReadOnly Headers As New Dictionary(Of String, String)
        Public Sub New(page As String, output As System.IO.TextWriter)
            MyBase.New(page, "", output)
        End Sub
        Public Overrides Function GetLocalPort() As Integer
            Return 80
        End Function
        ''' <summary>
        ''' Keeps the status code so the test can read it after ProcessRequest returns.
        ''' </summary>
        Public Overrides Sub SendStatus(statusCode As Integer, statusDescription As String)
            Status = statusCode
        End Sub
        Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
            ' Stores each known header under its name, such as Location or Set-Cookie.
            Headers(System.Web.HttpWorkerRequest.GetKnownResponseHeaderName(index)) = value
        End Sub
        ' A form to post and the session's cookie, if any.
        Public Form As Byte(), Cookie As String
        Public Overrides Function GetHttpVerbName() As String
            ' Setting a form turns the request into a POST whose body is the form's bytes.
            Return If(Form Is Nothing, "GET", "POST")
        End Function
        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return Form
        End Function
        Public Overrides Function GetKnownRequestHeader(index As Integer) As String
            ' The cookie is answered before the form check, so GET and POST requests both carry
            ' it. A form adds the urlencoded content type and its byte length.
            If index = HeaderCookie Then Return Cookie
            If Form Is Nothing Then Return MyBase.GetKnownRequestHeader(index)
            If index = HeaderContentType Then Return "application/x-www-form-urlencoded"
            If index = HeaderContentLength Then Return Form.Length.ToString()
            Return MyBase.GetKnownRequestHeader(index)
        End Function
    End Class

    <Fact>
    Public Sub APageThatNeedsASignInMovesToHttpsWhenTheSiteIsServedThere()
        ' Hosted with security off, no role management, and the web server given as an https
        ' address.
        If RunHosted(Me, NameOf(APageThatNeedsASignInMovesToHttpsWhenTheSiteIsServedThere),
                     "SecurityDisabled", "True", "RoleManagement", "None", "WebServer", "https://shop.example") Then Return
        ' {0} fills LoginRequired: Managers for Orders.aspx, empty for Open.aspx.
        Dim page As String = "<%@ Page Language=""C#"" Inherits=""BaseClasses.Web.UI.BasePage"" %>" &
            "<%@ Register TagPrefix=""bc"" Namespace=""BaseClasses.Web.UI.WebControls"" Assembly=""BaseClasses"" %>" &
            "<form runat=""server""><bc:BasePageSettings ID=""PageSettings"" runat=""server"" LoginRequired=""{0}"" />plain</form>"
        System.IO.File.WriteAllText(System.IO.Path.Combine(System.Web.HttpRuntime.AppDomainAppPath, "Orders.aspx"), String.Format(page, "Managers"))
        System.IO.File.WriteAllText(System.IO.Path.Combine(System.Web.HttpRuntime.AppDomainAppPath, "Open.aspx"), String.Format(page, ""))

        Dim req As New RecordingRequest("Orders.aspx", New System.IO.StringWriter())
        System.Web.HttpRuntime.ProcessRequest(req)
        ' The page that needs a sign-in gets a 302 to the same page under https. The open page is
        ' served as it is, with status 200 and its text.
        Assert.Equal(302, req.Status)
        Assert.StartsWith("https://", req.Headers("Location"))
        Assert.EndsWith("/Orders.aspx", req.Headers("Location"))

        Dim body As New System.IO.StringWriter()
        Dim open As New RecordingRequest("Open.aspx", body)
        System.Web.HttpRuntime.ProcessRequest(open)
        Assert.Equal(200, open.Status)
        Assert.Contains("plain", body.ToString())
    End Sub

    ''' <summary>A page that fails on load and sends the user to the error page.</summary>
    Public Class FailingPage
        Inherits BasePage
        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            ' The message and the exception go to RedirectToErrorPage while the page loads.
            RedirectToErrorPage("The order cannot be shown.", New InvalidOperationException())
        End Sub
    End Class

    <Fact>
    Public Sub AFailingPageSendsTheUserToTheErrorPage()
        If RunHosted(Me, NameOf(AFailingPageSendsTheUserToTheErrorPage),
                     "SecurityDisabled", "True", "RoleManagement", "None", "WebServer", "https://shop.example") Then Return
        ' The + is the runtime's separator for a nested type name, and the Assembly directive lets
        ' the page compiler find that type in the test assembly.
        System.IO.File.WriteAllText(System.IO.Path.Combine(System.Web.HttpRuntime.AppDomainAppPath, "Failing.aspx"),
            "<%@ Page Language=""C#"" Inherits=""WebPageTests+FailingPage"" %><%@ Assembly Name=""App.Tests"" %>")
        Dim req As New RecordingRequest("Failing.aspx", New System.IO.StringWriter())
        System.Web.HttpRuntime.ProcessRequest(req)
        Assert.Equal(302, req.Status)
        Assert.EndsWith("/Shared/Error.aspx", req.Headers("Location"))
    End Sub

    ''' <summary>A page with a quick selector that notes, on a postback, what its callers read of it.</summary>
    Public Class QuickSelectorPage
        Inherits BasePage
        ''' <summary>
        ''' Shared so the test can read what the page noted after ProcessRequest returns; it is set
        ''' only on a postback.
        ''' </summary>
        Public Shared Noted As String
        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            Dim qs As WC.QuickSelector = CType(FindControl("QS"), WC.QuickSelector)
            If IsPostBack Then Noted = MiscUtils.IsValueSelectedPageRequest(qs) & "|" & MiscUtils.GetValueSelectedPageRequest(qs) & "|" & qs.SelectedValue
        End Sub
    End Class

    <Fact>
    Public Sub AQuickSelectorTakesItsItemsFromItsPostedValue()
        If RunHosted(Me, NameOf(AQuickSelectorTakesItsItemsFromItsPostedValue),
                     "SecurityDisabled", "True", "RoleManagement", "None", "WebServer", "https://shop.example") Then Return
        System.IO.File.WriteAllText(System.IO.Path.Combine(System.Web.HttpRuntime.AppDomainAppPath, "Quick.aspx"),
            "<%@ Page Language=""C#"" Inherits=""WebPageTests+QuickSelectorPage"" %><%@ Assembly Name=""App.Tests"" %>" &
            "<%@ Register TagPrefix=""bc"" Namespace=""BaseClasses.Web.UI.WebControls"" Assembly=""BaseClasses"" %>" &
            "<form runat=""server""><bc:QuickSelector ID=""QS"" runat=""server"" /></form>")
        Dim body As New System.IO.StringWriter()
        Dim first As New RecordingRequest("Quick.aspx", body)
        System.Web.HttpRuntime.ProcessRequest(first)
        ' The first GET renders the selector's hidden field holding an empty list as HTML-encoded
        ' JSON.
        Assert.Contains("name=""QS$Value"" value=""{&quot;List&quot;:[]}""", body.ToString())

        ' Noted: IsValueSelectedPageRequest|GetValueSelectedPageRequest|SelectedValue.
        For Each posted As String() In {({"{""List"":[{""Value"":""Dairy"",""Text"":""Dairy""}]}", "True|Dairy|Dairy"}), ({"", "False||"})}
            ' The page's own hidden fields go back with the selector's.
            Dim form As String = "QS%24Value=" & System.Web.HttpUtility.UrlEncode(posted(0))
            ' Copies each hidden field whose name starts with two underscores, such as the view
            ' state. Each value's HTML entities are decoded and the value is URL-encoded for the
            ' posted form, after the selector's own field (QS%24Value is QS$Value encoded).
            For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(body.ToString(), "name=""(__\w+)""[^>]* value=""([^""]*)""")
                form &= "&" & m.Groups(1).Value & "=" & System.Web.HttpUtility.UrlEncode(System.Web.HttpUtility.HtmlDecode(m.Groups(2).Value))
            Next
            ' The part of Set-Cookie before the first semicolon is the name=value pair sent back,
            ' so the post belongs to the first request's session.
            System.Web.HttpRuntime.ProcessRequest(New RecordingRequest("Quick.aspx", New System.IO.StringWriter()) With {
                .Form = Text.Encoding.UTF8.GetBytes(form), .Cookie = first.Headers("Set-Cookie").Split(";"c)(0)})
            ' A posted list naming Dairy makes the page report a selection of Dairy; an empty post
            ' reports no selection and empty values.
            Assert.Equal(posted(1), QuickSelectorPage.Noted)
        Next
    End Sub

End Class
