#Region "Imports statements"

Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BaseClasses
Imports BaseClasses.Data
Imports BaseClasses.Data.SqlProvider
Imports BaseClasses.Utils
Imports BaseClasses.Utils.NetUtils
Imports BaseClasses.Web.UI
Imports BaseClasses.Web.UI.ViewState
Imports BaseClasses.Web.UI.WebControls
#End Region

Namespace BaseClasses.Web.UI.WebControls

' 
'This class is the base class for the RecordControl Control. It binds a single Record to the
'field value controls it contains, loads and saves the Record data, and keeps its settings
'in the ViewState between postbacks.
'
'The Record can be identified by one of the following properties:
'			- RecordId
'			- VirtualId
'			- UrlParam
'			- ParentIdField
'			- ParentIdFieldOfContainer
'			- ParentControlName
'If none of these properties is set, the Record is obtained from the container control.
' 
#Region "Class RecordControl"

<ToolboxData("<{0}:RecordControl runat=server></{0}:RecordControl>")> _
<PersistChildren(True)> _
<Designer("System.Web.UI.Design.ReadWriteControlDesigner, System.Design")> _
Public Class RecordControl
	Inherits Label
	Implements BaseClasses.IRecordComponent
	Implements BaseClasses.IRecordComponentContainer
	Implements BaseClasses.ITableSource
	Implements INamingContainer
    Implements BaseClasses.IDataUpdater
    Implements BaseClasses.ILoadsData
    Implements BaseClasses.ITransactionalComponent
    Implements BaseClasses.IRunsQuery
    Implements BaseClasses.IFilterable

#Region "Event Handlers"

#Region "PreSetUIData/PostSetUIData Events"

	' This event is raised immediately before the load data stage begins.
    Public Event PreSetUIData(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements BaseClasses.ILoadsData.PreSetUIData

	Protected Overridable Sub OnPreSetUIData(ByVal e As CancelEventArgs)
		RaiseEvent PreSetUIData(Me, e)
		
	End Sub

	' This event is raised immediately after the load data stage completes.
    Public Event PostSetUIData(ByVal sender As Object, ByVal e As System.EventArgs) Implements BaseClasses.ILoadsData.PostSetUIData

	Protected Overridable Sub OnPostSetUIData(ByVal e As EventArgs)		            
		RaiseEvent PostSetUIData(Me, e)
		        
	End Sub

#End Region 

#Region "PreGetUIData/PostGetUIData Events"

	' This event is raised immediately before the save data stage begins.
    Public Event PreGetUIData(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements BaseClasses.ILoadsData.PreGetUIData

	Protected Overridable Sub OnPreGetUIData(ByVal e As CancelEventArgs)
		RaiseEvent PreGetUIData(Me, e)
		
	End Sub

	' This event is raised immediately after the save data stage completes.
    Public Event PostGetUIData(ByVal sender As Object, ByVal e As System.EventArgs) Implements BaseClasses.ILoadsData.PostGetUIData

	Protected Overridable Sub OnPostGetUIData(ByVal e As EventArgs)				
		
		RaiseEvent PostGetUIData(Me, e)
	End Sub
#End Region

#End Region

#Region "Loading Data"
     
	''' <summary>
	''' Allows control over whether LoadData will enable the control to retrieve data itself.
	''' </summary>
	''' <remarks>This property is useful where more control is required over the loading of a 
	''' control's underlying data using the LoadData method. For example, it may be required to set
	''' a control's DataSource and other properties before actually loading the data itself.</remarks>
	<Bindable(True), Category("Behavior"), DefaultValue("True")> _
    Public Property EnableLoadData() As Boolean

		Get
			
			Return Me._EnableLoadData
		
		End Get
		Set (ByVal value As Boolean)
		
			Me._EnableLoadData = value
		
		End Set
	
	End Property
	Private _EnableLoadData As Boolean = True

	''' <summary>
	'''   Loads the control's data.</summary>
	''' <remarks>The base class for this method obtains the correct
	'''   record from the record source.</remarks>
    Public Overridable Overloads Sub LoadData()

		Me.LoadData(EventArgs.Empty)
		
	End Sub
    Public Overridable Overloads Sub LoadData(ByVal e As EventArgs)

		' With EnableLoadData off, nothing loads and IsRecordDataValid keeps its previous value.
		If Me.EnableLoadData Then
			Me.OnLoadData(e)
		End If
		
	End Sub

    ''' <summary>
    ''' Called when <see cref="LoadData"/> is executed.
    ''' </summary>
    ''' <remarks>
    ''' The <see cref="OnLoadData"/> method is called while <see cref="EnableLoadData"/> is set to <c>True</c>. 
    ''' Note that the <see cref="LoadData"/> method is called each time <see cref="Web.UI.WebControls.RecordControl.DataBind"/> () is invoked.
    ''' </remarks>
    ''' <example>The following example shows how to load data that should be set on the UI when loaded.
    ''' <code lang="VB">
    ''' Protected Overrides Sub OnLoadData(ByVal e As System.EventArgs)
    '''    MyBase.OnLoadData(e)
    '''    ProductsRecord = ProductView.GetRecord(5)
    ''' End Sub
    ''' </code>
    ''' </example>
    Protected Overridable Sub OnLoadData(ByVal e As EventArgs)
		
		Me.OnLoadDataHelper()
		
	End Sub
		

#End Region

#Region "Saving Data"

	''' <summary>
	''' Allows control over whether SaveData will enable the control to save the UI data
	''' modified in a Record to the data source.
	''' </summary>
	''' <value></value>
	''' <remarks>This property is useful for cases where a control's record should be updated manually.
	''' The <see cref="SaveData"/> method is not used to update a control's record while the 
	''' EnableSaveData property is set to False, allowing control over when the control's underlying
	''' record is updated.</remarks>
	<Bindable(True), Category("Behavior"), DefaultValue("True")> _
    Public Property EnableSaveData() As Boolean
         
		Get
			
			Return Me._EnableSaveData
		
		End Get
		Set (ByVal value As Boolean)
		
			Me._EnableSaveData = value
		
		End Set
		
	End Property
	Private _EnableSaveData As Boolean = True

    ''' <summary>
    '''   Saves the control's data.</summary>
    ''' <remarks>The base class for this method attempts to save the 
    '''   UI data to the record source. If successful, the RecordControl fires the 
    '''   <see cref="PostGetUIData"/> event.</remarks>
    Public Overloads Sub SaveData()
         
        Me.SaveData(EventArgs.Empty)
        
    End Sub
    ''' <summary>
    ''' This is the IDataUpdater entry point and runs the same checks and events as SaveData.
    ''' </summary>
    Private Sub SaveData_Handler() Implements BaseClasses.IDataUpdater.UpdateData
        Me.SaveData()
    End Sub
    Public Overloads Sub SaveData(ByVal e As EventArgs)
         
        If Me.EnableSaveData Then
            Dim args As New CancelEventArgs
            Me.OnPreGetUIData(args)
            If Not args.Cancel Then
                Me.OnSaveData(e)
                ' ForceCommit makes ShouldCommit return True even if no value changed.
                ' PostGetUIData is raised only if OnSaveData returned without an exception.
                Me.ForceCommit = True
                Me.OnPostGetUIData(System.EventArgs.Empty)
            End If
        End If
        
    End Sub

    ''' <summary>
    '''   Copies the data from the UI to the data record.</summary>
    ''' <param name="e">If e is an <see cref="ApplicationEventArgs"/> instance, the event arguments are passed to the 
    ''' UpdateData method.
    ''' </param>
    ''' <remarks>
    ''' The <see cref="OnSaveData"/> method is called when the <see cref="SaveData"/> method is invoked unless the 
    ''' <see cref="PreGetUIData"/> event was canceled. The <see cref="PostGetUIData"/> event is raised if the 
    ''' <see cref="OnSaveData"/> method returns without throwing an exception.
    ''' </remarks>
    Protected Overridable Sub OnSaveData(ByVal e As EventArgs)
            
        If TypeOf e Is ApplicationEventArgs Then
            Me.UpdateData(CType(e, ApplicationEventArgs))
        Else
            ' Without ApplicationEventArgs, UpdateData receives Nothing and the workflow-state
            ' arguments are not examined.
            Me.UpdateData(CType(Nothing, ApplicationEventArgs))
        End If
        
    End Sub

#End Region

#Region "Run Query"

#Region "PreRunQuery/PostRunQuery Events"

    ' This event is raised immediately before the RunQuery stage begins. Any query parameters can be accessed and modified here.
    Public Event PreRunQuery(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements BaseClasses.IRunsQuery.PreRunQuery

    Protected Overridable Sub OnPreRunQuery(ByVal e As CancelEventArgs)
        RaiseEvent PreRunQuery(Me, e)

    End Sub

    ' This event is raised immediately after the RunQuery stage completes.
    Public Event PostRunQuery(ByVal sender As Object, ByVal e As System.EventArgs) Implements BaseClasses.IRunsQuery.PostRunQuery

    Protected Overridable Sub OnPostRunQuery(ByVal e As EventArgs)
        RaiseEvent PostRunQuery(Me, e)

    End Sub

#End Region

#End Region

#Region "Applying Filters"

#Region "DataReaderCreated/DataReaderChanged Events"

    ' This event is raised when a DataReader is created for the first time.
    Public Event DataReaderCreated(ByVal sender As Object, ByVal e As System.EventArgs) Implements BaseClasses.IFilterable.DataReaderCreated

    Protected Overridable Sub OnDataReaderCreated(ByVal e As EventArgs)
        RaiseEvent DataReaderCreated(Me, e)

    End Sub

    ' This event is raised when the DataReader is changed, which can happen if the filter property is replaced.
    Public Event DataReaderChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements BaseClasses.IFilterable.DataReaderChanged

    Protected Overridable Sub OnDataReaderChanged(ByVal e As EventArgs)
        RaiseEvent DataReaderChanged(Me, e)

    End Sub

#End Region

    Protected WithEvents _DataReader As BaseClasses.Data.DataReader

    ''' <summary>
    ''' Returns a DataReader that is used for fetching data for the control. 
    ''' </summary>
    ''' <remarks> 
    ''' Changing properties on the DataReader (one that is returned by this method) changes the way Record data is fetched for this control.
    ''' For example, you can use the Filter, ColumnList, CompoundFilter properties to provide additional filtering facilities, returning 
    ''' just the columns you need.
    ''' <example> 
    ''' To fetch the record with a certain value of the ID column passed in the query parameters, we can do:
    ''' <code lang="VB">
    '''    Protected Overrides Sub OnLoadData(e As EventArgs)
    '''        Dim dataReader As BaseClasses.Data.DataReader = Me.GetDataReader
    '''        dataReader.Filter = New SqlBuilderColumnFilter(ProductView.ID, CInt(Me.GetUrlParam("ID")))
    '''    End Sub
    ''' </code>
    ''' </example>
    ''' </remarks>
    Public Overridable Function GetDataReader() As BaseClasses.Data.DataReader Implements BaseClasses.IFilterable.GetDataReader
        ' A reader is created whenever none exists. On a postback LoadViewState normally
        ' restores it from ViewState first.
        If IsNothing(_DataReader) Then
            _DataReader = New BaseClasses.Data.DataReader(Me.GetTable())
        End If

        Return _DataReader
    End Function

    Private Sub LoadDataReaderFromViewState()
        If Not IsNothing(Me.ViewState("DataReader")) Then
            _DataReader = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetDataReader(Me.ViewState, "DataReader", Nothing)
        End If
    End Sub

    Private Sub SaveDataReaderToViewState()
        If Not IsNothing(_DataReader) Then
            ' The field is cleared only while the reader is handed to ViewState and is put back
            ' afterwards, so the same reader stays in use for the rest of the request.
            Dim data As BaseClasses.Data.DataReader = _DataReader
            _DataReader = Nothing
            BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "DataReader", data, CType(Nothing, BaseClasses.Data.DataReader))
            _DataReader = data
        End If
    End Sub
#End Region

	Public Sub New()	
	
		Me.RenderContentsOnly = True
	
	End Sub
	Protected Sub RegisterEventConsumers()
	
		BaseClasses.Utils.MiscUtils.RegisterEventConsumers(Me, Me.Consumers, false)
	
	End Sub
	
    ''' <summary>
    ''' Override this event to handle application events directed to this record control.
    ''' </summary>
    ''' <param name="args">
    '''    Information specifying the event that occurred and providing the parameters that are
    '''    required to handle the event.
    ''' </param>
    ''' <remarks>When overridding this method, be sure to call the base class implementation at 
    ''' the end of your override code, to handle common events. </remarks>
    Public Overridable Sub OnApplicationEvent(ByVal args As ApplicationEventArgs) Implements BaseClasses.IEventConsumer.OnApplicationEvent
		
		Select Case args.EventType
		
            Case ApplicationEventArgs.EventTypes.UpdateData 'update the Record data with user's changes; rebind the UI to the Record
                Try
                    ' If the save fails, the transaction is rolled back. A failure during rollback
                    ' is ignored so the original exception is the one reported.
                    Try
                        Me.SaveData(args)
                    Catch ex As Exception
                        Try
                            CType(Me.Page, BaseClasses.Web.UI.BasePage).SystemUtils.RollBackTransaction()
                        Catch rollbackEx As Exception
                        End Try
                        Throw ex
                    End Try
                Catch ue As Exception
                    ' Clearing RedirectUrl keeps the page from navigating away after a failed
                    ' save. The error is shown as an alert and the UI is not rebound.
                    args.RedirectUrl = Nothing
                    RegisterUpdateDataExceptionAlert(Me, ue)
                    Exit Sub
                End Try
                ' Rebinding is skipped when a redirect is pending, since the page is about to
                ' leave.
                If Len(args.RedirectUrl) < 1 Then
                    Me.DataBind()
                End If
                
            Case ApplicationEventArgs.EventTypes.ResetData 'rebind the UI to (discard changes in) the Record
                Me.DataBind()

            Case ApplicationEventArgs.EventTypes.ExportData 'stream record field content as an HTTP response
                Dim fieldName As String = args.EventArgument
                Me.ExportFieldData(fieldName)

            Case ApplicationEventArgs.EventTypes.DeleteRecord 'delete the current record
                Dim rec As BaseClasses.IRecord = Me.GetRecordData(False)
                ' Delete is attempted only for tables with a primary key. Otherwise the event does
                ' nothing.
                If Not IsNothing(rec) AndAlso rec.TableAccess.TableDefinition.IsHasPrimaryKey Then
                    CType(rec, BaseClasses.IPrimaryKeyRecord).DeleteRecord()
                    ' ForceCommit is needed because a delete changes no field values, so
                    ' ShouldCommit would otherwise return False.
                    Me.ForceCommit = True
                    If Len(args.RedirectUrl) < 1 Then
                        ' Errors while rebinding the page after a delete are ignored. The delete
                        ' itself has already succeeded.
                        Try
                            CType(Me.Page, BaseClasses.Web.UI.BasePage).ReDataBind()
                        Catch
                        End Try
                    End If
                End If
        End Select
        
    End Sub
    Public Overridable Sub ModifyRedirectUrl(ByVal args As ApplicationEventArgs)
        If IsNothing(args) Then
            Exit Sub
        End If
        If IsNothing(args.RedirectUrl) Then
            GoTo SkipRecordControl
        End If
        ' See if there are any embedded record expression to evaluate
        ' e.g. If Me.RedirectUrl = "Page1.aspx?ID={Field1}" then
        ' replace {Field1} with the current Field1 value of the form
        ' We loop thru all the url token {xxx} looking for the "xxx" field
        If args.RedirectUrl.IndexOf("{"c) >= 0 Then
            Dim rec As BaseClasses.IRecord
            ' Positional tokens are renamed into field tokens first. For example, RedirectArgument
            ' "ProductID,Name" turns "{0}" into "{ProductID}" and "{1}" into "{Name}", which are
            ' then evaluated below.
            If Len(args.RedirectArgument) > 0 Then
                ' Support args.RedirectArgument where event arguments,
                ' which usually are stuffed in args.EventArgument, are stuffed
                ' in args.RedirectArgument
                Dim argList() As String = Split(args.RedirectArgument, ",")
                For i As Integer = 0 To argList.Length - 1
                    args.RedirectUrl = args.RedirectUrl.Replace("{" & i.ToString & "}", "{" & argList(i) & "}")
                Next
                ' The argument is cleared so the positional mapping is not applied a second time
                ' by the page.
                args.RedirectArgument = ""
            End If

            ' Limitation:
            '    A RecordControl in a TableControl cannot get recordData from
            '	 sibling controls.

            Select Case args.EventType
                ' An update evaluates tokens against the mutable record, so the URL sees the
                ' values just saved. Other events use the read-only record.
                Case ApplicationEventArgs.EventTypes.UpdateData
                    rec = GetRecordData(True)
                Case Else
                    rec = GetRecordData(False)
            End Select

            Dim expression As String
            expression = args.RedirectUrl
            Dim startPos, endPos As Integer
            Dim expr, exprOrg As String
            Dim value As Object
            Dim fieldExists, useField As Boolean
            Dim controlPrefix As String
            While expression.IndexOf("{"c) >= 0 And _
                    expression.IndexOf("}"c) > 0 And _
                    expression.IndexOf("{"c) < (expression.IndexOf("}"c))
                startPos = expression.IndexOf("{"c)
                endPos = expression.IndexOf("}"c)
                expr = expression.Substring(startPos + 1, (endPos - startPos - 1))
                exprOrg = expr
                ' The scan moves past each token, while the replacement below works on the whole
                ' URL. Every occurrence of a repeated token is therefore replaced at once.
                expression = expression.Substring(endPos + 1)
                fieldExists = False
                useField = False
                value = Nothing
                ' A prefix before the first colon names the control that owns the token, as in
                ' "OtherControl:Field". Only tokens prefixed with this control's ID, or carrying
                ' no control prefix, are resolved here.
                If expr.IndexOf(":") > 0 Then
                    controlPrefix = expr.Substring(0, expr.IndexOf(":"))
                Else
                    controlPrefix = Nothing
                End If
                If Not IsNothing(controlPrefix) AndAlso controlPrefix.Length > 0 _
                        AndAlso BaseClasses.Utils.StringUtils.InvariantLCase(controlPrefix) <> BaseClasses.Utils.StringUtils.InvariantLCase("NoUrlEncode") _
                        AndAlso Not BaseClasses.Data.BaseRecord.IsKnownExpressionPrefix(controlPrefix) Then
                    ' this token belongs to another field or recordControl.
                    If controlPrefix = Me.ID Then
                        ' Remove the control name from the field
                        useField = True
                        expr = expr.Substring(expr.IndexOf(":") + 1)
                    Else
                        ' token is possibly used by another control in the TableControlRow
                        ' so we shouldn't reset the token.
                        fieldExists = True
                    End If
                End If

                ' This section executes if we've determine this field belongs to the current RecordControl
                If Not fieldExists Then
                    Dim encodeUrl As Boolean
                    encodeUrl = True
                    'check for exclusion directive
                    If BaseClasses.Utils.StringUtils.InvariantLCase(expr).StartsWith(BaseClasses.Utils.StringUtils.InvariantLCase("NoUrlEncode:")) Then
                        encodeUrl = False
                        expr = expr.Substring("NoUrlEncode:".Length)
                    End If
                    Try
                        ' Get the field value.
                        If Not IsNothing(rec) Then
                            value = rec.EvaluateExpression(expr)
                        End If
                    Catch e1 As Exception ' skip invalid expression
                    End Try
                    If Not IsNothing(value) Then value = value.ToString()
                    If IsNothing(value) Then
                        ' Do not modify RedirectURL if token not updated.
                        ' because we do not have the correct record.
                        ' The expression cannot be evaluated because the where
                        ' clause does not return a record. So any token 
                        ' embedded in the URL cannot be resolved.
                        If useField Then
                            value = String.Empty
                        Else
                            Exit Sub
                        End If
                    End If
                    If (encodeUrl) Then
                        ' Values are URL-encoded by default so field contents cannot break the
                        ' query string. A Nothing result becomes an empty string.
                        value = HttpUtility.UrlEncode(DirectCast(value, String))
                        If (IsNothing(value)) Then
                            value = String.Empty
                        End If
                    End If
                    ' Replace the token with the desired value.
                    args.RedirectUrl = args.RedirectUrl.Replace("{" & exprOrg & "}", DirectCast(value, String))
                End If
            End While ' repeat until all expression {xxx} are evaluated
        End If
SkipRecordControl:
        ' Tokens still present are handed to the page, which can resolve tokens belonging to other
        ' controls.
        If Not IsNothing(args.RedirectUrl) AndAlso args.RedirectUrl.IndexOf("{"c) >= 0 Then
            CType(Me.Page, BasePage).ModifyRedirectUrl(args)
        End If
	End Sub
	
    ''' <summary>
    ''' Indicates whether the record data represented by the control is loaded and valid.
    ''' </summary>
    ''' <remarks> 
    ''' The IsRecordDataValid property is set to True when LoadData finds the Record of the control.
    ''' </remarks>
    <Browsable(False)> _
	Public Property IsRecordDataValid() As Boolean
	
		Get
			
			Return Me._IsRecordDataValid
		
		End Get
		Set (ByVal value As Boolean)
		
			Me._IsRecordDataValid = value
		
		End Set
	
	End Property
	Private _IsRecordDataValid As Boolean = False


	' SuppressErrors should be turned off if the developer wants the control to allow errors. This property prevents the control from bubbling up any error that it generates.
    ''' <summary>
    ''' Allows the control to silently ignore many initialization and binding errors.
    ''' </summary>
    ''' <value>
    ''' Set to False to allow the control to return error messages.
    ''' </value>
    <Description("Allows the control to silently ignore many initialization and binding errors."), Category("Behavior"), DefaultValue(True)> _
    Public Property SuppressErrors() As Boolean

        Get

            Return Me._SuppressErrors

        End Get
        Set(ByVal value As Boolean)

            Me._SuppressErrors = value

        End Set

    End Property
	Private _SuppressErrors As Boolean = True
	

	' This property is used to determine if the Record Control is bound to a specific Record.  
	' In this mode the Record Control can be used alone or foreach iteration within a Table Control.
	' If this property is set to False, than the Record Control will try to find its container to determine the 
	' appropriate record to bind to.
    ''' <summary>
    ''' Specifies whether the control gets the Record directly or from a container.
    ''' </summary>
    <Category("Data"), Description("Specifies whether the control gets the Record directly or from a container."), DefaultValue(False)> _
    Public Property StandAlone() As Boolean
        Get
            Return Me._StandAlone

        End Get
        Set(ByVal Value As Boolean)
            ' Changing the mode invalidates the loaded record, because the record source changes.
            Me.IsRecordDataValid = False
            Me._StandAlone = Value

        End Set

    End Property
	Private _StandAlone As Boolean = False
	
	Private Property AlreadyCalledDataBind() As Boolean
		
		Get
			
			Return Me._AlreadyCalledDataBind
		
		End Get
		
		Set (ByVal Value As Boolean)
		
			Me._AlreadyCalledDataBind = Value
		
		End Set
	
	End Property
	Private _AlreadyCalledDataBind As Boolean = False

    Private RecordSource As BaseClasses.IRecordComponentContainer
    Private TableSource As BaseClasses.ITableSource
    Private RecordComponentContainer As BaseClasses.IRecordComponentContainer
    Private _Table As BaseClasses.Data.BaseTable

    ''' <summary>
    ''' Provides access to the data that was read, possibly for comparison, using LoadData method.
    ''' </summary>
    ''' <returns></returns>
    ''' <value></value>
    Protected Property ReadOnlyRecord() As BaseClasses.IRecord
		
		Get
			
			Return Me._ReadOnlyRecord
		
		End Get
		
		Set(ByVal Value As BaseClasses.IRecord)
			
			Me._ReadOnlyRecord = Value
			
			If (IsNothing(Value)) Then
			End If
			
		End Set
	
	End Property
	Private _ReadOnlyRecord As BaseClasses.IRecord

    ''' <summary>
    ''' Stores a record with user-modifiable data for saving.
    ''' </summary>
    ''' <remarks>An Application Programmer can modify the data in a Record to be saved back to the database.
    ''' </remarks>
    Protected Property MutableRecord() As BaseClasses.IRecord
		
		Get
			
			Return Me._MutableRecord
		
		End Get
		
		Set(ByVal Value As BaseClasses.IRecord)
			
			Me._MutableRecord = Value
			
		End Set
	
	End Property
    Private _MutableRecord As BaseClasses.IRecord

    ''' <summary>
    ''' Stores the table of a record read with the last DataBind() method call.
    ''' </summary>
    Protected ReadOnly Property DataBoundRecordTable() As BaseClasses.ITable
        Get
            Return Me._DataBoundRecordTable
        End Get
    End Property

    ''' <summary>
    ''' Stores the ID of a record that was read with the last DataBind() method call.
    ''' </summary>
    Protected ReadOnly Property DataBoundRecordId() As BaseClasses.Data.KeyValue
        Get
            Return Me._DataBoundRecordId
        End Get
    End Property

    ''' <summary>
    ''' Stores the checksum of a record that was read with the last DataBind() method call.
    ''' </summary>
    Protected ReadOnly Property DataBoundRecordCheckSum() As CheckSumValue
        Get
            Return Me._DataBoundRecordCheckSum
        End Get
    End Property

    ''' <summary>
    ''' All three values are cleared first so that, for Nothing, no stale ID or checksum from an
    ''' earlier bind survives.
    ''' </summary>
    Protected Overridable Sub SetDataBoundRecordInfo(ByVal r As BaseClasses.IRecord)
        Me._DataBoundRecordTable = Nothing
        Me._DataBoundRecordId = Nothing
        Me._DataBoundRecordCheckSum = Nothing

        If IsNothing(r) Then
            Return
        End If

        Me._DataBoundRecordTable = r.TableAccess

        ' The ID comes from the primary key when there is one, otherwise from the table's default
        ' key. Tables with neither keep no ID.
        If TypeOf r Is IPrimaryKeyRecord Then
            Dim pk As IPrimaryKeyRecord = CType(r, BaseClasses.IPrimaryKeyRecord)
            Dim id As Data.KeyValue = pk.GetID()
            Me._DataBoundRecordId = id
        ElseIf r.TableAccess.TableDefinition.IsHasDefaultKey Then
            Dim id As Data.KeyValue = r.GetDefaultID()
            Me._DataBoundRecordId = id
        End If

        ' A checksum is stored only for records that support one. Without it, ValidateCheckSum
        ' skips the concurrency check.
        If TypeOf r Is ICheckSumRecord Then
            Dim cr As ICheckSumRecord = CType(r, BaseClasses.ICheckSumRecord)
            Dim cs As CheckSumValue = cr.GetCheckSumValue
            Me._DataBoundRecordCheckSum = cs
        End If

    End Sub
    Private _DataBoundRecordTable As ITable
    Private _DataBoundRecordId As Data.KeyValue
    Private _DataBoundRecordCheckSum As CheckSumValue


    ''' <summary>
    ''' The ID of a Record to bind to.
    ''' </summary>
    ''' <remarks>
    ''' For a Record in this RecordControl's Table to be fetched, this should be set to the Record's 
    ''' primary key. If this is not the case, leave this blank and set <see cref="ParentIdField"/> instead.
    ''' </remarks>
    <Description("The ID of a Record to bind to."), Category("Data")> _
   Public Property RecordId() As String
		
		Get
			
			Return Me._RecordId
		
		End Get
		
		Set(ByVal Value As String)
			
			' A blank ID is stored as Nothing, so blank and unset are treated alike.
			If Len(Value) < 1 Then
				
				Value = Nothing
			
			End If

            Me.IsRecordDataValid = False

            ' A record ID makes the control fetch the record itself instead of asking its
            ' container.
            If Not IsNothing(Value) AndAlso (Value <> "") Then

                Me.StandAlone = True

            End If
			
			Me._RecordId = Value
			
		End Set
	
	End Property
	Private _RecordId As String

    ''' <summary>
    ''' The temporary ID used to identify a new Record until it is saved/committed.
    ''' </summary>
    ''' <remarks>
    ''' It is only necessary for a new Record when <see cref="RecordId"/> is missing or invalid 
    ''' (e.g.not available yet).</remarks>
    <Description("The temporary ID used to identify a new Record until it is saved/committed."), Category("Data")> _
    Public Property VirtualId() As String
		
		Get
			
			Return Me._VirtualId
		
		End Get
		
		Set(ByVal Value As String)
			
			If Len(Value) < 1 Then
				
				Value = Nothing
			
			End If

            Me.IsRecordDataValid = False

            If Len(Value) > 0 Then
                Me.StandAlone = True
            End If

            Me._VirtualId = Value
			
		End Set
	
	End Property
	Private _VirtualId As String


    ''' <summary>
    ''' The Index of a Record to bind to in a TableControl.
    ''' </summary>
    <Description("The Index of a Record to bind to in a TableControl."), Category("Data")> _
     Public Property RecordIndex() As String

        Get

            Return Me._RecordIndex

        End Get

        Set(ByVal Value As String)

            If Len(Value) < 1 Then

                Value = Nothing

            End If

            Me.IsRecordDataValid = False

            Me._RecordIndex = Value

        End Set

    End Property
    Private _RecordIndex As String

    ''' <summary>
    ''' The URL parameter that specifies the ID of a Record to bind to.
    ''' </summary>
    ''' <value>Enter the name of any argument in the page's QueryString.</value>
    ''' <remarks>
    ''' Specify the argument name (like "<c>EmployeeID</c>"), not the value. 
    '''   For example, if the URL in a page is "<c>Page2.aspx?<b>EmployeeID</b>=3</c>", 
    '''   <i>Enter "EmployeeID"</i> here, not 3.
    '''    <p>For more information, see <a href="http://support.microsoft.com/kb/Q306437/ ">the article 
    '''   pertaining to this topic from Microsoft</a>.</p></remarks>
    <Category("Data"), Description("The URL parameter that specifies the ID of a Record to bind to.")> _
    Public Property UrlParam() As String

        Get

            Return Me._UrlParam

        End Get

        Set(ByVal Value As String)

            If Len(Value) < 1 Then

                Value = Nothing

            End If

            Me.IsRecordDataValid = False

            ' UrlParam and ParentIdFieldOfContainer exclude each other. Setting the URL parameter
            ' clears the container link.
            If Len(Value) > 0 Then
                'When UrlParam is set to an URl Parameter it cannot be set to a Parent Id Field.
                Me._StandAlone = True
                Me._ParentIdFieldOfContainer = Nothing
            End If

            Me._UrlParam = Value

        End Set

    End Property
	Private _UrlParam As String

    ''' <summary>
    ''' The Name of a ForeignKey in this control's Table that represents this control's Record's parent Record.
    ''' </summary>
    ''' <remarks>One to one relationship is usually implemented using this property.
    ''' </remarks>
    <Description("The Name of a ForeignKey in this control's Table that represents this control's Record's parent Record."), Category("Data")> _
    Public Property ParentIdField() As String
        Get
            Return Me._ParentIdField
        End Get
        Set(ByVal value As String)
            If Len(value) < 1 Then
                value = Nothing
            End If
            'When ParentIdField is set to an foreign key it cannot be set to an UrlParam.
            If Len(value) > 0 Then
                Me._StandAlone = False
                Me._UrlParam = Nothing
            End If
            Me._ParentIdField = value
        End Set
    End Property
	Private _ParentIdField As String
	
    ''' <summary>
    ''' The Name of a ForeignKey in this control's container's Table that represents the container's
    ''' Record's parent Record.
    ''' </summary>
    ''' <remarks>Use this property to link two RecordControls each having records in a master-child table relationships.
    ''' </remarks>
    <Description("The Name of a ForeignKey in this control's container's Table that represents the container's Record's parent Record."), Category("Data")> _
   Public Property ParentIdFieldOfContainer() As String
        Get
            Return Me._ParentIdFieldOfContainer
        End Get
        Set(ByVal Value As String)

            'When ParentIdFieldOfContainer is set it cannot be set to an UrlParam.
            If Len(Value) > 0 Then
                Me._StandAlone = False
                Me._UrlParam = Nothing
            End If
            Me._ParentIdFieldOfContainer = Value
        End Set
	End Property
	Private _ParentIdFieldOfContainer As String
	
    ''' <summary>
    ''' The Name of a parent in this control's Table that represents this control's Records' common parent Record.
    ''' </summary>
    ''' <remarks>The named control is searched among the siblings of this control, and then in the page.
    ''' </remarks>
    <Description("The Name of a parent in this control's Table that represents this control's Records' common parent Record."), Category("Data")> _
    Public Property ParentControlName() As String
        Get
            Return Me._ParentControlName
        End Get
        Set(ByVal Value As String)

            If Len(Value) < 1 Then
                Value = Nothing
            End If
            'When set to a parent control it cannot be set to an UrlParam.
            If Len(Value) > 0 Then
                Me._StandAlone = False
                Me._UrlParam = Nothing
            End If
            Me._ParentControlName = Value
        End Set
	End Property
	Private _ParentControlName As String

    ''' <summary>
    ''' The qualified TypeName of the ITable class for this control's Record.
    ''' </summary>
    ''' <remarks>Together with <see cref="ParentIdField">ParentId</see>, this can be used to reference 
    ''' a Record in a Table without having to specify the <see cref="RecordId">RecordId</see> 
    ''' explicitly.</remarks>
    <Description("The qualified TypeName of the ITable class for this control's Record."), Category("Data")> _
    Public Property TableName() As String
		Get
			Return Me._TableName
		End Get
		Set(ByVal Value As String)
            Me.IsRecordDataValid = False
            Me._TableName = Value
		End Set
	End Property
	Private _TableName As String

	' The list of other controls that contain RowSelectorEvents that this control should consume.
    <Category("Behavior"), Bindable(True), DefaultValue("")> _
     Public Property Consumers() As String
		Get
			Return Me._Consumers
		End Get
		Set(ByVal Value As String)
			Me._Consumers = Value
		End Set
	End Property
	Private _Consumers As String
 

    ''' <summary>
    ''' Runs the lookup that decides IsRecordDataValid and records the bound ID, table and checksum
    ''' used later for the concurrency check.
    ''' </summary>
    Private Sub OnLoadDataHelper()
        ' Clearing cached sources and records first keeps an earlier load's records from being
        ' reused.
        Me.InitializeDataSources()

        Dim foundRecord As BaseClasses.IRecord
        Try
            Dim args As New CancelEventArgs()
            OnPreRunQuery(args)
            ' A canceled PreRunQuery leaves foundRecord empty, so the bound ID and checksum are
            ' cleared.
            If args.Cancel = False Then
                foundRecord = Me.GetRecordData(False)
                Me.IsRecordDataValid = Not IsNothing(foundRecord)
                OnPostRunQuery(Nothing)
            End If
        Catch ex As Exception
            Me.IsRecordDataValid = False
        End Try
        If Me.IsRecordDataValid Then
            SetDataBoundRecordInfo(foundRecord)
        Else
            SetDataBoundRecordInfo(Nothing)
        End If

    End Sub
	
	Private Sub InitializeDataSources()
	
		'Since the Data sources may be cached in the view state, 
		'and caching is no longer required, initialize these to ensure
		'that we always re-generate them from the database.
		
		Me.RecordComponentContainer = Nothing
		Me.RecordSource = Nothing
		Me.TableSource = Nothing
		Me._Table = Nothing
		Me.ReadOnlyRecord = Nothing
		Me.MutableRecord = Nothing
	
	End Sub

    ''' <summary>
    ''' This member is supported by the Visual Studio Data Wizard and should not be called in your code.
    ''' </summary>
    <Obsolete("This member will be removed from future versions. Use/override the SaveData/OnSaveData methods instead.")> _
  Public Overridable Sub UpdateData()
        ' Goes through the IDataUpdater path, so SaveData runs with its enable flag and events.
        CType(Me, BaseClasses.IDataUpdater).UpdateData()
    End Sub


    ''' <summary>
    ''' Copies the data from the UI to the data record.  (Note: to maintain scalability, do not copy the 
    ''' data from the UI unless this method is called like in a Page.ValidatedPageEvent, etc.)
    ''' </summary>
    ''' <param name="eventArguments">Tells you what event triggered this UpdateData to be invoked.</param>
    Protected Overridable Sub UpdateData(ByVal eventArguments As ApplicationEventArgs)

        Dim updateRec As BaseClasses.IRecord
        updateRec = Me.GetRecordData(True)
        ' No record to update is reported with the record-deleted concurrency message, not a
        ' generic error.
        If IsNothing(updateRec) Then
            Throw New InvalidOperationException(BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.UiConcurrency_RecordDeleted))
        End If

        ' The checksum is compared before any field value is copied. A changed row aborts the save
        ' with a concurrency error and leaves the record untouched.
        If Not Me.ValidateCheckSum() Then
            Throw New InvalidOperationException(BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.UiConcurrency))
        End If

        ' With SuppressErrors off, the save is refused unless LoadData found the record.
        If Me.SuppressErrors OrElse Me.IsRecordDataValid Then

            ' relies on fact that UpdateData is called on the child control before it is called on the parent
            Dim ct As System.Web.UI.Control
            ' Child controls copy their UI values into the record before the parent and container
            ' links are set, so those links work on the user's edited values.
            For Each ct In Me.Controls
                MiscUtils.UpdateDataHelper(ct)
            Next ct


            If Len(ParentIdField) > 0 Then
                ' This returns the same cached MutableRecord as updateRec, because the write
                ' lookup above filled the cache.
                Dim updateChildRec As BaseClasses.IRecord = GetRecordData(True)
                If Not IsNothing(updateChildRec) Then
                    If updateChildRec.IsReadOnly Then
                        GoTo SkipParentUpdates
                    End If

                    Dim parentRecordSource As IRecordSource = GetParentRecordSource()
                    Dim parentRecord As IPrimaryKeyRecord = CType(parentRecordSource.GetRecordData(True), BaseClasses.IPrimaryKeyRecord)
                    Dim clientFk As Data.ForeignKey = updateChildRec.TableAccess.TableDefinition.GetForeignKeyByKeyName(ParentIdField)
                    ' The parent already has a key, so it is copied into the child's foreign key
                    ' immediately.
                    If Not IsNothing(parentRecord.GetID()) Then
                        Dim pkValue As Data.KeyValue
                        pkValue = Data.KeyValue.CreateParentKeyValueFromChildKey(clientFk, parentRecord)
                        updateChildRec.SetValue(pkValue, clientFk)
                    ElseIf TypeOf updateRec Is BaseClasses.ICacheableRecord AndAlso TypeOf parentRecord Is BaseClasses.ICacheableRecord Then
                        CType(parentRecord, BaseClasses.ICacheableRecord).IsAutoSaveEnabled = True
                        CType(updateRec, BaseClasses.ICacheableRecord).IsAutoSaveEnabled = True
                        ' Make sure parent is saved before child row.
                        Dim trans As SqlTransaction = SqlTransaction.GetExistingTransaction()
                        Dim rdm As Data.RecordDependencyManager = trans.GetRecordDependencyManager()
                        rdm.CreateSaveOtherRecordFirstDependency(parentRecord, updateRec, True)
                        rdm.CreateUpdateForeignKeyValueDependency(updateRec, clientFk, parentRecord, False)
                    Else
                        ' The parent is created at once so its key exists before it is copied into
                        ' the child's foreign key.
                        parentRecord.Create()
                        Dim pkValue As Data.KeyValue
                        pkValue = Data.KeyValue.CreateParentKeyValueFromChildKey(clientFk, parentRecord)
                        updateChildRec.SetValue(pkValue, clientFk)
                    End If
                End If
            End If
SkipParentUpdates:
            ' Relies on the fact that UpdateData is called on the Record Control (child) 
            ' before it is called on the Container (Table Control Row, parent). So the 
            ' container should use the mutable record written by each of its child controls
            If Not IsNothing(eventArguments) AndAlso Not IsNothing(eventArguments.EventArgument) Then
                ' The argument is matched case-insensitively. "prev"/"previous" and
                ' "error"/"exception" are aliases for the same state.
                Select Case BaseClasses.Utils.StringUtils.InvariantLCase(eventArguments.EventArgument)
                    Case "gotoworkflowstate:next"
                        ' If user clicked on a Workflow State button, get the argument
                        ' and set the calling Record's WorkflowState to the new workflow state.
                        Me.SetRecordWorkflowState(BaseWorkflow.WorkflowState.STATE_NEXT)
                    Case "gotoworkflowstate:prev", "gotoworkflowstate:previous"
                        Me.SetRecordWorkflowState(BaseWorkflow.WorkflowState.STATE_PREVIOUS)
                    Case "gotoworkflowstate:error", "gotoworkflowstate:exception"
                        Me.SetRecordWorkflowState(BaseWorkflow.WorkflowState.STATE_EXCEPTION)
                End Select
            End If
            ' Only new records are created here. Records that support auto-save are flagged and
            ' saved with the transaction, while others are inserted immediately. The record is put
            ' into the transaction's cache: a table control's added row was made before the
            ' transaction began, and only cached records are written when it commits.
            If Me.IsCreateMode() Then
                If TypeOf updateRec Is BaseClasses.ICacheableRecord Then
                    CType(updateRec, BaseClasses.ICacheableRecord).IsAutoSaveEnabled = True
                    SqlTransaction.GetExistingTransaction().CacheRecord(CType(updateRec, BaseClasses.ICacheableRecord), False)
                Else
                    updateRec.Create()
                End If
            End If
            ' This is the reverse link: the container's record holds a foreign key to this record.
            ' This record must be saved first, and the container's foreign key is filled from it
            ' during the save.
            If Len(Me.ParentIdFieldOfContainer) > 0 Then
                Dim recordSource As BaseClasses.IRecordSource = BaseClasses.Utils.MiscUtils.GetRecordSource(Me.BindingHierarchyParent, True, Nothing)
                Dim recordSourceMutableRecord As BaseClasses.IRecord = recordSource.GetRecordData(True)
                If IsNothing(recordSourceMutableRecord) Then
                    GoTo SkipOuterUpdates
                End If
                If recordSourceMutableRecord.IsReadOnly Then
                    GoTo SkipOuterUpdates
                End If

                Dim fkey As ForeignKey = recordSourceMutableRecord.TableAccess.TableDefinition.GetForeignKeyByKeyName(Me.ParentIdFieldOfContainer)
                ' A missing foreign key is skipped silently under SuppressErrors and reported as
                ' an error otherwise.
                If Not IsNothing(fkey) Then
                    ' Make sure child is saved before parent row.
                    Dim trans As SqlTransaction = SqlTransaction.GetExistingTransaction()
                    Dim rdm As Data.RecordDependencyManager = trans.GetRecordDependencyManager()
                    rdm.CreateSaveOtherRecordFirstDependency(updateRec, recordSourceMutableRecord, True)

                    ' Make sure FK value is updated during save.
                    rdm.CreateUpdateForeignKeyValueDependency(recordSourceMutableRecord, fkey, updateRec, False)
                ElseIf Me.SuppressErrors = True Then
                    GoTo SkipOuterUpdates
                Else
                    Throw New Exception(BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.UiUpdate_ContainerFK))
                End If
            End If
SkipOuterUpdates:
        Else
            Throw New Exception(BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.UiUpdate_InvalidRecordData))
        End If

    End Sub
	
	' Determines if the current record is in Create mode.
	Protected Overridable Function IsCreateMode() As Boolean
	
		' The routine returns true if the MutableRecord exists and can be created in the database.
		' we also verify that the the Control is in StandAlone mode or, if it is not in standalone
		' mode and got it MutableRecord from the container, then 
		' that MutableRecord is different from the Container's MutableRecord.
		' If so, then this record is a "new" record.
				
		If Not Me.StandAlone Then
			
			' The record is new only if it is not the container's own mutable record. If it is the
			' same object, the container creates it.
			If IsNothing(Me.RecordSource) Then
				
				Me.RecordSource = Me.GetRecordSource()
			
			End If				
				
			If Not IsNothing(Me.RecordSource) Then
				If Not (Me.RecordSource Is Me) Then
					If TypeOf Me.RecordSource Is BaseClasses.IRecordComponent Then
						Dim rc As BaseClasses.IRecordComponent = CType(Me.RecordSource, BaseClasses.IRecordComponent)
                        If rc.GetRecordData(True) Is Me.MutableRecord Then
                            Return False
                        End If
					End If
				End If				
			End If
                
		End If
		
		
		If IsNothing(Me.MutableRecord) Then
			Return False
		End If		
		
		If Not Me.MutableRecord.TableAccess.TableDefinition.IsAllowsRecordCreation Then
			Return False
		End If
		
		' A record that already exists in the database is never created again.
		If Me.MutableRecord.IsCreated Then 'record exists in database 
			Return False
		End If	
		
		Return True
				
	End Function ' end of IsCreateMode function definition
	
	Protected Overridable Sub FieldControlPreSetUIDataEventHandler(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs)
		
		Dim fieldValueComponent As BaseClasses.IFieldValueComponent = CType(sender, BaseClasses.IFieldValueComponent)
		FieldControlPreSetUIData(fieldValueComponent, e)
	
	End Sub
	
	Private Sub FieldControlPreSetUIDataEventHandler1(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements BaseClasses.IFieldValueComponentContainer.PreSetUIDataEventHandler

		Me.FieldControlPreSetUIDataEventHandler(sender, e)
	
	End Sub
	
	Protected Overridable Sub FieldControlPostSetUIDataEventHandler(ByVal sender As System.Object, ByVal e As System.EventArgs)
		
		Dim fieldValueComponent As BaseClasses.IFieldValueComponent = CType(sender, BaseClasses.IFieldValueComponent)
		FieldControlPostSetUIData(fieldValueComponent, e)
	
	End Sub
	
	Private Sub FieldControlPostSetUIDataEventHandler1(ByVal sender As System.Object, ByVal e As System.EventArgs) Implements BaseClasses.IFieldValueComponentContainer.PostSetUIDataEventHandler
	
		Me.FieldControlPostSetUIDataEventHandler(sender, e)

	End Sub
	
	Protected Overridable Sub FieldControlPreGetUIDataEventHandler(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs)
		
		Dim fieldValueComponent As BaseClasses.IFieldValueComponent = CType(sender, BaseClasses.IFieldValueComponent)
		FieldControlPreGetUIData(fieldValueComponent, e)
	
	End Sub
	
	Private Sub FieldControlPreGetUIDataEventHandler1(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements BaseClasses.IFieldValueComponentContainer.PreGetUIDataEventHandler
	
		Me.FieldControlPreGetUIDataEventHandler(sender, e)
	
	End Sub
	
	Protected Overridable Sub FieldControlPostGetUIDataEventHandler(ByVal sender As System.Object, ByVal e As System.EventArgs)
		
        Dim fieldValueComponent As BaseClasses.IFieldValueComponent = CType(sender, IFieldValueComponent)
		FieldControlPostGetUIData(fieldValueComponent, e)
	
	End Sub
	
	Private Sub FieldControlPostGetUIDataEventHandler1(ByVal sender As System.Object, ByVal e As System.EventArgs) Implements BaseClasses.IFieldValueComponentContainer.PostGetUIDataEventHandler
	
		Me.FieldControlPostGetUIDataEventHandler(sender, e)
	
	End Sub
	
	Protected Overridable Sub FieldControlPreSetUIData(ByVal sender As BaseClasses.IFieldValueComponent, ByVal e As CancelEventArgs)
	End Sub
	
	Protected Overridable Sub FieldControlPostSetUIData(ByVal sender As BaseClasses.IFieldValueComponent, ByVal e As EventArgs)
	End Sub
	
	Protected Overridable Sub FieldControlPreGetUIData(ByVal sender As BaseClasses.IFieldValueComponent, ByVal e As CancelEventArgs)
	End Sub
	
	Protected Overridable Sub FieldControlPostGetUIData(ByVal sender As BaseClasses.IFieldValueComponent, ByVal e As EventArgs)
	End Sub
	
    Protected Overridable Sub InitializeFieldControl(ByVal fvc As IFieldValueComponent)
        Try
            ' Without a table and with SuppressErrors on, the control is left as it is.
            If Me.SuppressErrors AndAlso IsNothing(GetTable()) Then
                Exit Sub
            End If
            If TypeOf fvc Is IFieldValueListComponent Then
                Dim fvlc As IFieldValueListComponent = CType(fvc, IFieldValueListComponent)
                ' List items are generated even when the record is invalid, so drop-downs on a
                ' new-record form still offer choices.
                If fvlc.AutoGenerateItems Then
                    Dim items() As ListItem = GetFieldListItems(fvc.Field, fvc)
                    ' Existing items are replaced only when a list was generated.
                    If Not IsNothing(items) Then
                        fvlc.Items.Clear()
                        fvlc.Items.AddRange(items)
                    End If
                End If
            End If
            ' The field value is set only when the record was found. Under SuppressErrors the
            ' control otherwise keeps its default value.
            If Me.SuppressErrors AndAlso Not Me.IsRecordDataValid Then
                Exit Sub
            End If
            fvc.SetFieldValue(GetFieldValue(fvc.Field, fvc))
        Catch e As Exception
            ' With SuppressErrors on, a failing field control is hidden rather than showing wrong
            ' data or an error.
            If Me.SuppressErrors Then
                If TypeOf fvc Is Control Then
                    CType(fvc, Control).Visible = False
                End If
            Else
                Throw New Exception("Can't initialize field value control.", e)
            End If
        End Try
    End Sub
	
	Private Sub InitializeFieldControl1(ByVal fvc As BaseClasses.IFieldValueComponent) Implements BaseClasses.IFieldValueComponentContainer.InitializeFieldControl
	
		Me.InitializeFieldControl(fvc)
	
	End Sub
	
	Friend Shared Sub InitValidator(ByVal v As IValidatorComponent)
	
		' Hands the validator to the nearest record component above it, which may react through
		' ValidatorInitialized.
		Dim rc As IRecordComponent = BaseClasses.Utils.MiscUtils.GetRecordComponent(CType(v, Control), True)
		If Not IsNothing(rc) Then
			rc.ValidatorInitialized(v)
		End If
	
	End Sub
	
	Protected Overridable Sub ValidatorInitialized(ByVal v As IValidatorComponent)
	End Sub
	
	Private Sub ValidatorInitialized1(ByVal v As IValidatorComponent) Implements IRecordComponent.ValidatorInitialized
	
		Me.ValidatorInitialized(v)
	
	End Sub
	
	Protected Overridable Sub UpdateData(ByVal fvc As IFieldValueComponent)
	
		' With SuppressErrors on, UI values are not copied into a record that was never found.
		If Me.SuppressErrors AndAlso Not Me.IsRecordDataValid Then
			Exit Sub
		End If
		
		Me.SetFieldValue(fvc.Field, fvc.GetFieldValue(), CType(fvc, Control))
	
	End Sub
	
	Private Sub UpdateData1(ByVal fvc As IFieldValueComponent) Implements IFieldValueComponentContainer.UpdateData
	
		Me.UpdateData(fvc)
	
	End Sub	
	
	' This method is called by a RecordControlCustomValidator of the RecordControl to ensure that the data on the page is valid.
	Protected Overridable Function ValidateData(ByVal v As RecordControlCustomValidator) As Boolean
	
		Return True
	
	End Function
	
	Private Function ValidateData1(ByVal v As RecordControlCustomValidator) As Boolean Implements IRecordComponent.ValidateData
	
		Return Me.ValidateData(v)
	
	End Function
		
    ''' <summary>
    ''' If the record data was changed since it was read, the RecordControl should not update the record.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' The ValidateCheckSum method should be called before UpdateData is called.
    ''' </remarks>
    Protected Friend Overridable Function ValidateCheckSum() As Boolean
        ' We need to perform CheckSum validation iff all of the following conditions are true
        ' * A checksum was stored when the record was bound
        ' * We have a mutable record that supports checksums
        ' * The mutable record returns a checksum

        Dim originCheckSum As Data.CheckSumValue = Me.DataBoundRecordCheckSum
        ' No checksum was stored at bind time, or the record gives none, so there is nothing to
        ' compare and the save is allowed.
        If IsNothing(originCheckSum) Then
            Return True
        End If

        Dim mutableRecord As BaseClasses.IRecord = Me.MutableRecord
        If IsNothing(mutableRecord) Then
            Return True
        End If
        If Not TypeOf mutableRecord Is BaseClasses.ICheckSumRecord Then
            Return True
        End If
        Dim checkSumRecord As BaseClasses.ICheckSumRecord = CType(mutableRecord, BaseClasses.ICheckSumRecord)
        Dim currentCheckSum As Data.CheckSumValue = checkSumRecord.GetCheckSumValue

        If IsNothing(currentCheckSum) Then
            Return True
        End If

        ' On a postback the cached records are cleared and the record is read again. A checksum
        ' different from the one stored at bind time therefore means the row changed after it was
        ' shown. UpdateData treats that as a concurrency conflict.
        If originCheckSum.Equals(currentCheckSum) Then
            Return True
        End If

        Return False

    End Function

    '''	<summary>
    ''' Returns the data value of the record field specified by the field parameter.
    '''	</summary>
    '''	<remarks>	
    ''' The <paramref name="field"/> parameter can be specified in two formats. It can
    ''' specify the BaseColumn object name, or it can specify the field label, as it
    ''' appears on the user interface.
    '''	</remarks>
    '''	<param name = "field">The name (or label) that identifies this field.</param>
	Public Overridable Function GetFieldValue(ByVal field As String, ByVal requester As Object) As BaseClasses.Data.ColumnValue
        Dim rec As BaseClasses.IRecord = Me.GetRecordData(False)
        ' The field can be named by its column name or by its label, as GetByAnyName accepts
        ' either.
        Dim column As BaseClasses.Data.BaseColumn = Me.GetField(field) ' specialized names in derived classes and then dereferences to base names
        Return rec.GetValue(column)
    End Function
	
	<Obsolete("This method will be removed from future versions.")> _
	Public Overridable Function GetFieldValueString(ByVal field As String, ByVal requester As Object) As String
        Dim column As BaseClasses.Data.BaseColumn = Me.GetField(field)
        Dim value As BaseClasses.Data.ColumnValue = Me.GetFieldValue(field, requester)
        Return column.FormatValue(value)
	End Function
	
	<Obsolete("This method will be removed from future versions.")> _
	Public Overridable Function GetFieldValueDisplayString(ByVal field As String, ByVal requester As Object) As String
        Dim column As BaseClasses.Data.BaseColumn = Me.GetField(field)
        Dim value As BaseClasses.Data.ColumnValue = Me.GetFieldValue(field, requester)
        Return column.ToDisplayString(value)
	End Function

    '''	<summary>
    ''' Exports the contents of a field as an HTTP attachment (stream) with a default filename.
    '''	</summary>
    '''	<remarks>	
    ''' The contents of <paramref name="field"/> is written to the output stream.
    ''' </remarks>
    '''	<param name = "field">the name of the field to be exported.</param>
	Public Overridable Sub ExportFieldData(ByVal field As String)
		Me.ExportFieldData(field, 0)
	End Sub

    ''' <summary>
    ''' Streams the data from the given Field to the client starting at the given offset.  The default file name is used.
    ''' </summary>
    ''' <param name="field">The field to read the data from.</param>
    ''' <param name="offset">The byte offset where reading should begin.</param>
    Public Overridable Sub ExportFieldData(ByVal field As String, ByVal offset As Integer)
        Dim rec As BaseClasses.IRecord = Me.GetRecordData(False)
        Dim fieldObj As BaseClasses.Data.BaseColumn = Me.GetField(field) 
		Me.ExportFieldData(rec, fieldObj, Nothing, offset)
	End Sub

    ''' <summary>
    ''' Streams the data from the given Field to the client starting at the given offset.
    ''' </summary>
    ''' <param name="r">The record to read the data from.</param>
    ''' <param name="f">The field to read the data from.</param>
    ''' <param name="fileName">The filename to send as a suggestion to the client about how to present the stream.</param>
	''' <param name="offset">The byte offset where reading should begin.</param>
    Public Overridable Sub ExportFieldData(ByVal r As BaseClasses.IRecord, ByVal f As Data.BaseColumn, ByVal fileName As String, ByVal offset As Integer)
        Dim data As Byte()
        Dim fileExtension As String
        Dim isBinary As Boolean = f.IsColumnValueTypeBinary
		
		Dim value As BaseClasses.Data.ColumnValue = Me.GetFieldValue(f.UniqueName, Me)

        If isBinary Then
            data = f.ConvertToBinary(value)
        End If

        ' A file name is built only when none was supplied. It is the field name plus an
        ' extension, e.g. a column named Photo whose extension comes back as "jpg" gives
        ' "Photo.jpg".
        If Len(Trim(fileName)) < 1 Then
            ' create fileName from Field Name and fileExtension
            If isBinary AndAlso Not IsNothing(data) Then
                fileExtension = BaseClasses.Utils.FileUtils.GetFileExtension(data)
            End If
            If IsNothing(fileExtension) Then
                If TypeOf f Is BaseClasses.Data.BinaryColumn Then
                    fileExtension = CType(f, BaseClasses.Data.BinaryColumn).GetDefaultFileExtension()
                ElseIf TypeOf f Is Data.ClobColumn Then
                    fileExtension = CType(f, BaseClasses.Data.ClobColumn).GetDefaultFileExtension()
                End If
            End If
            If IsNothing(fileExtension) Then
                fileExtension = BaseClasses.Utils.MiscUtils.IIff(isBinary, ".bin", ".txt")
            End If
            ' A leading dot is added when missing, so "pdf" becomes ".pdf".
            If Len(fileExtension) > 0 AndAlso fileExtension.StartsWith(".") = False Then
                fileExtension = "." + fileExtension
            End If
            fileName = f.Name
            If Len(fileExtension) > 0 Then
                fileName += fileExtension
            End If
        End If
        '  need to find if file should be sent as attachment or inline
        If isBinary Then
            Dim inlineExtension As Boolean = True
            ' These extensions pass False as the last argument of WriteResponseBinaryAttachment,
            ' and every other extension passes True.
            Select Case BaseClasses.Utils.StringUtils.InvariantLCase(fileExtension)
                Case ".jpg", ".gif", ".bmp", ".doc", ".xls", ".pdf"
                    inlineExtension = False
                Case Else
                    inlineExtension = True
            End Select
            BaseClasses.Utils.NetUtils.WriteResponseBinaryAttachment(Me.Page.Response, fileName, data, offset, inlineExtension)
        Else
            ' Non-binary fields are sent as their formatted text, and the offset is not used.
            Dim textContent As String = f.FormatValue(value)
            BaseClasses.Utils.NetUtils.WriteResponseAttachment(Me.Page.Response, fileName, textContent)
        End If
	End Sub

    ''' <summary>
    ''' Returns an Array of ListItem objects used to populate a field component's, such as FieldDropDownList, items.
    ''' Items are populated from either the field's ConstraintValueList
    ''' or from foreign key primary key table records contents.
    ''' </summary>
    ''' <param name="field">The table's field name used to get the items.</param>
    ''' <param name="requester">The control requesting the field items list.</param>
    ''' <returns>An Array of ListItem objects.</returns>
    Protected Overridable Function GetFieldListItems(ByVal field As String, ByVal requester As Object) As ListItem()
        Dim table As BaseClasses.Data.BaseTable = Me.GetTable()
        Dim column As BaseClasses.Data.BaseColumn = Me.GetField(field) ' specialized names in derived classes and then dereferences to base names
        ' The default limit of 10000 items applies only when the requester does not supply
        ' MaxGeneratedItems.
        Dim ddlMaxItemCount As Integer = 10000 ' setting default value
        Dim idx As Integer
        ' Picking the value from the property
        If TypeOf requester Is BaseClasses.IFieldValueListComponent Then
            ddlMaxItemCount = CType(requester, BaseClasses.IFieldValueListComponent).MaxGeneratedItems
        End If

        ' Picking the format from the requester
        Dim strFormat As String = Nothing
        If TypeOf (requester) Is BaseClasses.IFieldValueComponent Then
            Dim formatRequester As BaseClasses.IFieldValueComponent = CType(requester, BaseClasses.IFieldValueComponent)
            If Len(formatRequester.DataFormat) > 0 Then
                strFormat = formatRequester.DataFormat
            End If
        End If
        Dim listItemArray As ListItem(), listItemList As ArrayList
        Dim value As BaseClasses.Data.ColumnValue
        If Not IsNothing(column.GetConstraintValues()) Then
            Dim rawValues As ArrayList = column.GetConstraintValues()
            ' Constraint values beyond the limit are dropped from the end. For example, 12000
            ' values with a limit of 10000 keep the first 10000.
            If rawValues.Count > ddlMaxItemCount Then
                rawValues.RemoveRange(ddlMaxItemCount, rawValues.Count - ddlMaxItemCount)
            End If
            ' The extra slot is for the leading "no selection" item, whose value is an empty
            ' string.
            listItemList = New ArrayList(rawValues.Count + 1)
            If TypeOf requester Is FieldValueRadioButtonList Then
                listItemList.Add(New ListItem(BaseClasses.Resources.RU.GetStdMsg(BaseClasses.Resources.RU.StdMsg.ListItemNoSelectionText_RadioButtonList), ""))
            Else
                listItemList.Add(New ListItem(BaseClasses.Resources.RU.GetStdMsg(BaseClasses.Resources.RU.StdMsg.ListItemNoSelectionText), ""))
            End If
            For Each value In rawValues
                ' Only the shown text uses the requester's DataFormat. The item value keeps the
                ' column's own format.
                listItemList.Add(New ListItem(column.ToDisplayString(value, strFormat), column.FormatValue(value)))
            Next
            listItemArray = CType(listItemList.ToArray(GetType(ListItem)), ListItem())
            Return listItemArray
        ElseIf column.IsNonCompositeForeignKeyElement Then
            ' Here the controls refers to a Foreign Key from the current table to an external table
            ' The generated item will be created using the identity and the pk displayColumns of the FK
            Dim fk As Data.ForeignKey = column.TableDefinition.GetExpandableNonCompositeForeignKey(column)
            ' An expandable foreign key is preferred. Otherwise the plain non-composite foreign
            ' key is used.
            If IsNothing(fk) Then fk = column.TableDefinition.GetNonCompositeForeignKey(column)

            Dim pkTable As BaseClasses.IPrimaryKeyTable = CType(fk.PrimaryKeyTableDefinition.CreateBaseTable, BaseClasses.IPrimaryKeyTable)
            ' Parent records are sorted ascending by their display columns so the list order is
            ' stable.
            Dim pkTable_order As New SqlBuilderSortOrder(True, True)
            Dim pkTableDisplayColumns() As Data.BaseColumn = fk.GetPrimaryKeyDisplayColumns()
            If Not IsNothing(pkTableDisplayColumns) AndAlso pkTableDisplayColumns.Length > 0 Then
                Dim pkc As BaseClasses.Data.BaseColumn
                For Each pkc In pkTableDisplayColumns
                    pkTable_order.AddColumn(pkc, Data.SqlBuilderSortDirection.OrderDir.Asc)
                Next
            End If
            Dim fkRecords As ArrayList = CType(pkTable, BaseClasses.ITable).GetRecordList(CType(Nothing, Data.BaseFilter), pkTable_order, Data.BaseTable.MIN_PAGE_NUMBER, ddlMaxItemCount)
            Return Me.CreateForeignKeyValueListItems(CType(fkRecords.ToArray(GetType(BaseClasses.Data.BaseRecord)), BaseClasses.Data.BaseRecord()), fk, requester)
        Else
            ' The control refers a column of type composite foreign key
            ' In this case, the listItems can be created from the parent column values
            If column.IsCompositeForeignKeyElement Then
                Dim fkCollection() As Data.ForeignKey = column.TableDefinition.GetForeignKeys(column)
                Dim fk As Data.ForeignKey = Nothing
                ' The foreign key with the fewest columns is chosen. For example, with keys of 3
                ' and 2 columns the 2-column key is used.
                For idx = 0 To fkCollection.Length - 1
                    If IsNothing(fk) Then
                        fk = fkCollection(idx)
                    ElseIf Not IsNothing(fkCollection(idx)) AndAlso fk.Columns.Count > fkCollection(idx).Columns.Count Then
                        fk = fkCollection(idx)
                    End If
                Next
                Dim pk As Data.BaseColumn = fk.GetParentColumn(column)
                Dim pkTable As BaseClasses.ITable = pk.TableDefinition.CreateBaseTable
                Dim colSelection As New SqlBuilderColumnSelection(False, True)
                colSelection.AddColumn(pk)
                Dim pkValues() As String
                pkValues = pkTable.GetColumnValues( _
                                colSelection, CType(Nothing, Data.BaseFilter), CType(Nothing, Data.SqlBuilderSortOrder), Data.BaseTable.MIN_PAGE_NUMBER, ddlMaxItemCount)
                Dim values As New ArrayList(pkValues.Length)
                Dim pkValue As String
                For Each pkValue In pkValues
                    ' Parent values that cannot be parsed or converted to this column's type are
                    ' left out of the list.
                    Try
                        value = column.ConvertToNativeFormat(pk.ParseValue(pkValue))
                        If Not IsNothing(value) Then
                            values.Add(value)
                        End If
                    Catch ex As Exception

                    End Try
                Next
                Return Me.CreateFieldValueListItems(CType(values.ToArray(GetType(Data.ColumnValue)), Data.ColumnValue()), column, requester)
            Else
                ' In this case the control refers to a simple column of the current table.
                ' The ListItems can be created from the current table column values.

                Dim column_selection As New SqlBuilderColumnSelection(False, True)
                column_selection.AddColumn(column, BaseClasses.Data.SqlBuilderColumnOperation.OperationType.None)

                Dim filter As New BaseClasses.Data.ColumnValueFilter( _
                    column, CType(Nothing, String), BaseClasses.Data.BaseFilter.ComparisonOperator.Not_Equals, False)

                Dim sort_order As New BaseClasses.Data.SqlBuilderSortOrder(True, False)
                sort_order.AddColumn(column, BaseClasses.Data.SqlBuilderSortDirection.OrderDir.Asc)

                Dim valueStrList As String() = table.GetColumnValues(column_selection, filter, sort_order, 0, ddlMaxItemCount)
                Dim valueList As New ArrayList(valueStrList.Length)
                If TypeOf requester Is FieldValueRadioButtonList Then
                    valueList.Add(New ListItem(BaseClasses.Resources.RU.GetStdMsg(BaseClasses.Resources.RU.StdMsg.ListItemNoSelectionText_RadioButtonList), ""))
                Else
                    valueList.Add(New ListItem(BaseClasses.Resources.RU.GetStdMsg(BaseClasses.Resources.RU.StdMsg.ListItemNoSelectionText), ""))
                End If
                ' Each stored string is parsed back so the text and value are formatted the same
                ' way as the other list branches.
                For Each valueStr As String In valueStrList
                    value = column.ParseValue(valueStr)
                    valueList.Add(New ListItem(column.ToDisplayString(value, strFormat), column.FormatValue(value)))
                Next
                Return CType(valueList.ToArray(GetType(ListItem)), ListItem())
            End If
        End If
    End Function

    <Obsolete("This method will be removed from future versions. Use the overloaded version that supports the requester param.")> _
    Protected Overridable Function CreateForeignKeyValueListItems(ByVal records As BaseClasses.Data.BaseRecord(), ByVal fk As Data.ForeignKey) As ListItem()
        Return Me.CreateForeignKeyValueListItems(records, fk, Nothing)
    End Function

    ''' <summary>
    ''' Returns an Array of ListItem objects built from the primary key records of a non-composite foreign key.
    ''' </summary>
    Protected Overridable Function CreateForeignKeyValueListItems(ByVal records As BaseClasses.Data.BaseRecord(), ByVal fk As Data.ForeignKey, ByVal requester As Object) As ListItem()
        If IsNothing(fk) Then
            Throw New ArgumentNullException("fk")
        End If
        ' Only single-column keys are accepted. Each item's value is the first key column's value.
        If fk.IsCompositeKey Then
            Throw New ArgumentException("fk.IsCompositeKey must be False.", "fk")
        End If
        Dim itemList As New ArrayList(records.Length + 1)
        If TypeOf requester Is FieldValueRadioButtonList Then
            itemList.Add(New ListItem(BaseClasses.Resources.RU.GetStdMsg(BaseClasses.Resources.RU.StdMsg.ListItemNoSelectionText_RadioButtonList), ""))
        Else
            itemList.Add(New ListItem(BaseClasses.Resources.RU.GetStdMsg(BaseClasses.Resources.RU.StdMsg.ListItemNoSelectionText), ""))
        End If
        If records.Length > 0 Then
            ' Only the first record's table is checked against the key's parent table.
            If Not Data.TableDefinition.Equals(fk.PrimaryKeyTableDefinition, records(0).TableAccess.TableDefinition) Then
                Throw New ArgumentException("Records do not belong to the correct table.")
            End If
            For Each pkRecord As BaseClasses.IPrimaryKeyRecord In records
                Dim keyValue As Data.KeyValue = Data.KeyValue.CreateParentKeyValueFromChildKey(fk, pkRecord)
                Dim itemValue As String
                If fk.IsCompositeKey Then
                    itemValue = keyValue.ToString()
                Else
                    itemValue = keyValue.ColumnValue(0)
                End If
                Dim itemText As String = fk.ToDisplayString(pkRecord)
                itemList.Add(New ListItem(itemText, itemValue))
            Next
        End If
        Return CType(itemList.ToArray(GetType(ListItem)), ListItem())
    End Function

    ''' <summary>
    ''' Returns an Array of ListItem objects built from the given field values.
    ''' </summary>
    Protected Overridable Function CreateFieldValueListItems(ByVal values As Data.ColumnValue(), ByVal f As Data.BaseColumn, ByVal requester As Object) As ListItem()
        If IsNothing(f) Then
            Throw New ArgumentNullException("f")
        End If
        If IsNothing(values) Then
            Throw New ArgumentNullException("values")
        End If
        Dim itemList As New ArrayList(values.Length + 1)
        If TypeOf requester Is FieldValueRadioButtonList Then
            itemList.Add(New ListItem(BaseClasses.Resources.RU.GetStdMsg(BaseClasses.Resources.RU.StdMsg.ListItemNoSelectionText_RadioButtonList), ""))
        Else
            itemList.Add(New ListItem(BaseClasses.Resources.RU.GetStdMsg(BaseClasses.Resources.RU.StdMsg.ListItemNoSelectionText), ""))
        End If
        Dim strFormat As String = Nothing
        If TypeOf requester Is BaseClasses.IFieldValueComponent Then
            Dim formatRequester As BaseClasses.IFieldValueComponent = CType(requester, BaseClasses.IFieldValueComponent)
            If Len(formatRequester.DataFormat) > 0 Then
                strFormat = formatRequester.DataFormat
            End If
        End If
        For Each value As Data.ColumnValue In values
            Dim itemValue As String = f.FormatValue(value)
            Dim itemText As String = f.ToDisplayString(value, strFormat)
            itemList.Add(New ListItem(itemText, itemValue))
        Next
        Return CType(itemList.ToArray(GetType(ListItem)), ListItem())
    End Function

    '''	<summary>
    ''' Used internally to set the value of the record field specified by the field parameter.
    '''	</summary>
    '''	<param name = "field">The field to be updated</param>
    '''	<param name = "fieldValue">The value that the RecordControl must set in the record field specified in the field param</param>
	<Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.")> _
	Public Overridable Function SetFieldValueString(ByVal field As String, ByVal fieldValue As String, ByVal initiator As System.Web.UI.Control) As String
	
		Dim rec As BaseClasses.IRecord = Me.GetRecordData(True)
        Dim column As BaseClasses.Data.BaseColumn = Me.GetField(field)

        ' specialized name in derived classes and then dereferences to base names
        If Not rec.IsReadOnly AndAlso Not column.IsValuesReadOnly Then
            rec.SetString(fieldValue, column)
        Else
            If Me.SuppressErrors Then
                Return Nothing
            Else
                If rec.IsReadOnly Then
                    Throw New Exception("Record is ReadOnly and cannot be updated.")
                ElseIf column.IsValuesReadOnly Then
                    Throw New Exception("Field " + column.Name + " is a ReadOnly column and cannot be updated.")
                Else
                    Throw New Exception("Field " + column.Name + " cannot be updated.")
                End If
            End If
        End If
        Return Nothing
	End Function
	

	Public Overridable Sub SetFieldValue(ByVal field As String, ByVal fieldValue As BaseClasses.Data.ColumnValue, ByVal initiator As System.Web.UI.Control)
	
		Dim rec As BaseClasses.IRecord = Me.GetRecordData(True)
        Dim column As BaseClasses.Data.BaseColumn = Me.GetField(field)
        ' specialized name in derived classes and then dereferences to base names
        If Not rec.IsReadOnly AndAlso Not column.IsValuesReadOnly Then
            rec.SetValue(fieldValue, column)
        Else
            If Me.SuppressErrors Then
                Exit Sub
            Else
                If rec.IsReadOnly Then
                    Throw New Exception("Record is ReadOnly and cannot be updated.")
                ElseIf column.IsValuesReadOnly Then
                    Throw New Exception("Field " + column.Name + " is a ReadOnly column and cannot be updated.")
                Else
                    Throw New Exception("Field " + column.Name + " cannot be updated.")
                End If
            End If
        End If
	End Sub

	' Sets the Record workflow state.
    Public Overridable Sub SetRecordWorkflowState(ByVal state As BaseWorkflow.WorkflowState)
        ' Workflow states occur on table rows, not fields
        Dim rec As BaseClasses.IRecord = Me.GetRecordData(True)
        If Not IsNothing(rec) AndAlso rec.TableAccess.TableDefinition.IsHasWorkflow AndAlso Not rec.IsReadOnly Then
          
        Else
            If Me.SuppressErrors = False Then
                Throw New InvalidOperationException("Cannot change workflow state.")
            End If
        End If
    End Sub
	
    ''' <summary>
    ''' Returns the Record bound to a RecordControl using a BindingHierarchyParent component.
    ''' </summary>
    ''' <param name="bReadWrite">If True, return a read/write Record, design to save data.
    ''' Otherwise the process is intended to only read data, and only a read-only record
    ''' is needed.</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' bReadWrite param should be set to true if data is going to be saved (so that a new 
    ''' record will be created if it does not yet exist), as follows:
    ''' <code lang="VB">
    ''' Dim rec As ProductView.Record
    ''' rec = CType(MyBase.GetRecordData(True), ProductView.Record)
    ''' rec.Product = Me.Product.SelectedValue
    ''' </code>
    ''' </remarks>
    Public Overridable Function GetRecordData(ByVal bReadWrite As Boolean, ByVal requester As BaseClasses.IRecordComponent) As BaseClasses.IRecord Implements BaseClasses.IRecordComponentContainer.GetRecordData
        ' This is answered on behalf of a child control.
        Dim StandAloneRC As Boolean = False
        If Not IsNothing(requester) AndAlso TypeOf requester Is BaseClasses.Web.UI.WebControls.RecordControl Then
            Dim rc As RecordControl = CType(requester, RecordControl)
            ' A child linked through ParentIdFieldOfContainer gets the record that this control's
            ' foreign key points to, not this control's own record.
            If Len(rc.ParentIdFieldOfContainer) > 0 Then
                Dim containerTable As Data.BaseTable = Me.GetTable()
                Dim containerFK As Data.ForeignKey = containerTable.TableDefinition.GetForeignKeyByKeyName(rc.ParentIdFieldOfContainer)
                If Not IsNothing(containerFK) _
                       AndAlso Data.TableDefinition.Equals(containerFK.PrimaryKeyTableDefinition, rc.GetTable.TableDefinition) Then
                    Dim record As BaseClasses.IRecord = Me.GetRecordData(bReadWrite)
                    Dim value As Data.KeyValue = record.GetValue(containerFK)
                    Dim pkTableDefinition As Data.TableDefinition = containerFK.PrimaryKeyTableDefinition
                    Dim pkTable As Data.BaseTable = pkTableDefinition.CreateBaseTable()
                    ' An empty foreign key yields a new, empty parent-table record, so the child
                    ' shows a blank record instead of failing.
                    If IsNothing(value) Then
                        Return pkTable.CreateRecord(Nothing)
                    Else
                        Dim rec As BaseClasses.IRecord = CType(pkTable, BaseClasses.IPrimaryKeyTable).GetRecordData(value, bReadWrite)
                        Return rec
                    End If
                Else
                    ' The foreign key does not lead to the child's table, so the shared-table
                    ' shortcut below is skipped and the request goes to this control's container.
                    StandAloneRC = True
                End If
            End If
        End If
        If Not StandAloneRC _
           AndAlso TypeOf requester Is BaseClasses.ITableSource Then
            Dim tableSource As BaseClasses.ITableSource = CType(requester, BaseClasses.ITableSource)
            ' This for Record TextBox in a Table Button
            If BaseClasses.Data.BaseTable.Equals(Me.GetTable(), tableSource.GetTable()) Then
                Return Me.GetRecordData(bReadWrite)
            End If 'end of if block to test if in Table Button mode
        End If
        Dim container As BaseClasses.IRecordComponentContainer = Me.GetContainer()
        If Not IsNothing(container) Then
            ' Otherwise the container higher up decides which record the child gets.
            Return container.GetRecordData(bReadWrite, requester) 'let container Table decide which Table to return
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the Table bound to a RecordControl using a BindingHierarchyParent.
    ''' </summary>
    ''' <param name="requester">The record component requesting the table data.</param>
    ''' <returns>The table.</returns>
    Public Overridable Function GetTable(ByVal requester As BaseClasses.IRecordComponent) As BaseClasses.Data.BaseTable Implements BaseClasses.IRecordComponentContainer.GetTable
        Return Me.GetTable()
    End Function
	
    ''' <summary>
    ''' Returns the Record for this RecordControl.
    ''' </summary>
    ''' <param name="bReadWrite">If True, returns a read/write Record.
    ''' </param>
    ''' <remarks>
    ''' The bReadWrite param should be set to True if the data is going to be saved (so that a new
    ''' record will be created if it does not yet exist), as follows:
    ''' <code lang="VB">
    ''' Dim rec As <i>TableName</i>.Record = CType(Me.GetRecordData(True), <i>TableName</i>.Record)
    ''' rec.Product = Me.Product.SelectedValue
    ''' </code>
    ''' </remarks>
    Public Overridable Function GetRecordData(ByVal bReadWrite As Boolean) As BaseClasses.IRecord Implements BaseClasses.IRecordSource.GetRecordData

        ' First, if we already previously fetched the current record (for whatever purpose, read or write)
        ' then just return it!

        If (bReadWrite AndAlso Not IsNothing(Me.MutableRecord)) Then
            Return Me.MutableRecord
        ElseIf (Not bReadWrite AndAlso Not IsNothing(Me.ReadOnlyRecord)) Then
            Return Me.ReadOnlyRecord
        End If

        ' If a container record was not yet established (almost always the case the first time through!)
        ' then set it now.

        If IsNothing(Me.RecordSource) Then

            Me.RecordSource = Me.GetRecordSource()

        End If

        Dim container As BaseClasses.IRecordComponentContainer = Me.RecordSource

        Dim recordId As String = Nothing
        If IsNothing(container) Then

            ' Do not set the return value if both container and RecordId are nothing!

        ElseIf (container Is Me OrElse TypeOf container Is RecordControl) Then
            ' Fetch data for the special case where this is a record control.
            ' This is the only way to "split" a record into two record components

            If Len(Me.VirtualId) > 0 Then
                ' VirtualId always builds a new, unsaved record instead of reading the database.
                ' It is cached only for the mode that was asked for.
                If bReadWrite Then
                    Me.MutableRecord = Me.CreateRecord(Me.VirtualId)
                    Return Me.MutableRecord
                Else
                    Me.ReadOnlyRecord = Me.CreateRecord(Me.VirtualId)
                    Return Me.ReadOnlyRecord
                End If
            ElseIf Not IsNothing(Me.RecordId) AndAlso Me.RecordId <> "" Then

                recordId = Me.RecordId

            ElseIf Not IsNothing(UrlParam) AndAlso UrlParam <> "" Then

                ' With the missing-parameter alert on, a missing parameter is reported in the
                ' browser.
                recordId = Me.GetUrlParam(UrlParam, True)

            ElseIf Len(ParentIdField) > 0 Then
                Dim containerRecordSource As BaseClasses.IRecordSource = Me.GetParentRecordSource()
                Dim containerRecord As BaseClasses.IRecord = containerRecordSource.GetRecordData(bReadWrite)
                Dim containerPK As BaseClasses.Data.KeyValue = CType(containerRecord, BaseClasses.IPrimaryKeyRecord).GetID()

                If Not containerPK Is Nothing Then

                    Try
                        Dim MyFK As Data.ForeignKey = Me.GetTable().TableDefinition.GetForeignKeyByKeyName(Me.ParentIdField)
                        Dim MyFKeyFilter As New Data.ForeignKeyValueFilter(MyFK, containerPK)

                        ' The foreign-key filter is added to the shared DataReader under a fixed
                        ' key only for this one query. The Finally block removes it by the same
                        ' key. The reader is written to ViewState at save time, so a filter left
                        ' behind would be stored and carried into later postbacks.
                        Me.GetDataReader.GetFilter().AddFilter("LANRODEX_FK_FILTER_RECORD_CONTROL", MyFKeyFilter)

                        'To improve performance, normally we should get the first record, we expect that the collection will contain just one record
                        'but we may expect that the developer may not update the filter after the DataBound event is fired, so we will add an extra loop
                        'to ensure that the first returned record is set on the UI and not randomly
                        Dim recList As ArrayList = Me.GetDataReader.GetRecordList(BaseClasses.Data.BaseTable.MIN_PAGE_NUMBER, BaseClasses.Data.BaseTable.MAX_BATCH_SIZE)
                        If recList.Count > 0 Then
                            Dim firstRecord As BaseClasses.IPrimaryKeyRecord = CType(recList(0), BaseClasses.IPrimaryKeyRecord)
                            recordId = firstRecord.GetID().ToXmlString()
                        End If

                    Catch ex As Exception
                        'We don't do any logging here
                    Finally
                        Me.GetDataReader.GetFilter().RemoveFilter("LANRODEX_FK_FILTER_RECORD_CONTROL")
                    End Try

                End If

            ElseIf Len(ParentIdFieldOfContainer) > 0 Then

                Dim containerRecordSource As BaseClasses.IRecordSource = Me.GetParentRecordSource()
                Dim containerRecord As BaseClasses.IRecord = containerRecordSource.GetRecordData(bReadWrite)
                Dim myPK As New Data.KeyValue
                Dim column As BaseClasses.Data.BaseColumn

                Dim fkey As ForeignKey = containerRecord.TableAccess.TableDefinition.GetForeignKeyByKeyName(Me.ParentIdFieldOfContainer)
                For Each column In fkey.Columns
                    ' Builds this record's primary key from the container record's foreign-key
                    ' columns, each mapped to its parent column. For example, an Orders container
                    ' with foreign key CustomerID yields a Customers key holding that order's
                    ' CustomerID value.
                    myPK.AddElement(fkey.GetParentColumn(column), containerRecord.GetValue(column))
                Next
                recordId = myPK.ToXmlString()
            End If

            ' Once any filter is set on the DataReader, including filters added in OnLoadData, the
            ' record is fetched through the reader rather than directly by ID. The ID found above
            ' becomes one more primary-key filter, and the first row returned wins. If nothing
            ' matches, the ID is cleared, so the lookup yields Nothing or an error.
            If Me.GetDataReader.GetFilter().GetFilterIDs().Length > 0 Then

                Dim pkFilter As Data.PrimaryKeyValueFilter = Nothing
                If Not recordId Is Nothing Then
                    Dim MyPKValue As Data.KeyValue = BaseClasses.Data.PrimaryKey.ToPrimaryKey(recordId, Me.GetDataReader.GetTable.TableDefinition)
                    pkFilter = New Data.PrimaryKeyValueFilter(Me.GetDataReader.GetTable.TableDefinition.PrimaryKey, MyPKValue)
                    Me.GetDataReader.GetFilter().AddFilter("LANRODEX_PK_FILTER_RECORD_CONTROL", pkFilter)
                End If

                'To improve performance, normally we should get the first record, we expect that the collection will contain just one record
                'but we may expect that the developer may not update the filter after the DataBound event is fired, so we will add an extra loop
                'to ensure that the first returned record is set on the UI and not randomly
                Try
                recordId = Nothing
                Dim recList As ArrayList = Me.GetDataReader.GetRecordList(Data.BaseTable.MIN_PAGE_NUMBER, Data.BaseTable.MAX_BATCH_SIZE)
                If recList.Count > 0 Then
                    Dim firstRecord As BaseClasses.IPrimaryKeyRecord = CType(recList(0), BaseClasses.IPrimaryKeyRecord)
                    recordId = firstRecord.GetID().ToXmlString()
                End If

                ' Only the primary-key filter added here is removed. Filters set by the page stay
                ' on the reader for later queries and ViewState.
                Finally
                If Not pkFilter Is Nothing Then
                    Me.GetDataReader.GetFilter().RemoveFilter("LANRODEX_PK_FILTER_RECORD_CONTROL")
                End If
                End Try

            End If

            If Not IsNothing(recordId) AndAlso recordId <> "" Then
                If bReadWrite Then
                    Me.MutableRecord = Me.GetRecordData(recordId, bReadWrite)
                    Return Me.MutableRecord
                Else
                    Me.ReadOnlyRecord = Me.GetRecordData(recordId, bReadWrite)
                    Return Me.ReadOnlyRecord
                End If
            ElseIf Me.SuppressErrors Then
                Return Nothing
            Else
                ' Only reached when no usable ID was found and SuppressErrors is off.
                Throw New Exception(BaseClasses.Resources.RU.GetErrMsg_InvalidRecordId(recordId))
            End If
        ElseIf TypeOf container Is BaseClasses.IRecordComponentContainer Then
            'look to the Container control to get the RecordId
            If bReadWrite Then
                Me.MutableRecord = container.GetRecordData(bReadWrite, Me)
                Return Me.MutableRecord
            Else
                Me.ReadOnlyRecord = container.GetRecordData(bReadWrite, Me)
                Return Me.ReadOnlyRecord
            End If
        End If
        ' Reached when no record source was found anywhere in the hierarchy.
        Throw New Exception("RecordSource is nothing")
    End Function
	
	Public Function GetResourceValue(ByVal resourceKey As String) As String
	
		Return BaseClasses.Utils.MiscUtils.GetValueFromResourceFile(resourceKey)
	
	End Function	
	
	' This function is used to get a Record for a given RecordId.
	Private Function GetRecordData(ByVal strRecordId As String, ByVal bReadWrite As Boolean) As BaseClasses.IRecord
        Dim rec As BaseClasses.IRecord
        Try
            Dim myTable As IPrimaryKeyTable = CType(Me.GetTable(), IPrimaryKeyTable)
            rec = myTable.GetRecordData(strRecordId, bReadWrite)

        Catch e As Exception
            If Me.SuppressErrors Then
                rec = Nothing
            Else
                Throw New Exception(BaseClasses.Resources.RU.GetErrMsg_InvalidRecordId(strRecordId))
            End If
        End Try
        Return rec
    End Function

    Private Function CreateRecord(ByVal virtualRecordId As String) As BaseClasses.IRecord
        Dim rec As BaseClasses.IRecord
        Try
            Dim myTable As BaseClasses.ITable = Me.GetTable()
            If Len(virtualRecordId) > 0 Then
                rec = myTable.CreateRecord(virtualRecordId)
            Else
                rec = myTable.CreateRecord(Nothing)
            End If
        Catch e As Exception
            If Me.SuppressErrors Then
                rec = Nothing
            Else
                Throw New Exception(String.Concat("Unable to create Record '", virtualRecordId, "'."), e)
            End If
        End Try
        Return rec
    End Function

    Protected Overridable Function GetField(ByVal fvc As IFieldValueComponent) As BaseClasses.Data.BaseColumn
        Return Me.GetField(fvc.Field)
    End Function
	
	Private Function GetField1(ByVal fvc As BaseClasses.IFieldValueComponent) As BaseClasses.Data.BaseColumn Implements BaseClasses.IFieldValueComponentContainer.GetField
	
		Return Me.GetField(fvc)
	
	End Function

    ''' <summary>
    ''' Returns the Field (a Column object that is a member of the Table class) for the given fieldName. 
    ''' </summary>
    ''' <param name="fieldName">The name of the field</param>
    ''' <returns>The Field (Column).</returns>
    Protected Overridable Function GetField(ByVal fieldName As String) As BaseClasses.Data.BaseColumn
        Dim tableDefinition As BaseClasses.Data.TableDefinition = Me.GetTable().TableDefinition
        Return tableDefinition.ColumnList.GetByAnyName(fieldName)
    End Function
	
    ''' <summary>
    ''' Returns the Table bound to a RecordControl using a BindingHierarchyParent.
    ''' </summary>
    ''' <returns>The table.</returns>
    ''' <remarks>
    ''' You can obtain the name of the table in code as follows:
    ''' <code lang="VB">
    ''' Dim db_class_name As String = Me.GetTable().TableDefinition.DatabaseClassName
    ''' </code>
    ''' </remarks>
	Public Overridable Function GetTable() As BaseClasses.Data.BaseTable Implements BaseClasses.ITableSource.GetTable
	
		' The table is cached until InitializeDataSources clears it.
		If Not IsNothing(Me._Table) Then
				
            Return Me._Table
				
		End If
		Try
		    
            If IsNothing(Me.TableSource) Then
            
                Me.TableSource = Me.GetTableSource()
            
            End If
            
            If Not IsNothing(Me.TableSource) Then
                ' With TableName set, the table is created from that name. Otherwise it is taken
                ' from the source found in the hierarchy.
                If Me.TableSource Is Me Then
                    Me._Table = BaseClasses.Data.BaseTable.CreateInstance(Me.TableName)
                Else
                    Me._Table = Me.TableSource.GetTable() 
                End If 
                Return Me._Table
            Else
                Throw New System.Exception("TableSource is nothing")
            End If

        Catch e As Exception
			' Under SuppressErrors a missing table yields Nothing, and callers must allow for it.
			If Me.SuppressErrors Then
				Return Nothing
			Else
				Throw New Exception("Unable to get Table.", e)
			End If
		End Try
		
	End Function
	
	' This function determines which of the other TableControls and RecordControls are the 
	' "TableSource". It uses the Parent property of this control to determine the Hierarchy.
	Private Function GetTableSource() As BaseClasses.ITableSource
	
		' If the TableName is specified, we should always use that value 
		' and ignore the containership hierarchy.
	
		If Not IsNothing(Me.TableName) Then
			' This is the rule stated above: a set TableName overrides the containership hierarchy
			' entirely.
			Return Me
		End If
		
		' Each control has two properties that it may use to find the container: the Parent property and the 
		' BindingHierarchyParent property. The Parent property refers to the directly containing control in the HTML page,
		' whereas the BindingHierarchyParent refers to the parent in terms of data containership.
		' If the RecordControl has its ParentControlName property set, then the ParentControlName control
		' is considered the "BindingHierarchyParent".
		
		Return BaseClasses.Utils.MiscUtils.GetTableSource(Me.BindingHierarchyParent(), true)
		
	End Function
	
    ''' <summary>
    ''' Returns the control that contains the record data of this control.
    ''' </summary>
    Public Overridable Function GetContainer() As BaseClasses.IRecordComponentContainer Implements BaseClasses.IRecordComponent.GetContainer

        ' The container is found once and cached until InitializeDataSources clears it.
        If IsNothing(Me.RecordComponentContainer) Then
            Me.RecordComponentContainer = BaseClasses.Utils.MiscUtils.GetRecordComponentContainer(Me.BindingHierarchyParent, True)
        End If
        Return Me.RecordComponentContainer

    End Function

    ''' <summary>
    '''Chooses a Record Source based on whether this is a standalone control.
    ''' </summary>
    Private Function GetRecordSource() As BaseClasses.IRecordComponentContainer
        ' If StandAlone is True, then we should always use the Me control to obtain record data.
        If Me.StandAlone Then Return Me
        ' If the ParentControlName and VirtualId properties are set, then we should use 
        ' this control to get the data.  Otherwise, we should use the non-standalone
        ' hierarchy to determine it.
        If Not IsNothing(Me.ParentControlName) _
        AndAlso Me.ParentControlName.Trim <> "" _
        AndAlso Not IsNothing(Me.VirtualId) _
        AndAlso Me.VirtualId.Trim <> "" _
        Then
            ' With both ParentControlName and VirtualId set, this control supplies its own record.
            Dim RD As BaseClasses.IRecordSource = Me
            If TypeOf RD Is TableControl Then
                Return CType(RD, TableControl)
            ElseIf TypeOf RD Is RecordControl Then
                Return CType(RD, RecordControl)
            End If
        End If

        ' Account for the ParentIdFieldOfContainer property
        Dim currentRecordSource As BaseClasses.IRecordComponentContainer = Me.GetContainer()

        ' Walks up the binding hierarchy. With ParentIdFieldOfContainer, it takes the first
        ' container whose table has that foreign key pointing at this control's table. With
        ' ParentControlName, it takes the first container found. Otherwise it takes the first
        ' container bound to the same table.
        Do While Not IsNothing(currentRecordSource)

            If Len(Me.ParentIdFieldOfContainer) > 0 Then
                Dim m_Table As Data.BaseTable = currentRecordSource.GetTable(Me)
                Dim MyFKey As Data.ForeignKey = m_Table.TableDefinition.GetForeignKeyByKeyName(Me.ParentIdFieldOfContainer)
                If Not IsNothing(MyFKey) _
                   AndAlso Data.TableDefinition.Equals(MyFKey.PrimaryKeyTableDefinition, Me.GetTable.TableDefinition) Then
                    Return currentRecordSource
                End If
            ElseIf Len(Me.ParentControlName) > 0 OrElse BaseClasses.Data.BaseTable.Equals(Me.GetTable(), currentRecordSource.GetTable(Me)) Then
                Return currentRecordSource
            End If

            If TypeOf currentRecordSource Is IDataBoundComponent Then
                currentRecordSource = BaseClasses.Utils.MiscUtils.GetRecordComponentContainer(CType(currentRecordSource, IDataBoundComponent).BindingHierarchyParent, True)
            ElseIf TypeOf currentRecordSource Is Control Then
                currentRecordSource = BaseClasses.Utils.MiscUtils.GetRecordComponentContainer(CType(currentRecordSource, Control).Parent, True)
            Else
                currentRecordSource = Nothing
            End If
        Loop

        ' Nothing here makes GetRecordData fail or return Nothing, depending on SuppressErrors.
        Return Nothing
    End Function
	
	Private Function GetParentRecordSource() As BaseClasses.IRecordSource
	
		Dim currentRecordSource As System.Web.UI.Control = Me.BindingHierarchyParent
		
		' With ParentIdField and no ParentControlName, the search looks for a source bound to the
		' table the foreign key points to.
		if Len(Me.ParentIdField) > 0 AndAlso Len(Me.ParentControlName) <= 0 Then
			Dim MyFKey As Data.ForeignKey  = Me.GetTable().TableDefinition.GetForeignKeyByKeyName(Me.ParentIdField)
			Dim pkTable As Data.BaseTable = MyFKey.PrimaryKeyTableDefinition.CreateBaseTable()
			Return BaseClasses.Utils.MiscUtils.GetRecordSource(currentRecordSource, True, pkTable)
		Else
			Return BaseClasses.Utils.MiscUtils.GetRecordSource(currentRecordSource, True, Nothing)
		End If
		        
	End Function
	
	Public Overridable ReadOnly Property BindingHierarchyParent() As System.Web.UI.Control Implements BaseClasses.IDataBoundComponent.BindingHierarchyParent
		
		Get
			
			' The named control is looked up among this control's siblings first, then on the
			' whole page. If it is not found, the plain Parent is used.
			If Len(Me.ParentControlName) > 0 Then
				Dim ParentCtl As System.Web.UI.Control = Me.Parent.FindControl(Me.ParentControlName)					
				If IsNothing(ParentCtl) Then
					ParentCtl = Me.Page.FindControl(Me.ParentControlName)
				End If
				
				If Not IsNothing(ParentCtl) Then
					Return ParentCtl
				End If
				
			End If
			Return Me.Parent
		
		End Get
		
	End Property
	
    Public Overrides Sub DataBind()

        Dim args As New CancelEventArgs
        Me.OnPreSetUIData(args)

        If Not args.Cancel Then
            ' On the first call the children are bound twice: once before the record is loaded and
            ' once after. Later calls bind them once, after LoadData.
            If Not Me.AlreadyCalledDataBind Then
                Me.AlreadyCalledDataBind = True
                MyBase.DataBind()
            End If

            ' Reloads the record on every DataBind, so each bind reflects the current database
            ' row, not cached data.
            Me.LoadData()

            MyBase.DataBind()

            Me.OnPostSetUIData(System.EventArgs.Empty)
        End If

    End Sub


#Region "ViewState"

    Private Function GetTableFromViewState(ByVal tableVarName As String) As BaseClasses.ITable
        Return ViewStateUtils.GetBaseTable(Me.ViewState, tableVarName & ".Name", Nothing)
    End Function

	
	Private Sub SaveTableToViewState(ByVal t As BaseClasses.ITable, ByVal tableVarName As String)

        BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, tableVarName & ".Name", CType(t, BaseClasses.Data.BaseTable), CType(Nothing, BaseClasses.Data.BaseTable))
	
	End Sub
		
	' Loads state from the previous page visit.  Note that the loading must occur in order
	' to insure that the proper data structures are reinitialized before applying the changes.
	Protected Overrides Sub LoadViewState(ByVal savedState As Object)
	
		MyBase.LoadViewState(savedState)
		
		Try

			' Fields are restored directly instead of through the property setters. Otherwise the
			' setters' side effects would run again: clearing IsRecordDataValid, forcing
			' StandAlone and clearing UrlParam or ParentIdFieldOfContainer.
			Me._EnableLoadData = ViewStateUtils.GetBoolean(Me.ViewState, "EnableLoadData", True)
			Me._EnableSaveData = ViewStateUtils.GetBoolean(Me.ViewState, "EnableSaveData", True)
			Me._RecordId = ViewStateUtils.GetString(Me.ViewState, "RecordId", Nothing)
			Me._VirtualId = ViewStateUtils.GetString(Me.ViewState, "VirtualId", Nothing)
			Me._RecordIndex = ViewStateUtils.GetString(Me.ViewState, "RecordIndex", Nothing)

			Me._TableName = ViewStateUtils.GetString(Me.ViewState, "TableName", Nothing)
			Me._IsRecordDataValid = ViewStateUtils.GetBoolean(Me.ViewState, "IsRecordDataValid", False)
			Me._UrlParam = ViewStateUtils.GetString(Me.ViewState, "UrlParam", Nothing)

			Me._StandAlone = ViewStateUtils.GetBoolean(Me.ViewState, "StandAlone", False)

			Me._ParentIdField = ViewStateUtils.GetString(Me.ViewState, "ParentIdField", Nothing)
			Me._ParentControlName = ViewStateUtils.GetString(Me.ViewState, "ParentControlName", Nothing)
			Me._ParentIdFieldOfContainer = ViewStateUtils.GetString(Me.ViewState, "ParentIdFieldOfContainer", Nothing)

			Me._Consumers = ViewStateUtils.GetString(Me.ViewState, "Consumers", Nothing)
			' Cached sources and records are dropped so the next lookup reads the record again
			' rather than reusing objects from before the postback.
			If Me.IsRecordDataValid Then
				Me.InitializeDataSources()
			End If

            Me._DataBoundRecordTable = GetTableFromViewState("_DataBoundRecordTable")

            Dim rowIdStr As String = ViewStateUtils.GetString(Me.ViewState, "_DataBoundRecordId", Nothing)
            If IsNothing(rowIdStr) Then
                _DataBoundRecordId = Nothing
            Else
                ' The ID is parsed with the default key of the table restored just above, so the
                ' table must be loaded first.
                _DataBoundRecordId = _DataBoundRecordTable.TableDefinition.DefaultKey.ParseValue(rowIdStr)
            End If

            Dim chkSum As String = ViewStateUtils.GetString(Me.ViewState, "_DataBoundRecordCheckSum", Nothing)
            If IsNothing(chkSum) Then
                _DataBoundRecordCheckSum = Nothing
            Else
                _DataBoundRecordCheckSum = BaseClasses.Data.CheckSumValue.ParseXMLString(chkSum)
            End If

            LoadDataReaderFromViewState()
		
		Catch e As Exception
			
			' A failure is reported as a browser alert instead of failing the page. Fields after
			' the failing one keep their defaults.
			BaseClasses.Web.UI.BasePage.RegisterLoadViewStateExceptionAlert(Me, e)
            
		End Try		
		
	End Sub
		
	' Gets the Record state of the control as an array that is used by the SaveViewState method. 
	Protected Overrides Function SaveViewState() As Object

		' Items are written into the ViewState bag before MyBase.SaveViewState so they become part
		' of the state it returns. LoadViewState reads the same keys with the same defaults.
		BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "EnableLoadData", Me._EnableLoadData, True)
		BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "EnableSaveData", Me._EnableSaveData, True)
		BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "RecordId", Me._RecordId, Nothing)
		BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "VirtualId", Me._VirtualId, Nothing)
		BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "RecordIndex", Me._RecordIndex, Nothing)

		BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "TableName", Me._TableName, Nothing)
		BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "IsRecordDataValid", Me._IsRecordDataValid, False)
		BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "UrlParam", Me._UrlParam, Nothing)

		BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "StandAlone", Me._StandAlone, False)

		BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "ParentIdField", Me._ParentIdField, Nothing)
		BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "ParentControlName", Me._ParentControlName, Nothing)
		BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "ParentIdFieldOfContainer", Me._ParentIdFieldOfContainer, Nothing)

		BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "Consumers", Me._Consumers, Nothing)

        Me.SaveTableToViewState(Me._DataBoundRecordTable, "_DataBoundRecordTable")

        Dim rowIdStr As String = Nothing
        If Not IsNothing(Me._DataBoundRecordId) Then
            ' The ID is written with the bound table's default key, matching how LoadViewState
            ' parses it back.
            rowIdStr = Me._DataBoundRecordTable.TableDefinition.DefaultKey.FormatValue(Me._DataBoundRecordId)
        End If
        BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "_DataBoundRecordId", rowIdStr, Nothing)

        Dim chkSum As String = Nothing
        If Not IsNothing(Me._DataBoundRecordCheckSum) Then
            chkSum = Me._DataBoundRecordCheckSum.ToXmlString()
        End If
        BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "_DataBoundRecordCheckSum", chkSum, Nothing)

        Me.SaveDataReaderToViewState()

		Return MyBase.SaveViewState()
	
	End Function
	
#End Region

    Friend Shared Sub RegisterUpdateDataExceptionAlert(ByVal c As System.Web.UI.Control, ByVal e As System.Exception)

        Dim errorMsg As String
        ' A message ending in a period is shown as is. Otherwise the full exception text is shown.
        If Len(e.Message) > 0 AndAlso e.Message.EndsWith(".") Then
            errorMsg = e.Message
        Else
            errorMsg = e.ToString()
        End If
        Dim tableName As String
        If TypeOf c Is BaseClasses.ITableSource Then
            tableName = CType(c, BaseClasses.ITableSource).GetTable.TableDefinition.Name
        Else
            tableName = "data"
        End If
        ' The alert key includes the control's UniqueID, so each control registers at most one
        ' update alert.
        BaseClasses.Utils.MiscUtils.RegisterJScriptAlert(c, c.UniqueID & "UnableToUpdateAlert", String.Format("Cannot update {1}:{0}{2}", ControlChars.CrLf, tableName, errorMsg))

    End Sub

    ''' <summary>
    ''' Tells you if there is data in a Record (that is, if the Record was found using GetRecordData().
    ''' </summary>
    Public Function IsDataExists() As Boolean Implements BaseClasses.IFieldValueComponentContainer.IsDataExists

        Dim rec As BaseClasses.IRecord = Me.GetRecordData(False)
        If rec Is Nothing Then Return False
        ' A new, unsaved record counts as no data.
        Return rec.IsCreated

    End Function

    ''' <summary>
    ''' Convenience method for getting the values from the parameters in the QueryString.
    ''' </summary>
    ''' <param name="paramName">The name of the parameter in the QueryString</param>
	Public Function GetUrlParam(ByVal paramName As String) As String
	
		Return BaseClasses.Utils.NetUtils.GetUrlParam(Me, paramName, True)
    End Function

    ''' <summary>
    ''' Convenience method for getting the values from the parameters in the QueryString.
    ''' </summary>
    ''' <param name="paramName">The name of the parameter in the QueryString</param>
    ''' <param name="showAlertIfMissing">If this is <c>True</c> and the parameter in the QueryString
    ''' is not found, then post an alert to the users browser saying the parameter is missing.</param>
	Public Function GetUrlParam(ByVal paramName As String, ByVal showAlertIfMissing As Boolean) As String
	
		Return BaseClasses.Utils.NetUtils.GetUrlParam(Me, paramName, showAlertIfMissing)
    End Function

#Region "ITransactionalComponent implementation"

    '
    ' Perform "special actions that must be done outside the DBMS transaction". 
    ' One common action is to start a thread to send out an email; the thread will
    ' not send a message until the transaction is committed or rolled back. Thus
    ' it is very common that messages to other processes must be triggered from the
    ' PostCommitTransaction event.
    '

    Public Event PreWriteDatabase(ByVal sender As Object, ByVal e As System.EventArgs) Implements BaseClasses.ITransactionalComponent.PreWriteDatabase

    Public Overridable Sub OnPreWriteDatabase(ByVal e As EventArgs)

        RaiseEvent PreWriteDatabase(Me, e)

    End Sub

    Public Event PostWriteDatabase(ByVal sender As Object, ByVal e As System.EventArgs) Implements BaseClasses.ITransactionalComponent.PostWriteDatabase

    Public Overridable Sub OnPostWriteDatabase(ByVal e As EventArgs)

        RaiseEvent PostWriteDatabase(Me, e)

    End Sub

    Public Event PreCommitTransaction(ByVal sender As Object, ByVal e As System.EventArgs) Implements BaseClasses.ITransactionalComponent.PreCommitTransaction

    Public Overridable Sub OnPreCommitTransaction(ByVal e As EventArgs)

        RaiseEvent PreCommitTransaction(Me, e)

    End Sub

    Public Event PostCommitTransaction(ByVal sender As Object, ByVal e As System.EventArgs) Implements BaseClasses.ITransactionalComponent.PostCommitTransaction

    Public Overridable Sub OnPostCommitTransaction(ByVal e As EventArgs)

        RaiseEvent PostCommitTransaction(Me, e)
        ' After commit, a standalone control bound to a known record rebinds so the UI shows the
        ' record as committed.
        If Me.StandAlone AndAlso Not IsNothing(Me.DataBoundRecordId) Then
            Me.DataBind()
        End If

    End Sub

    ''' <summary>
    ''' _ForceCommit is not kept in ViewState, so it starts False on every request.
    ''' </summary>
    Public Property ForceCommit() As Boolean Implements BaseClasses.ITransactionalComponent.ForceCommit

        Get
            Return Me._ForceCommit
        End Get
        Set(ByVal Value As Boolean)
            Me._ForceCommit = Value

        End Set
    End Property
    Private _ForceCommit As Boolean = False

    ''' <summary>
    ''' Commits when the mutable record has changed values, or when a save or delete set ForceCommit
    ''' even without changed values.
    ''' </summary>
    Public Function ShouldCommit() As Boolean Implements BaseClasses.ITransactionalComponent.ShouldCommit
        ' Check to see if any changes have been made to the record (usually 
        ' made in update data) and always commit in commit mode.
        If Not Me.MutableRecord() Is Nothing AndAlso _
             (CType(Me.MutableRecord, BaseClasses.Data.BaseRecord).IsAnyValueChanged) Then
            Return True
        End If
        If Me.ForceCommit Then
            Return True
        End If
        Return False
    End Function

#End Region

End Class

#End Region

End Namespace
