Option Strict On

#Region "Imports statements"

Imports System.ComponentModel
Imports System.Drawing.Design

Imports BaseClasses
Imports BaseClasses.Web
Imports BaseClasses.Web.UI.WebControls
Imports BaseClasses.Utils
Imports BaseClasses.Utils.StringUtils

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
#End Region

Namespace BaseClasses.Web.UI.WebControls

    ''' <summary>
    ''' Paging control for a pageable table. It looks up the controls it drives by name in its
    ''' Parent, enables or disables the navigation controls, and writes page and record figures into
    ''' labels. It handles Search and DataChanged application events and raises FilterData.
    ''' </summary>
    <DefaultProperty("Text"), _
    ToolboxData("<{0}:PagingControl runat=server></{0}:PagingControl>")> _
    Public Class PagingControl
        Inherits WebControl

        Implements IEventConsumer, IEventProducer, IFilterComponent

        Public Sub New()

        End Sub
        Public Const EVENT_SEARCH As String = "Search"
        Public Const EVENT_FILTER_DATA As String = "FilterData"
        Public Const EVENT_DATA_CHANGED As String = "DataChanged"

        ''' <summary>
        ''' Specifies the First Page Control
        ''' </summary>
        ''' <remarks></remarks>
        Dim firstPageControl As WebControl

        ''' <summary>
        ''' Specifies Last Page Control
        ''' </summary>
        ''' <remarks></remarks>
        Dim lastPageControl As WebControl

        ''' <summary>
        ''' Specifies Next Page Control
        ''' </summary>
        ''' <remarks></remarks>
        Dim nextPageControl As WebControl

        ''' <summary>
        ''' Specifies previous page control
        ''' </summary>
        ''' <remarks></remarks>
        Dim prevPageControl As WebControl

        ''' <summary>
        ''' Specifies Current Page Control
        ''' </summary>
        ''' <remarks></remarks>
        Dim currentPageControl As Label

        ''' <summary>
        ''' Specifies Total Pages Control
        ''' </summary>
        ''' <remarks></remarks>
        Dim totalPagesControl As Label

        ''' <summary>
        ''' Specifies First Record Control
        ''' </summary>
        ''' <remarks></remarks>
        Dim firstRecordControl As Label

        ''' <summary>
        ''' Specifies Last Record Control
        ''' </summary>
        ''' <remarks></remarks>
        Dim lastRecordControl As Label

        ''' <summary>
        ''' Specifies Total Records Control 
        ''' </summary>
        ''' <remarks></remarks>
        Dim totalRecordsControl As Label

        ''' <summary>
        ''' Specifies text box which sets record limit for the page
        ''' </summary>
        ''' <remarks></remarks>
        Dim pageSizeControl As TextBox


        ''' <summary>
        ''' The first page control's name
        ''' </summary>
        ''' <remarks>
        ''' Text property of the Button
        ''' </remarks>
        Dim _firstPageControlName As String

        Public Property FirstPageControlName() As String
            Get
                Return Me._firstPageControlName
            End Get
            Set(ByVal Value As String)
                Me._firstPageControlName = Value
            End Set
        End Property


        ''' <summary>
        ''' The last page control's name
        ''' </summary>
        ''' <remarks>
        ''' Text property of the Button
        ''' </remarks>
        Dim _lastPageControlName As String

        Public Property LastPageControlName() As String
            Get
                Return Me._lastPageControlName
            End Get
            Set(ByVal Value As String)
                Me._lastPageControlName = Value
            End Set
        End Property


        ''' <summary>
        ''' The next page control
        ''' </summary>
        ''' <remarks>
        ''' Text property of the Button
        ''' </remarks>
        Dim _nextPageControlName As String

        Public Property NextPageControlName() As String
            Get
                Return Me._nextPageControlName
            End Get
            Set(ByVal Value As String)
                Me._nextPageControlName = Value
            End Set
        End Property


        ''' <summary>
        ''' The previous page control
        ''' </summary>
        ''' <remarks>
        ''' Text property of the Button
        ''' </remarks>
        Dim _prevPageControlName As String

        Public Property PrevPageControlName() As String
            Get
                Return Me._prevPageControlName
            End Get
            Set(ByVal Value As String)
                Me._prevPageControlName = Value
            End Set
        End Property


        ''' <summary>
        ''' The current page control
        ''' </summary>
        ''' <remarks>
        ''' Text property of the Label
        ''' </remarks>
        Dim _currentPageControlName As String

        Public Property CurrentPageControlName() As String
            Get
                Return Me._currentPageControlName
            End Get
            Set(ByVal Value As String)
                Me._currentPageControlName = Value
            End Set
        End Property

        ''' <summary>
        ''' The total pages of control
        ''' </summary>
        ''' <remarks>
        ''' Text property of the Label
        ''' </remarks>
        Dim _totalPagesControlName As String

        Public Property TotalPagesControlName() As String
            Get
                Return Me._totalPagesControlName
            End Get
            Set(ByVal Value As String)
                Me._totalPagesControlName = Value
            End Set
        End Property

        ''' <summary>
        ''' The first Record Control
        ''' </summary>
        ''' <remarks>
        ''' Text property of the Label
        ''' </remarks>
        Dim _firstRecordControlName As String

        Public Property FirstRecordControlName() As String
            Get
                Return Me._firstRecordControlName
            End Get
            Set(ByVal Value As String)
                Me._firstRecordControlName = Value
            End Set
        End Property

        ''' <summary>
        ''' The last Record displayed
        ''' </summary>
        ''' <remarks>
        ''' Text property of the Label
        ''' </remarks>
        Dim _lastRecordControlName As String

        Public Property LastRecordControlName() As String
            Get
                Return Me._lastRecordControlName
            End Get
            Set(ByVal Value As String)
                Me._lastRecordControlName = Value
            End Set
        End Property


        ''' <summary>
        ''' Total Records in database
        ''' </summary>
        ''' <remarks>
        ''' Text property of the Label
        ''' </remarks>
        Dim _totalRecordsControlName As String

        Public Property TotalRecordsControlName() As String
            Get
                Return Me._totalRecordsControlName
            End Get
            Set(ByVal Value As String)
                Me._totalRecordsControlName = Value
            End Set
        End Property

        ''' <summary>
        ''' The TextBox control the displays the current page size
        ''' </summary>
        ''' <remarks>
        ''' Text property of the TextBox
        ''' </remarks>
        Dim _pageSizeControlName As String

        Public Property PageSizeControlName() As String
            Get
                Return Me._pageSizeControlName
            End Get
            Set(ByVal Value As String)
                Me._pageSizeControlName = Value
            End Set
        End Property

        ''' <summary>
        ''' With Nothing, SetupControl only resolves the named controls. IsAllowsPaging(Nothing) is
        ''' False, so no figures or enabled states are written on Load.
        ''' </summary>
        Private Sub TextSearchControl_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Me.SetupControl(Nothing)
        End Sub


        ''' <summary>
        '''  For internal use only.  Returns a dictionary of 
        '''  Attributes for the rendering the HTML tag.
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Dim _HtmlAttributes As UI.AttributeCollectionWrapper

        ''' <summary>
        ''' The wrapper is created on first read and reused afterwards, so every caller shares one
        ''' wrapper over this control's Attributes.
        ''' </summary>
        Public ReadOnly Property HtmlAttributes() As UI.AttributeCollectionWrapper
            Get
                If IsNothing(Me._HtmlAttributes) Then
                    Me._HtmlAttributes = New UI.AttributeCollectionWrapper(Me.Attributes)
                End If
                Return Me._HtmlAttributes
            End Get
        End Property

        Public Enum PagingControlPageSizeAttribute
            PageSizeControl = 1
        End Enum
        ''' <summary>
        ''' The property below returns this shared array itself, not a copy. A change made by one
        ''' caller is seen by all instances.
        ''' </summary>
        Private Shared _pageSizeAttributeList() As PagingControlPageSizeAttribute = New PagingControlPageSizeAttribute() _
            {PagingControlPageSizeAttribute.PageSizeControl}

        Public Shared ReadOnly Property PagingControlPageSizeAttributes() As PagingControlPageSizeAttribute()
            Get
                Return PagingControl._pageSizeAttributeList
            End Get
        End Property


        Public Enum PagingControlPaginationAttribute
            FirstPageControl = 1
            LastPageControl = 2
            NextPageControl = 3
            PreviousPageControl = 4
        End Enum
        ''' <summary>
        ''' Shared array returned as is by PagingControlNavigationAttributes. Any change to it
        ''' affects every instance.
        ''' </summary>
        Private Shared _navigationAttributeList() As PagingControlPaginationAttribute = New PagingControlPaginationAttribute() _
                            {PagingControlPaginationAttribute.FirstPageControl, _
                             PagingControlPaginationAttribute.LastPageControl, _
                             PagingControlPaginationAttribute.NextPageControl, _
                             PagingControlPaginationAttribute.PreviousPageControl}

        Public Shared ReadOnly Property PagingControlNavigationAttributes() As PagingControlPaginationAttribute()
            Get
                Return PagingControl._navigationAttributeList
            End Get
        End Property


        Public Enum PagingControlPageStatsAttribute
            CurrentPageControl = 1
            TotalPagesControl = 2
        End Enum
        ''' <summary>
        ''' Shared array returned as is by PagingControlPageStatsAttributes. Any change to it
        ''' affects every instance.
        ''' </summary>
        Private Shared _pageStatsAttributeList() As PagingControlPageStatsAttribute = New PagingControlPageStatsAttribute() _
            {PagingControlPageStatsAttribute.CurrentPageControl, _
             PagingControlPageStatsAttribute.TotalPagesControl}

        Public Shared ReadOnly Property PagingControlPageStatsAttributes() As PagingControlPageStatsAttribute()
            Get
                Return PagingControl._pageStatsAttributeList
            End Get
        End Property


        Public Enum PagingControlRecordsStatsAttribute
            FirstRecordControl = 1
            LastRecordControl = 2
            TotalRecordsControl = 3
        End Enum
        ''' <summary>
        ''' Shared array returned as is by PagingControlRecordsStatsAttributes. Any change to it
        ''' affects every instance.
        ''' </summary>
        Private Shared _recordsStatsAttributeList() As PagingControlRecordsStatsAttribute = New PagingControlRecordsStatsAttribute() _
            {PagingControlRecordsStatsAttribute.FirstRecordControl, _
             PagingControlRecordsStatsAttribute.LastRecordControl, _
             PagingControlRecordsStatsAttribute.TotalRecordsControl}

        Public Shared ReadOnly Property PagingControlRecordsStatsAttributes() As PagingControlRecordsStatsAttribute()
            Get
                Return PagingControl._recordsStatsAttributeList
            End Get
        End Property


        ''' <summary>
        ''' Resolves the named controls, then fills the figures for tableControl. Resolved controls
        ''' stay in their fields between calls, and a failed lookup leaves the previous value.
        ''' </summary>
        Private Sub SetupControl(ByVal tableControl As BaseClasses.IPageable)

            ' The four navigation names are tested as one If/ElseIf chain. Each call looks up only
            ' the first non-empty name, in the order first, last, next, previous. FindControl
            ' returns Nothing for an unknown ID, and CType throws if the found control is not a
            ' WebControl.
            If Not Me.FirstPageControlName = "" Then
                Me.firstPageControl = CType(Me.Parent.FindControl(Me.FirstPageControlName), WebControl)
            ElseIf Not Me.LastPageControlName = "" Then
                Me.lastPageControl = CType(Me.Parent.FindControl(Me.LastPageControlName), WebControl)
            ElseIf Not Me.NextPageControlName = "" Then
                Me.nextPageControl = CType(Me.Parent.FindControl(Me.NextPageControlName), WebControl)
            ElseIf Not Me.PrevPageControlName = "" Then
                Me.prevPageControl = CType(Me.Parent.FindControl(Me.PrevPageControlName), WebControl)
            End If

            If Not Me.CurrentPageControlName = "" Then
                ' A missing control, or one that is not a Label, leaves the field as it was.
                Dim _ctrl As Control = Me.Parent.FindControl(Me.CurrentPageControlName)
                If TypeOf _ctrl Is Label Then
                    Me.currentPageControl = CType(_ctrl, Label)
                End If
            End If

            If Not Me.TotalPagesControlName = "" Then
                Dim _ctrl As Control = Me.Parent.FindControl(Me.TotalPagesControlName)
                If TypeOf _ctrl Is Label Then
                    Me.totalPagesControl = CType(_ctrl, Label)
                End If
            End If

            If Not Me.FirstRecordControlName = "" Then
                Dim _ctrl As Control = Me.Parent.FindControl(Me.FirstRecordControlName)
                If TypeOf _ctrl Is Label Then
                    Me.firstRecordControl = CType(_ctrl, Label)
                End If
            End If

            If Not Me.LastRecordControlName = "" Then
                Dim _ctrl As Control = Me.Parent.FindControl(Me.LastRecordControlName)
                If TypeOf _ctrl Is Label Then
                    Me.lastRecordControl = CType(_ctrl, Label)
                End If
            End If

            If Not Me.TotalRecordsControlName = "" Then
                Dim _ctrl As Control = Me.Parent.FindControl(Me.TotalRecordsControlName)
                If TypeOf _ctrl Is Label Then
                    Me.totalRecordsControl = CType(_ctrl, Label)
                End If
            End If

            If Not Me.PageSizeControlName = "" Then
                Dim _ctrl As Control = Me.Parent.FindControl(Me.PageSizeControlName)
                If _ctrl IsNot Nothing AndAlso TypeOf _ctrl Is TextBox Then
                    Me.pageSizeControl = CType(_ctrl, TextBox)
                End If
            End If

            ' Only a TableControl with AllowPaging gets its figures shown. Otherwise the controls
            ' keep their current text and enabled state.
            If Not IsAllowsPaging(tableControl) Then
                Exit Sub
            End If

            ' One-based page number, so CurrentPageIndex 0 shows as page 1.
            Dim currentPageIndex As Integer = tableControl.CurrentPageIndex + 1
            Dim totalPages As Integer = tableControl.PageCount
            Dim currentPageIsFirstPage As Boolean = currentPageIndex = 1
            ' With no pages, totalPages is 0 and page 1 never counts as the last page.
            Dim currentPageIsLastPage As Boolean = currentPageIndex = totalPages

            If firstPageControl IsNot Nothing Then
                ' Disabled when there are no pages or when already on page 1.
                Me.firstPageControl.Enabled = (totalPages > 0) AndAlso (Not currentPageIsFirstPage)
            End If

            If lastPageControl IsNot Nothing Then
                Me.lastPageControl.Enabled = (totalPages > 0) AndAlso (Not currentPageIsLastPage)
            End If

            If nextPageControl IsNot Nothing Then
                ' Enabled only while a following page exists. On page 3 of 3, 4 > 3 disables it.
                Me.nextPageControl.Enabled = ((currentPageIndex + 1) > 0) AndAlso ((currentPageIndex + 1) <= totalPages)
            End If

            If prevPageControl IsNot Nothing Then
                ' Enabled from page 2 onward. On page 1 the previous page would be 0, which fails
                ' the > 0 test.
                Me.prevPageControl.Enabled = ((currentPageIndex - 1) > 0) AndAlso ((currentPageIndex - 1) <= totalPages)
            End If

            If currentPageControl IsNot Nothing Then
                Me.currentPageControl.Text = currentPageIndex.ToString
            End If

            If totalPagesControl IsNot Nothing Then
                ' Never shows fewer than 1, so an empty table reads as one page.
                Me.totalPagesControl.Text = Math.Max(1, totalPages).ToString
            End If

            If firstRecordControl IsNot Nothing Then
                ' Shows "0" when the page is out of range or the table is empty. Otherwise the
                ' first record is CurrentPageIndex * PageSize + 1, e.g. index 2 with size 10 gives
                ' 21.
                If currentPageIndex < 1 _
                  OrElse currentPageIndex > totalPages _
                  OrElse tableControl.TotalItemCount < 1 Then
                    Me.firstRecordControl.Text = "0"
                Else
                    Me.firstRecordControl.Text = (tableControl.CurrentPageIndex * tableControl.PageSize + 1).ToString
                End If
            End If

            If lastRecordControl IsNot Nothing Then
                If currentPageIndex < 1 OrElse currentPageIndex > totalPages OrElse tableControl.TotalItemCount < 1 Then
                    Me.lastRecordControl.Text = "0"
                ElseIf tableControl.PageSize < 1 Then
                    Me.lastRecordControl.Text = tableControl.TotalItemCount.ToString
                Else
                    ' The last page can be partial. With 25 items and size 10, page 3 shows 25 and
                    ' page 2 shows 20.
                    If (currentPageIndex = totalPages) Then
                        Me.lastRecordControl.Text = (tableControl.TotalItemCount).ToString
                    Else
                        Me.lastRecordControl.Text = ((tableControl.CurrentPageIndex + 1) * tableControl.PageSize).ToString
                    End If
                End If
            End If

            If totalRecordsControl IsNot Nothing Then
                Me.totalRecordsControl.Text = tableControl.TotalItemCount.ToString
            End If

            If pageSizeControl IsNot Nothing Then
                ' A page size below 1 shows as an empty box. IIf returns Object, hence the
                ' ToString.
                Me.pageSizeControl.Text = (IIf(tableControl.PageSize < 1, "", tableControl.PageSize.ToString)).ToString
            End If
        End Sub

        ''' <summary>
        ''' Raises FilterData with this control as the event source.
        ''' </summary>
        Protected Sub ChangePage()
            Dim args As New ApplicationEventArgs(Me, ApplicationEventArgs.EventTypes.FilterData, Nothing, Nothing)
            RaiseApplicationEvent(args)
        End Sub

        ''' <exclude/>
        ''' <summary>
        ''' ApplicationEvent event.  IEventProducer implementation.
        ''' Use this event to register a non-pre-defined event
        ''' that resides in this code-file
        ''' </summary>
        ''' <remarks>
        ''' ApplicationEvent event is raised when the page is changed.
        ''' The event data is passed through the <see cref="ApplicationEventArgs">ApplicationEventArgs</see>.
        ''' </remarks>
        Public Event ApplicationEvent As IEventProducer.ApplicationEventEventHandler Implements IEventProducer.ApplicationEvent

        ''' <exclude/>
        ''' <summary>
        ''' Internal use only
        ''' </summary>
        ''' <remarks>
        ''' Adds the controls named in Consumers as consumers of the events
        ''' produced by this control.
        ''' </remarks>
        Protected Sub RegisterEventConsumers() Implements IEventProducer.RegisterEventConsumers
            BaseClasses.Utils.MiscUtils.RegisterEventConsumers(Me, Me.Consumers, False)
        End Sub

        ''' <summary>
        ''' The IDs of the control(s) that will consume this control's Application events.
        ''' </summary>
        ''' <remarks>
        ''' Please see the <see cref="IEventProducer">IEventProducer Interface</see> for an explanation
        ''' of this and the Application Events.
        ''' </remarks>
        <System.ComponentModel.DefaultValue(""), _
        System.ComponentModel.Bindable(True), _
        System.ComponentModel.Category("Behavior")> _
        Public Property Consumers() As String Implements BaseClasses.IEventProducer.Consumers
            Get
                Return Me._Consumers
            End Get
            Set(ByVal value As String)
                Me._Consumers = value
            End Set
        End Property

        Private _Consumers As String


        ''' <summary>
        ''' Handlers receive the args first. Only then is EventSource replaced by an enclosing
        ''' UserControl, so the redirect sees the user control instead. The page must derive from
        ''' UI.BasePage, or the cast throws.
        ''' </summary>
        Private Sub RaiseApplicationEvent(ByVal args As ApplicationEventArgs)
            RaiseEvent ApplicationEvent(args)

            If TypeOf CType(args.EventSource, Control).Parent Is UserControl Then
                args.EventSource = CType(args.EventSource, Control).Parent
            End If

            CType(Me.Page, UI.BasePage).RedirectAfterEvent(args)
        End Sub

        Public Sub OnApplicationEvent(ByVal args As ApplicationEventArgs) Implements IEventConsumer.OnApplicationEvent
            Try
                ' Search is turned into a FilterData event. On DataChanged the source must be an
                ' IPageable. Other event types are ignored.
                Select Case args.EventType
                    Case ApplicationEventArgs.EventTypes.Search
                        Me.ChangePage()
                    Case ApplicationEventArgs.EventTypes.DataChanged
                        Me.SetupControl(CType(args.EventSource, IPageable))
                End Select
            Catch ex As System.Exception
                ' Failures are logged as warnings and not rethrown. {0} in the format string is
                ' the line break.
                Dim msg As String = String.Format("Unexpected exception in {1}.{0}Page: {2}.{0}URL: {3}.{0}Event: {4}.{0}Details:{0}{5}", _
                   vbCrLf, "PagingControl.OnApplicationEvent", Me.Page.Request.CurrentExecutionFilePath, Me.Page.Request.Url, args, ex.ToString)

                BaseClasses.Utils.MiscUtils.LogApplicationEvent(msg, EventLogEntryType.Warning)
            End Try
        End Sub
        ''' <summary>
        ''' Applies the page size and navigation to fc, then refreshes the figures. fc must be an
        ''' IPageable. Every exception, including a failed cast, is logged as a warning and not rethrown.
        ''' </summary>
        Public Sub Filter(ByVal fc As BaseClasses.IFilterable, ByVal args As BaseClasses.ApplicationEventArgs) Implements BaseClasses.IFilterComponent.Filter
            Try
                Dim p As IPageable = CType(fc, IPageable)

                If Not IsAllowsPaging(p) Then Return

                ' A changed page size resets paging to the first page. Non-numeric or empty text gives
                ' 30. CInt rounds a decimal entry with halves to even, so "12.5" gives 12.
                If Me.pageSizeControl IsNot Nothing Then
                    Dim oldPageSize As Integer = p.PageSize
                    If Not IsNumeric(Me.pageSizeControl.Text) Then
                        p.PageSize = 30
                    Else
                        p.PageSize = CInt(Me.pageSizeControl.Text)
                    End If
                    If p.PageSize <> oldPageSize Then p.CurrentPageIndex = 0
                End If

                ' Runs after the page size reset, so a navigation move overrides index 0. The
                ' first non-null navigation field, in the order first, last, next, previous,
                ' decides the move.
                If Me.firstPageControl IsNot Nothing Then
                    p.CurrentPageIndex = 0
                ElseIf Me.lastPageControl IsNot Nothing Then
                    p.CurrentPageIndex = p.PageCount - 1
                ElseIf Me.nextPageControl IsNot Nothing Then
                    ' Clamped to the last page. At index 2 of 3 pages the index stays 2.
                    p.CurrentPageIndex = Math.Min(p.CurrentPageIndex + 1, p.PageCount - 1)
                ElseIf Me.prevPageControl IsNot Nothing Then
                    ' Clamped so the index never drops below 0.
                    p.CurrentPageIndex = Math.Max(p.CurrentPageIndex - 1, 0)
                End If

                Me.SetupControl(p)

            Catch ex As System.Exception
                BaseClasses.Utils.MiscUtils.LogApplicationEvent(String.Format("Unexpected exception in {1}.{0}Details:{0}{2}", _
                   vbCrLf, "PagingControl.Filter", ex.ToString), EventLogEntryType.Warning)
            End Try
        End Sub

        ''' <summary>
        ''' True only for a TableControl with AllowPaging set. Nothing and other IPageable types
        ''' give False.
        ''' </summary>
        Private Shared Function IsAllowsPaging(ByVal pc As BaseClasses.IPageable) As Boolean
            If IsNothing(pc) Then
            ElseIf TypeOf pc Is BaseClasses.Web.UI.WebControls.TableControl Then
                Dim tc As TableControl = CType(pc, TableControl)
                If tc.AllowPaging Then
                    Return True
                End If
            End If

            Return False
        End Function


        ''' <summary>
        ''' Persists the view state for this object across round trips to the server.
        ''' </summary>
        ''' <param name="savedState">The saved state to be loaded.</param>
        ''' <remarks></remarks>
        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            ' The base must load first so ViewState holds the saved Consumers before it is read.
            MyBase.LoadViewState(savedState)
            _Consumers = UI.ViewState.ViewStateUtils.GetString(Me.ViewState, "Consumers", Nothing)
        End Sub

        ''' <summary>
        ''' Persists the view state for this object across round trips to the server.
        ''' </summary>
        ''' <returns>The saved state of this object.</returns>
        ''' <remarks></remarks>
        Protected Overrides Function SaveViewState() As Object
            ' Consumers is stored before the base saves, so it is part of the returned state.
            UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "Consumers", _Consumers, Nothing)
            Return MyBase.SaveViewState()
        End Function


    End Class

End Namespace
