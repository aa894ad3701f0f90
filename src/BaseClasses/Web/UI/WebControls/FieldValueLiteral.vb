' Shows a single data-column value as literal text inside a container that implements
' IFieldValueComponentContainer, and can optionally write that text back to the container. Data
' binding clears the cached container and column, then runs OnLoadData, which lets the container
' initialize the control and then resets the initial value. UpdateData sends the value back
' through the container only when SaveData is on and the Pre event is not cancelled. Values pass
' through a column's format, then HTML encoding, then TextFormat, and reading reverses these
' steps. Property values persist across postbacks through ViewState.
Imports BaseClasses.Data
Imports BaseClasses.Utils
Imports BaseClasses.Web.UI.ViewState

Imports System.Web
Imports System.Web.UI
Imports System.ComponentModel

Namespace BaseClasses.Web.UI.WebControls

	''' <summary>
	''' The literal is read-only by default: LoadData starts True and SaveData starts False, so
	''' UpdateData does nothing unless SaveData or ReadOnly is changed.
	''' </summary>
	<DefaultProperty("Text"), ToolboxData("<{0}:FieldValueLiteral runat=server></{0}:FieldValueLiteral>")> _
	Public Class FieldValueLiteral
		Inherits Literal
		Implements IFieldValueComponent

#Region "Additional Events"

		''' <summary>
		''' Each On* method below calls the container's matching handler first and raises this event
		''' second, so the container sees a cancellation before page-level handlers do.
		''' </summary>
		Public Event PreSetUIData(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements ILoadsData.PreSetUIData

		Public Event PostSetUIData(ByVal sender As Object, ByVal e As System.EventArgs) Implements ILoadsData.PostSetUIData

		Public Event PreGetUIData(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements ILoadsData.PreGetUIData

		Public Event PostGetUIData(ByVal sender As Object, ByVal e As System.EventArgs) Implements ILoadsData.PostGetUIData

#End Region

#Region "Additional Properties"

		''' <summary>
		''' Inverse view of SaveData with no storage of its own, so setting ReadOnly to False turns
		''' saving on.
		''' </summary>
		Public Property [ReadOnly]() As Boolean 
			Get
				Return Not Me.SaveData
			End Get
			Set(ByVal Value As Boolean)
				Me.SaveData = Not Value
			End Set
		End Property

#End Region

#Region "IFieldValueComponent"

		Private _LoadData As Boolean = True
		<Bindable(True), Category("Behavior"), DefaultValue("True")> _
		Public Property LoadData() As Boolean Implements IFieldValueComponent.LoadData
			Get
				Return _LoadData
			End Get
			Set(ByVal Value As Boolean)
				_LoadData = Value
			End Set
		End Property

		Private _SaveData As Boolean = False
		<Bindable(True), Category("Behavior"), DefaultValue("False")> _
		Public Property SaveData() As Boolean Implements IFieldValueComponent.SaveData
			Get
				Return _SaveData
			End Get
			Set(ByVal Value As Boolean)
				_SaveData = Value
			End Set
		End Property

		Private _Field As String
		<Bindable(True), Category("Behavior"), DefaultValue("")> _
		Public Property Field() As String Implements IFieldValueComponent.Field
			Get
				Return _Field
			End Get
			Set(ByVal Value As String)
				' A changed field name clears the cached column, so the next GetField resolves it
				' again through the container.
				If _Field <> Value Then
					_Field = Value

					Column = Nothing
				End If
			End Set
		End Property

		Private _DataFormat As String = ""
		<Bindable(True), Category("Appearance"), DefaultValue("")> _
		Public Property DataFormat() As String Implements IFieldValueComponent.DataFormat
			Get
				Return _DataFormat
			End Get
			Set(ByVal Value As String)
				' Nothing is stored as an empty string to match the empty-string default used for
				' ViewState.
				If IsNothing(Value) = True Then
					Value = ""
				End If

				_DataFormat = Value
			End Set
		End Property

		Private _TextFormat As String = ""
		<Bindable(True), Category("Appearance"), DefaultValue("")> _
		Public Property TextFormat() As String
			Get
				Return _TextFormat
			End Get
			Set(ByVal Value As String)
				_TextFormat = Value
			End Set
		End Property

		Private _HtmlEncodeValue As Boolean = True
		<Bindable(True), Category("Behavior"), DefaultValue("True")> _
		Public Property HtmlEncodeValue() As Boolean
			Get
				Return _HtmlEncodeValue
			End Get
			Set(ByVal Value As Boolean)
				_HtmlEncodeValue = Value
			End Set
		End Property

		Public Overridable ReadOnly Property BindingHierarchyParent() As System.Web.UI.Control Implements IFieldValueComponent.BindingHierarchyParent
			Get
				' Returns Nothing when no container is found, and throws InvalidCastException if
				' the container is not a Control.
				Return DirectCast(Me.GetContainer(), System.Web.UI.Control)
			End Get
		End Property

		Private _Container As IFieldValueComponentContainer
		Protected Property Container() As IFieldValueComponentContainer
			Get
				Return _Container
			End Get
			Set(ByVal Value As IFieldValueComponentContainer)
				_Container = Value
			End Set
		End Property

		Private _Column As BaseColumn
		Protected Property Column() As BaseColumn
			Get
				Return _Column
			End Get
			Set(ByVal Value As BaseColumn)
				_Column = Value
			End Set
		End Property

		Private _ResetInitialValueOnLoad As Boolean = True
		<Bindable(True), Category("Behavior"), DefaultValue("True")> _
		Public Property ResetInitialValueOnLoad() As Boolean
			Get
				Return _ResetInitialValueOnLoad
			End Get
			Set(ByVal Value As Boolean)
				_ResetInitialValueOnLoad = Value
			End Set
		End Property

		Private _OnlySaveIfChanged As Boolean = True
		<Bindable(True), Category("Behavior"), DefaultValue("True")> _
		Public Property OnlySaveIfChanged() As Boolean
			Get
				Return _OnlySaveIfChanged
			End Get
			Set(ByVal Value As Boolean)
				_OnlySaveIfChanged = Value
			End Set
		End Property

		Protected Overridable Sub OnPreSetUIData(ByVal e As System.ComponentModel.CancelEventArgs)
			Dim componentContainer As IFieldValueComponentContainer = Me.GetContainer()
			If Not IsNothing(componentContainer) Then
				componentContainer.PreSetUIDataEventHandler(Me, e)
			End If

			RaiseEvent PreSetUIData(Me, e)
		End Sub

		Protected Overridable Sub OnPostSetUIData(ByVal e As System.EventArgs)
			Dim componentContainer As IFieldValueComponentContainer = Me.GetContainer()
			If Not IsNothing(componentContainer) Then
				componentContainer.PostSetUIDataEventHandler(Me, e)
			End If

			RaiseEvent PostSetUIData(Me, e)
		End Sub

		Protected Overridable Sub OnPreGetUIData(ByVal e As System.ComponentModel.CancelEventArgs)
			Dim componentContainer As IFieldValueComponentContainer = Me.GetContainer()
			If Not IsNothing(componentContainer) Then
				componentContainer.PreGetUIDataEventHandler(Me, e)
			End If

			RaiseEvent PreGetUIData(Me, e)

			' This check runs after all handlers, so a handler cannot force a save of an unchanged
			' value when OnlySaveIfChanged is set and the container reports that data exists; it
			' can only add a cancellation.
			If Me.OnlySaveIfChanged AndAlso DirectCast(Me, ITracksInitialValue).IsInitialValueCurrentValue() AndAlso Not IsNothing(componentContainer) AndAlso componentContainer.IsDataExists() Then
				e.Cancel = True
			End If
		End Sub

		Protected Overridable Sub OnPostGetUIData(ByVal e As System.EventArgs)
			Dim componentContainer As IFieldValueComponentContainer = Me.GetContainer()
			If Not IsNothing(componentContainer) Then
				componentContainer.PostGetUIDataEventHandler(Me, e)
			End If

			RaiseEvent PostGetUIData(Me, e)
		End Sub

		Public Sub OnLoadData()
			If DirectCast(Me, IFieldValueComponent).LoadData Then
				Dim e As New System.ComponentModel.CancelEventArgs
				Me.OnPreSetUIData(e)

				If Not e.Cancel Then
					Dim componentContainer As IFieldValueComponentContainer = Me.GetContainer()
					If Not IsNothing(componentContainer) Then
						componentContainer.InitializeFieldControl(Me)
					End If
					' Resetting after the container has filled the control makes the loaded text
					' the baseline that OnPreGetUIData compares against later.
					If Me.ResetInitialValueOnLoad Then
						DirectCast(Me, ITracksInitialValue).ResetInitialValue()
					End If

					Me.OnPostSetUIData(EventArgs.Empty)
				End If
			End If
		End Sub

		Public Sub UpdateData() Implements IFieldValueComponent.UpdateData
			If DirectCast(Me, IFieldValueComponent).SaveData Then
				Dim e As New System.ComponentModel.CancelEventArgs
				Me.OnPreGetUIData(e)

				If Not e.Cancel Then
					Dim componentContainer As IFieldValueComponentContainer = Me.GetContainer()
					If Not IsNothing(componentContainer) Then
						componentContainer.UpdateData(Me)
					End If

					Me.OnPostGetUIData(EventArgs.Empty)
				End If
			End If
		End Sub

		Public Function GetContainer() As IFieldValueComponentContainer Implements IFieldValueComponent.GetContainer
			' The container is looked up once and cached; OnDataBinding clears the cache so that a
			' rebind finds it again.
			If IsNothing(Me.Container) Then
				Me.Container = MiscUtils.GetFieldValueComponentContainer(Me)
			End If

			Return Me.Container
		End Function

		Public Function GetField() As BaseColumn Implements IFieldValueComponent.GetField
			' The column is cached only once it has been resolved, so the lookup is tried again
			' while it is still Nothing.
			If IsNothing(Me.Column) Then
				Dim componentContainer As IFieldValueComponentContainer = Me.GetContainer()
				If Not IsNothing(componentContainer) Then
					Me.Column = componentContainer.GetField(Me)
				End If
			End If

			Return Me.Column
		End Function

		<System.Obsolete("This method will be removed from future versions. Use the GetFieldValue method instead.")> _
		Public Function GetValue() As String Implements IFieldValueComponent.GetValue
			Dim value As String
			' TextFormat is removed only when both it and Text are non-empty, and the unformat
			' must yield exactly one value; for any other count it throws a message containing
			' both strings.
			If Len(Me.TextFormat) > 0 AndAlso Len(Me.Text) > 0 Then
				Dim values() As Object = StringUtils.Unformat(Me.TextFormat, Me.Text)
				If values.Length = 1 Then
					value = CType(values(0), String)
				Else
					Throw New Exception(Resources.RU.GetErrMsg_InvalidValueForFormattedFvc(Me.Text, Me.TextFormat))
				End If
			Else
				value = Me.Text
			End If

			' Decoding reverses the HtmlEncode that SetValue applies, so the caller gets the raw
			' value.
			If Me.HtmlEncodeValue Then
				value = HttpUtility.HtmlDecode(value)
			End If

			Return value
		End Function

		<System.Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.")> _
		Public Sub SetValue(ByVal value As String) Implements IFieldValueComponent.SetValue
			value = FormatValue(value)

			If Me.HtmlEncodeValue Then
				value = HttpUtility.HtmlEncode(value)
			End If

			' An empty value skips TextFormat, so an empty field renders as nothing instead of the
			' format's surrounding markup.
			If Len(Me.TextFormat) > 0 AndAlso Len(value) > 0 Then
				Me.Text = String.Format(Me.TextFormat, value)
			Else
				Me.Text = value
			End If
		End Sub

		Public Function GetFieldValue() As ColumnValue Implements IFieldValueComponent.GetFieldValue
			Try
				Dim value As ColumnValue
				Dim textValue As String
				If Len(Me.TextFormat) > 0 AndAlso Len(Me.Text) > 0 Then
					' Same unformat and decode steps as GetValue, but any exception here,
					' including one from a missing column, ends in the Catch and the method
					' returns Nothing.
					Dim values() As Object = StringUtils.Unformat(Me.TextFormat, Me.Text)
					If values.Length = 1 Then
						textValue = CType(values(0), String)
					Else
						Throw New Exception(Resources.RU.GetErrMsg_InvalidValueForFormattedFvc(Me.Text, Me.TextFormat))
					End If
				Else
					textValue = Me.Text
				End If

				If Me.HtmlEncodeValue Then
					textValue = HttpUtility.HtmlDecode(textValue)
				End If

				Dim c As BaseColumn = Me.GetField()
				' The parse format matches the branch SetFieldValue uses to write the text, so the
				' text is read back the same way it was produced. For example, with DataFormat
				' empty, SaveData True and OnlySaveIfChanged False, both methods use the column's
				' DisplayFormat.
				If Len(Me.DataFormat) > 0 Then
					value = c.ParseValue(textValue, Me.DataFormat)
				Else
					If Me.SaveData AndAlso Not OnlySaveIfChanged Then
						value = c.ParseValue(textValue, c.DisplayFormat)
					Else
						value = c.ParseValue(textValue, c.ToDisplayStringFormat)
					End If
				End If

				Return value
			Catch err As Exception
			End Try

			Return Nothing
		End Function

		Public Sub SetFieldValue(ByVal value As ColumnValue) Implements IFieldValueComponent.SetFieldValue
			If IsNothing(value) Then
				Throw New ArgumentNullException("value")
			End If

			Dim fieldColumn As BaseColumn = Me.GetField()
			Dim textValue As String
			' Without a resolvable column, the value's own ToString is shown unformatted.
			If IsNothing(fieldColumn) Then
				textValue = value.ToString()
			Else
				If Len(Me.DataFormat) > 0 Then
					textValue = fieldColumn.FormatValue(value, Me.DataFormat)
				Else
					If Me.SaveData AndAlso Not OnlySaveIfChanged Then
						textValue = fieldColumn.FormatValue(value, fieldColumn.DisplayFormat)
					Else
						textValue = fieldColumn.ToDisplayString(value)
					End If
				End If
			End If

			' Encoding happens before TextFormat is applied, so markup in the format stays live.
			' For example, TextFormat "<b>{0}</b>" with value "a&b" gives "<b>a&amp;b</b>".
			If Me.HtmlEncodeValue Then
				textValue = HttpUtility.HtmlEncode(textValue)
			End If

			If Len(Me.TextFormat) > 0 AndAlso Len(textValue) > 0 Then
				textValue = String.Format(Me.TextFormat, textValue)
			End If
			Me.Text = textValue
		End Sub

		Protected Overridable Function FormatValue(ByVal value As String) As String
			' Only a non-saving control normalizes text by parsing it and rendering its display
			' string; editable controls keep the given string unchanged.
			If Not Me.SaveData Then
				' Return the value obtained from the database
				Dim fieldColumn As BaseColumn = Me.GetField()
				If Not IsNothing(fieldColumn) Then
					Return fieldColumn.ToDisplayString(fieldColumn.ParseValue(value))
				End If
			End If

			Return value
		End Function

		Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)
			' Clearing both caches before binding makes a control that is reused, for example in a
			' repeated row, resolve the container and column for its current binding context.
			Me.Container = Nothing
			Me.Column = Nothing

			MyBase.OnDataBinding(e)

			' Loading runs after the base call, so the container initializes the control after the
			' base data binding.
			Me.OnLoadData()
		End Sub

		Protected Overrides Sub LoadViewState(ByVal savedState As Object)
			MyBase.LoadViewState(savedState)

			' Keys and defaults must match those in SaveViewState. The fields are assigned
			' directly, so the Field setter's column-cache reset is skipped here.
			_Field = ViewStateUtils.GetString(Me.ViewState, "Field", Nothing)
			_DataFormat = ViewStateUtils.GetString(Me.ViewState, "DataFormat", "")
			_ResetInitialValueOnLoad = ViewStateUtils.GetBoolean(Me.ViewState, "ResetInitialValueOnLoad", True)
			_OnlySaveIfChanged = ViewStateUtils.GetBoolean(Me.ViewState, "OnlySaveIfChanged", True)
			_LoadData = ViewStateUtils.GetBoolean(Me.ViewState, "LoadData", True)
			_SaveData = ViewStateUtils.GetBoolean(Me.ViewState, "SaveData", False)
			_TextFormat = ViewStateUtils.GetString(Me.ViewState, "TextFormat", "")
			_HtmlEncodeValue = ViewStateUtils.GetBoolean(Me.ViewState, "HtmlEncodeValue", True)
		End Sub

		Protected Overrides Function SaveViewState() As Object
			' Entries are written into ViewState before the base call, so the state returned by
			' MyBase.SaveViewState includes them.
			ViewStateUtils.SaveItem(Me.ViewState, "Field", _Field, CType(Nothing, String))
			ViewStateUtils.SaveItem(Me.ViewState, "DataFormat", _DataFormat, "")
			ViewStateUtils.SaveItem(Me.ViewState, "ResetInitialValueOnLoad", _ResetInitialValueOnLoad, True)
			ViewStateUtils.SaveItem(Me.ViewState, "OnlySaveIfChanged", _OnlySaveIfChanged, True)
			ViewStateUtils.SaveItem(Me.ViewState, "LoadData", _LoadData, True)
			ViewStateUtils.SaveItem(Me.ViewState, "SaveData", _SaveData, False)
			ViewStateUtils.SaveItem(Me.ViewState, "TextFormat", _TextFormat, "")
			ViewStateUtils.SaveItem(Me.ViewState, "HtmlEncodeValue", _HtmlEncodeValue, True)

			Return MyBase.SaveViewState()
		End Function

#End Region

	End Class

End Namespace
