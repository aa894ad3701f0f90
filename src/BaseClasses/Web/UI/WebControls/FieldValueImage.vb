' An ASP.NET image control that shows one record field as an image URL and reads that value back
' from the URL. Data binding clears the cached container and column, then OnLoadData raises the
' pre and post events around the container's InitializeFieldControl. The container and column are
' resolved lazily, cached, and shared by every value method. SetFieldValue turns a ColumnValue
' into text, may substitute it into ImageUrlFormat, and assigns ImageUrl. GetFieldValue reverses
' those steps by unformatting and parsing.
Imports System.ComponentModel
Imports BaseClasses.Resources

Namespace BaseClasses.Web.UI.WebControls
	
	<System.Web.UI.ToolboxData("<{0}:FieldValueImage runat=server></{0}:FieldValueImage>")> _
	<DefaultProperty("Text")> _
	Public Class FieldValueImage
		Inherits Image
		Implements IFieldValueComponent

		#Region "Events"
		
		Public Event PreSetUIData As ILoadsData.PreSetUIDataEventHandler Implements ILoadsData.PreSetUIData
		Public Event PostSetUIData As ILoadsData.PostSetUIDataEventHandler Implements ILoadsData.PostSetUIData
		Public Event PreGetUIData As ILoadsData.PreGetUIDataEventHandler Implements ILoadsData.PreGetUIData
		Public Event PostGetUIData As ILoadsData.PostGetUIDataEventHandler Implements ILoadsData.PostGetUIData
			
		#End Region

		#Region "Constructors"
		
		Public Sub New()
			MyBase.New
		End Sub
		
		#End Region 
										
		#Region "Properties"
		
		''' <summary>
		''' Mirrors SaveData inverted. Setting ReadOnly to False passes True to the SaveData setter,
		''' which throws, so only True can be assigned here.
		''' </summary>
		Public Property [ReadOnly]() As System.Boolean
			
			Get
				Return Not Me.SaveData
			End Get
			
			Set(ByVal Value As System.Boolean)
				Me.SaveData = Not (Value)
			End Set
		End Property
		
		<Bindable(True), _
		DefaultValue("True"), _
		Category("Behavior")> Public Property LoadData() As Boolean Implements IFieldValueComponent.LoadData
		
			Get
				Return _LoadData
			End Get
			
			Set(ByVal Value As Boolean)
					_LoadData = Value
			End Set
			
		End Property
		''' <summary>
		''' Defaults to True, so OnLoadData runs on every data bind unless it is switched off.
		''' </summary>
		Private _LoadData As Boolean = True
			
		<Bindable(True), _
		DefaultValue("False"), _
		Category("Behavior")> Public Property SaveData() As Boolean Implements IFieldValueComponent.SaveData
		
			Get
				Return _SaveData
			End Get

			Set(ByVal Value As Boolean)
				' Only False is accepted; True raises ArgumentOutOfRangeException carrying a
				' resource message.
				If (Value = True) Then
					Throw New System.ArgumentOutOfRangeException("Value", Value, RU.GetErrMsg(RU.ErrRes.MustBeFalse))
				End If
				_SaveData = Value
			End Set
	
		End Property
		Private _SaveData As Boolean = False
		
		<Bindable(True), _
		DefaultValue(""), _
		Category("Behavior")> Public Property Field() As String Implements IFieldValueComponent.Field
		
			Get
				Return _Field
			End Get
			
			Set(ByVal Value As String)
				' Assigning the same name keeps the cached column. A new name clears it so the
				' next GetField asks the container again.
				If _Field = Value Then Return
				_Field = Value
				Me.Column = Nothing
			End Set
			
		End Property
		Dim _Field As String
		
		<Bindable(True), _
		DefaultValue(""), _
		Category("Appearance")>  Public Property DataFormat() As String Implements IFieldValueComponent.DataFormat
		
			Get
				Return _DataFormat
			End Get
			
			Set(ByVal Value As String)
				' Nothing is stored as "", so the Len checks and the view-state default of ""
				' treat both alike.
				If IsNothing(Value) Then
					Value = ""
				End If
				_DataFormat = Value
			End Set
			
		End Property
		Private _DataFormat As String = ""
		
		''' <summary>
		''' Composite format string with one {0} slot; for example "~/img/{0}.png" with value "42"
		''' gives ImageUrl "~/img/42.png".
		''' </summary>
		<Bindable(True), _
		DefaultValue(""), _
		Category("Appearance")> Public Property ImageUrlFormat() As String
		
			Get
				Return _ImageUrlFormat
			End Get
				
			Set(ByVal Value As String)
				_ImageUrlFormat = Value
			End Set
		
		End Property
		Private _ImageUrlFormat As String = ""
		
		#End Region 

		#Region "Event Handlers"
		
		''' <summary>
		''' The container's handler runs before this control's own subscribers. Both get the same
		''' CancelEventArgs, so either can set Cancel, and OnLoadData checks it after this returns.
		''' </summary>
		Protected Overridable Sub OnPreSetUIData(ByVal e As System.ComponentModel.CancelEventArgs)
		
			Dim Parent As IFieldValueComponentContainer = Me.GetContainer()
			If (Not IsNothing(Parent)) Then
				Parent.PreSetUIDataEventHandler (Me, e)
			End If
			
			RaiseEvent PreSetUIData(Me, e)
			
		End Sub
		
		''' <summary>
		''' Same order as the pre event: container first, then this control's subscribers.
		''' </summary>
		Protected Overridable Sub OnPostSetUIData(ByVal e As EventArgs)
		
			Dim Parent As IFieldValueComponentContainer = Me.GetContainer()
			If (Not IsNothing(Parent)) Then
				Parent.PostSetUIDataEventHandler (Me, e)
			End If
			
			RaiseEvent PostSetUIData(Me, e)
			
		End Sub
		
		''' <summary>
		''' Shares its CancelEventArgs with UpdateData, which stops if Cancel is set here.
		''' </summary>
		Protected Overridable Sub OnPreGetUIData(ByVal e As System.ComponentModel.CancelEventArgs)
		
			Dim Parent As IFieldValueComponentContainer = Me.GetContainer()
			If (Not IsNothing(Parent)) Then
				Parent.PreGetUIDataEventHandler (Me, e)
			End If
			
			RaiseEvent PreGetUIData(Me, e)
			
		End Sub
		
		''' <summary>
		''' Raised only after the container's UpdateData call has returned.
		''' </summary>
		Protected Overridable Sub OnPostGetUIData(ByVal e As EventArgs)
		
			Dim Parent As IFieldValueComponentContainer = Me.GetContainer()
			If (Not IsNothing(Parent)) Then
				Parent.PostGetUIDataEventHandler (Me, e)
			End If
			
			RaiseEvent PostGetUIData(Me, e)
			
		End Sub	
		
		#End Region 

		#Region "Methods"
		
		' Called when the data should be loaded from the container record to the UI control.
		Public Sub OnLoadData()
		
			' Read through the interface, which maps to the same LoadData property.
			If Not (CType(Me,IFieldValueComponent).LoadData) Then
				Return
			End If

			Dim e As New System.ComponentModel.CancelEventArgs()
			' A cancel here skips both InitializeFieldControl and the post event.
			Me.OnPreSetUIData(e)
			If (e.Cancel) Then
				Return
			End If
			
			Dim Parent As IFieldValueComponentContainer = Me.GetContainer()
			If (Not IsNothing(Parent)) Then				
				' The container performs the actual load. With no container nothing is loaded, but
				' the post event is still raised.
				Parent.InitializeFieldControl(Me)
			End If
			
			Me.OnPostSetUIData(EventArgs.Empty)

		End Sub
		
		' Called when the data should be updated from the UI control to the container record.		
		Public Sub UpdateData() Implements IDataUpdater.UpdateData

			' Gated on SaveData, whose setter admits only False.
			If Not (CType(Me,IFieldValueComponent).SaveData) Then
				Return
			End If
			
			Dim e As New System.ComponentModel.CancelEventArgs()
			Me.OnPreGetUIData(e)
			If (e.Cancel) Then
				Return
			End If
			
			Dim Parent As IFieldValueComponentContainer = Me.GetContainer()
			If (Not IsNothing(Parent)) Then
				' The container pulls the value out of this control, typically through
				' GetFieldValue.
				Parent.UpdateData(Me)
			End If
			
			Me.OnPostGetUIData(EventArgs.Empty)
			
		End Sub
		
		Public Function GetContainer() As IFieldValueComponentContainer Implements IFieldValueComponent.GetContainer
			' Lazily cached. OnDataBinding resets it so a rebind finds the current container.
			If (IsNothing(Container)) Then
				Container = Utils.MiscUtils.GetFieldValueComponentContainer(Me)
			End If

			Return Container
		End Function
		
		Public Overridable ReadOnly Property BindingHierarchyParent() As System.Web.UI.Control Implements IDataBoundComponent.BindingHierarchyParent
			
			Get
				' CType returns Nothing when there is no container, and throws
				' InvalidCastException if the container is not a Control.
				Return CType(Me.GetContainer(), System.Web.UI.Control)
			End Get
			
		End Property		
		
		'Obtains the column used by this control.
		Public Function GetField() As BaseClasses.Data.BaseColumn Implements IFieldSource.GetField
			' While no container is found, Column stays Nothing and the lookup is retried on the
			' next call.
			If (IsNothing(Column)) Then
				Dim Parent As IFieldValueComponentContainer = Me.GetContainer()
				If (Not IsNothing(Parent)) Then
					Column = Parent.GetField(Me)
				End If
			End If
			Return Column
		End Function
		
		<Obsolete("This method will be removed from future versions. Use the GetFieldValue method instead.")> _
		Public Function GetValue() As String Implements IFieldValueComponent.GetValue
			' Unformat must yield exactly one value for the {0} slot; any other count throws. With
			' no format or no URL, the raw URL is returned.
			If (Len(Me.ImageUrlFormat) > 0 AndAlso Len(Me.ImageUrl) > 0) Then
				Dim temp() As Object = Utils.StringUtils.Unformat(Me.ImageUrlFormat, Me.ImageUrl)
				If (temp.Length = 1) Then
					Return CType(temp(0), String)
				Else
					Throw New Exception(RU.GetErrMsg_InvalidValueForFormattedFvc(Me.ImageUrl, Me.ImageUrlFormat))
				End If
			End If
			Return Me.ImageUrl
		End Function
		
		<Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.")> _
		Public Sub SetValue(ByVal value As String) Implements IFieldValueComponent.SetValue
			' FormatValue may swap the text for a record ID or foreign-key value before the URL is
			' built.
			value = Me.FormatValue(value)
			If (Len(Me.ImageUrlFormat) > 0 AndAlso Len(value) > 0) Then
				Me.ImageUrl = String.Format(Me.ImageUrlFormat, value)
			Else
				Me.ImageUrl = value
			End If
				
			' Unlike SetFieldValue, this fallback checks only UrlValidator and never looks on
			' disk.
			If (Len(AlternateText) < 1 AndAlso UrlValidator.IsValidValue(Me.ImageUrl, Nothing) = False) Then
				Me.AlternateText = Me.ImageUrl
			End If
		End Sub
		
		'
		'Obtains the value for the column used by this control.  Applies DataFormat and ImageUrlFormat,
		'if specified, otherwise it uses SaveData to 
		'determine whether to use the default display format for the column or the default model format.
		'
		Public Function GetFieldValue() As BaseClasses.Data.ColumnValue Implements IFieldValueComponent.GetFieldValue
			Dim temp As String

			Try				
				' Same unformatting as GetValue, but failures end in the Catch below instead of
				' reaching the caller.
				If (Len(Me.ImageUrlFormat) > 0 AndAlso Len(Me.ImageUrl) > 0) Then
					Dim temp2() As Object = Utils.StringUtils.Unformat(Me.ImageUrlFormat, Me.ImageUrl)
					If (temp2.Length = 1) Then
						temp = CType(temp2(0), String)
					Else
						Throw New Exception(RU.GetErrMsg_InvalidValueForFormattedFvc(Me.ImageUrl, Me.ImageUrlFormat))
					End If
				Else
					temp = Me.ImageUrl
				End If

				' With no container, col is Nothing, so ParseValue throws and the method returns
				' Nothing.
				Dim col As BaseClasses.Data.BaseColumn = Me.GetField()
				Dim cv As BaseClasses.Data.ColumnValue

				If (Len(Me.DataFormat) > 0) Then
					cv = col.ParseValue(temp, Me.DataFormat)
				Else
					' These branches match the format choices in SetFieldValue, so text written
					' there parses back here.
					If (Me.SaveData) Then
						cv = col.ParseValue(temp, col.DisplayFormat)
					Else
						cv = col.ParseValue(temp, col.ToDisplayStringFormat)
					End If
				End If
				
				Return cv
			Catch ex As Exception
				' Parsing the UI value of the control (in the form of a string) has 
				' failed because of some invalid value, so return null.
			End Try
			' Reached only when parsing or unformatting threw.
			Return Nothing
		End Function
		
		'
		'Sets the value for the column used by this control.  If there is an 
		'ImageUrlFormat, then it assumes that the value only contains a value for the "column value" portion,
		'and it DataFormat, if specified, or
		'SaveData, otherwise, to use to format the specfied 
		'ColumnValue object into its string form.  It then sets the ImageUrl on this control from the ImageUrlFormat and
		'the formatted value.
		'
		Public Sub SetFieldValue(ByVal value As BaseClasses.Data.ColumnValue) Implements IFieldValueComponent.SetFieldValue
			' A Nothing value is rejected before any formatting.
			If (IsNothing(value)) Then
				Throw New ArgumentNullException("value")
			End If
		
			Dim col As BaseClasses.Data.BaseColumn = Me.GetField()
			Dim temp As String
			If (IsNothing(col)) Then
				' Without a column, the value's ToString is used unformatted.
				temp = value.ToString
			Else
				If (Len(Me.DataFormat) > 0) Then
					temp = col.FormatValue(value, Me.DataFormat)
				Else
					If (Me.SaveData) Then
						temp = col.FormatValue(value, col.DisplayFormat)
					Else
						temp = col.ToDisplayString(value)
					End If
				End If
			End If
			' Runs after column formatting, so binary and foreign-key fields can still replace the
			' text.
			temp = Me.FormatValue(temp)
			' Empty text skips the template, so ImageUrl becomes "" rather than a URL with an
			' empty slot.
			If (Len(Me.ImageUrlFormat) > 0 AndAlso Len(temp) > 0) Then
				temp = String.Format(Me.ImageUrlFormat, temp)
			End If
			Me.ImageUrl = temp
			
			' The alternate text gets the URL only when the author left it empty and the URL fails
			' the checks in IsValidImageUrl.
			If (Len(AlternateText) < 1 AndAlso IsValidImageUrl(Me.ImageUrl) = False) Then
				Me.AlternateText = Me.ImageUrl
			End If
		End Sub
		
		Private Function IsValidImageUrl(ByVal url As String) As Boolean

			' Empty URLs always count as invalid.
			If (Len(url) < 1) Then
				Return False
			End If

			' Only the relative prefixes are checked on disk. Any other URL goes to UrlValidator.
			If (Utils.StringUtils.StartsWithAny(url, ".\", "..\", "~\", "./", "../", "~/")) Then
				' relative link								
				Dim qPos As Integer = url.IndexOf("?"c)
				' The query string is removed before MapPath, so "~/img/a.png?v=2" is mapped as
				' "~/img/a.png".
				Dim newUrl As String
				If (qPos < 0) Then
					newUrl = Page.MapPath(url)
				Else
					newUrl = Page.MapPath(url.Substring(0, qPos))
				End If
				' A relative URL is valid only if the mapped file exists on the server.
				If (System.IO.File.Exists(newUrl) = False) Then
					Return False
				End If
			Else						
				If (UrlValidator.IsValidValue(url, Nothing) = False) Then
					Return False ' not really an image URL
				End If
			End If
			Return True
		End Function

		''' <summary>
		''' For non-empty text, a binary column yields the record's primary-key ID and a
		''' non-composite foreign-key column yields the record's foreign-key value. Otherwise the
		''' text passes through. Both branches need a container that implements IRecordSource and,
		''' for binary columns, a record that implements IPrimaryKeyRecord; otherwise CType throws.
		''' </summary>
		Protected Overridable Function FormatValue(ByVal value As String) As String
			If (Len(value) > 0) Then
				Dim fld As Data.BaseColumn = Me.GetField()
				If (Not IsNothing(fld) AndAlso fld.IsColumnValueTypeBinary()) Then
					' The record is fetched from the container on every call; nothing here caches
					' it.
					Dim rd As IRecord = CType(Me.GetContainer(), IRecordSource).GetRecordData(False)
					Return CType(rd, IPrimaryKeyRecord).GetID().ToString()
				ElseIf (Not IsNothing(fld) AndAlso fld.IsNonCompositeForeignKeyElement()) Then				
					Dim rd As IRecord = CType(Me.GetContainer(), IRecordSource).GetRecordData(False)				
					' Finds the foreign key that this column belongs to in the record's table
					' definition.
					Dim fk As Data.ForeignKey = rd.TableAccess.TableDefinition.GetForeignKey(fld)
					Return rd.GetValue(fk).ToString()
				End If
			End If
			Return value
		End Function

		''' <summary>
		''' Clears both caches before binding, so a control reused under a new container or field
		''' resolves them again.
		''' </summary>
		Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)
			' Reset cached values
			Me.Container = Nothing
			Me.Column = Nothing		
			MyBase.OnDataBinding(e)
			' Loading happens after the base OnDataBinding, so DataBinding handlers run before the
			' value is set.
			Me.OnLoadData()
		End Sub
		
		Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
			' With neither a URL nor alternate text, no tag is written at all.
			If (Len(Me.ImageUrl) < 1 AndAlso Len(Me.AlternateText) < 1) Then
				' No value, so don't render anything
				Return
			End If
			MyBase.Render(writer)
		End Sub
		
		Protected Overrides Sub LoadViewState(ByVal savedState As Object)
			
			MyBase.LoadViewState(savedState)
			
			' Runs after the base restores ViewState. Each key and default must match the SaveItem
			' call in SaveViewState; note that Field defaults to Nothing, not "".
			_Field = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(Me.ViewState, "Field", Nothing)
			_DataFormat = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(Me.ViewState, "DataFormat", "")
			_ImageUrlFormat = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(Me.ViewState, "ImageUrlFormat", "")
			_LoadData = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetBoolean(Me.ViewState, "LoadData", True)
			_SaveData = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetBoolean(Me.ViewState, "SaveData", False)
			
		End Sub
		
		Protected Overrides Function SaveViewState() As Object

			' These items go into ViewState before MyBase.SaveViewState serialises it, so they are
			' included in the saved state.
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "Field", _Field, Nothing)
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "DataFormat", _DataFormat, "")
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "ImageUrlFormat", _ImageUrlFormat, "")
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "LoadData", _LoadData, True)
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "SaveData", _SaveData, False)
			
			Return MyBase.SaveViewState()
		End Function
		
		#End Region		

		''' <summary>
		''' Cache for GetContainer; cleared in OnDataBinding.
		''' </summary>
		Protected Property Container() As IFieldValueComponentContainer
			Get
				Return _Container
			End Get
			Set(ByVal Value As IFieldValueComponentContainer)
				_Container = Value
			End Set
		End Property
		Private _Container As IFieldValueComponentContainer
	
		''' <summary>
		''' Cache for GetField; cleared in OnDataBinding and when Field changes.
		''' </summary>
		Protected Property Column() As BaseClasses.Data.BaseColumn
			Get
				Return _Column
			End Get
			Set(ByVal Value As BaseClasses.Data.BaseColumn)
				_Column = Value
			End Set
		End Property
		Private _Column As BaseClasses.Data.BaseColumn

	End Class
	

End Namespace
