' Drives a drill-down category filter over a filterable data source. It builds a DrillDownFilter
' from the comma-separated column names in Fields and stores it in the data reader's filter under
' a key made from the parent's UniqueID and FilterKey. It then renders a trail of link buttons for
' the chosen levels and a drop-down of values for the next level. Clicks on the trail and changes
' in the drop-down arrive in OnApplicationEvent as Search events and are re-raised as FilterData
' events that wrap the original args. Filter unwraps those args to append a value or reset the
' depth, and OnDataBinding redraws everything from the shared filter. On postbacks with no filter
' yet, Load rebuilds the controls from values kept in view state so their events can still fire.
Option Strict On
Option Explicit On

Imports BaseClasses.Data
Imports BaseClasses.Resources
Imports BaseClasses.Utils
Imports BaseClasses.Web.UI.ViewState
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace BaseClasses.Web.UI.WebControls

''' <summary>
''' Fields is the designer's default property; its column names, in order, become the drill-down
''' levels that CreateCategoryFilter adds to the filter.
''' </summary>
<ToolboxData("<{0}:CategoryFilterControl runat=server></{0}:CategoryFilterControl>"), DefaultProperty("Fields")> _
Public Class CategoryFilterControl
	Inherits System.Web.UI.WebControls.WebControl
Implements BaseClasses.IEventConsumer, BaseClasses.IEventProducer, BaseClasses.IFilterComponent

	''' <summary>
	''' Used as the CommandArgument of the first trail button and as the depth of the lone label
	''' when nothing is chosen, so clicking that button resets the drill-down to its top level.
	''' </summary>
	Private Const CATEGORY_ALL_DEPTH As Integer = 0    ' depth 0 represents all categories

#Region "Event definitions"

	' The EventProducer pattern calls for the child control (i.e. the WebControl or GridControl) to fire an
	' event when an application event is to be broadcast.  The ApplicationContainer will take care of
	' calling the appropriate event handlers for us in this scenario.  We need to simply define the event
	' that we would like our parent to call on its behalf.  Below is the definition for the ApplicationEvent,
	' which is based on a delegate (e.g. ApplicationEventEventHandler) which is defined in the IEventProducer
	' interface.  The event's name must be "ApplicationEvent" for the ApplicationContainer to identify it as
	' an application event.
	Public Event ApplicationEvent(ByVal args As BaseClasses.ApplicationEventArgs) _
					Implements BaseClasses.IEventProducer.ApplicationEvent

	' Raise the application event.  The event will be handled by the container page declared in the ASPX file.
	Private Sub RaiseApplicationEvent(ByVal args As BaseClasses.ApplicationEventArgs)

		' Handlers run with the original EventSource, before the source is replaced below; only
		' the redirect sees the substituted source.
		RaiseEvent ApplicationEvent(args)

		' When this control sits directly inside a user control, the redirect is attributed to
		' that user control rather than to this control.
		If TypeOf CType(args.EventSource, System.Web.UI.Control).Parent Is System.Web.UI.UserControl Then
			args.EventSource = CType(args.EventSource, System.Web.UI.Control).Parent
		End If

		' Requires the hosting page to derive from BasePage; CType throws an InvalidCastException
		' for any other page type.
		CType(Me.Page, BaseClasses.Web.UI.BasePage).RedirectAfterEvent(args)

	End Sub	' RaiseApplicationEvent
	
#End Region

#Region "EventConsumer framework"

	''' <summary>
	''' Hooks up the consumers named in the Consumers property; the private wrapper below exposes
	''' this to the IEventProducer interface.
	''' </summary>
	Protected Sub RegisterEventConsumers()

		BaseClasses.Utils.MiscUtils.RegisterEventConsumers(Me, Consumers, False)

	End Sub	' RegisterEventConsumers

	''' <summary>
	''' Kept private so the interface member doesn't add a second public name; it delegates to the
	''' protected method so both paths behave the same.
	''' </summary>
	Private Sub RegisterEventConsumersIEventConsumer() _
					Implements BaseClasses.IEventProducer.RegisterEventConsumers

		RegisterEventConsumers()

	End Sub	' RegisterEventConsumersIEventConsumer

	''' <summary>
	''' Auto-implemented; its backing field _Consumers is written and read by SaveViewState and
	''' LoadViewState, so the setting survives postbacks.
	''' </summary>
	<Category("Behavior"), Bindable(True), DefaultValue("")> Public Property Consumers() As String _
					Implements BaseClasses.IEventProducer.Consumers

#End Region

#Region "Event consumer interface implementations"

	''' <summary>
	''' Receives trail clicks (wired in CreateCategoryPathButton), drop-down changes (via
	''' SubcategoryDropDownList_SelectedIndexChanged), and data events from the filtered component.
	''' </summary>
	Public Sub OnApplicationEvent(ByVal args As BaseClasses.ApplicationEventArgs) _
					Implements BaseClasses.IEventConsumer.OnApplicationEvent

		Try
			Select Case args.EventType
			' The incoming args are passed as InnerEventArgs; Filter later reads their EventSource
			' to learn which control the user clicked.
			Case BaseClasses.ApplicationEventArgs.EventTypes.Search
				' we need to update the filter object before anyone calls Filter()
				RaiseApplicationEvent(New BaseClasses.ApplicationEventArgs(Me, _
																						BaseClasses.ApplicationEventArgs.EventTypes.FilterData, _
																						Nothing, _
																						args))
			' Adopts the sender as the data source and rebinds, which runs OnDataBinding to redraw
			' the trail, drop-down and label from the updated filter.
			Case BaseClasses.ApplicationEventArgs.EventTypes.DataChanged
				Me.FilterComponent = CType(args.EventSource, BaseClasses.IFilterable)
				Me.DataBind()
			' A new data reader carries a fresh filter set, so the category filter must be added
			' to it again before the query is built.
			Case BaseClasses.ApplicationEventArgs.EventTypes.DataReaderCreated

				Me.FilterComponent = CType(args.EventSource, BaseClasses.IFilterable)

				If IsNothing(GetCategoryFilter()) Then
					' create filter object if not yet created (use default values)
					CreateCategoryFilter()
				End If

			End Select
		Catch ex As Exception
			' Every exception here is logged as a warning and swallowed, so a failing event never
			' breaks the page; {0} in the format is the line break.
			Dim fmt As String = "Unexpected exception in {1}.{0}" & _
								 "Page: {2}.{0}" & _
								 "URL: {3}.{0}" & _
								 "Event: {4}.{0}" & _
								 "Details:{0}{5}"
			' args is formatted through its own ToString for the "Event" line of the log entry.
			Dim detailsMsg = String.Format(fmt, vbCrLf, _
														"CategoryFilterControl.OnApplicationEvent", _
														Me.Page.Request.CurrentExecutionFilePath, _
														Me.Page.Request.Url, _
														args, _
														ex.ToString)
			BaseClasses.Utils.MiscUtils.LogApplicationEvent(detailsMsg, Diagnostics.EventLogEntryType.Warning)
		End Try

	End Sub	' OnApplicationEvent

#End Region

#Region "IFilterComponent interface implementation"

	''' <summary>
	''' Applies the user's latest choice to the shared DrillDownFilter; does nothing when no filter
	''' is registered under this control's key.
	''' </summary>
	Public Sub Filter(ByVal fvc As BaseClasses.IFilterable, ByVal args As BaseClasses.ApplicationEventArgs) _
					Implements BaseClasses.IFilterComponent.Filter

		' Serializes concurrent Filter calls on the same control instance, because they change
		' FilterComponent and the filter it holds.
		SyncLock Me
			Try

				Me.FilterComponent = fvc

				' Uses the fvc just assigned, so the filter is looked up in that component's
				' reader and not in one set by an earlier event.
				Dim categoryFilter = GetCategoryFilter()

				If Not IsNothing(categoryFilter) Then
					' args must wrap the Search args built by OnApplicationEvent; any other shape,
					' like every other failure in this block, is swallowed by the empty Catch and
					' leaves the filter unchanged.
					Dim raisingControl As Object = CType(args.InnerEventArgs, BaseClasses.ApplicationEventArgs).EventSource
					If TypeOf raisingControl Is System.Web.UI.WebControls.DropDownList Then
						Dim ddlFilter As System.Web.UI.WebControls.DropDownList = CType(raisingControl, System.Web.UI.WebControls.DropDownList)
						' it is critical that we add all values from the subset of
						' controls that are enabled from top to bottom so that the 
						' order is honored when building the where clause of the query
						categoryFilter.AddColumnValue(ddlFilter.SelectedItem.Value)
					ElseIf TypeOf raisingControl Is System.Web.UI.WebControls.LinkButton Then
						' A trail button's depth is the count of levels to keep: depth 2 keeps the
						' first two chosen values, and the top button's 0 clears them all.
						Dim linkFilter As System.Web.UI.WebControls.LinkButton = CType(raisingControl, System.Web.UI.WebControls.LinkButton)
						' Non-numeric arguments are ignored; numbers outside the Int16 range make
						' the conversion throw, and the Catch below swallows that error.
						If IsNumeric(linkFilter.CommandArgument) Then
							' LinkButtons in the trail of categories store the drilldown depth (also
							' equal to the index (+1) of the category column involved) of the category
							' represented by that LinkButton in their CommandArgument
							' We use this info to reset the depth of the drilldown filter to the depth
							' of the category selected by the end-user.
							categoryFilter.SetDrilldownDepth(CType(linkFilter.CommandArgument, Int16))
						End If

					End If

				End If
			Catch
			End Try
		End SyncLock

	End Sub	' Filter

#End Region

#Region "Public Static Methods"

	''' <summary>
	''' Nothing, empty and whitespace-only values all map to the standard "other" text, so blank
	''' categories still get a visible label; for example "  " becomes that text and "Red" stays
	''' "Red".
	''' </summary>
	Public Shared Function FormatCategoryValue(ByVal value As String) As String

		If IsDBNull(value) Then
			Return BaseClasses.Resources.RU.GetStdMsg(BaseClasses.Resources.RU.StdMsg.CategoryFilterValueOther)
		End If

		If Len(Trim(value)) < 1 Then
			Return BaseClasses.Resources.RU.GetStdMsg(BaseClasses.Resources.RU.StdMsg.CategoryFilterValueOther)
		End If

		Return value

	End Function	' FormatCategoryValue

    ''' <summary>
    ''' Returns the filter's chosen display values, each passed through FormatCategoryValue, or an
    ''' empty array for a null filter, which renders as the top-level label only.
    ''' </summary>
    Private Shared Function GetCategoryDisplayValues( _
                            ByVal filter As BaseClasses.Data.DrillDownFilter _
                                ) As String()

        If Not IsNothing(filter) Then
            Dim columnValues() As String = filter.GetColumnDisplayValues
            Dim i As Integer
            For i = 0 To columnValues.Length - 1
                columnValues(i) = FormatCategoryValue(columnValues(i))
            Next
            Return columnValues
        End If

        Return New String() {}

    End Function	' GetCategoryDisplayValues
	
	''' <summary>
	''' Reads the subcategory column's values that match the reader's current filter, sorted
	''' ascending and capped at maxValues. A maxValues of 0, a null column or any error yields an
	''' empty array, which disables the drop-down.
	''' </summary>
	Private Shared Function GetSubcategoryValues(ByVal filterable As BaseClasses.IFilterable, _
                                                    ByVal subcategoryCol As BaseColumn, _
                                                    ByVal maxValues As Integer) As String()

		If maxValues <> 0 Then
			Try

				If Not IsNothing(subcategoryCol) Then

					Dim columns As New SqlBuilderColumnSelection(False, True)
					columns.AddColumn(subcategoryCol)

					Dim sort As New SqlBuilderSortOrder(True, False)
					sort.AddColumn(subcategoryCol, SqlBuilderSortDirection.OrderDir.Asc)
			
					' The query uses the same filter set that holds the category filter, so only
					' values under the current drill-down path are offered.
					Return filterable.GetDataReader().GetTable().GetColumnValues(columns, _
																				filterable.GetDataReader().GetFilter(), _
																				sort, _
																				0, _
																				maxValues, _
																				0)
				End If
			Catch
			End Try
		End If

		Return New String() {}

	End Function	' GetSubcategoryValues

#End Region

#Region "UI Accessor Properties"

	Private _HtmlAttributes As BaseClasses.Web.UI.AttributeCollectionWrapper

	''' <summary>
	''' Creates the wrapper lazily on first access and then reuses it, so every caller gets the same
	''' instance over the control's Attributes.
	''' </summary>
	Public ReadOnly Property HtmlAttributes() As BaseClasses.Web.UI.AttributeCollectionWrapper
		Get
			If IsNothing(_HtmlAttributes) Then

				_HtmlAttributes = new BaseClasses.Web.UI.AttributeCollectionWrapper(Attributes)
			End If
			Return _HtmlAttributes
		End Get
	End Property	' HtmlAttributes

#End Region

#Region "Properties exposed to the AppGen user"

	''' <summary>
	''' Not kept in view state, so it is Nothing at the start of each request until an event or
	''' Filter sets it; while it is Nothing, GetCategoryFilter and CreateCategoryFilter return
	''' Nothing.
	''' </summary>
	Private _FilterComponent As BaseClasses.IFilterable

	Private Property FilterComponent() As BaseClasses.IFilterable
		Get
			Return _FilterComponent
		End Get
		Set(ByVal Value As BaseClasses.IFilterable)
			_FilterComponent = Value
		End Set
	End Property	' FilterComponent

	''' <summary>
	''' The trail values last rendered; SaveViewState stores them so that Load can rebuild the trail
	''' on a postback before any filter exists.
	''' </summary>
	Private _SavedCategoryPathValues As String()

	Private Property SavedCategoryPathValues() As String()
		Get
			Return _SavedCategoryPathValues
		End Get
		Set(ByVal Value() As String)
			_SavedCategoryPathValues = Value
		End Set
	End Property	' SavedCategoryPathValues

	''' <summary>
	''' The number of values last bound into the drop-down; on a postback
	''' ReCreateSubcategoryDisplayControl uses it to decide whether the rebuilt drop-down is enabled
	''' and visible.
	''' </summary>
	Private _SavedSubcategoryValueCount As Integer

	Private Property SavedSubcategoryValueCount() As Integer
		Get
			Return _SavedSubcategoryValueCount
		End Get
		Set(ByVal Value As Integer)
			_SavedSubcategoryValueCount = Value
		End Set
	End Property	' SavedSubcategoryValueCount

	''' <summary>
	''' Split on commas without trimming, so each piece goes to GetByAnyName exactly as written; for
	''' example "Region,City" gives two levels, Region then City.
	''' </summary>
	<Bindable(True), Category("Behavior")> Public Property Fields() As String

	''' <summary>
	''' Falls back to the control's ID when unset; CreateCategoryFilterKey prefixes it with the
	''' parent's UniqueID.
	''' </summary>
	<Category("Behavior"), Bindable(True)> Public Property FilterKey() As String
		Get
			If IsNothing(_FilterKey) Then
				Return Me.ID
			End If
			Return _FilterKey
		End Get
		Set(ByVal Value As String)
			_FilterKey = Value
		End Set
	End Property
	
	Private _FilterKey As String

	''' <summary>
	''' Names a control in the parent's naming scope; the trail replaces that control's children on
	''' every update.
	''' </summary>
	<Category("Behavior"), Bindable(True)> Public Property PathContainerName() As String

	<Bindable(True), Category("Behavior")> Public Property SubcategoryContainerName() As String
	
	''' <summary>
	''' Only a Label is used; a control of any other type under this name is ignored.
	''' </summary>
	<Bindable(True), Category("Behavior")> Public Property SubcategoryContainerLabelName() As String
	
	Private Const DEFAULT_PathValueSeparatorTemplate As String = " > "
	Private _PathValueSeparatorTemplate As String = DEFAULT_PathValueSeparatorTemplate

	''' <summary>
	''' Text without a '&lt;' is shown literally; text with one is parsed as markup by
	''' CreateCategoryPathSeparatorControl.
	''' </summary>
	<Bindable(True), Category("Appearance")> Public Property PathValueSeparatorTemplate() As String
		Get
			Return _PathValueSeparatorTemplate
		End Get
		Set(ByVal Value As String)
			_PathValueSeparatorTemplate = Value
		End Set
	End Property

	Private _FirstPathValueText As String

	''' <summary>
	''' The getter stores the resource text on first read, so from then on the value is no longer
	''' Nothing and SaveViewState writes it to view state.
	''' </summary>
	<Category("Appearance"), Bindable(True)> Public Property FirstPathValueText() As String
		Get
			If IsNothing(_FirstPathValueText) Then
				_FirstPathValueText = BaseClasses.Resources.RU.GetStdMsg(BaseClasses.Resources.RU.StdMsg.CategoryFilterInitialText)
			End If
			Return _FirstPathValueText
		End Get
		Set(ByVal Value As String)
			_FirstPathValueText = Value
		End Set
	End Property
	
	Private _FirstSubcategoryValueText As String

	''' <summary>
	''' The getter defaults to the same resource text as FirstPathValueText, while the setter turns
	''' a blank value into "Any".
	''' </summary>
	<Category("Appearance"), Bindable(True)> Public Property FirstSubcategoryValueText() As String
		Get
			If IsNothing(_FirstSubcategoryValueText) Then
				_FirstSubcategoryValueText = BaseClasses.Resources.RU.GetStdMsg(BaseClasses.Resources.RU.StdMsg.CategoryFilterInitialText)
			End If
			Return _FirstSubcategoryValueText
		End Get
		Set(ByVal Value As String)

			If Len(Trim(Value)) < 1 Then
				Value = "Any"
			End If
			_FirstSubcategoryValueText = Value
		End Set
	End Property

	Private Const DEFAULT_MaxSubcategoryValues As Integer = 500
	Private _MaxSubcategoryValues As Integer = DEFAULT_MaxSubcategoryValues

	''' <summary>
	''' A negative setting means no limit (Integer.MaxValue). A setting of 0 makes
	''' GetSubcategoryValues skip the query, so the drop-down is always empty and hidden.
	''' </summary>
	<Bindable(True), Category("Behavior")> Public Property MaxSubcategoryValues() As Integer
		Get
			If _MaxSubcategoryValues < 0 Then
				Return Integer.MaxValue
			Else
				Return _MaxSubcategoryValues
			End If
		End Get
		Set(ByVal maxValues As Integer)
			_MaxSubcategoryValues = maxValues
		End Set
	End Property

	Private Const DEFAULT_DfkaPreloadingMaxBatchSize As Integer = 50
	Private _DfkaPreloadingMaxBatchSize As Integer = DEFAULT_DfkaPreloadingMaxBatchSize

	''' <summary>
	''' A negative setting means unlimited, so PregetDfkaRecords fetches all keys in one request;
	''' with 0, the batch check passes after every add, so each key is fetched alone.
	''' </summary>
	<Category("Behavior"), Bindable(True)> Public Property DfkaPreloadingMaxBatchSize() As Integer
		Get
			If _DfkaPreloadingMaxBatchSize < 0 Then
				Return Integer.MaxValue
			Else
				Return _DfkaPreloadingMaxBatchSize
			End If
		End Get
		Set(ByVal maxValues As Integer)
			_DfkaPreloadingMaxBatchSize = maxValues
		End Set
	End Property

	Private _DfkaPreloadingEnabled As Boolean = True

	''' <summary>
	''' When False, PregetDfkaRecords returns at once and no referenced records are loaded ahead of
	''' binding.
	''' </summary>
	<Bindable(True), Category("Behavior")> Public Property DfkaPreloadingEnabled() As Boolean
		Get
			Return _DfkaPreloadingEnabled
		End Get
		Set(ByVal Value As Boolean)
			_DfkaPreloadingEnabled = Value
		End Set
	End Property
	
#End Region

#Region "Methods"

	''' <summary>
	''' Scoped by the parent naming container, so equal FilterKeys under different parents don't
	''' collide; for example parent "ctl00$Main" and key "Cat" give "ctl00$MainCat". Reading and
	''' creating the filter must both use this key.
	''' </summary>
	Private Function CreateCategoryFilterKey() As String

		Return Me.Parent.UniqueID & FilterKey

	End Function	' CreateCategoryFilterKey

	''' <summary>
	''' Returns Nothing when FilterComponent is unset, when no filter is stored under the key, or on
	''' any exception, including a stored object that is not a DrillDownFilter.
	''' </summary>
	Private Function GetCategoryFilter() As DrillDownFilter
		
		Try
			If Not IsNothing(FilterComponent()) Then
				' Note that the category filter is stored in the main __Where filter
				' of a "parent" namespace.
				Return CType(FilterComponent.GetDataReader().GetFilter().GetFilter(CreateCategoryFilterKey), DrillDownFilter)
			End If
		Catch
		End Try
		Return Nothing

	End Function	' GetCategoryFilter

	''' <summary>
	''' Adds one column per Fields entry, in order, then registers the filter under the shared key
	''' so later lookups and the query find it. Any exception is swallowed and Nothing is returned.
	''' </summary>
	Private Function CreateCategoryFilter() As DrillDownFilter

		Try
			If Not IsNothing(FilterComponent()) Then
				Dim table As BaseTable = FilterComponent.GetDataReader().GetTable()
				Dim rtn As New DrillDownFilter

				Dim fieldName As String
				For Each fieldName In Split(Fields, ",")
					Dim col As BaseColumn = table.TableDefinition.ColumnList.GetByAnyName(fieldName)
					rtn.AddColumn(col)
				Next

				FilterComponent.GetDataReader.GetFilter.AddFilter(CreateCategoryFilterKey, rtn)

				Return rtn
			End If
		Catch

		End Try
		Return Nothing

	End Function	' CreateCategoryFilter

	''' <summary>
	''' An empty or unset name gives Nothing, which the update methods treat as "no trail to draw".
	''' </summary>
	Private Function GetCategoryPathContainer() As System.Web.UI.Control

		If Len(PathContainerName) > 0 Then
			Return Me.Parent.FindControl(PathContainerName)
		End If

		Return Nothing

	End Function	' GetCategoryPathContainer

	Private Function GetSubcategoryContainer() As System.Web.UI.Control

		If Len(SubcategoryContainerName) > 0 Then
			Return Me.Parent.FindControl(SubcategoryContainerName)
		End If

		Return Nothing

	End Function	' GetSubcategoryContainer

	''' <summary>
	''' Returns Nothing when the name is empty, when nothing is found, or when the control found is
	''' not a Label.
	''' </summary>
	Private Function GetSubcategoryLabel() As System.Web.UI.WebControls.Label

		If Len(SubcategoryContainerLabelName) > 0 Then
	         Dim rtn As System.Web.UI.Control = Me.Parent.FindControl(SubcategoryContainerLabelName)
    	     If Not IsNothing(rtn) Then
				If TypeOf rtn Is System.Web.UI.WebControls.Label Then
					Return CType(rtn, System.Web.UI.WebControls.Label)
				End If
			End If
		End If

		Return Nothing

	End Function	' GetSubcategoryLabel

	''' <summary>
	''' Overload for data binding: it formats the filter's values first, and it leaves the container
	''' untouched when the filter is Nothing.
	''' </summary>
	Private Sub UpdateCategoryPathContainer( _
						ByVal categoryPathContainer As System.Web.UI.Control, _
						ByVal filter As DrillDownFilter)

		If Not IsNothing(categoryPathContainer) AndAlso Not IsNothing(filter) Then
			Dim categoryDisplayValues() As String = CategoryFilterControl.GetCategoryDisplayValues(filter)

			UpdateCategoryPathContainer(categoryPathContainer, categoryDisplayValues)
		End If

	End Sub	' UpdateCategoryPathContainer

    ''' <summary>
    ''' Clears the container first so repeated binds and postback rebuilds replace the trail instead
    ''' of stacking copies.
    ''' </summary>
    Private Sub UpdateCategoryPathContainer( _
                        ByVal categoryPathContainer As System.Web.UI.Control, _
                        ByVal categoryDisplayValues As String() _
                            )

        If Not IsNothing(categoryPathContainer) Then
            categoryPathContainer.Controls.Clear()
            Dim c As System.Web.UI.Control = Me.CreateCategoryPathDisplayControl(categoryDisplayValues)
            If Not IsNothing(c) Then
                categoryPathContainer.Controls.Add(c)
            End If
        End If

    End Sub	' UpdateCategoryPathContainer

    ''' <summary>
    ''' For values {"A","B","C"} it yields: link(first text, 0), sep0, link(A, 1), sep1, link(B, 2),
    ''' sep2, label(C, 3). Every chosen level but the last is clickable, and the numbers give unique
    ''' IDs and the depth each link resets to.
    ''' </summary>
    Private Function CreateCategoryPathDisplayControl( _
                        ByVal categoryDisplayValues As String() _
                            ) As System.Web.UI.Control

        Dim placeHolder As New PlaceHolder()
        placeHolder.ID = Me.ID & "CategoryPathPlaceHolder"

        Dim numberOfCategories As Integer = categoryDisplayValues.Length
        If numberOfCategories > 0 Then
            ' if there is at least one category value then...
            placeHolder.Controls.Add(CreateCategoryPathButton(FirstPathValueText, CATEGORY_ALL_DEPTH))
            Dim i As Integer
            For i = 1 To numberOfCategories - 1
                ' represent the intermediate categories with links
                placeHolder.Controls.Add(CreateCategoryPathSeparatorControl(i - 1))
                placeHolder.Controls.Add(CreateCategoryPathButton(categoryDisplayValues(i - 1), i))
            Next
            ' represent the most recent category with a label (i.e. not associated with a link)
            placeHolder.Controls.Add(CreateCategoryPathSeparatorControl(numberOfCategories - 1))
            placeHolder.Controls.Add(CreateCategoryPathLabel(categoryDisplayValues(numberOfCategories - 1), numberOfCategories))
        Else
            ' without category values, just display the "All" label
            placeHolder.Controls.Add(CreateCategoryPathLabel(FirstPathValueText, CATEGORY_ALL_DEPTH))
        End If
        ' Saved even when empty so that a postback rebuild draws the same trail.
        SavedCategoryPathValues = categoryDisplayValues
        Return placeHolder

    End Function	' CreateCategoryPathDisplayControl

    ''' <summary>
    ''' Depth 0 and below use the configured first text as given and a CommandArgument of 0; deeper
    ''' buttons show the formatted value and carry their depth for Filter to parse.
    ''' </summary>
    Private Function CreateCategoryPathButton( _
                    ByVal categoryDisplayValue As String, _
                    ByVal categoryDepth As Integer _
                        ) As System.Web.UI.Control

        Dim button As New LinkButton()
        button.ID = Me.ID & "CategoryPathButton" & categoryDepth
        button.CausesValidation = False
        button.CommandName = BaseClasses.ApplicationEventArgs.EventTypes.Search.ToString
        If categoryDepth <= 0 Then
            button.Text = categoryDisplayValue
            button.CommandArgument = CStr(CategoryFilterControl.CATEGORY_ALL_DEPTH)
        Else
            button.Text = CategoryFilterControl.FormatCategoryValue(categoryDisplayValue)
            button.CommandArgument = CStr(categoryDepth)
        End If
        ' A click is routed to OnApplicationEvent and so follows the Search path; the button
        ' itself is kept as the source that Filter inspects.
        AddHandler button.ApplicationEvent, AddressOf Me.OnApplicationEvent

        Return button

    End Function	' CreateCategoryPathButton

    ''' <summary>
    ''' Same depth rule as the buttons: depth 0 text is shown as given, and deeper text goes through
    ''' FormatCategoryValue.
    ''' </summary>
    Private Function CreateCategoryPathLabel( _
                    ByVal categoryValue As String, _
                    ByVal categoryDepth As Integer _
                        ) As System.Web.UI.Control

        Dim label As New Label()
        label.ID = Me.ID & "CategoryPathLabel" & categoryDepth
        If categoryDepth <= 0 Then
            label.Text = categoryValue
        Else
            label.Text = CategoryFilterControl.FormatCategoryValue(categoryValue)
        End If
        Return label

    End Function	' CreateCategoryPathLabel

    Private Function CreateCategoryPathSeparatorControl( _
                        ByVal previousCategoryDepth As Integer _
                            ) As System.Web.UI.Control

        ' "previousCategoryDepth" should be zero-based.  It is used only to make the html id of the control unique;
        ' it can also be used for the purpose of "custom formatting".

        ' Text without markup parses to a literal, built here at once: Mono's ParseControl cannot
        ' compile a template (CS1576).
        Dim control As System.Web.UI.Control = New System.Web.UI.LiteralControl(PathValueSeparatorTemplate)
        ' Only text that contains a '<' is parsed as markup; for example " > " stays a literal,
        ' while a template with an img tag becomes the parsed control.
        If PathValueSeparatorTemplate.IndexOf("<"c) >= 0 Then control = Page.ParseControl(PathValueSeparatorTemplate)
        ' IDs run 0 to n-1 across the separators, so they never clash with each other or with the
        ' button and label IDs.
        control.ID = Me.ID & "CategoryPathSeparatorLabel" & previousCategoryDepth

        Return control

    End Function	' CreateCategoryPathSeparatorControl

    ''' <summary>
    ''' Postback overload: rebuilds the drop-down with no data, keeping the same ID, so the posted
    ''' selection and SelectedIndexChanged can be matched to it before any filter exists.
    ''' </summary>
    Private Sub UpdateSubcategoryContainer( _
                        ByVal subcategoryContainer As System.Web.UI.Control _
                            )

        If Not IsNothing(subcategoryContainer) Then
            subcategoryContainer.Controls.Clear()
            Dim c As System.Web.UI.Control = ReCreateSubcategoryDisplayControl()
            If Not IsNothing(c) Then
                subcategoryContainer.Controls.Add(c)
            End If
        End If

    End Sub	' UpdateSubcategoryContainer

    ''' <summary>
    ''' Binding overload: fetches the next level's values, preloads their referenced records, binds
    ''' them, and then clears the data source so that only the items persist.
    ''' </summary>
    Private Sub UpdateSubcategoryContainer( _
                        ByVal subcategoryContainer As System.Web.UI.Control, _
                        ByVal filter As DrillDownFilter _
                            )

        If Not IsNothing(subcategoryContainer) Then
            subcategoryContainer.Controls.Clear()

            If Not IsNothing(filter) Then

                ' Returns Nothing at the deepest level; GetSubcategoryValues then returns an empty
                ' array, so the drop-down is disabled and hidden.
                Dim subcategoryColumn As BaseColumn = filter.GetNextColumn()
                Dim subcategoryValues() As String = _
                CategoryFilterControl.GetSubcategoryValues(FilterComponent, _
                                                            subcategoryColumn, _
                                                            MaxSubcategoryValues)
                PregetDfkaRecords(subcategoryColumn, subcategoryValues)

                Dim c As System.Web.UI.Control = CreateSubcategoryDisplayControl(subcategoryValues, subcategoryColumn)
                If Not IsNothing(c) Then
                    subcategoryContainer.Controls.Add(c)
                    ' Bound after it is added to the container, so the items come from the
                    ' DataTable built by CreateSubcategoryDropDownListDataSource.
                    c.DataBind()
                    If TypeOf c Is System.Web.UI.WebControls.DropDownList Then
                        Dim ddl As System.Web.UI.WebControls.DropDownList = CType(c, System.Web.UI.WebControls.DropDownList)
                        ddl.DataSource = Nothing
                        If Not IsNothing(subcategoryColumn) Then
                            ' For expandable non-composite foreign keys, different key values can
                            ' show the same display text, so item texts are made unique.
                            If subcategoryColumn.TableDefinition.IsExpandableNonCompositeForeignKey(subcategoryColumn) Then
                                ' If the column is a nc-fk, check for dups...
                                DropDownList.EnsureItemTextIsUnique(ddl)
                            End If
                        End If
                    End If
                End If
            End If
        End If

    End Sub	' UpdateSubcategoryContainer

    ''' <summary>
    ''' DataTextField and DataValueField must match the column names passed to
    ''' CreateSubcategoryDropDownListDataSource. An empty value list or a null column leaves the
    ''' list disabled and hidden.
    ''' </summary>
    Private Function CreateSubcategoryDisplayControl(
                            ByVal subcategoryValues() As String,
                            ByVal subcategoryColumn As BaseColumn) As System.Web.UI.Control

        Dim dropDownList As New DropDownList()

        dropDownList.ID = Me.ID & "SubcategoryDropDownList"
        dropDownList.DataTextField = "text"
        dropDownList.DataValueField = "value"
        dropDownList.AutoPostBack = True
        If subcategoryValues.Length > 0 AndAlso Not IsNothing(subcategoryColumn) Then
            dropDownList.DataSource = CreateSubcategoryDropDownListDataSource(subcategoryValues, subcategoryColumn, dropDownList.DataValueField, dropDownList.DataTextField)
        Else
            dropDownList.Enabled = False
            dropDownList.Visible = dropDownList.Enabled
        End If

        AddHandler dropDownList.SelectedIndexChanged, AddressOf Me.SubcategoryDropDownList_SelectedIndexChanged

        ' Stored for view state so that ReCreateSubcategoryDisplayControl can restore the enabled
        ' state on the next postback.
        SavedSubcategoryValueCount = subcategoryValues.Length

        Return dropDownList

    End Function	' CreateSubcategoryDisplayControl

    ''' <summary>
    ''' Creates no items and no data source; only the ID, postback behaviour, handler and enabled
    ''' state are rebuilt, from SavedSubcategoryValueCount.
    ''' </summary>
    Private Function ReCreateSubcategoryDisplayControl() As System.Web.UI.Control

        Dim dropDownList As New DropDownList()

        dropDownList.ID = Me.ID & "SubcategoryDropDownList"
        dropDownList.AutoPostBack = True
        dropDownList.Enabled = SavedSubcategoryValueCount > 0
        dropDownList.Visible = dropDownList.Enabled

        AddHandler dropDownList.SelectedIndexChanged, AddressOf Me.SubcategoryDropDownList_SelectedIndexChanged

        Return dropDownList

    End Function	' ReCreateSubcategoryDisplayControl

    ''' <summary>
    ''' Builds a two-column table of value and text: first a "nothing chosen" row, then one row per
    ''' value. An empty or Nothing input returns the table with no rows.
    ''' </summary>
    Private Function CreateSubcategoryDropDownListDataSource( _
										ByVal vals() As String, _
										ByVal col As BaseColumn, _
										ByVal valueColumnName As String, _
										ByVal textColumnName As String _
										) As DataTable

        Dim table As New DataTable()
        table.Columns.Add(New DataColumn(valueColumnName, GetType(String)))
        table.Columns.Add(New DataColumn(textColumnName, GetType(String)))

        If IsNothing(vals) OrElse vals.Length < 1 Then
            Return table
        End If

        Dim row As DataRow
        Dim v As String
        ' The first row's value must differ from every real value; for example, if vals holds both
        ' "Any" and "Any ", the loop below ends with "Any  ".
        v = "Any"

        ' find a value unique from values
        Do While Array.IndexOf(vals, v) >= 0
            ' v will be like "Any", "Any ", "Any  ", etc.
            v = v & " "
        Loop

        row = table.NewRow()
        row(0) = v
        row(1) = FirstSubcategoryValueText
        table.Rows.Add(row)

        Dim l As String
        For Each v In vals
            ' Each raw value goes through the column's parse and display conversion and then
            ' FormatCategoryValue, so blank values show as the standard "other" text.
            l = col.ToDisplayString(col.ParseValue(v))
            l = CategoryFilterControl.FormatCategoryValue(l)
            row = table.NewRow()
            row(0) = v
            row(1) = l
            table.Rows.Add(row)
        Next

        Return table

    End Function	' CreateSubcategoryDropDownListDataSource

    ''' <summary>
    ''' Passes the drop-down as the source, so Filter takes the DropDownList branch and appends its
    ''' selected value.
    ''' </summary>
    Private Sub SubcategoryDropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        OnApplicationEvent(New BaseClasses.ApplicationEventArgs(sender, BaseClasses.ApplicationEventArgs.EventTypes.Search, Nothing, e))

    End Sub	' SubcategoryDropdownList_SelectedIndexChanged

    ''' <summary>
    ''' Loads the records that foreign-key values point to, in batches, ahead of binding; for
    ''' example, a batch size of 50 and 120 values give fetches of 50, 50 and then 20.
    ''' </summary>
    Private Sub PregetDfkaRecords( _
                    ByVal col As BaseColumn, _
                    ByVal vals() As String)

        If Not DfkaPreloadingEnabled Then
            Exit Sub
        End If

        Dim totalRecords As Integer

        ' GetSubcategoryValues returns an empty array for a null column, so col is not Nothing
        ' whenever vals has more than one element.
        If vals.Length > 1 AndAlso col.TableDefinition.IsExpandableNonCompositeForeignKey(col) Then
            Try
                Dim fkDef As ForeignKey = col.TableDefinition.GetExpandableNonCompositeForeignKey(col)
                Dim pkColName As String = fkDef.GetPrimaryKeyColumnName(col)
                Dim bundledKVList As New ArrayList(System.Math.Min(DfkaPreloadingMaxBatchSize, vals.Length))
                Dim pkTable As BaseTable = fkDef.PrimaryKeyTableDefinition.CreateBaseTable()
                Dim pkList As ArrayList

                Dim v As String
                For Each v In vals
                    ' Empty strings and keys that turn out null are skipped, so they never count
                    ' towards a batch.
                    If Len(v) > 0 Then
                        Dim kv As New KeyValue()
                        kv.AddElement(pkColName, v)
                        If Not kv.IsNull Then
                            bundledKVList.Add(kv)
                            If bundledKVList.Count >= DfkaPreloadingMaxBatchSize Then
                                Dim kvArray() As KeyValue
                                kvArray = CType(bundledKVList.ToArray(GetType(KeyValue)), KeyValue())
                                pkList = pkTable.GetRecordList(kvArray, Nothing, Nothing, BaseTable.MIN_PAGE_NUMBER, kvArray.Length, totalRecords)
                                bundledKVList.Clear()
                            End If
                        End If
                    End If
                Next

                ' With a batch size of 50 and 51 usable values, one fetch of 50 runs in the loop
                ' and the single leftover is not fetched here.
                If bundledKVList.Count > 1 Then
                    ' if there is only one, we are smart enough to retrieve it when retrieving the records list above
                    Dim kvArray() As KeyValue
                    kvArray = CType(bundledKVList.ToArray(GetType(KeyValue)), KeyValue())
                    pkList = pkTable.GetRecordList(kvArray, Nothing, Nothing, BaseTable.MIN_PAGE_NUMBER, kvArray.Length, totalRecords)
                End If
            Catch ex As Exception
                Throw ex
            End Try

        End If

	End Sub	' PregetDfkaRecords

	''' <summary>
	''' Shows the next level's column name when there is one; at the deepest level or with no
	''' filter, it hides the label and resets its text.
	''' </summary>
	Private Sub UpdateSubcategoryLabel( _
						ByVal subcategoryLabel As System.Web.UI.WebControls.Label, _
						ByVal filter As DrillDownFilter)

		If Not IsNothing(subcategoryLabel) Then
			If Not IsNothing(filter) Then
				Dim subcategoryColumn As BaseColumn = filter.GetNextColumn
				If Not IsNothing(subcategoryColumn) Then
					subcategoryLabel.Text = subcategoryColumn.Name
					subcategoryLabel.Visible = True
					Exit Sub
				End If
			End If
			' if we made it here, then do the following
			subcategoryLabel.Text = "Subcategory"
			subcategoryLabel.Visible = False
		End If

	End Sub	' UpdateSubcategoryLabel

	''' <summary>
	''' Three cases: a filter already exists, so binding handles display; a postback with no filter
	''' rebuilds from view state; a first load waits for another component to create the filter.
	''' </summary>
	Private Sub CategoryFilterControl_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

		Dim categoryFilterExists As Boolean = Not IsNothing(GetCategoryFilter())
		If categoryFilterExists Then
			' CategoryFilterControl created filter and is handling posts to server appropriately
		ElseIf Me.Page.IsPostBack Then
			' recreate the pathValueDisplayControls and subcategoryDisplayControl using saved ViewState
			Dim categoryPathContainer As System.Web.UI.Control = GetCategoryPathContainer()
			' Restored by LoadViewState, which runs before Load on a postback, so this is the
			' trail as last rendered.
			Dim categoryDisplayValues() As String = SavedCategoryPathValues
			UpdateCategoryPathContainer(categoryPathContainer, categoryDisplayValues)

			Dim subcategoryContainer As System.Web.UI.Control = GetSubcategoryContainer()
			UpdateSubcategoryContainer(subcategoryContainer)
			Exit Sub
		Else
			' this is the first load and page is not a post back, so assume that someone else is instantiating filter. 
			Exit Sub
		End If

	End Sub	' CategoryFilterControl_Load

	''' <summary>
	''' The base call comes first so that DataBinding handlers run before the display is rebuilt.
	''' </summary>
	Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)
		Call MyBase.OnDataBinding(e)

		Dim categoryFilter As DrillDownFilter = GetCategoryFilter()

		Dim categoryPathContainer As System.Web.UI.Control = GetCategoryPathContainer()
		Dim subcategoryContainer As System.Web.UI.Control = GetSubcategoryContainer()
		Dim subcategoryLabel As System.Web.UI.WebControls.Label = GetSubcategoryLabel()

		' CreateCategoryFilter returns Nothing instead of throwing when FilterComponent is unset.
		' In that case the trail is left as it was, the drop-down container is cleared, and the
		' label is hidden.
		If IsNothing(categoryFilter) Then
			Try
				categoryFilter = Me.CreateCategoryFilter
			Catch ex As Exception
				Throw New Exception("Unable to create the filter object for filter """ & Me.UniqueID & """.", ex)
			End Try
		End If

		' The order matters only for display; each update reads the same filter, and any error is
		' rethrown with this control's UniqueID for context.
		Try
			UpdateCategoryPathContainer(categoryPathContainer, categoryFilter)
			UpdateSubcategoryContainer(subcategoryContainer, categoryFilter)
			UpdateSubcategoryLabel(subcategoryLabel, categoryFilter)
		Catch ex As Exception
			Throw New Exception("Unable to update the display control(s) for filter """ & Me.UniqueID & """.", ex)
		End Try

	End Sub	' OnDataBinding

#Region "ViewState Management"

	Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        ' The base call must come first so that the ViewState bag is filled before the fields are
        ' copied out of it.
        MyBase.LoadViewState(savedState)

        _Fields = ViewStateUtils.GetString(ViewState, "Fields", Nothing)
        _FilterKey = ViewStateUtils.GetString(ViewState, "FilterKey", Nothing)
        _PathContainerName = ViewStateUtils.GetString(ViewState, "PathContainerName", Nothing)
        _SubcategoryContainerName = ViewStateUtils.GetString(ViewState, "SubcategoryContainerName", Nothing)
        _SubcategoryContainerLabelName = ViewStateUtils.GetString(ViewState, "SubcategoryContainerLabelName", Nothing)
        ' A direct cast, so a missing entry gives Nothing, the same as a trail that was never
        ' rendered.
        _SavedCategoryPathValues = CType(ViewState("SavedCategoryPathValues"), String())
        _SavedSubcategoryValueCount = ViewStateUtils.GetInt32(ViewState, "SavedSubcategoryValueCount", 0)
        _PathValueSeparatorTemplate = ViewStateUtils.GetString(ViewState, "PathValueSeparatorTemplate", DEFAULT_PathValueSeparatorTemplate)
        _FirstPathValueText = ViewStateUtils.GetString(ViewState, "FirstPathValueText", Nothing)
		_FirstSubcategoryValueText = ViewStateUtils.GetString(ViewState, "FirstSubcategoryValueText", Nothing)
        ' The defaults match the field initializers, so a missing entry restores the same value
        ' the control starts with.
        _MaxSubcategoryValues = ViewStateUtils.GetInt32(ViewState, "MaxSubcategoryValues", DEFAULT_MaxSubcategoryValues)
		_DfkaPreloadingMaxBatchSize = ViewStateUtils.GetInt32(ViewState, "DfkaPreloadingMaxBatchSize", DEFAULT_DfkaPreloadingMaxBatchSize)
		_DfkaPreloadingEnabled = ViewStateUtils.GetBoolean(ViewState, "DfkaPreloadingEnabled", True)
		_Consumers = ViewStateUtils.GetString(ViewState, "Consumers", Nothing)
    End Sub

    Protected Overrides Function SaveViewState() As Object
        ' Fields are written into the bag before the base call below, which serializes the bag, so
        ' the order of these two steps matters.
        ViewStateUtils.SaveItem(ViewState, "Fields", _Fields, Nothing)
        ViewStateUtils.SaveItem(ViewState, "FilterKey", _FilterKey, Nothing)
        ViewStateUtils.SaveItem(ViewState, "PathContainerName", _PathContainerName, Nothing)
        ViewStateUtils.SaveItem(ViewState, "SubcategoryContainerName", _SubcategoryContainerName, Nothing)
        ViewStateUtils.SaveItem(ViewState, "SubcategoryContainerLabelName", _SubcategoryContainerLabelName, Nothing)
        ' Written directly, without a default, so an empty or Nothing array is stored as it is.
        ViewState("SavedCategoryPathValues") = _SavedCategoryPathValues
		ViewStateUtils.SaveItem(ViewState, "SavedSubcategoryValueCount", _SavedSubcategoryValueCount, 0)
		ViewStateUtils.SaveItem(ViewState, "PathValueSeparatorTemplate", _PathValueSeparatorTemplate, DEFAULT_PathValueSeparatorTemplate)
		ViewStateUtils.SaveItem(ViewState, "FirstPathValueText", _FirstPathValueText, Nothing)
		ViewStateUtils.SaveItem(ViewState, "FirstSubcategoryValueText", _FirstSubcategoryValueText, Nothing)
		ViewStateUtils.SaveItem(ViewState, "MaxSubcategoryValues", _MaxSubcategoryValues, DEFAULT_MaxSubcategoryValues)
		ViewStateUtils.SaveItem(ViewState, "DfkaPreloadingMaxBatchSize", _DfkaPreloadingMaxBatchSize, DEFAULT_DfkaPreloadingMaxBatchSize)
		ViewStateUtils.SaveItem(ViewState, "DfkaPreloadingEnabled", _DfkaPreloadingEnabled, True)
		ViewStateUtils.SaveItem(ViewState, "Consumers", _Consumers, Nothing)
		Return MyBase.SaveViewState()
	End Function

#End Region

#End Region

End Class	' CategoryFilterControl

End Namespace
