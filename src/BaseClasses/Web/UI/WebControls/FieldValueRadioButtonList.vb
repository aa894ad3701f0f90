' A radio button list that ties its selected item to one data field by going through a field-value
' container, which it finds on first use and caches. Data binding clears the cached container and
' column and then runs the load path: a cancellable pre-set event, container initialization of the
' control, an optional reset of initial-value tracking and a post-set event. UpdateData runs the
' mirror save path with get events, where an unchanged value can cancel the write. GetFieldValue
' and SetFieldValue convert between the selected item's string and a column value through the
' column, adding a list item when a value is missing. The settings survive postbacks through view
' state, each stored against its default.
#Region "Imports statements"

Imports System
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BaseClasses
Imports BaseClasses.Data
Imports BaseClasses.Resources
Imports BaseClasses.Utils

#End Region


Namespace BaseClasses.Web.UI.WebControls

	<ToolboxData("<{0}:RadioButtonList runat=server></{0}:RadioButtonList>")>  _
	Public Class FieldValueRadioButtonList
		Inherits RadioButtonList
		Implements IFieldValueListComponent

		#Region "Properties"

		''' <summary>
		''' When False, OnLoadData does nothing, so data binding leaves the list as it is.
		''' </summary>
		Private _LoadData As Boolean = True

		<Category("Behavior"), DefaultValue("True"), Bindable(true)> _
		Property LoadData() As Boolean Implements IFieldValueComponent.LoadData
			Get
				Return _LoadData
			End Get
			Set(ByVal Value As Boolean)
				_LoadData= Value
			End Set
		End Property

		''' <summary>
		''' When False, UpdateData returns without writing anything.
		''' </summary>
		Private _SaveData As Boolean = True

		<Category("Behavior"), DefaultValue("True"), Bindable(true)> _
		Property SaveData() As Boolean Implements IFieldValueComponent.SaveData
			Get
				Return _SaveData
			End Get
			Set(ByVal Value As Boolean)
				_SaveData= Value
			End Set
		End Property

		''' <summary>
		''' Has no storage of its own: it is the inverse of SaveData, so ReadOnly = True stops
		''' saving and survives postback under the SaveData view state key.
		''' </summary>
		Public Property [ReadOnly]() As Boolean
			Get
				Return Not SaveData
			End Get
			Set(ByVal Value As Boolean)
				SaveData = Not Value
			End Set
		End Property

		Private _Field As String

		<Category("Behavior"), DefaultValue(""), Bindable(true)> _
		Property Field() As String Implements IFieldValueComponent.Field
			Get
				Return _Field
			End Get
			Set(ByVal Value As String)
				' A new field name drops the cached column so the next GetField asks the container
				' again; assigning the same name keeps the cache.
				If Not _Field = Value Then
					_Field	= Value
					Column 	= Nothing
				End If
			End Set
		End Property
		
		Private _DataFormat As String = ""
		
		<Category("Appearance"), DefaultValue(""), Bindable(true)>  _
		Property DataFormat() As String Implements IFieldValueComponent.DataFormat
			Get
				Return _DataFormat
			End Get
			Set(ByVal Value As String)
				' Nothing is stored as an empty string, so the Len check in SetFieldValue reads it
				' as "no format".
				If IsNothing(Value) then
					Value = ""
				End If
				_DataFormat = Value
			End Set
		End Property
		
		''' <summary>
		''' Filled lazily by GetContainer and cleared in OnDataBinding.
		''' </summary>
		Private _Container As IFieldValueComponentContainer
		
		Protected Property Container() As IFieldValueComponentContainer
			Get
				Return _Container
			End Get
			Set(ByVal Value As IFieldValueComponentContainer)
				_Container = Value
			End Set
		End Property
		
		''' <summary>
		''' Filled by GetField and cleared by the Field setter and OnDataBinding.
		''' </summary>
		Private _Column As BaseClasses.Data.BaseColumn

		Protected Property Column() As BaseClasses.Data.BaseColumn
			Get
				Return _Column
			End Get
			Set(ByVal Value As BaseClasses.Data.BaseColumn)
				_Column = Value
			End Set
		End Property

		Private _AutoGenerateItems As Boolean = true
		<Category("Behavior"), DefaultValue("True"), Bindable(true)> _
		Property AutoGenerateItems() As Boolean Implements IFieldValueListComponent.AutoGenerateItems
			Get
				Return _AutoGenerateItems
			End Get
			Set(ByVal Value As Boolean)
				_AutoGenerateItems = Value
			End Set
		End Property

		Private Const DEFAULT_MaxGeneratedItems as Integer = 1000
		Private _MaxGeneratedItems As Integer = DEFAULT_MaxGeneratedItems
		<Category("Behavior"), DefaultValue("1000"), Bindable(true)> _
		Property MaxGeneratedItems() As Integer Implements IFieldValueListComponent.MaxGeneratedItems
			Get
				' A negative limit means unlimited: a stored -1 reads back as Integer.MaxValue,
				' but the raw -1 is what goes to view state.
				If _MaxGeneratedItems < 0 Then
					return Integer.MaxValue
				End If
				Return _MaxGeneratedItems
			End Get
			Set(ByVal Value As Integer)
				_MaxGeneratedItems = Value
			End Set
		End Property

		''' <summary>
		''' When True, OnLoadData marks the value just loaded as the initial value, which is what
		''' OnlySaveIfChanged later compares against.
		''' </summary>
		Private _ResetInitialValueOnLoad As Boolean = True	
		<Category("Behavior"), DefaultValue("True"), Bindable(true)> _
		Property ResetInitialValueOnLoad() As Boolean
			Get
				Return _ResetInitialValueOnLoad
			End Get
			Set(ByVal Value As Boolean)
				_ResetInitialValueOnLoad = value
			End Set
		End Property

		''' <summary>
		''' When True, OnPreGetUIData cancels a save whose value equals the initial value.
		''' </summary>
		Private _OnlySaveIfChanged As Boolean = True	
		<Category("Behavior"), DefaultValue("True"), Bindable(true)> _
		Property OnlySaveIfChanged() As Boolean
			Get
				Return _OnlySaveIfChanged
			End Get
			Set(ByVal Value As Boolean)
				_OnlySaveIfChanged = value
			End Set
		End Property

		#End Region
		

		#Region "Events"

		Event PreSetUIData As ILoadsData.PreSetUIDataEventHandler Implements ILoadsData.PreSetUIData
		Event PostSetUIData As ILoadsData.PostSetUIDataEventHandler Implements ILoadsData.PostSetUIData
		Event PreGetUIData As ILoadsData.PreGetUIDataEventHandler Implements ILoadsData.PreGetUIData
		Event PostGetUIData As ILoadsData.PostGetUIDataEventHandler Implements ILoadsData.PostGetUIData

		Protected Overridable Sub OnPreSetUIData(e As System.ComponentModel.CancelEventArgs)

			' The container's handler runs before the control's own event, and both get the same
			' args, so either can set Cancel for OnLoadData to see.
			Dim container As IFieldValueComponentContainer = Me.GetContainer()
			If Not IsNothing(container) Then
				container.PreSetUIDataEventHandler(Me, e)
			End If

			RaiseEvent PreSetUIData(Me, e)
		End Sub

		Protected Overridable Sub OnPostSetUIData(e As System.EventArgs)

			Dim container As IFieldValueComponentContainer = Me.GetContainer()
			If Not IsNothing(container) Then
				container.PostSetUIDataEventHandler(Me, e)
			End If

			RaiseEvent PostSetUIData(Me, e)
		End Sub

		Protected Overridable Sub OnPreGetUIData(e As System.ComponentModel.CancelEventArgs)
			Dim container As IFieldValueComponentContainer = Me.GetContainer()
			If Not IsNothing(container) Then
				container.PreGetUIDataEventHandler(Me, e)
			End If

			RaiseEvent PreGetUIData(Me, e)

			' Checked after all handlers, so no handler can clear this cancel. It needs a
			' container reporting existing data; with no container or no existing data, an
			' unchanged value is still saved.
			If me.OnlySaveIfChanged AndAlso CType(Me, ITracksInitialValue).IsInitialValueCurrentValue() AndAlso Not IsNothing(container) AndAlso container.IsDataExists() Then
				e.Cancel = True
			End If
		End Sub

		Protected Overridable Sub OnPostGetUIData(e As System.EventArgs)
			Dim container As IFieldValueComponentContainer = Me.GetContainer()
			If Not IsNothing(container) Then
				container.PostGetUIDataEventHandler(Me, e)
			End If

			RaiseEvent PostGetUIData(Me, e)
		End Sub

		#End Region
		

		#Region "Interfaces"
		
		Public Sub OnPrePostBackRedirectEvent(ByVal source As BaseClasses.Web.UI.BasePage, ByRef bCancelRedirect As Boolean) 
			' A visible, enabled list asks the page to cancel the redirect; a cancel already set
			' is left as it is. It is wired up in RegisterAsPostBackRedirectEventConsumer.
			If Not bCancelRedirect AndAlso Me.Visible AndAlso Me.Enabled Then
				bCancelRedirect = True
			End If
		End Sub

		#End Region

		
		#Region "Methods"

		''' <summary>
		''' The order is pre-event, container fill, initial-value reset, then post-event. The reset
		''' must follow the fill so it records the loaded value, and a cancelled pre-event skips
		''' every later step, the post-event included.
		''' </summary>
		Public Sub OnLoadData()
				If CType(Me, IFieldValueComponent).LoadData Then
				Dim e As New System.ComponentModel.CancelEventArgs()
				OnPreSetUIData(e)

				If e.Cancel Then Exit Sub
			
				Dim container As IFieldValueComponentContainer = Me.GetContainer()
				If Not IsNothing(container) Then
					container.InitializeFieldControl(Me)
				End If

				If ResetInitialValueOnLoad Then
					CType(Me, ITracksInitialValue).ResetInitialValue()
				End If


				OnPostSetUIData(System.EventArgs.Empty)
			End If
		End Sub
		
		''' <summary>
		''' Mirrors OnLoadData: a cancel from OnPreGetUIData, including the unchanged-value case,
		''' skips both the container write and the post-event.
		''' </summary>
		Public Sub UpdateData() Implements IDataUpdater.UpdateData
				If CType(Me, IFieldValueComponent).SaveData Then
				Dim e As New System.ComponentModel.CancelEventArgs()
				OnPreGetUIData(e)

				If e.Cancel Then Exit Sub
			
				Dim container As IFieldValueComponentContainer = Me.GetContainer()
				If Not IsNothing(container) Then
					container.UpdateData(Me)
				End If
				
				OnPostGetUIData(System.EventArgs.Empty)
			End If
		End Sub

		
		Public Function GetContainer() As IFieldValueComponentContainer Implements IFieldValueComponent.GetContainer
			' Only a found container is cached; if the lookup returns Nothing, it is repeated on
			' every call.
			If IsNothing(Me.Container) Then
				Me.Container = BaseClasses.Utils.MiscUtils.GetFieldValueComponentContainer(Me)
			End If
            Return Me.Container
		End Function
		
		Public Overridable ReadOnly Property BindingHierarchyParent() As System.Web.UI.Control Implements IDataBoundComponent.BindingHierarchyParent
			Get
				' Whatever GetContainer returns is cast to Control, so a container that is not a
				' Control makes this cast throw.
				Return CType(GetContainer(), System.Web.UI.Control)
			End Get
		End Property
		
		Public Function GetField() As BaseClasses.Data.BaseColumn Implements IFieldSource.GetField
			' With no container the column stays Nothing and Nothing is returned; callers must
			' allow for that.
			If IsNothing(Me.Column) Then
				Dim container As IFieldValueComponentContainer = Me.GetContainer()
				If Not IsNothing(container) Then
					Me.Column = container.GetField(Me)
				End If
			End If
            Return Me.Column
		End Function

		<Obsolete("This method will be removed from future versions. Use the GetFieldValue method instead.")> _
		Public Function GetValue() As String Implements IFieldValueComponent.GetValue
			' Returns the raw item value string, with no parsing, or Nothing when nothing is
			' selected.
			If IsNothing(Me.SelectedItem) Then
				Return Nothing
			End If

			Return Me.SelectedItem.Value
		End Function
        
        <Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.")> _
        Public Sub SetValue(ByVal value As String) Implements IFieldValueComponent.SetValue
			Dim item As ListItem = Me.Items.FindByValue(value)

			'
			' If we don't have such value in the collection, then try ToDisplayString(ParseValue()) trick
			'
			If IsNothing(item) Then
				Try
					Dim column As BaseColumn = Me.GetField()
					Dim columnValue As ColumnValue = column.ParseValue(value)
					If column.IsValidValue(columnValue) Then
						Dim formattedValue As String = column.FormatValue(columnValue)

						If IsNothing(formattedValue) Then
							formattedvalue = ""
						End If

						item = Me.Items.FindByValue(formattedValue)
						If IsNothing(item) Then
							Dim displayFormat As String = column.ToDisplayString(columnValue)
							item = New ListItem(displayFormat, formattedValue)
							Me.Items.Add(item)
						End If
					End If
				Catch ex As Exception
					' Any failure here is rethrown as ArgumentException, including the
					' NullReferenceException raised when GetField returns Nothing.
					Throw New ArgumentException(BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.InvalidColumnValue), ex)
				End Try
			End If

			' If item is Nothing, an existing selection is still cleared below, so an unmatched
			' value leaves nothing selected.
			Dim hasOldSelection As Boolean = Not IsNothing(Me.SelectedItem)
			If hasOldSelection AndAlso Object.Equals(item, Me.SelectedItem) Then
				'already selected
				Return
			End If

			If hasOldSelection Then
				Me.ClearSelection()
			End If

			If Not IsNothing(item) Then
				item.Selected = True
			End If
		End Sub

		''' <summary>
		''' No selection is parsed as Nothing, so the column decides what an empty value means. Any
		''' exception, including a missing column, is swallowed and Nothing is returned.
		''' </summary>
		Public Function GetFieldValue() As BaseClasses.Data.ColumnValue Implements BaseClasses.IFieldValueComponent.GetFieldValue
			Try
				Dim column As BaseColumn = Me.GetField()

				Dim selItem As ListItem = Me.SelectedItem
				If IsNothing(selItem) Then
					Return column.ParseValue(Nothing, column.DisplayFormat)
				Else
					Dim value As String = selItem.Value
					Dim columnValue As ColumnValue = column.ParseValue(value, column.DisplayFormat)
					Return columnValue
				End If
			Catch ex As Exception
			End Try

			Return Nothing
		End Function
		Public Sub SetFieldValue(value As BaseClasses.Data.ColumnValue) Implements BaseClasses.IFieldValueComponent.SetFieldValue
			
			' Unlike GetFieldValue, Nothing is rejected here instead of clearing the selection.
			If IsNothing(value) Then 
				Throw New ArgumentNullException("value")
			End If

			Dim column As BaseColumn = Me.GetField()

			Dim formattedValue As String
			' With no column, ToString of the value becomes the item value. If that string is not
			' in the list, column.FormatValue below throws, and the catch rethrows it as
			' ArgumentException.
			If IsNothing(column) Then
				formattedValue = value.ToString()
			Else
				formattedValue = column.FormatValue(value, column.DisplayFormat)
			End If
			If IsNothing(formattedValue) Then
				formattedValue = ""
			End If

			Dim item As ListItem = Me.Items.FindByValue(formattedValue)

			'
			' If we don't have such value in the collection, then generate a new item
			'
			If IsNothing(item) Then
				Try
					Dim displayFormat As String
					' The new item's text comes from DataFormat when one is set, otherwise from
					' the column's display string; its value is always formattedValue, so a later
					' FindByValue matches it.
					If Len(DataFormat) > 0 Then
						displayFormat = column.FormatValue(value,DataFormat)
					Else
						displayFormat = column.ToDisplayString(value)
					End If
					item = New ListItem(displayFormat, formattedValue)
					Me.Items.Add(item)
				Catch ex As Exception
					Throw New ArgumentException(BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.InvalidColumnValue), ex)
				End Try
			End If

			' Leaves an existing selection alone when it is already the target item; otherwise
			' clears it so only one item ends up selected.
			Dim hasOldSelection As Boolean = Not IsNothing(Me.SelectedItem)
			If hasOldSelection AndAlso Object.Equals(item, Me.SelectedItem) Then
				'already selected
				Return
			End If

			If hasOldSelection Then
				Me.ClearSelection()
			End If

			If Not IsNothing(item) Then
				item.Selected = True
			End If
		End Sub

		''' <summary>
		''' Exposes the base Items collection through the interface without adding a second public
		''' member.
		''' </summary>
		Private ReadOnly Property IFieldValueListComponent_Items() As System.Web.UI.WebControls.ListItemCollection Implements IFieldValueListComponent.Items
			Get
				Return Me.Items
			End Get
		End Property
		
		#End Region


		#Region "Overriden methods"
		
		''' <summary>
		''' Caches are cleared before binding because the control's parent can change after
		''' OnDataBinding; each bind then reloads the value through OnLoadData.
		''' </summary>
		Protected Overrides Sub OnDataBinding(e As System.EventArgs)
			'
			' We need to reset cached container, because parent can change after OnDataBinding
			'
			Me.Container = Nothing
			Me.Column = Nothing

			MyBase.OnDataBinding(e)
			OnLoadData()
		End Sub

		Protected Overrides Sub LoadViewState(savedState as Object)
			MyBase.LoadViewState(savedState)
	
			' Each fallback equals the field's initial value, so a key missing from view state
			' restores the default.
			Me._Field = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(Me.ViewState, "Field", Nothing)
			Me._DataFormat = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(Me.ViewState, "DataFormat", "")
			Me._ResetInitialValueOnLoad = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetBoolean(Me.ViewState, "ResetInitialValueOnLoad", True)
			Me._OnlySaveIfChanged = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetBoolean(Me.ViewState, "OnlySaveIfChanged", True)
			Me._LoadData = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetBoolean(Me.ViewState, "LoadData", True)
			Me._SaveData = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetBoolean(Me.ViewState, "SaveData", True)
			Me._AutoGenerateItems = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetBoolean(Me.ViewState, "AutoGenerateItems", True)
			Me._MaxGeneratedItems = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetInt32(Me.ViewState, "MaxGeneratedItems", DEFAULT_MaxGeneratedItems)
		End Sub

		Protected Overrides Function SaveViewState as Object
			' Each setting is written into ViewState before MyBase.SaveViewState serializes it;
			' writing it afterwards would leave it out of the saved state.
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "Field", Me._Field, CStr(Nothing))
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "DataFormat", Me._DataFormat, "")
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "ResetInitialValueOnLoad", Me._ResetInitialValueOnLoad, True)
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "OnlySaveIfChanged", Me._OnlySaveIfChanged, True)
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "LoadData", Me._LoadData, True)
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "SaveData", Me._SaveData, True)
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "AutoGenerateItems", Me._AutoGenerateItems, True)
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "MaxGeneratedItems", Me._MaxGeneratedItems, DEFAULT_MaxGeneratedItems)
			Return MyBase.SaveViewState()
		End Function

		Private Sub RegisterAsPostBackRedirectEventConsumer(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
			' Runs on Init. The page must implement IPostBackRedirectEventProducer, or this cast
			' throws.
			AddHandler CType(Me.Page, IPostBackRedirectEventProducer).PrePostBackRedirectEvent, AddressOf Me.OnPrePostBackRedirectEvent
		End Sub

		#End Region

	End Class
	
End Namespace
