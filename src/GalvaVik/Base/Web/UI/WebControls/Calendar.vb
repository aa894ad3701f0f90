' Calendar that adds previous-year and next-year links to the title row of the standard calendar.
' Render has the base control write into a buffer and renders the two extra cells separately. It
' then splices them around the existing title cells by scanning the buffered markup for tags. Each
' link posts back a "V" argument holding the target date as a day count from 1 January 2000. The
' year settings are saved to and restored from view state.
Option Explicit On

Imports System.Drawing
Imports System.Globalization
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports System.IO
Imports GalvaVik.Base.Web.UI

Namespace GalvaVik.Base.Web.UI.WebControls
<ToolboxData("<{0}:Calendar runat=server></{0}:Calendar>")> _
Public Class Calendar
Inherits System.Web.UI.WebControls.Calendar

    Public ReadOnly Property HtmlAttributes() As AttributeCollectionWrapper
        Get
            If IsNothing(_HtmlAttributes) Then
                _HtmlAttributes = New AttributeCollectionWrapper(Attributes)
            End If
            Return _HtmlAttributes
        End Get
    End Property
    Private _HtmlAttributes As AttributeCollectionWrapper

#Region " Next, previous year "
    Private _NextYearText As String = "&gt;&gt;"
    Private _PrevYearText As String = "&lt;&lt;"
    Private _ShowNextPrevYear As Boolean = True
    ''' <summary>
    ''' Step size for one year-link click; the setter below keeps it at 1 or more.
    ''' </summary>
    Private _NextPrevYearIncrement As Integer = 1

    <DefaultValue("&gt;&gt;"), Bindable(True), _
    Description("The text displayed by the button which navigates to the next year."), Category("Appearance")> _
    Public Property NextYearText() As String
        Get
            Return _nextYearText
        End Get
        Set(ByVal Value As String)
            _nextYearText = Value
        End Set
    End Property

    <DefaultValue("&lt;&lt;"), Bindable(True), _
    Description("The text displayed by the button which navigates to the previous year."), Category("Appearance")> _
    Public Property PrevYearText() As String
        Get
            Return _prevYearText
        End Get
        Set(ByVal Value As String)
            _prevYearText = Value
        End Set
    End Property

    <DefaultValue(True), Bindable(True), Category("Appearance"), _
    Description("Determines whether buttons for navigating by year are rendered.")> _
    Public Property ShowNextPrevYear() As Boolean
        Get
            Return _showNextPrevYear
        End Get
        Set(ByVal Value As Boolean)
            _showNextPrevYear = Value
        End Set
    End Property

    <DefaultValue("1"), Bindable(True), Category("Appearance"), _
    Description("Determines the number of years to (de/in)crement when navigating by year(s).")> _
    Public Property NextPrevYearIncrement() As Integer
        Get
            Return _nextPrevYearIncrement
        End Get
        Set(ByVal Value As Integer)
            ' Zero and negatives are rejected here. Direction comes from the sign applied in
            ' Render, so this value stays positive.
            If Value < 1 Then _
                Throw New ArgumentOutOfRangeException("NextPrevYearIncrement", Value, Resources.RU.GetErrMsg(Resources.RU.ErrRes.MustBePositive))
            _nextPrevYearIncrement = Value
        End Set
    End Property


    ''' <summary>
    ''' Sets the fixed reference date that RenderYearChangeButton measures day counts from.
    ''' </summary>
    Shared Sub New()
        Dim constBaseDate As Date
        constBaseDate = New Date(2000, 1, 1)
        _baseDate = constBaseDate
    End Sub

    Private Shared _baseDate As Date

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        Dim isDesignMode As Integer
        ' Design time means there is no Page, or the control is sited in design mode; the integer
        ' flag is only converted to isDesignTime below.
        If (Not Page Is Nothing) AndAlso ((Site Is Nothing) OrElse (Not Site.DesignMode)) Then
            isDesignMode = 0
        Else
            isDesignMode = 1
        End If
        Dim isDesignTime As Boolean = (isDesignMode <> 0)

        ' Each of these cases uses plain base rendering, because the year links need the title row
        ' and a live page.
        If isDesignTime OrElse Not ShowTitle OrElse Not ShowNextPrevYear Then
            MyBase.Render(writer)
        Else
            Dim sw As New System.IO.StringWriter
            Dim textWriter As New HtmlTextWriter(sw)

            ' Rendered into a StringWriter so the markup can be edited before it reaches the real
            ' writer.
            MyBase.Render(textWriter)

            textWriter.Flush()
            Dim standardCalendarHtml As String = sw.ToString

            Dim calStyle As New TableItemStyle
            ' Width is set first and CopyFrom then overlays NextPrevStyle, so a width set in
            ' NextPrevStyle replaces the 15% default.
            calStyle.Width = Unit.Percentage(15)
            calStyle.CopyFrom(NextPrevStyle)

            sw = New System.IO.StringWriter
            textWriter = New HtmlTextWriter(sw)
            ' With NextPrevYearIncrement 2, this link targets two years back and the next one two
            ' years forward.
            RenderYearChangeButton(textWriter, calStyle, -1 * NextPrevYearIncrement, PrevYearText)
            textWriter.Flush()
            Dim prevYearHtml As String = sw.ToString

            sw = New System.IO.StringWriter
            textWriter = New HtmlTextWriter(sw)
            RenderYearChangeButton(textWriter, calStyle, 1 * NextPrevYearIncrement, NextYearText)
            textWriter.Flush()
            Dim nextYearHtml As String = sw.ToString

            Try
                ' If splicing throws, the base calendar HTML is written unchanged, without year
                ' links.
                standardCalendarHtml = InsertPrevNextYearHtmlIntoStandardCalendarHtml(standardCalendarHtml, prevYearHtml, nextYearHtml)
            Catch ex As Exception
                ' noop
            End Try

            writer.Write(standardCalendarHtml)
        End If
    End Sub

    ''' <summary>
    ''' Searches in order for the outer table, its first row and cell, the nested title table, and
    ''' that table's first "&lt;tr&gt;". The previous-year cell goes right after that "&lt;tr&gt;"
    ''' and the next-year cell right before the following "&lt;/tr&gt;", so the month links and
    ''' title stay between them.
    ''' </summary>
    Private Function InsertPrevNextYearHtmlIntoStandardCalendarHtml(ByVal standardCalendarHtml As String, ByVal prevYearHtml As String, ByVal nextYearHtml As String) As String
        Dim pos As Integer = 0
        pos = standardCalendarHtml.IndexOf("<table", pos)
        pos = standardCalendarHtml.IndexOf("<tr", pos)
        pos = standardCalendarHtml.IndexOf("<td", pos)
        pos = standardCalendarHtml.IndexOf("<table", pos)
        ' Matches only a bare "<tr>" with no attributes.
        pos = standardCalendarHtml.IndexOf("<tr>", pos)
        pos += "<tr>".Length

        Dim lastPos As Integer = pos
        lastPos = standardCalendarHtml.IndexOf("</tr>", lastPos)

        ' Sized for all three pieces, so appending needs no growth.
        Dim result As New System.Text.StringBuilder(standardCalendarHtml.Length + prevYearHtml.Length + nextYearHtml.Length)
        result.Append(standardCalendarHtml, 0, pos)
        result.Append(prevYearHtml)
        result.Append(standardCalendarHtml, pos, lastPos - pos)
        result.Append(nextYearHtml)
        result.Append(standardCalendarHtml, lastPos, standardCalendarHtml.Length - lastPos)

        Return result.ToString()
    End Function

    Private Sub RenderYearChangeButton(ByVal writer As HtmlTextWriter, ByVal style As TableItemStyle, ByVal numYears As Integer, ByVal customButtonText As String)
        ' A zero step would link to the date already shown.
        If numYears = 0 Then _
            Throw New ArgumentOutOfRangeException("numYears")

        Dim enabled As Boolean = Me.Enabled

        ' Same design-time test as Render. At design time, or when the control is disabled, the
        ' cell holds plain text instead of a link.
        Dim isDesignTime As Boolean = (Page Is Nothing OrElse (Not Site Is Nothing AndAlso Site.DesignMode))
        If isDesignTime Then enabled = False

        Dim text As String
        Dim baseVisibleDate As DateTime = VisibleDate
        ' An unset VisibleDate (MinValue) means the calendar shows today's month, so the step is
        ' counted from TodaysDate.
        If baseVisibleDate.Equals(DateTime.MinValue) Then baseVisibleDate = TodaysDate
        ' Years are added in the current culture's calendar system.
        Dim newVisibleDate As DateTime = DateTimeFormatInfo.CurrentInfo.Calendar.AddYears(baseVisibleDate, numYears)

        Select Case NextPrevFormat
            ' Month-name formats make the link show the target year: with the visible year N and
            ' increment 1, the next link reads N+1. Any other format shows the configured text.
            Case System.Web.UI.WebControls.NextPrevFormat.ShortMonth, System.Web.UI.WebControls.NextPrevFormat.FullMonth
                Dim year As Integer = DateTimeFormatInfo.CurrentInfo.Calendar.GetYear(newVisibleDate)
                text = year.ToString

            Case Else
                text = customButtonText
        End Select

        Dim span As TimeSpan = newVisibleDate.Subtract(_baseDate)
        ' For example, a target 2 days after the base date gives "V2", and earlier dates give a
        ' negative count. Invariant culture keeps the digits and sign unaffected by the current
        ' culture.
        Dim argument As String = "V" + span.Days.ToString(CultureInfo.InvariantCulture)

        RenderCalendarCell(writer, style, text, enabled, argument)
    End Sub

    Private ReadOnly Property DefaultButtonColorText() As String
        Get
            Dim c As Color = Me.ForeColor
            ' An empty ForeColor falls back to black, so the link always gets an explicit color.
            If c = Color.Empty Then c = Color.Black
            Return ColorTranslator.ToHtml(c)
        End Get
    End Property

    Private Sub RenderCalendarCell(ByVal writer As HtmlTextWriter, ByVal style As TableItemStyle, ByVal text As String, ByVal hasButton As Boolean, ByVal eventArgument As String)
        ' Style attributes are queued before RenderBeginTag, so they land on this td.
        style.AddAttributesToRender(writer, Me)
        writer.RenderBeginTag(HtmlTextWriterTag.Td)
        If hasButton Then
            Dim foreColor As Color = style.ForeColor
            ' The color comes from the style's ForeColor, else the control's ForeColor, else
            ' black. The text is written unencoded, so the default "&gt;&gt;" displays as ">>".
            writer.Write("<a href=""" & Page.GetPostBackClientHyperlink(Me, eventArgument) & """ style=""color:" & CStr(IIf(Not foreColor.IsEmpty, ColorTranslator.ToHtml(foreColor), DefaultButtonColorText)) & """>" & text & "</a>")
        Else
            writer.Write(text)
        End If
        writer.RenderEndTag() ' Td
    End Sub
#End Region

    ''' <summary>
    ''' Restored after the base call, mirroring the keys written by SaveViewState.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        MyBase.LoadViewState(savedState)
        Me._PrevYearText = CType(ViewState("PrevYearText"), String)
        Me._NextYearText = CType(ViewState("NextYearText"), String)
        Me._showNextPrevYear = CType(ViewState("ShowNextPrevYear"), Boolean)
        Me._nextPrevYearIncrement = CType(ViewState("NextPrevYearIncrement"), Integer)
    End Sub

    Protected Overrides Function SaveViewState() As Object
        ViewState("PrevYearText") = _PrevYearText
        ViewState("NextYearText") = _NextYearText
        ViewState("ShowNextPrevYear") = _ShowNextPrevYear
        ViewState("NextPrevYearIncrement") = _NextPrevYearIncrement

        Return MyBase.SaveViewState()
    End Function
End Class
End Namespace
