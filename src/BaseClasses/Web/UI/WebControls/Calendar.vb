Option Strict On
Option Explicit On 

Imports System.ComponentModel
Imports BaseClasses.Web.UI.ViewState

Namespace BaseClasses.Web.UI.WebControls

''' <summary>
''' Custom Calendar control with year navigation functionality.
''' The custom Calendar allows for easy year navigation by adding clickable buttons 
''' to the standard Calendar control. 
''' </summary>
<System.Web.UI.ToolboxData("<{0}:Calendar runat=server></{0}:Calendar>")> _
Public Class Calendar
    Inherits System.Web.UI.WebControls.Calendar
    ''' <summary>
    ''' Default text for NextYear button.
    ''' </summary>
    ''' <remarks>DEFAULT_NextYearText</remarks>
    Private Const DEFAULT_NextYearText As String = "&gt;&gt;"
    ''' <summary>
    ''' Default text for PrevYear button.
    ''' </summary>
    ''' <remarks>DEFAULT_PrevYearText</remarks>
    Private Const DEFAULT_PrevYearText As String = "&lt;&lt;"
    ''' <summary>
    ''' Default number of years to in/de-crement on NextPrev button click.
    ''' </summary>
    ''' <remarks>DEFAULT_NextPrevYearIncrement</remarks>
    Private Const DEFAULT_NextPrevYearIncrement As Integer = 1

    ''' <summary>
    ''' HtmlAttributes gives access to the Attributes collection of this control
    ''' through an AttributeCollectionWrapper.
    ''' </summary>
    Public ReadOnly Property HtmlAttributes() As AttributeCollectionWrapper
        Get
            ' The wrapper is built on first access and reused after that. Changes made through it
            ' go to this control's Attributes collection.
            If IsNothing(_HtmlAttributes) Then
                _HtmlAttributes = New AttributeCollectionWrapper(Attributes)
            End If
            Return _HtmlAttributes
        End Get
    End Property
    ''' <summary>
    ''' Stores the specified value of the HtmlAttributes property.
    ''' </summary>
    Private _HtmlAttributes As AttributeCollectionWrapper

#Region "Properties for new functionality"
    ''' <summary>
    ''' Gets/sets the text displayed by the button which navigates to the next year.
    ''' </summary>
    <Category("Appearance")> _
    <DefaultValue(DEFAULT_NextYearText)> _
    <Bindable(True)> _
    <Description("The text displayed by the button which navigates to the next year.")> _
    Property NextYearText() As String
        Get
            Return _NextYearText
        End Get
        Set(ByVal value As String)
            _NextYearText = value
        End Set
    End Property
    ''' <summary>
    ''' Stores the specified value of the NextYearText property.
    ''' </summary>
    Private _NextYearText As String = DEFAULT_NextYearText

    ''' <summary>
    ''' Gets/sets the text displayed by the button which navigates to the previous year.
    ''' </summary>
    <Category("Appearance")> _
    <DefaultValue(DEFAULT_PrevYearText)> _
    <Bindable(True)> _
    <Description("The text displayed by the button which navigates to the previous year.")> _
    Property PrevYearText() As String
        Get
            Return _PrevYearText
        End Get
        Set(ByVal value As String)
            _PrevYearText = value
        End Set
    End Property
    ''' <summary>
    ''' Stores the specified value of the PrevYearText property.
    ''' </summary>
    Private _PrevYearText As String = DEFAULT_PrevYearText

    ''' <summary>
    ''' Determines whether buttons for navigating by year are rendered.
    ''' </summary>    
    <Category("Appearance")> _
    <DefaultValue(True)> _
    <Bindable(True)> _
    <Description("Determines whether buttons for navigating by year are rendered.")> _
    Property ShowNextPrevYear() As Boolean
        Get
            Return _ShowNextPrevYear
        End Get
        Set(ByVal value As Boolean)
            _ShowNextPrevYear = value
        End Set
    End Property
    ''' <summary>
    ''' Stores the specified value of the ShowNextPrevYear property.
    ''' </summary>
    Private _ShowNextPrevYear As Boolean = True

    ''' <summary>
    ''' Determines the number of years to (de/in)crement when navigating by year(s)
    ''' </summary>
    <Category("Appearance")> _
    <DefaultValue("1")> _
    <Bindable(True)> _
    <Description("Determines the number of years to (de/in)crement when navigating by year(s).")> _
    Property NextPrevYearIncrement() As Integer
        Get
            Return _NextPrevYearIncrement
        End Get
        Set(ByVal value As Integer)
            ' Zero and negative values are rejected. Zero would make RenderYearChangeButton throw.
            ' A negative value would swap the directions of the previous and next buttons.
            If (value < 1) Then
                Throw New ArgumentOutOfRangeException(Nothing, _
                    Resources.RU.GetErrMsg(Resources.RU.ErrRes.MustBePositive). _
                        Replace("{Parameter}", "NextPrevYearIncrement"). _
                        Replace("{Value}", value.ToString), Nothing)
            End If

            _NextPrevYearIncrement = value
        End Set
    End Property
    ''' <summary>
    ''' Stores the specified value of NextPrevYearIncrement property.
    ''' </summary>
    Private _NextPrevYearIncrement As Integer = 1

#End Region

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        ' Without a Page, or when running in a designer, we simply fall back
        ' to the default rendering logic.
        If Page Is Nothing OrElse (Site IsNot Nothing AndAlso Site.DesignMode) Then
            MyBase.Render(writer)
        ElseIf (ShowTitle AndAlso ShowNextPrevYear) Then
            ' render standard calendar to a string
            Dim stringOutput As New System.IO.StringWriter()
            ' The base calendar is rendered into a string so that the year cells can be spliced
            ' into its HTML afterwards.
            Dim htmlWriter As New System.Web.UI.HtmlTextWriter(stringOutput)
            MyBase.Render(htmlWriter)
            htmlWriter.Flush()
            Dim calendarHtml As String = stringOutput.ToString()

            Dim buttonStyle As New System.Web.UI.WebControls.TableItemStyle()
            buttonStyle.Width = System.Web.UI.WebControls.Unit.Percentage(15)
            ' Width is set before CopyFrom, so a Width set on NextPrevStyle overrides the 15%
            ' default. Properties that NextPrevStyle leaves unset keep the values set here.
            buttonStyle.CopyFrom(MyBase.NextPrevStyle)

            ' render an element with year navigation (previous)
            stringOutput = New System.IO.StringWriter()
            htmlWriter = New System.Web.UI.HtmlTextWriter(stringOutput)
            ' The previous button gets the negated increment. For example, an increment of 5 gives
            ' -5 years and the next button gives +5.
            RenderYearChangeButton(htmlWriter, buttonStyle, -1 * NextPrevYearIncrement, _
                                   PrevYearText)
            htmlWriter.Flush()
            Dim prevYearHtml As String = stringOutput.ToString()

            ' render an element with year navigation (next)
            stringOutput = New System.IO.StringWriter()
            htmlWriter = New System.Web.UI.HtmlTextWriter(stringOutput)
            RenderYearChangeButton(htmlWriter, buttonStyle, 1 * NextPrevYearIncrement, _
                                   NextYearText)
            htmlWriter.Flush()
            Dim nextYearHtml As String = stringOutput.ToString()

            ' calendarHtml is only reassigned when the splice succeeds. If a search fails (an
            ' IndexOf returns -1 and a later call throws), the unmodified base HTML is written.
            Try
                ' Insert the year navigation html into calendarHtml
                calendarHtml = InsertPrevNextYearHtmlIntoStandardCalendarHtml( _
                    calendarHtml, prevYearHtml, nextYearHtml)
            Catch ex As Exception
                ' On failure the normal calendar is rendered.
            End Try

            writer.Write(calendarHtml)
        Else
            MyBase.Render(writer)
        End If
    End Sub

    'Note: This method is extremely fragile and tied closely to the default html generated by the Calendar.
    ' If the html rendered by the underlying Calendar control changes then so should the code in this method.
    Private Function InsertPrevNextYearHtmlIntoStandardCalendarHtml(ByVal standardCalendarHtml As String, _
        ByVal prevYearHtml As String, ByVal nextYearHtml As String) As String

        ' Find the title row of the HTML to insert Next/Prev buttons into
        Dim insertLocation1 As Integer = 0
        ' Each search starts from the previous match. This walks the outer table to its first row
        ' and cell, then into the nested title table and its first "<tr>".
        insertLocation1 = standardCalendarHtml.IndexOf("<table", insertLocation1, _
                StringComparison.InvariantCulture)
        insertLocation1 = standardCalendarHtml.IndexOf("<tr", insertLocation1, _
                StringComparison.InvariantCulture)
        insertLocation1 = standardCalendarHtml.IndexOf("<td", insertLocation1, _
                StringComparison.InvariantCulture)
        insertLocation1 = standardCalendarHtml.IndexOf("<table", insertLocation1, _
                StringComparison.InvariantCulture)
        insertLocation1 = standardCalendarHtml.IndexOf( _
                "<tr>", insertLocation1, StringComparison.InvariantCulture)
        ' insertLocation1 now points just past "<tr>", where the previous-year cell goes.
        insertLocation1 = insertLocation1 + "<tr>".Length

        Dim insertLocation2 As Integer = insertLocation1
        ' The next-year cell goes right before the title row's closing "</tr>", so it becomes the
        ' last cell of that row.
        insertLocation2 = standardCalendarHtml.IndexOf( _
                "</tr>", insertLocation2, StringComparison.InvariantCulture)

        ' The capacity covers all of the spliced parts, so the appends don't need to regrow the
        ' buffer.
        Dim resultHtml As New System.Text.StringBuilder( _
            standardCalendarHtml.Length + _
            prevYearHtml.Length + _
            nextYearHtml.Length)

        ' Insert the html in the right order

        ' Html up to and including the title row's <tr> tag
        resultHtml.Append(standardCalendarHtml, 0, insertLocation1)
        ' HTML for prev-year TD
        resultHtml.Append(prevYearHtml)
        ' Cells of the title row
        resultHtml.Append(standardCalendarHtml, _
            insertLocation1, insertLocation2 - insertLocation1)
        ' HTML for next-year TD
        resultHtml.Append(nextYearHtml)
        ' Rest of HTML
        resultHtml.Append(standardCalendarHtml, insertLocation2, _
            standardCalendarHtml.Length - insertLocation2)

        ' Widen the title cell and center its text
        resultHtml.Replace("width:70%;", _
            "width:100%;text-align:center;font-size:12px;white-space:nowrap")

        Return resultHtml.ToString()
    End Function


    ''' <summary>
    ''' Renders a year change button (either previous or next)
    ''' </summary>
    ''' <param name="writer">HtmlTextWriter to write to</param>
    ''' <param name="cellStyle">Style to apply to the buttons</param>
    ''' <param name="numYears">Number of years to increment the calendar by when the button is pressed.
    ''' Positive numbers are next years, negative numbers are previous years</param>
    ''' <param name="customButtonText">Text for the button when the month formats are not used</param>
    Private Sub RenderYearChangeButton(ByVal writer As System.Web.UI.HtmlTextWriter, _
        ByVal cellStyle As System.Web.UI.WebControls.TableItemStyle, ByVal numYears As Integer, _
        ByVal customButtonText As String)

        ' We never expect this to be called with NumYears = 0, so we'll throw an ex just in case
        If (numYears = 0) Then
            ' A zero offset would render a button that posts back the date already shown.
            Throw New ArgumentOutOfRangeException("numYears")
        End If

        Dim isEnabled As Boolean = Me.Enabled
        If Page Is Nothing OrElse (Site IsNot Nothing AndAlso Site.DesignMode) Then
            isEnabled = False
        End If

        ' The offset is added through the current culture's calendar, so the year step follows
        ' that calendar's rules. An unset VisibleDate shows the month of TodaysDate, as the base does.
        Dim newDate As Date = System.Globalization.DateTimeFormatInfo.CurrentInfo.Calendar.AddYears( _
            If(Me.VisibleDate = Date.MinValue, Me.TodaysDate, Me.VisibleDate), numYears)

        Dim formatSpecificText As String
        ' With the month name formats, the button shows the target year number. Otherwise it shows
        ' PrevYearText or NextYearText.
        Select Case NextPrevFormat
            Case System.Web.UI.WebControls.NextPrevFormat.ShortMonth, _
                 System.Web.UI.WebControls.NextPrevFormat.FullMonth
                Dim yearNumber As Integer = _
                    System.Globalization.DateTimeFormatInfo.CurrentInfo.Calendar.GetYear(newDate)
                formatSpecificText = yearNumber.ToString()
            Case Else
                formatSpecificText = customButtonText
        End Select

        ' The postback argument is "V" followed by the whole days from _BaseDate to the target
        ' date, with invariant digits. For example, a 730-day span gives "V730".
        Dim span As TimeSpan = newDate.Subtract(_BaseDate)
        Dim arg As String = "V" & span.Days.ToString(Globalization.CultureInfo.InvariantCulture)

        ' isEnabled decides hasButton. A disabled calendar renders the text without a link.
        RenderCalendarCell(writer, cellStyle, formatSpecificText, isEnabled, arg)
    End Sub


    ''' <summary>
    ''' This is the link color used when the cell style has no ForeColor. It is the control's
    ''' ForeColor, or black when that is empty.
    ''' </summary>
    Private ReadOnly Property DefaultButtonColorText() As String
        ' NOTE: For an Empty ForeColor, Black is used.
        Get
            Dim currentColor As Drawing.Color = MyBase.ForeColor
            If currentColor = Drawing.Color.Empty Then
                currentColor = Drawing.Color.Black
            End If
            Return Drawing.ColorTranslator.ToHtml(currentColor)
        End Get
    End Property


    ''' <summary>
    ''' Render a cell from the calendar with the given text and postback argument.
    ''' 
    ''' Note: the enabled link sets an inline style="color:..." to override the
    ''' default link colors.
    ''' </summary>
    ''' <param name="writer"></param>
    ''' <param name="cellStyle"></param>
    ''' <param name="text"></param>
    ''' <param name="hasButton"></param>
    ''' <param name="eventArgument"></param>
    Private Sub RenderCalendarCell(ByVal writer As System.Web.UI.HtmlTextWriter, _
        ByVal cellStyle As System.Web.UI.WebControls.TableItemStyle, ByVal text As String, _
        ByVal hasButton As Boolean, ByVal eventArgument As String)

        ' Style attributes are added before RenderBeginTag so they land on the td.
        cellStyle.AddAttributesToRender(writer, Me)
        writer.RenderBeginTag(System.Web.UI.HtmlTextWriterTag.Td)
        If hasButton Then
            Dim usedColor As System.Drawing.Color
            usedColor = cellStyle.ForeColor

            writer.Write("<a href=""")
            ' The href posts back to this control with the year argument.
            writer.Write(Page.ClientScript.GetPostBackClientHyperlink(Me, eventArgument))
            writer.Write(""" style=""color:")
            ' The inline color overrides the browser's default link colors.
            writer.Write(IIf((usedColor.IsEmpty), Me.DefaultButtonColorText, _
                Drawing.ColorTranslator.ToHtml(usedColor)))
            writer.Write(""">")
            writer.Write(text)
            writer.Write("</a>")
        Else
            writer.Write(text)
        End If
        writer.RenderEndTag()

    End Sub

    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        ' The base state is loaded first. Each key that is absent falls back to its default.
        MyBase.LoadViewState(savedState)

        _PrevYearText = ViewStateUtils.GetString(ViewState, "PY", DEFAULT_PrevYearText)
        _NextYearText = ViewStateUtils.GetString(ViewState, "NY", DEFAULT_NextYearText)
        _ShowNextPrevYear = ViewStateUtils.GetBoolean(ViewState, "SN", True)
        _NextPrevYearIncrement = ViewStateUtils.GetInt32(ViewState, "NP", DEFAULT_NextPrevYearIncrement)

    End Sub

    Protected Overrides Function SaveViewState() As Object
        ' The items are written before MyBase.SaveViewState so they are part of the state it
        ' returns. The keys must match the ones in LoadViewState.
        ViewStateUtils.SaveItem(ViewState, "PY", _PrevYearText, DEFAULT_PrevYearText)
        ViewStateUtils.SaveItem(ViewState, "NY", _NextYearText, DEFAULT_NextYearText)
        ViewStateUtils.SaveItem(ViewState, "SN", _ShowNextPrevYear, True)
        ViewStateUtils.SaveItem(ViewState, "NP", _NextPrevYearIncrement, DEFAULT_NextPrevYearIncrement)

        Return MyBase.SaveViewState()
    End Function

    ''' <summary>
    ''' The date the base calendar counts its "V" postback arguments from.
    ''' </summary>
    Shared _BaseDate As Date = New Date(2000, 1, 1)
End Class
End Namespace
