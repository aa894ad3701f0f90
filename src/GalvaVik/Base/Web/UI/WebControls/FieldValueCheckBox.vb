' A checkbox web control that stores its checked state in a data field as one of two configurable
' strings, and reads it back the same way. Loading runs through OnLoadData and saving through
' UpdateData. Each raises a cancellable "-ing" notification (container handler first, then the
' public event), hands the work to the container, and then raises an "-ed" notification. The
' container and the bound column are looked up lazily and cached, and both caches are cleared when
' data binding starts, which then triggers a load. The mapping and field settings go into
' ViewState before it is saved and are read back after it is restored on postback.
Option Strict On
Option Explicit On 

Imports System
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.Design
Imports System.Web.UI.WebControls
Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Web.UI
Imports GalvaVik.Base.CustomExceptions

Namespace GalvaVik.Base.Web.UI.WebControls

	<ValidationProperty("ValidationValue")>
	<ToolboxData("<{0}:FieldValueCheckBox runat=server></{0}:FieldValueCheckBox>")>
	<DefaultProperty("Text")>
	Public Class FieldValueCheckBox
		Inherits Web.UI.WebControls.CheckBox
		Implements IFieldValueComponent

		Public Event SavingData(ByVal sender As Object, _
									 ByVal e As ComponentModel.CancelEventArgs) Implements ISavesData.SavingData
		Public Event SavedData(ByVal sender As Object, _
									 ByVal e As EventArgs) Implements ISavesData.SavedData
		Public Event LoadingData(ByVal sender As Object, _
									 ByVal e As ComponentModel.CancelEventArgs) Implements ILoadsData.LoadingData
		Public Event LoadedData(ByVal sender As Object, _
									 ByVal e As EventArgs) Implements ILoadsData.LoadedData

		Private _LoadData As Boolean = True
		Private _SaveData As Boolean = True
		Private _Field As String
		Private _DataFormat As String = ""
		''' <summary>
		''' The default strings "Yes" and "No" are what a checked or unchecked box produces, and
		''' what it is matched against, whenever CheckedValue and UncheckedValue are not set.
		''' </summary>
		Private _CheckedValue As String = "Yes"
		Private _UncheckedValue As String = "No"
		''' <summary>
		''' Decides the checked state for any incoming value that matches neither mapped string.
		''' </summary>
		Private _TreatOtherValuesAsChecked As Boolean = False

		Private _Container As IFieldValueComponentContainer
		Private _Column As BaseColumn
		''' <summary>
		''' When True, a completed load becomes the new baseline that OnlySaveIfChanged compares
		''' against.
		''' </summary>
		Private _ResetInitialValueOnLoad As Boolean = True
		Private _OnlySaveIfChanged As Boolean = False


		''' <summary>
		''' The redirect flag is passed ByRef and shared by every consumer of the page event. Once
		''' an earlier consumer has cancelled, this one leaves the flag alone; otherwise any
		''' visible, enabled checkbox cancels the redirect.
		''' </summary>
		Public Sub OnGalvaVikPrePostBackRedirectEvent _
		  (ByVal source As BasePage, ByRef bCancelRedirect As Boolean)
			If bCancelRedirect = True Then
				Exit Sub
			End If

			If Me.Visible AndAlso Me.Enabled Then
				bCancelRedirect = True
			End If
		End Sub

		Private Sub RegisterAsPostBackRedirectEventConsumer(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init
			' The page must implement IPostBackRedirectEventProducer, or this cast raises an
			' InvalidCastException during Init.
			AddHandler CType(Page, IPostBackRedirectEventProducer).GalvaVikPrePostBackRedirectEvent, _
			  AddressOf OnGalvaVikPrePostBackRedirectEvent
		End Sub

		''' <summary>
		''' ReadOnly has no storage of its own and is simply the inverse of SaveData, so setting
		''' ReadOnly to True turns saving off.
		''' </summary>
		Public Property [ReadOnly]() As Boolean Implements IFieldValueComponent.ReadOnly
			Get
				Return Not SaveData
			End Get
			Set(ByVal Value As Boolean)
				SaveData = Not Value
			End Set
		End Property

		Public Property [LoadData]() As Boolean Implements IFieldValueComponent.LoadData
			Get
				Return _LoadData
			End Get
			Set(ByVal Value As Boolean)
				_LoadData = Value
			End Set
		End Property

		Public Property [SaveData]() As Boolean Implements IFieldValueComponent.SaveData
			Get
				Return _SaveData
			End Get
			Set(ByVal Value As Boolean)
				_SaveData = Value
			End Set
		End Property


		Public Property Field() As String Implements IFieldValueComponent.Field
			Get
				Return _Field
			End Get
			Set(ByVal value As String)
				' A new field name clears the cached column so GetField resolves it again. VB
				' treats Nothing and "" as equal here, so switching between those two keeps the
				' cache.
				If _Field <> value Then
					_Field = value
					Column = Nothing
				End If
			End Set
		End Property

		Public Property DataFormat() As String Implements IFieldValueComponent.DataFormat
			Get
				Return _DataFormat
			End Get
			Set(ByVal value As String)
				' Nothing is stored as "", so the format checks in GetFieldValue and SetFieldValue
				' only ever see a string.
				If IsNothing(value) Then
					_DataFormat = ""
				Else
					_DataFormat = value
				End If
			End Set
		End Property

		<Category("Behavior")> _
		<DefaultValue("Yes")> _
		<Bindable(True)> _
		Public Property CheckedValue() As String
			Get
				Return _CheckedValue
			End Get
			Set(ByVal value As String)
				_CheckedValue = value
			End Set
		End Property

		<DefaultValue("No")> _
		<Category("Behavior")> _
		<Bindable(True)> _
		Public Property UncheckedValue() As String
			Get
				Return _UncheckedValue
			End Get
			Set(ByVal value As String)
				_UncheckedValue = value
			End Set
		End Property

		<Category("Behavior")> _
		<Bindable(True)> _
		<DefaultValue(False)> _
		Public Property TreatOtherValuesAsChecked() As Boolean
			Get
				Return _TreatOtherValuesAsChecked
			End Get
			Set(ByVal value As Boolean)
				_TreatOtherValuesAsChecked = value
			End Set
		End Property

		<Category("Data")> _
		<Bindable(True)> _
		Public Property ValidationValue() As String
			Get
				If Checked Then
					Return CheckedValue
				Else
					Return UncheckedValue
				End If
			End Get
			Set(ByVal Value As String)
				Dim bChecked As Boolean
				' CheckedValue is tested first, so if both mapped strings are equal that value
				' checks the box. With the defaults, a value such as "Maybe" leaves the result to
				' TreatOtherValuesAsChecked.
				Select Case Value
					Case CheckedValue
						bChecked = True
					Case UncheckedValue
						bChecked = False
					Case Else
						bChecked = TreatOtherValuesAsChecked
				End Select
				' The chosen state is applied directly as the final Checked state.
				Checked = bChecked
			End Set
		End Property


		Protected Property Container() As IFieldValueComponentContainer
			Get
				Return _Container
			End Get
			Set(ByVal value As IFieldValueComponentContainer)
				_Container = value
			End Set
		End Property

		Protected Property Column() As BaseColumn
			Get
				Return _Column
			End Get
			Set(ByVal value As BaseColumn)
				_Column = value
			End Set
		End Property

		<Category("Behavior")> _
		<Bindable(True)> _
		<DefaultValue("True")> _
		Public Property ResetInitialValueOnLoad() As Boolean
			Get
				Return _ResetInitialValueOnLoad
			End Get
			Set(ByVal value As Boolean)
				_ResetInitialValueOnLoad = value
			End Set
		End Property

		<DefaultValue("False")> _
		<Category("Behavior")> _
		<Bindable(True)> _
		Public Property OnlySaveIfChanged() As Boolean
			Get
				Return _OnlySaveIfChanged
			End Get
			Set(ByVal value As Boolean)
				_OnlySaveIfChanged = value
			End Set
		End Property

		Protected Overridable Sub OnLoadingData(ByVal e As ComponentModel.CancelEventArgs)
			' The container handler runs before public subscribers, so they see any Cancel it has
			' already set and can change it.
			Dim Container As IFieldValueComponentContainer = GetContainer()
			If Not IsNothing(Container) Then
				Container.LoadingDataEventHandler(Me, e)
			End If
			RaiseEvent LoadingData(Me, e)
		End Sub

		Protected Overridable Sub OnLoadedData(ByVal e As EventArgs)
			Dim Container As IFieldValueComponentContainer = GetContainer()
			If Not IsNothing(Container) Then
				Container.LoadedDataEventHandler(Me, e)
			End If
			RaiseEvent LoadedData(Me, e)
		End Sub

		Protected Overridable Sub OnSavingData(ByVal e As ComponentModel.CancelEventArgs)
			Dim Container As IFieldValueComponentContainer = GetContainer()
			If Not IsNothing(Container) Then
				Container.SavingDataEventHandler(Me, e)
			End If
			RaiseEvent SavingData(Me, e)
			' This check runs after every handler, so a subscriber cannot undo it. A save is
			' skipped only when the state is unchanged since the last reset and the container
			' reports existing data, so the value is still written for a record with no data yet.
			If OnlySaveIfChanged AndAlso _
			  CType(Me, ITracksInitialValue).IsInitialValueCurrentValue() AndAlso _
				Not IsNothing(Container) AndAlso Container.IsDataExists() Then
				e.Cancel = True
			End If
		End Sub

		Protected Overridable Sub OnSavedData(ByVal e As EventArgs)
			Dim Container As IFieldValueComponentContainer = GetContainer()
			If Not IsNothing(Container) Then
				Container.SavedDataEventHandler(Me, e)
			End If
			RaiseEvent SavedData(Me, e)
		End Sub

		''' <summary>
		''' The container's InitializeFieldControl does the loading work. The reset that follows
		''' makes the loaded state the baseline for OnlySaveIfChanged, and it is skipped entirely if
		''' LoadingData was cancelled.
		''' </summary>
		Public Sub OnLoadData()
			If LoadData Then
				Dim e As New System.ComponentModel.CancelEventArgs
				OnLoadingData(e)
				If Not e.Cancel Then
					Dim Container As IFieldValueComponentContainer = GetContainer()
					If Not IsNothing(Container) Then
						Container.InitializeFieldControl(Me)
					End If
					If ResetInitialValueOnLoad Then
						CType(Me, ITracksInitialValue).ResetInitialValue()
					End If
					OnLoadedData(System.EventArgs.Empty)
				End If
			End If
		End Sub

		''' <summary>
		''' Follows the same pattern as OnLoadData: nothing happens when SaveData is False or
		''' SavingData is cancelled, and SavedData is raised even when no container was found.
		''' </summary>
		Public Sub UpdateData() Implements IDataUpdater.UpdateData
			If SaveData Then
				Dim e As New System.ComponentModel.CancelEventArgs
				OnSavingData(e)
				If Not e.Cancel Then
					Dim Container As IFieldValueComponentContainer = GetContainer()
					If Not IsNothing(Container) Then
						Container.UpdateData(CType(Me, IFieldValueComponent))
					End If
					OnSavedData(System.EventArgs.Empty)
				End If
			End If
		End Sub

		''' <summary>
		''' The result is cached in Container. A Nothing result is not cached, so the lookup is
		''' tried again on each call until it succeeds.
		''' </summary>
		Public Function GetContainer() As IFieldValueComponentContainer Implements IFieldValueComponent.GetContainer
			If IsNothing(Container) Then
				Container = Utils.MiscUtils.GetFieldValueComponentContainer(Me)
			End If
			Return Container
		End Function

		Public Overridable ReadOnly Property BindingHierarchyParent() As Control Implements IDataBoundComponent.BindingHierarchyParent
			Get
				' A container that is not a Control makes this cast throw, while a missing
				' container returns Nothing.
				Return CType(GetContainer(), Control)
			End Get
		End Property

		''' <summary>
		''' The column comes from the container and is cached until the Field setter or
		''' OnDataBinding clears it.
		''' </summary>
		Public Function GetField() As BaseColumn Implements IFieldSource.GetField
			If IsNothing(Column) Then
				Dim Container As IFieldValueComponentContainer = GetContainer()
				If Not IsNothing(Container) Then
					Column = Container.GetField(CType(Me, IFieldValueComponent))
				End If
			End If
			Return Column
		End Function

		<Obsolete("This method will be removed from future versions. Use the GetFieldValue method instead.", False)> _
		Public Function GetValue() As String Implements IFieldValueComponent.GetValue
			If Checked Then
				Return CheckedValue
			Else
				Return UncheckedValue
			End If
		End Function

		<Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.", False)> _
		Public Sub SetValue(ByVal value As String) Implements IFieldValueComponent.SetValue
			' With no column, only exact string matches set the state. With a column, parsed
			' values are compared, so different texts that parse to the same value still match.
			' Here UncheckedValue is tested before CheckedValue, which is the reverse of the
			' string-only path.
			Dim CheckedColumnValue, UncheckedColumnValue, ColumnValue As Object
			If IsNothing(Column) Then
				'The field has not yet been bound to a data row, infer the checked state from 
				'the CheckedValue property
				Select Case value
					Case CheckedValue
						Checked = True
						Exit Sub
					Case UncheckedValue
						Checked = False
						Exit Sub
				End Select
			Else
				'Test value against the data column's text representation.
				'If it matches, then compare the underlying data to the checked/unchecked
				'data values to infer the checked state.
				Try
					ColumnValue = Column.ParseValue(value)
				Catch ex As Exception
					' Only a failure to parse the incoming value is caught. A failure to parse
					' CheckedValue or UncheckedValue propagates to the caller.
					Checked = TreatOtherValuesAsChecked
					Exit Sub
				End Try
				UncheckedColumnValue = Column.ParseValue(UncheckedValue)
				If System.[Object].Equals(ColumnValue, UncheckedColumnValue) Then
					Checked = False
					Exit Sub
				End If
				CheckedColumnValue = Column.ParseValue(CheckedValue)
				If System.[Object].Equals(ColumnValue, CheckedColumnValue) Then
					Checked = True
					Exit Sub
				End If
			End If
			Checked = TreatOtherValuesAsChecked
		End Sub

		Public Function GetFieldValue() As ColumnValue Implements IFieldValueComponent.GetFieldValue
			Try
				Dim value As ColumnValue
				Dim sValue As String
				Dim Column As BaseColumn

				If Checked Then
					sValue = CheckedValue
				Else
					sValue = UncheckedValue
				End If
				Column = GetField()
				' The format is chosen in priority order: DataFormat if it is set; otherwise
				' DisplayFormat for an ordinary saving control, or ToDisplayStringFormat when the
				' control is read-only or saves only changes. SetFieldValue uses the same choice,
				' so the two convert symmetrically.
				If Len(DataFormat) > 0 Then
					value = Column.ParseValue(sValue, DataFormat)
				Else
					If SaveData AndAlso Not OnlySaveIfChanged Then
						value = Column.ParseValue(sValue, Column.DisplayFormat)
					Else
						value = Column.ParseValue(sValue, Column.ToDisplayStringFormat)
					End If
				End If
				Return value
			Catch ex As Exception
				Return Nothing
			End Try
		End Function

		Public Sub SetFieldValue(ByVal value As ColumnValue) _
		  Implements IFieldValueComponent.SetFieldValue
			If IsNothing(value) Then
				Throw New ArgumentNullException("value")
			End If

			Dim bChecked As Boolean
			Dim sValue As String
			Dim Column As BaseColumn = GetField()

			'Convert Column Value to a String
			If IsNothing(Column) Then
				' Without a column, the value's own ToString text is compared directly with the
				' mapped strings.
				sValue = value.ToString()
			Else
				If Len(DataFormat) > 0 Then
					sValue = Column.FormatValue(value, DataFormat)
				Else
					If SaveData AndAlso Not OnlySaveIfChanged Then
						sValue = Column.FormatValue(value, Column.DisplayFormat)
					Else
						sValue = Column.ToDisplayString(value)
					End If
				End If
			End If

			' The formatted text must equal a mapped string exactly. For example, with the
			' defaults a column that formats a stored value as "Yes" checks the box, while any
			' other text falls back to TreatOtherValuesAsChecked.
			Select Case sValue
				Case CheckedValue
					bChecked = True
				Case UncheckedValue
					bChecked = False
				Case Else
					bChecked = TreatOtherValuesAsChecked
			End Select
			Checked = bChecked
		End Sub

		Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
			' Clearing both caches makes a rebind inside a different container or row resolve them
			' again. The load runs after the base class has raised DataBinding to subscribers.
			Container = Nothing
			Column = Nothing
			MyBase.OnDataBinding(e)
			OnLoadData()
		End Sub

		Protected Overrides Sub LoadViewState(ByVal savedState As Object)
			MyBase.LoadViewState(savedState)
			' The base restore runs first so that ViewState holds the values SaveViewState wrote.
			' CBool gives False for any missing entry.
			_Field = CStr(ViewState("Field"))
			_DataFormat = CStr(ViewState("DataFormat"))
			_ResetInitialValueOnLoad = CBool(ViewState("ResetInitialValueOnLoad"))
			_OnlySaveIfChanged = CBool(ViewState("OnlySaveIfChanged"))
			_LoadData = CBool(ViewState("LoadData"))
			_SaveData = CBool(ViewState("SaveData"))
			_CheckedValue = CStr(ViewState("CheckedValue"))
			_UncheckedValue = CStr(ViewState("UncheckedValue"))
			_TreatOtherValuesAsChecked = CBool(ViewState("TreatOtherValuesAsChecked"))
		End Sub

		Protected Overrides Function SaveViewState() As Object
			' The settings are written into ViewState before the base call serializes it, which is
			' how they survive the round trip to LoadViewState.
			ViewState("Field") = _Field
			ViewState("DataFormat") = _DataFormat
			ViewState("ResetInitialValueOnLoad") = _ResetInitialValueOnLoad
			ViewState("OnlySaveIfChanged") = _OnlySaveIfChanged
			ViewState("LoadData") = _LoadData
			ViewState("SaveData") = _SaveData
			ViewState("CheckedValue") = _CheckedValue
			ViewState("UncheckedValue") = _UncheckedValue
			ViewState("TreatOtherValuesAsChecked") = _TreatOtherValuesAsChecked
			Return MyBase.SaveViewState()
		End Function

	End Class
End Namespace
