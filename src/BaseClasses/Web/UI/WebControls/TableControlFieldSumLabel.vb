' Shows the sum of one column from the table component that contains this label, formatted by that
' column's display rules. The sum is computed during data binding. The enclosing table component
' is found once and cached. Its data reader is cloned with the filter turned off when filtering is
' disallowed. Either the current page or the first page of a maximum-size batch is summed. The
' four settings are round-tripped through view state so they survive postbacks, and any failure
' blanks the text unless error suppression is turned off.
Imports System
Imports System.ComponentModel
Imports System.Web.UI
Imports BaseClasses.Data
Imports BaseClasses.Web.UI.ViewState
Imports System.Text
Imports BaseClasses.Utils

Namespace BaseClasses.Web.UI.WebControls

	''' <summary>
	''' Web server control that renders the sum of a specified field.
	''' </summary>
	<ToolboxData("<{0}:TableControlFieldSumLabel runat=server></{0}:TableControlFieldSumLabel>")> _
	<DefaultProperty("Field")> _
	Public Class TableControlFieldSumLabel
		Inherits Label

		''' <summary>
		''' Allows the control to silently ignore many initialization and binding errors.
		''' </summary>
		<DefaultValue(True), Category("Behavior"), Description("Allows the control to silently ignore many initialization and binding errors.")> _
		Public Property SuppressErrors() As Boolean
			Get
				Return _SuppressErrors
			End Get
			Set(ByVal value As Boolean)
				_SuppressErrors = value
			End Set
		End Property
		Private _SuppressErrors As Boolean = True

		''' <summary>
		''' Specifies whether the control should allow Paging.
		''' </summary>
		<DefaultValue(True), Category("Behavior"), Description("Specifies whether the control should allow Paging.")> _
		Public Property AllowPaging() As Boolean
			Get
				Return _AllowPaging
			End Get
			Set(ByVal value As Boolean)
				_AllowPaging = value
			End Set
		End Property
		Private _AllowPaging As Boolean = True

		''' <summary>
		''' Specifies whether the control should allow Filtering.
		''' </summary>
		<DefaultValue(True), Category("Behavior"), Description("Specifies whether the control should allow Filtering.")> _
		Public Property AllowFiltering() As Boolean
			Get
				Return _AllowFiltering
			End Get
			Set(ByVal value As Boolean)
				_AllowFiltering = value
			End Set
		End Property
		Private _AllowFiltering As Boolean = True

		''' <summary>
		''' Specifies the Column that should be summed.
		''' </summary>
		<Bindable(True), DefaultValue(""), Category("Behavior"), Description("Specifies the Column that should be summed.")> _
		Public Property Field() As String
			Get
				Return _Field
			End Get
			Set(ByVal value As String)
				_Field = value
			End Set
		End Property
		Private _Field As String


		Private Sub LoadDataFromDataReader()
			Try
				' Obtain references to the table control and the data source,
				Dim tc As ITableComponent = Me.GetContainer
				Dim reader As BaseClasses.Data.DataReader = tc.GetDataReader()

				If Not Me.AllowFiltering Then
					' The filter is disabled on the clone, so the change applies to this copy
					' rather than to the reader the table component returned.
					reader = DirectCast(reader.Clone(), BaseClasses.Data.DataReader)
					reader.GetFilter().Enabled = False
				End If

				Dim pageNumber, pageSize As Integer
				If Me.AllowPaging AndAlso TypeOf tc Is IPageable Then
					pageNumber = DirectCast(tc, IPageable).CurrentPageIndex
					pageSize = DirectCast(tc, IPageable).PageSize
					' A page size below the minimum batch size is replaced by the maximum batch
					' size, so a page size of zero sums a full maximum-size batch.
					If pageSize < BaseClasses.Data.BaseTable.MIN_BATCH_SIZE Then
						pageSize = BaseClasses.Data.BaseTable.MAX_BATCH_SIZE
					End If
				Else
					' This branch runs when paging is disallowed or the container is not
					' IPageable, and sums the first page number with the maximum batch size.
					pageNumber = BaseClasses.Data.BaseTable.MIN_PAGE_NUMBER
					pageSize = BaseClasses.Data.BaseTable.MAX_BATCH_SIZE
				End If

				Dim col As String = Me.Field
				' The container must also implement ITableSource, or this cast throws and the
				' catch block handles it.
				Dim column As BaseClasses.Data.BaseColumn = DirectCast(tc, ITableSource).GetTable().TableDefinition.ColumnList.GetByAnyName(col)

				Dim count As Integer = Nothing
				Dim sum As Decimal = reader.GetSum(column, pageNumber, pageSize, count)

				Dim val As BaseClasses.Data.ColumnValue = New BaseClasses.Data.ColumnValue()
				val.Value = sum

				Dim result As String
				' A negative count leaves the label empty; zero or more formats the sum through
				' the column.
				If count >= 0 Then
					result = column.ToDisplayString(val)
				Else
					result = ""
				End If

				Me.Text = result
			Catch ex As Exception
				' Any failure, such as a missing container or an unknown field, blanks the text
				' when SuppressErrors is True and is rethrown otherwise.
				If Me.SuppressErrors Then
					Me.Text = ""
				Else
					Throw ex
				End If
			End Try
		End Sub

		Public Function GetContainer() As ITableComponent
			' The lookup result is cached, but a Nothing result is looked up again on every call.
			If IsNothing(Me._Container) Then
				Me._Container = BaseClasses.Utils.MiscUtils.GetTableComponent(Parent, True)
			End If

			Return Me._Container
		End Function
		Protected Overloads Overrides Sub OnDataBinding(ByVal e As EventArgs)
			MyBase.OnDataBinding(e)
			' This runs after the base handler raises DataBinding, so the computed sum replaces
			' any Text set by handlers of that event.
			Me.LoadDataFromDataReader()
		End Sub
		Private _Container As ITableComponent
		Protected Overloads Overrides Sub LoadViewState(ByVal savedState As Object)
			MyBase.LoadViewState(savedState)
			' These defaults match the field initializers, so items that were never saved restore
			' to the same values.
			Me._AllowFiltering = ViewStateUtils.GetBoolean(ViewState, "AllowFiltering", True)
			Me._AllowPaging = ViewStateUtils.GetBoolean(ViewState, "AllowPaging", True)
			Me._SuppressErrors = ViewStateUtils.GetBoolean(ViewState, "SuppressErrors", True)
			Me._Field = ViewStateUtils.GetString(ViewState, "Field", Nothing)
		End Sub
		Protected Overloads Overrides Function SaveViewState() As Object
			' Each item is passed its default, matching LoadViewState, and is written before the
			' base state is produced so it is included in that state.
			ViewStateUtils.SaveItem(ViewState, "AllowFiltering", Me._AllowFiltering, True)
			ViewStateUtils.SaveItem(ViewState, "AllowPaging", Me._AllowPaging, True)
			ViewStateUtils.SaveItem(ViewState, "SuppressErrors", Me._SuppressErrors, True)
			ViewStateUtils.SaveItem(ViewState, "Field", Me._Field, CStr(Nothing))
			Return MyBase.SaveViewState()
		End Function
	End Class
End Namespace
