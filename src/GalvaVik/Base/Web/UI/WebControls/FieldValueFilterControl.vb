' A filter control that ties one column of the current filterable data source to a display control
' (drop-down, text box or label). It keeps a ColumnValueFilter in the reader's compound filter in
' step with that control. CreateFilter builds the filter from the column named by Field and
' registers it under this control's filter key. UpdateFilter copies the control's value back into
' the filter, and the UpdateDisplayControl overloads redraw whichever control is attached from the
' filter. Drop-down choices come from GetColumnValueChoices and are turned into a value/text
' table, led by a no-selection row, by CreateDisplayControlDropDownListDataSource.
Option Strict On
Option Explicit On 

Imports System
Imports System.Text
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.Design
Imports System.Web.UI.WebControls
Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Resources
Imports GalvaVik.Base.Web.UI
Imports GalvaVik.Base.Data.SqlBuilderColumnSelection

Namespace GalvaVik.Base.Web.UI.WebControls
    <DefaultProperty("Field"), _
    ToolboxData("<{0}:FieldValueFilterControl runat=server></{0}:FieldValueFilterControl>")> _
Public Class FieldValueFilterControl
    Inherits BaseFilterControl

    ''' <summary>
    ''' Column name resolved in CreateFilter through ColumnList.GetByAnyName on the reader's table,
    ''' so it must name a column of that table.
    ''' </summary>
    Private _Field As String
    ''' <summary>
    ''' Operator text parsed by BaseFilter.ToComparisonOperator; if parsing throws, the filter uses
    ''' Equals.
    ''' </summary>
    Private _Operator As String
    Private _NoSelectionText As String
    ''' <summary>
    ''' When True, drop-down choices are limited to values that match the other filters currently on
    ''' the reader.
    ''' </summary>
    Private _OnlyDisplayMatchableValues As Boolean = False
    ''' <summary>
    ''' Caps how many choices are fetched; a negative value means unlimited and zero means no query
    ''' at all, leaving an empty choice list.
    ''' </summary>
    Private _MaxDisplayedValues As Integer = 500
    ''' <summary>
    ''' Number of key values sent per preload fetch in PregetDfkaRecords; a negative value means one
    ''' unlimited batch.
    ''' </summary>
    Private _DfkaPreloadingMaxBatchSize As Integer = 50
    ''' <summary>
    ''' When False, PregetDfkaRecords returns at once.
    ''' </summary>
    Private _DfkaPreloadingEnabled As Boolean = True

    <Category("Behavior"), Bindable(True)> _
    Public Property Field() As String
        Get
            Return _Field
        End Get
        Set(ByVal Value As String)
            _Field = Value
        End Set
    End Property

    <Category("Behavior"), Bindable(True)> _
    Public Property [Operator]() As String
        Get
            Return _Operator
        End Get
        Set(ByVal Value As String)
            _Operator = Value
        End Set
    End Property

    <Bindable(True), Category("Appearance")> _
    Public Property NoSelectionText() As String
        Get
            ' Lazily loads and caches the default text; because the setter turns blank input into
            ' "Any", the default is only reloaded while the field is Nothing, e.g. after a
            ' ViewState load that held Nothing.
            If IsNothing(_NoSelectionText) Then _NoSelectionText = RU.GetStdMsg(RU.StdMsg.FieldValueFilterNoSelectionText)
            Return _NoSelectionText
        End Get
        Set(ByVal Value As String)
            If Len(Trim(Value)) < 1 Then Value = "Any"
            _NoSelectionText = Value
        End Set
    End Property

    <Bindable(True), _
    DefaultValue("False"), _
    Category("Behavior")> _
    Public Property OnlyDisplayMatchableValues() As Boolean
        Get
            Return _OnlyDisplayMatchableValues
        End Get
        Set(ByVal Value As Boolean)
            _OnlyDisplayMatchableValues = Value
        End Set
    End Property

    <Bindable(True), _
    Category("Behavior")> _
    Public Property MaxDisplayedValues() As Integer
        Get
            ' Example: -1 is returned as Integer.MaxValue, so the record and value queries get no
            ' practical limit; 0 is returned as 0 and GetColumnValueChoices then skips every
            ' query.
            If _MaxDisplayedValues < 0 Then
                Return Integer.MaxValue
            Else
                Return _MaxDisplayedValues
            End If
        End Get
        Set(ByVal Value As Integer)
            _MaxDisplayedValues = Value
        End Set
    End Property

    <Bindable(True), _
    Category("Behavior")> _
    Public Property DfkaPreloadingMaxBatchSize() As Integer
        Get
            ' Example: with -1 the getter returns Integer.MaxValue, the in-loop batch never fills,
            ' and all keys go out in the final fetch.
            If _DfkaPreloadingMaxBatchSize < 0 Then
                Return Integer.MaxValue
            Else
                Return _DfkaPreloadingMaxBatchSize
            End If
        End Get
        Set(ByVal Value As Integer)
            _DfkaPreloadingMaxBatchSize = Value
        End Set
    End Property

    <Bindable(True), _
    Category("Behavior")> _
    Public Property DfkaPreloadingEnabled() As Boolean
        Get
            Return _DfkaPreloadingEnabled
        End Get
        Set(ByVal Value As Boolean)
            _DfkaPreloadingEnabled = Value
        End Set
    End Property
 
    ''' <summary>
    ''' Hooks the attached control's change event to the handlers of the same name; a label gets no
    ''' handler.
    ''' </summary>
    Protected Overrides Sub SetDisplayControl(ByVal c As Control)
        MyBase.SetDisplayControl(c)
        If Not IsNothing(c) Then
            If TypeOf c Is System.Web.UI.WebControls.DropDownList Then
                AddHandler CType(c, System.Web.UI.WebControls.DropDownList).SelectedIndexChanged, AddressOf DisplayControlDropDownList_SelectedIndexChanged
            ElseIf TypeOf c Is TextBox Then
                AddHandler CType(c, TextBox).TextChanged, AddressOf DisplayControlTextBox_TextChanged
            End If
        End If
    End Sub

    Protected Overrides Sub UpdateDisplayControl()
        ' Dispatches to the typed overload; controls of any other type are left unchanged.
        Dim c As Control = GetDisplayControl(True)
        If Not IsNothing(c) Then
            If TypeOf c Is System.Web.UI.WebControls.DropDownList Then
                UpdateDisplayControl(CType(c, System.Web.UI.WebControls.DropDownList))
            ElseIf TypeOf c Is TextBox Then
                UpdateDisplayControl(CType(c, TextBox))
            ElseIf TypeOf c Is Label Then
                UpdateDisplayControl(CType(c, Label))
            End If
        End If
    End Sub

    Protected Overrides Sub CreateFilter()
        Try
            If Not IsNothing(GetCurrentFilterable()) Then
                ' Any failure here, including an unknown Field, is swallowed by the outer empty
                ' Catch, and no filter is added.
                Dim t As TableAccess = GetCurrentFilterable().GetDataReader().GetTable()
                Dim Column As BaseColumn = t.TableDefinition.ColumnList.GetByAnyName(Field)
                Dim sValue As String = GetFieldValueFromDisplayControl()
                Dim c As Control = GetDisplayControl(True)
                Dim columnFilter As New ColumnValueFilter(Column, sValue, False)
                ' A Nothing value (no selection or empty text) disables the filter instead of
                ' filtering on an empty value.
                columnFilter.Enabled = Not IsNothing(sValue)
                ' Foreign keys are expanded only for text-box or label input on an expandable
                ' non-composite foreign key; a drop-down submits the raw key value, so its filter
                ' compares unexpanded values.
                If IsNothing(c) OrElse TypeOf c Is System.Web.UI.WebControls.DropDownList Then
                    columnFilter.ExpandForeignKey = False
                ElseIf t.TableDefinition.IsExpandableNonCompositeForeignKey(Column) Then
                    columnFilter.ExpandForeignKey = True
                Else
                    columnFilter.ExpandForeignKey = False
                End If
                Try
                    columnFilter.Operator = BaseFilter.ToComparisonOperator(Me.Operator)
                Catch e As Exception
                    columnFilter.Operator = BaseFilter.ComparisonOperator.Equals
                End Try
                ' The key from CreateFilterKey is how GetFilter finds this entry later and how
                ' GetColumnValueChoices removes it from its cloned filter set.
                GetCurrentFilterable().GetDataReader().GetFilter().AddFilter(CreateFilterKey(), columnFilter)
            End If
        Catch
        End Try
    End Sub

    Protected Overrides Sub UpdateFilter()
        ' The result is used without a null check, so CreateFilter must already have registered
        ' the filter.
        Dim f As ColumnValueFilter = CType(GetFilter(True), ColumnValueFilter)
        Dim sValue As String = GetFieldValueFromDisplayControl()

        f.Enabled = Not IsNothing(sValue)
        If f.Enabled Then
            ' Parsing and then formatting through the column brings the typed text into the
            ' column's own value format before it is stored.
            f.ColumnValue = f.Column.FormatValue(ParseFieldValue(f.Column, sValue))
        Else
            f.ColumnValue = ""
        End If
        Return
    End Sub

    Protected Overridable Overloads Sub UpdateDisplayControl(ByVal c As System.Web.UI.WebControls.DropDownList)
        Dim f As ColumnValueFilter = CType(GetFilter(True), ColumnValueFilter)
        Dim sCurrentValue As String
        If IsNothing(f) Then
            c.Enabled = False
            c.Items.Clear()
        Else
            c.Enabled = True
            ' A disabled filter leaves sCurrentValue as Nothing, which selects the no-selection
            ' item; an enabled filter with an empty value gives "", which the data source treats
            ' as a real choice.
            If f.Enabled Then
                If f.ColumnValue = "" Then
                    sCurrentValue = ""
                Else
                    sCurrentValue = f.ColumnValue
                End If
            End If
            Dim vals() As String = GetColumnValueChoices(OnlyDisplayMatchableValues)
            ' Defaults the bound field names, and forces the text field to differ from the value
            ' field because the DataTable needs two distinct column names.
            If Len(c.DataValueField) < 1 Then c.DataValueField = "value"
            If Len(c.DataTextField) < 1 OrElse c.DataTextField = c.DataValueField Then c.DataTextField = "text"
            c.DataSource = CreateDisplayControlDropDownListDataSource(vals, sCurrentValue, f.Column, c.DataValueField, c.DataTextField)
            c.DataBind()
            c.DataSource = Nothing
            If c.Items.Count > 0 Then
                ' Expanded foreign-key texts can repeat for different keys, so item texts are made
                ' unique.
                If Not IsNothing(f.Column) AndAlso f.Column.TableDefinition.IsExpandableNonCompositeForeignKey(f.Column) Then
                    DropDownList.EnsureItemTextIsUnique(c)
                End If
                ' With no current value, row 0 (the no-selection row) is normally selected;
                ' otherwise the item is found by text, or inserted at the top with a value unique
                ' among the items.
                If IsNothing(sCurrentValue) Then
                    If c.Items(0).Text = NoSelectionText Then
                        c.SelectedIndex = 0
                    Else
                        Dim li As ListItem = c.Items.FindByText(NoSelectionText)
                        If IsNothing(li) Then
                            li = New ListItem(NoSelectionText, DropDownList.GenerateUniqueListItemValue("Any", c.Items))
                            c.Items.Insert(0, li)
                            c.SelectedIndex = 0
                        End If
                        If Not IsNothing(li) Then li.Selected = True
                    End If
                Else
                    ' A current value not found among the items is inserted at index 1, just after
                    ' the no-selection row, with its display text.
                    Dim li As ListItem = c.Items.FindByValue(sCurrentValue)
                    If IsNothing(li) Then
                        li = New ListItem(FormatFieldValue(f.Column, f.Column.ParseValue(sCurrentValue), False), sCurrentValue)
                        c.Items.Insert(1, li)
                    End If
                    If Not IsNothing(li) Then li.Selected = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses parseable formatting so that UpdateFilter can read the text back; a disabled filter
    ''' leaves the box enabled but empty.
    ''' </summary>
    Protected Overridable Overloads Sub UpdateDisplayControl(ByVal c As TextBox)
        Dim f As ColumnValueFilter = CType(GetFilter(True), ColumnValueFilter)
        If IsNothing(f) Then
            c.Enabled = False
            c.Text = ""
        Else
            If f.Enabled Then
                c.Enabled = True
                c.Text = FormatFieldValue(f.Column, f.Column.ParseValue(f.ColumnValue), True)
            Else
                c.Enabled = True
                c.Text = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses display formatting only, with the category formatting applied.
    ''' </summary>
    Protected Overridable Overloads Sub UpdateDisplayControl(ByVal c As Label)
        Dim f As ColumnValueFilter = CType(GetFilter(True), ColumnValueFilter)
        If IsNothing(f) Then
            c.Text = ""
        Else
            If f.Enabled Then
                c.Text = FormatFieldValue(f.Column, f.Column.ParseValue(f.ColumnValue), False)
            Else
                c.Text = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing to mean "no value": a drop-down at index 0 (the no-selection row) or -1, or
    ''' an empty text box or label. Example: index 0 gives Nothing, and UpdateFilter then disables
    ''' the filter.
    ''' </summary>
    Protected Overridable Function GetFieldValueFromDisplayControl() As String
        Dim sFieldValue As String
        Dim c As Control = GetDisplayControl(True)
        If Not IsNothing(c) Then
            If TypeOf c Is System.Web.UI.WebControls.DropDownList Then
                If CType(c, System.Web.UI.WebControls.DropDownList).SelectedIndex > 0 Then
                    Dim li As ListItem = CType(c, System.Web.UI.WebControls.DropDownList).SelectedItem
                    If Not IsNothing(li) Then
                        sFieldValue = li.Value
                    End If
                End If
            ElseIf TypeOf c Is TextBox Then
                sFieldValue = CType(c, TextBox).Text()
                If Len(sFieldValue) = 0 Then sFieldValue = Nothing
            ElseIf TypeOf c Is Label Then
                sFieldValue = CType(c, Label).Text()
                If Len(sFieldValue) = 0 Then sFieldValue = Nothing
            End If
        End If
        Return sFieldValue
    End Function

    Protected Overridable Overloads Function FormatFieldValue( _
        ByVal fieldColumn As BaseColumn, _
        ByVal fieldValue As ColumnValue, _
        ByVal bEnsureParseable As Boolean) _
    As String
        Dim s As String
        If bEnsureParseable Then
            ' the expanded FK names must always be "parseable"
            Dim columnFilter As ColumnValueFilter = CType(GetFilter(True), ColumnValueFilter)
            ' With an expanded foreign key the filter compares against display strings, so the
            ' display form is the parseable one; otherwise the column's raw FormatValue is used.
            If Not IsNothing(columnFilter) AndAlso columnFilter.ExpandForeignKey Then
                s = fieldColumn.ToDisplayString(fieldValue)
            Else
                s = fieldColumn.FormatValue(fieldValue)
            End If
        Else
            ' The display path also passes the text through
            ' CategoryFilterControl.FormatCategoryValue.
            s = fieldColumn.ToDisplayString(fieldValue)
            s = CategoryFilterControl.FormatCategoryValue(s)
        End If
        Return s
    End Function

    ''' <summary>
    ''' Overridable hook that UpdateFilter uses to turn text into a column value.
    ''' </summary>
    Protected Overridable Function ParseFieldValue( _
        ByVal fieldColumn As BaseColumn, _
        ByVal fieldValue As String) _
    As ColumnValue
        Dim v As ColumnValue
        v = fieldColumn.ParseValue(fieldValue)
        Return v
    End Function

    ' This GetColumnValueChoices method will go out and get us meaningful values for Table.column
    Protected Overridable Function GetColumnValueChoices(ByVal bFromCurrentResultSet As Boolean) As String()
        ' Builds the choice list. For an expanding foreign key, values come from the parent table,
        ' ordered by its display columns and then the key. Otherwise the column's own values come
        ' from the reader's table. A value of 0 for MaxDisplayedValues, or any failure, gives an
        ' empty array.
        Dim f As IFilterable = GetCurrentFilterable()
        Dim columnFilter As ColumnValueFilter = CType(GetFilter(True), ColumnValueFilter)
        Dim ColToDisplay As BaseColumn = columnFilter.Column
        If MaxDisplayedValues <> 0 Then
            Dim filterSet As CompoundFilter = Nothing
            If bFromCurrentResultSet Then
                filterSet = CType(f.GetDataReader().GetFilter().Clone, CompoundFilter)
                ' This control's own filter is removed from the clone; otherwise the choices would
                ' narrow to the value already selected.
                filterSet.RemoveFilter(CreateFilterKey())
            End If
            ' Any exception in the foreign-key route is swallowed, and execution falls through to
            ' the plain column query below.
            If Not IsNothing(ColToDisplay) AndAlso ColToDisplay.IsNonCompositeForeignKeyElement Then
                Try
                    Dim fk As ForeignKey = ColToDisplay.TableDefinition.GetExpandableNonCompositeForeignKey(ColToDisplay)
                    If IsNothing(fk) Then fk = ColToDisplay.TableDefinition.GetNonCompositeForeignKey(ColToDisplay)
                    Dim bExpandsFKValue As Boolean = fk.IsExpandsValues
                    If bExpandsFKValue Then
                        Dim ParentColumn As BaseColumn = fk.GetParentColumn(ColToDisplay)
                        Dim t As TableAccess = ParentColumn.TableDefinition.CreateTableAccess()
                        Dim vals() As String
                        ' With inline SQL and DISTINCT support, parent records are read,
                        ' optionally inner-joined to matching child rows; otherwise only the
                        ' parent key values are read and then preloaded.
                        If t.TableDefinition.CanApplyDistinct AndAlso t.TableDefinition.AdapterMetaData.SQLGeneration = SqlProvider.AdapterMetaData.SQLGenerationType.Inline Then
                            Dim recordFilter As BaseFilter = Nothing
                            If bFromCurrentResultSet Then
                                Dim join As New ColumnJoinFilter(ParentColumn, Nothing, ColToDisplay, New IdentifierAliasInfo("childAlias", Nothing), BaseFilter.ComparisonOperator.Equals, False)
                                join.JoinMode = BaseFilter.JoinType.Inner
                                ' The other filters are re-aliased to childAlias so that they
                                ' apply to the joined child table rather than the parent.
                                If Not IsNothing(filterSet) Then filterSet.SetTableAlias("childAlias")
                                recordFilter = BaseFilter.CombineFilters(CompoundFilter.CompoundingOperators.And_Operator, join, filterSet)
                            End If
                            Dim order As New SqlBuilderSortOrder(True, False)
                            If bExpandsFKValue Then
                                For Each col As BaseColumn In fk.GetPrimaryKeyDisplayColumns
                                    order.AddColumn(col, SqlBuilderSortDirection.OrderDir.Asc)
                                Next
                            End If
                            order.AddColumn(ParentColumn, SqlBuilderSortDirection.OrderDir.Asc)
                            ' Page 0 with a page size of MaxDisplayedValues returns at most that
                            ' many parent records.
                            Dim al As ArrayList = t.GetRecordList(recordFilter, order, 0, MaxDisplayedValues)
                            Dim alVals As New ArrayList(al.Count + 1)
                            ' A column that is not required gets a leading "" choice so an empty
                            ' value can be picked; the capacity leaves room for it.
                            If Not ColToDisplay.IsRequired Then alVals.Add("")
                            For Each r As IRecord In al
                                ' The parent key value is stored, since it is what the child
                                ' column holds.
                                Dim s As String = r.GetString(ParentColumn)
                                alVals.Add(s)
                            Next
                            vals = CType(alVals.ToArray(GetType(String)), String())
                        Else
                            Dim columnsToSelect As New SqlBuilderColumnSelection(False, False)
                            columnsToSelect.AddColumn(ParentColumn)
                            Dim order As New SqlBuilderSortOrder(True, False)
                            For Each col As BaseColumn In fk.GetPrimaryKeyDisplayColumns
                                order.AddColumn(col, SqlBuilderSortDirection.OrderDir.Asc)
                            Next
                            order.AddColumn(ParentColumn, SqlBuilderSortDirection.OrderDir.Asc)
                            Dim total As Integer
                            ' No filter is passed here, so this branch lists parent keys whatever
                            ' the value of bFromCurrentResultSet.
                            vals = t.GetColumnValues(columnsToSelect, Nothing, order, 0, MaxDisplayedValues, total)
                            ' Preloading runs before "" is prepended, so it sees only the key
                            ' values.
                            PregetDfkaRecords(ColToDisplay, vals)
                            If Not ColToDisplay.IsRequired Then
                                Dim alVals As New ArrayList(vals.Length + 1)
                                alVals.Add("")
                                alVals.AddRange(vals)
                                vals = CType(alVals.ToArray(GetType(String)), String())
                            End If
                        End If
                        Return vals
                    End If
                Catch
                    ' Ignore any errors because we will just use the simple route.
                End Try
            End If
            Try
                If Not IsNothing(ColToDisplay) Then
                    ' Reads the column's values from the reader's own table, filtered by filterSet
                    ' (Nothing unless bFromCurrentResultSet), sorted ascending and capped at
                    ' MaxDisplayedValues.
                    Dim columnsToSelect As New SqlBuilderColumnSelection(False, True)
                    columnsToSelect.AddColumn(ColToDisplay)
                    Dim order As New SqlBuilderSortOrder(True, False)
                    order.AddColumn(ColToDisplay, SqlBuilderSortDirection.OrderDir.Asc)
                    Dim vals() As String = f.GetDataReader().GetTable().GetColumnValues(columnsToSelect, filterSet, order, 0, MaxDisplayedValues)
                    Return vals
                End If
            Catch
                ' Ignore any errors because we will just use a completely empty collection to show no values.
            End Try
        End If
        ' Reached when MaxDisplayedValues is 0, the column is Nothing, or the plain query threw.
        Return New String() {}
    End Function

    ''' <summary>
    ''' Fetches parent records for the listed key values in batches keyed on the primary-key column;
    ''' the returned lists are discarded.
    ''' </summary>
    Private Sub PregetDfkaRecords(ByVal col As BaseColumn, ByVal vals() As String)
        If Not DfkaPreloadingEnabled Then Exit Sub
        ' Zero or one value ends the method without a fetch.
        If vals.Length <= 1 Then Exit Sub
        If Not col.TableDefinition.IsExpandableNonCompositeForeignKey(col) Then Exit Sub
        Dim fk As ForeignKey
        Try
            fk = col.TableDefinition.GetExpandableNonCompositeForeignKey(col)
            Dim primaryKeyColName As String = fk.GetPrimaryKeyColumnName(col)
            Dim keyValues As New ArrayList(Math.Min(DfkaPreloadingMaxBatchSize, vals.Length))
            Dim ft As TableAccess = fk.PrimaryKeyTableDefinition.CreateTableAccess()
            For Each vstr As String In vals
                ' Empty strings (such as the optional "" choice) are skipped.
                If Len(vstr) > 0 Then
                    Dim kv As New KeyValue()
                    kv.AddElement(primaryKeyColName, vstr)
                    keyValues.Add(kv)
                    ' Example: batch size 50 with 120 non-empty keys flushes at 50 and 100,
                    ' leaving 20 for the final fetch.
                    If keyValues.Count >= DfkaPreloadingMaxBatchSize Then
                        Dim kvArray() As KeyValue = CType(keyValues.ToArray(GetType(KeyValue)), KeyValue())
                        Dim temp As ArrayList = ft.GetRecordList(kvArray, Nothing, Nothing, TableAccess.MIN_PAGE_NUMBER, kvArray.Length, Nothing)
                        keyValues.Clear()
                    End If
                End If
            Next
            ' Only a leftover of two or more keys is fetched after the loop.
            If keyValues.Count > 1 Then
                Dim kvArray() As KeyValue = CType(keyValues.ToArray(GetType(KeyValue)), KeyValue())
                Dim temp As ArrayList = ft.GetRecordList(kvArray, Nothing, Nothing, TableAccess.MIN_PAGE_NUMBER, kvArray.Length, Nothing)
            End If
        Catch e As Exception
            Throw e
        End Try
    End Sub

    ''' <summary>
    ''' Builds a two-column DataTable (value, text) whose first row is the no-selection entry,
    ''' followed by one row per choice.
    ''' </summary>
    Private Function CreateDisplayControlDropDownListDataSource( _
        ByVal vals() As String, _
        ByVal currentValue As String, _
        ByVal col As BaseColumn, _
        ByVal valueColumnName As String, _
        ByVal textColumnName As String) _
    As System.Data.DataTable
        ' Let's convert the Column:Value pairs into a data source that is 
        ' good for our drop down list.
        Dim ds As New System.Data.DataTable()
        ' Add columns to table structure.
        Dim c As DataColumn
        c = New DataColumn(valueColumnName, GetType(String))
        ds.Columns.Add(c)
        c = New DataColumn(textColumnName, GetType(String))
        ds.Columns.Add(c)
        ' Nothing or an empty array becomes an empty array, so the copy and loop below need no
        ' null checks.
        If IsNothing(vals) OrElse vals.Length < 1 Then vals = New String() {}
        ' Is our CurrentFieldValue in the list? If not, add it at the beginning.
        If Len(currentValue) > 0 AndAlso Array.IndexOf(CType(vals, Array), currentValue) < 0 Then
            ' Current value is not in the list, add it at the beginning.
            Dim newVals() As String = CType(Array.CreateInstance(GetType(String), vals.Length + 1), String())
            ' Example: choices {"A","B"} with current value "C" become {"C","A","B"}.
            newVals(0) = currentValue
            vals.CopyTo(newVals, 1)
            vals = newVals
        ElseIf Not IsNothing(currentValue) AndAlso currentValue.Length = 0 Then
            ' CurrentValue is an empty string, need to find the first empty 
            ' string in the list and insert our currentValue there.
            Dim bFoundEmptyString As Boolean = False
            ' A Nothing entry counts as empty too.
            For Each s As String In vals
                If IsNothing(s) OrElse s.Length = 0 Then
                    bFoundEmptyString = True
                    Exit For
                End If
            Next
            ' VERY IMPORTANT: Since a drop down list will choke on duplicate 
            ' items, we take care not to add the emptystring more than once.
            If Not bFoundEmptyString Then
                Dim newVals() As String = CType(Array.CreateInstance(GetType(String), vals.Length + 1), String())
                newVals(0) = currentValue
                vals.CopyTo(newVals, 1)
                vals = newVals
            End If
        End If
        ' Add the first element as "any".
        Dim val As String = DropDownList.GenerateUniqueListItemValue("Any", vals)
        Dim r As DataRow = ds.NewRow()
        r(0) = val
        r(1) = NoSelectionText
        ds.Rows.Add(r)
        For Each val In vals
            ' Each row's text uses display formatting, which matches the text the label overload
            ' shows.
            Dim txt As String = FormatFieldValue(col, col.ParseValue(val), False)

            r = ds.NewRow()
            r(0) = val
            r(1) = txt
            ds.Rows.Add(r)
        Next

        Return ds
    End Function

    Private Sub FieldValueFilterControl_Load( _
        ByVal sender As Object, _
        ByVal e As EventArgs) _
    Handles MyBase.Load
        If Page.IsPostBack Then
            Dim c As Control = GetDisplayControl(True)
            ' Do nothing yet... update would occur now but some controls don't keep
            ' state across postbacks... preserving state for the TextBox is done by
            ' copying ViewState["Control.ClientId"] -> Form["Control.ClientId"]
            ' and telling the client to update the field value with JavaScript.
        End If
    End Sub

    ''' <summary>
    ''' Restores the five settings written by SaveViewState; the two preloading settings are not
    ''' part of ViewState.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        MyBase.LoadViewState(savedState)
        _Field = CType(ViewState("Field"), String)
        _Operator = CType(ViewState("Operator"), String)
        _NoSelectionText = CType(ViewState("NoSelectionText"), String)
        _OnlyDisplayMatchableValues = CType(ViewState("OnlyDisplayMatchableValues"), Boolean)
        _MaxDisplayedValues = CType(ViewState("MaxDisplayedValues"), Integer)
    End Sub

    ''' <summary>
    ''' The settings are written before the base call so that they are included in the state the
    ''' base returns.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
        ViewState("Field") = _Field
        ViewState("Operator") = _Operator
        ViewState("NoSelectionText") = _NoSelectionText
        ViewState("OnlyDisplayMatchableValues") = _OnlyDisplayMatchableValues
        ViewState("MaxDisplayedValues") = _MaxDisplayedValues
        Return MyBase.SaveViewState()
    End Function
End Class
End Namespace
