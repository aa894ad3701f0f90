' Turns a user's choice in a drop-down list, text box or label into a ColumnValueFilter on the
' current filterable's data reader, and refreshes that display control from the filter.
' SetDisplayControl wires change events, CreateFilter builds and registers the filter under
' CreateFilterKey(), UpdateFilter copies the control's value into it, and UpdateDisplayControl
' dispatches to an overload by control type. For drop-downs, GetColumnValueChoices fetches the
' choice values and CreateDisplayControlDropDownListDataSource turns them into a two-column table
' headed by a no-selection row. The choices come from a foreign key's parent table or from the
' column itself, optionally limited to the current result set without this control's own filter.
' All settings are saved to and restored from view state across postbacks.
#region "Imports statements"

Option Explicit On

Imports BaseClasses.Data
Imports BaseClasses.Data.SqlProvider
Imports BaseClasses.Resources
Imports BaseClasses.Utils
Imports BaseClasses.Web.UI.ViewState

Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Data
Imports System.Web
Imports System.Web.UI.WebControls

Imports BaseControl = BaseClasses.Web.UI.WebControls.BaseFieldFilterControl
#End Region  ' Imports statements

Namespace BaseClasses.Web.UI.WebControls

	''' <summary>
	'''  A customized UserControl that displays the list of foreign table values
	''' as a Dropdownlist, this control is inserted in a FilterDialog when the user
	''' chooses to create a filter on a given artibute of an EntityList. The
	''' Unfiltered values are not displayed in the Dropdownlist.
	''' </summary>
	<System.Web.UI.ToolboxData("<{0}:FieldValueFilterControl runat=server></{0}:FieldValueFilterControl>"), System.ComponentModel.DefaultProperty("Field")> _
	Public Class FieldValueFilterControl
		Inherits BaseFieldFilterControl

		''' <summary>
		''' Name of the column to filter, resolved with ColumnList.GetByAnyName in CreateFilter;
		''' kept in view state under "Field".
		''' </summary>
		<Bindable(True), Category("Behavior")> _
		Public Property Field() As String
			Get
				Return _Field
			End Get
			Set(ByVal Value As String)
				_Field = Value
			End Set
		End Property ' Field() As String
		Private _Field As String 

		''' <summary>
		''' Operator text turned into a ComparisonOperator in CreateFilter; if that conversion
		''' throws, EqualsTo is used instead. Kept in view state under the key "Operator".
		''' </summary>
		<Bindable(True), Category("Behavior")> _
		Public Property [FilterOperator]() As String
			Get
				Return _Operator
			End Get
			Set(ByVal Value As String)
				_Operator = Value
			End Set
		End Property ' [FilterOperator]() As String
		Private _Operator As String 

		<Bindable(True), Category("Appearance")> _
		Public Property NoSelectionText() As String
			Get
				' Loaded lazily from the standard resource message on first read when nothing was
				' set or restored from view state.
				If IsNothing(_NoSelectionText) Then

					_NoSelectionText = BaseClasses.Resources.RU.GetStdMsg(BaseClasses.Resources.RU.StdMsg.FieldValueFilterNoSelectionText)
				End If
				Return _NoSelectionText
			End Get
			Set(ByVal Value As String)
				' Nothing, empty or whitespace-only input becomes "Any", because Trim(Nothing)
				' gives "" in VB, so the setter never stores blank text.
				If Len(Trim(Value)) < 1 Then
					Value = "Any"
				End If
				_NoSelectionText = Value
			End Set
		End Property ' NoSelectionText() As String
		Private _NoSelectionText As String   

		''' <summary>
		''' When True, GetColumnValueChoices draws choices from the current result set with this
		''' control's own filter removed, instead of from all values.
		''' </summary>
		<Bindable(True), Category("Behavior"), DefaultValue("False")> _
		Public Property OnlyDisplayMatchableValues() As Boolean
			Get
				Return _OnlyDisplayMatchableValues
			End Get
			Set(ByVal Value As Boolean)
				_OnlyDisplayMatchableValues = Value
			End Set
		End Property ' OnlyDisplayMatchableValues() As Boolean
		Private _OnlyDisplayMatchableValues As Boolean = False

		Private Const DEFAULT_MaxDisplayedValues As Integer = 500
		''' <summary>
		''' Row limit passed to the choice queries. Any negative setting reads back as
		''' Int32.MaxValue, meaning no limit; 0 makes GetColumnValueChoices return an empty array.
		''' </summary>
		<Bindable(True), Category("Behavior")> _
		Public Property MaxDisplayedValues() As Integer
			Get
				If _MaxDisplayedValues < 0 Then
					Return Int32.MaxValue
				End If
				Return _MaxDisplayedValues
			End Get
			Set(ByVal Value As Integer)
				_MaxDisplayedValues = Value
			End Set
		End Property ' MaxDisplayedValues() As Integer
		Private _MaxDisplayedValues As Integer = DEFAULT_MaxDisplayedValues 

		Private Const DEFAULT_DfkaPreloadingMaxBatchSize As Integer = 50
		''' <summary>
		''' Batch size used by PregetDfkaRecords; a negative setting reads as Int32.MaxValue,
		''' putting all keys in one batch. With 0, the count check passes after each add, so every
		''' key is loaded on its own.
		''' </summary>
		<Bindable(True), Category("Behavior")> _
		Public Property DfkaPreloadingMaxBatchSize() As Integer
			Get
				If _DfkaPreloadingMaxBatchSize < 0 Then
					Return Int32.MaxValue
				End If
				Return _DfkaPreloadingMaxBatchSize
			End Get
			Set(ByVal Value As Integer)
				_DfkaPreloadingMaxBatchSize = Value
			End Set
		End Property ' DfkaPreloadingMaxBatchSize() As Integer
		Private _DfkaPreloadingMaxBatchSize As Integer = DEFAULT_DfkaPreloadingMaxBatchSize

		Private Const DEFAULT_DfkaPreloadingEnabled As Boolean = True
		''' <summary>
		''' When False, PregetDfkaRecords returns at once and no parent records are loaded ahead of
		''' time.
		''' </summary>
		<Bindable(True), Category("Behavior")> _
		Public Property DfkaPreloadingEnabled() As Boolean
			Get
				Return _DfkaPreloadingEnabled
			End Get
			Set(ByVal Value As Boolean)
				_DfkaPreloadingEnabled = Value
			End Set
		End Property ' DfkaPreloadingEnabled() As Boolean
		Private _DfkaPreloadingEnabled As Boolean = DEFAULT_DfkaPreloadingEnabled

		''' <summary>
		''' The base call comes first so the base class has the control; then only drop-down lists
		''' and text boxes get a change handler, and other control types such as labels get none.
		''' </summary>
		Protected Overloads Overrides Sub SetDisplayControl(ByVal c As System.Web.UI.Control)
			MyBase.SetDisplayControl(c)
			If IsNothing(c) Then
				Return
			ElseIf TypeOf c Is System.Web.UI.WebControls.DropDownList Then
				AddHandler CType(c, System.Web.UI.WebControls.DropDownList).SelectedIndexChanged, AddressOf DisplayControlDropDownList_SelectedIndexChanged
			ElseIf TypeOf c Is System.Web.UI.WebControls.TextBox Then
				AddHandler CType(c, System.Web.UI.WebControls.TextBox).TextChanged, AddressOf DisplayControlTextBox_TextChanged
			End If
		End Sub

		''' <summary>
		''' Control types other than the three overloads handle are left unchanged.
		''' </summary>
		Protected Overloads Overrides Sub UpdateDisplayControl()
			Dim objDisplayControl As System.Web.UI.Control = GetDisplayControl(True)

			If Not IsNothing(objDisplayControl) Then
				If TypeOf objDisplayControl Is System.Web.UI.WebControls.DropDownList
					UpdateDisplayControl(CType(objDisplayControl, System.Web.UI.WebControls.DropDownList))
				ElseIf TypeOf objDisplayControl Is System.Web.UI.WebControls.TextBox
					UpdateDisplayControl(CType(objDisplayControl, System.Web.UI.WebControls.TextBox))
				ElseIf TypeOf objDisplayControl Is System.Web.UI.WebControls.Label
					UpdateDisplayControl(CType(objDisplayControl, System.Web.UI.WebControls.Label))
				End If
			End If
		End Sub

		''' <summary>
		''' Any exception, for example an unknown Field or no data reader, is swallowed, so no
		''' filter is added and nothing is reported.
		''' </summary>
		Protected Overloads Overrides Sub CreateFilter()
			Try
				If Not IsNothing(CurrentFilterable) Then

					Dim objTableDef As BaseClasses.Data.BaseTable = CurrentFilterable.GetDataReader().GetTable()
					Dim objColumn As BaseClasses.Data.BaseColumn = objTableDef.TableDefinition.ColumnList.GetByAnyName(Field)
					Dim newColumnValue As String = GetFieldValueFromDisplayControl()
					Dim objDisplayControl As System.Web.UI.Control = GetDisplayControl(True)

					Dim newFilter As New BaseClasses.Data.ColumnValueFilter(objColumn, newColumnValue, False)
					' A Nothing value (no selection, or empty text) still registers the filter,
					' but disabled.
					newFilter.Enabled = Not IsNothing(newColumnValue)

					' DropDowns always display the foreign key value corresponding to
					' their column's value, so the foreign key is only expanded for
					' other display controls.

					If IsNothing(objDisplayControl) OrElse TypeOf objDisplayControl Is System.Web.UI.WebControls.DropDownList
						newFilter.ExpandForeignKey = False
					ElseIf objTableDef.TableDefinition.IsExpandableNonCompositeForeignKey(objColumn)
						newFilter.ExpandForeignKey = True
					Else
						newFilter.ExpandForeignKey = False
					End If

					Try
						newFilter.FilterOperator = BaseClasses.Data.BaseFilter.ToComparisonOperator(FilterOperator)
					Catch ex As Exception
						newFilter.FilterOperator = BaseClasses.Data.BaseFilter.ComparisonOperator.EqualsTo
					End Try

					' The same key is removed from a clone in GetColumnValueChoices, which is how
					' the choice list leaves out this control's own filter.
					CurrentFilterable.GetDataReader().GetFilter().AddFilter(CreateFilterKey(), newFilter)
				End If
			Catch ex As Exception
				' do nothing
			End Try
		End Sub

		''' <summary>
		''' Needs the filter already created by CreateFilter, since the cast result is used without
		''' a Nothing check. The value is parsed and reformatted through a column, so the stored
		''' text is in that column's format. For an expanded foreign key that column is the parent's
		''' first primary key display column, the same one the TextBox overload formats with. A
		''' disabled filter gets an empty ColumnValue.
		''' </summary>
		Protected Overloads Overrides Sub UpdateFilter()
			Dim colValFilter As BaseClasses.Data.ColumnValueFilter = CType(GetFilter(True), BaseClasses.Data.ColumnValueFilter)
			Dim newColumnValue As String = GetFieldValueFromDisplayControl()

			colValFilter.Enabled = Not IsNothing(newColumnValue)
			If colValFilter.Enabled
				If colValFilter.ExpandForeignKey AndAlso colValFilter.Column.IsNonCompositeForeignKeyElement()
					Dim fkDef As BaseClasses.Data.ForeignKey= colValFilter.Column.TableDefinition.GetExpandableNonCompositeForeignKey(colValFilter.Column)
					Dim objCol As BaseClasses.Data.BaseColumn = fkDef.GetPrimaryKeyDisplayColumns()(0)

					colValFilter.ColumnValue = objCol.FormatValue(ParseFieldValue(objCol, newColumnValue))
				Else
					colValFilter.ColumnValue = colValFilter.Column.FormatValue(ParseFieldValue(colValFilter.Column, newColumnValue))
				End If
			Else
					colValFilter.ColumnValue = ""
			End If

		End Sub


		''' <summary>
		''' With no filter the list is disabled and emptied. When the filter is disabled,
		''' sCurrentValue stays Nothing, which selects the no-selection item further down.
		''' </summary>
		Protected Overridable Overloads Sub UpdateDisplayControl(ByVal c As System.Web.UI.WebControls.DropDownList)
			Dim objFilter As BaseClasses.Data.ColumnValueFilter = CType(GetFilter(True), BaseClasses.Data.ColumnValueFilter)
			Dim sCurrentValue As String

			If IsNothing(objFilter) Then
				c.Enabled = false
				c.Items.Clear()
			Else
				c.Enabled = true
				If objFilter.Enabled
					' In VB a Nothing ColumnValue compares equal to "", so it becomes an empty
					' string here. The data source builder then treats that as a request to show
					' an empty choice.
					If objFilter.ColumnValue = ""
						sCurrentValue = ""
					Else
						sCurrentValue = objFilter.ColumnValue
					End If
				End If

				' Obtain list of unique column value choices

				Dim arr() As String = GetColumnValueChoices(OnlyDisplayMatchableValues)

				' Defaults the binding fields to "value" and "text". The text field is also reset
				' when it equals the value field, because the data table needs two differently
				' named columns.
				If Len(c.DataValueField) < 1
					c.DataValueField = "value"
				End If
				If Len(c.DataTextField) < 1 OrElse c.DataTextField = c.DataValueField
					c.DataTextField = "text"
				End If

				' DataSource is dropped after DataBind; the bound items stay in the list's Items
				' collection.
				c.DataSource = CreateDisplayControlDropDownListDataSource(arr, sCurrentValue, objFilter.Column, c.DataValueField, c.DataTextField)
				c.DataBind()
				c.DataSource = Nothing

				If c.Items.Count > 0 Then
					If Not IsNothing(objFilter.Column) AndAlso _
					    objFilter.Column.TableDefinition.IsExpandableNonCompositeForeignKey(objFilter.Column) Then

						DropDownList.EnsureItemTextIsUnique(c)
					End If

					' With no current value, the no-selection row is normally item 0 from the data
					' source. Otherwise it is found by text, or inserted at the top with a value
					' made unique from "Any" against the existing item values.
					If IsNothing(sCurrentValue)
						If c.Items(0).Text = NoSelectionText
							c.SelectedIndex = 0
						Else
							Dim objItem As ListItem = c.Items.FindByText(NoSelectionText)
							If IsNothing(objItem) Then
								objItem = new ListItem(NoSelectionText, DropDownList.GenerateUniqueListItemValue("Any", c.Items))
								c.Items.Insert(0, objItem)
								c.SelectedIndex = 0
							End If
							If Not IsNothing(objItem) Then
								objItem.Selected = True
							End If
						End If
					Else
						' A current value not found among the items is inserted at index 1, right
						' after the no-selection row at index 0, and then selected.
						Dim objItem As ListItem = c.Items.FindByValue(sCurrentValue)
						If IsNothing(objItem) Then
							objItem = New ListItem(FormatFieldValue(objFilter.Column, objFilter.Column.ParseValue(sCurrentValue), False), sCurrentValue)
							c.Items.Insert(1, objItem)
						End If
						If Not IsNothing(objItem) Then
							objItem.Selected = True
						End If
					End If
				End If
			End If
		End Sub

		''' <summary>
		''' Text is formatted with bEnsureParseable True, so text the user edits can be parsed back
		''' by UpdateFilter through the same column. With no filter the box is disabled and emptied;
		''' with a disabled filter it stays enabled but empty.
		''' </summary>
		Protected Overridable Overloads Sub UpdateDisplayControl(ByVal c As System.Web.UI.WebControls.TextBox)
			Dim colValFilter As BaseClasses.Data.ColumnValueFilter = CType(GetFilter(True), BaseClasses.Data.ColumnValueFilter)
			Dim col As BaseClasses.Data.BaseColumn
			Dim curValue As String
			Dim displayText As String

			If IsNothing(colValFilter)
				c.Enabled = false
				c.Text = ""
			ElseIf colValFilter.Enabled
				col = colValFilter.Column
				If (colValFilter.ExpandForeignKey AndAlso col.IsNonCompositeForeignKeyElement())
					Dim fkDef As BaseClasses.Data.ForeignKey= col.TableDefinition.GetExpandableNonCompositeForeignKey(col)
					col = fkDef.GetPrimaryKeyDisplayColumns()(0)
				End If

				curValue = colValFilter.ColumnValue
				displayText = FormatFieldValue(col, col.ParseValue(curValue), true)

				c.Enabled = true
				c.Text = displayText
			Else
				c.Enabled = true
				c.Text = ""
			End If
		End Sub

		''' <summary>
		''' Unlike the text box, a label neither redirects to a foreign key's display column nor
		''' uses parseable formatting, and it is never disabled.
		''' </summary>
		Protected Overridable Overloads Sub UpdateDisplayControl(ByVal c As System.Web.UI.WebControls.Label)
			Dim colValFilter As BaseClasses.Data.ColumnValueFilter = CType(GetFilter(True), BaseClasses.Data.ColumnValueFilter)
			Dim col As BaseClasses.Data.BaseColumn
			Dim curValue As String
			Dim displayText As String

			If IsNothing(colValFilter)
				c.Text = ""
			ElseIf colValFilter.Enabled
				col = colValFilter.Column
				curValue = colValFilter.ColumnValue
				displayText = FormatFieldValue(col, col.ParseValue(curValue), False)

				c.Text = displayText
			Else
				c.Text = ""
			End If
		End Sub

		''' <summary>
		''' Nothing means no filter value. That covers drop-down index 0 (the no-selection row) or
		''' -1, and empty text box or label text. A drop-down item with an empty value at index 1 or
		''' later, such as the "" choice for non-required columns, returns "", which gives an
		''' enabled filter on an empty value.
		''' </summary>
		Protected Overridable Function GetFieldValueFromDisplayControl() As String
			Dim objDisplayControl As System.Web.UI.Control = GetDisplayControl(True)
			Dim curValue As String

			If Not IsNothing(objDisplayControl)
				If TypeOf objDisplayControl Is System.Web.UI.WebControls.DropDownList
					If (CType(objDisplayControl, System.Web.UI.WebControls.DropDownList).SelectedIndex > 0)
						Dim lstItem As System.Web.UI.WebControls.ListItem = CType(objDisplayControl, System.Web.UI.WebControls.DropDownList).SelectedItem
						If Not IsNothing(lstItem)
							curValue = lstItem.Value
						End If
					End If
				ElseIf TypeOf objDisplayControl Is System.Web.UI.WebControls.TextBox
					curValue = CType(objDisplayControl, System.Web.UI.WebControls.TextBox).Text
					If Len(curValue) = 0
						curValue = Nothing
					End If
				ElseIf TypeOf objDisplayControl Is System.Web.UI.WebControls.Label
					curValue = CType(objDisplayControl, System.Web.UI.WebControls.Label).Text
					If Len(curValue) = 0
						curValue = Nothing
					End If
				End If
			End If
			Return curValue
		End Function
 
		''' <summary>
		''' With bEnsureParseable True, FormatValue is used, unless the current filter expands a
		''' foreign key, in which case ToDisplayString is used. With False, ToDisplayString is
		''' passed through CategoryFilterControl.FormatCategoryValue.
		''' </summary>
		Protected Overridable Function FormatFieldValue(ByVal column As BaseClasses.Data.BaseColumn, ByVal fieldValue As BaseClasses.Data.ColumnValue, ByVal bEnsureParseable As Boolean) As String
			Dim curText As String
			Dim colValFilter As BaseClasses.Data.ColumnValueFilter 

			If bEnsureParseable
				colValFilter = CType(GetFilter(True), BaseClasses.Data.ColumnValueFilter)
				If (Not IsNothing(colValFilter)) AndAlso colValFilter.ExpandForeignKey
					curText = column.ToDisplayString(fieldValue)
				Else
					curText = column.FormatValue(fieldValue)
				End If
			Else
				curText = column.ToDisplayString(fieldValue)
				curText = CategoryFilterControl.FormatCategoryValue(curText)
			End If
			Return curText
		End Function

		''' <summary>
		''' Overridable hook; by default it only delegates to column.ParseValue.
		''' </summary>
		Protected Overridable Function ParseFieldValue(ByVal column As BaseClasses.Data.BaseColumn, ByVal fieldValue As String) As BaseClasses.Data.ColumnValue
			Dim returnValue As BaseClasses.Data.ColumnValue 

			returnValue  = column.ParseValue(fieldValue)
			Return returnValue
		End Function

		''' <summary>
		''' Needs an existing filter, because colFilter.Column is read before any check. nRows comes
		''' from MaxDisplayedValues, so a negative setting queries up to Int32.MaxValue rows.
		''' </summary>
		Protected Overridable Overloads Function GetColumnValueChoices(ByVal bFromCurrentResultSet As Boolean) As String()
			Dim filterable As BaseClasses.IFilterable = CurrentFilterable
			Dim colFilter As BaseClasses.Data.ColumnValueFilter = CType(GetFilter(True), BaseClasses.Data.ColumnValueFilter)
			Dim showDfkaValues As Boolean
			Dim col As BaseClasses.Data.BaseColumn = colFilter.Column

			Dim retValue() As String
			Dim nRows As Integer = MaxDisplayedValues

			If nRows = 0
				retValue = New String(-1) {}
				Return retValue
			End If

			' If we are getting the values from the current result set, pass the filter
			' excluding this filter to GetColumnValues.
			Dim filterWithoutExistingFilter As BaseClasses.Data.CompoundFilter = Nothing
			' The reader's filter is cloned so that removing this control's key leaves the live
			' filter untouched; results are still limited by every other filter on the reader.
			If (bFromCurrentResultSet)
				filterWithoutExistingFilter = CType(filterable.GetDataReader().GetFilter().Clone(), BaseClasses.Data.CompoundFilter)
				filterWithoutExistingFilter.RemoveFilter(CreateFilterKey())
			End If

			' Uses the expandable foreign key, falling back to the plain non-composite one. If it
			' does not expand values, or any step throws, control falls through to the plain
			' column query below.
			If Not (IsNothing(col)) AndAlso col.IsNonCompositeForeignKeyElement() Then
				Try
					Dim currentParentDisplayColumn As BaseClasses.Data.BaseColumn
					Dim fkDef As BaseClasses.Data.ForeignKey = col.TableDefinition.GetExpandableNonCompositeForeignKey(col)

					If IsNothing(fkDef) Then
						fkDef = col.TableDefinition.GetNonCompositeForeignKey(col)
					End If
					showDfkaValues = fkDef.IsExpandsValues
					If showDfkaValues

						currentParentDisplayColumn = fkDef.GetParentColumn(col)

						Dim currentParentTable As BaseClasses.Data.BaseTable = currentParentDisplayColumn.TableDefinition.CreateBaseTable()
						' When distinct and inline SQL are available, the parent records are read
						' directly. For the current result set, an inner join to the child under
						' alias "childAlias" is built, with the other filters re-aliased to that
						' child, so only parent keys used by current rows appear.
						If currentParentTable.TableDefinition.CanApplyDistinct() AndAlso _
								currentParentTable.TableDefinition.AdapterMetaData.SQLGeneration = BaseClasses.Data.SqlProvider.AdapterMetaData.SQLGenerationType.Inline Then

							Dim recordFilter As BaseClasses.Data.BaseFilter = Nothing
							If bFromCurrentResultSet 
								Dim joinFilter As BaseClasses.Data.ColumnJoinFilter = new BaseClasses.Data.ColumnJoinFilter(currentParentDisplayColumn, Nothing, col, new BaseClasses.Data.IdentifierAliasInfo("childAlias", Nothing), BaseClasses.Data.BaseFilter.ComparisonOperator.EqualsTo, False)
								joinFilter.JoinMode = BaseClasses.Data.BaseFilter.JoinType.Inner

								If Not (IsNothing(filterWithoutExistingFilter)) Then
									filterWithoutExistingFilter.SetTableAlias("childAlias")
								End If
								recordFilter = BaseClasses.Data.BaseFilter.CombineFilters(BaseClasses.Data.CompoundFilter.CompoundingOperators.And_Operator, joinFilter, filterWithoutExistingFilter)
							End If

							' Sorted by the parent's display columns first and then by the key
							' column, so the list follows the text the user sees.
							Dim sortOrder As BaseClasses.Data.SqlBuilderSortOrder = new BaseClasses.Data.SqlBuilderSortOrder(True, False)
							If showDfkaValues
								Dim i As BaseClasses.Data.BaseColumn
								For Each i In fkDef.GetPrimaryKeyDisplayColumns()
									sortOrder.AddColumn(i, BaseClasses.Data.SqlBuilderSortDirection.OrderDir.Asc)
								Next
							End If
							sortOrder.AddColumn(currentParentDisplayColumn, BaseClasses.Data.SqlBuilderSortDirection.OrderDir.Asc)

							Dim list As ArrayList = currentParentTable.GetRecordList(recordFilter, sortOrder, 0, nRows)
							Dim arr As ArrayList = new ArrayList(list.Count + 1)
							' Non-required columns get a leading "" choice so that empty values
							' can be chosen as a filter.
							If col.IsRequired = False
								arr.Add("")	' do this even if list.Count = 0 
							End If
							Dim rec As IRecord
							Dim colVal As String

							For Each rec In list
								colVal = rec.GetString(currentParentDisplayColumn)
								arr.Add(colVal)
							Next
							retValue = CType(arr.ToArray(GetType(String)), String())
						Else 
							' Without distinct and inline SQL, choices for the current result set
							' are the distinct values of the child column itself, sorted by that
							' column.
							Dim sc As BaseClasses.Data.SqlBuilderColumnSelection
							Dim so As BaseClasses.Data.SqlBuilderSortOrder
							If bFromCurrentResultSet
								If IsNothing(col) Then 
									Return retValue
								End If
								sc = New BaseClasses.Data.SqlBuilderColumnSelection(False, True)
								sc.AddColumn(col)

								so = New BaseClasses.Data.SqlBuilderSortOrder(True, False)
								so.AddColumn(col, BaseClasses.Data.SqlBuilderSortDirection.OrderDir.Asc)
								retValue = CType(filterable.GetDataReader().GetTable().GetColumnValues(sc, filterWithoutExistingFilter, so, 0, nRows), String())
								Return retValue
							End If
							' Otherwise parent key values are read from the whole parent table in
							' display order. They are then passed to PregetDfkaRecords, which
							' loads the matching parent records in batches before the list is
							' formatted.
							Dim scPregetRecords As BaseClasses.Data.SqlBuilderColumnSelection = New BaseClasses.Data.SqlBuilderColumnSelection(False, False)
							scPregetRecords.AddColumn(currentParentDisplayColumn)

							Dim soPregetRecords As BaseClasses.Data.SqlBuilderSortOrder = New BaseClasses.Data.SqlBuilderSortOrder(True, False)
							Dim i As BaseClasses.Data.BaseColumn
							For Each i In fkDef.GetPrimaryKeyDisplayColumns()
								soPregetRecords.AddColumn(i, BaseClasses.Data.SqlBuilderSortDirection.OrderDir.Asc)
							Next
							soPregetRecords.AddColumn(currentParentDisplayColumn, BaseClasses.Data.SqlBuilderSortDirection.OrderDir.Asc)

							retValue = currentParentTable.GetColumnValues(scPregetRecords, Nothing, soPregetRecords, 0, nRows, (0))
							PregetDfkaRecords(col, retValue)

							If col.IsRequired = False
								Dim arr As ArrayList = new ArrayList(retValue.Length + 1)
								arr.Add("")	' do this even if list.Count = 0 
								arr.AddRange(retValue)
								retValue = CType(arr.ToArray(GetType(String)), String())
							End If
						End If 
						Return retValue
					End If
				Catch ex As Exception
					' ignore this
				End Try
			End If	

			' Plain path: distinct values of the column from the filterable's table, sorted
			' ascending and capped at nRows. filterWithoutExistingFilter is Nothing unless
			' bFromCurrentResultSet is True. Any failure ends in an empty array.
			Try
				If Not IsNothing(col) Then
					Dim sc As BaseClasses.Data.SqlBuilderColumnSelection = New BaseClasses.Data.SqlBuilderColumnSelection(False, True)
					sc.AddColumn(col)

					Dim so As BaseClasses.Data.SqlBuilderSortOrder = New BaseClasses.Data.SqlBuilderSortOrder(True, False)
					so.AddColumn(col, BaseClasses.Data.SqlBuilderSortDirection.OrderDir.Asc)
					retValue = CType(filterable.GetDataReader().GetTable().GetColumnValues(sc, filterWithoutExistingFilter, so, 0, nRows), String())
					Return retValue
				End If
			Catch excp As Exception
			End Try	
			Return New String(-1) {}
		End Function

		''' <summary>
		''' Exceptions are rethrown to GetColumnValueChoices, whose catch then falls back to the
		''' plain column query.
		''' </summary>
		Private Sub PregetDfkaRecords(ByVal col As BaseClasses.Data.BaseColumn, ByVal vals() As String)
			If (Not DfkaPreloadingEnabled)
				Return
			End If
			' Fewer than two values means there is nothing to batch.
			If (vals.Length <= 1)
				' no need to preget records when only one (or no) record will be retrieved
				Return
			End If

			If col.TableDefinition.IsExpandableNonCompositeForeignKey(col) 
				Try
					Dim fkDef As BaseClasses.Data.ForeignKey = col.TableDefinition.GetExpandableNonCompositeForeignKey(col)
					Dim parentColName As String = fkDef.GetPrimaryKeyColumnName(col)
					Dim batch As ArrayList = new ArrayList(Math.Min(DfkaPreloadingMaxBatchSize, vals.Length))
					Dim pkTable As BaseClasses.Data.BaseTable = fkDef.PrimaryKeyTableDefinition.CreateBaseTable()
					Dim ignoredTotalCount As Integer
					Dim keysToLoad() As BaseClasses.Data.KeyValue
					Dim loadedRecords As ArrayList
					For Each colVal As String In vals
						' Empty values are skipped because they name no parent record. Example
						' with a batch size of 50 and 120 non-empty values: loads of 50 and 50
						' inside the loop, then 20 after it.
						If Len(colVal) > 0
							Dim dfkpk As BaseClasses.Data.KeyValue = New BaseClasses.Data.KeyValue()
							dfkpk.AddElement(parentColName, colVal)
							batch.Add(dfkpk)
							If batch.Count >= DfkaPreloadingMaxBatchSize
								keysToLoad = CType(batch.ToArray(GetType(BaseClasses.Data.KeyValue)), BaseClasses.Data.KeyValue())
								loadedRecords = pkTable.GetRecordList(keysToLoad, Nothing, Nothing, BaseClasses.Data.BaseTable.MIN_PAGE_NUMBER, keysToLoad.Length, ignoredTotalCount)
								batch.Clear()
							End If
						End If
					Next 
					' The remainder is loaded only when more than one key is left, so with 101
					' values and a batch size of 50, the 101st key is not loaded here.
					If batch.Count > 1
						keysToLoad = CType(batch.ToArray(GetType(BaseClasses.Data.KeyValue)), BaseClasses.Data.KeyValue())
						loadedRecords = pkTable.GetRecordList(keysToLoad, Nothing, Nothing, BaseClasses.Data.BaseTable.MIN_PAGE_NUMBER, keysToLoad.Length, ignoredTotalCount)
					End If
				Catch ex As Exception
					Throw ex
				End Try
			End If
		End Sub

		''' <summary>
		''' Row 0 is the no-selection entry, and its value is made unique from "Any" against vals so
		''' it cannot match a real value. Each value then gets one row, with text from
		''' FormatFieldValue in non-parseable mode.
		''' </summary>
		Private Function CreateDisplayControlDropDownListDataSource(ByVal vals() As String, ByVal currentValue As String, ByVal col As BaseClasses.Data.BaseColumn, ByVal valueColumnName As String, ByVal textColumnName As String) As DataTable
			Dim ListItems As DataTable = New DataTable()
			ListItems.Columns.Add(new DataColumn(valueColumnName, GetType(String)))
			ListItems.Columns.Add(new DataColumn(textColumnName, GetType(String)))

			If IsNothing(vals) OrElse vals.Length < 1 Then
				vals = new String(-1) {}
			End If

			Dim newVals() As String
			' A non-empty current value missing from vals, for example because it lies beyond
			' MaxDisplayedValues, is put first so it can still be selected. Example: vals
			' {"A","B"} with current "C" gives {"C","A","B"}.
			If Len(currentValue) > 0 AndAlso Array.IndexOf(vals, currentValue) < 0
				newVals = CType(Array.CreateInstance(GetType(String), vals.Length + 1), String())
				newVals(0) = currentValue
				vals.CopyTo(newVals, 1)
				vals = newVals
			ElseIf Not IsNothing(currentValue) AndAlso currentValue.Length = 0
				Dim foundNullOrEmptyStr As Boolean = false
				Dim val As String
				For Each val In vals
					If IsNothing(val) OrElse val.Length =  0
						foundNullOrEmptyStr = true
						Exit For
					End If
				Next
				If (Not foundNullOrEmptyStr)
					newVals = CType(Array.CreateInstance(GetType(String), vals.Length + 1), String())
					newVals(0) = currentValue
					vals.CopyTo(newVals, 1)
					vals = newVals
				End If
			End If

			Dim stringNoSelectionValue As String = DropDownList.GenerateUniqueListItemValue("Any", vals)

			Dim row As DataRow = ListItems.NewRow()
			row(0) = stringNoSelectionValue
			row(1) = NoSelectionText
			ListItems.Rows.Add(row)

			Dim displayText As String
			For Each stringValue As String In vals
				displayText = FormatFieldValue(col, col.ParseValue(stringValue), False)
				row = ListItems.NewRow()
				row(0) = stringValue
				row(1) = displayText
				ListItems.Rows.Add(row)
			Next
			Return ListItems
		End Function

		Private Sub FieldValueFilterControl_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
			If MyBase.Page.IsPostBack Then
				Dim objDisplayControl As System.Web.UI.Control = GetDisplayControl(True)
			End If
		End Sub

		''' <summary>
		''' The fallbacks match the field initializers, so an absent key restores the same default.
		''' A restored Nothing for NoSelectionText makes the getter reload the resource text.
		''' </summary>
		Protected Overrides Sub LoadViewState(ByVal savedState As Object)
			MyBase.LoadViewState(savedState)
			Me._Field = ViewStateUtils.GetString(Me.ViewState, "Field", Nothing)
			Me._Operator = ViewStateUtils.GetString(Me.ViewState, "Operator", Nothing)
			Me._NoSelectionText = ViewStateUtils.GetString(Me.ViewState, "NoSelectionText", Nothing)
			Me._OnlyDisplayMatchableValues = ViewStateUtils.GetBoolean(Me.ViewState, "OnlyDisplayMatchableValues", false)
			Me._MaxDisplayedValues = ViewStateUtils.GetInt32(Me.ViewState, "MaxDisplayedValues", DEFAULT_MaxDisplayedValues)
			Me._DfkaPreloadingEnabled = ViewStateUtils.GetBoolean(Me.ViewState, "DfkaPreloadingEnabled", DEFAULT_DfkaPreloadingEnabled)
			Me._DfkaPreloadingMaxBatchSize = ViewStateUtils.GetInt32(Me.ViewState, "DfkaPreloadingMaxBatchSize", DEFAULT_DfkaPreloadingMaxBatchSize)
		End Sub

		''' <summary>
		''' The fields are written into ViewState before MyBase.SaveViewState runs, since the base
		''' call serializes that state bag.
		''' </summary>
		Protected Overrides Function SaveViewState() As Object
			ViewStateUtils.SaveItem(Me.ViewState, "Field", Me._Field, Nothing)
			ViewStateUtils.SaveItem(Me.ViewState, "Operator", Me._Operator, Nothing)
			ViewStateUtils.SaveItem(Me.ViewState, "NoSelectionText", Me._NoSelectionText, Nothing)
			ViewStateUtils.SaveItem(Me.ViewState, "OnlyDisplayMatchableValues", Me._OnlyDisplayMatchableValues, false)
			ViewStateUtils.SaveItem(Me.ViewState, "MaxDisplayedValues", Me._MaxDisplayedValues, DEFAULT_MaxDisplayedValues)
			ViewStateUtils.SaveItem(Me.ViewState, "DfkaPreloadingEnabled", Me._DfkaPreloadingEnabled, DEFAULT_DfkaPreloadingEnabled)
			ViewStateUtils.SaveItem(Me.ViewState, "DfkaPreloadingMaxBatchSize", Me._DfkaPreloadingMaxBatchSize, DEFAULT_DfkaPreloadingMaxBatchSize)
			Return MyBase.SaveViewState()
		End Function
	End Class

End Namespace
