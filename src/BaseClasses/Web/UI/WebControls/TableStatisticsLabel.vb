Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI

Imports BaseClasses
Imports BaseClasses.Data
Imports BaseClasses.Utils
Imports BaseClasses.Web.UI
Imports BaseClasses.Web.UI.ViewState


Namespace BaseClasses.Web.UI.WebControls

    ''' <summary>
    ''' Label whose Text is the record count or column sum for TableName under the current filters.
    ''' On the first request the DataReader is created at Load; on postback it comes back from view
    ''' state. Data loads at PreRender whenever IsDataCurrent is False.
    ''' </summary>
    <ToolboxData("<{0}:TableStatisticsLabel runat=server></{0}:TableStatisticsLabel>"), _
     DefaultProperty("Text")> _
    Public Class TableStatisticsLabel
        Inherits Label
        Implements ITableStatisticsComponent, IEventConsumer, IEventProducer, IPageable

        ''' <summary>
        ''' Stored in view state by its integer value, and a missing entry reads back as 0 (Count).
        ''' Keep existing numbers unchanged when adding members.
        ''' </summary>
        <Serializable()> _
        Public Enum Functions
            'intentionally ordinal

            'count the number of records that fit the filter
            Count = 0
            'sum a column from all records that fit the filter
            Sum = 1
        End Enum

#Region "Constructor"
        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
        End Sub
#End Region


        ' ********************************************************************************
        '  Implements IEventProducer
        ' ********************************************************************************

#Region "Event: ApplicationEvent"
        ''' <summary>
        ''' Raised when the current component wants the Application to do something.
        ''' </summary>
        ''' <param name="args">the event arguments</param>
        ''' <remarks></remarks>
        Public Event ApplicationEvent(ByVal args As ApplicationEventArgs) Implements IEventProducer.ApplicationEvent
#End Region

#Region "Consumers"

        Protected Sub RegisterEventConsumers() Implements IEventProducer.RegisterEventConsumers
            MiscUtils.RegisterEventConsumers(Me, Me.Consumers, False)
        End Sub

        <BindableAttribute(True), _
         CategoryAttribute("Behavior"), _
         DefaultValue("")> _
        Public Property [Consumers] As String Implements IEventProducer.Consumers

#End Region

        ''' <summary>
        ''' Report this event to the web page, which may optionally redirect.
        ''' </summary>
        ''' <param name="args"></param>
        ''' <remarks></remarks>
        Private Sub RaiseApplicationEvent(ByVal args As ApplicationEventArgs)
            RaiseEvent ApplicationEvent(args)
            ' Handlers attached directly get the original source. Only the page redirect sees the
            ' enclosing UserControl as the source. EventSource must be a Control and Page must be
            ' a BasePage, or the casts throw.
            If (TypeOf CType(args.EventSource, Control).Parent Is UserControl) Then
                args.EventSource = CType(args.EventSource, Control).Parent
            End If
            CType(Me.Page, BasePage).RedirectAfterEvent(args)
        End Sub

        ''' <summary>
        ''' Perform the appropriate action, if any.
        ''' Classes responding to this event should override this method.
        ''' </summary>
        ''' <param name="args"></param>
        ''' <remarks></remarks>
        Public Overridable Sub OnApplicationEvent(ByVal args As ApplicationEventArgs) Implements IEventConsumer.OnApplicationEvent
            Select Case args.EventType
                Case ApplicationEventArgs.EventTypes.ResetData
                    ' Reloads even when the data is already current.
                    Me.DataBind()

                Case ApplicationEventArgs.EventTypes.ResetFilters
                    ' Rebuilds the reader from the default filter and sort strings only and marks
                    ' the data stale. It does not call ActivateAllFilters.
                    Me.ResetFilterControls()

                Case ApplicationEventArgs.EventTypes.FilterData
                    ' GetDataReader may be Nothing on a postback before LoadData runs, so the
                    ' filter request is skipped then. The event source must implement
                    ' IFilterComponent.
                    If (Me.AllowFiltering AndAlso _
                        Not (IsNothing(Me.GetDataReader()))) Then

                        CType(args.EventSource, IFilterComponent).Filter(Me, args)
                    End If

                Case Else
                    'noop
            End Select
        End Sub

#Region "Event Handlers"

        Protected Overridable Sub Page_Load_EnsureDataReader(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
            Me.EnsureDataReader()
        End Sub

        Protected Overridable Sub Page_PreRender_EnsureDataCurrent(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
            Me.EnsureDataCurrent()
        End Sub

        ''' <summary>
        ''' Hooks the page's PreRender as well as this control's own. ASP.NET raises the page's
        ''' PreRender before child controls' PreRender, so data is loaded before sibling controls
        ''' prerender. The second call does nothing once IsDataCurrent is True.
        ''' </summary>
        Protected Overridable Sub Page_Init_HandlePagePreRenderEvent(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
            AddHandler Me.Page.PreRender, AddressOf Me.Page_PreRender_EnsureDataCurrent
        End Sub

#End Region

        ' ********************************************************************************
        '  Implements IFilterable events.
        ' ********************************************************************************

#Region "Event: DataChanged"

        ' (This event is only declared in this class.)

        ''' <summary>
        ''' Raised after new database data is loaded into the control.
        ''' </summary>
        ''' <param name="source">the source of the event</param>
        ''' <param name="args">the event arguments</param>
        ''' <remarks></remarks>
        Public Event DataChanged(ByVal source As Object, ByVal args As EventArgs)
#End Region

#Region "Event: DataReaderCreated"

        ''' <summary>
        ''' Raised after DataReader has been created and initialized.
        ''' </summary>
        ''' <param name="source">the source of the event</param>
        ''' <param name="args">the event arguments</param>
        ''' <remarks></remarks>
        Public Event DataReaderCreated(ByVal source As Object, ByVal args As EventArgs) Implements IFilterable.DataReaderCreated

        ''' <summary>
        ''' Raise the DataReaderCreated event to all other controls.
        ''' </summary>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub OnDataReaderCreated(ByVal e As EventArgs)
            RaiseEvent DataReaderCreated(Me, e)
            ' DataReaderCreated goes both to direct handlers and to the page as an application
            ' event. DataReaderChanged below goes only to direct handlers.
            RaiseApplicationEvent(New ApplicationEventArgs(Me, ApplicationEventArgs.EventTypes.DataReaderCreated, Nothing, Nothing))
        End Sub
#End Region

#Region "Event: DataReaderChanged"
        ''' <summary>
        ''' Raised after Filter, Sort or Page has changed.
        ''' </summary>
        ''' <param name="source">the source of the event</param>
        ''' <param name="args">the event arguments</param>
        ''' <remarks>
        ''' The DataReader may have changed if the Filter, Sort order, or page number were changed.
        ''' 
        ''' Both the DataChanged and DataReaderChanged events should be watched in order to be
        ''' notified of changes to this DataReader.
        ''' </remarks>
        Public Event DataReaderChanged(ByVal source As Object, ByVal args As EventArgs) Implements IFilterable.DataReaderChanged

        ''' <summary>
        ''' Raise the DataReaderChanged event to all other controls.
        ''' </summary>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub OnDataReaderChanged(ByVal e As EventArgs)
            RaiseEvent DataReaderChanged(Me, e)
            ' No Application event for this one. 
        End Sub
#End Region

        ' ********************************************************************************
        '  Implements IPageable events.
        ' ********************************************************************************

#Region "Event: PreChangePageIndex"
        ''' <summary>
        ''' Raised before CurrentPageIndex changes.
        ''' </summary>
        ''' <param name="source">the source of the event</param>
        ''' <param name="args">the event arguments</param>
        ''' <remarks>These events are used to notify event consumers that the PageIndex has changed.</remarks>
        Public Event PreChangePageIndex(ByVal source As Object, ByVal args As System.ComponentModel.CancelEventArgs) Implements IPageable.PreChangePageIndex
#End Region

#Region "Event: PostChangePageIndex"
        ''' <summary>
        ''' Raised when CurrentPageIndex was changed.
        ''' </summary>
        ''' <param name="source">the source of the event</param>
        ''' <param name="args">the event arguments</param>
        ''' <remarks>These events are used to notify event consumers that the PageIndex has changed.</remarks>
        Public Event PostChangePageIndex(ByVal source As Object, ByVal args As EventArgs) Implements IPageable.PostChangePageIndex
#End Region

#Region "Event: PreChangePageSize"
        ''' <summary>
        ''' Raised before PageSize changes.
        ''' </summary>
        ''' <param name="source">the source of the event</param>
        ''' <param name="args">the event arguments</param>
        ''' <remarks>These events are used to notify event consumers that the PageSize has changed.</remarks>
        Public Event PreChangePageSize(ByVal source As Object, ByVal args As System.ComponentModel.CancelEventArgs) Implements IPageable.PreChangePageSize
#End Region

#Region "Event: PostChangePageSize"
        ''' <summary>
        ''' Raised when PageSize was changed.
        ''' </summary>
        ''' <param name="source">the source of the event</param>
        ''' <param name="args">the event arguments</param>
        ''' <remarks>These events are used to notify event consumers that the PageSize has changed.</remarks>
        Public Event PostChangePageSize(ByVal source As Object, ByVal args As EventArgs) Implements IPageable.PostChangePageSize
#End Region

        ''' <summary>
        ''' Raise PreChangePageIndex event to all other controls.
        ''' </summary>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub OnPreChangePageIndex(ByVal e As System.ComponentModel.CancelEventArgs)
            RaiseEvent PreChangePageIndex(Me, e)
        End Sub

        ''' <summary>
        ''' Raise PostChangePageIndex event to all other controls.
        ''' </summary>
        ''' <param name="e">the event arguments</param>
        ''' <remarks></remarks>
        Protected Overridable Sub OnPostChangePageIndex(ByVal e As EventArgs)
            RaiseEvent PostChangePageIndex(Me, e)
        End Sub

        ''' <summary>
        ''' Raise PreChangePageSize event to all other controls.
        ''' </summary>
        ''' <param name="e">the event arguments</param>
        ''' <remarks></remarks>
        Protected Overridable Sub OnPreChangePageSize(ByVal e As System.ComponentModel.CancelEventArgs)
            RaiseEvent PreChangePageSize(Me, e)
        End Sub

        ''' <summary>
        ''' Raise PostChangePageSize event to all other controls.
        ''' </summary>
        ''' <param name="e">the event arguments</param>
        ''' <remarks></remarks>
        Protected Overridable Sub OnPostChangePageSize(ByVal e As EventArgs)
            RaiseEvent PostChangePageSize(Me, e)
        End Sub


#Region "Properties"


        ' ********************************************************************************
        '  Implements IFilterable properties and methods.
        ' ********************************************************************************

#Region "Property: _DataReader"
        ''' <summary>
        ''' WithEvents: assigning a new reader moves the QueryChanged handler to it automatically.
        ''' </summary>
        Protected WithEvents _DataReader As DataReader
#End Region

#Region "Method: GetDataReader"
        ''' <summary>
        ''' Gets the control's DataReader. It will always create one if necessary.
        ''' </summary>
        ''' <remarks>Since the DataReader is stored in view state, it
        ''' does not need to be recreated in postback processing.
        ''' </remarks>
        Public Overridable Function GetDataReader() As DataReader Implements IFilterable.GetDataReader
            EnsureDataReader()
            Return Me._DataReader
        End Function

        ''' <summary>
        ''' Ensures the control's DataReader. It will create one if necessary.
        ''' </summary>
        ''' <remarks>
        ''' When creating the DataReader, it uses the DataReaderFilter,
        ''' DataReaderSortBy and DataReaderAlwaysSortBy properties of this control.
        ''' </remarks>
        Protected Sub EnsureDataReader()
            ' Only the first request builds a reader here. On postback the reader must come from
            ' view state or from LoadData, so until then GetDataReader can return Nothing.
            If (Not Me.Page.IsPostBack AndAlso IsNothing(Me._DataReader)) Then
                Me.CreateNewDataReader()
                ' Filter activation failures are swallowed when SuppressErrors is True, leaving
                ' the reader with only its default filter and sort.
                Try
                    Me.ActivateAllFilters()
                Catch ex As Exception
                    If (Not Me.SuppressErrors) Then
                        Throw New System.Exception("ActivateAllFilters threw an exception while creating the DataReader.", ex)
                    End If
                End Try
            End If
        End Sub

#End Region

#Region "Method: CreateNewDataReader"
        ''' <summary>
        ''' Creates a new DataReader with the control's default filter and sort orders.
        ''' </summary>
        ''' <remarks>
        ''' Use GetDataReader to get the current DataReader.
        ''' Use ActivateAllFilters to reapply the filters.
        ''' </remarks>
        Protected Overridable Sub CreateNewDataReader()
            Me._DataReader = Me.CreateDataReader()
            ' A new reader always marks the data stale, so the next PreRender reloads it.
            Me.IsDataCurrent = False
            Me.OnDataReaderCreated(EventArgs.Empty)
        End Sub

        Protected Overridable Function CreateDataReader() As DataReader
            Dim dr As New DataReader(Me.GetTable())
            Me.InitializeDataReader(dr)
            Return dr
        End Function

        Protected Overridable Sub InitializeDataReader(ByVal dr As DataReader)
            ' Order is default filter, primary sort, then secondary sort. Each step replaces
            ' rather than adds to what the reader had.
            Me.InitializeDataReaderFilter(dr, Me.DataReaderFilter)
            Me.InitializeDataReaderSortBy(dr, Me.DataReaderSortBy)
            Me.InitializeDataReaderAlwaysSortBy(dr, Me.DataReaderAlwaysSortBy)
        End Sub

        Protected Overridable Sub InitializeDataReaderFilter(ByVal dr As DataReader, ByVal filterString As String)
            If IsNothing(dr) Then Throw New ArgumentNullException("dr")
            ' Len of Nothing is 0, so both Nothing and "" remove the default filter.
            If Len(filterString) < 1 Then
                dr.GetFilter.RemoveFilter("_DefaultFilter")
            Else
                Try
                    ' A non-empty filter string must be a BaseFilter serialized as XML. If
                    ' deserialization fails and SuppressErrors is True, the reader is left without
                    ' a default filter.
                    Dim f As BaseFilter = BaseFilter.DeSerializeFromXml(filterString)
                    dr.GetFilter.AddFilter("_DefaultFilter", f)
                Catch ex As Exception
                    If (Me.SuppressErrors) Then
                    Else
                        Throw ex
                    End If
                End Try
            End If
        End Sub

        Protected Overridable Sub InitializeDataReaderSortBy(ByVal dr As DataReader, ByVal sortByString As String)
            If IsNothing(dr) Then Throw New ArgumentNullException("dr")
            Dim sb As SqlBuilderSortOrder = dr.GetSortBy

            ' An empty or Nothing sort string clears every sort column.
            If Len(sortByString) < 1 Then
                sb.RemoveAllColumns()
            Else
                Dim bc As BaseColumn
                Dim sd As SqlBuilderSortDirection.OrderDir = BaseClasses.Data.SqlBuilderSortDirection.OrderDir.Asc
                Dim colName As String
                ' Accepts "Column", "Column ASC" or "Column DESC"; no suffix means Asc. The suffix
                ' match is case-sensitive with one space. For example, "Name DESC" gives column
                ' Name, Desc, while "Name desc" is looked up whole as a column name.
                If sortByString.EndsWith(" ASC") Then
                    sd = BaseClasses.Data.SqlBuilderSortDirection.OrderDir.Asc
                    colName = sortByString.Substring(0, sortByString.Length - " ASC".Length)
                ElseIf sortByString.EndsWith(" DESC") Then
                    sd = BaseClasses.Data.SqlBuilderSortDirection.OrderDir.Desc
                    colName = sortByString.Substring(0, sortByString.Length - " DESC".Length)
                Else
                    colName = sortByString
                End If
                bc = dr.GetTable.TableDefinition.ColumnList.GetByAnyName(colName)
                ' A recognised column replaces any existing sort columns with that single one.
                If (Not IsNothing(bc)) Then
                    sb.RemoveAllColumns()
                    sb.AddColumn(bc, sd)
                Else
                    ' Otherwise the whole string is treated as an XML-serialized
                    ' SqlBuilderSortOrder and replaces the reader's sort object.
                    Try
                        sb = SqlBuilderSortOrder.DeSerializeFromXml(sortByString)
                        dr.SetSortBy(sb)
                    Catch ex As Exception
                        If (Me.SuppressErrors) Then
                        Else
                            Throw ex
                        End If
                    End Try
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same parsing rules as InitializeDataReaderSortBy, applied to the secondary sort order.
        ''' </summary>
        Protected Overridable Sub InitializeDataReaderAlwaysSortBy(ByVal dr As DataReader, ByVal sortByString As String)
            If IsNothing(dr) Then Throw New ArgumentNullException("dr")
            Dim sb As SqlBuilderSortOrder = dr.GetAlwaysSortBy

            If Len(sortByString) < 1 Then
                sb.RemoveAllColumns()
            Else
                Dim bc As BaseColumn
                Dim sd As SqlBuilderSortDirection.OrderDir = BaseClasses.Data.SqlBuilderSortDirection.OrderDir.Asc
                Dim colName As String
                If sortByString.EndsWith(" ASC") Then
                    sd = BaseClasses.Data.SqlBuilderSortDirection.OrderDir.Asc
                    colName = sortByString.Substring(0, sortByString.Length - " ASC".Length)
                ElseIf sortByString.EndsWith(" DESC") Then
                    sd = BaseClasses.Data.SqlBuilderSortDirection.OrderDir.Desc
                    colName = sortByString.Substring(0, sortByString.Length - " DESC".Length)
                Else
                    colName = sortByString
                End If
                bc = dr.GetTable.TableDefinition.ColumnList.GetByAnyName(colName)
                If (Not IsNothing(bc)) Then
                    sb.RemoveAllColumns()
                    sb.AddColumn(bc, sd)
                Else
                    Try
                        sb = SqlBuilderSortOrder.DeSerializeFromXml(sortByString)
                        dr.SetAlwaysSortBy(sb)
                    Catch ex As Exception
                        If (Me.SuppressErrors) Then
                        Else
                            Throw ex
                        End If
                    End Try
                End If
            End If
        End Sub

#End Region

#Region "Method: ActivateAllFilters"
        ''' <summary>
        ''' Changes no filter itself; filtering happens only through the Search application event
        ''' raised to the page.
        ''' </summary>
        Public Sub ActivateAllFilters() Implements ITableStatisticsComponent.ActivateAllFilters
            Me.RaiseApplicationEvent(New ApplicationEventArgs(Me, _
                ApplicationEventArgs.EventTypes.Search, Nothing, EventArgs.Empty))
        End Sub
#End Region

#Region "Method: ResetFilterControls"
        Public Overridable Sub ResetFilterControls()
            Me.CreateNewDataReader()
        End Sub
#End Region

#Region "Property: IsDataCurrent"
        <Browsable(False)> _
        Public Property IsDataCurrent() As Boolean
            Get
                Return Me._IsDataCurrent
            End Get
            Set(ByVal Value As Boolean)
                Me._IsDataCurrent = Value
            End Set
        End Property
        ''' <summary>
        ''' True by default, so nothing loads until a new reader, a page change or a query change
        ''' marks the data stale.
        ''' </summary>
        Protected _IsDataCurrent As Boolean = True
#End Region

#Region "Property: SuppressErrors"
        ''' <summary>
        ''' Indicates to component that errors during Load Data
        ''' should be ignored.
        ''' </summary>
        <DefaultValue(True), Category("Behavior"), Description("Allows the control to silently ignore many initialization and binding errors.")> _
        Public Property SuppressErrors As Boolean = True
#End Region

#Region "Property: AllowPaging"
        <Category("Behavior"), Description("Specifies whether the control should allow Paging."), DefaultValue(True)> _
        Public Property AllowPaging As Boolean = True
#End Region

#Region "Property: AllowFiltering"
        <DefaultValue(True), Category("Behavior"), Description("Specifies whether the control should allow Filtering.")> _
        Public Property AllowFiltering As Boolean = True
#End Region

#Region "Property: AllowSorting"
        <Category("Behavior"), Description("Specifies whether the control should allow Sorting."), DefaultValue(True)> _
        Public Property AllowSorting As Boolean = True
#End Region

#Region "Property: DataReaderFilter"
        ''' <summary>
        ''' Property to let the user set the initial/default filter
        ''' </summary>
        ''' <remarks></remarks>
        <Description("Specifies the control's default filtering."), _
         Category("Behavior")> _
        Public Property DataReaderFilter() As String
            Get
                Return Me._DataReaderFilter
            End Get
            Set(ByVal Value As String)
                Me._DataReaderFilter = Value
            End Set
        End Property
        Private _DataReaderFilter As String
#End Region

#Region "Property: DataReaderSortBy"
        ''' <summary>
        ''' Property to let the user set the initial/default sort expression
        ''' </summary>
        ''' <remarks></remarks>
        <Category("Behavior"), _
         Description("Specifies the control's default sort order.")> _
        Public Property DataReaderSortBy() As String
            Get
                Return Me._DataReaderSortBy
            End Get
            Set(ByVal Value As String)
                Me._DataReaderSortBy = Value
            End Set
        End Property
        Private _DataReaderSortBy As String
#End Region

#Region "Property: DataReaderAlwaysSortBy"
        ''' <summary>
        ''' Property to let the user set the initial/default secondary sort expression
        ''' </summary>
        ''' <remarks></remarks>
        <Description("Specifies the control's default secondary sort order."), _
         Category("Behavior")> _
        Public Property DataReaderAlwaysSortBy() As String
            Get
                Return Me._DataReaderAlwaysSortBy
            End Get
            Set(ByVal Value As String)
                Me._DataReaderAlwaysSortBy = Value
            End Set
        End Property
        Private _DataReaderAlwaysSortBy As String
#End Region

#Region "Property: ParentIdField"
        <Description("The Name of a ForeignKey in this control's Table that represents this control's Records' common parent Record."), _
         Category("Data")> _
        Public Property ParentIdField() As String
            Get
                Return Me._ParentIdField
            End Get
            Set(ByVal Value As String)
                Me._ParentIdField = Value
            End Set
        End Property
        Private _ParentIdField As String
#End Region

#Region "Property: Function"
        ''' <summary>
        ''' the Category of function to perform on the query
        ''' </summary>
        ''' <remarks>The default value is Count.</remarks>
        Public Property QueryFunction() As Functions
            Get
                Return Me._Function
            End Get
            Set(ByVal Value As Functions)
                Me._Function = Value
            End Set
        End Property
        Private _Function As Functions = Functions.Count


        ''' <summary>
        ''' any parameters that need to be passed to the function.  Each
        ''' function can/should define the interpretation of the input paramters
        ''' </summary>
        ''' <remarks></remarks>
        Public Property [QueryParameters] As String

#End Region

#Region "Property: TableName"
        ''' <summary>
        ''' The qualified type name of the table class for this control's records.
        ''' </summary>
        ''' <remarks></remarks>
        <Description("The qualified TypeName of the ITable class for all of this control's Records."), Category("Data")> _
        Public Property [TableName] As String
#End Region


        ' ********************************************************************************
        '  Implements IPageable properties and methods.
        ' ********************************************************************************

#Region "CurrentPageIndex"
        ''' <summary>
        ''' The zero based index of the selected page of data.
        ''' </summary>
        ''' <remarks></remarks>
        <Description("The zero-based index of the current page of data."), _
         DefaultValue(0), _
         Category("Behavior")> _
        Public Property CurrentPageIndex() As Integer Implements IPageable.CurrentPageIndex
            Get
                Return Me._CurrentPageIndex
            End Get
            Set(ByVal Value As Integer)
                ' Values below MIN_PAGE_NUMBER are clamped rather than rejected.
                If (Value < BaseTable.MIN_PAGE_NUMBER) Then
                    Value = BaseTable.MIN_PAGE_NUMBER
                End If
                ' Setting the current value raises no events and does not mark the data stale.
                If (Value = Me.CurrentPageIndex) Then
                    'noop
                Else
                    Dim e As New System.ComponentModel.CancelEventArgs()
                    Me.OnPreChangePageIndex(e)
                    ' A cancelled change keeps the old index and leaves IsDataCurrent untouched.
                    If (e.Cancel) Then
                    Else
                        ' The data is marked stale before PostChangePageIndex fires, so handlers
                        ' already see it as needing a reload.
                        Me.IsDataCurrent = False
                        Me._CurrentPageIndex = Value
                        Me.OnPostChangePageIndex(EventArgs.Empty)
                    End If
                End If
            End Set
        End Property
        Private _CurrentPageIndex As Integer = BaseTable.MIN_PAGE_NUMBER
#End Region

#Region "PageSize"
        <Category("Behavior"), _
         DefaultValue(DEFAULT_PageSize), _
         Description("The maximum number of Items to evaluate on each page of data.")> _
        Public Property PageSize() As Integer Implements IPageable.PageSize
            Get
                Return Me._PageSize
            End Get
            Set(ByVal Value As Integer)
                ' Any size below MIN_BATCH_SIZE becomes DEFAULT_PageSize (-1), which means no
                ' paging. LoadDataFromDataReader then reads up to MAX_BATCH_SIZE, and PageCount
                ' reports 1.
                If (Value < BaseTable.MIN_BATCH_SIZE) Then
                    Value = DEFAULT_PageSize
                End If
                If (Value = Me.PageSize) Then
                    'noop
                Else
                    Dim e As New System.ComponentModel.CancelEventArgs()
                    Me.OnPreChangePageSize(e)
                    If (e.Cancel) Then
                    Else
                        Me.IsDataCurrent = False
                        Me._PageSize = Value
                        Me.OnPostChangePageSize(EventArgs.Empty)
                    End If
                End If
            End Set
        End Property
        Private Const DEFAULT_PageSize As Integer = -1
        Private _PageSize As Integer = DEFAULT_PageSize
#End Region

#Region "PageCount"
        <Category("Behavior"), _
         Description("The total number of pages based on the total number of Items that matched this control's last query.")> _
        Public ReadOnly Property PageCount() As Integer Implements IPageable.PageCount
            Get
                ' Checked before PageSize, so an empty result gives 0 pages even when paging is
                ' off.
                If (Me.TotalItemCount < 1) Then
                    Return 0
                End If
                If (Me.PageSize < 1) Then
                    Return 1
                End If
                ' "/" is floating division and Int floors it. Example: 25 items, size 10 gives 1 +
                ' Int(24 / 10) = 3; exactly 20 items gives 1 + Int(19 / 10) = 2.
                Return 1 + CType(Int((Me.TotalItemCount - 1) / Me.PageSize), Integer)
            End Get
        End Property
#End Region

#Region "TotalItemCount"
        <Category("Behavior"), _
         Description("The total number of Items that matched this control's last query.")> _
        Public ReadOnly Property TotalItemCount() As Integer Implements IPageable.TotalItemCount
            Get
                Return Me._TotalRecordCount
            End Get
        End Property
        Private Const DEFAULT_TotalRecordCount As Integer = 0
        Private _TotalRecordCount As Integer = DEFAULT_TotalRecordCount
#End Region

#End Region

#Region "Base Class Event Handlers"


#Region "Data Handlers"

        ''' <summary>
        ''' this method will load the data from the data reader and then
        ''' update the label
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub LoadDataFromDataReader()
            Dim pageIndex As Integer
            Dim batchSize As Integer
            Dim [function] As String
            ' Starts at 0 and is filled by GetCount or GetSum.
            Dim totalRecordCount As Integer 'out parameter to hold the total record count
            Dim columnName As String
            Dim col As BaseColumn
            Try
                pageIndex = Me.CurrentPageIndex
                batchSize = Me.PageSize

                'test for us trying to get data from a table with no page size
                If (Not Me.AllowPaging OrElse _
                    pageIndex < BaseTable.MIN_PAGE_NUMBER) Then

                    pageIndex = BaseTable.MIN_PAGE_NUMBER
                End If


                If (Not Me.AllowPaging OrElse _
                    batchSize < BaseTable.MIN_BATCH_SIZE) Then

                    batchSize = BaseTable.MAX_BATCH_SIZE
                End If

                Select Case Me.QueryFunction

                    Case Functions.Count
                        [function] = CType(Me.GetDataReader.GetCount(pageIndex, batchSize, totalRecordCount), String)

                    Case Functions.Sum
                        ' For Sum, QueryParameters holds the column name. Any exception from the
                        ' lookup or the sum ends in the Catch below.
                        columnName = Me.QueryParameters
                        col = Me.GetTable.TableDefinition.ColumnList.GetByAnyName(columnName)
                        Dim sum As Decimal = Me.GetDataReader.GetSum(col, pageIndex, batchSize, totalRecordCount)

                        'wrap the simple decimal in a ColumnValue - I need to get a 
                        'string and ColumnValue has better string-defaulting than decimal
                        Dim cv As New ColumnValue()
                        cv.Value = sum

                        ' A negative total count yields an empty label instead of the formatted
                        ' sum.
                        If (totalRecordCount >= 0) Then
                            [function] = col.ToDisplayString(cv)
                        Else
                            [function] = ""
                        End If
                End Select

                ' Text, total count and IsDataCurrent are all set before the events fire, so
                ' handlers see the new values. If anything above throws, TotalItemCount keeps its
                ' old value.
                Me.Text = [function]

                'copy the total record count
                Me._TotalRecordCount = totalRecordCount

                Me.IsDataCurrent = True
                'and broadcast the data changed event
                RaiseEvent DataChanged(Me, EventArgs.Empty)
                Me.RaiseApplicationEvent(New ApplicationEventArgs(Me, ApplicationEventArgs.EventTypes.DataChanged, Nothing, Nothing))
            Catch ex As System.Exception
                ' IsDataCurrent stays False after a suppressed error, so the second PreRender pass
                ' tries the load again.
                If (Me.SuppressErrors) Then
                    Me.Text = ""
                Else
                    Throw ex
                End If
            End Try
        End Sub

        ''' <summary>
        ''' this method will pick up the OneToMany relationship from our master and apply that
        ''' to the datareader
        ''' </summary>
        ''' <param name="parentIdField">the name of the foreign key field that defines the one-to-many</param>
        ''' <remarks></remarks>
        Private Sub UpdateOneToManyFilter(ByVal parentIdField As String)
            Try
                Dim dr As DataReader = Me.GetDataReader
                ' Only Nothing removes the parent filter. An empty string still goes through the
                ' foreign key lookup.
                If (IsNothing(parentIdField)) Then
                    'remove any one-to-many filters
                    dr.GetFilter.RemoveFilter("_InternalOneToManyFilter")
                Else
                    Dim tbl As BaseTable = Me.GetTable
                    Dim foreignKey As ForeignKey = tbl.TableDefinition.GetForeignKeyByKeyName(parentIdField)
                    Dim parentTbl As BaseTable = foreignKey.PrimaryKeyTableDefinition.CreateBaseTable
                    ' The parent record is the current record of the record source MiscUtils finds
                    ' from this control's Parent for the parent table.
                    Dim rs As IRecordSource = MiscUtils.GetRecordSource(Me.Parent, True, parentTbl)
                    Dim parentPkRec As IPrimaryKeyRecord = CType(rs.GetRecordData(False), IPrimaryKeyRecord)
                    Dim parentKeyValue As KeyValue = KeyValue.CreateParentKeyValueFromChildKey(foreignKey, parentPkRec)
                    ' One filter under a fixed name is reused and updated in place, so repeated
                    ' loads never stack duplicate parent filters.
                    Dim f As ForeignKeyValueFilter = CType(dr.GetFilter.GetFilter("_InternalOneToManyFilter"), ForeignKeyValueFilter)
                    If (IsNothing(f)) Then
                        'create a new one
                        f = New ForeignKeyValueFilter(foreignKey, parentKeyValue)
                        dr.GetFilter.AddFilter("_InternalOneToManyFilter", f)
                    Else
                        '...otherwise update it
                        f.Key = foreignKey
                        f.Value = parentKeyValue
                    End If
                End If
            Catch ex As Exception
                If (Not Me.SuppressErrors) Then
                    Throw New Exception("Unable to update the OneToMany filter.", ex)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Loads the data from the data object
        ''' </summary>
        ''' <remarks></remarks>
        Public Overridable Sub LoadData()
            ' A postback whose view state held no reader gets a fresh one with filters
            ' re-activated before loading.
            If (Me.Page.IsPostBack AndAlso _
                IsNothing(Me._DataReader)) Then
                'after clicking Search, reset the filter controls to reset default criteria.
                Me.CreateNewDataReader()
                Me.ActivateAllFilters()

            End If
            ' Applied on every load, after the other filters, so the count always follows the
            ' parent record current at load time.
            Me.UpdateOneToManyFilter(Me.ParentIdField)
            Me.LoadDataFromDataReader()
        End Sub

        Public Overridable Function GetTable() As BaseTable Implements ITableStatisticsComponent.GetTable
            Return BaseTable.CreateInstance(Me.TableName)
        End Function

#End Region

        ''' <summary>
        ''' Handles the QueryChanged event of the DataReader Object.
        ''' </summary>
        ''' <param name="source"></param>
        ''' <param name="args"></param>
        ''' <remarks>The DataReader will raise this event when it
        ''' is filtered or resorted.</remarks>
        Protected Overridable Sub DataReader_QueryChanged(ByVal source As Object, ByVal args As EventArgs) Handles _DataReader.QueryChanged
            Me.IsDataCurrent = False
            ' Going through the property means PreChangePageIndex handlers can cancel the return
            ' to the first page. The setter clamps 0 up to MIN_PAGE_NUMBER.
            Me.CurrentPageIndex = 0
            Me.OnDataReaderChanged(EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Ensures that LoadData has been called to update the data
        ''' associated with the control.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Sub EnsureDataCurrent()
            If (Me.IsDataCurrent) Then
                'noop
            Else
                ' DataBind reaches LoadData through OnDataBinding.
                Me.DataBind()
            End If
        End Sub

        ''' <summary>
        ''' Overrides the base OnDataBinding method to first
        ''' call the base method and then load the data
        ''' </summary>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
            ' Base first, so DataBinding handlers run before the data is loaded.
            MyBase.OnDataBinding(e)
            Me.LoadData()
        End Sub

#End Region

        ''' <summary>
        ''' Loads the _DataReader from ViewState.  This is called
        ''' automatically from LoadViewState.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub LoadDataReaderFromViewState()

            ' Create the DataReader from viewstate
            If Not IsNothing(Me.ViewState.Item("DataReader")) Then
                Me._DataReader = ViewStateUtils.GetDataReader(Me.ViewState, "DataReader", Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Unloads the _DataReader into the ViewState.  This is called
        ''' automatically when SaveViewState is called.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub SaveDataReaderToViewState()
            If Not IsNothing(Me._DataReader) Then
                Dim tempDataReader As DataReader = Me._DataReader
                ' _DataReader is Nothing only for the duration of SaveItem and is put back right
                ' after, so the control keeps the same reader instance after saving. Because the
                ' field is WithEvents, clearing and restoring it also detaches and reattaches the
                ' QueryChanged handler.
                Me._DataReader = Nothing
                ' Save the value to the viewstate.
                ViewStateUtils.SaveItem(Me.ViewState, "DataReader", tempDataReader, CType(Nothing, DataReader))
                Me._DataReader = tempDataReader
            End If
        End Sub

#Region "Load and Save View State"

        ''' <summary>
        ''' Loads saved state to the object.
        ''' </summary>
        ''' <param name="savedState">An object that represents the control state to restore.</param>
        ''' <remarks></remarks>
        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            ' Base first, so the ViewState bag is filled before the values below are read from it.
            MyBase.LoadViewState(savedState)

            ' Backing fields are written directly, so no page-change events fire and no clamping
            ' happens on restore. Each fallback matches the field's declared default.
            Me._AllowFiltering = ViewStateUtils.GetBoolean(Me.ViewState, "AllowFiltering", True)
            Me._AllowPaging = ViewStateUtils.GetBoolean(Me.ViewState, "AllowPaging", True)
            Me._AllowSorting = ViewStateUtils.GetBoolean(Me.ViewState, "AllowSorting", True)
            Me._IsDataCurrent = ViewStateUtils.GetBoolean(Me.ViewState, "IsDataCurrent", True)
            Me._SuppressErrors = ViewStateUtils.GetBoolean(Me.ViewState, "SuppressErrors", True)
            ' A missing entry unboxes Nothing to 0, which is Functions.Count.
            _Function = CType(Me.ViewState.Item("Function"), Functions)

            Me._QueryParameters = ViewStateUtils.GetString(Me.ViewState, "QueryParameters", Nothing)
            Me._ParentIdField = ViewStateUtils.GetString(Me.ViewState, "ParentIdField", Nothing)
            Me._TableName = ViewStateUtils.GetString(Me.ViewState, "TableName", Nothing)

            Me._CurrentPageIndex = ViewStateUtils.GetInt32(Me.ViewState, "CurrentPageIndex", BaseTable.MIN_PAGE_NUMBER)
            Me._PageSize = ViewStateUtils.GetInt32(Me.ViewState, "PageSize", DEFAULT_PageSize)
            Me._TotalRecordCount = ViewStateUtils.GetInt32(Me.ViewState, "TotalRecordCount", DEFAULT_TotalRecordCount)

            Me._DataReaderFilter = ViewStateUtils.GetString(Me.ViewState, "DataReaderFilter", Nothing)
            Me._DataReaderSortBy = ViewStateUtils.GetString(Me.ViewState, "DataReaderSortBy", Nothing)
            Me._DataReaderAlwaysSortBy = ViewStateUtils.GetString(Me.ViewState, "DataReaderAlwaysSortBy", Nothing)

            ' The reader is restored last and replaces whatever _DataReader held.
            Me.LoadDataReaderFromViewState()
        End Sub

        ''' <summary>
        ''' Returns the object that contains the changed control state. If there 
        ''' are no changes, returns null.
        ''' </summary>
        ''' <remarks>
        ''' Returns the object that contains the changed control state.
        ''' </remarks>
        Protected Overrides Function SaveViewState() As Object
            ViewStateUtils.SaveItem(Me.ViewState, "AllowFiltering", Me._AllowFiltering, True)
            ViewStateUtils.SaveItem(Me.ViewState, "AllowPaging", Me._AllowPaging, True)
            ViewStateUtils.SaveItem(Me.ViewState, "AllowSorting", Me._AllowSorting, True)
            ViewStateUtils.SaveItem(Me.ViewState, "IsDataCurrent", Me._IsDataCurrent, True)
            ViewStateUtils.SaveItem(Me.ViewState, "SuppressErrors", Me._SuppressErrors, True)

            ' Stored as the enum value, matching the cast in LoadViewState.
            Me.ViewState.Item("Function") = Me._Function
            ViewStateUtils.SaveItem(Me.ViewState, "QueryParameters", Me._QueryParameters, CType(Nothing, String))
            ViewStateUtils.SaveItem(Me.ViewState, "ParentIdField", Me._ParentIdField, CType(Nothing, String))
            ViewStateUtils.SaveItem(Me.ViewState, "TableName", Me._TableName, CType(Nothing, String))

            ViewStateUtils.SaveItem(Me.ViewState, "CurrentPageIndex", Me._CurrentPageIndex, BaseTable.MIN_PAGE_NUMBER)
            ViewStateUtils.SaveItem(Me.ViewState, "PageSize", Me._PageSize, DEFAULT_PageSize)
            ViewStateUtils.SaveItem(Me.ViewState, "TotalRecordCount", Me._TotalRecordCount, DEFAULT_TotalRecordCount)

            ViewStateUtils.SaveItem(Me.ViewState, "DataReaderFilter", Me._DataReaderFilter, CType(Nothing, String))
            ViewStateUtils.SaveItem(Me.ViewState, "DataReaderSortBy", Me._DataReaderSortBy, CType(Nothing, String))
            ViewStateUtils.SaveItem(Me.ViewState, "DataReaderAlwaysSortBy", Me._DataReaderAlwaysSortBy, CType(Nothing, String))

            ' All custom entries go into ViewState before MyBase.SaveViewState, so they are part
            ' of the state the base returns.
            Me.SaveDataReaderToViewState()

            Return MyBase.SaveViewState()
        End Function

#End Region

    End Class

End Namespace
