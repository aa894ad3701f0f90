#Region " Namespaces "

Imports System.Web
Imports System.Web.UI
Imports System.Web.Caching
Imports System.IO
Imports System.Web.SessionState

#End Region

Namespace BaseClasses.Web.UI.ViewState

''' <summary>
''' Provides the utility functions that handle the page view state
''' </summary>
''' <remarks>
''' View State is a mechanism by which properties of an Object (e.g. web
''' control) are autosaved with every PostBack, and automatically
''' repopulated with the same values when retrieved from the client (if
''' EnableViewState flag is true, which it is by default).
''' 
''' This class can save the view state to a file, to the Cache, to the
''' Session or to hidden form fields, and load it back from there.
''' </remarks>

Public NotInheritable Class ViewStateUtils

	''' <summary>
	''' All members are Shared. The private constructor keeps callers from creating instances.
	''' </summary>
	Private Sub New() 'Class should not be allowed to be instantiated.
	End Sub

#Region " ViewState Form Field name "
	''' <summary>
	''' This is the standard hidden field in which ASP.NET posts a page's view state, so reading it
	''' returns the posted view state text.
	''' </summary>
	Private Const VIEWSTATE_FIELD_NAME As String = "__VIEWSTATE"
	''' <summary>
	''' This hidden field carries the cache or session key returned by the save methods, so the next
	''' postback can find the stored view state.
	''' </summary>
	Private Const VIEWSTATEKEY_FIELD_NAME As String = "__VIEWSTATEKEY"
#End Region

#Region " New Query Parameter "
	''' <summary>
	''' This parameter is stripped from the URL before the storage key is built, so its presence or
	''' value never changes the key for a page.
	''' </summary>
	Public Const REUSE_VIEWSTATE_URL_PARAM As String = "rpv"
#End Region

#Region " New Values for Reuse ViewState Query Parameter "
	Public Const REUSE_VIEWSTATE_YES As String = "y"
	Public Const REUSE_VIEWSTATE_PARTIAL As String = "p"
#End Region

#Region " ViewState Name Constants "

	''' <summary>
	''' This is the ViewState name for the AllowFiltering property on
	''' the DataGrid.
	''' </summary>
	Public Const VIEWSTATE_AllowFiltering As String = "AF"

	''' <summary>
	''' This is the ViewState name for the AllowPaging property on
	''' the DataGrid.
	''' </summary>
	Public Const VIEWSTATE_AllowPaging As String = "AP"

	''' <summary>
	''' This is the ViewState name for the AllowSorting property on
	''' the DataGrid.
	''' </summary>
	Public Const VIEWSTATE_AllowSorting As String = "AS"

	''' <summary>
	''' This is the ViewState name for the AutoGenerateItems property on
	''' the PickedListBox.
	''' </summary>
	Public Const VIEWSTATE_AutoGenerateItems As String = "AG"

	''' <summary>
	''' This is the ViewState name for the AutoLoadData property.
	''' </summary>
	Public Const VIEWSTATE_AutoLoadData As String = "AL"

	''' <summary>
	''' This is the ViewState name for the CaseSensitive property on
	''' the FieldFilterExpression
	''' </summary>
	Public Const VIEWSTATE_CaseSensitive As String = "CS"

	''' <summary>
	''' This is the viewstate name for the CheckedValue property
	''' on the CheckBox web control.
	''' </summary>
	Public Const VIEWSTATE_CheckedValue As String = "CV"

	''' <summary>
	''' This is the ViewState name for the Consumers property on
	''' the FieldColumn.
	''' </summary>
	Public Const VIEWSTATE_Consumers As String = "Co"

	''' <summary>
	''' This is the viewstate name for the CssClass property
	''' on the WebControl.
	''' </summary>
	Public Const VIEWSTATE_CssClass As String = "Css"

	''' <summary>
	''' This is the ViewState name for the CurrentPageIndex property on
	''' the DataGrid.
	''' </summary>
	Public Const VIEWSTATE_CurrentPageIndex As String = "CP"

	''' <summary>
	''' This is the ViewState name for the DataFormat property on
	''' the FieldColumn.
	''' </summary>
	Public Const VIEWSTATE_DataFormat As String = "DF"

	''' <summary>
	''' This is the ViewState name for the AlwaysSortBy list on
	''' the DataReader.
	''' </summary>
	Public Const VIEWSTATE_DataReaderAlwaysSortBy As String = "DS"

	''' <summary>
	''' This is the ViewState name for the Filter expression on
	''' the DataReader.
	''' </summary>
	Public Const VIEWSTATE_DataReaderFilter As String = "DF"

	''' <summary>
	''' This is the ViewState name for the SortBy list on
	''' the DataReader.
	''' </summary>
	Public Const VIEWSTATE_DataReaderSortBy As String = "DSB"

	''' <summary>
	''' This is the ViewState name for the DfkaPreloadingEnabled property.
	''' </summary>
	Public Const VIEWSTATE_DfkaPreloadingEnabled As String = "DE"

	''' <summary>
	''' This is the ViewState name for the DfkaPreloadingMaxBatchSize property.
	''' </summary>
	Public Const VIEWSTATE_DfkaPreloadingMaxBatchSize As String = "DB"

	''' <summary>
	''' Constant for display control viewstate element
	''' </summary>
	Public Const VIEWSTATE_DisplayControl As String = "DC"

	''' <summary>
	''' This is the Viewstate name for the EnableLoadData property.
	''' </summary>
	Public Const VIEWSTATE_EnableLoadData As String = "ELD"

	''' <summary>
	''' This is the viewstate name for the EnableSaveData property.
	''' </summary>
	Public Const VIEWSTATE_EnableSaveData As String = "ESD"

	''' <summary>
	''' This is the ViewState name for the Field property on
	''' the FieldColumn.
	''' </summary>
	Public Const VIEWSTATE_Field As String = "Fi"

	''' <summary>
	''' This is the ViewState name for the constituent fields list on
	''' the FieldColumn.
	''' </summary>
	Public Const VIEWSTATE_Fields As String = "Fs"

	''' <summary>
	''' This is the ViewState name for the FilterKey value on
	''' the DataGrid.
	''' </summary>
	Public Const VIEWSTATE_FilterKey As String = "FK"

	''' <summary>
	''' This is the ViewState name for the FirstPathValueText property on
	''' the TreeNavigator control.
	''' </summary>
	Public Const VIEWSTATE_FirstPathValueText As String = "FP"

	''' <summary>
	''' This is the ViewState name for the FirstSubcategoryField property on
	''' the TreeNavigator control.
	''' </summary>
	Public Const VIEWSTATE_FirstSubcategoryValueText As String = "FS"

	''' <summary>
	''' This is the Viewstate name for the Function property on
	''' the ValidateCompare web control.
	''' </summary>
	Public Const VIEWSTATE_Function As String = "Fu"

	''' <summary>
	''' This is the Viewstate name for the GroupName property.
	''' </summary>
	Public Const VIEWSTATE_GroupName As String = "GN"

	''' <summary>
	''' This is the unique ID of the group naming container which houses the
	''' button controls in a group
	''' </summary>
	Public Const VIEWSTATE_GroupNamingContainerUID As String = "GC"

	''' <summary>
	''' This is the ViewState name for the HtmlEncodeValue property on
	''' the BoundColumn.
	''' </summary>
	Public Const VIEWSTATE_HtmlEncodeValue As String = "HV"

	''' <summary>
	''' This is the ViewState name for the HtmlEncodeWhiteSpace property on
	''' the BoundColumn.
	''' </summary>
	Public Const VIEWSTATE_HtmlEncodeWhiteSpace As String = "HW"

	''' <summary>
	''' This is the ViewState name for the ImageUrlFormat property on
	''' the BoundColumn.
	''' </summary>
	Public Const VIEWSTATE_ImageUrlFormat As String = "IU"

	''' <summary>
	''' This is the viewstate name for the InitialValue property
	''' on the RequiredFieldValidator web control.
	''' </summary>
	Public Const VIEWSTATE_InitialValue As String = "IV"

	''' <summary>
	''' This is the viewstate name for the IsAutoFocus property
	''' </summary>
	Public Const VIEWSTATE_IsAutoFocus As String = "IF"

	''' <summary>
	''' This is the ViewState name for the IsDataCurrent property on
	''' a mapped field.
	''' </summary>
	Public Const VIEWSTATE_IsDataCurrent As String = "IC"

	''' <summary>
	''' This is the viewstate name for the IsRecordDataValid property
	''' on the mapped field
	''' </summary>
	Public Const VIEWSTATE_IsRecordDataValid As String = "IR"

	''' <summary>
	''' This is the ViewState name for the LoadData property on the
	''' Panel.
	''' </summary>
	Public Const VIEWSTATE_LoadData As String = "LD"

	''' <summary>
	''' This is the ViewState name for the MaxDisplayedValues property.
	''' </summary>
	Public Const VIEWSTATE_MaxDisplayedValues As String = "MD"

	''' <summary>
	''' This is the ViewState name for the MaxGeneratedItems property on
	''' the PickedListBox.
	''' </summary>
	Public Const VIEWSTATE_MaxGeneratedItems As String = "MG"

	''' <summary>
	''' This is the ViewState name for the MaxSubcategoryValues property on
	''' the TreeNavigator control.
	''' </summary>
	Public Const VIEWSTATE_MaxSubcategoryValues As String = "MS"

	''' <summary>
	''' This is the ViewState name for the Mode property on
	''' the FieldColumn.
	''' </summary>
	Public Const VIEWSTATE_Mode As String = "Mo"

	''' <summary>
	''' This is the ViewState name for the NextPrevYearIncrement property.
	''' </summary>
	Public Const VIEWSTATE_NextPrevYearIncrement As String = "NP"

	''' <summary>
	''' This is the ViewState name for the NextYearText property on the
	''' TimePeriodNavigator
	''' </summary>
	Public Const VIEWSTATE_NextYearText As String = "NY"

	''' <summary>
	''' This is the ViewState name for the NoSelectionText property.
	''' </summary>
	Public Const VIEWSTATE_NoSelectionText As String = "NS"

	''' <summary>
	''' This is the ViewState name for the NullValue property.
	''' </summary>
	Public Const VIEWSTATE_NullValueText As String = "NV"

	''' <summary>
	''' This is the ViewState name for the OnlyDisplayMatchableValues property
	''' on the PickedListBox.
	''' </summary>
	Public Const VIEWSTATE_OnlyDisplayMatchableValues As String = "OM"

	''' <summary>
	''' This is the ViewState name for the OnlySaveIfChanged property.
	''' </summary>
	Public Const VIEWSTATE_OnlySaveIfChanged As String = "OS"

	''' <summary>
	''' This is the ViewState name for the Operator property on
	''' the FieldFilterExpression
	''' </summary>
	Public Const VIEWSTATE_Operator As String = "Op"

	''' <summary>
	''' This is the ViewState name for the PageSize property on
	''' the DataGrid.
	''' </summary>
	Public Const VIEWSTATE_PageSize As String = "PS"

	''' <summary>
	''' This is the ViewState name for the ParentControl property.
	''' </summary>
	Public Const VIEWSTATE_ParentControlName As String = "PC"

	''' <summary>
	''' This is the ViewState name for the DependencyField property.
	''' </summary>
	Public Const VIEWSTATE_ParentIdField As String = "PI"

	''' <summary>
	''' This is the ViewState name for the DependencyFieldOfContainingControl
	''' property.
	''' </summary>
	Public Const VIEWSTATE_ParentIdFieldOfContainer As String = "PIC"

	''' <summary>
	''' This is the ViewState name for the PathContainerName property on
	''' the TreeNavigator control.
	''' </summary>
	Public Const VIEWSTATE_PathContainerName As String = "PCN"

	''' <summary>
	''' This is the ViewState template for the path/value separator on
	''' the TreeNavigator control.
	''' </summary>
	Public Const VIEWSTATE_PathValueSeparatorTemplate As String = "PV"

	''' <summary>
	''' This is the ViewState name for the PrevYearText property on the
	''' TimePeriodNavigator
	''' </summary>
	Public Const VIEWSTATE_PrevYearText As String = "PY"

	''' <summary>
	''' This is the ViewState name for the QueryParameters property on
	''' the FieldColumn.
	''' </summary>
	Public Const VIEWSTATE_QueryParameters As String = "QP"

	''' <summary>
	''' This is the ViewState name for the RecordId paramter on
	''' the FieldColumn.
	''' </summary>
	Public Const VIEWSTATE_RecordId As String = "Re"

	''' <summary>
	''' This is the ViewState name for the RecordIndex property on
	''' the DataGrid.
	''' </summary>
	Public Const VIEWSTATE_RecordIndex As String = "RI"

	''' <summary>
	''' This is the ViewState name for the
	''' RecordViewstateLoadingMaxBatchSize property.
	''' </summary>
	Public Const VIEWSTATE_RecordViewstateLoadingMaxBatchSize As String = "RV"

	''' <summary>
	''' This is the ViewState name for the RedirectArgument property on
	''' FieldColumn.
	''' </summary>
	Public Const VIEWSTATE_RedirectArgument As String = "RA"

	''' <summary>
	''' This is the ViewState name for the RedirectUrl property on
	''' FieldColumn.
	''' </summary>
	Public Const VIEWSTATE_RedirectUrl As String = "RU"

	''' <summary>
	''' This is the ViewState name for the RenderContentsOnly property on
	''' the FieldColumn.
	''' </summary>
	Public Const VIEWSTATE_RenderContentsOnly As String = "RC"

	''' <summary>
	''' This is the ViewState name for the RenderPasswordText property on
	''' the FieldColumn.
	''' </summary>
	Public Const VIEWSTATE_RenderPasswordText As String = "RP"

	''' <summary>
	''' This is the ViewState name for the RequiredRoles property on
	''' the WebControl.
	''' </summary>
	Public Const VIEWSTATE_RequiredRoles As String = "RR"

	''' <summary>
	''' This is the viewstate name for the ResetInitialValueOnLoad property
	''' on the mapped field.
	''' </summary>
	Public Const VIEWSTATE_ResetInitialValueOnLoad As String = "RIV"

	''' <summary>
	''' This is the ViewState name for the SaveData property on the
	''' Panel.
	''' </summary>
	Public Const VIEWSTATE_SaveData As String = "SD"

	''' <summary>
	''' This is the ViewState name for the selected category path
	''' and values on the TreeNavigator control.
	''' </summary>
	Public Const VIEWSTATE_SavedCategoryPathValues As String = "SC"

	''' <summary>
	''' This is the ViewState name for the SavedSubcategoryValueCount property
	''' on the TreeNavigator control.
	''' </summary>
	Public Const VIEWSTATE_SavedSubcategoryValueCount As String = "SS"

	''' <summary>
	''' This is the ViewState name for the ShowNextPrevYear property.
	''' </summary>
	Public Const VIEWSTATE_ShowNextPrevYear As String = "SN"

	''' <summary>
	''' This is the ViewState name for the StandAlone property on
	''' the FieldColumn.
	''' </summary>
	Public Const VIEWSTATE_StandAlone As String = "SA"

	''' <summary>
	''' This is the ViewState name for the
	''' SubcategoryContainerLabelName property on the TreeNavigator control.
	''' </summary>
	Public Const VIEWSTATE_SubcategoryContainerLabelName As String = "SL"

	''' <summary>
	''' This is the ViewState name for the
	''' SubcategoryContainerName property on the TreeNavigator control.
	''' </summary>
	Public Const VIEWSTATE_SubcategoryContainerName As String = "SCC"

	''' <summary>
	''' This is the ViewState name for the SuppressErrors property on
	''' the FieldColumn.
	''' </summary>
	Public Const VIEWSTATE_SuppressErrors As String = "Su"

	''' <summary>
	''' This is the ViewState name for the TableName property.
	''' </summary>
	Public Const VIEWSTATE_TableName As String = "Ta"

	''' <summary>
	''' This is the ViewState name for the TextFormat property on the
	''' BoundColumn.
	''' </summary>
	Public Const VIEWSTATE_TextFormat As String = "TF"

	''' <summary>
	''' This is the Viewstate name for the TimeString property.
	''' </summary>
	Public Const VIEWSTATE_TimeString As String = "TS"

	''' <summary>
	''' This is the ViewState name for the TotalRecordCount property on
	''' the PickedListBox.
	''' </summary>
	Public Const VIEWSTATE_TotalRecordCount As String = "TR"

	''' <summary>
	''' This is the ViewState name for the TreatOtherValuesAsChecked property
	''' on the PickedListBox.
	''' </summary>
	Public Const VIEWSTATE_TreatOtherValuesAsChecked As String = "TO"

	''' <summary>
	''' This is the viewstate name for the UncheckedValue property
	''' on the CheckBox web control.
	''' </summary>
	Public Const VIEWSTATE_UncheckedValue As String = "UV"

	''' <summary>
	''' This is the ViewState name for the UrlParam property on the
	''' PickedListBox.
	''' </summary>
	Public Const VIEWSTATE_UrlParam As String = "Ur"

	''' <summary>
	''' This is the ViewState name for the VirtualId parameter on
	''' the FieldColumn.
	''' </summary>
	Public Const VIEWSTATE_VirtualId As String = "VI"

	''' <summary>
	''' This is the ViewState name for the WindowArguments property on
	''' the WebControl.
	''' </summary>
	Public Const VIEWSTATE_WindowArguments As String = "WA"

	''' <summary>
	''' This is the ViewState name for the WindowFeatures property on
	''' the WebControl.
	''' </summary>
	Public Const VIEWSTATE_WindowFeatures As String = "WF"

	''' <summary>
	''' This is the ViewState name for the WindowName property on
	''' the WebControl.
	''' </summary>
	Public Const VIEWSTATE_WindowName As String = "WN"

	''' <summary>
	''' This is the ViewState name for the BaseTable ColumnTableName
	''' parameter on a column.
	''' </summary>
	Public Const VIEWSTATE__ColumnTableName As String = "_CT"

	''' <summary>
	''' This is the ViewState name for the BaseTable ColumnUniqueName
	''' parameter on a column.
	''' </summary>
	Public Const VIEWSTATE__ColumnUniqueName As String = "_CU"

	''' <summary>
	''' This is the viewstate name for the DataBoundRecord's check sum.
	''' </summary>
	Public Const VIEWSTATE__DataBoundRecordCheckSum As String = "_DB"

	''' <summary>
	''' This is the viewstate name for the DataBoundRecord's RecordId.
	''' </summary>
	Public Const VIEWSTATE__DataBoundRecordId As String = "_DR"

	''' <summary>
	''' This is the viewstate name for the DataBoundRecord's TableName.
	''' </summary>
	Public Const VIEWSTATE__DataBoundRecordTable As String = "_DT"

	''' <summary>
	''' This is the ViewState name for the BaseTable FileKey
	''' parameter on a column.
	''' </summary>
	Public Const VIEWSTATE__FileKey As String = "_FK"

	''' <summary>
	''' This is the ViewState name for the DataReader's Hilite settings
	''' </summary>
	Public Const VIEWSTATE__HiliteSettings As String = "_HS"

	''' <summary>
	''' This is the suffix applied to the hilited menu item ID
	''' </summary>
	Public Const VIEWSTATE__HilitedMenuItemIdSuffix As String = "_HMI"

	''' <summary>
	''' This is the ViewState name for the file info display flag
	''' </summary>
	Public Const VIEWSTATE__IsDisplayFileInfo As String = "_IF"

	''' <summary>
	''' This is the ViewState name for the IsDestroyed property.
	''' </summary>
	Public Const VIEWSTATE__isDestroyed As String = "_ID"

	''' <summary>
	''' This is the Viewstate name for the alternatingItemFrequency property on the DataListPanel
	''' </summary>
	Public Const VIEWSTATE__alternatingItemFrequency As String = "_aif"

	''' <summary>
	''' This is the Viewstate name for the alternatingItemOffset property on the DataListPanel
	''' </summary>
	Public Const VIEWSTATE__alternatingItemOffset As String = "_aio"

	''' <summary>
	''' This is the Viewstate name for the alwaysShowHeaderAndFooter property on the DataListPanel
	''' </summary>
	Public Const VIEWSTATE__alwaysShowHeaderAndFooter As String = "_ash"

	''' <summary>
	''' This is the Viewstate name for the separatorFrequency property on the DataListPanel
	''' </summary>
	Public Const VIEWSTATE__separatorFrequency As String = "_sf"

	''' <summary>
	''' This is the Viewstate name for the separatorOffset property on the DataListPanel
	''' </summary>
	Public Const VIEWSTATE__separatorOffset As String = "_so"

#End Region

#Region " Generic Load/Save Methods "

	''' <summary>
	''' Load ViewState from a file.
	''' </summary>
	''' <param name="filepath">The path of the file to open.</param>
	''' <returns>ViewState object</returns>
	''' <remarks>This method does not check to make sure that the user-specified
	''' file is a legitimate ViewState file or not. Any other file produces
	''' an error.</remarks>
	Public Shared Function LoadViewStateFromFile(ByVal filepath As String) As Object

		' Declared outside the Try so the Finally can reach it. It stays Nothing when the
		' constructor throws, for example on a missing file, and the Finally then has nothing to
		' close.
		Dim sr As StreamReader = Nothing

		Try
			sr = New StreamReader(filepath)

			' This formatter must match the one used when saving. Every method here takes it from
			' CreateFormatter, so files and strings written by this class can be read back.
			Dim formatter As LosFormatter = ViewStateUtils.CreateFormatter()
			' The Finally runs after Deserialize, so the reader is closed both on success and when
			' the file is not formatter output and Deserialize throws.
			Return formatter.Deserialize(sr)

		Finally
			If Not IsNothing(sr) Then
				sr.Close()
			End If
		End Try

	End Function

	''' <summary>
	''' Save ViewState to a file.
	''' </summary>
	''' <param name="viewState">The ViewState object being saved.</param>
	''' <param name="filepath">The path where the file should be saved.</param>
	''' <remarks>This method does not check to make sure that the user-specified
	''' file is not overwriting another file, so make sure that you only call this
	''' with the intent of overwriting.</remarks>
	Public Shared Sub SaveViewStateToFile(ByVal viewState As Object,
			ByVal filepath As String)

		Dim sw As StreamWriter = Nothing

		Try
			' StreamWriter opens in overwrite mode. It creates the file or truncates an existing
			' one.
			sw = New StreamWriter(filepath)

			Dim formatter As LosFormatter = ViewStateUtils.CreateFormatter()
			formatter.Serialize(sw, viewState)

		Finally
			If Not IsNothing(sw) Then
				' Close flushes the buffered text. If the writer were left open, the file could
				' stay short or empty.
				sw.Close()
			End If
		End Try

	End Sub

	''' <summary>
	''' Save ViewState to a temp file.
	''' </summary>
	''' <param name="viewState">The ViewState object being saved.</param>
	''' <returns>String representing the path to the temp file that the
	''' ViewState object was saved into.</returns>
	Public Shared Function SaveViewStateToTempFile(ByVal viewState As Object) As String

		' GetTempFileName creates an empty file with a unique name, which the next line
		' overwrites. The file is never deleted here. The caller owns it and must remove it.
		' GetTempFileName throws IOException when no unique name can be made.
		Dim filepath As String = Path.GetTempFileName()
		ViewStateUtils.SaveViewStateToFile(viewState, filepath)

		Return filepath

	End Function

	''' <summary>
	''' Deserializes the ViewState from a String.
	''' </summary>
	''' <param name="stateString">The String that was created using
	''' <see cref="SerializeViewStateToString">SerializeViewStateToString</see>.</param>
	''' <returns>The ViewState object.</returns>
	Public Shared Function DeserializeViewStateFromString(ByVal stateString As String) As Object

		Dim formatter As LosFormatter = ViewStateUtils.CreateFormatter()
		' This throws when the string was not produced with the same formatter settings as
		' CreateFormatter.
		Return formatter.Deserialize(stateString)

	End Function

	''' <summary>
	''' Creates the formatter used to serialize and deserialize ViewState,
	''' with message authentication based on the machine key.
	''' </summary>
	''' <returns>A LosFormatter instance.</returns>
	Private Shared Function CreateFormatter() As LosFormatter
		' Every serialize and deserialize call in this class goes through here. Changing these
		' arguments makes data stored before the change unreadable.
		Return New LosFormatter(True, String.Empty)
	End Function

	''' <summary>
	''' Serialize the ViewState object to a String.
	''' </summary>
	''' <param name="viewState">The ViewState that will be serialized.</param>
	''' <returns>A string representing the viewstate.</returns>
	Public Shared Function SerializeViewStateToString(ByVal viewState As Object) As String

		Dim sw As StringWriter = Nothing

		Try
			sw = New StringWriter
			Dim formatter As LosFormatter = ViewStateUtils.CreateFormatter()
			formatter.Serialize(sw, viewState)

			' The string is taken before the Finally closes the writer.
			Return sw.ToString

		Finally
			If Not IsNothing(sw) Then
				sw.Close()
			End If
		End Try

	End Function

#End Region

#Region " PageState Save Methods "

	''' <summary>
	''' Saves the ViewState to the Cache.
	''' </summary>
	''' <param name="viewState">The ViewState object to save.</param>
	''' <param name="p">The Page that the ViewState belongs to.</param>
	''' <returns>A string representing the object key pointing to
	''' the viewstate in cache.</returns>
	Public Shared Function SaveViewStateToCache(ByVal viewState As Object,
			ByVal p As Page) As String

		' The key ends in a new GUID, so each call stores a separate entry rather than replacing
		' earlier view state for the same page. The caller must keep the returned key, normally in
		' the __VIEWSTATEKEY field, to load the entry back. This needs p.Session.
		Dim key As String = ViewStateUtils.GetRandomKey(p.Session, p)

		ViewStateUtils.SaveViewStateToCache(viewState, p, key)

		Return key

	End Function

	''' <summary>
	''' Load ViewState from the Cache.
	''' </summary>
	''' <param name="p">The Page that this viewstate belongs to.</param>
	''' <param name="key">The cache key where this viewstate was saved
	''' to earlier.</param>
	''' <returns>ViewState object.</returns>
	Public Shared Function LoadViewStateFromCache(ByVal p As Page,
			ByVal key As String) As Object

		' The cache holds the serialized string, not the view state object.
		Dim viewState As Object = ViewStateUtils.LoadViewStateFromCache(key,
         p.Cache)

		' Nothing means the entry expired, was evicted or was never stored under this key. In that
		' case Nothing is returned unchanged.
		If Not IsNothing(viewState) Then
			' viewState is a String, so we need to deserialize it
			viewState = ViewStateUtils.DeserializeViewStateFromString(CType(viewState, String))
		End If

		Return viewState

	End Function

	''' <summary>
	''' Save ViewState to Cache.
	''' </summary>
	''' <param name="viewState">ViewState to save.</param>
	''' <param name="p">Page that this viewstate belongs to.</param>
	''' <param name="key">Key to use when saving to cache.</param>
	Public Shared Sub SaveViewStateToCache(ByVal viewState As Object,
			ByVal p As Page,
			ByVal key As String)

		Dim vs As String

		' vs is now a String representation of the ViewState object.
		vs = ViewStateUtils.SerializeViewStateToString(viewState)

		If Not IsNothing(vs) Then

			Dim timeout As TimeSpan

			' The sliding expiry is one minute longer than the session timeout, so the entry
			' outlives the session that refers to it. For example, a Session.Timeout of 20 gives
			' 21 minutes after the last access. A zero or negative timeout falls back to 24 hours.
			If p.Session.Timeout > 0 Then
				timeout = New TimeSpan(0, p.Session.Timeout + 1, 0)
			Else
				timeout = New TimeSpan(24, 0, 0)
			End If

			ViewStateUtils.SaveViewStateToCache(vs, key, p.Cache, timeout)

		End If

	End Sub

	''' <summary>
	''' Load ViewState from Cache.
	''' </summary>
	''' <param name="key">Key to use when loading from cache.</param>
	''' <param name="c">The Cache object.</param>
	''' <returns>ViewState object loaded from cache.</returns>
	Public Shared Function LoadViewStateFromCache(ByVal key As String,
			ByVal c As Cache) As Object

		' A Nothing key is rejected with the parameter name before the cache is touched.
		If IsNothing(key) Then
			Throw New ArgumentNullException("key")
		End If

		Dim viewState As Object = c.Get(key)
		Return viewState

	End Function

	''' <summary>
	''' Saves ViewState to Cache, given a key and timeout value.
	''' </summary>
	''' <param name="viewState">ViewState to save.</param>
	''' <param name="key">Key to use when saving to cache.</param>
	''' <param name="c">The Cache object.</param>
	''' <param name="timeout">Expiration time for this cache entry.</param>
	Public Shared Sub SaveViewStateToCache(ByVal viewState As Object,
	   ByVal key As String, ByVal c As Cache,
	   ByVal timeout As TimeSpan)

		If IsNothing(key) Then
			Throw New ArgumentNullException("key")
		End If

		Dim vs As Object = viewState

		' A Nothing value is not stored, so any earlier entry under the same key stays in place.
		If Not IsNothing(vs) Then

			' Date.MaxValue means no absolute expiry, so only the sliding timeout applies. Insert
			' replaces an entry that already has this key. High priority makes the entry one of
			' the last the cache drops under memory pressure. No dependency or removal callback is
			' attached.
			c.Insert(key, vs, Nothing, Date.MaxValue, timeout,
					 CacheItemPriority.High, Nothing)

		Else
			' We should not save null viewstate!
		End If

	End Sub

#End Region

#Region " SessionState Save Methods "

	''' <summary>
	''' Save ViewState to Session.
	''' </summary>
	''' <param name="viewState">ViewState object to save.</param>
	''' <param name="p">Page that this ViewState belongs to.</param>
	''' <returns>String representing where the ViewState was saved.</returns>
	Public Shared Function SaveViewStateToSession(ByVal viewState As Object,
			ByVal p As Page) As String

		' Only BasePage pages get the session check. Other pages go straight to building the key.
		If TypeOf p Is BasePage Then
			Dim bp As BasePage = CType(p, BasePage)

			' Nothing is returned instead of a key. A caller that later passes it to
			' LoadViewStateFromSession gets ArgumentNullException.
			If Not bp.IsSessionValid Then
				' no session exists
				Return Nothing
			End If
		End If

		' A new GUID is used per call, so every save takes a new session slot. Older slots stay in
		' the session until it ends or the caller removes them.
		Dim key As String = ViewStateUtils.GetRandomKey(p.Session, p)

		ViewStateUtils.SaveViewStateToSession(viewState, p, key)
		Return key

	End Function

	''' <summary>
	''' Load ViewState from Session.
	''' </summary>
	''' <param name="p">Page that this ViewState belongs to.</param>
	''' <param name="key">The session key where this ViewState was
	''' saved to.</param>
	''' <returns>The ViewState object.</returns>
	Public Shared Function LoadViewStateFromSession(ByVal p As Page,
			ByVal key As String) As Object

		Dim viewState As Object = ViewStateUtils.LoadViewStateFromSession(key,
		   p.Session)
		Return viewState

	End Function

	''' <summary>
	''' Save ViewState to Session.
	''' </summary>
	''' <param name="viewState">ViewState object to save.</param>
	''' <param name="p">Page that this ViewState belongs to.</param>
	''' <param name="key">The session key to save this ViewState at.</param>
	Public Shared Sub SaveViewStateToSession(ByVal viewState As Object,
			ByVal p As Page,
			ByVal key As String)

		ViewStateUtils.SaveViewStateToSession(viewState, key, p.Session)

	End Sub

	''' <summary>
	''' Load ViewState from Session.
	''' </summary>
	''' <param name="key">The session key where this ViewState was
	''' saved to.</param>
	''' <param name="s">Session object.</param>
	''' <returns>The ViewState object.</returns>
	Public Shared Function LoadViewStateFromSession(ByVal key As String,
			ByVal s As HttpSessionState) As Object

		If IsNothing(key) Then
			Throw New ArgumentNullException("key")
		End If

		' A key with no entry yields Nothing, which is returned as is.
		Dim viewState As Object = s(key)

		' Out-of-process modes hold the formatter string, while InProc holds the object itself.
		' Under those modes, any String read here is passed to the formatter. A String saved
		' unchanged must therefore already be formatter output.
		If Not s.Mode = SessionStateMode.InProc AndAlso TypeOf (viewState) Is String Then
			viewState = ViewStateUtils.DeserializeViewStateFromString(DirectCast(viewState,
			   String))
		End If

		Return viewState

	End Function

	''' <summary>
	''' Save ViewState to Session.
	''' </summary>
	''' <param name="viewState">ViewState object to save.</param>
	''' <param name="key">The session key to save this ViewState at.</param>
	''' <param name="s">The Session object.</param>
	Public Shared Sub SaveViewStateToSession(ByVal viewState As Object,
			ByVal key As String, ByVal s As HttpSessionState)

		If IsNothing(key) Then
			Throw New ArgumentNullException("key")
		End If

		' A value that is already a String is stored unchanged rather than serialized a second
		' time.
		If Not s.Mode = SessionStateMode.InProc AndAlso Not TypeOf (viewState) Is String Then
			viewState = ViewStateUtils.SerializeViewStateToString(viewState)
		End If

		' Under InProc the object is stored without serialization.
		s(key) = viewState

	End Sub

#End Region

#Region " Utils to Get key for saving viewstate "

	''' <summary>
	''' Computes the default key prefix for saving viewstate.
	''' </summary>
	''' <param name="s">Session object.</param>
	''' <returns>Default key prefix for the given session.</returns>
	''' <remarks>
	''' If you need to know where the viewstate is saved
	''' in the cache or session for debugging purposes, then you can
	''' use this function and use your current session to figure out
	''' what keys to check.
	''' </remarks>
	Public Shared Function GetDefaultKey(ByVal s As HttpSessionState) As String
		' The session ID keeps keys from different sessions apart. For example, SessionID "abc"
		' gives "CachedPageState:abc".
		Return "CachedPageState:" + s.SessionID
	End Function

	''' <summary>
	''' Computes the default key prefix for saving viewstate.
	''' </summary>
	''' <param name="s">Session object.</param>
	''' <param name="url">The Uri for the page.</param>
	''' <returns>Default key prefix for the given session.</returns>
	''' <remarks>
	''' If you need to know where the viewstate is saved
	''' in the cache or session for debugging purposes, then you can
	''' use this function and use your current session to figure out
	''' what keys to check.
	''' </remarks>
	Public Shared Function GetDefaultKey(ByVal s As HttpSessionState,
			ByVal url As Uri) As String

		' The rpv parameter is removed so the same page gets the same key whether or not the reuse
		' flag is in the URL.
		Dim pageUrl As String = BaseClasses.Utils.NetUtils.RemoveUrlParam(
		   url.PathAndQuery, REUSE_VIEWSTATE_URL_PARAM, -1, True, False,
		   False)

		' For example, pageUrl "/a.aspx?x=1&y=2" in session "abc" gives
		' "CachedPageState:abc:/a.aspx?x=1%26y=2", which carries no literal ampersand.
		Return ViewStateUtils.GetDefaultKey(s) & ":" & _
		   (pageUrl.Replace("&", "%26"))

	End Function

	''' <summary>
	''' Computes the default key prefix for saving viewstate.
	''' </summary>
	''' <param name="s">Session object.</param>
	''' <param name="p">Page object.</param>
	''' <param name="g">GUID to use when creating this key.</param>
	''' <returns>Default key prefix for the given session.</returns>
	''' <remarks>
	''' If you need to know where the viewstate is saved
	''' in the cache or session for debugging purposes, then you can
	''' use this function and use your current session and the
	''' GUID from the randomized key to figure out
	''' what keys to check.
	''' </remarks>
	Public Shared Function GetDefaultKey(ByVal s As HttpSessionState,
			ByVal p As Page,
			ByVal g As Guid) As String
		' The page key is followed by ":" and the GUID text. The session and URL are read from the
		' page.
		Return ViewStateUtils.GetDefaultKey(p.Session, p.Request.Url) & ":" &
		   g.ToString()
	End Function

	''' <summary>
	''' Computes a default key for saving viewstate.
	''' </summary>
	''' <param name="s">Session object.</param>
	''' <param name="p">Page object.</param>
	''' <returns>Key to use for saving viewstate.</returns>
	Public Shared Function GetRandomKey(ByVal s As HttpSessionState,
			ByVal p As Page) As String
		Return ViewStateUtils.GetDefaultKey(p.Session, p, Guid.NewGuid)
	End Function

#End Region

#Region " Get/Set ViewState Key and Value Form fields "

	''' <summary>
	''' Get the ViewState Form field value.
	''' </summary>
	''' <param name="r">HTTPRequest object.</param>
	''' <returns>ViewState from the Form field value.</returns>
	Public Shared Function GetViewStateFormFieldValue(ByVal r As HttpRequest) As String

		' This returns Nothing when the request posted no such field, for example on a first GET.
		Return r.Form(VIEWSTATE_FIELD_NAME)

	End Function

	''' <summary>
	''' Get the ViewState Form field value.
	''' </summary>
	''' <param name="p">Page object.</param>
	''' <returns>ViewState from the Form field value.</returns>
	Public Shared Function GetViewStateFormFieldValue(ByVal p As Page) As String
		Return ViewStateUtils.GetViewStateFormFieldValue(p.Request)
	End Function

	''' <summary>
	''' Add the ViewState field to the Form.
	''' </summary>
	''' <param name="p">Page to save the ViewState on.</param>
	''' <param name="value">The value to save on the Form field.</param>
	Public Shared Sub SetViewStateFormFieldValue(ByVal p As Page,
	  ByVal value As String)

		' The field is written only if this is called before the page renders its form.
		p.ClientScript.RegisterHiddenField(VIEWSTATE_FIELD_NAME, value)

	End Sub

	''' <summary>
	''' Get the ViewStateKey Form field value.
	''' </summary>
	''' <param name="r">HTTPRequest object.</param>
	''' <returns>ViewState key from the Form field value.</returns>
	Public Shared Function GetViewStateKeyFormFieldValue(ByVal r As HttpRequest) _
	   As String

		' This returns Nothing when the field was not posted. Passing that Nothing to a Load
		' method throws ArgumentNullException.
		Return r.Form(VIEWSTATEKEY_FIELD_NAME)

	End Function

	''' <summary>
	''' Get the ViewStateKey Form field value.
	''' </summary>
	''' <param name="p">Page object.</param>
	''' <returns>ViewState key from the Form field value.</returns>
	Public Shared Function GetViewStateKeyFormFieldValue(ByVal p As Page) As String
		Return ViewStateUtils.GetViewStateKeyFormFieldValue(p.Request)
	End Function

	''' <summary>
	''' Add the ViewStateKey field to the Form.
	''' </summary>
	''' <param name="p">Page to save the ViewStateKey on.</param>
	''' <param name="value">The value to save on the Form field.</param>
	Public Shared Sub SetViewStateKeyFormFieldValue(ByVal p As Page,
	   ByVal value As String)

		p.ClientScript.RegisterHiddenField(VIEWSTATEKEY_FIELD_NAME, value)

	End Sub

#End Region

#Region " Public Utils for Save and Get data from bag "

	''' <summary>
	''' Save a value to the statebag.  If it is the default
	''' value, then it is removed from the bag.
	''' </summary>
	''' <param name="bag">ViewState bag.</param>
	''' <param name="itemName">Name of the item to save.</param>
	''' <param name="value">Value to save.</param>
	''' <param name="defaultValue">Default value of the item.  If the value is
	''' equal to the default value, then it is just removed from the StateBag so
	''' we don't take extra space in the ViewState string.</param>
	Public Shared Sub SaveItem(ByVal bag As StateBag, ByVal itemName As String,
	   ByVal value As String, ByVal defaultValue As String)

		' A Nothing value clears the item, so GetString then returns its own defaultValue.
		If IsNothing(value) Then
			bag.Remove(itemName)
		ElseIf Not IsNothing(defaultValue) AndAlso (value = defaultValue) Then
			bag.Remove(itemName)
		Else
			bag(itemName) = value
		End If

	End Sub

	''' <summary>
	''' Save a value to the statebag.  If it is the default
	''' value, then it is removed from the bag.
	''' </summary>
	''' <param name="bag">ViewState bag.</param>
	''' <param name="itemName">Name of the item to save.</param>
	''' <param name="value">Value to save.</param>
	''' <param name="defaultValue">Default value of the item.  If the value is
	''' equal to the default value, then it is just removed from the StateBag so
	''' we don't take extra space in the ViewState string.</param>
	Public Shared Sub SaveItem(ByVal bag As StateBag, ByVal itemName As String,
	   ByVal value As Boolean, ByVal defaultValue As Boolean)

		If (value = defaultValue) Then
			bag.Remove(itemName)
		Else
			' Stored as a boxed Boolean. Only GetBoolean can read it back.
			bag(itemName) = value
		End If

	End Sub

	''' <summary>
	''' Save a value to the statebag.  If it is the default
	''' value, then it is removed from the bag.
	''' </summary>
	''' <param name="bag">ViewState bag.</param>
	''' <param name="itemName">Name of the item to save.</param>
	''' <param name="value">Value to save.</param>
	''' <param name="defaultValue">Default value of the item.  If the value is
	''' equal to the default value, then it is just removed from the StateBag so
	''' we don't take extra space in the ViewState string.</param>
	Public Shared Sub SaveItem(ByVal bag As StateBag, ByVal itemName As String,
	   ByVal value As Integer, ByVal defaultValue As Integer)

		' Stored as a boxed Integer. Use GetInt32 to read it, because GetInt16's DirectCast of a
		' boxed Integer throws InvalidCastException.
		If (value = defaultValue) Then
			bag.Remove(itemName)
		Else
			bag(itemName) = value
		End If

	End Sub

	''' <summary>
	''' Save a value to the statebag.  If it is the default
	''' value, then it is removed from the bag.
	''' </summary>
	''' <param name="bag">ViewState bag.</param>
	''' <param name="itemName">Name of the item to save.</param>
	''' <param name="value">Value to save.</param>
	''' <param name="defaultValue">Default value of the item.  If the value is
	''' equal to the default value, then it is just removed from the StateBag so
	''' we don't take extra space in the ViewState string.</param>
	Public Shared Sub SaveItem(ByVal bag As StateBag, ByVal itemName As String,
	   ByVal value As Short, ByVal defaultValue As Short)

		If (value = defaultValue) Then
			bag.Remove(itemName)
		Else
			' Stored as a boxed Short. Use GetInt16 to read it, because GetInt32's DirectCast of a
			' boxed Short throws InvalidCastException.
			bag(itemName) = value
		End If

	End Sub

	''' <summary>
	''' Save a value to the statebag.  If it is the default
	''' value, then it is removed from the bag.
	''' </summary>
	''' <param name="bag">ViewState bag.</param>
	''' <param name="itemName">Name of the item to save.</param>
	''' <param name="value">Value to save.</param>
	''' <param name="defaultValue">Default value of the item.  If the value is
	''' equal to the default value, then it is just removed from the StateBag so
	''' we don't take extra space in the ViewState string.</param>
	Public Shared Sub SaveItem(ByVal bag As StateBag, ByVal itemName As String,
	   ByVal value As BaseClasses.Data.BaseTable,
	   ByVal defaultValue As BaseClasses.Data.BaseTable)

		If IsNothing(value) Then
			bag.Remove(itemName)
		ElseIf Not IsNothing(defaultValue) AndAlso BaseClasses.Data.BaseTable.Equals(value,
			defaultValue) Then
			bag.Remove(itemName)
		Else
			' The table is stored as an XML string, so it must be read with GetBaseTable. The
			' Nothing default passed on makes SaveItem always store the string.
			Dim valueString As String = BaseClasses.Data.BaseTable.SerializeToXml(value)
			SaveItem(bag, itemName, valueString, Nothing)
		End If

	End Sub

	''' <summary>
	''' Save a DataReader to the statebag, as the XML string of its table, filter and sort
	''' orders. A Nothing value, or one equal to the default, is removed from the bag.
	''' </summary>
	Public Shared Sub SaveItem(ByVal bag As StateBag, ByVal itemName As String,
	   ByVal value As BaseClasses.Data.DataReader,
	   ByVal defaultValue As BaseClasses.Data.DataReader)

		If IsNothing(value) OrElse Object.ReferenceEquals(value, defaultValue) Then
			bag.Remove(itemName)
		Else
			SaveItem(bag, itemName, value.SerializeToXml(itemName).OuterXml, Nothing)
		End If

	End Sub

	''' <summary>
	''' Get a String from the statebag.
	''' </summary>
	''' <param name="bag">ViewState bag.</param>
	''' <param name="itemName">Name of the item to load.</param>
	''' <param name="defaultValue">Value used if there is no value was found
	''' in the bag.</param>
	''' <returns>Value in the bag or defaultValue</returns>
	Public Shared Function GetString(ByVal bag As StateBag, ByVal itemName As _
			String, ByVal defaultValue As String) As String

		Dim value As Object = bag(itemName)

		If IsNothing(value) Then
			Return defaultValue
		Else
			' DirectCast throws InvalidCastException if the item holds another type, such as a
			' value saved through the Integer overload.
			Return DirectCast(value, String)
		End If

	End Function

	''' <summary>
	''' Get a Boolean from the statebag.
	''' </summary>
	''' <param name="bag">ViewState bag.</param>
	''' <param name="itemName">Name of the item to load.</param>
	''' <param name="defaultValue">Value used if there is no value was found
	''' in the bag.</param>
	''' <returns>Value in the bag or defaultValue</returns>
	Public Shared Function GetBoolean(ByVal bag As StateBag, ByVal itemName As _
			String, ByVal defaultValue As Boolean) As Boolean

		Dim value As Object = bag(itemName)

		If IsNothing(value) Then
			Return defaultValue
		Else
			Return DirectCast(value, Boolean)
		End If

	End Function

	''' <summary>
	''' Get a Integer from the statebag.
	''' </summary>
	''' <param name="bag">ViewState bag.</param>
	''' <param name="itemName">Name of the item to load.</param>
	''' <param name="defaultValue">Value used if there is no value was found
	''' in the bag.</param>
	''' <returns>Value in the bag or defaultValue</returns>
	Public Shared Function GetInt32(ByVal bag As StateBag, ByVal itemName As _
			String, ByVal defaultValue As Integer) As Integer

		Dim value As Object = bag(itemName)

		If IsNothing(value) Then
			Return defaultValue
		Else
			Return DirectCast(value, Int32)
		End If

	End Function

	''' <summary>
	''' Get a Short from the statebag.
	''' </summary>
	''' <param name="bag">ViewState bag.</param>
	''' <param name="itemName">Name of the item to load.</param>
	''' <param name="defaultValue">Value used if there is no value was found
	''' in the bag.</param>
	''' <returns>Value in the bag or defaultValue</returns>
	Public Shared Function GetInt16(ByVal bag As StateBag, ByVal itemName As _
			String, ByVal defaultValue As Short) As Short

		Dim value As Object = bag(itemName)

		If IsNothing(value) Then
			Return defaultValue
		Else
			Return DirectCast(value, Int16)
		End If

	End Function

	''' <summary>
	''' Get a BaseTable from the statebag.
	''' </summary>
	''' <param name="bag">ViewState bag.</param>
	''' <param name="itemName">Name of the item to load.</param>
	''' <param name="defaultValue">Value used if there is no value was found
	''' in the bag.</param>
	''' <returns>Value in the bag or defaultValue</returns>
	Public Shared Function GetBaseTable(ByVal bag As StateBag, ByVal itemName As _
			String, ByVal defaultValue As BaseClasses.Data.BaseTable) _
			As BaseClasses.Data.BaseTable

		' This reads the XML string written by the BaseTable SaveItem. A missing item returns
		' defaultValue without any deserialization.
		Dim valueString As String = GetString(bag, itemName, Nothing)
		If IsNothing(valueString) Then
			Return defaultValue
		Else
			Return BaseClasses.Data.BaseTable.DeserializeFromXml(valueString)
		End If

	End Function

	''' <summary>
	''' Get a DataReader from the statebag: the one written by the DataReader SaveItem.
	''' </summary>
	Public Shared Function GetDataReader(ByVal bag As StateBag, ByVal itemName As _
			String, ByVal defaultValue As BaseClasses.Data.DataReader) _
			As BaseClasses.Data.DataReader

		Dim valueString As String = GetString(bag, itemName, Nothing)
		If IsNothing(valueString) Then
			Return defaultValue
		Else
			Return BaseClasses.Data.DataReader.DeSerializeFromXml(valueString)
		End If

	End Function

	''' <summary>
	''' Gets a copy of all the keys present in the StateBag
	''' </summary>
	''' <param name="bag">The StateBag instance to get the keys from</param>
	''' <returns>string[]</returns>
	''' <remarks>
	''' This is provided so that we don't have a direct dependency on the
	''' inner object. All our code should access properties of our own object
	''' so that we have the opportunity to encapsulate the state internally
	''' in future releases.
	''' </remarks>
	Public Shared Function GetKeys(ByVal bag As StateBag) As String()
		' The array is sized by Count at the time of the call and is separate from the bag, so the
		' bag can change while callers walk it. For example, three keys give a three-element
		' array.
		Dim Keys As String() = CType(Array.CreateInstance(GetType(String), bag.Keys.Count), String())
		bag.Keys.CopyTo(Keys, 0)
		Return Keys
	End Function

	''' <summary>
	''' Gets a copy of all the values present in the StateBag
	''' </summary>
	''' <param name="bag">The StateBag instance to get the values from</param>
	''' <returns>StateItem[]</returns>
	''' <remarks>
	''' This is provided so that we don't have a direct dependency on the
	''' inner object. All our code should access properties of our own object
	''' so that we have the opportunity to encapsulate the state internally
	''' in future releases.
	''' </remarks>
	Public Shared Function GetValues(ByVal bag As StateBag) As StateItem()
		' The array is new, but its StateItem objects are the ones held in the bag. Changing an
		' element therefore changes the bag.
		Dim Values As StateItem() = CType(Array.CreateInstance(GetType(StateItem), bag.Values.Count), StateItem())
		bag.Values.CopyTo(Values, 0)
		Return Values
	End Function

#End Region

End Class

End Namespace
