' Shows a single aggregate, either a row count or a column sum, for a table query built from
' serialized filter and sort settings. A GalvaVik DataReader is created during Load on the first
' request; on a postback it is rebuilt from ViewState or, failing that, by LoadData. Any change to
' the query or the page marks the data stale through IsDataCurrent. When the data is stale,
' PreRender of this control or of the page rebinds. Binding runs LoadData, which refreshes the
' parent-key filter and then writes the aggregate into Text. GalvaVik events flow both ways: the
' control raises creation, search and data-changed events through its BasePage, and it reacts to
' reset and filter events sent to it.
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports GalvaVik.Base.Web.UI.WebControls
Imports GalvaVik.Base.Web.UI

Namespace GalvaVik.Base.Web.UI.WebControls
    ''' <summary>
    ''' The paging and filtering contracts are implemented, but only one value is shown: PageCount
    ''' and TotalItemCount come from the count returned alongside the aggregate.
    ''' </summary>
    <DefaultProperty("Text")> _
    <System.Web.UI.ToolboxData("<{0}:TableStatisticsLabel runat=server></{0}:TableStatisticsLabel>")> Public Class TableStatisticsLabel
        Inherits Label
        Implements ITableStatisticsComponent, IEventConsumer, IEventProducer, IPageable

        ''' <summary>
        ''' Raised after each successful load in LoadDataFromDataReader, right before the matching
        ''' GalvaVik DataChanged event.
        ''' </summary>
        Public Event DataChanged(ByVal source As Object, ByVal args As EventArgs)

#Region "IFilterComponent Implementation"

        Public Shadows Event DataReaderChanged(ByVal sender As Object, ByVal e As EventArgs) Implements IFilterable.DataReaderChanged
        Public Shadows Event DataReaderCreated(ByVal sender As Object, ByVal e As EventArgs) Implements IFilterable.DataReaderCreated


#End Region


#Region "IGalvaVikEventProducer Implementation"
        ''' <summary>
        ''' Every GalvaVik event goes first to local subscribers and then to the page's
        ''' RedirectAfterEvent. Page must be a BasePage, or DirectCast throws InvalidCastException
        ''' after the event has already been raised.
        ''' </summary>
        Private Sub RaiseGalvaVikEvent(ByVal args As GalvaVikEventArgs)
            RaiseEvent GalvaVikEvent(args)
            DirectCast(Me.Page, BasePage).RedirectAfterEvent(args)
        End Sub
        Public Event GalvaVikEvent(ByVal args As GalvaVikEventArgs) Implements IEventProducer.GalvaVikEvent

#End Region

#Region "GalvaVikEventConsumer Implementation"
        ''' <summary>
        ''' Dispatches on event type. ResetData rebinds at once; ResetFilters swaps in a fresh
        ''' reader so the next PreRender rebinds; FilterData hands this control to the sending
        ''' filter component. Other event types are ignored.
        ''' </summary>
        Public Overridable Sub OnGalvaVikEvent(ByVal args As GalvaVikEventArgs) Implements IEventConsumer.OnGalvaVikEvent
            Select Case args.EventType
                Case GalvaVikEventArgs.EventTypes.ResetData
                    DataBind()
                Case GalvaVikEventArgs.EventTypes.ResetFilters
                    Me.ResetFilters()
                Case GalvaVikEventArgs.EventTypes.FilterData
                    ' Filtering is skipped when disabled or when no reader exists, which on a
                    ' postback happens if ViewState held none. The event source must implement
                    ' IFilterComponent or DirectCast throws.
                    If AllowFiltering AndAlso Not IsNothing(GetDataReader()) Then
                        DirectCast(args.EventSource, IFilterComponent).Filter(Me, args)
                    End If
            End Select
        End Sub

#End Region


#Region "IFilterable Members"

#Region "Internal Events"
        ''' <summary>
        ''' Creation is reported twice, as a .NET event and as a GalvaVik event routed through the
        ''' page.
        ''' </summary>
        Protected Overridable Sub OnDataReaderCreated(ByVal e As EventArgs)
            RaiseEvent DataReaderCreated(Me, e)
            RaiseGalvaVikEvent(New GalvaVikEventArgs(Me, GalvaVikEventArgs.EventTypes.DataReaderCreated, Nothing, Nothing))
        End Sub

        Protected Overridable Sub OnDataReaderChanged(ByVal e As EventArgs) Implements IFilterable.OnDataReaderChanged
            RaiseEvent DataReaderChanged(Me, e)
        End Sub

        Protected Overridable Sub OnPageIndexChanging(ByVal e As CancelEventArgs)
            RaiseEvent PageIndexChanging(Me, e)
        End Sub

        Protected Overridable Sub OnPageIndexChanged(ByVal e As EventArgs)
            RaiseEvent PageIndexChanged(Me, e)
        End Sub

        Protected Overridable Sub OnPageSizeChanging(ByVal e As CancelEventArgs)
            RaiseEvent PageSizeChanging(Me, e)
        End Sub

        Protected Overridable Sub OnPageSizeChanged(ByVal e As EventArgs)
            RaiseEvent PageSizeChanged(Me, e)
        End Sub
#End Region

        ''' <summary>
        ''' WithEvents ties QueryChanged of whatever reader is assigned here to
        ''' DataReader_QueryChanged, so replacing the reader moves the subscription to the new
        ''' instance.
        ''' </summary>
        Protected WithEvents _DataReader As GalvaVik.Base.Data.DataReader
        ''' <summary>
        ''' True means Text matches the current query. Anything that changes the query or the page
        ''' sets it False, so EnsureDataCurrent rebinds before rendering.
        ''' </summary>
        Protected _IsDataCurrent As Boolean = True
        ''' <summary>
        ''' On a postback EnsureDataReader does nothing, so this returns the reader restored from
        ''' ViewState or the one made by LoadData. It may return Nothing before either has run.
        ''' </summary>
        Public Overridable Function GetDataReader() As GalvaVik.Base.Data.DataReader Implements IFilterable.GetDataReader
            EnsureDataReader()
            Return _DataReader
        End Function

        ' Constructor of data reader
        Protected Sub EnsureDataReader() Implements IFilterable.EnsureDataReader
            ' Only the first request builds a reader here; postbacks rely on LoadViewState and
            ' LoadData. A reader that is already present is left alone, so repeated calls cost
            ' nothing.
            If Not Me.Page.IsPostBack AndAlso IsNothing(_DataReader) Then
                ' create an instance of the DataReader object to initialize
                ' the internal variable.
                CreateNewDataReader()
                ' The new reader is kept even when the Search event fails; with SuppressErrors on,
                ' the failure is dropped and loading goes on.
                Try
                    ActivateAllFilters()
                Catch ex As Exception
                    If Not SuppressErrors Then
                        Throw New Exception("ActivateAllFilters threw an exception while creating the DataReader.", ex)
                    End If 'Else ignore the error, maybe something changed in the schema or the db?
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Marking the data stale makes the next PreRender rebind against the new reader.
        ''' ResetFilters uses this to start again from a reader initialized from the three
        ''' DataReader properties.
        ''' </summary>
        Protected Overridable Sub CreateNewDataReader() Implements IFilterable.CreateNewDataReader
            ' Create an instance of the DataReader.
            _DataReader = CreateDataReader()
            IsDataCurrent = False
            OnDataReaderCreated(EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' The reader is built over the table from GetTable, so it depends on TableName being set
        ''' before the reader is first needed.
        ''' </summary>
        Protected Overridable Function CreateDataReader() As GalvaVik.Base.Data.DataReader Implements IFilterable.CreateDataReader
            Dim dr As New GalvaVik.Base.Data.DataReader(GetTable)
            InitializeDataReader(dr)
            Return dr
        End Function

        Protected Overridable Sub InitializeDataReader(ByVal dr As GalvaVik.Base.Data.DataReader) Implements IFilterable.InitializeDataReader
            ' Try to deserialize a filter, sortby clause, and/or alwayssortby clause
            ' from the DataReaderFilter, DataReaderSortBy and DataReaderAlwaysSortBy
            ' properties (respectively) and use it to initialize the DataReader
            InitializeDataReaderFilter(dr, DataReaderFilter)
            ' The filter is applied first, then the primary and always sort orders, each set
            ' independently; an empty property clears its order.
            InitializeDataReaderSortBy(dr, DataReaderSortBy)
            InitializeDataReaderAlwaysSortBy(dr, DataReaderAlwaysSortBy)
        End Sub

        Protected Overridable Sub InitializeDataReaderFilter(ByVal dr As GalvaVik.Base.Data.DataReader, ByVal filterString As String) Implements IFilterable.InitializeDataReaderFilter
            ' Try to deserialize a filter from filterString and add it to dr using the
            ' filterString name "_DefaultFilter"
            If IsNothing(dr) Then
                Throw New ArgumentNullException("dr")
            End If
            ' Len returns 0 for Nothing as well as for an empty string, so an unset property
            ' removes any earlier default filter instead of failing.
            If Len(filterString) < 1 Then
                dr.GetFilter.RemoveFilter("_DefaultFilter")
            Else
                ' Any other text must be XML for a BaseFilter. On a parse error with
                ' SuppressErrors on, the reader's filter is left as it was.
                Try
                    Dim f As GalvaVik.Base.Data.BaseFilter
                    f = GalvaVik.Base.Data.BaseFilter.DeSerializeFromXml(filterString)
                    dr.GetFilter.AddFilter("_DefaultFilter", f)
                Catch ex As Exception
                    If Not SuppressErrors Then
                        Throw ex
                    End If
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Accepts either a column name with an optional suffix or serialized XML. For example
        ''' "OrderDate DESC" splits into the column OrderDate with Desc, and a bare "OrderDate"
        ''' sorts ascending. The suffix match is case-sensitive, so " desc" stays part of the column
        ''' name.
        ''' </summary>
        Protected Overridable Sub InitializeDataReaderSortBy(ByVal dr As GalvaVik.Base.Data.DataReader, ByVal sortByString As String)
            ' Try to deserialize a sortby clause from sortByString and set it to dr
            If IsNothing(dr) Then
                Throw New ArgumentNullException("dr")
            End If
            ' This is the reader's current sort object. The column branch edits it in place
            ' without calling SetSortBy, while the XML branch replaces it through SetSortBy.
            Dim sortBy As GalvaVik.Base.Data.SqlBuilderSortOrder = dr.GetSortBy
            If Len(sortByString) < 1 Then
                sortBy.RemoveAllColumns()
            Else
                Dim order As GalvaVik.Base.Data.SqlBuilderSortDirection.OrderDir = GalvaVik.Base.Data.SqlBuilderSortDirection.OrderDir.Asc
                Dim columnName As String
                ' Extract the ascending/descending part
                If sortByString.EndsWith(" ASC") Then
                    order = GalvaVik.Base.Data.SqlBuilderSortDirection.OrderDir.Asc
                    columnName = sortByString.Substring(0, sortByString.Length - " ASC".Length)
                ElseIf sortByString.EndsWith(" DESC") Then
                    order = GalvaVik.Base.Data.SqlBuilderSortDirection.OrderDir.Desc
                    columnName = sortByString.Substring(0, sortByString.Length - " DESC".Length)
                Else
                    columnName = sortByString
                End If
                ' Try to find a Column 
                Dim col As GalvaVik.Base.Data.BaseColumn = dr.GetTable().TableDefinition.ColumnList.GetByAnyName(columnName)
                If Not IsNothing(col) Then
                    ' Clearing first leaves exactly one sort column, so the named column replaces
                    ' any earlier primary order.
                    sortBy.RemoveAllColumns()
                    sortBy.AddColumn(col, order)
                Else
                    Try
                        ' If parsing fails and errors are suppressed, the existing order stays
                        ' untouched.
                        sortBy = GalvaVik.Base.Data.SqlBuilderSortOrder.DeSerializeFromXml(sortByString)
                        dr.SetSortBy(sortBy)
                    Catch ex As Exception
                        If Not SuppressErrors Then
                            Throw ex
                        End If
                    End Try
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same parsing as InitializeDataReaderSortBy, applied to the order read by GetAlwaysSortBy
        ''' and written by SetAlwaysSortBy.
        ''' </summary>
        Protected Overridable Sub InitializeDataReaderAlwaysSortBy(ByVal dr As GalvaVik.Base.Data.DataReader, ByVal sortByString As String)
            ' Try to deserialize a sortby clause from sortByString and set it to dr
            If IsNothing(dr) Then
                Throw New ArgumentNullException("dr")
            End If
            Dim sortBy As GalvaVik.Base.Data.SqlBuilderSortOrder = dr.GetAlwaysSortBy
            If Len(sortByString) < 1 Then
                sortBy.RemoveAllColumns()
            Else
                Dim order As GalvaVik.Base.Data.SqlBuilderSortDirection.OrderDir = GalvaVik.Base.Data.SqlBuilderSortDirection.OrderDir.Asc
                Dim columnName As String
                ' Extract the ascending/descending part
                If sortByString.EndsWith(" ASC") Then
                    order = GalvaVik.Base.Data.SqlBuilderSortDirection.OrderDir.Asc
                    columnName = sortByString.Substring(0, sortByString.Length - " ASC".Length)
                ElseIf sortByString.EndsWith(" DESC") Then
                    order = GalvaVik.Base.Data.SqlBuilderSortDirection.OrderDir.Desc
                    columnName = sortByString.Substring(0, sortByString.Length - " DESC".Length)
                Else
                    columnName = sortByString
                End If
                ' Try to find a Column 
                Dim col As GalvaVik.Base.Data.BaseColumn = dr.GetTable().TableDefinition.ColumnList.GetByAnyName(columnName)
                If Not IsNothing(col) Then
                    sortBy.RemoveAllColumns()
                    sortBy.AddColumn(col, order)
                Else
                    Try
                        sortBy = GalvaVik.Base.Data.SqlBuilderSortOrder.DeSerializeFromXml(sortByString)
                        dr.SetAlwaysSortBy(sortBy)
                    Catch ex As Exception
                        If Not SuppressErrors Then
                            Throw ex
                        End If
                    End Try
                End If
            End If

        End Sub

        ''' <summary>
        ''' Raised through RaiseGalvaVikEvent, so it also passes to the page's RedirectAfterEvent.
        ''' </summary>
        Public Sub ActivateAllFilters() Implements IFilterable.ActivateAllFilters
            ' fire a Search event that will find Items that match filters
            RaiseGalvaVikEvent(New GalvaVikEventArgs(Me, GalvaVikEventArgs.EventTypes.Search, Nothing, EventArgs.Empty))
        End Sub

        ''' <summary>
        ''' Swaps in a new reader rather than editing the current one; the WithEvents assignment
        ''' detaches the old reader's QueryChanged handler.
        ''' </summary>
        Public Overridable Sub ResetFilters()
            ' Reset the filter objects
            CreateNewDataReader()
        End Sub

#End Region

#Region "Properties"
        ''' <summary>
        ''' Hidden from the designer because it is runtime state kept in ViewState, not a setting.
        ''' </summary>
        <Browsable(False)> _
        Public Property IsDataCurrent() As Boolean Implements IFilterComponent.IsDataCurrent
            Get
                Return _IsDataCurrent
            End Get
            Set(ByVal value As Boolean)
                _IsDataCurrent = value
            End Set
        End Property
        ''' <summary>
        ''' When True, failures in reader setup, filter and sort parsing, the one-to-many filter and
        ''' loading are swallowed, leaving earlier state in place.
        ''' </summary>
        <Description("Allows the control to silently ignore many initialization and binding errors."), Category("Behavior"), DefaultValue(True)> _
        Public Property SuppressErrors() As Boolean Implements IFilterComponent.SuppressErrors
            Get
                Return _SuppressErrors
            End Get
            Set(ByVal Value As Boolean)
                _SuppressErrors = Value
            End Set
        End Property
        Private _SuppressErrors As Boolean = True    'Defaults to True for legacy support.

        ''' <summary>
        ''' When False, LoadDataFromDataReader ignores CurrentPageIndex and PageSize and queries
        ''' MIN_PAGE_NUMBER with MAX_BATCH_SIZE.
        ''' </summary>
        <Category("Behavior"), DefaultValue(True), Description("Specifies whether the control should allow Paging.")> _
        Public Property AllowPaging() As Boolean Implements IFilterComponent.AllowPaging
            Get
                Return _AllowPaging
            End Get
            Set(ByVal Value As Boolean)
                _AllowPaging = Value
            End Set
        End Property
        Private _AllowPaging As Boolean = True

        ''' <summary>
        ''' Only consulted when a FilterData event arrives; it does not affect filters already on
        ''' the reader.
        ''' </summary>
        <Description("Specifies whether the control should allow Filtering."), Category("Behavior"), DefaultValue(True)> _
        Public Property AllowFiltering() As Boolean Implements IFilterComponent.AllowFiltering
            Get
                Return _AllowFiltering
            End Get
            Set(ByVal Value As Boolean)
                _AllowFiltering = Value
            End Set
        End Property
        Private _AllowFiltering As Boolean = True

        <Category("Behavior"), DefaultValue(True), Description("Specifies whether the control should allow Sorting.")> _
        Public Property AllowSorting() As Boolean Implements IFilterComponent.AllowSorting
            Get
                Return _AllowSorting
            End Get
            Set(ByVal Value As Boolean)
                _AllowSorting = Value
            End Set
        End Property
        Private _AllowSorting As Boolean = True

        ''' <summary>
        ''' Serialized BaseFilter XML, read only when a reader is created; changing it later does
        ''' not touch an existing reader.
        ''' </summary>
        <Category("Behavior"), Description("Specifies the control's default filtering.")> _
        Public Property DataReaderFilter() As String Implements IFilterable.DataReaderFilter
            Get
                Return _DataReaderFilter
            End Get
            Set(ByVal Value As String)
                _DataReaderFilter = Value
            End Set
        End Property
        Private _DataReaderFilter As String

        ''' <summary>
        ''' Either a column name with an optional " ASC" or " DESC", or serialized sort-order XML,
        ''' as parsed by InitializeDataReaderSortBy.
        ''' </summary>
        <Category("Behavior"), Description("Specifies the control's default sort order.")> _
        Public Property DataReaderSortBy() As String Implements IFilterable.DataReaderSortBy
            Get
                Return _DataReaderSortBy
            End Get
            Set(ByVal Value As String)
                _DataReaderSortBy = Value
            End Set
        End Property
        Private _DataReaderSortBy As String

        <Category("Behavior"), Description("Specifies the control's default secondary sort order.")> _
        Public Property DataReaderAlwaysSortBy() As String Implements IFilterable.DataReaderAlwaysSortBy
            Get
                Return _DataReaderAlwaysSortBy
            End Get
            Set(ByVal Value As String)
                _DataReaderAlwaysSortBy = Value
            End Set
        End Property
        Private _DataReaderAlwaysSortBy As String

        ''' <summary>
        ''' When set, UpdateOneToManyFilter limits the query to records whose foreign key matches
        ''' the current record of a parent record source; Nothing removes that restriction.
        ''' </summary>
        <Category("Data"), Description("The Name of a ForeignKey in this control's Table that represents this control's Records' common parent Record.")> _
        Public Property ParentIdField() As String
            Get
                Return _ParentIdField
            End Get
            Set(ByVal Value As String)
                _ParentIdField = Value
            End Set
        End Property
        Private _ParentIdField As String

        ''' <summary>
        ''' Chosen in LoadDataFromDataReader; only these two values produce a result there.
        ''' </summary>
        <Serializable()> _
        Public Enum Functions As Integer
            Count = 0
            Sum = 1
        End Enum
        Public Property QueryFunction() As Functions
            Get
                Return _Function
            End Get
            Set(ByVal Value As Functions)
                _Function = Value
            End Set
        End Property
        Private _Function As Functions = Functions.Count

        ''' <summary>
        ''' For Sum this holds the name of the column to total, resolved with GetByAnyName; Count
        ''' ignores it.
        ''' </summary>
        Public Property QueryParameters() As String
            Get
                Return _QueryParameters
            End Get
            Set(ByVal Value As String)
                _QueryParameters = Value
            End Set
        End Property
        Private _QueryParameters As String

        ''' <summary>
        ''' Passed to TableAccess.CreateInstance each time GetTable runs.
        ''' </summary>
        <Category("Data"), Description("The qualified TypeName of the ITable class for all of this control's Records.")> _
        Public Property TableName() As String
            Get
                Return _TableName
            End Get
            Set(ByVal Value As String)
                _TableName = Value
            End Set
        End Property
        Private _TableName As String

#End Region


#Region "IPageable Members"
        ''' <summary>
        ''' _TotalRecordCount is written only by LoadDataFromDataReader and LoadViewState.
        ''' </summary>
        Private _CurrentPageIndex As Integer = GalvaVik.Base.Data.TableAccess.MIN_PAGE_NUMBER
        ''' <summary>
        ''' -1 stands for no page size; PageCount then reports a single page.
        ''' </summary>
        Private _PageSize As Integer = -1
        Private _TotalRecordCount As Integer = 0

        Public Shadows Event PageSizeChanged(ByVal sender As Object, ByVal e As EventArgs) Implements IPageable.PageSizeChanged
        Public Shadows Event PageSizeChanging(ByVal sender As Object, ByVal e As CancelEventArgs) Implements IPageable.PageSizeChanging
        Public Shadows Event PageIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Implements IPageable.PageIndexChanged
        Public Shadows Event PageIndexChanging(ByVal sender As Object, ByVal e As CancelEventArgs) Implements IPageable.PageIndexChanging

        ''' <summary>
        ''' Values below MIN_PAGE_NUMBER are raised to it. A change can be vetoed in
        ''' PageIndexChanging; an accepted change marks the data stale, so the next PreRender
        ''' reloads the value for the new page.
        ''' </summary>
        Public Property CurrentPageIndex() As Integer Implements IPageable.CurrentPageIndex
            Get
                Return _CurrentPageIndex
            End Get
            Set(ByVal value As Integer)
                If value < GalvaVik.Base.Data.TableAccess.MIN_PAGE_NUMBER Then
                    value = GalvaVik.Base.Data.TableAccess.MIN_PAGE_NUMBER
                End If
                If value = CurrentPageIndex Then
                    Return
                End If
                Dim args As New CancelEventArgs
                OnPageIndexChanging(args)
                If args.Cancel Then
                    Return
                End If
                IsDataCurrent = False
                _CurrentPageIndex = value
                OnPageIndexChanged(EventArgs.Empty)
            End Set
        End Property

        ''' <summary>
        ''' Sizes below MIN_BATCH_SIZE collapse to -1, so moving from one such size to another
        ''' stores the same -1 and raises no events. An accepted change marks the data stale, as for
        ''' CurrentPageIndex.
        ''' </summary>
        Public Property PageSize() As Integer Implements IPageable.PageSize
            Get
                Return _PageSize
            End Get
            Set(ByVal value As Integer)
                If value < GalvaVik.Base.Data.TableAccess.MIN_BATCH_SIZE Then
                    value = -1
                End If
                If value = PageSize Then
                    Return
                End If
                Dim args As New CancelEventArgs
                OnPageSizeChanging(args)
                If args.Cancel Then
                    Return
                End If
                IsDataCurrent = False
                _PageSize = value
                OnPageSizeChanged(EventArgs.Empty)
            End Set
        End Property

        ''' <summary>
        ''' Ceiling of TotalItemCount / PageSize computed with Int. For 25 items at size 10 it gives
        ''' 1 + Int(24 / 10) = 3, and for 20 items 1 + Int(19 / 10) = 2. Subtracting 1 first keeps
        ''' an exact multiple from adding an empty page.
        ''' </summary>
        Public ReadOnly Property PageCount() As Integer Implements IPageable.PageCount
            Get
                If TotalItemCount < 1 Then
                    Return 0
                End If
                If PageSize < 1 Then
                    Return 1
                End If
                Return CInt(1 + Int((CType(TotalItemCount - 1, Double) / PageSize)))
            End Get
        End Property

        <Category("Behavior")> _
        <Description("The total number of Items that matched this control's last query.")> _
        Public ReadOnly Property TotalItemCount() As Integer Implements IPageable.TotalItemCount
            Get
                Return _TotalRecordCount
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Runs one aggregate query for the effective page and puts the result in Text. The flag
        ''' and events at the end are reached only when the query succeeds; a suppressed failure in
        ''' the query leaves IsDataCurrent False and Text as it was.
        ''' </summary>
        Private Sub LoadDataFromDataReader()
            Try
                Dim pageIndex As Integer = CurrentPageIndex
                Dim batchSize As Integer = PageSize
                'Nothing available yet so retriving the current page
                If Not AllowPaging OrElse pageIndex < GalvaVik.Base.Data.TableAccess.MIN_PAGE_NUMBER Then
                    pageIndex = GalvaVik.Base.Data.TableAccess.MIN_PAGE_NUMBER
                End If
                If Not AllowPaging OrElse batchSize < GalvaVik.Base.Data.TableAccess.MIN_BATCH_SIZE Then
                    batchSize = GalvaVik.Base.Data.TableAccess.MAX_BATCH_SIZE
                End If

                Dim retVal As String
                ' Starts at 0 and is handed to GetCount or GetSum; whatever it holds afterwards
                ' becomes TotalItemCount and drives PageCount.
                Dim totalCount As Integer
                Select Case QueryFunction
                    Case Functions.Count
                        'Call Count on the Table
                        retVal = GetDataReader.GetCount(pageIndex, batchSize, totalCount)
                    Case Functions.Sum
                        'Call Sum on the Table
                        Dim intCalcCol As GalvaVik.Base.Data.BaseColumn
                        Dim arg As String = QueryParameters
                        ' The column named by QueryParameters is looked up on the table from
                        ' GetTable, not on the reader's own table.
                        intCalcCol = Me.GetTable().TableDefinition.ColumnList.GetByAnyName(arg)
                        'NOTE: REFERENCE HERE ISN'T VERIFIED WHEN DEFAULT SELECT OPTIONS INCLUDE TOTALS etc.!
                        Dim rolledUpValue As Decimal = GetDataReader.GetSum(intCalcCol, pageIndex, batchSize, totalCount)
                        ' A negative count shows an empty label. Otherwise the sum goes through
                        ' the column's ParseValue and FormatValue, so it displays in that column's
                        ' format.
                        If totalCount >= 0 Then
                            retVal = intCalcCol.FormatValue(intCalcCol.ParseValue(rolledUpValue))
                        Else
                            retVal = ""
                        End If
                End Select
                Me.Text = retVal
                _TotalRecordCount = totalCount

                IsDataCurrent = True
                ' Raise the DataChanged event
                RaiseEvent DataChanged(Me, EventArgs.Empty)
                RaiseGalvaVikEvent(New GalvaVikEventArgs(Me, GalvaVikEventArgs.EventTypes.DataChanged, Nothing, Nothing))
            Catch ex As Exception
                If Not SuppressErrors Then
                    Throw ex
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Keeps the reader's "_InternalOneToManyFilter" entry in step with ParentIdField. Only
        ''' Nothing removes it; an empty string goes on to the foreign-key lookup. Any failure is
        ''' wrapped with a message unless SuppressErrors is on.
        ''' </summary>
        Private Sub UpdateOneToManyFilter(ByVal parentIdField As String)
            Try
                Dim dr As GalvaVik.Base.Data.DataReader = GetDataReader()
                If IsNothing(parentIdField) Then
                    dr.GetFilter.RemoveFilter("_InternalOneToManyFilter")
                    Return
                End If

                Dim table As GalvaVik.Base.Data.TableAccess = GetTable()
                Dim fk As GalvaVik.Base.Data.ForeignKey
                fk = table.TableDefinition.GetForeignKeyByKeyName(parentIdField)

                ' The parent record comes from a record source for the foreign key's primary
                ' table, found through MiscUtils.GetRecordSource starting at this control's
                ' Parent. Its current record supplies the key value.
                Dim parentTable As GalvaVik.Base.Data.TableAccess = fk.PrimaryKeyTableDefinition.CreateTableAccess
                Dim parentReader As GalvaVik.Base.IRecordSource = _
                    GalvaVik.Base.Utils.MiscUtils.GetRecordSource(Me.Parent, True, parentTable)
                Dim parentRecord As GalvaVik.Base.IRecordWithPrimaryKey = _
                    DirectCast(parentReader.GetRecord(False), GalvaVik.Base.IRecordWithPrimaryKey)
                Dim parentKeyValue As GalvaVik.Base.Data.KeyValue = _
                    GalvaVik.Base.Data.KeyValue.CreateParentKeyValueFromChildKey(fk, parentRecord)

                Dim fvf As GalvaVik.Base.Data.ForeignKeyValueFilter
                ' Reusing an existing entry and updating its Key and Value keeps a single such
                ' filter however often LoadData runs.
                fvf = DirectCast(dr.GetFilter.GetFilter("_InternalOneToManyFilter"), GalvaVik.Base.Data.ForeignKeyValueFilter)
                If IsNothing(fvf) Then
                    fvf = New GalvaVik.Base.Data.ForeignKeyValueFilter(fk, parentKeyValue)
                    dr.GetFilter.AddFilter("_InternalOneToManyFilter", fvf)
                Else
                    fvf.Key = fk
                    fvf.Value = parentKeyValue
                End If
            Catch ex As Exception
                If Not SuppressErrors Then
                    Throw New Exception("Unable to update the OneToMany filter.", ex)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Called from OnDataBinding. The reader is prepared and the parent filter refreshed before
        ''' the value is loaded, so the query sees the current parent key.
        ''' </summary>
        Public Overridable Sub LoadData() Implements IFilterComponent.LoadData
            ' If this is the second pass during a postback, create a new DataReader
            ' and force a search to be executed.

            If Page.IsPostBack AndAlso IsNothing(_DataReader) Then
                ' Reached on a postback when ViewState held no reader; a new one is built and
                ' Search is raised, as on a first request.
                CreateNewDataReader()
                ActivateAllFilters()
            End If

            ' Update the DataReader's filter to match the current ForeignKeyValue
            ' if this control uses the ParentIdField to manage a parent-child relationship.
            UpdateOneToManyFilter(ParentIdField)
            LoadDataFromDataReader()
        End Sub

#Region "ITableComponent Implementation"

        Public Overridable Function GetTable() As GalvaVik.Base.Data.TableAccess Implements ITableComponent.GetTable
            Return GalvaVik.Base.Data.TableAccess.CreateInstance(TableName)
        End Function

#End Region

        Protected Overridable Sub DataReader_QueryChanged(ByVal source As Object, ByVal args As EventArgs) Handles _DataReader.QueryChanged
            ' Note that the QueryChanged event can sometimes fire multiple times in the same page
            ' load cycle.  This means that this method is called multiple times in one pageload.
            IsDataCurrent = False 'So that we'll fetch once and once only
            ' Goes through the CurrentPageIndex setter, so the value is clamped to
            ' MIN_PAGE_NUMBER; when the page actually changes, PageIndexChanging can cancel the
            ' reset.
            CurrentPageIndex = 0
            OnDataReaderChanged(EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' On the first request this creates the reader during Load, before any PreRender binding.
        ''' </summary>
        Protected Overridable Sub Page_Load_EnsureDataReader(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
            EnsureDataReader()
        End Sub

        Protected Overridable Sub Page_PreRender_EnsureDataCurrent(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.PreRender
            ' In one scenario this event is raised when another Page-level DataBound
            ' object raises a new event, which might happen during the PreRender cycle.
            EnsureDataCurrent()
        End Sub

        ''' <summary>
        ''' Also hooks the page's PreRender, so the staleness check runs at both control and page
        ''' PreRender. The later call does nothing once the first has made the data current.
        ''' </summary>
        Protected Overridable Sub Page_Init_HandlePagePreRenderEvent(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init
            AddHandler Page.PreRender, AddressOf Page_PreRender_EnsureDataCurrent
        End Sub

        ''' <summary>
        ''' DataBind leads to OnDataBinding and LoadData, which sets IsDataCurrent True on success,
        ''' so after a suppressed failure the next PreRender check tries again.
        ''' </summary>
        Protected Sub EnsureDataCurrent()
            If Not IsDataCurrent Then
                DataBind()
            End If
        End Sub

        ''' <summary>
        ''' Base binding runs first, then the query. Every DataBind call, including those from
        ''' ResetData events, reruns LoadData whether or not the data is current.
        ''' </summary>
        Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
            MyBase.OnDataBinding(e)
            LoadData()
        End Sub

        ''' <summary>
        ''' Rebuilds the reader from the XML written by SaveDataReaderToViewState; when none was
        ''' saved, _DataReader keeps its value.
        ''' </summary>
        Private Sub LoadDataReaderFromViewState()
            If Not IsNothing(Me.ViewState("DataReader")) Then
                _DataReader = GalvaVik.Base.Data.DataReader.DeSerializeFromXml(CType(Me.ViewState("DataReader"), String))
            End If
        End Sub

        ''' <summary>
        ''' The field is Nothing while SerializeToXml runs and is then restored, so the same reader
        ''' instance stays in place after saving.
        ''' </summary>
        Private Sub SaveDataReaderToViewState()
            If Not IsNothing(_DataReader) Then
                Dim dr As GalvaVik.Base.Data.DataReader = _DataReader
                _DataReader = Nothing
                Me.ViewState("DataReader") = dr.SerializeToXml("DataReader").OuterXml
                _DataReader = dr
            End If
        End Sub

        ''' <summary>
        ''' The base call restores the ViewState bag first, so the fields can then be read from it.
        ''' A missing key converts to False, 0 or Nothing under CType, not to the declared defaults.
        ''' </summary>
        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            MyBase.LoadViewState(savedState)
            _AllowFiltering = CType(Me.ViewState("AllowFiltering"), Boolean)
            _AllowPaging = CType(Me.ViewState("AllowPaging"), Boolean)
            _AllowSorting = CType(Me.ViewState("AllowSorting"), Boolean)
            _IsDataCurrent = CType(Me.ViewState("IsDataCurrent"), Boolean)
            _SuppressErrors = CType(Me.ViewState("SuppressErrors"), Boolean)
            _Function = CType(Me.ViewState("Function"), Functions)
            _QueryParameters = CType(Me.ViewState("QueryParameters"), String)
            _ParentIdField = CType(Me.ViewState("ParentIdField"), String)
            _TableName = CType(Me.ViewState("TableName"), String)

            _CurrentPageIndex = CType(Me.ViewState("CurrentPageIndex"), Integer)
            _PageSize = CType(Me.ViewState("PageSize"), Integer)
            _TotalRecordCount = CType(Me.ViewState("TotalRecordCount"), Integer)

            _DataReaderFilter = CType(Me.ViewState("DataReaderFilter"), String)
            _DataReaderSortBy = CType(Me.ViewState("DataReaderSortBy"), String)
            _DataReaderAlwaysSortBy = CType(Me.ViewState("DataReaderAlwaysSortBy"), String)

            ' Restoring the reader here is what lets EnsureDataReader and LoadData skip creating
            ' one on a postback.
            LoadDataReaderFromViewState()
        End Sub

        ''' <summary>
        ''' Fields are copied into ViewState before MyBase.SaveViewState, so the base saves them
        ''' together with the rest of the bag.
        ''' </summary>
        Protected Overrides Function SaveViewState() As Object
            Me.ViewState("AllowFiltering") = _AllowFiltering
            Me.ViewState("AllowPaging") = _AllowPaging
            Me.ViewState("AllowSorting") = _AllowSorting
            Me.ViewState("IsDataCurrent") = _IsDataCurrent
            Me.ViewState("SuppressErrors") = _SuppressErrors
            Me.ViewState("Function") = _Function
            Me.ViewState("QueryParameters") = _QueryParameters
            Me.ViewState("ParentIdField") = _ParentIdField
            Me.ViewState("TableName") = _TableName

            Me.ViewState("CurrentPageIndex") = _CurrentPageIndex
            Me.ViewState("PageSize") = _PageSize
            Me.ViewState("TotalRecordCount") = _TotalRecordCount

            Me.ViewState("DataReaderFilter") = _DataReaderFilter
            Me.ViewState("DataReaderSortBy") = _DataReaderSortBy
            Me.ViewState("DataReaderAlwaysSortBy") = _DataReaderAlwaysSortBy

            SaveDataReaderToViewState()
            Return MyBase.SaveViewState()
        End Function

    End Class

End Namespace
