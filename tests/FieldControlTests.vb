Imports System.Web.UI
Imports System.Collections.Specialized

Public Class FieldControlTests

    ''' <summary>
    ''' Renders the control straight into a string writer, without a request, so each test can
    ''' search the HTML it would send.
    ''' </summary>
    Private Shared Function Render(c As Control) As String
        Dim sw As New System.IO.StringWriter()
        c.RenderControl(New HtmlTextWriter(sw))
        Return sw.ToString()
    End Function

    <Fact>
    Public Sub CalendarPutsYearButtonsIntoItsTitleRow()
        Dim p As New Page()
        ' Event validation is off, so the postback argument raised below does not have to have
        ' been registered during a render.
        p.EnableEventValidation = False
        ' With no VisibleDate set, the calendar shows the month of TodaysDate, and its year
        ' buttons count from that month.
        Dim cal As New BaseClasses.Web.UI.WebControls.Calendar()
        cal.ID = "Cal"
        ' No VisibleDate: the calendar shows the month of TodaysDate, and its year buttons start there.
        cal.TodaysDate = New Date(2024, 5, 1)
        p.Controls.Add(cal)
        Dim html As String = Render(cal)
        ' Finds the first cell, then the first table nested after it, then that table's first row,
        ' which the test takes as the title row. The row is cut at its closing tag on the next
        ' line.
        Dim titleRow As String = html.Substring(html.IndexOf("<tr>", html.IndexOf("<table", html.IndexOf("<td"))))
        titleRow = titleRow.Substring(0, titleRow.IndexOf("</tr>"))
        ' Four links in the title row: previous year, previous month, next month, next year.
        Assert.Equal(4, (titleRow.Length - titleRow.Replace("<a ", "").Length) \ 3)
        ' The postback argument is "V" and the day count since 2000-01-01. For 2025-05-01 that is
        ' 25 years of 365 days, plus 7 leap days, plus 120 days from January to April: "V9252".
        Dim nextYear As String = "V" & (New Date(2025, 5, 1) - New Date(2000, 1, 1)).Days.ToString()
        Assert.Contains(nextYear, titleRow)
        ' Raising the event directly stands in for the click. It should move the visible month one
        ' year ahead.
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
        ' The href does nothing itself. The click script opens the window and returns false, so
        ' the browser does not follow the link.
        Assert.Contains("href=""javascript:""", html)
        Assert.Contains("window.open(", html)
        Assert.Contains("/Show.aspx?id=1", html)
        Assert.Contains("return false;", html)

        ' Switching the mode changes which script the rendered click runs.
        link.Mode = BaseClasses.Web.UI.WebControls.PopupWindowHyperLink.PopupMode.Modal
        Assert.Contains("showModalDialog(", Render(link))
        ' ToPopupMode turns lowercase text into the mode value.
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
        ' A multi-line box renders a textarea, and the test expects MaxLength to be written on it
        ' in this casing.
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
        ' With a group container, the posted name is the container's UniqueID, "$" and the group
        ' name, so boxes in different places share "Grid$Pick".
        a.GroupNamingContainer = group
        Dim b As New BaseClasses.Web.UI.WebControls.CheckBox()
        b.ID = "B"
        b.GroupName = "Pick"
        b.GroupNamingContainer = group
        group.Controls.Add(a)
        group.Controls.Add(b)

        Dim html As String = Render(a)
        Assert.Contains("name=""Grid$Pick""", html)
        ' Each box posts its own UniqueID as its value, so the one value under the shared name
        ' tells which box was ticked.
        Assert.Contains("value=""" & a.UniqueID & """", html)

        Dim post As New NameValueCollection()
        post.Add("Grid$Pick", b.UniqueID)
        ' The posted value is B's UniqueID, so A stays unticked and reports no change. B changes
        ' from unticked to ticked and returns True.
        Assert.False(CType(a, IPostBackDataHandler).LoadPostData(a.UniqueID, post))
        Assert.True(CType(b, IPostBackDataHandler).LoadPostData(b.UniqueID, post))
        Assert.False(a.Checked)
        Assert.True(b.Checked)
        ' The page is searched for boxes posting under that name, and both A and B are found.
        Assert.Equal(2, BaseClasses.Web.UI.WebControls.CheckBox.GetAllCheckBoxesInGroup(p, "Grid$Pick").Length)
    End Sub
    <Fact>
    Public Sub DropDownListSortsItsItemsAndTellsEqualTextsApart()
        Dim dd As New BaseClasses.Web.UI.WebControls.DropDownList()
        dd.Items.Add(New System.Web.UI.WebControls.ListItem("pear", "p1"))
        dd.Items.Add(New System.Web.UI.WebControls.ListItem("Apple", "a1"))
        dd.Items.Add(New System.Web.UI.WebControls.ListItem("pear", "p2"))
        dd.SortItems(True, False)
        ' Items with equal text get their value appended in brackets: both "pear" items become
        ' "pear (p1)" and "pear (p2)".
        BaseClasses.Web.UI.WebControls.DropDownList.EnsureItemTextIsUnique(dd)
        Dim html As String = Render(dd)
        Assert.True(html.IndexOf(">Apple<") < html.IndexOf(">pear (p1)<"))
        Assert.True(html.IndexOf(">pear (p1)<") < html.IndexOf(">pear (p2)<"))
    End Sub

    <Fact>
    Public Sub GroupedRadioButtonsInDifferentRowsSelectOneAcrossTheRows()
        Dim p As New Page()
        p.EnableEventValidation = False
        Dim group As New System.Web.UI.WebControls.Panel()
        group.ID = "Grid"
        p.Controls.Add(group)
        Dim buttons As New List(Of BaseClasses.Web.UI.WebControls.RadioButton)
        For i As Integer = 0 To 1
            ' Each row is a UserControl, so each row is its own naming container. The two buttons
            ' can share the ID "Pick" and still have different UniqueIDs.
            Dim row As New UserControl()
            row.ID = "Row" & i
            group.Controls.Add(row)
            Dim rb As New BaseClasses.Web.UI.WebControls.RadioButton()
            rb.ID = "Pick"
            rb.GroupName = "Pick"
            ' Without this, each button would be grouped only within its own row. The shared
            ' container puts both under one posted name.
            rb.GroupNamingContainer = group
            row.Controls.Add(rb)
            buttons.Add(rb)
        Next
        buttons(0).Checked = True

        Dim html As String = Render(buttons(1))
        Assert.Contains("name=""Grid$Pick""", html)
        Assert.Contains("value=""" & buttons(1).UniqueID & """", html)

        Dim post As New NameValueCollection()
        post.Add("Grid$Pick", buttons(1).UniqueID)
        Assert.True(CType(buttons(1), IPostBackDataHandler).LoadPostData(buttons(1).UniqueID, post))
        Assert.True(buttons(1).Checked)
        ' Loading the post for the second button alone leaves the first one unchecked, which makes
        ' the choice exclusive across rows.
        Assert.False(buttons(0).Checked)
    End Sub

    ' A record control whose fields are the columns of an in-memory table definition, as a
    ' generated record control overrides GetField.
    Private Class ProductRecordControl
        Inherits BaseClasses.Web.UI.WebControls.RecordControl
        ''' <summary>
        ''' Shared by the constructor and GetField, so each field name resolves to a column of this
        ''' one definition.
        ''' </summary>
        Public ReadOnly Definition As New BaseClasses.Data.TableDefinition()
        Public Sub New()
            Dim email As New BaseClasses.Data.EmailColumn(0, "ContactEmail", "ContactEmail", Definition, 120, "", Nothing, "ContactEmail")
            Dim name As New BaseClasses.Data.StringColumn(1, "ProductName", "ProductName", Definition, 200, "", Nothing, "ProductName")
            Dim inStock As New BaseClasses.Data.BooleanColumn(2, "InStock", "InStock", Definition, 10, "", Nothing, "InStock")
            ' Column order here is the order of the indexes passed to the column constructors
            ' above.
            Definition.Columns = New BaseClasses.Data.BaseColumn() {email, name, inStock}
        End Sub
        Protected Overrides Function GetField(ByVal fieldName As String) As BaseClasses.Data.BaseColumn
            ' Any of a column's names finds it, so a control's Field can be "ContactEmail" or
            ' another name of that column.
            Return Definition.ColumnList.GetByAnyName(fieldName)
        End Function
    End Class

    <Fact>
    Public Sub FieldValueValidatorChecksTheTextAgainstTheColumnOfItsField()
        Dim p As New Page()
        Dim rc As New ProductRecordControl()
        rc.ID = "Product"
        p.Controls.Add(rc)
        Dim tb As New BaseClasses.Web.UI.WebControls.FieldValueTextBox()
        tb.ID = "Email"
        tb.Field = "ContactEmail"
        Dim v As New BaseClasses.Web.UI.WebControls.FieldValueValidator()
        v.ControlToValidate = "Email"
        rc.Controls.Add(tb)
        rc.Controls.Add(v)
        ' The validator is bound before any Validate call. The test relies on this step to let the
        ' validator reach its text box and the column behind it.
        v.DataBind()

        ' The validator follows ControlToValidate to the text box, and its Field to the
        ' EmailColumn. Text without the shape of an address fails.
        tb.Text = "not-an-address"
        v.Validate()
        Assert.False(v.IsValid)
        tb.Text = "ann@example.com"
        v.Validate()
        Assert.True(v.IsValid)
    End Sub

    <Fact>
    Public Sub FieldValueTextBoxShowsAndReadsBackTheValueOfItsColumn()
        Dim p As New Page()
        p.EnableEventValidation = False
        Dim rc As New ProductRecordControl()
        p.Controls.Add(rc)
        Dim tb As New BaseClasses.Web.UI.WebControls.FieldValueTextBox()
        tb.Field = "ProductName"
        rc.Controls.Add(tb)
        ' The value is set through the column and not through Text. The render and GetFieldValue
        ' below show it round-trips.
        tb.SetFieldValue(New BaseClasses.Data.ColumnValue("Green tea"))
        Dim html As String = Render(tb)
        Assert.Contains("value=""Green tea""", html)
        Assert.Equal("Green tea", tb.GetFieldValue().ToString())
    End Sub

    <Fact>
    Public Sub FieldValueCheckBoxMapsTheColumnValueToItsCheckedState()
        Dim p As New Page()
        p.EnableEventValidation = False
        Dim rc As New ProductRecordControl()
        p.Controls.Add(rc)
        Dim cb As New BaseClasses.Web.UI.WebControls.FieldValueCheckBox()
        cb.Field = "InStock"
        rc.Controls.Add(cb)
        ' A boolean column value drives Checked. True ticks the box, and False unticks it below.
        cb.SetFieldValue(New BaseClasses.Data.ColumnValue(True))
        Assert.True(cb.Checked)
        Assert.Contains("checked=""checked""", Render(cb))
        Assert.Equal(True, cb.GetFieldValue().ToBoolean())
        cb.SetFieldValue(New BaseClasses.Data.ColumnValue(False))
        Assert.False(cb.Checked)
    End Sub
End Class
