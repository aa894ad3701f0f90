' Drives sibling paging widgets for a table control. Markup attributes named after the enum
' members hold the IDs of buttons, labels and a page-size box in the same parent. SetupControl
' resolves them and, only when given a TableControl with paging on, enables the buttons and writes
' page and record numbers. A Search event makes the control raise FilterData. Filter, called with
' the filtered data, reads the page size, moves the page index according to the navigation button
' this instance was configured with, and refreshes the widgets. A DataChanged event refreshes the
' widgets from its source, while Load only resolves them.
Option Strict Off

Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace GalvaVik.Base.Web.UI.WebControls

''' <summary>
''' One instance performs one kind of move: the first non-empty navigation attribute, in the order
''' First, Last, Next, Previous, decides which navigation field gets set, and that field decides how
''' Filter changes the page index.
''' </summary>
<DefaultProperty("Text"),  _
ToolboxData("<{0}:PagingControl runat=server></{0}:PagingControl>")>  _
Public Class PagingControl
    Inherits WebControl
    Implements IEventConsumer, IEventProducer, IFilterComponent

#Region "PagingControl declarations and methods"

    Public Const EVENT_SEARCH As String = "Search"
    Public Const EVENT_FILTER_DATA As String = "FilterData"

    Public Const EVENT_DATA_CHANGED As String = "DataChanged"

    ''' <summary>
    ''' Member names of these enums, through ToString, are the attribute keys SetupControl reads, so
    ''' FirstPageControl="btnFirst" in markup names the first-page button; renaming a member changes
    ''' the key the markup must use.
    ''' </summary>
    Public Enum PagingControlPageSizeAttribute
        PageSizeControl = 1
    End Enum

    Public Enum PagingControlPaginationAttribute
        FirstPageControl = 1
        LastPageControl = 2
        NextPageControl = 3
        PreviousPageControl = 4
    End Enum

    Public Enum PagingControlPageStatsAttribute
        CurrentPageControl = 1
        TotalPagesControl = 2
    End Enum

    Public Enum PagingControlRecordsStatsAttribute
        FirstRecordControl = 1
        LastRecordControl = 2
        TotalRecordsControl = 3
    End Enum

#End Region

#Region "Set attributes and call Setup method"

    ''' <summary>
    ''' Passing Nothing makes IsAllowsPaging false, so on Load the widgets are only looked up; their
    ''' enabled state and texts are set once a table arrives through DataChanged or Filter.
    ''' </summary>
    Private Sub TextSearchControl_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        SetupControl(Nothing)
    End Sub

#End Region

#Region "HTML Attributes and Values"

    Private _HtmlAttributes As Base.Web.UI.AttributeCollectionWrapper
    ''' <summary>
    ''' Creates the wrapper around the control's own Attributes on first use and returns that same
    ''' wrapper afterwards.
    ''' </summary>
    Public ReadOnly Property HtmlAttributes() As Base.Web.UI.AttributeCollectionWrapper
        Get
            If IsNothing(_HtmlAttributes) Then
                _HtmlAttributes = new Base.Web.UI.AttributeCollectionWrapper(Me.Attributes)
            End If
            Return _HtmlAttributes
        End Get
    End Property

    ''' <summary>
    ''' These shared arrays list every attribute key of each group for code that enumerates the
    ''' names; each getter returns the one shared array instance.
    ''' </summary>
    Private Shared _pageSizeAttributeList As PagingControlPageSizeAttribute() = {PagingControlPageSizeAttribute.PageSizeControl}
    Public Shared ReadOnly Property PagingControlPageSizeAttributes As PagingControlPageSizeAttribute ()
        Get
            Return _pageSizeAttributeList
        End Get
    End Property

    Private Shared _navigationAttributeList As PagingControlPaginationAttribute() = {PagingControlPaginationAttribute.FirstPageControl, PagingControlPaginationAttribute.LastPageControl, PagingControlPaginationAttribute.NextPageControl, PagingControlPaginationAttribute.PreviousPageControl}
    Public Shared ReadOnly Property PagingControlNavigationAttributes As PagingControlPaginationAttribute ()
        Get
            Return _navigationAttributeList
        End Get
    End Property

    Private Shared _pageStatsAttributeList As PagingControlPageStatsAttribute() = {PagingControlPageStatsAttribute.CurrentPageControl, PagingControlPageStatsAttribute.TotalPagesControl}
    Public Shared ReadOnly Property PagingControlPageStatsAttributes As PagingControlPageStatsAttribute ()
        Get
            Return _pageStatsAttributeList
        End Get
    End Property

    Private Shared _recordsStatsAttributeList As PagingControlRecordsStatsAttribute() = {PagingControlRecordsStatsAttribute.FirstRecordControl, PagingControlRecordsStatsAttribute.LastRecordControl, PagingControlRecordsStatsAttribute.TotalRecordsControl}
    Public Shared ReadOnly Property PagingControlRecordsStatsAttributes As PagingControlRecordsStatsAttribute ()
        Get
            Return _recordsStatsAttributeList
        End Get
    End Property

#End Region

#Region "ControlID settings"

    ''' <summary>
    ''' A found control that is not a WebControl makes DirectCast in SetupControl throw, while an ID
    ''' that finds nothing leaves the field Nothing.
    ''' </summary>
    Private firstPageControl As WebControl
    Private lastPageControl As WebControl
    Private nextPageControl As WebControl
    Private prevPageControl As WebControl

    Private currentPageControl As Label
    Private totalPagesControl As Label

    Private firstRecordControl As Label
    Private lastRecordControl As Label
    Private totalRecordsControl As Label

    ''' <summary>
    ''' Filter reads this box as the page size and SetupControl writes the table's size back into
    ''' it.
    ''' </summary>
    Private pageSizeControl as TextBox

    ''' <summary>
    ''' Looks every configured widget up in Parent, so the IDs must belong to controls in the same
    ''' naming container; Integers are assigned to Text through the implicit conversion Option
    ''' Strict Off allows.
    ''' </summary>
    Private Sub SetupControl(ByVal tableControl As IPageable)
        ' Get all controls referenced in Attributes 
        Dim firstPageControlID As String = Attributes(PagingControlPaginationAttribute.FirstPageControl.ToString)
        Dim lastPageControlID As String = Attributes(PagingControlPaginationAttribute.LastPageControl.ToString)
        Dim nextPageControlID As String = Attributes(PagingControlPaginationAttribute.NextPageControl.ToString)
        Dim prevPageControlID As String = Attributes(PagingControlPaginationAttribute.PreviousPageControl.ToString)
        ' The ElseIf chain resolves only the first navigation attribute present, in the same order
        ' Filter later tests the fields.
        If firstPageControlID <> "" Then
            firstPageControl = DirectCast (Parent.FindControl(firstPageControlID), WebControl)
        ElseIf lastPageControlID <> "" Then
            lastPageControl = DirectCast (Parent.FindControl(lastPageControlID), WebControl)
        ElseIf nextPageControlID <> "" Then
            nextPageControl = DirectCast (Parent.FindControl(nextPageControlID), WebControl)
        ElseIf prevPageControlID <> "" Then
            prevPageControl = DirectCast (Parent.FindControl(prevPageControlID), WebControl)
        End If

        Dim currentPageControlID As String = Attributes(PagingControlPageStatsAttribute.CurrentPageControl.ToString)
        Dim totalPagesControlID As String = Attributes(PagingControlPageStatsAttribute.TotalPagesControl.ToString)
        ' The field stays unchanged when the ID finds nothing or finds a control that is not a
        ' Label, since TypeOf on Nothing is False.
        If currentPageControlID <> "" Then
            Dim ctrl As Control = Parent.FindControl(currentPageControlID)
            If TypeOf ctrl Is Label Then
                currentPageControl = DirectCast (ctrl, Label)
            End If
        End If
        If totalPagesControlID <> "" Then
            Dim ctrl As Control = Parent.FindControl(totalPagesControlID)
            If TypeOf ctrl Is Label Then
                totalPagesControl = DirectCast (ctrl, Label)
            End If
        End If

        Dim firstRecordControlID As String = Attributes(PagingControlRecordsStatsAttribute.FirstRecordControl.ToString)
        Dim lastRecordControlID As String = Attributes(PagingControlRecordsStatsAttribute.LastRecordControl.ToString)
        Dim totalRecordsControlID As String = Attributes(PagingControlRecordsStatsAttribute.TotalRecordsControl.ToString)
        If firstRecordControlID <> "" Then
            Dim ctrl As Control = Parent.FindControl(firstRecordControlID)
            If TypeOf ctrl Is Label Then
                firstRecordControl = DirectCast (ctrl, Label)
            End If
        End If
        If lastRecordControlID <> "" Then
            Dim ctrl As Control = Parent.FindControl(lastRecordControlID)
            If TypeOf ctrl Is Label Then
                lastRecordControl = DirectCast (ctrl, Label)
            End If
        End If
        If totalRecordsControlID <> "" Then
            Dim ctrl As Control = Parent.FindControl(totalRecordsControlID)
            If TypeOf ctrl Is Label Then
                totalRecordsControl = DirectCast (ctrl, Label)
            End If
        End If

        Dim pageSizeControlID As String = Attributes (PagingControlPageSizeAttribute.PageSizeControl.ToString)

        If pageSizeControlID <> "" Then
            Dim ctrl As Control = Parent.FindControl (pageSizeControlID)
            If Not ctrl Is Nothing
              If TypeOf ctrl Is TextBox Then
                  pageSizeControl = DirectCast (ctrl, TextBox)
              End If
            End If
        End If

        If IsAllowsPaging(tableControl)
            ' The table's index is 0-based and the widgets show 1-based numbers, so index 0
            ' displays as page 1.
            Dim currentPageIndex As Integer = tableControl.CurrentPageIndex + 1
            Dim pageCount As Integer = tableControl.PageCount

            If Not firstPageControl is Nothing
              ' First and Last turn off on the page they lead to and when there are no pages; with
              ' 5 pages and index 4, First is enabled and Last is not.
              firstPageControl.Enabled = (pageCount > 0 AndAlso currentPageIndex <> 1)
            End If

            If Not lastPageControl is Nothing
              lastPageControl.Enabled = (pageCount > 0 AndAlso currentPageIndex <> pageCount)
            End If

            If Not nextPageControl is Nothing
              ' Next needs a following page and Previous a preceding one: at index 4 of 5 pages
              ' the shown page is 5, so 6 <= 5 fails for Next and 4 > 0 holds for Previous.
              nextPageControl.Enabled = (currentPageIndex + 1 > 0 AndAlso currentPageIndex + 1 <= pageCount)
            End If

            If Not prevPageControl is Nothing
              prevPageControl.Enabled = (currentPageIndex - 1 > 0 AndAlso currentPageIndex - 1 <= pageCount)
            End If

            If Not currentPageControl is Nothing
              currentPageControl.Text = currentPageIndex
            End if

            If not totalPagesControl is nothing
              ' A table with zero pages still shows 1 as the page total.
              totalPagesControl.Text = Math.Max (1, pageCount)
            End if

            If not firstRecordControl is nothing
              ' Out-of-range pages and empty tables show 0 for both record bounds; otherwise the
              ' first record is index times size plus one, so index 3 with size 30 gives 91.
              If currentPageIndex < 1 OrElse currentPageIndex > pageCount OrElse tableControl.TotalItemCount < 1
                firstRecordControl.Text = "0"
              Else
                firstRecordControl.Text = tableControl.CurrentPageIndex * tableControl.PageSize + 1
              End If
            End if

            If not lastRecordControl is nothing
              If currentPageIndex < 1 OrElse currentPageIndex > pageCount OrElse tableControl.TotalItemCount < 1
                lastRecordControl.Text = "0"
              ElseIf tableControl.PageSize < 1
                lastRecordControl.Text = tableControl.TotalItemCount
              ElseIf currentPageIndex = pageCount
                lastRecordControl.Text = tableControl.TotalItemCount
              Else
                lastRecordControl.Text = (tableControl.CurrentPageIndex + 1) * tableControl.PageSize
              End If
            End if

            if not totalRecordsControl is nothing
              totalRecordsControl.Text = tableControl.TotalItemCount
            end if

            if not pageSizeControl is nothing
              ' A size below 1 shows as an empty box, which Filter reads as non-numeric if it is
              ' left empty.
              pageSizeControl.Text = IIf (tableControl.PageSize < 1, "", tableControl.PageSize)
            end if

        end if
    End Sub

#End Region

#Region "Event handling methods"

    ''' <summary>
    ''' Reached from OnGalvaVikEvent on a Search event; the FilterData event carries this control as
    ''' its source.
    ''' </summary>
    Protected Sub ChangePage()
        ' Raise the FilterData event to the IronTable
        RaiseGalvaVikEvent(new GalvaVikEventArgs(Me, GalvaVikEventArgs.EventTypes.FilterData, Nothing, Nothing))
    End Sub

#End Region

#Region "IEventProducer declaration and implementation"

    Public Event GalvaVikEvent As IEventProducer.GalvaVikEventEventHandler Implements IEventProducer.GalvaVikEvent

    ''' <summary>
    ''' Listeners run before the redirect check; the page must be a BasePage or the DirectCast
    ''' throws, which the Try in OnGalvaVikEvent logs.
    ''' </summary>
    Private Sub RaiseGalvaVikEvent(ByVal args As GalvaVikEventArgs)
        ' raise the GalvaVikEvent to notify any contained controls
        RaiseEvent GalvaVikEvent(args)
        ' redirect if the new page is not the same as the current page
        DirectCast (Page, BasePage).RedirectAfterEvent(args)
    End Sub

#End Region

#Region "IEventConsumer implementation"

    ''' <summary>
    ''' Event types other than Search and DataChanged are ignored; any exception while handling is
    ''' logged as a warning and not rethrown.
    ''' </summary>
    Public Sub OnGalvaVikEvent(ByVal args As GalvaVikEventArgs) Implements IEventConsumer.OnGalvaVikEvent
        Try
            Select Case args.EventType
                Case GalvaVikEventArgs.EventTypes.Search
                    ' handle Search event
                    ChangePage()
                Case GalvaVikEventArgs.EventTypes.DataChanged
                  ' The event source must implement IPageable or DirectCast throws; the widgets
                  ' are then refreshed from that table's current state.
                  SetupControl(DirectCast(args.EventSource, IPageable))
                Case Else
            End Select
        Catch ex As Exception
            ' log unexpected exceptions
            Dim eventDesc As String = "Unexpected exception in {1}.{0}Page: {2}.{0}URL: {3}.{0}Event: {4}.{0}Details:{0}{5}"
            ' Placeholder {0} is the line break, so each labelled part of the message starts on
            ' its own line.
            Dim logMessage As String = String.Format(eventDesc, vbCrLf, _
                                                         "PagingControl.OnGalvaVikEvent", Page.Request.CurrentExecutionFilePath, Page.Request.Url, args, ex.ToString())
            Utils.MiscUtils.LogGalvaVikEvent(logMessage, EventLogEntryType.Warning)
        End Try
    End Sub

#End Region

#Region "IFilterComponent implementation"

    ''' <summary>
    ''' Applies the page size first and the navigation move second, then refreshes the widgets from
    ''' the updated table.
    ''' </summary>
    Public Sub Filter(ByVal fc As IFilterable, ByVal args As GalvaVikEventArgs) Implements IFilterComponent.Filter
        Try
            ' A filterable that does not implement IPageable makes CType throw, which ends in the
            ' warning log below.
            Dim tableControl As IPageable = CType(fc, IPageable)
            If Not IsAllowsPaging (tableControl)
              Return
            End If

            If Not pageSizeControl is nothing
              Dim oldPageSize As Integer = tableControl.PageSize
              ' Empty or non-numeric text falls back to 30; numeric text goes through CInt, which
              ' rounds halves to even, so "2.5" gives 2, and a number too large for Integer throws
              ' into the log.
              If Not IsNumeric (pageSizeControl.Text)
                tableControl.PageSize = 30
              Else
                tableControl.PageSize = CInt(pageSizeControl.Text)
              End If

              ' Whenever the page size changes, the Filter call restarts at the first
              ' page before the navigation move below.
              If tableControl.PageSize <> oldPageSize Then
                tableControl.CurrentPageIndex = 0
              End If
            End If

            ' Exactly one move is made, picked by the first navigation field set; with none set,
            ' the index stays where the page-size step left it.
            If Not firstPageControl is Nothing
              tableControl.CurrentPageIndex = 0
            ElseIf Not lastPageControl is Nothing
              tableControl.CurrentPageIndex = tableControl.PageCount - 1
            ElseIf Not nextPageControl is Nothing
              ' Next and Previous are clamped to the page range: with 4 pages, index 3 stays 3 on
              ' Next, and index 0 stays 0 on Previous.
              tableControl.CurrentPageIndex = Math.Min(tableControl.CurrentPageIndex + 1, tableControl.PageCount - 1)
            ElseIf Not prevPageControl is Nothing
              tableControl.CurrentPageIndex = Math.Max(tableControl.CurrentPageIndex - 1, 0)
            End If

            SetupControl (tableControl)
        Catch ex As Exception
            ' log unexpected exceptions
            Dim eventDesc As String = "Unexpected exception in {1}.{0}Page: {2}.{0}URL: {3}.{0}Event: {4}.{0}Details:{0}{5}"
            Dim logMessage As String = String.Format(eventDesc, vbCrLf, _
                                                         "PagingControl.Filter", Page.Request.CurrentExecutionFilePath, Page.Request.Url, args, ex.ToString())
            Utils.MiscUtils.LogGalvaVikEvent(logMessage, EventLogEntryType.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' True only for a non-null TableControl with AllowPaging on; any other IPageable counts as not
    ''' paging.
    ''' </summary>
    Private Shared Function IsAllowsPaging(ByVal pc As IPageable) As Boolean
        If Not IsNothing(pc) AndAlso TypeOf pc Is TableControl AndAlso CType(pc, TableControl).AllowPaging Then
            Return True
        End If
        Return False
    End Function

#End Region

End Class
End Namespace
