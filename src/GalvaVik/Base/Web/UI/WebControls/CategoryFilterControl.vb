' Builds a drill-down filter interface over a comma-separated list of columns. A DrillDownFilter
' is registered under a per-parent key in the filter collection of the data reader. Each data bind
' renders the chosen values as a clickable path, plus a dropdown of the next column's values read
' through that same filter collection. A dropdown change or a path click becomes a Search event,
' which is re-raised as FilterData with the Search args nested inside; Filter, called through
' IFilterComponent, reads that nested source to add a value or cut the path back to a depth. The
' filter component must be set by DataReaderCreated, DataChanged or Filter before the filter can
' be found or created. On postbacks where no filter is found at Load, the path and dropdown are
' rebuilt from view state with their earlier IDs.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports GalvaVik.Base.Data

Namespace GalvaVik.Base.Web.UI.WebControls

    ''' <summary>
    ''' Drill-down category filter. It registers a DrillDownFilter on the page's data reader. The
    ''' chosen values are shown as a link path in the PathContainerName container, and the next
    ''' column's values as an auto-postback dropdown in the SubcategoryContainerName container.
    ''' Clicks on either become filter changes through the GalvaVik event chain.
    ''' </summary>
    <DefaultProperty("Fields")> _
    <ToolboxData("<{0}:CategoryFilterControl runat=server></{0}:CategoryFilterControl>")> _
    Public Class CategoryFilterControl
        Inherits WebControl
        Implements IEventConsumer
        Implements IEventProducer
        Implements IFilterComponent

        ''' <summary>
        ''' Depth of the root entry of the path; root buttons show FirstPathValueText as given and
        ''' carry 0 as their CommandArgument, which Filter hands to SetDrilldownDepth.
        ''' </summary>
        Const CATEGORY_ALL_DEPTH As Integer = 0

        ' A callback, Web Forms controls, perhaps user controls, could include this control
        ' and could subscribe this control's event.
        Public Event GalvaVikEvent(ByVal args As GalvaVikEventArgs) Implements IEventProducer.GalvaVikEvent

        ''' <summary>
        ''' Source of the data reader whose filter collection holds the DrillDownFilter; while it is
        ''' Nothing, both GetCategoryFilter and CreateCategoryFilter return Nothing.
        ''' </summary>
        Private _FilterComponent As IFilterable

        ''' <summary>
        ''' Formatted display values of the last path rendered, kept in view state so Load can
        ''' rebuild the same path controls on a postback.
        ''' </summary>
        Private _SavedCategoryPathValues() As String
        ''' <summary>
        ''' Number of values the last data-bound dropdown held; a dropdown rebuilt on postback is
        ''' enabled and visible only when this is above zero.
        ''' </summary>
        Private _SavedSubcategoryValueCount As Integer

        ''' <summary>
        ''' Comma-separated column names, resolved by CreateCategoryFilter and added to the filter
        ''' in the order listed.
        ''' </summary>
        Private _Fields As String
        Private _FilterKey As String

        Private _PathContainerName As String
        Private _SubcategoryContainerName As String
        Private _SubcategoryContainerLabelName As String

        ''' <summary>
        ''' Markup parsed with Page.ParseControl for each separator between path entries, so it may
        ''' hold controls as well as plain text.
        ''' </summary>
        Private _PathValueSeparatorTemplate As String = " > "
        Private _FirstPathValueText As String
        Private _FirstSubcategoryValueText As String

        ''' <summary>
        ''' Upper bound on dropdown values read per bind; the property maps a negative value to
        ''' Integer.MaxValue, and zero means no values are read.
        ''' </summary>
        Private _MaxSubcategoryValues As Integer = 500

        ''' <summary>
        ''' Number of key values sent per GetRecordList call in PregetDfkaRecords; a negative
        ''' setting means a single call for all keys.
        ''' </summary>
        Private _DfkaPreloadingMaxBatchSize As Integer = 50
        Private _DfkaPreloadingEnabled As Boolean = True

        ' -----------------------------
        ' Begin CBO section
        ' -----------------------------

        ' ==================================================
        '  Func: OnGalvaVikEvent
        '  Role: Handle the GalvaVik events in a standard way.
        '
        '        If the event specifies a data refresh and the data has been changed, 
        '                set the filterable component of the new data reader.
        ' ==================================================
        Public Sub OnGalvaVikEvent(ByVal args As GalvaVikEventArgs) Implements IEventConsumer.OnGalvaVikEvent
            ' Any exception from the handling below is logged as a warning instead of being
            ' thrown, so a failed event does not end the page request.
            Try
                Select Case args.EventType
                    Case GalvaVikEventArgs.EventTypes.Search
                        ' A Search from this control's own path button or dropdown is re-raised as
                        ' FilterData with the Search args as inner args, and Filter uses that
                        ' nesting to find which control was used.
                        RaiseGalvaVikEvent(New GalvaVikEventArgs(Me, GalvaVikEventArgs.EventTypes.FilterData, Nothing, args))

                    Case GalvaVikEventArgs.EventTypes.DataChanged
                        ' The event source becomes the new data source, and DataBind runs
                        ' OnDataBinding, which re-reads the filter and rebuilds the path, the
                        ' dropdown and the label.
                        Me.FilterComponent = args.EventSource
                        Me.DataBind()

                    Case GalvaVikEventArgs.EventTypes.DeleteRecord, _
                                                GalvaVikEventArgs.EventTypes.ExportData, _
                                            GalvaVikEventArgs.EventTypes.FilterData, _
                                            GalvaVikEventArgs.EventTypes.LogOut, _
                                            GalvaVikEventArgs.EventTypes.Redirect, _
                                            GalvaVikEventArgs.EventTypes.ResetData, _
                                            GalvaVikEventArgs.EventTypes.ResetFilters
                        ' Do nothing.

                    Case GalvaVikEventArgs.EventTypes.DataReaderCreated
                        ' The filter is registered as soon as the reader exists, so it is in place
                        ' before that reader's data are bound; a filter already stored under the
                        ' same key is kept along with its chosen values.
                        Me.FilterComponent = args.EventSource

                        If IsNothing(Me.GetCategoryFilter) Then
                            Me.CreateCategoryFilter()
                        End If

                    Case Else

                End Select
            Catch ex As Exception
                ' Placeholder {0} is the line break, and {1} to {5} are the method name, page
                ' path, URL, event args and exception text.
                Dim MESSAGE_TEMPLATE As String = _
                                            "Unexpected exception in {1}." + _
                                            "{0}Page: {2}." + _
                                            "{0}URL: {3}." + _
                                            "{0}Event: {4}." + _
                                            "{0}Details:" + _
                                            "{0}{5}"
                Dim logMessage As String = _
                                    String.Format(MESSAGE_TEMPLATE, _
                                                vbCrLf, _
                                                "CategoryFilterControl.OnGalvaVikEvent", _
                                                Page.Request.CurrentExecutionFilePath, _
                                                Page.Request.Url, _
                                                args, _
                                                ex.ToString())
                ' The message is written with warning severity through LogGalvaVikEvent, and the
                ' event is otherwise dropped.
                Utils.MiscUtils.LogGalvaVikEvent(logMessage, System.Diagnostics.EventLogEntryType.Warning)
            End Try
        End Sub

        ' ------------------------------------------------
        '  Setup the filter key to specify the filtering parameter, 
        '                in this search filter case, contains the field 
        '                value given by the user to compose a drilldown search.

        Public Sub Filter(ByVal fvc As IFilterable, ByVal args As GalvaVikEventArgs) Implements IFilterComponent.Filter
            ' Calls on the same control instance are serialized, so two filter passes cannot
            ' change the drilldown state at once.
            SyncLock Me
                Try
                    ' The passed component replaces the stored one, so the filter is looked up in
                    ' that component's reader.
                    Me.FilterComponent = fvc
                    Dim filter As DrillDownFilter = Me.GetCategoryFilter()
                    If Not IsNothing(filter) Then
                        ' The event reaching here is the FilterData raised for a Search, so
                        ' InnerEventArgs holds the original Search args, and their EventSource is
                        ' the control the user used. A dropdown choice drills one level deeper by
                        ' appending its value. A path link returns to the depth in its
                        ' CommandArgument. Any other source, or any failure (including an inner
                        ' event that is not GalvaVikEventArgs), leaves the filter unchanged.
                        Dim ctrl As Object = CType(args.InnerEventArgs, GalvaVikEventArgs).EventSource
                        If TypeOf ctrl Is System.Web.UI.WebControls.DropDownList Then
                            Dim dd As System.Web.UI.WebControls.DropDownList = CType(ctrl, System.Web.UI.WebControls.DropDownList)
                            ' The item value is the raw column value rather than its display text,
                            ' so the filter receives the value that GetSubcategoryValues read.
                            filter.AddColumnValue(dd.SelectedItem.Value)
                        ElseIf TypeOf ctrl Is System.Web.UI.WebControls.LinkButton Then
                            Dim lb As System.Web.UI.WebControls.LinkButton = CType(ctrl, System.Web.UI.WebControls.LinkButton)
                            ' Only numeric command arguments are used; path buttons carry their
                            ' depth here, e.g. 2 for the button of the second chosen value.
                            If IsNumeric(lb.CommandArgument) Then
                                filter.SetDrilldownDepth(CShort(lb.CommandArgument))
                            End If
                        End If
                    End If

                Catch
                    ' Do nothing.
                End Try

            End SyncLock
        End Sub

        ''' <summary>
        ''' Handlers of GalvaVikEvent run first, then the page, which must be a BasePage for the
        ''' cast to work, gets the same args for RedirectAfterEvent.
        ''' </summary>
        Private Sub RaiseGalvaVikEvent(ByVal args As GalvaVikEventArgs)
            RaiseEvent GalvaVikEvent(args)
            CType(Page, BasePage).RedirectAfterEvent(args)
        End Sub
        ' -----------------------------
        ' End CBO section
        ' -----------------------------

        Public Shared Function FormatCategoryValue(ByVal value As String) As String
            ' Blank, whitespace-only and Nothing values all map to the standard Other message, so
            ' empty values still get visible text; any other value is returned unchanged.
            If IsDBNull(value) Then
                Return Resources.RU.GetStdMsg(Resources.RU.StdMsg.CategoryFilterValueOther)
            End If

            If Len(Trim(value)) < 1 Then
                Return Resources.RU.GetStdMsg(Resources.RU.StdMsg.CategoryFilterValueOther)
            End If

            Return value
        End Function

        ''' <summary>
        ''' Returns the filter's chosen values, each passed through FormatCategoryValue; with no
        ''' filter it returns a zero-length array, which makes the path show only the root label.
        ''' </summary>
        Private Shared Function GetCategoryDisplayValues(ByVal filter As DrillDownFilter) As String()
            If Not IsNothing(filter) Then
                Dim vals As String() = filter.GetColumnDisplayValues()
                Dim i As Integer
                For i = 0 To vals.Length - 1
                    ' Each display value is replaced in place in the array returned by
                    ' GetColumnDisplayValues.
                    vals(i) = FormatCategoryValue(vals(i))
                Next

                Return vals
            End If

            Dim MyStrings() As String
            ReDim MyStrings(-1)
            Return MyStrings
        End Function

        ''' <summary>
        ''' Reads the next column's values, sorted ascending, through the same filter collection
        ''' that holds the drilldown filter, so the choices already made narrow them. A zero
        ''' maxValues, a missing column or any failure gives a zero-length array.
        ''' </summary>
        Private Shared Function GetSubcategoryValues(ByVal filterable As IFilterable, _
                                                    ByVal subcategoryCol As BaseColumn, _
                                                    ByVal maxValues As Integer) _
                                                        As String()

            If maxValues <> 0 Then
                Try
                    If Not IsNothing(subcategoryCol) Then
                        Dim selectedColumnSet As New SqlBuilderColumnSelection(False, True)
                        selectedColumnSet.AddColumn(subcategoryCol)
                        Dim sortOrder As New SqlBuilderSortOrder(True, False)
                        sortOrder.AddColumn(subcategoryCol, SqlBuilderSortDirection.OrderDir.Asc)

                        ' Rows are taken from offset 0, at most maxValues of them;
                        ' MaxSubcategoryValues passes Integer.MaxValue for a negative setting.
                        Return filterable.GetDataReader.GetTable().GetColumnValues(selectedColumnSet, filterable.GetDataReader.GetFilter(), sortOrder, _
                                                                                   0, maxValues, Nothing)
                    End If
                Catch
                    ' Do nothing.
                End Try
            End If

            Dim MyStrings() As String
            ReDim MyStrings(-1)
            Return MyStrings
        End Function

#Region "Properties"
        ' ------------------------
        ' Begin public properties
        ' ------------------------

        Public ReadOnly Property HtmlAttributes() As AttributeCollectionWrapper
            Get
                ' The wrapper over Attributes is built on first use and reused afterwards.
                If IsNothing(_HtmlAttributes) Then
                    _HtmlAttributes = New AttributeCollectionWrapper(Attributes)
                End If
                Return _HtmlAttributes
            End Get
        End Property
        Private _HtmlAttributes As AttributeCollectionWrapper

        Private Property FilterComponent() As IFilterable
            Get
                Return _FilterComponent
            End Get
            Set(ByVal Value As IFilterable)
                _FilterComponent = Value
            End Set
        End Property

        Private Property SavedCategoryPathValues() As String()
            Get
                Return _SavedCategoryPathValues
            End Get
            Set(ByVal Value As String())
                _SavedCategoryPathValues = Value
            End Set
        End Property

        Private Property SavedSubcategoryValueCount() As Integer
            Get
                Return _SavedSubcategoryValueCount
            End Get
            Set(ByVal Value As Integer)
                _SavedSubcategoryValueCount = Value
            End Set
        End Property

        <Category("Behavior")> _
        <Bindable(True)> _
        Public Property Fields() As String
            Get
                Return _Fields
            End Get

            Set(ByVal Value As String)
                _Fields = Value
            End Set
        End Property

        <Category("Behavior")> _
        <Bindable(True)> _
        Public Property FilterKey() As String
            Get
                ' Without an explicit key the control ID is used, so CreateCategoryFilterKey
                ' returns Parent.UniqueID followed by the ID.
                If IsNothing(_FilterKey) Then
                    Return Me.ID
                End If
                Return _FilterKey
            End Get

            Set(ByVal Value As String)
                _FilterKey = Value
            End Set
        End Property

        <Category("Behavior")> _
        <Bindable(True)> _
            Public Property PathContainerName() As String
            Get
                Return _PathContainerName
            End Get
            Set(ByVal Value As String)
                _PathContainerName = Value
            End Set
        End Property

        <Category("Behavior")> _
        <Bindable(True)> _
        Public Property SubcategoryContainerName() As String
            Get
                Return _SubcategoryContainerName
            End Get
            Set(ByVal Value As String)
                _SubcategoryContainerName = Value
            End Set
        End Property

        <Category("Behavior")> _
        <Bindable(True)> _
        Public Property SubcategoryContainerLabelName() As String
            Get
                Return _SubcategoryContainerLabelName
            End Get
            Set(ByVal Value As String)
                _SubcategoryContainerLabelName = Value
            End Set
        End Property

        <Category("Appearance")> _
        <Bindable(True)> _
        Public Property PathValueSeparatorTemplate() As String
            Get
                Return _PathValueSeparatorTemplate
            End Get
            Set(ByVal Value As String)
                _PathValueSeparatorTemplate = Value
            End Set
        End Property

        <Category("Appearance")> _
        <Bindable(True)> _
        Public Property FirstPathValueText() As String
            Get
                ' Defaults lazily to the standard initial-text message; once it has been read, the
                ' default is stored and is then saved in view state like a value that was set.
                If IsNothing(_FirstPathValueText) Then
                    _FirstPathValueText = Resources.RU.GetStdMsg(Resources.RU.StdMsg.CategoryFilterInitialText)
                End If
                Return _FirstPathValueText
            End Get
            Set(ByVal Value As String)
                _FirstPathValueText = Value
            End Set
        End Property

        <Category("Appearance")> _
        <Bindable(True)> _
        Public Property FirstSubcategoryValueText() As String
            Get
                If IsNothing(_FirstSubcategoryValueText) Then
                    _FirstSubcategoryValueText = Resources.RU.GetStdMsg(Resources.RU.StdMsg.CategoryFilterInitialText)
                End If
                Return _FirstSubcategoryValueText
            End Get
            Set(ByVal Value As String)
                ' A blank setting becomes the literal Any, not the resource default used when
                ' nothing was set.
                If Len(Trim(Value)) < 1 Then
                    Value = "Any"
                End If
                _FirstSubcategoryValueText = Value
            End Set
        End Property

        <Category("Behavior")> _
        <Bindable(True)> _
        Public Property MaxSubcategoryValues() As Integer
            Get
                ' A negative value means no limit, e.g. -1 reads back as Integer.MaxValue, while
                ' the field keeps -1 for view state.
                If _MaxSubcategoryValues < 0 Then
                    ' All
                    Return Integer.MaxValue
                End If

                ' Positive value, or zero means no subcategory value is to be returned.
                Return _MaxSubcategoryValues
            End Get
            Set(ByVal Value As Integer)
                _MaxSubcategoryValues = Value
            End Set
        End Property

        <Category("Behavior")> _
        <Bindable(True)> _
        Public Property DfkaPreloadingMaxBatchSize() As Integer
            Get
                ' A negative batch size reads as Integer.MaxValue, so a batch never fills and the
                ' remaining keys go in one fetch after the loop.
                If _DfkaPreloadingMaxBatchSize < 0 Then
                    ' All
                    Return Integer.MaxValue
                End If

                ' Positive value only.
                Return _DfkaPreloadingMaxBatchSize
            End Get
            Set(ByVal Value As Integer)
                _DfkaPreloadingMaxBatchSize = Value
            End Set
        End Property

        <Category("Behavior")> _
        <Bindable(True)> _
        Public Property DfkaPreloadingEnabled() As Boolean
            Get
                Return _DfkaPreloadingEnabled
            End Get
            Set(ByVal Value As Boolean)
                _DfkaPreloadingEnabled = Value
            End Set
        End Property

        ' ------------------------
        ' End public properties
        ' ------------------------
#End Region


        ' -----------------------------------------
        ' Begin private methods
        ' -----------------------------------------

        Private Function CreateCategoryFilterKey() As String
            ' The parent's UniqueID prefixes the key, so instances in different parents register
            ' separate filters; e.g. parent ctl00$Main and key Cat give ctl00$MainCat.
            Return Parent.UniqueID & FilterKey
        End Function

        Private Function GetCategoryFilter() As DrillDownFilter
            Try
                If Not IsNothing(FilterComponent) Then
                    ' Looks the filter up by key in the reader's filter collection; a missing
                    ' component, a failed lookup or an object that is not a DrillDownFilter each
                    ' yield Nothing.
                    Return CType(FilterComponent.GetDataReader().GetFilter().GetFilter(CreateCategoryFilterKey()), DrillDownFilter)
                End If
            Catch
                ' Do nothing.
            End Try

            Return Nothing
        End Function

        Private Function CreateCategoryFilter() As DrillDownFilter
            Try
                If Not IsNothing(FilterComponent) Then
                    ' The columns are resolved against the definition of the table behind the
                    ' reader, the same table GetSubcategoryValues later queries.
                    Dim _TableAccess As TableAccess = FilterComponent.GetDataReader().GetTable()
                    Dim filter As DrillDownFilter = New DrillDownFilter()

                    Dim strField As String
                    ' Each name is resolved with GetByAnyName and added in the listed order, e.g.
                    ' Fields "Region,City" adds Region, then City. If any step throws, Nothing is
                    ' returned and no filter is registered, since AddFilter runs only after all
                    ' columns are added.
                    For Each strField In Split(Fields, ",")
                        Dim column As BaseColumn = _TableAccess.TableDefinition.ColumnList.GetByAnyName(strField)
                        filter.AddColumn(column)
                    Next
                    FilterComponent.GetDataReader.GetFilter.AddFilter(CreateCategoryFilterKey, filter)

                    Return filter
                End If
            Catch
                ' Do nothing.
            End Try

            Return Nothing
        End Function

        Private Function GetCategoryPathContainer() As Control
            ' Containers are found by ID through Parent.FindControl; an empty name gives Nothing,
            ' and the update for that container is then skipped.
            If Len(PathContainerName) > 0 Then
                Return Parent.FindControl(PathContainerName)
            End If

            Return Nothing
        End Function

        Private Function GetSubcategoryContainer() As Control
            If Len(SubcategoryContainerName) > 0 Then
                Return Parent.FindControl(SubcategoryContainerName)
            End If

            Return Nothing
        End Function

        Private Function GetSubcategoryLabel() As System.Web.UI.WebControls.Label
            If Len(SubcategoryContainerLabelName) > 0 Then
                Dim ctrl As Control = Parent.FindControl(SubcategoryContainerLabelName)

                ' A control that is missing or is not a Label yields Nothing, so the label update
                ' is skipped.
                If IsNothing(ctrl) Then
                    Return Nothing
                ElseIf TypeOf ctrl Is System.Web.UI.WebControls.Label Then
                    Return CType(ctrl, System.Web.UI.WebControls.Label)
                End If
            End If

            Return Nothing
        End Function

        ' ---------------------------------------
        ' Begin update class control functions.
        ' ---------------------------------------
        Private Sub UpdateCategoryPathContainer(ByVal categoryPathContainer As Control, ByVal filter As DrillDownFilter)
            ' Without a filter, the path container is left as it was, whereas the subcategory
            ' container is cleared in the same case.
            If Not IsNothing(categoryPathContainer) Then
                If Not IsNothing(filter) Then
                    Dim categoryValues() As String = GetCategoryDisplayValues(filter)
                    UpdateCategoryPathContainer(categoryPathContainer, categoryValues)
                End If
            End If
        End Sub

        Private Sub UpdateCategoryPathContainer(ByVal categoryPathContainer As Control, ByVal categoryDisplayValues() As String)
            If Not IsNothing(categoryPathContainer) Then
                ' Old path controls are removed first so repeated binds do not stack paths.
                categoryPathContainer.Controls.Clear()

                Dim categoryPathControl As Control = CreateCategoryPathDisplayControl(categoryDisplayValues)
                If Not IsNothing(categoryPathControl) Then
                    categoryPathContainer.Controls.Add(categoryPathControl)
                End If
            End If
        End Sub

        Private Function CreateCategoryPathDisplayControl(ByVal categoryDisplayValues() As String) As Control
            ' A single PlaceHolder holds the whole path, so the container gets one child and
            ' clearing it removes the entire path.
            Dim categoryControl As PlaceHolder = New PlaceHolder()
            categoryControl.ID = Me.ID & "CategoryPathPlaceHolder"

            ' With values A, B, C (depth 3) this adds the root button (depth 0), separator 0,
            ' button A (depth 1), separator 1, button B (depth 2), separator 2 and label C (depth
            ' 3). Only the current level is a plain label; with no values, only a root label is
            ' shown.
            Dim depth As Integer = categoryDisplayValues.Length
            If depth > 0 Then
                Dim d As Integer
                categoryControl.Controls.Add(CreateCategoryPathButton(FirstPathValueText, CATEGORY_ALL_DEPTH))
                For d = 1 To depth - 1
                    categoryControl.Controls.Add(CreateCategoryPathSeparatorControl(d - 1))
                    categoryControl.Controls.Add(CreateCategoryPathButton(categoryDisplayValues(d - 1), d))
                Next
                categoryControl.Controls.Add(CreateCategoryPathSeparatorControl(depth - 1))
                categoryControl.Controls.Add(CreateCategoryPathLabel(categoryDisplayValues(depth - 1), depth))
            Else
                categoryControl.Controls.Add(CreateCategoryPathLabel(FirstPathValueText, CATEGORY_ALL_DEPTH))
            End If

            ' Stored for view state so Load can rebuild the same buttons, with the same IDs, on
            ' the next postback.
            SavedCategoryPathValues = categoryDisplayValues

            Return categoryControl
        End Function

        Private Function CreateCategoryPathButton(ByVal categoryDisplayValue As String, ByVal categoryDepth As Integer) As Control
            Dim categoryControl As New LinkButton()
            ' The ID ends with the depth, so a button rebuilt on postback gets the same ID and its
            ' click is routed back to it.
            categoryControl.ID = Me.ID & "CategoryPathButton" & categoryDepth
            categoryControl.CausesValidation = False
            ' The Search command name and the GalvaVikEvent handler added below make a click reach
            ' OnGalvaVikEvent as a Search whose source is this button.
            categoryControl.CommandName = GalvaVikEventArgs.EventTypes.Search.ToString()
            ' The root button shows its text unformatted and always carries depth 0; deeper
            ' buttons format their value, so a blank value reads as the Other message.
            If categoryDepth <= CATEGORY_ALL_DEPTH Then
                categoryControl.Text = categoryDisplayValue
                categoryControl.CommandArgument = CATEGORY_ALL_DEPTH
            Else
                categoryControl.Text = FormatCategoryValue(categoryDisplayValue)
                categoryControl.CommandArgument = categoryDepth
            End If
            AddHandler categoryControl.GalvaVikEvent, AddressOf Me.OnGalvaVikEvent
            Return categoryControl
        End Function


        Private Function CreateCategoryPathLabel(ByVal categoryValue As String, ByVal categoryDepth As Integer) As Control
            Dim categoryControl As New Label()
            categoryControl.ID = Me.ID & "CategoryPathLabel" & categoryDepth
            ' The root label shows FirstPathValueText as given; the label for the current value is
            ' formatted like the buttons.
            If categoryDepth <= CATEGORY_ALL_DEPTH Then
                categoryControl.Text = categoryValue
            Else
                categoryControl.Text = FormatCategoryValue(categoryValue)
            End If
            Return categoryControl
        End Function

        Private Function CreateCategoryPathSeparatorControl(ByVal previousCategoryDepth As Integer) As Control
            ' Consecutive categories must be separated by some separator.
            ' In this sample, a greater than symbol, specified by the PathValueSeparatorTemplate property is used.

            Dim separator As Control = Page.ParseControl(PathValueSeparatorTemplate)
            ' The ID is indexed by the depth before the separator, so each separator in one path
            ' has a distinct ID.
            separator.ID = Me.ID & "CategoryPathSeparatorLabel" & previousCategoryDepth
            Return separator
        End Function


        Private Sub UpdateSubcategoryContainer(ByVal subcategoryContainer As Control)
            If Not IsNothing(subcategoryContainer) Then
                subcategoryContainer.Controls.Clear()

                ' Used for the postback rebuild in Load when no filter is found; the list gets no
                ' data source here.
                Dim subcategoryControl As Control = ReCreateSubcategoryDisplayControl()
                If Not IsNothing(subcategoryControl) Then
                    subcategoryContainer.Controls.Add(subcategoryControl)
                End If
            End If
        End Sub

        Private Sub UpdateSubcategoryContainer(ByVal subcategoryContainer As Control, ByVal filter As DrillDownFilter)
            If Not IsNothing(subcategoryContainer) Then
                subcategoryContainer.Controls.Clear()

                If Not IsNothing(filter) Then
                    ' When GetNextColumn gives Nothing, GetSubcategoryValues returns no values and
                    ' CreateSubcategoryDisplayControl hides the list.
                    Dim col As BaseColumn = filter.GetNextColumn()
                    Dim vals() As String = GetSubcategoryValues(FilterComponent, col, MaxSubcategoryValues)

                    ' Runs before the data source is built, and that step converts each value with
                    ' ToDisplayString; vals has entries only when col was not Nothing, so
                    ' PregetDfkaRecords reaches col only when a column exists.
                    PregetDfkaRecords(col, vals)

                    Dim subcategoryControl As Control = CreateSubcategoryDisplayControl(vals, col)
                    If Not IsNothing(subcategoryControl) Then
                        ' The list is added to the container before DataBind, so it is already in
                        ' the control tree when it is bound.
                        subcategoryContainer.Controls.Add(subcategoryControl)
                        subcategoryControl.DataBind()

                        If TypeOf subcategoryControl Is System.Web.UI.WebControls.DropDownList Then
                            Dim dd As System.Web.UI.WebControls.DropDownList = CType(subcategoryControl, System.Web.UI.WebControls.DropDownList)
                            ' The data table is released after binding; the bound items stay in
                            ' the list.
                            dd.DataSource = Nothing

                            ' Only columns that are expandable single-column foreign keys have
                            ' their item texts passed through EnsureItemTextIsUnique; the texts
                            ' for other columns are left as built.
                            If Not IsNothing(col) AndAlso col.TableDefinition.IsExpandableNonCompositeForeignKey(col) Then
                                DropDownList.EnsureItemTextIsUnique(dd)
                            End If
                        End If
                    End If
                End If
            End If
        End Sub

        Private Function CreateSubcategoryDisplayControl(ByVal subcategoryValues() As String, ByVal subcategoryColumn As BaseColumn) As Control
            Dim subcategoryControl As DropDownList = New DropDownList()
            ' Same ID as in ReCreateSubcategoryDisplayControl, so a list rebuilt on postback
            ' matches the one rendered before.
            subcategoryControl.ID = Me.ID + "SubcategoryDropDownList"
            subcategoryControl.DataTextField = "text"
            subcategoryControl.DataValueField = "value"
            subcategoryControl.AutoPostBack = True

            ' With no values or no column, the list is disabled and hidden instead of showing an
            ' empty list.
            If (subcategoryValues.Length > 0) AndAlso Not IsNothing(subcategoryColumn) Then
                subcategoryControl.DataSource = CreateSubcategoryDropDownListDataSource(subcategoryValues, subcategoryColumn, subcategoryControl.DataValueField, _
                                                                                        subcategoryControl.DataTextField)
            Else
                subcategoryControl.Enabled = False
                subcategoryControl.Visible = subcategoryControl.Enabled
            End If
            AddHandler subcategoryControl.SelectedIndexChanged, AddressOf SubcategoryDropDownList_SelectedIndexChanged

            ' Saved so that the list rebuilt on the next postback knows whether to be enabled.
            SavedSubcategoryValueCount = subcategoryValues.Length

            Return subcategoryControl
        End Function

        Private Function ReCreateSubcategoryDisplayControl() As Control
            Dim subcategoryControl As DropDownList = New DropDownList()
            subcategoryControl.ID = Me.ID + "SubcategoryDropDownList"
            subcategoryControl.AutoPostBack = True
            ' The list is enabled and visible only if the last bound list had values; with no data
            ' source set, its items rely on the list's own view state.
            subcategoryControl.Enabled = (SavedSubcategoryValueCount > 0)
            subcategoryControl.Visible = subcategoryControl.Enabled
            AddHandler subcategoryControl.SelectedIndexChanged, AddressOf SubcategoryDropDownList_SelectedIndexChanged

            Return subcategoryControl
        End Function

        Private Function CreateSubcategoryDropDownListDataSource(ByVal vals() As String, ByVal col As BaseColumn, _
                                                                ByVal valueColumnName As String, ByVal textColumnName As String) As DataTable
            Dim dataSetDt As DataTable = New DataTable
            dataSetDt.Columns.Add(New DataColumn(valueColumnName, GetType(String)))
            dataSetDt.Columns.Add(New DataColumn(textColumnName, GetType(String)))

            ' An empty or Nothing value array gives a table with both columns but no rows, not
            ' even the Any row.
            If IsNothing(vals) OrElse vals.Length < 1 Then
                Return dataSetDt
            End If

            ' The first row's value must not equal any real value, so spaces are appended until it
            ' is unique; e.g. if vals holds Any and "Any ", the value becomes "Any  " with two
            ' spaces.
            Dim value As String = "Any"
            Do While Array.IndexOf(vals, value) >= 0
                value &= " "
            Loop

            Dim newRow As DataRow = dataSetDt.NewRow()
            newRow(0) = value
            ' The first row shows FirstSubcategoryValueText; as the first item it is selected by
            ' default, so choosing a real value raises SelectedIndexChanged.
            newRow(1) = FirstSubcategoryValueText

            dataSetDt.Rows.Add(newRow)

            For Each value In vals
                ' Each raw value is parsed and redisplayed through the column, and blank results
                ' become the Other message; the row value stays raw so that Filter can use it.
                Dim formattedValue As String = col.ToDisplayString(col.ParseValue(value))
                formattedValue = FormatCategoryValue(formattedValue)

                newRow = dataSetDt.NewRow()
                newRow(0) = value
                newRow(1) = formattedValue

                dataSetDt.Rows.Add(newRow)
            Next

            Return dataSetDt
        End Function

        Private Sub SubcategoryDropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
            ' Wraps the list change as a Search with the list as source, so OnGalvaVikEvent
            ' re-raises it as FilterData and Filter adds the selected value.
            OnGalvaVikEvent(New GalvaVikEventArgs(sender, GalvaVikEventArgs.EventTypes.Search, Nothing, e))
        End Sub
        ' ---------------------------------------
        ' End update class control functions.
        ' ---------------------------------------


        ' ----------------------------------------------
        ' Begin edit/update control data access (DA) layer functions.
        ' Prefetch DFKA records function.
        ' ----------------------------------------------
        Private Sub PregetDfkaRecords(ByVal col As BaseColumn, ByVal vals() As String)
            ' Preloading is skipped when disabled or when at most one value is listed, and only
            ' expandable single-column foreign key columns are handled.
            If Not DfkaPreloadingEnabled Then
                Return
            End If

            If vals.Length > 1 Then

                If col.TableDefinition.IsExpandableNonCompositeForeignKey(col) Then

                    Try
                        Dim foreignKey As ForeignKey = col.TableDefinition.GetExpandableNonCompositeForeignKey(col)
                        ' Each value is paired with the primary key column name of the referenced
                        ' table to build the keys that are fetched.
                        Dim primaryKeyColumName As String = foreignKey.GetPrimaryKeyColumnName(col)

                        ' Initial capacity is the smaller of the batch size and the number of
                        ' values.
                        Dim unfetchedKeyValueList As ArrayList = New ArrayList(Math.Min(DfkaPreloadingMaxBatchSize, vals.Length))


                        ' Step 1: preload the DFKA of the DDLB.

                        Dim dataAccess As TableAccess = foreignKey.PrimaryKeyTableDefinition.CreateTableAccess()

                        For Each v As String In vals
                            ' Empty strings and keys whose KeyValue is null are skipped and never
                            ' fetched.
                            If Len(v) > 0 Then
                                Dim kv As KeyValue = New KeyValue()
                                kv.AddElement(primaryKeyColumName, v)
                                If Not kv.IsNull Then
                                    unfetchedKeyValueList.Add(kv)

                                    ' A full batch is fetched right away and the list is cleared;
                                    ' e.g. a batch size of 50 with 120 usable keys fetches at 50
                                    ' and 100, which leaves 20 for the call after the loop.
                                    If unfetchedKeyValueList.Count >= DfkaPreloadingMaxBatchSize Then
                                        Dim keyValues(-1) As KeyValue : keyValues = CType(unfetchedKeyValueList.ToArray(GetType(KeyValue)), KeyValue())

                                        ' The call passes MIN_PAGE_NUMBER and the batch length as
                                        ' its paging arguments, together with the batch of keys.
                                        Dim tempArr As ArrayList = dataAccess.GetRecordList(keyValues, Nothing, Nothing, _
                                                                                                TableAccess.MIN_PAGE_NUMBER, keyValues.Length, Nothing)
                                        unfetchedKeyValueList.Clear()

                                    End If
                                End If
                            End If
                        Next

                        ' When more than one key is left after the loop, those keys are fetched in
                        ' one more call.
                        If unfetchedKeyValueList.Count > 1 Then
                            Dim keyValues(-1) As KeyValue : keyValues = CType(unfetchedKeyValueList.ToArray(GetType(KeyValue)), KeyValue())

                            Dim tempArr As ArrayList = dataAccess.GetRecordList(keyValues, Nothing, Nothing, _
                                                                                    TableAccess.MIN_PAGE_NUMBER, keyValues.Length, Nothing)
                        End If

                    Catch ex As System.Exception
                        Throw (ex)
                    End Try

                End If
            End If

        End Sub
        ' --------------------------------------
        ' End dde data access layer functions.
        ' --------------------------------------


        Private Sub UpdateSubcategoryLabel(ByVal subcategoryLabel As System.Web.UI.WebControls.Label, ByVal filter As DrillDownFilter)
            If Not IsNothing(subcategoryLabel) Then
                If Not IsNothing(filter) Then
                    Dim col As BaseColumn = filter.GetNextColumn()
                    If Not IsNothing(col) Then
                        ' The next column's Name is shown and the label made visible; with no
                        ' filter or no next column, the label is hidden with a fixed text.
                        subcategoryLabel.Text = col.Name
                        subcategoryLabel.Visible = True
                        Return
                    End If
                End If

                subcategoryLabel.Text = "Subcategory"
                subcategoryLabel.Visible = False
            End If
        End Sub
        ' ---------------------------------------
        ' End update class control functions.
        ' ---------------------------------------
        ' -----------------------------------------
        ' End private methods
        ' -----------------------------------------


        ' -----------------------------------------
        ' Begin event handlers.
        ' -----------------------------------------

        Private Sub CategoryFilterControl_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
            ' A filter found here means the reader was already set up in this request, and the
            ' controls are left for OnDataBinding to rebuild; otherwise they come from view state.
            Dim filteredByCategory As Boolean = Not IsNothing(GetCategoryFilter())

            ' This if-block restores all the control values if page was posted back.
            If Not filteredByCategory AndAlso (ViewState.Count <> 0) AndAlso (Page.IsPostBack) Then

                Dim categoryPathContainer As Control = GetCategoryPathContainer()
                Dim categoryValues() As String = SavedCategoryPathValues
                ' Recreating the buttons and the list with their earlier IDs before postback
                ' events are processed lets a click or a selection change reach their handlers.
                UpdateCategoryPathContainer(categoryPathContainer, categoryValues)

                Dim subcategoryContainer As Control = GetSubcategoryContainer()
                ' Just in case FilterObject is Nothing.
                ' Create a dropdown list without a data source because it would be only setup once
                ' as filtered by category.
                UpdateSubcategoryContainer(subcategoryContainer)
            End If
        End Sub

        ''' <summary>
        ''' Looks up or creates the filter, then rebuilds the path, the dropdown and the label from
        ''' it, in that order.
        ''' </summary>
        Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
            MyBase.OnDataBinding(e)

            Dim categoryPathContainer As Control
            Dim filter As DrillDownFilter = Me.GetCategoryFilter()

            categoryPathContainer = Me.GetCategoryPathContainer()
            Dim subcategoryContainer As Control = Me.GetSubcategoryContainer()
            Dim subcategoryLabel As System.Web.UI.WebControls.Label = Me.GetSubcategoryLabel()

            If IsNothing(filter) Then
                Try
                    ' CreateCategoryFilter handles its own failures and returns Nothing; in that
                    ' case the path is left as it was, the subcategory container is cleared and
                    ' the label is hidden.
                    filter = Me.CreateCategoryFilter
                Catch ex As Exception
                    Throw New Exception("Unable to create the filter object for filter """ + Me.UniqueID + """.", ex)
                End Try
            End If

            Try
                Me.UpdateCategoryPathContainer(categoryPathContainer, filter)
                Me.UpdateSubcategoryContainer(subcategoryContainer, filter)
                Me.UpdateSubcategoryLabel(subcategoryLabel, filter)
            Catch ex As Exception
                Throw New Exception("Unable to update the display control(s) for filter """ + Me.UniqueID + """.", ex)
            End Try
        End Sub

        ' -----------------------------------------
        ' Begin state management 
        ' --------
        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            ' Each field is read back from the keys SaveViewState writes, after the base load; a
            ' missing Integer or Boolean key converts to 0 or False.
            MyBase.LoadViewState(savedState)
            Me._Fields = CType(ViewState("Fields"), String)
            Me._FilterKey = CType(ViewState("FilterKey"), String)

            Me._PathContainerName = CType(ViewState("PathContainerName"), String)
            Me._SubcategoryContainerName = CType(ViewState("SubcategoryContainerName"), String)
            Me._SubcategoryContainerLabelName = CType(ViewState("SubcategoryContainerLabelName"), String)

            Me._SavedCategoryPathValues = CType(ViewState("SavedCategoryPathValues"), String())
            Me._SavedSubcategoryValueCount = CType(ViewState("SavedSubcategoryValueCount"), Integer)

            Me._PathValueSeparatorTemplate = CType(ViewState("PathValueSeparatorTemplate"), String)
            Me._FirstPathValueText = CType(ViewState("FirstPathValueText"), String)
            Me._FirstSubcategoryValueText = CType(ViewState("FirstSubcategoryValueText"), String)

            Me._MaxSubcategoryValues = CType(ViewState("MaxSubcategoryValues"), Integer)
            Me._DfkaPreloadingMaxBatchSize = CType(ViewState("DfkaPreloadingMaxBatchSize"), Integer)
            Me._DfkaPreloadingEnabled = CType(ViewState("DfkaPreloadingEnabled"), Boolean)

        End Sub

        Protected Overrides Function SaveViewState() As Object
            ' The fields are written into ViewState before the base call so they are part of the
            ' state it returns, under the same keys LoadViewState reads.
            ViewState("Fields") = Me._Fields
            ViewState("FilterKey") = Me._FilterKey

            ViewState("PathContainerName") = Me._PathContainerName
            ViewState("SubcategoryContainerName") = Me._SubcategoryContainerName
            ViewState("SubcategoryContainerLabelName") = Me._SubcategoryContainerLabelName

            ViewState("SavedCategoryPathValues") = Me._SavedCategoryPathValues
            ViewState("SavedSubcategoryValueCount") = Me._SavedSubcategoryValueCount

            ViewState("PathValueSeparatorTemplate") = Me._PathValueSeparatorTemplate
            ViewState("FirstPathValueText") = Me._FirstPathValueText
            ViewState("FirstSubcategoryValueText") = Me._FirstSubcategoryValueText


            ViewState("MaxSubcategoryValues") = Me._MaxSubcategoryValues
            ViewState("DfkaPreloadingMaxBatchSize") = Me._DfkaPreloadingMaxBatchSize
            ViewState("DfkaPreloadingEnabled") = Me._DfkaPreloadingEnabled

            Return MyBase.SaveViewState()
        End Function

    End Class
End Namespace
