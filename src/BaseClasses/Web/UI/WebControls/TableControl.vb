#Region "Imports statements"

Option Strict On
Imports System
Imports System.ComponentModel
Imports System.Collections
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BaseClasses
Imports BaseClasses.Data
Imports BaseClasses.Utils
Imports BaseClasses.Resources
Imports BaseClasses.Web.UI.ViewState

#End Region

Namespace BaseClasses.Web.UI.WebControls

'
' Base class for TableControl
'
<ToolboxData("<{0}:TableControl runat=server></{0}:TableControl>")> _
<Designer("System.Web.UI.Design.ReadWriteControlDesigner, System.Design")> _
<PersistChildren(True)> _
Public class TableControl
        Inherits Label
        Implements ITableComponent, IRecordComponentContainer, IEventProducer, IPageable, INamingContainer, IDataUpdater, ILoadsData, ITransactionalComponent, IRunsQuery

#Region "Event handling methods and properties"

            'The user may use RegisterEventConsumers to explicitly register event consumers
            '  programmatically.
            'The user may also specify event consumers persistently via the "Consumers" property
            '  implemented below. All the named components will be registered as event consumers.
            Protected Sub RegisterEventConsumers()
                MiscUtils.RegisterEventConsumers(Me, Consumers, False)
            End Sub 'RegisterEventConsumers

            Private Sub IEventProducer_RegisterEventConsumers() Implements IEventProducer.RegisterEventConsumers
                Me.RegisterEventConsumers()
            End Sub 'IEventProducer_RegisterEventConsumers

            <DefaultValue(""), _
             Category("Behavior"), _
             Bindable(True)> _
            Public Property Consumers() As String Implements IEventProducer.Consumers
                Get
                    Return _Consumers
                End Get
                Set(ByVal Value As String)
                    _Consumers = Value
                End Set
            End Property
            Private _Consumers As String

            ''' <summary>
            ''' Local handlers of ApplicationEvent run first. The page then gets the args, which
            ''' requires Page to be a BasePage.
            ''' </summary>
            Private Sub RaiseApplicationEvent(args As ApplicationEventArgs)
                ' Please note that Application controllers will only see the ApplicationEvent if
                '  they are designated as Event consumers for this control. You can do this explicitly
                '  by calling RegisterEventConsumers(), or persistently using the Designer.
                RaiseEvent ApplicationEvent(args)

                ' If we were called by a CompositeControl, direct the event to the naming container.
                If TypeOf CType(args.EventSource, Control).Parent Is UserControl Then
                    ' The source is swapped only after the local event, so local handlers still
                    ' see the original control.
                    args.EventSource = CType(args.EventSource, Control).Parent
                End If

                CType(Page, BaseClasses.Web.UI.BasePage).RedirectAfterEvent(args)
            End Sub 'RaiseApplicationEvent


            'Events are routed from an event producer control to an event consumer control.
            'The event producer can be a databound control within a record control, or any
            '  web custom control.
            'The consumer can be an application-specific controller instance that is hooked up
            '  thru the web.config, or it could be any custom control on your page.
            'Every event producer can have an arbitrary set of event consumers.
            'Events are routed at runtime based on a loose coupling of the event producer and event
            '  consumer. Without the loose coupling, tightly coupled instances would have to be
            '  hooked up thru code or the tag text.
            'Each consumer declares one or more Event Handler methods in the form:
            '  Public Sub OnApplicationEvent(ByVal args as BaseClasses.ApplicationEventArgs)
            'Event Handler methods must be public and must have a single parameter of type
            '  ApplicationEventArgs.
            'Each Event Handler method can have any name, but "OnApplicationEvent" will scale well.
            'The default EventConsumerConnector looks for the one parameter, and it will rout all Application
            '  Events to the target.
            'Event Producers producer events of type ApplicationEventArgs, by calling an OnXXX method
            '   on the base object. For example, OnApplicationEvent.
            'The base class will call the EventConsumerConnector to route the event to the target.
            'The mapping of Event Consumers to Event Producers is done thru the ConsumersTable.

            ' Note: you must assign a unique name to each event you declare, even when they have the
            '  same signature.
            'Be sure to name your event handler arguments following the same convention.
            Event ApplicationEvent(ByVal args As ApplicationEventArgs) Implements IEventProducer.ApplicationEvent


#End Region


#Region "EnableLoadData and Events"

            '
            ' LoadData event handlers 
            Event PreSetUIData(sender As Object, e As System.ComponentModel.CancelEventArgs) Implements ILoadsData.PreSetUIData

            Event PostSetUIData(sender As Object, e As System.EventArgs) Implements ILoadsData.PostSetUIData


            '
            ' SaveData event handlers

            Event PreGetUIData(sender As Object, e As System.ComponentModel.CancelEventArgs) Implements ILoadsData.PreGetUIData

            Event PostGetUIData(sender As Object, e As System.EventArgs) Implements ILoadsData.PostGetUIData


            '
            ' LoadData event Invokators
            Protected Overridable Sub OnPreSetUIData(e As System.ComponentModel.CancelEventArgs)
                RaiseEvent PreSetUIData(Me, e)
            End Sub ' OnPreSetUIData


            Protected Overridable Sub OnPostSetUIData(e As System.EventArgs)
                RaiseEvent PostSetUIData(Me, e)
            End Sub ' OnPostSetUIData    


            '
            ' SaveData event Invokators
            Protected Overridable Sub OnPreGetUIData(e As System.ComponentModel.CancelEventArgs)
                RaiseEvent PreGetUIData(Me, e)
            End Sub ' OnPreGetUIData


            Protected Overridable Sub OnPostGetUIData(e As System.EventArgs)
                RaiseEvent PostGetUIData(Me, e)
            End Sub ' OnPostGetUIData


            '
            ' Namespace of Public properties of the control
            '
            <Category("Behavior"), _
                Bindable(True), _
                DefaultValue("True")> _
            Public Property EnableLoadData() As Boolean
                Get
                    Return _EnableLoadData
                End Get
                Set(ByVal Value As Boolean)
                    _EnableLoadData = Value
                End Set
            End Property
            Private _EnableLoadData As Boolean = True

            ' Indicates whether the control is already initialized
            'this is to prevent multiple call overs or recurion calls
            Private Property AlreadyCalledDataBind As Boolean = false

            Public Overridable Overloads Sub LoadData()
                LoadData(System.EventArgs.Empty)
            End Sub ' LoadData

            ''' <summary>
            ''' With EnableLoadData off, LoadData does nothing, and DataBind binds children to the
            ''' records already held.
            ''' </summary>
            Public Overridable Overloads Sub LoadData(e as System.EventArgs)
                If (EnableLoadData) Then
                    OnLoadData(e)
                End If
            End Sub ' LoadData

            Protected Overridable Sub OnLoadData(e as System.EventArgs) 
                OnLoadDataHelper()
            End Sub ' OnLoadData


            <Category("Behavior"), _
                Bindable(True), _
                DefaultValue("True")> _
            Public Property EnableSaveData() As Boolean
                Get
                    Return _EnableSaveData
                End Get

                Set(ByVal Value As Boolean)
                    _EnableSaveData = Value
                End Set
            End Property
            Private _EnableSaveData As Boolean = True

            Public Overloads Sub SaveData()
                SaveData(System.EventArgs.Empty)
            End Sub ' SaveData

            Private Sub IDataUpdater_UpdateData() Implements IDataUpdater.UpdateData
                Me.SaveData()
            End Sub ' IDataUpdater_UpdateData

            ''' <summary>
            ''' The order is PreGetUIData, which can cancel, then the save, then PostGetUIData. With
            ''' EnableSaveData off, no events are raised at all.
            ''' </summary>
            Public Overloads Sub SaveData(e As System.EventArgs)
                'Enable Execution of the save logic is the ENablesavaData is true
                If EnableSaveData Then
                    Dim cancel As New System.ComponentModel.CancelEventArgs     'to pass to pre events bubbling (like confirm)
                    OnPreGetUIData(cancel)                                      'trigger pre event bubbling
                    If Not cancel.Cancel Then                                   'check if the pre events got canceled (in case of confirm provide an answer no)
                        OnSaveData(e)                                           'execute the save data logic
                        OnPostGetUIData(System.EventArgs.Empty)                 'call post events bubbling
                    End If
                End If
            End Sub ' SaveData

            Protected Overridable Sub OnSaveData(e As System.EventArgs)
                OnSaveDataHelper()
            End Sub ' OnSaveData
            
#End Region

#Region "EnableQueryRun and Events"

            '
            ' RunQuery event handlers 
            Event PreRunQuery(sender As Object, e As System.ComponentModel.CancelEventArgs) Implements IRunsQuery.PreRunQuery
            Event PostRunQuery(sender As Object, e As System.EventArgs) Implements IRunsQuery.PostRunQuery

            '
            ' RunQuery event Invokators
            Protected Overridable Sub OnPreRunQuery(e As System.ComponentModel.CancelEventArgs)
                RaiseEvent PreRunQuery(Me, e)
            End Sub
            Protected Overridable Sub OnPostRunQuery(e As System.EventArgs)
                RaiseEvent PostRunQuery(Me, e)
            End Sub
#End Region

#Region "Optimistic concurrency lock"

            <Browsable(False)> _
            Public Property IsDataCurrent() As Boolean
                Get
                    Return _IsDataCurrent
                End Get
                Set(ByVal Value As Boolean)
                    _IsDataCurrent = Value
                End Set
            End Property
            ''' <summary>
            ''' False makes the PreRender check rebind from the reader.
            ''' </summary>
            Protected _IsDataCurrent As Boolean = True

#End Region


#Region "SuppressErrors Property"

            <DefaultValue(False), _
             Description("Allows the control to silently ignore many initialization and binding errors."), _
             Category("Behavior")> _
            Public Property SuppressErrors() As Boolean
                Get
                    Return _SuppressErrors
                End Get
                Set(ByVal Value As Boolean)
                    _SuppressErrors = Value
                End Set
            End Property
            Private _SuppressErrors As Boolean = False

#End Region

#Region "AllowPaging, AllowSorting, AllowFiltering Properties"

            <DefaultValue(True), _
             Description("Specifies whether the control should allow Paging."), _
             Category("Behavior")> _
            Public Property AllowPaging() As Boolean
                Get
                    Return _AllowPaging
                End Get
                Set(ByVal Value As Boolean)
                    _AllowPaging = Value
                End Set
            End Property
            Private _AllowPaging As Boolean = True

            <DefaultValue(True), _
             Description("Specifies whether the control should allow Filtering."), _
             Category("Behavior")> _
            Public Property AllowFiltering() As Boolean
                Get
                    Return _AllowFiltering
                End Get
                Set(ByVal Value As Boolean)
                    _AllowFiltering = Value
                End Set
            End Property
            Private _AllowFiltering As Boolean = True

            <DefaultValue(True), _
             Description("Specifies whether the control should allow Sorting."), _
             Category("Behavior")> _
            Public Property AllowSorting() As Boolean
                Get
                    Return _AllowSorting
                End Get
                Set(ByVal Value As Boolean)
                    _AllowSorting = Value
                End Set
            End Property
            Private _AllowSorting As Boolean = True

#End Region

#Region "DataReaderFilter Property"

            <Category("Behavior"), _
             Description("Specifies the control's default filtering.")> _
            Public Property DataReaderFilter() As String
                Get
                    Return _DataReaderFilter
                End Get
                Set(ByVal Value As String)
                    _DataReaderFilter = Value
                End Set
            End Property
            Private _DataReaderFilter As String

#End Region

#Region "DataReaderSortBy Property"

            <Category("Behavior"), _
             Description("Specifies the control's default sort order.")> _
            Public Property DataReaderSortBy() As String
                Get
                    Return _DataReaderSortBy
                End Get
                Set(ByVal Value As String)
                    _DataReaderSortBy = Value
                End Set
            End Property
            Private _DataReaderSortBy As String

#End Region

#Region "DataReaderAlwaysSortBy Property"

            <Category("Behavior"), _
             Description("Specifies the control's default secondary sort order.")> _
            Public Property DataReaderAlwaysSortBy() As String
                Get
                    Return _DataReaderAlwaysSortBy
                End Get
                Set(ByVal Value As String)
                    _DataReaderAlwaysSortBy = Value
                End Set
            End Property
            Private _DataReaderAlwaysSortBy As String

#End Region
        
#Region "ParentIdField Property"

            <Category("Data"), _
             Description("The Name of a ForeignKey in this control's Table that represents this control's Records' common parent Record.")> _
            Public Property ParentIdField() As String
                Get
                    Return _ParentIdField
                End Get
                Set(ByVal Value As String)
                    _ParentIdField = Value
                End Set
            End Property
            Private _ParentIdField As String

#End Region

#Region "ParentControlName Property"

            <Category("Data"), _
             Description("The Name of a parent in this control's Table that represents this control's Records' common parent Record.")> _
            Public Property ParentControlName() As String
                Get
                    Return _ParentControlName
                End Get
                Set(ByVal Value As String)
                    _ParentControlName = Value
                End Set
            End Property
            Private _ParentControlName As String

#End Region

#Region "TableName Property"

            <Category("Data"), _
             Description("The qualified TypeName of the ITable class for all of this control's Records.")> _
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
    
#Region "CurrentPageIndex Property"

            <DefaultValue(0), _
             Description("The zero-based index of the current page of data."), _
             Category("Behavior")> _
            Public Property CurrentPageIndex() As Integer Implements IPageable.CurrentPageIndex
                Get
                    Return _CurrentPageIndex
                End Get
                Set(ByVal Value As Integer)
                    ' Values below the minimum are clamped first, so a clamped value equal to the
                    ' current index changes nothing and raises no events.
                    If (Value < BaseTable.MIN_PAGE_NUMBER) Then Value = BaseTable.MIN_PAGE_NUMBER

                    ' if the same value, don't do anything
                    If Value = CurrentPageIndex Then _
                      Return

                    Dim e As New System.ComponentModel.CancelEventArgs       ' Create event data
                    OnPreChangePageIndex(e)                                 ' Notify subscribers
                    If e.Cancel Then _
                      Return

                    ' Unload Data
                    IsDataCurrent = False
                
                    ' The field changes only after the pre-event and after the data is marked
                    ' stale. Pre-event handlers see the old index, and the next load reads the new
                    ' page.
                    _CurrentPageIndex = Value                                    ' here to allow for setting the pageindex before LoadData
                    OnPostChangePageIndex(System.EventArgs.Empty)                ' Notify subscribers
                End Set
            End Property
            Private _CurrentPageIndex As Integer = BaseTable.MIN_PAGE_NUMBER

#End Region

#Region "PageSize Property"

            Const DEFAULT_PageSize As Integer = -1
            <DefaultValue(-1), _
             Description("The maximum number of Items to display on each page of data."), _
             Category("Behavior")> _
            Public Property PageSize() As Integer Implements IPageable.PageSize
                Get
                    Return _PageSize
                End Get
                Set(ByVal Value As Integer)
                    ' Sizes below MIN_BATCH_SIZE collapse to -1 (unset). PageCount then reports
                    ' one page, and loading reads up to MAX_BATCH_SIZE rows.
                    If (Value < BaseTable.MIN_BATCH_SIZE) Then Value = DEFAULT_PageSize

                    ' if the same value, don't do anything
                    If Value = PageSize Then _
                      Return

                    Dim e As New System.ComponentModel.CancelEventArgs       ' Create event data
                    OnPreChangePageSize(e)                                  ' Notify subscribers
                    If e.Cancel Then _
                      Return

                    ' Unload Data
                    IsDataCurrent = False

                    _PageSize = Value
                    OnPostChangePageSize(System.EventArgs.Empty)                 ' Notify subscribers
                End Set
            End Property
            Private _PageSize As Integer = DEFAULT_PageSize

#End Region

#Region "PageCount Property"

            '
            ' Computes the Page Count based on the Item Count and the Page Size.
            '
            <Category("Behavior"), _
             Description("The total number of pages needed to display all of the Items that matched this control's last query.")> _
            Public ReadOnly Property PageCount() As Integer Implements IPageable.PageCount
                Get
                    ' With no items there are 0 pages, even when PageSize is unset.
                    If (TotalItemCount < 1) Then Return 0

                    ' Note: if PageSize is not set (less than 1), then we will return 1 as the
                    '       PageCount which will prevent error pages with "divide by 0" during
                    '       data binding with a misconfigured web page.
                    If (PageSize < 1) Then Return 1

                    Return CalculateTotalPages(TotalItemCount)
                End Get
            End Property

            ''' <summary>
            ''' PageSize has to be at least 1 here. Example: 25 records at 10 per page give 1 +
            ''' Int(24/10) = 3. 20 records give 2, and 0 records give 1 + Int(-0.1) = 0.
            ''' </summary>
            Private Function CalculateTotalPages(totalRecords As Integer) As Integer
                Return CInt(1 + Int((totalRecords - 1) / PageSize))
            End Function

#End Region

#Region "TotalItemCount Property"

            Const DEFAULT_TotalRecordCount As Integer = 0
            Private _TotalRecordCount As Integer = DEFAULT_TotalRecordCount
            <Category("Behavior"), _
             Description("The total number of Items that matched this control's last query.")> _
            Public ReadOnly Property TotalItemCount() As Integer Implements IPageable.TotalItemCount
                Get
                    Return _TotalRecordCount
                End Get
            End Property

#End Region

#Region "Records Property"

            '
            ' This is an array of record data containers of the control.
            '
            Private _Records As ArrayList

            <Browsable(False)> _
            Public ReadOnly Property Records() As ArrayList
                Get
                    Return _Records
                End Get
            End Property

#End Region

#Region "Repeaters Property"

            '
            ' The collection of RecordRepeaters that will be used to diplay our data.
            '
            Private _Repeaters As New ArrayList(1)

            <Browsable(False)> _
            Public ReadOnly Property Repeaters() As ArrayList
                Get
                    Return _Repeaters
                End Get
            End Property

#End Region

#Region "IsRecordControlDeleted Method"

            '
            ' Returns true if a specific Record in _records has been marked for deletion.
            '
            Public Overridable Function IsRecordControlDeleted(recordIndex As Long) As Boolean
                ' Deletion marks are stored as decimal strings, so the lookup has to use the same
                ' text form of the index.
                Return _DeletedRecords.Contains(recordIndex.ToString)
            End Function

            '
            ' This is the list of records that will be deleted when the Data is updated.
            '
            Protected _DeletedRecords As New ArrayList(0)

#End Region

#Region "RecordViewstateLoadingMaxBatchSize Property"

            Const DEFAULT_RecordViewstateLoadingMaxBatchSize As Integer = 50
            Private _RecordViewstateLoadingMaxBatchSize As Integer = DEFAULT_RecordViewstateLoadingMaxBatchSize

            <Category("Behavior"), Bindable(True)> _
            Public Property RecordViewstateLoadingMaxBatchSize() As Integer
                Get
                    ' A batch size below 1 removes the limit, so every key is read in one chunk.
                    If (_RecordViewstateLoadingMaxBatchSize < 1) Then Return System.Int32.MaxValue
                    Return _RecordViewstateLoadingMaxBatchSize
                End Get
                Set(ByVal Value As Integer)
                    _RecordViewstateLoadingMaxBatchSize = Value
                End Set
            End Property

#End Region

#Region "Page Events"

            '
            ' Set up the default event handlers.
            '
            ' Note: It is very important to set as few event handlers as is possible in the Constructor.
            '
            Public Sub New()
                ' Set this property since Table Controls do not support re-rendering based on the parent Record Control.
                RenderContentsOnly = True
            End Sub ' New


            Public Overridable Sub OnApplicationEvent(ByVal args As ApplicationEventArgs) _
                Implements IEventConsumer.OnApplicationEvent

                ' Table Control supports these Application Events: UpdateData, ResetData, ResetFilters, FilterData,
                '   ExportData, AddRecord and DeleteRecord.

                Select Case args.EventType
                    ' A failed save is rolled back in the inner handler, and a failure of the
                    ' rollback itself is ignored. The outer handler then cancels the redirect and
                    ' shows the error, so the exception never leaves this method.
                    Case ApplicationEventArgs.EventTypes.UpdateData
                        Try
                            Try
                                Me.SaveData(args)
                            Catch ex as Exception
                                Try
                                    CType(Page, BaseClasses.Web.UI.BasePage).SystemUtils.RollBackTransaction()
                                Catch ex2 As Exception
                                End Try
                                Throw ex
                            End Try
                        Catch ex3 As Exception
                            args.RedirectUrl = Nothing
                            RecordControl.RegisterUpdateDataExceptionAlert(Me, ex3)
                        End Try
                    Case ApplicationEventArgs.EventTypes.ResetData
                        Me.DataBind()
                    Case ApplicationEventArgs.EventTypes.ResetFilters
                        Me.ResetFilterControls()
                    Case ApplicationEventArgs.EventTypes.FilterData
                        If AllowFiltering Then
                            ' GetDataReader returns Nothing on a postback with no restored reader,
                            ' or when building one failed and SuppressErrors is set. Filtering is
                            ' then skipped.
                            If Not IsNothing(GetDataReader()) Then
                                CType(args.EventSource, IFilterComponent).Filter(Me, args)
                            End If
                        End If
                    Case ApplicationEventArgs.EventTypes.ExportData
                        Export(GetDataReader().GetTable(), GetDataReader().GetFilter())
                    Case ApplicationEventArgs.EventTypes.AddRecord
                          ' Determine how many records should be added (default to 1)
                          Dim addCount As Integer = 1
                          ' A non-numeric argument adds one record. Zero or a negative number adds
                          ' none.
                          If IsNumeric(args.EventArgument) Then addCount = CInt(args.EventArgument)

                          ' Add the specified number of records
                          For i As Integer = 0 To addCount - 1
                            Me.AddRecord()
                          Next
                      Case ApplicationEventArgs.EventTypes.DeleteRecord
                        ' The target row is the one whose radio button is checked in this
                        ' control's SelectedRecord group.
                        Dim theRecordControl As IRecordComponent = GetSelectedRecordComponent()
                        If IsNothing(theRecordControl) Then
                          args.RedirectUrl = Nothing
                          MiscUtils.RegisterJScriptAlert(Me, Me.UniqueID & "NoSelectionAlert", RU.GetWrnMsg(RU.WrnRes.NoRecordSelected))
                        Else
                          Dim record As IRecord
                          Dim primaryKey As KeyValue
                          Try
                            Dim theRepeater As RecordRepeater = Me.GetContainingRepeater(CType(theRecordControl, Control))
                            Dim recordIndex As Integer = theRepeater.GetItemIndex(CType(theRecordControl, Control))
                            Select Case StringUtils.InvariantLCase(args.EventArgument)
                              ' This argument only marks the row. The database delete waits for
                              ' SaveData, and primaryKey stays Nothing, so $ID is not replaced.
                              Case "deleteonupdate"
                                record = DeleteRecordControl(recordIndex)
                              Case Else
                                ' Any other argument deletes from the database at once. The delete
                                ' only happens when the table has a primary key and the record has
                                ' an ID. The data is then rebound in every case.
                                record = GetRecordData(recordIndex, False)
                                If Not record Is Nothing AndAlso record.TableAccess.TableDefinition.IsHasPrimaryKey Then
                                  Dim pkRecord As IPrimaryKeyRecord = CType(record, IPrimaryKeyRecord)
                                  primaryKey = pkRecord.GetID()
                                  If Not IsNothing(primaryKey) Then
                                    pkRecord.DeleteRecord()
                                    ' ForceCommit asks the transaction logic to commit even though
                                    ' no child record control reports a change.
                                    Me.ForceCommit = True
                                    If Me.GetRecords().Count = 1 AndAlso Me.CurrentPageIndex > BaseTable.MIN_PAGE_NUMBER Then
                                      Me.CurrentPageIndex -= 1
                                    End If
                                  End If
                                End If
                                Me.OnApplicationEvent(New ApplicationEventArgs(Me, _
                                                                               ApplicationEventArgs.EventTypes.ResetData, _
                                                                               args.EventSource, _
                                                                               args))
                            End Select
                            ' $ID is replaced only after an immediate delete, with the URL-encoded
                            ' key of the deleted record.
                            If Not IsNothing(primaryKey) AndAlso Not IsNothing(args.RedirectUrl) AndAlso args.RedirectUrl.IndexOf("$ID") >= 0 Then
                              'This is the case when post back is initated from nested masterdetail controls 
                              Dim keyString As String = HttpUtility.UrlEncode(primaryKey.ToString())
                              args.RedirectUrl = args.RedirectUrl.Replace("$ID", keyString)
                            End If
                          Catch ex As Exception
                            args.RedirectUrl = Nothing
                            MiscUtils.RegisterJScriptAlert(Me, Me.UniqueID & "UnableToDeleteAlert", _
                                                    "Cannot delete " & Me.GetTable().TableDefinition.Name & "." & ex.Message)
                            ' On a failed delete the transaction is only flagged for rollback
                            ' here; the rollback itself is not done in this method.
                            CType(Page, BaseClasses.Web.UI.BasePage).SystemUtils.shouldRollBackTransaction = True
                          End Try
                        End If
                End Select
            End Sub


            Public Overridable Sub ModifyRedirectUrl(ByVal args As ApplicationEventArgs)

                '
                ' If the RedirectUrl contains substitution tokens "{}", then we need to
                '   expand these using the contents of RecordList.
                '
                ' Note: to enable multipart keys, if the RedirectArgument is not empty, we will first
                '   split it into its component parts.  These parts replace the corresponding number
                '   tokens in the RedirectUrl.  In this way, the developer can create multipart
                '   links by embedding more than one hyperlink column in the RecordRepeater.
                '
                If Not IsNothing(args) AndAlso Not IsNothing(args.RedirectUrl) AndAlso args.RedirectUrl.IndexOf("{"c) >= 0 Then

                    ' Turns positional tokens into named ones. For example, the RedirectArgument
                    ' "OrderID,LineNo" changes "Edit.aspx?a={0}&b={1}" into
                    ' "Edit.aspx?a={OrderID}&b={LineNo}", which the loop below then evaluates
                    ' against the selected record.
                    If Len(args.RedirectArgument) > 0 Then
                        Dim parts() As String = Split(args.RedirectArgument, ",")
                        Dim index As Integer
                        For index = 0 To parts.Length - 1
                            args.RedirectUrl = args.RedirectUrl.Replace("{" & index.ToString & "}", "{" & parts(index) & "}")
                        Next

                        ' The argument is cleared so these substitutions are not applied again to
                        ' the same args.
                        args.RedirectArgument = ""
                    End If

                    '
                    ' Redirect to same page.
                    ' Replace special tokens {PageCount} and {Page} with current values.
                    '
                    ' Parse the redirect string for this event.
                    Dim redirectString As String = args.RedirectUrl
                    Dim record As IRecord = Nothing
                    ' Each pass takes the text up to the first closing brace from a working copy.
                    ' The substitution itself is made on args.RedirectUrl, so inserted values are
                    ' never parsed again as tokens.
                    Do While ((redirectString.IndexOf("{"c) >= 0) And (redirectString.IndexOf("}"c) > 0) And (redirectString.IndexOf("{"c) < redirectString.IndexOf("}"c)))
                        ' Extract one token.
                        Dim openingCurlyBraceIndex As Integer = redirectString.IndexOf("{"c)
                        Dim closingCurlyBraceIndex As Integer = redirectString.IndexOf("}"c)
                        ' For "{Page}" the token is "Page", without the braces.
                        Dim token As String = redirectString.Substring(openingCurlyBraceIndex + 1, closingCurlyBraceIndex - openingCurlyBraceIndex - 1)
                        Dim tokenFullString As String = token
                        ' Reset the redirect string.
                        redirectString = redirectString.Substring(closingCurlyBraceIndex + 1)

                        '
                        ' Ignore tokens used by the developer to specify Active Directory configuration information.
                        '

                        Dim isActiveDirectoryToken As Boolean = False

                        '
                        ' Determine whether this is a API call on a remote component.
                        '
                        Dim objectName As String = Nothing
                        Dim isThisObject As Boolean = False
                        ' Text before the first colon names the control the token belongs to. For
                        ' "Orders:CustomerID" that is "Orders".
                        If (token.IndexOf(":") > 0) Then
                            objectName = token.Substring(0, token.IndexOf(":"))
                        End If
                        If Not IsNothing(objectName) AndAlso _
                            objectName.Length > 0 AndAlso _
                            StringUtils.InvariantLCase(objectName) <> StringUtils.InvariantLCase("NoUrlEncode") AndAlso _
                            Not BaseRecord.IsKnownExpressionPrefix(objectName) AndAlso _
                            StringUtils.InvariantUCase(objectName) <> "PAGE" AndAlso _
                            StringUtils.InvariantUCase(objectName) <> "PAGECOUNT" AndAlso _
                            StringUtils.InvariantUCase(objectName) <> "TNAME" AndAlso _
                            StringUtils.InvariantUCase(objectName) <> "TTYPE" Then

                            ' The ID comparison is case-sensitive. A token for this control has
                            ' its prefix stripped and is evaluated here. A token naming another
                            ' control is left in the URL untouched.
                            If (objectName = Me.ID) Then
                                isThisObject = True
                                ' Extract the object name from the expression.
                                token = token.Substring(token.IndexOf(":") + 1)
                            Else
                                ' Ignore this {} expression.
                                isActiveDirectoryToken = True
                            End If
                        End If

                        If (Not isActiveDirectoryToken) Then
                            'set the defaul state for token that it needs to be encoded
                            Dim encode As Boolean = True
                            ' The "NoUrlEncode:" prefix is matched without regard to case and
                            ' stops the value from being URL-encoded. It is stripped before the
                            ' token is evaluated.
                            If StringUtils.InvariantLCase(token).StartsWith(StringUtils.InvariantLCase("NoUrlEncode:")) Then
                                encode = False
                                token = token.Substring("NoUrlEncode:".Length)
                            End If

                            '
                            ' Parse the extracted token to replace it with a value.
                            '
                            Dim objValue As Object = Nothing
                            Select Case StringUtils.InvariantUCase(token)
                                Case "PAGE"
                                    ' PAGE gives the zero-based page index, not a one-based page
                                    ' number.
                                    objValue = Me.CurrentPageIndex

                                Case "PAGECOUNT"
                                    objValue = Me.PageCount

                                Case "TNAME"
                                    objValue = Me.GetTable().TableDefinition.Name

                                Case "TTYPE"
                                    objValue = Me.GetTable().GetType().ToString()

                                Case Else
                                    ' In the default case, we evaluate the token against the selected record.
                                    ' If no value results, we will leave the token in place.


                                    If IsNothing(record) Then
                                        Dim rc As IRecordComponent = GetSelectedRecordComponent()
                                        ' With no row selected, the redirect is cancelled and the
                                        ' user is warned.
                                        If IsNothing(rc) Then
                                            args.RedirectUrl = Nothing
                                            MiscUtils.RegisterJScriptAlert(Me, Me.UniqueID & "NoSelectionAlert", RU.GetWrnMsg(RU.WrnRes.NoRecordSelected))
                                            Return
                                        End If
                                        Select Case args.EventType
                                            ' An UpdateData event reads the selected row as a
                                            ' writable record. Every other event reads it
                                            ' read-only.
                                            Case ApplicationEventArgs.EventTypes.UpdateData
                                                record = rc.GetRecordData(True)
                                            Case Else
                                                record = rc.GetRecordData(False)
                                        End Select
                                    End If

                                    ' Evaluation errors are ignored. The value then stays Nothing
                                    ' and is handled as a missing value below.
                                    Try
                                        If Not IsNothing(record) Then
                                            objValue = record.EvaluateExpression(token)
                                        End If
                                    Catch ex As Exception
                                    End Try
                            End Select

                            If Not IsNothing(objValue) Then
                                objValue = objValue.ToString
                            End If

                            ' A missing value for a token not prefixed with this control's ID ends
                            ' the method here. That token and all later ones stay in the URL, and
                            ' the page-level expansion below is skipped. A prefixed token is
                            ' replaced with an empty string instead.
                            If IsNothing(objValue) Then
                                If Not isThisObject Then Return
                                objValue = String.Empty
                            End If

                            ' URL-encode the output value, if required.
                            If encode Then
                                objValue = HttpUtility.UrlEncode(CType(objValue, String))

                                If IsNothing(objValue) Then
                                    objValue = String.Empty
                                End If
                            End If

                            '
                            ' Replace the token with the actual value.
                            '
                            args.RedirectUrl = args.RedirectUrl.Replace("{" & tokenFullString & "}", CStr(objValue))
                        End If
                    Loop
                End If

                ' Let the page expand any remaining tokens.
                If Not IsNothing(args.RedirectUrl) AndAlso args.RedirectUrl.IndexOf("{"c) >= 0 Then
                    ' Whatever tokens remain are passed to the page, which must be a BasePage for
                    ' this cast to work.
                    CType(Page, BaseClasses.Web.UI.BasePage).ModifyRedirectUrl(args)
                End If

            End Sub

            '
            ' This event is raised when a new record is added to the end of the list.
            '
            Event RecordControlAdded(source As Object, index As Integer)

            '
            ' This event is raised just before the record is deleted.
            '
            Event RecordControlDeleted(source As Object, index As Integer)

            '
            ' This event is raised whenever the Data has changed.
            '
            Event DataChanged(source As Object, args As EventArgs)

            '
            ' This event is raised whenever the Data Reader has been created.
            '
            Event DataReaderCreated(source As Object, e As EventArgs) _
              Implements IFilterable.DataReaderCreated

            '
            ' This event is raised whenever the Data Reader has changed and is dirty.
            '
            Event DataReaderChanged(source As Object, e As EventArgs) _
              Implements IFilterable.DataReaderChanged

            '
            ' This event is raised prior to changing the PageIndex.
            '
            Event PreChangePageIndex(source As Object, e As System.ComponentModel.CancelEventArgs) _
              Implements IPageable.PreChangePageIndex

            '
            ' This event is raised after the PageIndex has changed.
            '
            Event PostChangePageIndex(source As Object, e As EventArgs) _
              Implements IPageable.PostChangePageIndex

            '
            ' This event is raised prior to changing the PageSize.
            '
            Event PreChangePageSize(source As Object, e As System.ComponentModel.CancelEventArgs) _
              Implements IPageable.PreChangePageSize

            '
            ' This event is raised after the PageSize has changed.
            '
            Event PostChangePageSize(source As Object, e As EventArgs) _
              Implements IPageable.PostChangePageSize

            '
            ' Raises the DataReaderCreated event.
            '
            Protected Overridable Sub OnDataReaderCreated(e As System.EventArgs)
                ' Raised both as a .NET event and as an application event for the registered
                ' consumers.
                RaiseEvent DataReaderCreated(Me, e)
                Me.RaiseApplicationEvent(New ApplicationEventArgs(Me, _
                                                                  ApplicationEventArgs.EventTypes.DataReaderCreated, _
                                                                  Nothing, _
                                                                  Nothing))
            End Sub 'OnDataReaderCreated


            '
            ' Raises the DataReaderChanged event.
            ' This has the effect of invalidating the Data loaded in the UI.
            '
            Protected Overridable Sub OnDataReaderChanged(e As System.EventArgs)
                RaiseEvent DataReaderChanged(Me, e)
            End Sub 'OnDataReaderChanged


            '
            ' Raises the PreChangePageIndex event.
            '
            Protected Overridable Sub OnPreChangePageIndex(e As System.ComponentModel.CancelEventArgs)
                RaiseEvent PreChangePageIndex(Me, e)
            End Sub 'OnPreChangePageIndex


            '
            ' Raises the PostChangePageIndex event.
            '
            Protected Overridable Sub OnPostChangePageIndex(e As System.EventArgs)
                RaiseEvent PostChangePageIndex(Me, e)
            End Sub 'OnPostChangePageIndex


            '
            ' Raises the PreChangePageSize event.
            '
            Protected Overridable Sub OnPreChangePageSize(e As System.ComponentModel.CancelEventArgs)
                RaiseEvent PreChangePageSize(Me, e)
            End Sub 'OnPreChangePageSize


            '
            ' Raises the PostChangePageSize event.
            '
            Protected Overridable Sub OnPostChangePageSize(e As System.EventArgs)
                RaiseEvent PostChangePageSize(Me, e)
            End Sub 'OnPostChangePageSize

#End Region

#Region "Implementation of IFilterable"

            '
            ' Holds the Data Reader object which is connected.
            '
            Protected WithEvents _DataReader As DataReader

            '
            '  Fetching the Data Reader.
            '  Databinds the Data Reader as follows:
            '  On first visit it will load the Data Reader. On initial load of page,
            '  all filtering is also activated. After calling ResetControlsState(),
            '  all filtering is de-activated.
            '
            Public Overridable Function GetDataReader() As DataReader Implements IFilterable.GetDataReader
                EnsureDataReader()
                Return _DataReader
            End Function

            ''' <summary>
            ''' A reader is built only on the first request. On a postback it has to come from
            ''' ViewState or from OnLoadDataHelper.
            ''' </summary>
            Protected Sub EnsureDataReader()
                If Not Page.IsPostBack Then
                    If IsNothing(_DataReader) Then
                        'Protect against any failure during loading of the DataReader
                        Try
                            'Create the Data Reader.
                            CreateNewDataReader()
                        Catch ex As Exception
                            ' With SuppressErrors set, a failed build leaves _DataReader as
                            ' Nothing, and GetDataReader returns Nothing.
                            If Not SuppressErrors Then
                                Throw ex
                            End If
                            Return
                        End Try
                        Try
                            'Databind the Data Reader as follows:
                            'On first visit it will activate all filters, unless it has previously
                            '  been called thru ResetControlsState().
                            ActivateAllFilters()
                        Catch ex2 As Exception
                            ' A failure while activating filters keeps the reader that was built,
                            ' without the search filters applied.
                            If (Not SuppressErrors) Then
                                Throw New Exception("ActivateAllFilters threw an exception while creating the DataReader.", ex2)
                            End If
                        End Try
                    End If
                End If
            End Sub

            '
            ' Creates the Data Reader object.  This DR is a read-only DR which needs to
            ' be databound before it can be used.  It would typically be databound
            ' with the current filter, sort-by, and offset, and row limit criteria.
            '
            Protected Overridable Sub CreateNewDataReader()
                ' Create the DR and initialize it to its default values.
                _DataReader = CreateDataReader()

                ' The filter has changed so our current Data no longer reflects it.
                IsDataCurrent = False
                ' The data is marked stale before the event is raised, so handlers see the new
                ' reader and the PreRender check rebinds from it.
                OnDataReaderCreated(EventArgs.Empty)
            End Sub


            '
            ' Creates the Data Reader object.  This DR is a read-only DR which needs to
            ' be databound before it can be used.  It would typically be databound
            ' with the current filter, sort-by, and offset, and row limit criteria.
            '
            Protected Overridable Function CreateDataReader() As DataReader
                Dim dr As DataReader = New DataReader(Me.GetTable())

                Me.InitializeDataReader(dr)
                Return dr
            End Function


            '
            ' Initializes the Data Reader.
            '
            Protected Overridable Sub InitializeDataReader(ByVal dr As DataReader)
                ' The order is filter, then primary sort, then the secondary sort that always
                ' applies.
                InitializeDataReaderFilter(dr, DataReaderFilter)
                InitializeDataReaderSortBy(dr, DataReaderSortBy)
                InitializeDataReaderAlwaysSortBy(dr, DataReaderAlwaysSortBy)
            End Sub


            Protected Overridable Sub InitializeDataReaderFilter(ByVal dr As DataReader, ByVal filterString As String)
                If IsNothing(dr) Then
                    Throw New System.ArgumentNullException("dr")
                End If

                If Len(filterString) < 1 Then
                    ' An empty filter string removes any "_DefaultFilter" from an earlier
                    ' initialization.
                    dr.GetFilter().RemoveFilter("_DefaultFilter")
                Else
                    Try
                        ' A non-empty filter string must be a serialized BaseFilter in XML.
                        Dim filterParam As BaseFilter = BaseFilter.DeSerializeFromXml(filterString)
                        dr.GetFilter().AddFilter("_DefaultFilter", filterParam)
                    Catch ex As Exception
                        If Not SuppressErrors Then
                            Throw ex
                        End If
                    End Try
                End If
            End Sub

            Protected Overridable Sub InitializeDataReaderSortBy(ByVal dr As DataReader, ByVal sortByString As String)
                If IsNothing(dr) Then
                    Throw New System.ArgumentNullException("dr")
                End If

                Dim sort As SqlBuilderSortOrder = dr.GetSortBy()
                If Len(sortByString) < 1 Then
                    sort.RemoveAllColumns()
                Else
                    Dim dirCheck As SqlBuilderSortDirection.OrderDir = SqlBuilderSortDirection.OrderDir.Asc
                    Dim columnName As String

                    ' The suffix must be exactly " ASC" or " DESC" in upper case. For example,
                    ' "Name DESC" sorts Name descending. Other text is tried as a column name
                    ' first, then as XML.
                    If sortByString.EndsWith(" ASC") Then
                        dirCheck = SqlBuilderSortDirection.OrderDir.Asc
                        columnName = sortByString.Substring(0, sortByString.Length - (" ASC").Length)
                    ElseIf sortByString.EndsWith(" DESC") Then
                        dirCheck = SqlBuilderSortDirection.OrderDir.Desc
                        columnName = sortByString.Substring(0, sortByString.Length - (" DESC").Length)
                    Else
                        columnName = sortByString
                    End If

                    Dim c As BaseColumn = dr.GetTable().TableDefinition.ColumnList.GetByAnyName(columnName)

                    ' A known column replaces every existing sort column. Otherwise the string is
                    ' parsed as a serialized sort order, which replaces the whole sort object.
                    If Not IsNothing(c) Then
                        sort.RemoveAllColumns()
                        sort.AddColumn(c, dirCheck)
                    Else
                        Try
                            sort = BaseClasses.Data.SqlBuilderSortOrder.DeSerializeFromXml(sortByString)
                            dr.SetSortBy(sort)
                        Catch ex As Exception
                            If Not SuppressErrors Then
                                Throw ex
                            End If
                        End Try
                    End If
                End If
            End Sub

            Protected Overridable Sub InitializeDataReaderAlwaysSortBy(ByVal dr As DataReader, ByVal sortByString As String)
                If IsNothing(dr) Then
                    Throw New System.ArgumentNullException("dr")
                End If

                Dim sortAlways As SqlBuilderSortOrder = dr.GetAlwaysSortBy()
                If Len(sortByString) < 1 Then
                    sortAlways.RemoveAllColumns()
                Else
                    Dim dirCheck As SqlBuilderSortDirection.OrderDir = SqlBuilderSortDirection.OrderDir.Asc
                    Dim columnName As String

                    ' Same rules as InitializeDataReaderSortBy, applied to the secondary sort that
                    ' always follows it.
                    If sortByString.EndsWith(" ASC") Then
                        dirCheck = SqlBuilderSortDirection.OrderDir.Asc
                        columnName = sortByString.Substring(0, sortByString.Length - (" ASC").Length)
                    ElseIf sortByString.EndsWith(" DESC") Then
                        dirCheck = SqlBuilderSortDirection.OrderDir.Desc
                        columnName = sortByString.Substring(0, sortByString.Length - (" DESC").Length)
                    Else
                        columnName = sortByString
                    End If

                    Dim c As BaseColumn = dr.GetTable().TableDefinition.ColumnList.GetByAnyName(columnName)

                    If Not IsNothing(c) Then
                        sortAlways.RemoveAllColumns()
                        sortAlways.AddColumn(c, dirCheck)
                    Else
                        Try
                            sortAlways = BaseClasses.Data.SqlBuilderSortOrder.DeSerializeFromXml(sortByString)
                            dr.SetAlwaysSortBy(sortAlways)
                        Catch ex As Exception
                            If Not SuppressErrors Then
                                Throw ex
                            End If
                        End Try
                    End If
                End If
            End Sub


            '
            ' Calls "Search" for each additional filter control listed.
            ' Note: the developer must override this method and add a call to Search
            '   for each of his filter controls.
            '
            Public Sub ActivateAllFilters()
                ' Raise a custom application Event to notify interested control(s) that
                '   a search shoud be run now.
                Me.RaiseApplicationEvent(New ApplicationEventArgs(Me, _
                                                                  ApplicationEventArgs.EventTypes.Search, _
                                                                  Nothing, _
                                                                  EventArgs.Empty))
            End Sub

            '
            ' Resets the controls on the Panel to their default state.  If
            ' WithDataBind is true, then Data binding occurs; otherwise, no
            ' Data binding occurs.
            '
            Public Overridable Sub ResetFilterControls()
                ' Only the reader is rebuilt here. Filters are not reactivated, and the rows
                ' reload later through the PreRender check because the data is now stale.
                CreateNewDataReader()
            End Sub


            '
            ' This triggers a read from the data reader
            '
            ' Notes:
            '   1) If the data is not being bound to any underlying data, then the
            '      session and the page dataset must contain the table name.
            '   2) If OutputTableName is nothing, then this function on reads data from the session
            '      and the page dataset into the UI.
            '
            Private Sub LoadDataFromDataReader()
                Try
                    '
                    ' Initialize loading parameters for this table.
                    ' Note: we ask for the PageSize to calculate the number of pages,
                    '   but we always get all Records for this page.  To optimize
                    '   the database read further, we can also limit the read to
                    '   just the PageSize Records starting at the beginning of the
                    '   current page index.
                    '
                    Dim pageIndex As Integer
                    Dim pageLength As Integer
                    pageIndex = Me.CurrentPageIndex
                    pageLength = Me.PageSize
                    ' With paging off or unset, the first page is read with MAX_BATCH_SIZE as its
                    ' length.
                    If Not Me.AllowPaging OrElse pageIndex < BaseTable.MIN_PAGE_NUMBER Then
                        pageIndex = BaseTable.MIN_PAGE_NUMBER
                    End If
                    If Not Me.AllowPaging OrElse pageLength < BaseTable.MIN_BATCH_SIZE Then
                        pageLength = BaseTable.MAX_BATCH_SIZE
                    End If

                    Dim cancel As New System.ComponentModel.CancelEventArgs
                    OnPreRunQuery(cancel)
                    If Not cancel.Cancel Then
                        Dim totalCount As Integer
                        ' Only totalCount is used from this call, to check the page index before
                        ' the page itself is read.
                        Me.GetDataReader().GetCount(0, pageLength, totalCount)

                        'This DB query is being performed to see if the page index exceeds the number of
                        ' available pages, which might happen after the user deletes records in such a
                        ' way as to reduce the total page count - so we reset the displayed page
                        ' index, in this case.
                        If (Me.CalculateTotalPages(totalCount) - 1) < Me.CurrentPageIndex Then
                            Me.CurrentPageIndex = 0
                            pageIndex = 0
                        End If

                        Dim recordCount As Integer
                        Dim recordList As ArrayList = Me.GetDataReader().GetRecordList(pageIndex, pageLength, recordCount)
                        ' The count returned with the page becomes TotalItemCount, and the data is
                        ' marked current.
                        SetLoadedRecordData(recordList, recordCount, True)
                        ' PostRunQuery handlers receive Nothing as their EventArgs.
                        OnPostRunQuery(Nothing)
                    End If
                Catch ex As Exception
                    'Clear the Data from the Control if the list of Records is nothing
                    If IsNothing(_Records) Then
                        ClearLoadedRecordData()
                    End If
                    ' reRaise the original exception.
                    If Not SuppressErrors Then Throw ex
                End Try
            End Sub

            Public Overridable Sub ClearLoadedRecordData()
                SetLoadedRecordData(New ArrayList(0), 0, False)
            End Sub

            Public Overridable Sub SetLoadedRecordData(records As IRecord(), totalRecordCount As Integer)
                SetLoadedRecordData(New ArrayList(records), totalRecordCount, True)
            End Sub

            ''' <summary>
            ''' Deleted marks are positions in the old list, so they are cleared whenever the list
            ''' is replaced. Otherwise an old index would point at a different record in the new
            ''' list.
            ''' </summary>
            Private Sub SetLoadedRecordData(recordList As ArrayList, totalRecordCount As Integer, bIsDataCurrent As Boolean)

                Me._Records = recordList
                Me._TotalRecordCount = totalRecordCount

                ' Remove all deleted record indexes since the list may have changed.
                Me._DeletedRecords.Clear()

                ' The Data is current for the current DataReader.
                Me.IsDataCurrent = bIsDataCurrent

                RaiseEvent DataChanged(Me, EventArgs.Empty)
                Me.RaiseApplicationEvent(New ApplicationEventArgs(Me, _
                                                                  ApplicationEventArgs.EventTypes.DataChanged, _
                                                                  Nothing, _
                                                                  Nothing))
            End Sub


            '
            '	Update the filter
            '
            Private Sub UpdateOneToManyFilter(parentIdField As String)
                Try
                    Dim masterFilter As DataReader = Me.GetDataReader()


                    'If the parentIdField is not set then just reset the filter
                    If IsNothing(parentIdField) Then
                        ' A Nothing field name removes the parent filter, so all rows matching the
                        ' other filters are shown.
                        masterFilter.GetFilter().RemoveFilter("_InternalOneToManyFilter")
                        Return
                    End If

                    Dim thisTable As BaseTable = Me.GetTable()
                    Dim oneToManyFilterFk As ForeignKey = thisTable.TableDefinition.GetForeignKeyByKeyName(parentIdField)

                    ' The parent record comes from the binding parent, which is ParentControlName
                    ' if it is set and found, otherwise Parent.
                    Dim objForeignTableName As Control = Me.BindingHierarchyParent


                    Dim foreignTable As BaseTable = oneToManyFilterFk.PrimaryKeyTableDefinition.CreateBaseTable()
                    Dim foreignRecord As IRecordSource = MiscUtils.GetRecordSource(objForeignTableName, True, foreignTable)

                    Dim fr As IPrimaryKeyRecord = CType(foreignRecord.GetRecordData(False), IPrimaryKeyRecord)

                    Dim parentKey As KeyValue = KeyValue.CreateParentKeyValueFromChildKey(oneToManyFilterFk, fr)

                    Dim foreignKeyFilter As ForeignKeyValueFilter
                    ' An existing parent filter is updated in place, so the reader keeps one
                    ' filter under this name.
                    foreignKeyFilter = CType(masterFilter.GetFilter().GetFilter("_InternalOneToManyFilter"), ForeignKeyValueFilter)
                    If IsNothing(foreignKeyFilter) Then
                        foreignKeyFilter = New ForeignKeyValueFilter(oneToManyFilterFk, parentKey)
                        masterFilter.GetFilter().AddFilter("_InternalOneToManyFilter", foreignKeyFilter)
                    Else
                        foreignKeyFilter.Key = oneToManyFilterFk
                        foreignKeyFilter.Value = parentKey
                    End If

                Catch ex As Exception
                    If Not Me.SuppressErrors Then
                        Throw New Exception("Unable to update the OneToMany filter.", ex)
                    Else
                        Try
                            Dim filter As DataReader = Me.GetDataReader()
                            ' When SuppressErrors is set and the parent key can't be applied, a
                            ' filter that matches no rows keeps the table from showing every child
                            ' row. If even that fails, the control is hidden.
                            filter.GetFilter().AddFilter("_InternalOneToManyFilter", New SqlFilter("(0=1)"))
                        Catch
                            Me.Visible = False
                        End Try
                    End If
                End Try
            End Sub


#End Region

#Region "Implementation of IRecordComponent"

            ''' <summary>
            ''' The parent filter is refreshed before the query runs, so child rows follow the
            ''' parent's current record.
            ''' </summary>
            Private Sub OnLoadDataHelper()

                ' If this is a postback and _DataReader is nothing, then the ViewState
                '   did not create the _DataReader which can happen under special circumstances
                '   such as if the Session has ended while the page is active.
                ' In that case, we need to create the default _DataReader here.
                If Me.Page.IsPostBack _
                    AndAlso IsNothing(_DataReader) Then
                    CreateNewDataReader()
                    ActivateAllFilters()
                End If

                UpdateOneToManyFilter(ParentIdField)
                LoadDataFromDataReader()
            End Sub

            <Obsolete("This member will be removed from future versions. Use/override the SaveData/OnSaveData methods instead.", False)> _
            Public Overridable Sub UpdateData()
                CType(Me, IDataUpdater).UpdateData()
            End Sub

            ''' <summary>
            ''' The data must be current so that stored deletion indexes still point at the records
            ''' they marked. Child controls save their edits before any marked row is deleted.
            ''' </summary>
            Private Sub OnSaveDataHelper()
                If Not Me.IsDataCurrent Then _
                  Throw New System.InvalidOperationException("Cannot update records.  Data is not yet loaded.")

                'Take care of all child controls
                For Each theControl As Control In Me.Controls
                    MiscUtils.UpdateDataHelper(theControl)
                Next

                '
                ' Next, we need to iterate thru the Records that need to be deleted.
                '
                Dim internalIndex As Integer
                If _DeletedRecords.Count > 0 Then
                    For Each id As Integer In _DeletedRecords
                        internalIndex = id
                        ' Indexes outside the current record list are skipped without error.
                        If internalIndex >= 0 AndAlso internalIndex < Records.Count Then
                            Dim rDel As IRecord = Me.GetRecordData(internalIndex, True)

                            ' Careful here: we may be deleting the sole copy of this Record's data.
                            'Check that Record can be deleted
                            If Not rDel Is Nothing AndAlso Not rDel.TableAccess.TableDefinition.IsAllowsRecordDeletion Then
                                Dim msg As String = String.Format("Cannot delete records from table ""{0}"".", _
                                                                          rDel.TableAccess.TableDefinition.Name)
                                Throw New System.InvalidOperationException(msg)
                            End If

                            'Check that Record has a primary key
                            If Not rDel Is Nothing AndAlso Not rDel.TableAccess.TableDefinition.IsHasPrimaryKey Then
                                Dim msg As String = String.Format("Cannot delete records from table ""{0}"".  The table does not have a primary key.", _
                                                                          rDel.TableAccess.TableDefinition.Name)
                                Throw New System.InvalidOperationException(msg)
                            End If

                            'Delete Record from Database if it has a valid PrimaryKey
                            If Not rDel Is Nothing Then
                                Dim rDel2 As IPrimaryKeyRecord = CType(rDel, IPrimaryKeyRecord)
                                ' A record with no ID was never saved, so there is nothing to
                                ' delete from the database. ForceCommit is still set below.
                                If Not IsNothing(rDel2.GetID) Then
                                    rDel2.DeleteRecord()
                                End If
                            End If
                            Me.ForceCommit = True
                        End If
                    Next
                End If
            End Sub 'OnSaveDataHelper

            Public Overridable Function GetRecordData( _
                bReadWrite As Boolean, _
                requester As IRecordComponent _
            ) As IRecord Implements IRecordComponentContainer.GetRecordData

                Dim parent As IRecordComponentContainer = MiscUtils.GetRecordComponentContainer(Me.BindingHierarchyParent(), True)
                If Not IsNothing(parent) Then
                    Return parent.GetRecordData(bReadWrite, requester)
                End If
                Return Nothing
            End Function

            Public Overridable Function GetTable(requester as IRecordComponent) as BaseTable Implements IRecordComponentContainer.GetTable
                Return GetTable()
            End Function 'GetTable

            Public Overridable Readonly Property BindingHierarchyParent() As Control Implements IDataBoundComponent.BindingHierarchyParent
                Get
                    'Return the parent control object as specified by the ParentControlName if the ParentControlName is set
                    If Len(Me.ParentControlName) > 0 Then
                        ' ParentControlName is looked up in the parent's naming container first,
                        ' then in the page. If neither finds it, Parent is used.
                        Dim objParentTableName As Control = Me.Parent.FindControl(Me.ParentControlName)
                        If IsNothing(objParentTableName) Then objParentTableName = Me.Page.FindControl(Me.ParentControlName)
                        If Not IsNothing(objParentTableName) Then
                            Return objParentTableName
                        End If
                    End If
                    'if the ParentControlName is not set then the return the parent object
                    Return Me.Parent
                End Get
            End Property

            '
            ' Returns a Record instance assciated with the Record indexed by recordIndex.
            ' If bReadWrite is true, then it will return a read-write Record.
            ' Note: Setting bReadWrite to true may reduce performance, so
            '       only set Else the default value of false will return a read-only
            '       Record in returnedRecord.
            '
            Public Overridable Function GetRecordData( _
                recordIndex As Integer, bReadWrite As Boolean _
            ) As IRecord Implements ITableComponent.GetRecordData

                ' An index at or beyond the record count returns Nothing. A negative index makes
                ' ArrayList throw. GetRecords may trigger a DataBind first.
                If GetRecords().Count > recordIndex Then
                    Dim returnVal As BaseRecord = CType(GetRecords()(recordIndex), BaseRecord)
                    ' A cached read-only record is fetched again by primary key as a writable copy
                    ' only when the table allows modification. Otherwise the read-only instance is
                    ' returned.
                    If bReadWrite AndAlso Not returnVal Is Nothing AndAlso returnVal.IsReadOnly AndAlso returnVal.TableAccess.TableDefinition.IsAllowsRecordModification Then
                        Dim returnValCast As IPrimaryKeyRecord = CType(returnVal, IPrimaryKeyRecord)
                        Return CType(returnValCast.TableAccess, IPrimaryKeyTable).GetRecordData(returnValCast.GetID, True)
                    End If
                    Return returnVal
                End If
                Return Nothing
            End Function

            Public Overridable Function GetSelectedRecordComponent() As IRecordComponent
                ' The first checked button in the group decides the selected row. Nothing is
                ' returned when none is checked.
                Dim rcs As RadioButton() = RadioButton.GetAllButtonsInGroup(Me.Page, Me.UniqueID & MiscUtils.GetControlNameSeparator() & "SelectedRecord")
                Dim rc As RadioButton
                For Each rc In rcs
                    If rc.Checked Then
                        Return MiscUtils.GetRecordComponent(rc, True)
                    End If
                Next
                Return Nothing
            End Function

            Private Function GetContainingRepeater(c As Control) As RecordRepeater
                ' The outermost RecordRepeater below this control that contains the control.
                Dim returnRepeater As RecordRepeater = CType(MiscUtils.GetOuterMostParent(c, GetType(RecordRepeater), Me), RecordRepeater)
                Return returnRepeater
            End Function

            Public Function GetRecords() As ArrayList
                ' A first access triggers DataBind, which swallows errors, so this can still
                ' return Nothing.
                If IsNothing(Records) Then DataBind()
                Return Records
            End Function
            Private Function GetRecords_ICollection() As ICollection Implements ITableComponent.GetRecords
                Return GetRecords()
            End Function


            '
            ' This method adds a new Record to this group of controls.
            ' The associated Repeaters will be updated as needed.
            ' 'IsDataCurrent' will be set to true.
            '
            ' This method may throw a InvalidOperation if a Record cannot be
            '   Created for this table.  Possible causes may be change in
            '   schema, or database permissions.
            '
            Protected Overridable Function AddRecord() As IRecord
                ' A new record with default values is appended. With SuppressErrors set, a failure
                ' returns Nothing instead of throwing.
                Try
                    Dim t As ITable = Me.GetTable()
                    Dim r As IRecord = t.CreateRecord(Nothing)

                    AddRecord(r)
                    Return r
                Catch ex As Exception
                    If Not SuppressErrors Then
                        Throw New InvalidOperationException(RU.GetErrMsg(RU.ErrRes.CreateRecord), ex)
                    End If
                End Try
                Return Nothing
            End Function


            Protected Overridable Sub AddRecord(r As IRecord)
                Try
                    If (IsNothing(r)) Then Throw New ArgumentNullException("r")

                    ' The record must belong to this control's table, so its row lines up with the
                    ' other rows.
                    If Not r.TableAccess.Equals(Me.GetTable()) Then
                        Throw New InvalidOperationException("The Record belongs to a different Table.")
                    End If

                    ' Records must already be loaded here. When it is Nothing the call throws, and
                    ' with SuppressErrors set that throw is swallowed.
                    Dim index As Integer = Records.Add(r)
                    Me._TotalRecordCount += 1
                    Me.IsDataCurrent = True

                    Dim c As RecordRepeater
                    For Each c In Repeaters
                        ' If the record count of the repeater is smaller than the recordcontrol index then insert blancs
                        While (c.Items.Count < index)
                            c.AddItem(False, New Object)                    ' Argument must not be Nothing.
                        End While
                        ' If a repeater already has an item at this index, that item is rebound
                        ' instead of a new one being added.
                        If c.Items.Count = index Then
                            ' Argument must not be Nothing.
                            c.AddItem(True, r)
                        Else
                            c.DataBindItemAt(index, r)
                        End If
                    Next c

                    RaiseEvent RecordControlAdded(Me, index)
                    RaiseEvent DataChanged(Me, EventArgs.Empty)
                    Me.RaiseApplicationEvent(New ApplicationEventArgs(Me, _
                                                                      ApplicationEventArgs.EventTypes.DataChanged, _
                                                                      Nothing, _
                                                                      Nothing))

                Catch ex As Exception
                    If Not SuppressErrors Then
                        Throw New InvalidOperationException(RU.GetErrMsg(RU.ErrRes.CreateRecord), ex)
                    End If
                End Try
            End Sub


            '
            ' This method marks the record indexed by recordIndex for deletion.
            ' For the Data to be deleted, the Data must be updated by calling
            '   UpdateData.
            ' Any Repeater items that are visible will be turned into SingleControls
            '   to indicate to the user that the item will be deleted.
            ' Throws an InvalidOperationException if the row is already marked as Destroy.
            '
            Protected Overridable Function DeleteRecordControl(recordIndex As Integer) As IRecord
                ' Note: this method is not "atomic" -- if it should
                '  encounter errors it may throw and leave the internal state
                '  of the page partially modified.  For that case, the
                '  Developer must re-sync the page state before
                '  performing further operations.
                ' Further, when "SuppressErrors" is true, the method silently
                '  fails to make any changes but does not indicate a failure
                '  to the caller.

                If Not _DeletedRecords.Contains(recordIndex.ToString) Then
                    Try
                        ' Get the record data of the record indexed by RecordIndex.
                        Dim r As IRecord = CType(Records(recordIndex), IRecord)

                        _DeletedRecords.Add(recordIndex.ToString)
                        ' Marking the data current keeps the PreRender check from rebinding. A
                        ' rebind would go through SetLoadedRecordData, which clears
                        ' _DeletedRecords and would drop this mark before the save.
                        Me.IsDataCurrent = True

                        ' Next, we need to delete all the rendered UI items associated
                        '  with this Record.
                        Dim theRepeater As RecordRepeater
                        For Each theRepeater In Repeaters
                            If theRepeater.Items.Count > recordIndex Then
                                ' Each repeater's item at the same index is removed from the UI. A
                                ' repeater with fewer items is left alone.
                                theRepeater.Items(recordIndex).Destroy()
                            End If
                        Next

                        RaiseEvent RecordControlDeleted(Me, recordIndex)
                        RaiseEvent DataChanged(Me, EventArgs.Empty)
                        Me.RaiseApplicationEvent(New ApplicationEventArgs(Me, _
                                                                      ApplicationEventArgs.EventTypes.DataChanged, _
                                                                      Nothing, _
                                                                      Nothing))

                        Return r
                    Catch ex As Exception
                        If Not SuppressErrors Then
                            Dim errorStr As String = String.Format("Unable to delete record at index {0}.", _
                                                                   recordIndex)
                            Throw New InvalidOperationException(errorStr, ex)
                        End If
                    End Try
                End If

                Return Nothing
            End Function


            ''' <summary>
            ''' A new table instance is created from TableName on each call. Nothing is returned
            ''' when TableName is empty.
            ''' </summary>
            Public Overridable Function GetTable() As BaseTable Implements ITableSource.GetTable
                If (Len(Me.TableName) < 1) Then Return Nothing
                Return BaseTable.CreateInstance(Me.TableName)
            End Function


            '
            ' Raises the QueryChanged event.
            ' This has the effect of invalidating the Data loaded in the UI.
            '
            Protected Overridable Sub DataReader_QueryChanged(source As Object, args As EventArgs) Handles _DataReader.QueryChanged
                ' Any change to the reader's query makes the loaded rows stale, so they are
                ' reloaded before rendering.
                IsDataCurrent = False

                OnDataReaderChanged(EventArgs.Empty)
            End Sub 'DataReader_QueryChanged


            '
            ' We always want to renew our data reader at the beginning of a page request.
            '
            Protected Overridable Sub Page_Load_EnsureDataReader(sender As Object, e As EventArgs) Handles Me.Load
                Me.EnsureDataReader()
            End Sub 'Page_Load_EnsureDataReader

            '
            ' We want to ensure that this control's Data is up-to-date with its
            '   Data Reader before we render the page.  This event occurs very
            '   late in the page process, so any changes made at this point
            '   have a good chance of being saved.
            '
            Protected Overridable Sub Page_PreRender_EnsureDataCurrent(sender As Object, e As EventArgs) Handles Me.PreRender
                EnsureDataCurrent()
            End Sub 'Page_PreRender_EnsureDataCurrent

            '
            ' This event is process only when Viewstate is enabled. 
            ' Otherwise the connect event in the PreRenderComplete Application Event takes care of the PreRender event
            ' 
            Protected Overridable Sub Page_Init_HandlePagePreRenderEvent(sender As Object, e As EventArgs) Handles Me.Init
                ' With this handler and the control's own PreRender handler, EnsureDataCurrent can
                ' run twice. The second run does nothing once the first has loaded the data.
                AddHandler Me.Page.PreRender, AddressOf Page_PreRender_EnsureDataCurrent
            End Sub
            
            '
            ' Data binds this control.
            '
            Protected Sub EnsureDataCurrent()
                ' A stale flag, from a new reader, a query change or a page change, causes one
                ' rebind before rendering.
                If (Me.IsDataCurrent = False) Then
                    DataBind()
                End If
            End Sub 'EnsureDataCurrent

            ' Databinds the Record controls within this control to the Data.
            ' The Data is retrieved from the Data Reader.
            ' Never throws.  On exception, it will catch and display the error
            '  to the UI and cancel its processing without modifying the
            '  state of the page.
            Public overrides Sub DataBind()
                ' Try to databind the data to the UI.
                ' On error, show the Error to the User interface and silently fail.
                Try

                    Dim cancel As New System.ComponentModel.CancelEventArgs     'to pass to pre event bubbling (like confirm)
                    OnPreSetUIData(cancel)                                      'trigger pre event bubbling
                    If Not cancel.Cancel Then                                   'check if the pre events got canceled (in case of confirm provide an answer no)

                        'Only call DataBind on sub-controls ones, not nested calls
                        ' Can be called from outside Page or from within page events
                        ' corrected as - not earlier called 
                        If Not AlreadyCalledDataBind Then
                            AlreadyCalledDataBind = True
                            MyBase.DataBind()
                        End If
                        LoadData()
                        MyBase.DataBind()
                        OnPostSetUIData(EventArgs.Empty)                        'call post events bubbling

                    Else
                        ' A cancelled bind still leaves an empty list rather than Nothing, so
                        ' GetRecords does not start another bind.
                        If IsNothing(_Records) Then
                            ClearLoadedRecordData()
                        End If                    
                    End If

                Catch ex As Exception
                    ' Errors end up in a script alert and never leave DataBind.
                    MiscUtils.RegisterJScriptAlert(Me, Me.UniqueID & "UnableToLoadDataAlert", ex.Message)
                End Try
            End Sub 'DataBind


            ''' <summary>
            ''' Must stay in step with SaveDataToViewState: same keys, same order, and a Nothing
            ''' entry for each unsaved record. Positions matter because deletion marks and repeater
            ''' items are matched by index.
            ''' </summary>
            Private Sub LoadDataFromViewState()
                ' NOTE: This code must be in sync with protected method
                ' SaveDataToViewState(), below.

                '
                ' First, we re-inflate the _Records.  These are a set of
                '   Record data containers that are identified by their
                '   primary key (if a single key) or their complete list
                '   of fields (if they have a compound primary key).
                ' To rebuild the _Records, first we deserialize all the
                '   keys.  Then we retrieve these Records from the
                '   database by key.
                '
                Dim recordIDsStr As String = ViewStateUtils.GetString(Me.ViewState, "RecordIDs", Nothing)

                Dim t As BaseTable = Me.GetTable()

                If Len(recordIDsStr) > 0 _
                    AndAlso t.TableDefinition.IsHasDefaultKey _
                    Then

                    Dim keys() As KeyValue = KeyValue.DeserializeValues(recordIDsStr)

                    ' It is possible for some key values to be nothing.
                    '   This indicates a newly added Record which is not
                    '   yet saved in the database.
                    ' We will check for this and skip the DB lookup in
                    '   these cases.
                    Dim realKeys As ArrayList = ArrayUtils.RemoveNulls(keys)

                    ' Example: 120 non-null keys with a batch size of 50 are read in chunks of 50,
                    ' 50 and 20. The chunk results are cleared straight away, and the list is
                    ' built from the one-by-one reads further down. Any failure here is ignored.
                    Dim chunkSize As Integer = realKeys.Count()

                    If chunkSize > 0 Then
                        ' Instead of just using the default chunkSize, we need to
                        '   alter this if we need to grab an larger number of
                        '   records in order to page through the results.

                        ' This number determines the maximum chunk size of viewstate pages
                        Dim maxChunkSize As Integer = RecordViewstateLoadingMaxBatchSize

                        ' If the maxchunksize is smaller then the recordcount
                        ' Then the chunks are pageloader chunks
                        Try
                            Dim ldr() As KeyValue = Nothing
                            If maxChunkSize < chunkSize Then
                                ldr = CType(Array.CreateInstance(GetType(KeyValue), maxChunkSize), KeyValue())
                            End If

                            Dim fetchedCount As Integer
                            Dim i As Integer
                            For i = 0 To chunkSize - 1 Step maxChunkSize
                                ' Extract the subset of the key values to be processed
                                If (IsNothing(ldr) OrElse (i + ldr.Length > chunkSize)) Then
                                    ldr = CType(Array.CreateInstance(GetType(KeyValue), chunkSize - i), KeyValue())
                                End If
                                realKeys.CopyTo(i, ldr, 0, ldr.Length)

                                ' Read the object chunk
                                Dim chunkRecords As ArrayList = t.GetRecordList(ldr, Nothing, Nothing, 0, ldr.Length, fetchedCount)

                                ' Clean out the filled chunk, so it will not be used twice.
                                ' Note to be able to clean the array again first fill can not
                                ' be more then one page long
                                chunkRecords.Clear()
                            Next
                        Catch ex As Exception
                        End Try
                    End If

                    Dim dataReaderList As ArrayList = New ArrayList(keys.Length)

                    Dim key As KeyValue
                    For Each key In keys
                        Dim r As IRecord
                        ' A Nothing key is a new record that was never saved. It is recreated with
                        ' default values further down instead of being looked up.
                        If Not IsNothing(key) Then
                            Try
                                If t.TableDefinition.IsHasPrimaryKey Then
                                    r = CType(t, IPrimaryKeyTable).GetRecordData(key, False)
                                Else
                                    Dim arr As ArrayList = t.GetRecordList(key, Nothing, Nothing, 0, 1, 0)
                                    r = CType(arr(0), IRecord)
                                End If
                            Catch ex As Exception
                                ' For any exception, including the Record not found in the Database,
                                '   we will invalidate the Record.
                                ' If we allow the edited Record to be placed in _Records, then
                                '   the bound UI will appear to be filled out.  This is incorrect.
                                r = Nothing
                            End Try
                        Else
                            ' Check that the table is allowed to create new records
                            ' and handle the error appropriately.
                            Try
                                ' A new record is recreated only when the table allows record
                                ' creation. Otherwise its slot is kept as Nothing.
                                If Not t.TableDefinition.IsAllowsRecordCreation Then
                                    Throw New InvalidOperationException(RU.GetErrMsg_TableDoesNotAllowNewRecords(t.TableDefinition))
                                Else
                                    ' Create a new Record with the Default Values
                                    r = t.CreateRecord(Nothing)
                                End If
                            Catch ex As Exception
                                r = Nothing
                            End Try
                        End If

                        ' Nothing entries stay in the list so that record positions still match
                        ' repeater item indexes and the saved deletion indexes.
                        dataReaderList.Add(r)
                    Next

                    ' Finally, save the Records to this Record.
                    _Records = dataReaderList
                Else
                    _Records = New ArrayList(0)
                End If


                '
                ' Now, we need to build the list of records marked for deletion.
                '
                If _Records.Count > 0 Then
                    ' Deletion marks are rebuilt only when records were restored. Indexes that
                    ' won't parse or that are at or beyond the record count are dropped. Negative
                    ' ones are kept here but skipped when saving.
                    _DeletedRecords = New ArrayList(5)
                    Dim DeletedRecordsStr As String = ViewStateUtils.GetString(Me.ViewState, "DeletedRecords", Nothing)

                    If (Len(DeletedRecordsStr) > 0) Then
                        Dim deletedRecordList() As String = Split(DeletedRecordsStr, ",")
                        Dim deletedRecordItem As String
                        For Each deletedRecordItem In deletedRecordList
                            Try
                                Dim deletedRecordIndex As Integer = Integer.Parse(deletedRecordItem)
                                If deletedRecordIndex < _Records.Count Then
                                    _DeletedRecords.Add(deletedRecordItem)
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                End If
            End Sub


            ''' <summary>
            ''' Records are written as a key per position: the primary key when the table has one,
            ''' otherwise the default ID, and Nothing for a missing or unsaved record. Nothing is
            ''' written unless the table has a default key.
            ''' </summary>
            Private Sub SaveDataToViewState()
        		If(IsNothing(Me)) Then
                    Return
                End If
                
                ' NOTE: This code must be in sync with protected method
                ' LoadDataFromViewState(), above.
                Dim t As BaseTable = Me.GetTable()
                If Not IsNothing(t) Then
                    ' Save _Records to viewstate.
                    If t.TableDefinition.IsHasDefaultKey Then
                        If Not _Records Is Nothing Then
                            Dim returnArray As New ArrayList(_Records.Count)

                            Dim r As IRecord
                            For Each r In _Records
                                If IsNothing(r) Then
                                    returnArray.Add(Nothing)
                                ElseIf t.TableDefinition.IsHasPrimaryKey Then
                                    Dim pkr As IPrimaryKeyRecord = CType(r, IPrimaryKeyRecord)
                                    Dim kv As KeyValue = pkr.GetID()
                                    returnArray.Add(kv)
                                Else
                                    returnArray.Add(r.GetDefaultID())
                                End If
                            Next

                            Dim s() As KeyValue = CType(returnArray.ToArray(GetType(BaseClasses.Data.KeyValue)), BaseClasses.Data.KeyValue())
                            Dim serializedKeys As String = Nothing
                            If s.Length > 0 Then
                                serializedKeys = BaseClasses.Data.KeyValue.SerializeValues(s)
                            End If
                            ViewStateUtils.SaveItem(Me.ViewState, "RecordIDs", serializedKeys, Nothing)
                        End If

                        ' Save the RecordsMarkedForDeletion to the viewstate.
                        Dim itemValues As String = Nothing
                        If CollectionUtils.GetCount(_DeletedRecords) > 0 Then
                            ' Written as comma-separated indexes, for example "3,7", to match the
                            ' Split in LoadDataFromViewState.
                            itemValues = Join(_DeletedRecords.ToArray(), ",")
                        End If
                        ViewStateUtils.SaveItem(Me.ViewState, "DeletedRecords", itemValues, Nothing)
                    End If
                End If
            End Sub


            Private Sub LoadDataReaderFromViewState()
                If Not IsNothing(ViewState("DataReader")) Then _
                  _DataReader = ViewStateUtils.GetDataReader(Me.ViewState, "DataReader", Nothing)
            End Sub

            Private Sub SaveDataReaderToViewState()
                If Not IsNothing(_DataReader) Then
                    Dim returnValue As DataReader = _DataReader
                    _DataReader = Nothing
                    ViewStateUtils.SaveItem(Me.ViewState, "DataReader", returnValue, Nothing)
                    _DataReader = returnValue
                End If
            End Sub

            '
            ' This code triggers a Export with this Table's Data.
            '
            Protected Overridable Sub Export( _
              tableUtil As BaseTable, _
              filter As BaseFilter _
            )
                ' The whole filtered result is written as a CSV attachment named after the table,
                ' for example "Orders.csv".
                Dim Data As String = tableUtil.ExportRecordData(filter)
                NetUtils.WriteResponseAttachment(Me.Page.Response, tableUtil.TableDefinition.Name & ".csv", Data)
            End Sub

            '
            ' It is not useful to override SaveViewState or LoadViewState.
            ' Instead, we have implemented SaveDataToViewState and
            '   LoadDataFromViewState in order to save only the subset of
            '   the Page state which is required.  This is necessary to
            '   avoid being a resource hog.
            '
            Protected Overrides Sub LoadViewState(ByVal savedState As Object)
                ' The base state has to load first so the ViewState values read below are
                ' available.
                MyBase.LoadViewState(savedState)

                ' A failure here is shown as an alert, and any value not read yet keeps its
                ' current field value.
                Try
                    Me._EnableLoadData = ViewStateUtils.GetBoolean(Me.ViewState, "EnableLoadData", True)
                    Me._EnableSaveData = ViewStateUtils.GetBoolean(Me.ViewState, "EnableSaveData", True)

                    Me._AllowFiltering = ViewStateUtils.GetBoolean(Me.ViewState, "AllowFiltering", True)
                    Me._AllowPaging = ViewStateUtils.GetBoolean(Me.ViewState, "AllowPaging", True)
                    Me._AllowSorting = ViewStateUtils.GetBoolean(Me.ViewState, "AllowSorting", True)

                    Me._IsDataCurrent = ViewStateUtils.GetBoolean(Me.ViewState, "IsDataCurrent", True)

                    Me._SuppressErrors = ViewStateUtils.GetBoolean(Me.ViewState, "SuppressErrors", False)

                    Me._ParentIdField = ViewStateUtils.GetString(Me.ViewState, "ParentIdField", Nothing)

                    Me._ParentControlName = ViewStateUtils.GetString(Me.ViewState, "ParentControlName", Nothing)

                    Me._TableName = ViewStateUtils.GetString(Me.ViewState, "TableName", Nothing)

                    Me._CurrentPageIndex = ViewStateUtils.GetInt32(Me.ViewState, "CurrentPageIndex", BaseTable.MIN_PAGE_NUMBER)

                    Me._PageSize = ViewStateUtils.GetInt32(Me.ViewState, "PageSize", DEFAULT_PageSize)

                    ' Restore the total Record count before loading the data from the
                    '   viewstate so that the PageSize can be properly set to
                    '   LoadAll if required.
                    Me._TotalRecordCount = ViewStateUtils.GetInt32(Me.ViewState, "TotalRecordCount", 0)

                    Me._RecordViewstateLoadingMaxBatchSize = ViewStateUtils.GetInt32(Me.ViewState, "RecordViewstateLoadingMaxBatchSize", DEFAULT_RecordViewstateLoadingMaxBatchSize)

                    Me._DataReaderFilter = ViewStateUtils.GetString(Me.ViewState, "DataReaderFilter", Nothing)

                    Me._DataReaderSortBy = ViewStateUtils.GetString(Me.ViewState, "DataReaderSortBy", Nothing)

                    Me._DataReaderAlwaysSortBy = ViewStateUtils.GetString(Me.ViewState, "DataReaderAlwaysSortBy", Nothing)

                    Me._Consumers = ViewStateUtils.GetString(Me.ViewState, "Consumers", Nothing)

                    ' The reader is restored before the records, and EnsureDataReader never builds
                    ' one on a postback. If no reader is found here, OnLoadDataHelper creates it
                    ' at load time.
                    LoadDataReaderFromViewState()
                    LoadDataFromViewState()
                Catch ex As Exception
                    BaseClasses.Web.UI.BasePage.RegisterLoadViewStateExceptionAlert(Me, ex)
                End Try
            End Sub


            Protected Overrides Function SaveViewState() As Object
                ' With no table, none of the control's own state is saved, so on the next postback
                ' LoadViewState falls back to its defaults.
                If IsNothing(GetTable()) Then Return MyBase.SaveViewState()

                ' Each default passed here must equal the default LoadViewState uses for the same
                ' key, or a value equal to the default may be read back differently.
                ViewStateUtils.SaveItem(Me.ViewState, "EnableLoadData", _EnableLoadData, True)
                ViewStateUtils.SaveItem(Me.ViewState, "EnableSaveData", _EnableSaveData, True)

                ViewStateUtils.SaveItem(Me.ViewState, "AllowFiltering", _AllowFiltering, True)
                ViewStateUtils.SaveItem(Me.ViewState, "AllowPaging", _AllowPaging, True)
                ViewStateUtils.SaveItem(Me.ViewState, "AllowSorting", _AllowSorting, True)

                ViewStateUtils.SaveItem(Me.ViewState, "IsDataCurrent", _IsDataCurrent, True)

                ViewStateUtils.SaveItem(Me.ViewState, "SuppressErrors", _SuppressErrors, False)

                ViewStateUtils.SaveItem(Me.ViewState, "ParentIdField", _ParentIdField, Nothing)

                ViewStateUtils.SaveItem(Me.ViewState, "ParentControlName", _ParentControlName, Nothing)

                ViewStateUtils.SaveItem(Me.ViewState, "TableName", _TableName, Nothing)

                ViewStateUtils.SaveItem(Me.ViewState, "CurrentPageIndex", _CurrentPageIndex, BaseTable.MIN_PAGE_NUMBER)

                ViewStateUtils.SaveItem(Me.ViewState, "PageSize", _PageSize, DEFAULT_PageSize)

                ViewStateUtils.SaveItem(Me.ViewState, "TotalRecordCount", _TotalRecordCount, 0)

                ViewStateUtils.SaveItem(Me.ViewState, "RecordViewstateLoadingMaxBatchSize", _RecordViewstateLoadingMaxBatchSize, DEFAULT_RecordViewstateLoadingMaxBatchSize)

                ViewStateUtils.SaveItem(Me.ViewState, "DataReaderFilter", _DataReaderFilter, Nothing)

                ViewStateUtils.SaveItem(Me.ViewState, "DataReaderSortBy", _DataReaderSortBy, Nothing)

                ViewStateUtils.SaveItem(Me.ViewState, "DataReaderAlwaysSortBy", _DataReaderAlwaysSortBy, Nothing)

                ViewStateUtils.SaveItem(Me.ViewState, "Consumers", _Consumers, Nothing)

                ' Records and the reader are put into ViewState before the base state is
                ' serialized, so they are part of what is returned.
                SaveDataToViewState()
                SaveDataReaderToViewState()

                Return MyBase.SaveViewState()
            End Function

#End Region

#Region "Misc Methods and Event Handlers"

            '
            ' Returns the named URL param.  If the URL param is not present,
            '   then this triggers a model error.
            Public Function GetUrlParam(ByVal paramName As String) As String
                Return NetUtils.GetUrlParam(Me, paramName, True)
            End Function 'GetUrlParam


            '
            ' Returns the named URL param.  If the URL param is not present,
            '   and showAlertIfMissing is true then this triggers a model error.
            Public Function GetUrlParam(ByVal paramName As String, _
                                 ByVal showAlertIfMissing As Boolean) As String
                Return NetUtils.GetUrlParam(Me, paramName, showAlertIfMissing)
            End Function 'GetUrlParam


            ''' <summary>
            ''' whereStr is used as the SQL text of the filter and is added to the reader's filters
            ''' under filterName.
            ''' </summary>
            Public Sub AddFilter(ByVal filterName As String, ByVal whereStr As String)
                Dim andFilter As New SqlFilter(whereStr)
                Me.GetDataReader.GetFilter.AddFilter(filterName, andFilter)
            End Sub

            Public Sub RemoveFilter(ByVal filterName As String)
                Me.GetDataReader.GetFilter.RemoveFilter(filterName)
            End Sub

            Public Function GetFilter(ByVal filterName As String) As BaseFilter
                Return Me.GetDataReader.GetFilter.GetFilter(filterName)
            End Function

#End Region

#Region "Implementation of ITransactionalComponent"

            Event PreWriteDatabase(sender As Object, e As EventArgs) Implements ITransactionalComponent.PreWriteDatabase
            Public Overridable Sub OnPreWriteDatabase(e As EventArgs)
                RaiseEvent PreWriteDatabase(Me, e)
            End Sub

            Event PostWriteDatabase(sender As Object, e As EventArgs) Implements ITransactionalComponent.PostWriteDatabase
            Public Overridable Sub OnPostWriteDatabase(e As EventArgs)
                RaiseEvent PostWriteDatabase(Me, e)
            End Sub

            Event PreCommitTransaction(sender As Object, e As EventArgs) Implements ITransactionalComponent.PreCommitTransaction
            Public Overridable Sub OnPreCommitTransaction(e As EventArgs)
                RaiseEvent PreCommitTransaction(Me, e)
            End Sub

            Event PostCommitTransaction(sender As Object, e As EventArgs) Implements ITransactionalComponent.PostCommitTransaction
            Public Overridable Sub OnPostCommitTransaction(e As EventArgs)
                RaiseEvent PostCommitTransaction(Me, e)

                ' Do not want to reload record controls after Delete Record since Deleted record data is gone 
                DataBind()
            End Sub

            '
            ' This property is used to force the commit 
            ' This property is enhanced to be construed as "EnforceReSorting@Server" 
            ' if it is true jump straight to the server after an delte record postback
            ' override to change the default behavior
            Public Property ForceCommit() As Boolean Implements ITransactionalComponent.ForceCommit
                Get
                    Return _ForceCommit
                End Get
                Set(ByVal Value As Boolean)
                    _ForceCommit = Value
                End Set
            End Property
            Private _ForceCommit As Boolean = False

            ''' <summary>
            ''' Returns True when ForceCommit is set or any child record control asks to commit.
            ''' Each child must be a RecordControl, or the cast throws.
            ''' </summary>
            Public Function ShouldCommit() As Boolean Implements ITransactionalComponent.ShouldCommit
                If Me.ForceCommit Then Return True
                Dim rc As IRecordComponent
                For Each rc In MiscUtils.GetChildRecordComponents(Me)
                    If (CType(rc, RecordControl).ShouldCommit()) Then
                        Return True
                    End If
                Next
                Return False
            End Function
#End Region

End Class 'TableControl

End Namespace 'BaseClasses.Web.UI.WebControls
