Imports BaseClasses.Web.UI
Imports BaseClasses.Web.UI.ViewState
Imports BaseClasses.Data
Imports BaseClasses.Utils
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace BaseClasses.Web.UI.WebControls
	<ToolboxData("<{0}:FieldValueTextBox runat=server></{0}:FieldValueTextBox>"), _
	DefaultProperty("Text")> _
	Public Class FieldValueTextBox
		Inherits TextBox
		Implements IFieldValueComponent
		Implements ILoadsData


		Public Event PreSetUIData(ByVal sender As Object, ByVal e As CancelEventArgs) Implements BaseClasses.ILoadsData.PreSetUIData
		Public Event PostSetUIData(ByVal sender As Object, ByVal e As EventArgs) Implements BaseClasses.ILoadsData.PostSetUIData
		Public Event PreGetUIData(ByVal sender As Object, ByVal e As CancelEventArgs) Implements BaseClasses.ILoadsData.PreGetUIData
		Public Event PostGetUIData(ByVal sender As Object, ByVal e As EventArgs) Implements BaseClasses.ILoadsData.PostGetUIData


		' This member cancels Redirects whenever something has changed in the UI.
		Public Sub OnPrePostBackRedirectEvent(ByVal source As BasePage, ByRef bCancelRedirect As Boolean)
			' Any visible, enabled instance cancels the redirect; whether its text changed is not
			' checked here. A value already set to True by another consumer is left as is.
			If Not bCancelRedirect AndAlso Visible AndAlso Enabled Then
				bCancelRedirect = True
			End If
		End Sub


		Private Sub RegisterAsPostBackRedirectEventConsumer(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
			' Page must implement IPostBackRedirectEventProducer, or this cast throws during Init.
			AddHandler CType(Page, IPostBackRedirectEventProducer).PrePostBackRedirectEvent, AddressOf OnPrePostBackRedirectEvent
		End Sub

		' Whether the UIControl is read-only or not. The default value is false.
		' ReadOnly is synonomous with Enabled false or SaveData false.
		' Do not set both ReadOnly and Enabled or SaveData and LoadData at the 
		' same time, as the behavior might conflict.

		' It was renamed as "SaveData", its opposite, since
		' ReadOnly as a word is confusing.

		<Obsolete("This member will be removed from future versions. Use the SaveData member."), _
		Category("Behavior"), Bindable(True), DefaultValue("False")> _
		Public Shadows Property [ReadOnly]() As Boolean
			Get
				' Maps only onto SaveData. Enabled is not touched, so the box stays editable but
				' its value is not saved.
				Return Not SaveData
			End Get
			Set(ByVal value As Boolean)
				SaveData = Not value
			End Set
		End Property


		<Category("Behavior"), _
		Bindable(True), _
		DefaultValue("True")> _
		Public Property LoadData() As Boolean Implements IFieldValueComponent.LoadData
			Get
				Return _LoadData
			End Get
			Set(ByVal Value As Boolean)
				_LoadData = Value
			End Set
		End Property
		Private _LoadData As Boolean = True

		
		<Category("Behavior"), _
		Bindable(True), _
		DefaultValue("True")> _
		Public Property SaveData() As Boolean Implements IFieldValueComponent.SaveData
			Get
				Return _SaveData
			End Get
			Set(ByVal Value As Boolean)
				_SaveData = Value
			End Set
		End Property
		Private _SaveData As Boolean = True

		
		' The name of the field to be associated with this UIControl. If not set, the field name
		' is automatically determined by looking at the closest ancestor Record object's DataSource's TableName property
		' and then using the property name of the UIFactory property as the field name.
		<Category("Behavior"), _
		Bindable(True), _
		DefaultValue("")> _
		Public Property Field() As String Implements IFieldValueComponent.Field
			Get
				Return _Field
			End Get
			Set(ByVal Value As String)
				' Changing the field drops the cached Column, so the next GetField resolves it
				' again from the container.
				If _Field <> Value Then
					_Field = Value
					Column = Nothing
				End If
			End Set
		End Property
		Private _Field As String

		
		' A format string used to format the value. For example "{0:c}" will format the 
		' value as currency for the current culture. Use this function only if you want to 
		' overide the string that the control would normally display.
		' Note that the Format string is only applicable when the data is displayed 
		' (i.e. it's not used when data is being saved to the database) and has no effect in 
		' in the MultiEdit or Insert modes.
		<Category("Appearance"), _
		Bindable(True), _
		DefaultValue("")> _
		Public Property DataFormat() As String Implements IFieldValueComponent.DataFormat
			Get
				Return _DataFormat
			End Get
			Set(ByVal Value As String)
				' Nothing is stored as "", so the Len(DataFormat) checks treat unset and empty the
				' same.
				If IsNothing(Value) Then
					Value = ""
				End If
				_DataFormat = Value
			End Set
		End Property
		Private _DataFormat As String = ""

		
		' This method is used internally by the control to obtains a reference to it's container.
		' It is not designed to be called by a user of this control directly.
		Protected Property Container() As IFieldValueComponentContainer


		' This method is used internally by the control to obtains a reference to the Column object.
		' to get a reference to a Column object outside of this control, please use the GetField method.
		Protected Property Column() As [BaseColumn]


		''' <summary>
		''' Returns -1 when no limit is known and 0 for ClobColumn. AutoInitMaxLength applies only
		''' positive results, so both leave MaxLength unchanged.
		''' </summary>
		Protected Shared Function CalculateMaxLength(ByVal column As [BaseColumn]) As Integer
			If IsNothing(column) Then
				Return -1
			End If

			If TypeOf column Is StringColumn Then
				Return CType(column, StringColumn).GetSize()
			End If

			If TypeOf column Is ClobColumn Then
				Return 0
			End If

			If TypeOf column Is NumberColumn Then
				Return 100
			End If

			If TypeOf column Is UniqueIdentifierColumn Then
				Return 40
			End If

			Return -1
		End Function


		''' <summary>
		''' Uses the same mapping as CalculateMaxLength, so the two must be changed together.
		''' </summary>
		Protected Shared Function CalculatePreferredWidth(ByVal column As [BaseColumn]) As Integer
			If IsNothing(column) Then
				Return -1
			End If

			If TypeOf column Is StringColumn Then
				Return CType(column, StringColumn).GetSize()
			End If

			If TypeOf column Is ClobColumn Then
				Return 0
			End If

			If TypeOf column Is NumberColumn Then
				Return 100
			End If

			If TypeOf column Is UniqueIdentifierColumn Then
				Return 40
			End If

			Return -1
		End Function


		<Category("Behavior"), Bindable(True), DefaultValue("True")> _
		Public Property [ResetInitialValueOnLoad]() As Boolean
			Get
				Return _ResetInitialValueOnLoad
			End Get
			Set(ByVal value As Boolean)
				_ResetInitialValueOnLoad = value
			End Set
		End Property
		Private _ResetInitialValueOnLoad As Boolean = True

		
		' If true, this control only saves the data on a UI post if IsInitialValueCurrentValue is false.
		<Category("Behavior"), Bindable(True), DefaultValue("True")> _
		Public Property [OnlySaveIfChanged]() As Boolean
			Get
				Return _OnlySaveIfChanged
			End Get
			Set(ByVal value As Boolean)
				_OnlySaveIfChanged = value
			End Set
		End Property
		Private _OnlySaveIfChanged As Boolean = True

		
		Protected Overridable Sub OnPreSetUIData(ByVal e As CancelEventArgs)
			Dim fieldContainer As IFieldValueComponentContainer = GetContainer()
			If Not IsNothing(fieldContainer) Then
				fieldContainer.PreSetUIDataEventHandler(Me, e)
			End If

			RaiseEvent PreSetUIData(Me, e)
		End Sub


		Protected Overridable Sub OnPostSetUIData(ByVal e As EventArgs)
			Dim fieldContainer As IFieldValueComponentContainer = GetContainer()
			If Not IsNothing(fieldContainer) Then
				fieldContainer.PostSetUIDataEventHandler(Me, e)
			End If

			RaiseEvent PostSetUIData(Me, e)
		End Sub


		Protected Overridable Sub OnPreGetUIData(ByVal e As CancelEventArgs)
			Dim fieldContainer As IFieldValueComponentContainer = GetContainer()
			If Not IsNothing(fieldContainer) Then
				fieldContainer.PreGetUIDataEventHandler(Me, e)
			End If

			RaiseEvent PreGetUIData(Me, e)

			' This check runs after the container and the event handlers, so none of them can undo
			' this cancel. An unchanged value is skipped only when the container reports existing
			' data; a new record is still saved.
			If OnlySaveIfChanged AndAlso CType(Me, ITracksInitialValue).IsInitialValueCurrentValue AndAlso Not IsNothing(fieldContainer) AndAlso fieldContainer.IsDataExists Then
				e.Cancel = True
			End If
		End Sub

		
		Protected Overridable Sub OnPostGetUIData(ByVal e As EventArgs)
			Dim fieldContainer As IFieldValueComponentContainer = GetContainer()
			If Not IsNothing(fieldContainer) Then
				fieldContainer.PostGetUIDataEventHandler(Me, e)
			End If

			RaiseEvent PostGetUIData(Me, e)
		End Sub


		''' <summary>
		''' Order matters. MaxLength is set before the container fills the box. The initial value is
		''' reset only after the box is filled, so OnlySaveIfChanged later compares against the
		''' loaded value.
		''' </summary>
		Public Sub OnLoadData()
			If CType(Me, IFieldValueComponent).LoadData Then
				Dim e As New CancelEventArgs()
				OnPreSetUIData(e)
				If Not e.Cancel Then
					AutoInitMaxLength()

					Dim fieldContainer As IFieldValueComponentContainer = GetContainer()
					If Not IsNothing(fieldContainer) Then
						fieldContainer.InitializeFieldControl(Me)
					End If

					If ResetInitialValueOnLoad Then
						CType(Me, ITracksInitialValue).ResetInitialValue()
					End If

					OnPostSetUIData(EventArgs.Empty)
				End If
			End If
		End Sub


		Public Sub UpdateData() Implements IDataUpdater.UpdateData
			' With SaveData false nothing is raised. If PreGetUIData cancels, PostGetUIData is not
			' raised either.
			If CType(Me, IFieldValueComponent).SaveData Then
				Dim e As New CancelEventArgs()
				OnPreGetUIData(e)
				If Not e.Cancel Then
					Dim fieldContainer As IFieldValueComponentContainer = GetContainer()
					If Not IsNothing(fieldContainer) Then
						fieldContainer.UpdateData(Me)
					End If

					OnPostGetUIData(EventArgs.Empty)
				End If
			End If
		End Sub


		Protected Sub AutoInitMaxLength()
			Dim col As [BaseColumn] = GetField()

			Dim len As Integer = CalculateMaxLength(col)
			' Only replaces an unset MaxLength (TextBox default 0), so a value given in markup
			' wins.
			If len > 0 AndAlso MaxLength <= 0 Then
				MaxLength = len
			End If
		End Sub


		''' <summary>
		''' Column must already be resolved, because Column.ColumnType is read directly. Widths
		''' scale by 1.5 and the Integer cast rounds half to even: MaxLength 25 in the Email case
		''' gives 1.5 * 25 = 37.5, so 38 columns. A MaxLength of 0 gives 0 columns.
		''' </summary>
		Protected Sub AutoInitSize()
			Select Case Column.ColumnType
				Case [BaseColumn].ColumnTypes.File, [BaseColumn].ColumnTypes.Email
					TextMode = TextBoxMode.SingleLine
					Columns = CType(1.5D * Math.Min(MaxLength, 30), Integer)

				Case [BaseColumn].ColumnTypes.Web_Url
					TextMode = TextBoxMode.SingleLine
					Columns = CType(1.5D * Math.Min(MaxLength, 40), Integer)

				Case [BaseColumn].ColumnTypes.USA_State, [BaseColumn].ColumnTypes.Country
					TextMode = TextBoxMode.SingleLine
					Columns = CType(1.5D * Math.Min(MaxLength, 20), Integer)

				Case [BaseColumn].ColumnTypes.USA_Zip_Code
					TextMode = TextBoxMode.SingleLine
					Columns = CType(1.5D * Math.Min(MaxLength, 12), Integer)

				Case [BaseColumn].ColumnTypes.Credit_Card_Date
					TextMode = TextBoxMode.SingleLine
					Columns = CType(1.5D * Math.Min(MaxLength, 10), Integer)

				Case [BaseColumn].ColumnTypes.Percentage
					TextMode = TextBoxMode.SingleLine
					Columns = CType(1.5D * Math.Min(MaxLength, 10), Integer)

				Case [BaseColumn].ColumnTypes.Credit_Card_Number
					TextMode = TextBoxMode.SingleLine
					Columns = CType(1.5D * Math.Min(MaxLength, 22), Integer)

				Case [BaseColumn].ColumnTypes.Password
					TextMode = TextBoxMode.SingleLine
					Columns = CType(1.5D * Math.Min(MaxLength, 40), Integer)
				Case Else
					If TypeOf Column Is StringColumn Then
						' For example, MaxLength 200 gives Columns 60. Since 200 > 60, the box
						' becomes multi-line with Ceiling(200 / 60) = 4 rows, capped at 6.
						' MaxLength 30 gives 45 columns and stays single-line.
						Columns = CType(1.5D * Math.Min(MaxLength, 40), Integer)
						If MaxLength > Columns Then
							TextMode = TextBoxMode.MultiLine
							Rows = CType(Math.Min(Math.Ceiling(CType(MaxLength, Decimal) / CType(Columns, Decimal)), 6D), Integer)
						Else
							TextMode = TextBoxMode.SingleLine
						End If

					ElseIf TypeOf Column Is ClobColumn Then
						TextMode = TextBoxMode.MultiLine
						Columns = 60
						Rows = 6

					ElseIf TypeOf Column Is NumberColumn Then
						TextMode = TextBoxMode.SingleLine
						Columns = 30

					ElseIf TypeOf Column Is DateColumn Then
						TextMode = TextBoxMode.SingleLine
						Columns = 30

					ElseIf TypeOf Column Is UniqueIdentifierColumn Then
						TextMode = TextBoxMode.SingleLine
						Columns = 60
					Else
						TextMode = TextBoxMode.SingleLine
						Columns = 60
					End If
			End Select
		End Sub


		''' <summary>
		''' The container is looked up once and cached; OnDataBinding clears the cache.
		''' </summary>
		Public Function GetContainer() As IFieldValueComponentContainer Implements IFieldValueComponent.GetContainer
			If IsNothing(Container) Then
				Container = MiscUtils.GetFieldValueComponentContainer(Me)
			End If

			Return Container
		End Function

		Public Overridable ReadOnly Property BindingHierarchyParent() As Control Implements IDataBoundComponent.BindingHierarchyParent
			Get
				Return CType(GetContainer(), Control)
			End Get
		End Property


		''' <summary>
		''' Returns Nothing while no container is found. A found column is cached until Field
		''' changes or data binding starts again.
		''' </summary>
		Public Function GetField() As [BaseColumn] Implements IFieldSource.GetField
			If IsNothing(Column) Then
				Dim FieldValueComponentContainer As IFieldValueComponentContainer = GetContainer()
				If Not IsNothing(FieldValueComponentContainer) Then
					Column = FieldValueComponentContainer.GetField(Me)
				End If
			End If
			Return Column
		End Function


		<Obsolete("This method will be removed from future versions. Use the GetFieldValue method instead.")> _
		Public Function GetValue() As String Implements IFieldValueComponent.GetValue
			Return Text
		End Function

		<Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.")> _
		Public Sub SetValue(ByVal value As String) Implements IFieldValueComponent.SetValue
			Text = value
		End Sub


		''' <summary>
		''' The format chosen here must follow the same branches as SetFieldValue, so displayed text
		''' parses back. Any exception, including a missing column, yields Nothing.
		''' </summary>
		Public Function GetFieldValue() As ColumnValue Implements IFieldValueComponent.GetFieldValue
			Try
				Dim retValue As ColumnValue
				Dim control As String = Text
				Dim fieldColumn As BaseColumn = GetField()
				If Len(DataFormat) > 0 Then
					retValue = fieldColumn.ParseValue(control, DataFormat)
				ElseIf (CType(Me, IFieldValueComponent).SaveData AndAlso Not OnlySaveIfChanged) Then
					retValue = fieldColumn.ParseValue(control, fieldColumn.DisplayFormat)
				Else
					retValue = fieldColumn.ParseValue(control, fieldColumn.ToDisplayStringFormat)
				End If
				Return retValue

			Catch ex As Exception
				' Do nothing, just return null.

			End Try
			Return Nothing
		End Function


		Public Sub SetFieldValue(ByVal value As ColumnValue) Implements IFieldValueComponent.SetFieldValue
			' A null value throws. Without a column the value's own ToString is shown and
			' DataFormat is ignored.
			If IsNothing(value) Then
				Throw New ArgumentNullException("value")
			End If

			Dim c As BaseColumn = GetField()
			Dim s As String

			If IsNothing(c) Then
				s = value.ToString()
			ElseIf Len(DataFormat) > 0 Then
				s = c.FormatValue(value, DataFormat)
			ElseIf CType(Me, IFieldValueComponent).SaveData AndAlso Not OnlySaveIfChanged Then
				s = c.FormatValue(value, c.DisplayFormat)
			Else
				s = c.ToDisplayString(value)
			End If

			Text = s
		End Sub


		Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
			' if databinding is done the next time, the table may change
			Container = Nothing
			' Both caches are cleared before binding, so the container and column are found again
			' for a table that may differ. Data is loaded only after the base binding has run.
			Column = Nothing
			MyBase.OnDataBinding(e)
			OnLoadData()
		End Sub


		Protected Overrides Sub LoadViewState(ByVal savedState As Object)
			MyBase.LoadViewState(savedState)

			' Keys and defaults here must match those written in SaveViewState.
			_Field = ViewStateUtils.GetString(ViewState, "Field", Nothing)
			_DataFormat = ViewStateUtils.GetString(ViewState, "DataFormat", "")
			_ResetInitialValueOnLoad = ViewStateUtils.GetBoolean(ViewState, "ResetInitialValueOnLoad", True)
			_OnlySaveIfChanged = ViewStateUtils.GetBoolean(ViewState, "OnlySaveIfChanged", True)
			_LoadData = ViewStateUtils.GetBoolean(ViewState, "LoadData", True)
			_SaveData = ViewStateUtils.GetBoolean(ViewState, "SaveData", True)
		End Sub

		Protected Overrides Function SaveViewState() As Object
			' These items are written into ViewState before the base call, so they are part of the
			' state it returns.
			ViewStateUtils.SaveItem(ViewState, "Field", _Field, CType(Nothing, String))
			ViewStateUtils.SaveItem(ViewState, "DataFormat", _DataFormat, "")
			ViewStateUtils.SaveItem(ViewState, "ResetInitialValueOnLoad", _ResetInitialValueOnLoad, True)
			ViewStateUtils.SaveItem(ViewState, "OnlySaveIfChanged", _OnlySaveIfChanged, True)
			ViewStateUtils.SaveItem(ViewState, "LoadData", _LoadData, True)
			ViewStateUtils.SaveItem(ViewState, "SaveData", _SaveData, True)

			Return MyBase.SaveViewState()
		End Function
	End Class
End Namespace
