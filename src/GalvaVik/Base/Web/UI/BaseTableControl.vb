#Region "Imports statements"

Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections
Imports System.ComponentModel
Imports System.Xml
Imports System.Data.OleDb

Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Resources
Imports GalvaVik.Base.Utils
Imports GalvaVik.Base.Web.UI.WebControls
#End Region

Namespace GalvaVik.Base.Web.UI
'Summary of BaseTableControl.
Public Class BaseTableControl
	Inherits BaseUserControl
	Implements ITableComponent
	Implements IRecordComponentContainer
	Implements IEventProducer
	Implements IPageable

	' update event raised to node containers
	Public Event GalvaVikEvent (ByVal args As GalvaVikEventArgs) Implements IEventProducer.GalvaVikEvent

	''' <summary>
	''' Handlers run before RedirectAfterEvent. The containing page must be a BasePage, or the cast
	''' throws.
	''' </summary>
	Private Sub RaiseGalvaVikEvent(ByVal args As GalvaVikEventArgs)
		RaiseEvent GalvaVikEvent(args)
		CType(Me.Page, BasePage).RedirectAfterEvent(args)
	End Sub

	Public Overridable Sub OnGalvaVikEvent(ByVal args As GalvaVikEventArgs) Implements IEventProducer.OnGalvaVikEvent
		Select Case args.EventType

			' Some event source just wants us to update our record.
			Case GalvaVikEventArgs.EventTypes.UpdateData
                ' A rollback failure is swallowed so the original exception reaches the outer
                ' handler. The outer handler also catches commit failures and cancels the
                ' redirect, so the user stays on the page with an alert.
                Try
                    Try
                        Me.UpdateData()
                    Catch ex As Exception
                        Try
                            CType(Page, BasePage).SystemUtils.RollBackTransaction()
                        Catch
                        End Try
                        Throw ex
                    End Try
                    SystemUtils.CommitTransaction(True)
                Catch ex As Exception
                    ' Log the error and return.  Don't propagate the exception.
                    args.RedirectUrl = Nothing
                    BaseRecordControl.RegisterUpdateDataExceptionAlert(Me, ex)
                    Return
                End Try

                ' After data is updated re-bind the form
                If Len(args.RedirectUrl) < 1 Then
                    DataBind()
                End If

            Case GalvaVikEventArgs.EventTypes.ResetData
                DataBind()

            Case GalvaVikEventArgs.EventTypes.ResetFilters
                Me.ResetFilters()

            Case GalvaVikEventArgs.EventTypes.FilterData
                ' Send down a ref to the DataReader
                If Me.AllowFiltering AndAlso Not IsNothing(Me.GetDataReader) Then
                    CType(args.EventSource, IFilterComponent).Filter(Me, args)
                End If

			Case GalvaVikEventArgs.EventTypes.ExportData
				' Currently, we only export this table control's datareader contents.
				Me.ExportData(Me.GetDataReader.GetTable(), Me.GetDataReader.GetFilter())

			Case GalvaVikEventArgs.EventTypes.AddRecord
				AddRecord()

			Case GalvaVikEventArgs.EventTypes.DeleteRecord
				Dim sourceComponent As IRecordComponent = Me.GetSelectedRecordComponent()
				If IsNothing(sourceComponent) Then
					' If there is no record selected, bail and offer a warning.
					args.RedirectUrl = Nothing
					MiscUtils.RegisterJScriptAlert(Me, Me.UniqueID & "NoSelectionAlert", RU.GetWrnMsg(RU.WrnRes.NoRecordSelected))
				Else
					Dim iIndex As Integer
					Dim r As IRecord
					Dim kv As KeyValue
					Try
						Dim sourceRepeater As RecordRepeater = Me.GetContainingRepeater(sourceComponent)
						iIndex = sourceRepeater.GetItemIndex(sourceComponent)
						' Let someone else (e.g., a tableaccess) worry about whether 
						' this record is really able to be deleted.
						' Pass it the actual primary key of the record.
						Select Case StringUtils.InvariantLCase(args.EventArgument)
							' "deleteonupdate" only marks the row and hides its repeater items.
							' The database delete happens in UpdateData, and kv stays Nothing, so
							' "$ID" is not replaced.
							Case "deleteonupdate"
								r = Me.DeleteRecord(iIndex)
							Case Else
								' In this branch the delete runs immediately, and ResetData then
								' reloads the table so the removed row disappears.
								r = Me.GetRecord(iIndex, False)
								' Modify the redirect URL if "Redirect" is set on a delete anchor
								' Look for the actual PK of the record which is being deleted before doing the data reset
								If r.TableAccess.TableDefinition.IsHasPrimaryKey Then
									Dim krwpk As IRecordWithPrimaryKey = r
									kv = krwpk.GetID()
									If Not IsNothing(kv) Then
										' If GetID() returns null, so do we.
										krwpk.DeleteRecord()
									End If
								End If
								Me.OnGalvaVikEvent(New GalvaVikEventArgs(Me, GalvaVikEventArgs.EventTypes.ResetData, args.EventSource, args))
						End Select
						If Not IsNothing(kv) AndAlso Not IsNothing(args.RedirectUrl) AndAlso args.RedirectUrl.IndexOf("$ID") >= 0 Then
							Dim pk As String = HttpUtility.UrlEncode(kv.ToString())
							args.RedirectUrl = args.RedirectUrl.Replace("$ID", pk)
						End If
					Catch ex As Exception
						' Inform the user if the record could not be deleted.
						args.RedirectUrl = Nothing		' Cancel the redirect.
						MiscUtils.RegisterJScriptAlert(Me, Me.UniqueID & "UnableToDeleteAlert", _
							"Cannot delete " & Me.GetTable.TableDefinition.Name & ". " & ex.Message)
					End Try
				End If
		End Select
		' This runs after every event type, including the early-exit paths that set RedirectUrl to
		' Nothing. ModifyRedirectUrl returns at once when RedirectUrl is Nothing.
		Me.ModifyRedirectUrl(args)
	End Sub

	Public Overridable Sub ModifyRedirectUrl(ByVal args As GalvaVikEventArgs)
		' This function will replace all fields mentioned in the Modify Url string
		' with the data values currently found in the fields of the record being deleted
		If IsNothing(args) OrElse IsNothing(args.RedirectUrl) OrElse args.RedirectUrl.IndexOf("{"c) < 0 OrElse Len(args.RedirectArgument) < 1 Then
			Return
		End If

		Dim token As String
		Dim tokenArray() As String = Split(args.RedirectArgument, ",")
		Dim args_array As New ArrayList(tokenArray.Length)
		Dim rec As IRecord
		For Each token In tokenArray
			Dim urlEncoded As Boolean = True
			' The prefix test ignores case, and so does the token match below.
			If StringUtils.InvariantLCase(token).StartsWith(StringUtils.InvariantLCase("NoUrlEncode:")) Then
				urlEncoded = False
				token = token.Substring("NoUrlEncode:".Length)
			End If

			Dim value As Object

			Select Case StringUtils.InvariantUCase(token)
				Case "PAGE"
					value = Me.CurrentPageIndex
				Case "PAGECOUNT"
					value = Me.PageCount
				Case "TNAME"
					value = Me.GetTable.TableDefinition.Name
				Case "TTYPE"
					value = Me.GetTable.GetType().ToString()
				Case Else
					' The selected record is fetched once and reused for every field token. On
					' UpdateData it is fetched read-write so the just-saved values are seen.
					If IsNothing(rec) Then
						Dim rc As IRecordComponent = Me.GetSelectedRecordComponent()
						' With no selection, the redirect is cancelled and the URL is left
						' unformatted.
						If IsNothing(rc) Then
							args.RedirectUrl = Nothing
							MiscUtils.RegisterJScriptAlert(Me, Me.UniqueID & "NoSelectionAlert", RU.GetWrnMsg(RU.WrnRes.NoRecordSelected))
							Return
						Else
							Select Case args.EventType
								Case GalvaVikEventArgs.EventTypes.UpdateData
									rec = rc.GetRecord(True)
								Case Else
									rec = rc.GetRecord(False)
							End Select
						End If
					End If

					If Not IsNothing(rec) Then
						value = rec.EvaluateExpression(token)
					End If

			End Select
			If IsNothing(value) Then
				value = String.Empty
			Else
				value = value.ToString()
			End If
			If urlEncoded Then
				value = HttpUtility.UrlEncode(CStr(value))
			End If
			args_array.Add(value)
		Next
		args.RedirectUrl = String.Format(args.RedirectUrl, args_array.ToArray)
	End Sub

	Protected Overridable Sub OnDataReaderCreated(ByVal e As EventArgs)
		RaiseEvent DataReaderCreated(Me, e)
		Me.RaiseGalvaVikEvent(New GalvaVikEventArgs(Me, GalvaVikEventArgs.EventTypes.DataReaderCreated, Nothing, Nothing))
	End Sub

	Protected Overridable Sub OnDataReaderChanged(ByVal e As EventArgs)
		RaiseEvent DataReaderChanged(Me, e)
	End Sub

	Protected Overridable Sub OnPageIndexChanging(ByVal e As System.ComponentModel.CancelEventArgs)
		RaiseEvent PageIndexChanging(Me, e)
	End Sub

	Protected Overridable Sub OnPageIndexChanged(ByVal e As EventArgs)
		RaiseEvent PageIndexChanged(Me, e)
	End Sub

	Protected Overridable Sub OnPageSizeChanging(ByVal e As System.ComponentModel.CancelEventArgs)
		RaiseEvent PageSizeChanging(Me, e)
	End Sub

	Protected Overridable Sub OnPageSizeChanged(ByVal e As EventArgs)
		RaiseEvent PageSizeChanged(Me, e)
	End Sub

#Region " IFilterable Implementation "

	' This DR is always instantiable, and it is version-stamped.
	' Whenever you request it, it goes and checks that it is up to date.

	' This control's _current_ DataReader.  
	' Applications can talk to this DataReader if they need to.
	' **** VERY IMPORTANT ****
	' KNOW THAT THIS CAN BE NULL ON POSTBACK.
	' WHEN WE LOAD VIEWSTATE IN PAGE_INIT, THIS IS ACTUALLY UNINITIALIZED.
	' IT WILL NOT BE INIT'D UNTIL SOMEONE CALLS GETDATAREADER().
	Protected WithEvents _DataReader As GalvaVik.Base.Data.DataReader

	' Event raised when we have created something for the tablecontrol
	' to be populated with data. 
	Public Event DataReaderCreated(ByVal sender As Object, ByVal args As EventArgs) Implements IFilterable.DataReaderCreated

	' Event raised when the DataReader contents change.
	' This can happen, for example, when new filter criteria are set.
	Public Event DataReaderChanged(ByVal sender As Object, ByVal args As EventArgs) Implements IFilterable.DataReaderChanged

	' We lazily load the DR ONLY when it is requested.  
	' We do _not_ create it in Page_Init, Page_Load.
	' This override of the GetDR ensures that.
	Public Overridable Function GetDataReader() As GalvaVik.Base.Data.DataReader Implements IFilterable.GetDataReader
		Me.EnsureDataReader()		' Sets the _dr member field if it has not been set
		Return _DataReader			' for some reason (typically, a postback) before now.
	End Function

	' Instantiate a new DataReader if necessary.  
	' This function ensures that _DataReader is initialized to something.
	Protected Sub EnsureDataReader()
		' This only acts on the first request. On a postback, _DataReader stays Nothing until view
		' state restores it or LoadData creates it, so GetDataReader can return Nothing.
		If Not Page.IsPostBack Then
			If IsNothing(_DataReader) Then	' Don't accidentally overwrite a viewstate'd DR.
				Try
					Me.CreateNewDataReader()
				Catch ex As Exception
					If SuppressErrors Then
						Return
					Else
						Throw ex
					End If
				End Try
				' When errors are suppressed and activation fails, the reader exists but the page
				' filters were not applied to it.
				Try
					Me.ActivateAllFilters()
				Catch ex As Exception
					If SuppressErrors Then
						Return
					Else
						Throw New Exception("ActivateAllFilters threw an exception while creating the DataReader.", ex)
					End If
				End Try
			End If
		End If
	End Sub

	' Simple override point.  Someone could override this and create a new DataReader,
	' of the type that they want created instead of the typical DataReader.
	' Calls the inner CreateDataReader() function to actually create it.
	Protected Overridable Sub CreateNewDataReader()
		_DataReader = CreateDataReader()
		IsDataCurrent = False				' We no longer have any current data
		OnDataReaderCreated(EventArgs.Empty)
	End Sub

	' Creates a new DataReader.  
	' Sets all of its properties: default filter, sortby, trimby.
	' Sets a datareader changed event handler.
	' If the presentation layer wants anything else to be set on the DR,
	' it needs to do it elsewhere.
	Protected Overridable Function CreateDataReader() As GalvaVik.Base.Data.DataReader
		Dim dr As New GalvaVik.Base.Data.DataReader(Me.GetTable)
		InitializeDataReader(dr)
		Return dr
	End Function

	Protected Overridable Sub InitializeDataReader(ByVal dr As GalvaVik.Base.Data.DataReader)
		InitializeDataReaderFilter(dr, Me.DataReaderFilter)
		InitializeDataReaderSortBy(dr, Me.DataReaderSortBy)
		InitializeDataReaderAlwaysSortBy(dr, Me.DataReaderAlwaysSortBy)
	End Sub

	Protected Overridable Sub InitializeDataReaderFilter(ByVal dr As DataReader, ByVal filterString As String)
		If IsNothing(dr) Then
			Throw New ArgumentNullException("dr")
		End If
		If Len(filterString) < 1 Then
			dr.GetFilter.RemoveFilter("_DefaultFilter")
		Else
			Try
				Dim df As BaseFilter = BaseFilter.DeSerializeFromXml(filterString)
				dr.GetFilter.AddFilter("_DefaultFilter", df)
			Catch ex As Exception
				If SuppressErrors Then
					Return
				Else
					Throw ex
				End If
			End Try
		End If
	End Sub

	Protected Overridable Sub InitializeDataReaderSortBy(ByVal dr As DataReader, ByVal sortByString As String)
		If IsNothing(dr) Then
			Throw New ArgumentNullException("dr")
		End If
		Dim sob As SqlBuilderSortOrder = dr.GetSortBy
		If Len(sortByString) < 1 Then
			sob.RemoveAllColumns()
		Else
			Dim direction As SqlBuilderSortDirection.OrderDir = SqlBuilderSortDirection.OrderDir.Asc
			Dim columnName As String
			If sortByString.EndsWith(" ASC") Then
				direction = SqlBuilderSortDirection.OrderDir.Asc
				columnName = sortByString.Substring(0, sortByString.Length - " ASC".Length)
			ElseIf sortByString.EndsWith(" DESC") Then
				direction = SqlBuilderSortDirection.OrderDir.Desc
				columnName = sortByString.Substring(0, sortByString.Length - " DESC".Length)
			Else
				columnName = sortByString
			End If

			' First try to find the column name in the table def.  If it resolves, it's simple,
			' and we're going to want to add a default asc/desc to it.
			' If the SortBy string is more complicated than simply a column name,
			' we will just deserialize it directly from the Xml string.
			Dim sortByColumn As BaseColumn = dr.GetTable.TableDefinition.ColumnList.GetByAnyName(columnName)
			If Not IsNothing(sortByColumn) Then
				sob.RemoveAllColumns()
				sob.AddColumn(sortByColumn, direction)
			Else
				Try
					sob = SqlBuilderSortOrder.DeSerializeFromXml(sortByString)
					dr.SetSortBy(sob)
				Catch ex As Exception
					If SuppressErrors Then
						Return
					Else
						Throw ex
					End If
				End Try
			End If
		End If
	End Sub

	Protected Overridable Sub InitializeDataReaderAlwaysSortBy(ByVal dr As DataReader, ByVal sortByString As String)
		If IsNothing(dr) Then
			Throw New ArgumentNullException("dr")
		End If
		Dim sob As SqlBuilderSortOrder = dr.GetAlwaysSortBy
		If Len(sortByString) < 1 Then
			sob.RemoveAllColumns()
		Else
			Dim direction As SqlBuilderSortDirection.OrderDir = SqlBuilderSortDirection.OrderDir.Asc
			Dim columnName As String
			If sortByString.EndsWith(" ASC") Then
				direction = SqlBuilderSortDirection.OrderDir.Asc
				columnName = sortByString.Substring(0, sortByString.Length - " ASC".Length)
			ElseIf sortByString.EndsWith(" DESC") Then
				direction = SqlBuilderSortDirection.OrderDir.Desc
				columnName = sortByString.Substring(0, sortByString.Length - " DESC".Length)
			Else
				columnName = sortByString
			End If

			' First try to find the column name in the table def.  If it resolves, it's simple,
			' and we're going to want to add a default asc/desc to it.
			' If the SortBy string is more complicated than simply a column name,
			' we will just deserialize it directly from the Xml string.
			Dim sortByColumn As BaseColumn = dr.GetTable.TableDefinition.ColumnList.GetByAnyName(columnName)
			If Not IsNothing(sortByColumn) Then
				sob.RemoveAllColumns()
				sob.AddColumn(sortByColumn, direction)
			Else
				Try
					sob = SqlBuilderSortOrder.DeSerializeFromXml(sortByString)
					dr.SetAlwaysSortBy(sob)
				Catch ex As Exception
					If SuppressErrors Then
						Return
					Else
						Throw ex
					End If
				End Try
			End If
		End If
	End Sub

	' Ask all filters on this page to set their filter criteria into this DataReader.
	Public Sub ActivateAllFilters()
		Me.RaiseGalvaVikEvent(New GalvaVikEventArgs(Me, GalvaVikEventArgs.EventTypes.Search, Nothing, EventArgs.Empty))
	End Sub

	Public Overridable Sub ResetFilters() Implements IFilterable.ResetFilters
		' Create a new DR and load it with default info.  
		' Best to simply create a new DR as we're guaranteed that it will have default values.
		Me.CreateNewDataReader()
	End Sub

#End Region

#Region " Properties "

	Protected _IsDataCurrent As Boolean = True
	Public Property IsDataCurrent() As Boolean
		Get
			Return _IsDataCurrent
		End Get
		Set(ByVal Value As Boolean)
			_IsDataCurrent = Value
		End Set
	End Property

	Private _SuppressErrors As Boolean = True
	Public Property SuppressErrors() As Boolean
		Get
			Return _SuppressErrors
		End Get
		Set(ByVal Value As Boolean)
			_SuppressErrors = Value
		End Set
	End Property

	Private _AllowPaging As Boolean = True
	Public Property AllowPaging() As Boolean
		Get
			Return _AllowPaging
		End Get
		Set(ByVal Value As Boolean)
			_AllowPaging = Value
		End Set
	End Property

	Private _AllowFiltering As Boolean = True
	Public Property AllowFiltering() As Boolean
		Get
			Return _AllowFiltering
		End Get
		Set(ByVal Value As Boolean)
			_AllowFiltering = Value
		End Set
	End Property

	Private _AllowSorting As Boolean = True
	Public Property AllowSorting() As Boolean
		Get
			Return _AllowSorting
		End Get
		Set(ByVal Value As Boolean)
			_AllowSorting = Value
		End Set
	End Property

	Private _DataReaderFilter As String
	Public Property DataReaderFilter() As String
		Get
			Return _DataReaderFilter
		End Get
		Set(ByVal Value As String)
			_DataReaderFilter = Value
		End Set
	End Property

	Private _DataReaderSortBy As String
	Public Property DataReaderSortBy() As String
		Get
			Return _DataReaderSortBy
		End Get
		Set(ByVal Value As String)
			_DataReaderSortBy = Value
		End Set
	End Property

	Private _DataReaderAlwaysSortBy As String
	Public Property DataReaderAlwaysSortBy() As String
		Get
			Return _DataReaderAlwaysSortBy
		End Get
		Set(ByVal Value As String)
			_DataReaderAlwaysSortBy = Value
		End Set
	End Property

	Private _ParentIdField As String
	Public Property ParentIdField() As String
		Get
			Return _ParentIdField
		End Get
		Set(ByVal Value As String)
			_ParentIdField = Value
		End Set
	End Property

	Private _TableName As String
	Public Property TableName() As String
		Get
			Return _TableName
		End Get
		Set(ByVal Value As String)
			_TableName = Value
		End Set
	End Property

#End Region	' of Properties

#Region " IPageable methods "

	Public Event PageIndexChanging(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements IPageable.PageIndexChanging
	Public Event PageIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Implements IPageable.PageIndexChanged

	Public Event PageSizeChanging(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements IPageable.PageSizeChanging
	Public Event PageSizeChanged(ByVal sender As Object, ByVal e As EventArgs) Implements IPageable.PageSizeChanged

	Private _CurrentPageIndex As Integer = TableAccess.MIN_PAGE_NUMBER
	Public Property CurrentPageIndex() As Integer Implements IPageable.CurrentPageIndex
		Get
			Return _CurrentPageIndex
		End Get
		Set(ByVal Value As Integer)
			' The index is clamped to TableAccess.MIN_PAGE_NUMBER. Setting the current value again
			' raises no events, and a handler can cancel the change through PageIndexChanging.
			If Value < TableAccess.MIN_PAGE_NUMBER Then
				' Normalize the bogus values to the smallest page number
				Value = TableAccess.MIN_PAGE_NUMBER
			End If
			If (Value = Me.CurrentPageIndex) Then
				Return
			End If

			Dim e As New CancelEventArgs
			OnPageIndexChanging(e)
			If e.Cancel Then
				Return
			End If

			' Marking the data stale makes the PreRender check rebind with the new page.
			Me.IsDataCurrent = False
			_CurrentPageIndex = Value
			OnPageIndexChanged(EventArgs.Empty)
		End Set
	End Property

	Private _PageSize As Integer = -1
	Public Property PageSize() As Integer Implements IPageable.PageSize
		Get
			Return _PageSize
		End Get
		Set(ByVal Value As Integer)
			' Every size below TableAccess.MIN_BATCH_SIZE is stored as -1, meaning all records.
			' The equality test comes after this step, so switching from one invalid size to
			' another raises no events.
			If Value < TableAccess.MIN_BATCH_SIZE Then
				Value = -1			' All the invalid values become "give me all records"
			End If
			If Value = Me.PageSize Then
				Return
			End If

			Dim e As New CancelEventArgs
			OnPageSizeChanging(e)
			If e.Cancel Then
				Return
			End If

			Me.IsDataCurrent = False
			_PageSize = Value

			OnPageSizeChanged(EventArgs.Empty)
		End Set
	End Property

	Public ReadOnly Property PageCount() As Integer Implements IPageable.PageCount
		Get
			' For example, 25 records with a page size of 10 give 1 + Int(24 / 10) = 3 pages, and
			' 20 records give 1 + Int(19 / 10) = 2. No records gives 0, and a page size below 1
			' means one page holding all records.
			If Me.TotalItemCount < 1 Then
				' Invalid value, return 0 to indicate invalid page size
				Return 0

			ElseIf Me.PageSize < 1 Then
				' The size < 1 means to return ALL recs, so page cnt is 1.
				Return 1

			Else
				' Otherwise, take the total cnt and divide it by the page size.
				' Add 1 to avoid the 0-based count which I want for CurrentPageIndex.
				Return CInt(1 + Int((Me.TotalItemCount - 1) / Me.PageSize))
			End If

		End Get
	End Property

	' Total number of items across all pages
	Private _TotalRecordCount As Integer = 0
	Public ReadOnly Property TotalItemCount() As Integer Implements IPageable.TotalItemCount
		Get
			Return _TotalRecordCount
		End Get
	End Property

#End Region

#Region " Record and Repeater Management "

	' Repeaters that belong to this tableControl.
	' Either it's this tableControl's Repeater, or
	' it's a Repeater that belongs to an FKControl whose FKUC is this tablecontrol. 
	Private _Repeaters As New ArrayList(1)

	Public Event RecordAdded(ByVal source As Object, ByVal index As Integer)
	Public Event RecordDeleted(ByVal source As Object, ByVal index As Integer)
	Public Event RecordDataChanged(ByVal source As Object, ByVal args As EventArgs)

	' Records is a central non-paged storage containing all interesting records
	Private _Records As ArrayList
	' Again, I use 1-based integers for indexing the page size, not tightly coupled w/CRC
	Public ReadOnly Property Records() As ArrayList
		Get
			Return _Records
		End Get
	End Property

	' ****** IMPORTANT *******
	' The presentation layers (sln-specific user control files, *.ascx.vb) access
	' _Repeaters array directly in the Page_Load event. And they run before our PageInit
	' event handler, which loads viewstate back.
	' And our LoadData() code depends on the pre-loaded viewstate values (esp. pagesize) 
	' so we can't load the viewstate at PageLoad time without messing with the processing 
	' order of the events.  Therefore, our _Repeaters array must be populated 
	' during MY PageInit, which runs AFTER the user-written Page Init.
	' However, if the user-written PageInit has code which uses this CC, 
	' it will try to access the _Repeaters array BEFORE has been populated 
	' during my PageInit, which runs later.
	' Therefore, IRepeaterManagerComponent must populate _Repeaters immediately during their
	' Page Load, and we cannot assume anything during Page INit.
	' _Repeaters should not be accessed during my PageInit, and  
	' updating _Repeaters in the IRepeaterManagerComponent only during PageLoad completes this contract.

	' <summary>
	' Returns the list of repeaters associated with this TableComponent.
	' </summary>
	<Browsable(False)> Public ReadOnly Property Repeaters() As ArrayList
		Get
			Return _Repeaters
		End Get
	End Property

	Protected _DeletedRecords As New ArrayList(0)

	Public Overridable Function IsRecordDeleted(ByVal recordIndex As Long) As Boolean
		Return _DeletedRecords.Contains(recordIndex.ToString())
	End Function

	' ****** IMPORTANT *******
	' The presentation layers (sln-specific user control files, *.ascx.vb) access
	' _Records array directly in the Page_Load event. And they run before our PageInit
	' event handler, which loads viewstate back.
	' And our LoadData() code depends on the pre-loaded viewstate values (esp. pagesize) 
	' so we can't load the viewstate at PageLoad time without messing with the processing 
	' order of the events.  Therefore, our _Records array must be populated in my LoadData
	' during MY PageInit, which runs AFTER the user-written Page Init.
	' However, if the user-written PageInit has code which uses this CC, 
	' it will try to access the _Records array BEFORE has been populated 
	' in my LoadData, which runs later.
	' Therefore, IRecordComponent must populate _Records immediately during their
	' LoadData, and we cannot assume anything during Page INit.
	' _Records should not be accessed during my PageInit, and  
	' updating _Records in the IRecordComponent.LoadData() during Load completes this contract.

	Private _RecordViewstateLoadingMaxBatchSize As Integer = 50
	<CategoryAttribute("Behavior"), _
	  BindableAttribute(True)> _
	Public Property RecordViewstateLoadingMaxBatchSize() As Integer
		Get
			' A value below 1 means no batch limit, so every key is prefetched in a single call.
			If _RecordViewstateLoadingMaxBatchSize < 1 Then
				Return Int32.MaxValue
			End If
			Return _RecordViewstateLoadingMaxBatchSize
		End Get
		Set(ByVal Value As Integer)
			_RecordViewstateLoadingMaxBatchSize = Value
		End Set
	End Property

	' Loads data only from an already existing DataReader; never creates
	' DataReaders or pulls filter state from the WebCtrls.
	' It is up to the callers of this internal function to instantiate the DR
	' and set the filter state BEFORE invoking this function.
	Private Sub LoadDataFromDataReader()
		Try
			Dim pageIndex As Integer = Me.CurrentPageIndex
			Dim batch As Integer = Me.PageSize

			' With paging off, or with an out-of-range index or size, the first page is fetched
			' with TableAccess.MAX_BATCH_SIZE.
			If Not Me.AllowPaging OrElse pageIndex < TableAccess.MIN_PAGE_NUMBER Then
				pageIndex = TableAccess.MIN_PAGE_NUMBER
			End If
			If Not Me.AllowPaging OrElse batch < TableAccess.MIN_BATCH_SIZE Then
				batch = TableAccess.MAX_BATCH_SIZE
			End If

			Dim recs As ArrayList = Me.GetDataReader.GetList(pageIndex, batch, _TotalRecordCount)
			_Records = recs
			' Deleted indexes refer to positions in the old list, so they are discarded together
			' with it.
			_DeletedRecords.Clear()

			Me.IsDataCurrent = True
			RaiseEvent RecordDataChanged(Me, EventArgs.Empty)
			Me.RaiseGalvaVikEvent(New GalvaVikEventArgs(Me, GalvaVikEventArgs.EventTypes.DataChanged, Nothing, Nothing))

		Catch ex As Exception
			' On failure, records that were already loaded are left untouched. Only a control that
			' has never loaded gets an empty list, a zero count and IsDataCurrent = False.
			If IsNothing(_Records) Then
				_Records = New ArrayList(0)
				_TotalRecordCount = 0
				_DeletedRecords.Clear()

				Me.IsDataCurrent = False
				RaiseEvent RecordDataChanged(Me, EventArgs.Empty)
				Me.RaiseGalvaVikEvent(New GalvaVikEventArgs(Me, GalvaVikEventArgs.EventTypes.DataChanged, Nothing, Nothing))
			End If
			If Not Me.SuppressErrors Then
				Throw ex
			End If
		End Try
	End Sub

	Private Sub UpdateOneToManyFilter(ByVal parentKeyName As String)
		Try
			Dim dr As DataReader = Me.GetDataReader
			If IsNothing(parentKeyName) Then
				dr.GetFilter().RemoveFilter("_InternalOneToManyFilter")
			Else
				Dim tada As TableAccess = Me.GetTable
				Dim fk As ForeignKey = tada.TableDefinition.GetForeignKeyByKeyName(parentKeyName)
				Dim parentTa As TableAccess = fk.PrimaryKeyTableDefinition.CreateTableAccess
				Dim parentFCC As IRecordSource = MiscUtils.GetRecordSource(Me.Parent, parentTa)
				Dim parentRecord As IRecordWithPrimaryKey = parentFCC.GetRecord(False)
				Dim parentKv As KeyValue = KeyValue.CreateParentKeyValueFromChildKey(fk, parentRecord)


				' The named filter is updated in place, so repeated loads never stack more than
				' one parent filter.
				Dim filter As ForeignKeyValueFilter = dr.GetFilter.GetFilter("_InternalOneToManyFilter")
				If IsNothing(filter) Then
					filter = New ForeignKeyValueFilter(fk, parentKv)
					dr.GetFilter.AddFilter("_InternalOneToManyFilter", filter)
				Else
					filter.Key = fk
					filter.Value = parentKv
				End If

			End If
		Catch ex As Exception

			If Not Me.SuppressErrors Then
				Throw New Exception("Unable to update the OneToMany filter.", ex)
			End If

			Try
				' This is bad.  The OneToMany filter wasn't able to get updated.
				' Remove the FCC filter and don't let the table control query anything.
				Dim dr As DataReader = Me.GetDataReader
				' This is reached only when SuppressErrors is True. "(0=1)" matches no rows, so
				' the table shows nothing rather than every unfiltered child row. If even this
				' fails, the control is hidden.
				dr.GetFilter.AddFilter("_InternalOneToManyFilter", New SqlFilter("(0=1)"))
			Catch
				Me.Visible = False
			End Try

		End Try
	End Sub

	Public Overridable Sub LoadData()
		If Me.Page.IsPostBack Then
			' A postback whose view state held no reader gets one here, because EnsureDataReader
			' skips postbacks.
			If IsNothing(Me._DataReader) Then
				' If it is a postback, don't overwrite a viewstate'd DR.
				Me.CreateNewDataReader()
				Me.ActivateAllFilters()
			End If
		End If
		' Use the FCC's ID to set the filter
		Me.UpdateOneToManyFilter(Me.ParentIdField)
		Me.LoadDataFromDataReader()
	End Sub

	Public Overridable Sub UpdateData()
		' Deleted indexes refer to the currently loaded list, so updating stale data could delete
		' the wrong rows.
		If Not Me.IsDataCurrent Then
			Throw New InvalidOperationException("Cannot update records.  Data is not yet loaded.")
		End If

		' update all child controls
		For Each ctrl As System.Web.UI.Control In Me.Controls
			MiscUtils.UpdateDataHelper(ctrl)
		Next ctrl

		' Delete all records of interest
		If _DeletedRecords.Count > 0 Then
			For Each recordIndex As Object In _DeletedRecords
				Dim deletedIndex As Integer = CInt(recordIndex)
				' Indexes outside the current list are skipped. A single table that disallows
				' deletion, or has no primary key, throws and aborts the whole update.
				If deletedIndex >= 0 AndAlso deletedIndex < Me.Records.Count Then
					Dim r As IRecord = Me.GetRecord(deletedIndex, True)
					If Not r.TableAccess.TableDefinition.IsAllowsRecordDeletion Then
						Dim s As String = String.Format("Cannot delete records from table ""{0}"".", r.TableAccess.TableDefinition.Name)
						Throw New InvalidOperationException(s)
					ElseIf Not r.TableAccess.TableDefinition.IsHasPrimaryKey Then
						Dim s As String = String.Format("Cannot delete records from table ""{0}"".  The table does not have a primary key.", r.TableAccess.TableDefinition.Name)
						Throw New InvalidOperationException(s)
					Else
						Dim bReq As IRecordWithPrimaryKey = r
						If Not IsNothing(bReq.GetID) Then	' don't delete newly added recs
							bReq.DeleteRecord()
						End If
					End If
				End If
			Next recordIndex
		End If
	End Sub

	Public Overridable Function GetRecord(ByVal bReadWrite As Boolean, ByVal requester As IRecordComponent) As IRecord Implements IRecordComponentContainer.GetRecord
		Dim rcc As IRecordComponentContainer = MiscUtils.GetRecordComponentContainer(Me.Parent)
		If Not IsNothing(rcc) Then
			Return rcc.GetRecord(bReadWrite, requester)
		End If
		Return Nothing
	End Function

	Public Overridable Function GetTable(ByVal requester As IRecordComponent) As TableAccess Implements IRecordComponentContainer.GetTable
		Return Me.GetTable()
	End Function

	Public Overridable Function GetRecord(ByVal recordIndex As Int32, ByVal bReadWrite As Boolean) As IRecord
		' An index at or past the end of the list gives Nothing.
		If Me.GetRecords.Count > recordIndex Then
			Dim sourceRecord As IRecord = Me.GetRecords()(recordIndex)
			Dim sourceBaseRecord As BaseRecord = CType(sourceRecord, BaseRecord)
			' A writable record is fetched again by primary key only when the cached one is
			' read-only and the table allows modification. Otherwise the cached object is returned
			' as is.
			If bReadWrite AndAlso _
				sourceBaseRecord.IsReadOnly AndAlso _
				sourceBaseRecord.TableAccess.TableDefinition.IsAllowsRecordModification Then
				Dim sourceRecWithPK As IRecordWithPrimaryKey = sourceBaseRecord
				Dim targetTA As ITableWithPrimaryKey = sourceRecWithPK.TableAccess
				Return targetTA.GetRecord(sourceRecWithPK.GetID(), True)
			Else
				' Either the request is read-only OR record deletion is disallowed
				Return sourceBaseRecord
			End If
		End If
		Return Nothing
	End Function

	Public Overridable Function GetSelectedRecordComponent() As IRecordComponent
		' The selection is a radio group named after this control's UniqueID. The first checked
		' button wins, and none checked gives Nothing.
		Dim radioButtonArray() As WebControls.RadioButton = WebControls.RadioButton.GetAllButtonsInGroup(Me.Page, Me.UniqueID + ":SelectedRecord")
		Dim button As WebControls.RadioButton
		For Each button In radioButtonArray
			If button.Checked Then
				Return MiscUtils.GetRecordComponent(button)
			End If
		Next button
		Return Nothing
	End Function

	Private Function GetContainingRepeater(ByVal c As System.Web.UI.Control) As RecordRepeater
		Dim repeater As RecordRepeater
		repeater = MiscUtils.GetOuterMostParent(c, GetType(RecordRepeater), Me)
		Return repeater
	End Function

#End Region

#Region " IRecordComponentContainer methods "

	Public Function GetRecords() As ArrayList Implements IRecordComponentContainer.GetRecords
		' Asking for records before anything is loaded triggers a DataBind and therefore a query.
		If IsNothing(Records) Then
			DataBind()
		End If
		Return Records
	End Function

	Function GetRecords1() As System.Collections.ICollection Implements ITableComponent.GetRecords
		Return GetRecords()
	End Function

	Protected Overridable Function AddRecord() As IRecord
		Try
			Dim target As IRecord
			Dim ta As TableAccess = Me.GetTable
			target = ta.CreateRecord
			AddRecord(target)
			Return target
		Catch ex As Exception
			If SuppressErrors Then
				Return Nothing
			Else
				Throw New InvalidOperationException("Unable to add a new record.", ex)
			End If
		End Try
	End Function

	Protected Overridable Sub AddRecord(ByVal r As IRecord)
		Try
			If IsNothing(r) Then Throw New ArgumentNullException("r")
			If Not r.TableAccess.Equals(GetTable) Then
				Throw New InvalidOperationException("The Record belongs to a different Table.")
			End If

			' position is the new record's index in Records. Repeaters that are behind are padded
			' up to that index before the record is bound.
			Dim position As Integer = Me.Records.Add(r)
			_TotalRecordCount += 1
			Me.IsDataCurrent = True

			For Each repeater As RecordRepeater In Me.Repeaters
				' There could be a gap in the Repeater positions
				' If the datasource returned fewer results than expected.
				' We need to fill up the repeater positions until we have all the number of items 
				' that we've already loaded - i.e. we have a way to DataBind to all the items 
				' this table contains.
				While repeater.Items.Count < position
					repeater.AddItem(False, New Object)	' Must not be Nothing!
				End While

				' A repeater that already has an item at this index rebinds that item instead of
				' appending a new one.
				If repeater.Items.Count = position Then
					repeater.AddItem(True, r)
				Else
					repeater.DataBindItemAt(position, r)
				End If
			Next repeater
			RaiseEvent RecordAdded(Me, position)
			RaiseEvent RecordDataChanged(Me, EventArgs.Empty)
			Me.RaiseGalvaVikEvent(New GalvaVikEventArgs(Me, GalvaVikEventArgs.EventTypes.DataChanged, Nothing, Nothing))
		Catch ex As Exception
			If Not Me.SuppressErrors Then
				Throw New InvalidOperationException("Unable to add the record.", ex)
			End If
		End Try
	End Sub

	Protected Overridable Function DeleteRecord(ByVal recordIndex As Integer) As IRecord
		If Not _DeletedRecords.Contains(recordIndex.ToString()) Then
			Try
				' The record stays in _Records so later indexes do not shift. Only its repeater
				' items are destroyed, and the index is recorded once.
				Dim r As IRecord = CType(_Records(recordIndex), IRecord)
				_DeletedRecords.Add(recordIndex.ToString())
				Me.IsDataCurrent = True

				For Each repeater As RecordRepeater In _Repeaters
					If repeater.Items.Count > recordIndex Then
						repeater.Items(recordIndex).Destroy()
					End If
				Next

				RaiseEvent RecordDeleted(Me, recordIndex)
				RaiseEvent RecordDataChanged(Me, EventArgs.Empty)
				Me.RaiseGalvaVikEvent(New GalvaVikEventArgs(Me, GalvaVikEventArgs.EventTypes.DataChanged, Nothing, Nothing))
				Return r
			Catch ex As Exception
				If Not Me.SuppressErrors Then
					Dim s As String = String.Format("Unable to delete record at index {0}.", recordIndex)
					Throw New InvalidOperationException(s, ex)
				End If
			End Try
		End If
		Return Nothing
	End Function

	Public Overridable Function GetTable() As TableAccess Implements IRecordComponentContainer.GetTable
		' Callers get Nothing while TableName is unset, and SaveViewState relies on that to skip
		' saving.
		If Len(Me.TableName) < 1 Then
			Return Nothing
		End If
		Return TableAccess.CreateInstance(Me.TableName)
	End Function

#End Region

#Region " DataReader changed event handler and Page_Init/Pre_Render handler "

	Protected Overridable Sub DataReader_QueryChanged(ByVal source As Object, ByVal args As EventArgs) Handles _DataReader.QueryChanged
		Me.IsDataCurrent = False
		' The setter clamps 0 to TableAccess.MIN_PAGE_NUMBER. PageIndexChanging can cancel the
		' jump back to the first page, but the data is already marked stale either way.
		Me.CurrentPageIndex = 0
		OnDataReaderChanged(EventArgs.Empty)
	End Sub

	Protected Overridable Sub Page_Load_EnsureDataReader(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Me.EnsureDataReader()
	End Sub

	Protected Overridable Sub Page_PreRender_EnsureDataCurrent(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
		Me.EnsureDataCurrent()
	End Sub

	''' <summary>
	''' The page-level PreRender handler is added alongside the control's own. EnsureDataCurrent
	''' does nothing once the data is current, so running it twice costs nothing extra.
	''' </summary>
	Protected Overridable Sub Page_Init_HandlePagePreRenderEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
		' Ensure that the contained RecordRepeaters are DataBound
		AddHandler Me.Page.PreRender, AddressOf Page_PreRender_EnsureDataCurrent
	End Sub
#End Region

#Region " LoadData for BD "

	Protected Sub EnsureDataCurrent()
		If Not Me.IsDataCurrent Then
			Me.DataBind()
		End If
	End Sub

	''' <summary>
	''' Every DataBind runs a full LoadData, including the query against the reader.
	''' </summary>
	Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)
		MyBase.OnDataBinding(e)
		Me.LoadData()
	End Sub

#End Region

#Region " LoadViewstate and SaveViewstate "

	Private Sub LoadDataFromViewState()
		Dim saveRecordIds As String = CType(ViewState("RecordIDs"), String)
		Dim tada As TableAccess = Me.GetTable

		If Len(saveRecordIds) > 0 AndAlso tada.TableDefinition.IsHasDefaultKey Then
			' Data structure needs to be initialized even in case of error
			Dim kvStorage() As KeyValue = KeyValue.DeserializeValues(saveRecordIds)
			' Remove nulls to get the actual count of non-new records stored in viewstate
			Dim kvPrevious As ArrayList = ArrayUtils.RemoveNulls(kvStorage)
			Dim kvFetchCount As Integer = kvPrevious.Count

			If kvFetchCount > 0 Then
				' A failed prefetch is ignored. The loop below still loads each record by key, one
				' at a time.
				Try
					' Batch load the records
					Dim kvInput() As KeyValue
					Dim i As Integer
					Dim outTotalRecordCount As Integer		' Never gets used!
					If Me.RecordViewstateLoadingMaxBatchSize < kvFetchCount Then
						kvInput = CType(Array.CreateInstance(GetType(KeyValue), Me.RecordViewstateLoadingMaxBatchSize), KeyValue())
					End If
					' Records are prefetched in batches of RecordViewstateLoadingMaxBatchSize. For
					' example, 120 keys with a batch of 50 give arrays of 50, 50 and then 20,
					' because at i = 100 a full array would overrun the key count. When the count
					' fits in one batch, kvInput starts as Nothing and is sized to the count.
					For i = 0 To kvFetchCount - 1 Step Me.RecordViewstateLoadingMaxBatchSize
						If IsNothing(kvInput) OrElse i + kvInput.Length > kvFetchCount Then
							kvInput = CType(Array.CreateInstance(GetType(KeyValue), kvFetchCount - i), KeyValue())
						End If
						kvPrevious.CopyTo(i, kvInput, 0, kvInput.Length)
						' Data gets cached in the table data pool.
						Dim currPage As ArrayList = tada.GetRecordList(kvInput, Nothing, Nothing, 0, kvInput.Length, outTotalRecordCount)
						' Current page is not used.  It will be retrieved later from the cached data.
						currPage.Clear()
					Next
				Catch ex As Exception
					' Ignore the exception arising from requesting a big batch
				End Try
			End If

			' One slot is kept for every stored key, Nothing included, so each record sits at the
			' same position it had when saved. Deleted-record indexes and repeater items depend on
			' those positions.
			Dim currentKV As ArrayList = New ArrayList(CType(kvStorage, System.Array).Length)
			For Each kv As KeyValue In kvStorage
				' Rehydrate the non-null records (new records will have a null id)
				Dim rec As Object
				If Not IsNothing(kv) Then
					Try
						If tada.TableDefinition.IsHasPrimaryKey Then
							rec = CType(tada, ITableWithPrimaryKey).GetRecord(kv, False)
						Else
							' A table without a primary key is looked up by its default key, and
							' the first matching row is used.
							rec = tada.GetList(kv, Nothing, Nothing, 0, 1, 0)(0)
						End If
					Catch
						rec = Nothing
					End Try
				Else
					Try
						' Slots for new records stay Nothing when the table disallows creation or
						' creation fails.
						If Not tada.TableDefinition.IsAllowsRecordCreation Then
							Throw New InvalidOperationException(RU.GetErrMsg_TableDoesNotAllowNewRecords(tada.TableDefinition))
						End If
						rec = tada.CreateRecord()
					Catch
						rec = Nothing
					End Try
				End If
				currentKV.Add(rec)
			Next
			_Records = currentKV
		Else
			_Records = New ArrayList(0)		' No records
		End If

		Dim saveDeletedItems As String = CType(ViewState("DeletedRecords"), String)

		If Not IsNothing(saveDeletedItems) AndAlso saveDeletedItems <> "" Then
			' Deleted indexes are kept as strings, because IsRecordDeleted and DeleteRecord look
			' them up with recordIndex.ToString(). Storing integers here would make every lookup
			' miss.
			_DeletedRecords = New ArrayList(CType(Split(saveDeletedItems, ","), ICollection))
		Else
			_DeletedRecords = New ArrayList(0)
		End If
	End Sub

	Private Sub SaveDataToViewState()
		Dim tada As TableAccess = Me.GetTable

		' Record IDs and deleted indexes are written only for tables with a default key.
		' LoadDataFromViewState applies the same test before it reads them back.
		If tada.TableDefinition.IsHasDefaultKey Then
			' Save record ids to viewstate
			Dim kvCurrent As New ArrayList(_Records.Count)
			' A Nothing record is saved as an empty token, and so is a new record whose ID is
			' Nothing. On reload, a Nothing key is rebuilt as a fresh CreateRecord(), which keeps
			' new rows in their slots.
			For Each rec As IRecord In _Records
				If IsNothing(rec) Then
					' Add empty tokens
					kvCurrent.Add(Nothing)
				Else
					If tada.TableDefinition.IsHasPrimaryKey Then
						kvCurrent.Add(CType(rec, IRecordWithPrimaryKey).GetID())
					Else
						kvCurrent.Add(rec.GetDefaultID())
					End If
				End If
			Next

			Dim kvSave() As KeyValue = CType(kvCurrent.ToArray(GetType(KeyValue)), KeyValue())
			ViewState("RecordIDs") = KeyValue.SerializeValues(kvSave)

			If IsNothing(_DeletedRecords) OrElse _DeletedRecords.Count < 1 Then
				ViewState.Remove("DeletedRecords")
			Else
				ViewState("DeletedRecords") = Join(_DeletedRecords.ToArray(), ",")
			End If
		End If
	End Sub

	Private Sub LoadDataReaderFromViewState()
		' A reader restored here stops LoadData and EnsureDataReader from creating a new one. The
		' restored reader keeps its filters and sort order.
		If Not IsNothing(ViewState("DataReader")) Then
			_DataReader = DataReader.DeSerializeFromXml(CType(ViewState("DataReader"), String))
		End If
	End Sub

	Private Sub SaveDataReaderToViewState()
		If Not IsNothing(_DataReader) Then
			' If _DataReader is Nothing, no "DataReader" entry is written, and on postback the
			' reader is created later in LoadData.
			Dim temp As DataReader = _DataReader
			' set DataReader to null before serializing it, we don't want to serialize this data
			' since this won't load back
			_DataReader = Nothing
			ViewState("DataReader") = CType(temp.SerializeToXml("DataReader"), XmlNode).OuterXml
			_DataReader = temp
		End If
	End Sub

#End Region

	Protected Overridable Sub ExportData(ByVal tableUtil As TableAccess, ByVal filter As BaseFilter)
		Dim export As String = tableUtil.ExportRecordData(filter)
		NetUtils.WriteResponseAttachment(Page.Response, tableUtil.TableDefinition.Name & ".csv", export)
	End Sub

#Region " Load/Save view state "

	''' <summary>
	''' The base state must load first, or the ViewState reads below find nothing. TableName must be
	''' restored before LoadDataFromViewState, because that method calls GetTable.
	''' </summary>
	Protected Overrides Sub LoadViewState(ByVal savedState As Object)
		MyBase.LoadViewState(savedState)
		Try
            ' A key missing from view state converts to False, 0 or Nothing, not to the field
            ' initializers. For example, AllowPaging would become False. If any step fails, the
            ' fields already assigned keep their new values and only an alert is registered.
            _AllowFiltering = CType(ViewState("AllowFiltering"), Boolean)
            _AllowPaging = CType(ViewState("AllowPaging"), Boolean)
            _AllowSorting = CType(ViewState("AllowSorting"), Boolean)
            _IsDataCurrent = CType(ViewState("IsDataCurrent"), Boolean)
            _SuppressErrors = CType(ViewState("SuppressErrors"), Boolean)
            _ParentIdField = CType(ViewState("ParentIdField"), String)
            _TableName = CType(ViewState("TableName"), String)
            _CurrentPageIndex = CType(ViewState("CurrentPageIndex"), Integer)
            _PageSize = CType(ViewState("PageSize"), Integer)
            ' The count is restored so that PageCount and the PAGECOUNT redirect token work on a
            ' postback before any reload.
            _TotalRecordCount = CType(ViewState("TotalRecordCount"), Integer)
            _RecordViewstateLoadingMaxBatchSize = CType(ViewState("RecordViewstateLoadingMaxBatchSize"), Integer)
			_DataReaderFilter = CType(ViewState("DataReaderFilter"), String)
			_DataReaderSortBy = CType(ViewState("DataReaderSortBy"), String)
			_DataReaderAlwaysSortBy = CType(ViewState("DataReaderAlwaysSortBy"), String)
			LoadDataReaderFromViewState()
			LoadDataFromViewState()
        Catch ex As Exception
            BasePage.RegisterLoadViewStateExceptionAlert(Me, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every ViewState entry must be assigned before MyBase.SaveViewState runs, or it is not
    ''' included in the saved state.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
		' Skip this if this component is not initialized yet.
		If IsNothing(Me.GetTable) Then
			Return MyBase.SaveViewState()
		End If
        ViewState("AllowFiltering") = _AllowFiltering
        ViewState("AllowPaging") = _AllowPaging
        ViewState("AllowSorting") = _AllowSorting
        ViewState("IsDataCurrent") = _IsDataCurrent
        ViewState("SuppressErrors") = _SuppressErrors
        ViewState("ParentIdField") = _ParentIdField
        ViewState("TableName") = _TableName
        ViewState("CurrentPageIndex") = _CurrentPageIndex
        ViewState("PageSize") = _PageSize
        ViewState("TotalRecordCount") = _TotalRecordCount
        ViewState("RecordViewstateLoadingMaxBatchSize") = _RecordViewstateLoadingMaxBatchSize
		ViewState("DataReaderFilter") = _DataReaderFilter
		ViewState("DataReaderSortBy") = _DataReaderSortBy
		ViewState("DataReaderAlwaysSortBy") = _DataReaderAlwaysSortBy
		SaveDataToViewState()
		SaveDataReaderToViewState()
		Return MyBase.SaveViewState()
	End Function

#End Region

End Class


End Namespace
