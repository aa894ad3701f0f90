Imports System.Web.UI
Imports System.Collections.Specialized

Public Class FieldControlTests

    Private Shared Function Render(c As Control) As String
        Dim sw As New System.IO.StringWriter()
        c.RenderControl(New HtmlTextWriter(sw))
        Return sw.ToString()
    End Function

    <Fact>
    Public Sub CalendarPutsYearButtonsIntoItsTitleRow()
        Dim p As New Page()
        p.EnableEventValidation = False
        Dim cal As New BaseClasses.Web.UI.WebControls.Calendar()
        cal.ID = "Cal"
        cal.VisibleDate = New Date(2024, 5, 1)
        p.Controls.Add(cal)
        Dim html As String = Render(cal)
        Dim titleRow As String = html.Substring(html.IndexOf("<tr>", html.IndexOf("<table", html.IndexOf("<td"))))
        titleRow = titleRow.Substring(0, titleRow.IndexOf("</tr>"))
        ' Four links in the title row: previous year, previous month, next month, next year.
        Assert.Equal(4, (titleRow.Length - titleRow.Replace("<a ", "").Length) \ 3)
        Dim nextYear As String = "V" & (New Date(2025, 5, 1) - New Date(2000, 1, 1)).Days.ToString()
        Assert.Contains(nextYear, titleRow)
        CType(cal, IPostBackEventHandler).RaisePostBackEvent(nextYear)
        Assert.Equal(New Date(2025, 5, 1), cal.VisibleDate)
    End Sub

    <Fact>
    Public Sub PopupHyperLinkOpensItsWindowFromTheClick()
        Dim link As New BaseClasses.Web.UI.WebControls.PopupWindowHyperLink()
        link.NavigateUrl = "/Show.aspx?id=1"
        link.WindowName = "w"
        link.Text = "Show"
        Dim html As String = Render(link)
        Assert.Contains("href=""javascript:""", html)
        Assert.Contains("window.open(", html)
        Assert.Contains("/Show.aspx?id=1", html)
        Assert.Contains("return false;", html)

        link.Mode = BaseClasses.Web.UI.WebControls.PopupWindowHyperLink.PopupMode.Modal
        Assert.Contains("showModalDialog(", Render(link))
        Assert.Equal(BaseClasses.Web.UI.WebControls.PopupWindowHyperLink.PopupMode.Modeless,
                     BaseClasses.Web.UI.WebControls.PopupWindowHyperLink.ToPopupMode("modeless"))
    End Sub

    <Fact>
    Public Sub MultiLineTextBoxWritesItsMaxLength()
        Dim tb As New BaseClasses.Web.UI.WebControls.TextBox()
        tb.TextMode = System.Web.UI.WebControls.TextBoxMode.MultiLine
        tb.MaxLength = 40
        Dim html As String = Render(tb)
        Assert.StartsWith("<textarea", html)
        Assert.Contains("MaxLength=""40""", html)
    End Sub

    <Fact>
    Public Sub GroupedCheckBoxesPostUnderTheGroupName()
        Dim p As New Page()
        p.EnableEventValidation = False
        Dim group As New System.Web.UI.WebControls.Panel()
        group.ID = "Grid"
        p.Controls.Add(group)
        Dim a As New BaseClasses.Web.UI.WebControls.CheckBox()
        a.ID = "A"
        a.GroupName = "Pick"
        a.GroupNamingContainer = group
        Dim b As New BaseClasses.Web.UI.WebControls.CheckBox()
        b.ID = "B"
        b.GroupName = "Pick"
        b.GroupNamingContainer = group
        group.Controls.Add(a)
        group.Controls.Add(b)

        Dim html As String = Render(a)
        Assert.Contains("name=""Grid$Pick""", html)
        Assert.Contains("value=""" & a.UniqueID & """", html)

        Dim post As New NameValueCollection()
        post.Add("Grid$Pick", b.UniqueID)
        Assert.False(CType(a, IPostBackDataHandler).LoadPostData(a.UniqueID, post))
        Assert.True(CType(b, IPostBackDataHandler).LoadPostData(b.UniqueID, post))
        Assert.False(a.Checked)
        Assert.True(b.Checked)
        Assert.Equal(2, BaseClasses.Web.UI.WebControls.CheckBox.GetAllCheckBoxesInGroup(p, "Grid$Pick").Length)
    End Sub
    <Fact>
    Public Sub DropDownListSortsItsItemsAndTellsEqualTextsApart()
        Dim dd As New BaseClasses.Web.UI.WebControls.DropDownList()
        dd.Items.Add(New System.Web.UI.WebControls.ListItem("pear", "p1"))
        dd.Items.Add(New System.Web.UI.WebControls.ListItem("Apple", "a1"))
        dd.Items.Add(New System.Web.UI.WebControls.ListItem("pear", "p2"))
        dd.SortItems(True, False)
        BaseClasses.Web.UI.WebControls.DropDownList.EnsureItemTextIsUnique(dd)
        Dim html As String = Render(dd)
        Assert.True(html.IndexOf(">Apple<") < html.IndexOf(">pear (p1)<"))
        Assert.True(html.IndexOf(">pear (p1)<") < html.IndexOf(">pear (p2)<"))
    End Sub
End Class
