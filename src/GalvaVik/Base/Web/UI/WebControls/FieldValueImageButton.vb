' Shows one data field as an image by turning the field value into the button's ImageUrl, and can
' read the value back out of that URL. Data binding clears the cached container and column, then
' OnLoadData raises the loading events and asks the container to initialize the control. The
' container normally fills it through SetFieldValue. On that path the column formats the value,
' FormatValue may swap it for a record ID or foreign-key value, and ImageUrlFormat wraps it.
' GetFieldValue runs the same steps backwards, and UpdateData hands the control to the container's
' UpdateData when SaveData is set.
#Region "Imports statements"

Option Strict On
Option Explicit On

Imports GalvaVik.Base
Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Utils
Imports GalvaVik.Base.Resources

Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml.XPath
Imports System.Xml.Xsl

#End Region

Namespace GalvaVik.Base.Web.UI.WebControls

	<DefaultProperty("Text"), ToolboxData("<{0}:FieldValueImageButton runat=server></{0}:FieldValueImageButton>")> _
	Public Class FieldValueImageButton
	  Inherits ImageButton
  	  Implements IFieldValueComponent
	
#Region " Events "

	  Public Event SavedData(ByVal sender As Object, ByVal e As EventArgs) Implements ISavesData.SavedData
	  Public Event SavingData(ByVal sender As Object, ByVal e As CancelEventArgs) Implements ISavesData.SavingData
	  Public Event LoadedData(ByVal sender As Object, ByVal e As EventArgs) Implements ILoadsData.LoadedData
	  Public Event LoadingData(ByVal sender As Object, ByVal e As CancelEventArgs) Implements ILoadsData.LoadingData

#End Region

#Region " Properties "

		''' <summary>
		''' ReadOnly is the inverse of SaveData, so setting ReadOnly to False passes True to the
		''' SaveData setter, which throws.
		''' </summary>
		Public Property [ReadOnly]() As Boolean Implements IFieldValueComponent.[ReadOnly]
			Get
				Return Not SaveData
			End Get
			Set(ByVal Value As Boolean)
				SaveData = Not Value
			End Set
		End Property

		Private _LoadData As Boolean = True
		Public Property LoadData() As Boolean Implements IFieldValueComponent.LoadData
			Get
				Return _LoadData
			End Get
			Set(ByVal Value As Boolean)
				_LoadData = Value
			End Set
		End Property

		''' <summary>
		''' The setter accepts only False and throws ArgumentOutOfRangeException for True.
		''' LoadViewState writes the backing field directly and skips this check.
		''' </summary>
		Private _SaveData As Boolean = false
		Public Property SaveData() As Boolean Implements IFieldValueComponent.SaveData
			Get
				Return _SaveData
			End Get
			Set(ByVal Value As Boolean)
				If Value Then
					Throw New System.ArgumentOutOfRangeException("Value", Value, RU.GetErrMsg(RU.ErrRes.MustBeFalse))
				End If
				_SaveData = Value
			End Set
		End Property

		Private _Field As String
		Public Property Field() As String Implements IFieldValueComponent.Field
			Get
				Return _Field
			End Get
			Set(ByVal value As String)
				' A new field name drops the cached Column so that GetField resolves it again from
				' the container. Assigning the same name keeps the cache.
				If _Field <> value Then
					_Field = value
					Column = Nothing
				End IF
			End Set
		End Property

		Private _DataFormat As String = ""
		Public Property DataFormat() As String Implements IFieldValueComponent.DataFormat
    		Get
      			Return _DataFormat
    		End Get
    		Set(ByVal value As String)
      			' Nothing is stored as an empty string, so the Len checks elsewhere treat both the
      			' same way.
      			If IsNothing(value) Then value = ""
      			_DataFormat = value
    		End Set
  		End Property

		Private _ImageUrlFormat As String = ""
		''' <summary>
		''' Composite format with one {0} placeholder. For example, "~/img/{0}.png" with value "42"
		''' gives ImageUrl "~/img/42.png", and GetFieldValue unformats it back to "42".
		''' </summary>
		<Bindable(True), Category("Appearance"), DefaultValue("")> Public Property ImageUrlFormat() As String
			Get
				Return _ImageUrlFormat
			End Get
			Set(ByVal Value As String)
				_ImageUrlFormat = Value
			End Set
		End Property


		''' <summary>
		''' Cache filled lazily by GetContainer and cleared in OnDataBinding.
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
		''' Cache filled lazily by GetField and cleared in OnDataBinding or when Field changes.
		''' </summary>
		Private _Column As Data.BaseColumn
		Protected Property Column() As Data.BaseColumn
			Get
				Return _Column
			End Get
			Set(ByVal Value As Data.BaseColumn)
				_Column = Value
			End Set
		End Property

#End Region

#Region " Methods "

  	  ''' <summary>
  	  ''' The container's handler runs before the control's own event, and both receive the same
  	  ''' CancelEventArgs, so either one can set Cancel. The other three On* methods follow the same
  	  ''' order.
  	  ''' </summary>
  	  Protected Overridable Sub OnLoadingData(ByVal e As System.ComponentModel.CancelEventArgs)
    		Dim componentContainer As IFieldValueComponentContainer = GetContainer()
    		If Not IsNothing(componentContainer) Then
      			componentContainer.LoadingDataEventHandler(Me, e)
    		End If
    		RaiseEvent LoadingData(Me, e)
  	  End Sub
  
  	  Protected Overridable Sub OnLoadedData(ByVal e As System.EventArgs)
    		Dim componentContainer As IFieldValueComponentContainer = GetContainer()
    		If Not IsNothing(componentContainer) Then
      			componentContainer.LoadedDataEventHandler(Me, e)
    		End If
    		RaiseEvent LoadedData(Me, e)
  	  End Sub
  
  	  Protected Overridable Sub OnSavingData(ByVal e As System.ComponentModel.CancelEventArgs)
    		Dim componentContainer As IFieldValueComponentContainer = GetContainer()
    		If Not IsNothing(componentContainer) Then
      			componentContainer.SavingDataEventHandler(Me, e)
    		End If
    		RaiseEvent SavingData(Me, e)
  	  End Sub
  
  	  Protected Overridable Sub OnSavedData(ByVal e As System.EventArgs)
    		Dim componentContainer As IFieldValueComponentContainer = GetContainer()
    		If Not IsNothing(componentContainer) Then
      			componentContainer.SavedDataEventHandler(Me, e)
    		End If
    		RaiseEvent SavedData(Me, e)
  	  End Sub
  
	  ''' <summary>
	  ''' Runs only when LoadData is True. If loading is cancelled, neither InitializeFieldControl
	  ''' nor LoadedData happens. Without a container, LoadedData is still raised.
	  ''' </summary>
	  Public Sub OnLoadData()
    		If LoadData Then
      			Dim e As New System.ComponentModel.CancelEventArgs()
      			OnLoadingData(e)
      			If Not e.Cancel Then
        				Dim componentContainer As IFieldValueComponentContainer = GetContainer()
        				If Not IsNothing(componentContainer) Then
          					componentContainer.InitializeFieldControl(Me)
        				End If
        				OnLoadedData(EventArgs.Empty)
      			End If
    		End If
	  End Sub
	
	  ''' <summary>
	  ''' Mirrors OnLoadData for saving, but is gated on SaveData. A cancelled SavingData skips both
	  ''' the container's UpdateData and SavedData.
	  ''' </summary>
	  Public Sub UpdateData() Implements IDataUpdater.UpdateData
    		If SaveData Then
      			Dim e As New System.ComponentModel.CancelEventArgs()
      			OnSavingData(e)
      			If Not e.Cancel Then
        				Dim componentContainer As IFieldValueComponentContainer = GetContainer()
        				If Not IsNothing(componentContainer) Then
          					componentContainer.UpdateData(Me)
        				End If
        				OnSavedData(EventArgs.Empty)
      			End If
    		End If
  	  End Sub

  	  ''' <summary>
  	  ''' When the lookup returns Nothing, nothing is cached, so each later call searches again.
  	  ''' </summary>
  	  Public Function GetContainer() As IFieldValueComponentContainer Implements IFieldValueComponent.GetContainer
    		If IsNothing(Container) Then
      			Container = MiscUtils.GetFieldValueComponentContainer(Me)
    		End If
    		Return Container
  	  End Function

  	  Public Overridable ReadOnly Property BindingHierarchyParent() As Control Implements IDataBoundComponent.BindingHierarchyParent
    		Get
      			' CType throws InvalidCastException if the container object is not a Control. A
      			' missing container gives Nothing.
      			Return CType(GetContainer(), Control)
    		End Get
  	  End Property

  	  ''' <summary>
  	  ''' Asks the container for the column only once and returns the cached value afterwards.
  	  ''' Without a container the result stays Nothing.
  	  ''' </summary>
  	  Public Function GetField() As BaseColumn Implements IFieldSource.GetField
    		If IsNothing(Column) Then
      			Dim componentContainer As IFieldValueComponentContainer = GetContainer()
      			If Not IsNothing(componentContainer) Then
        				Column = componentContainer.GetField(Me)
      			End If
    		End If
    		Return Column
  	  End Function

	<Obsolete("This method will be removed from future versions. Use the GetFieldValue method instead.")> _
  		Public Function GetValue() As String Implements IFieldValueComponent.GetValue
    		' With both a format and a URL, Unformat must yield exactly one argument or an
    		' exception is thrown. Otherwise the raw ImageUrl is returned unchanged.
    		If Len(ImageUrlFormat) > 0 AndAlso Len(ImageUrl) > 0 Then
      			Dim args() As Object = StringUtils.Unformat(ImageUrlFormat, ImageUrl)
      			If args.Length = 1 Then
        				Return CStr(args(0))
      			Else
        				Throw New System.Exception(RU.GetErrMsg_InvalidValueForFormattedFvc( _
          					ImageUrl, ImageUrlFormat))
      			End If
    		Else
      			Return ImageUrl
    		End If
  	  End Function

  	<Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.")> _
  		Public Sub SetValue(ByVal value As String) Implements IFieldValueComponent.SetValue
    		' Unlike SetFieldValue, this skips the column's formatting and only applies
    		' FormatValue and ImageUrlFormat.
    		value = FormatValue(value)
    		If Len(ImageUrlFormat) > 0 AndAlso Len(value) > 0 Then
      			ImageUrl = String.Format(ImageUrlFormat, value)
    		Else
      			ImageUrl = value
    		End If
    		' When no AlternateText is set and the URL does not pass UrlValidator, the text is
    		' copied into AlternateText so that Render still has something to show.
    		If Len(AlternateText) < 1 AndAlso Not UrlValidator.IsValidValue(ImageUrl, Nothing) Then
      			AlternateText = ImageUrl
    		End If
  	  End Sub
  
  	  Public Function GetFieldValue() As ColumnValue Implements IFieldValueComponent.GetFieldValue
    		Try
      			Dim str As String
      			' Undoes ImageUrlFormat in the same way as GetValue, then parses the string with
      			' the column.
      			If Len(ImageUrlFormat) > 0 AndAlso Len(ImageUrl) > 0 Then
        				Dim args() As Object = StringUtils.Unformat(ImageUrlFormat, ImageUrl)
        				If args.Length = 1 Then
          					str = CStr(args(0))
        				Else
          					Throw New System.Exception(RU.GetErrMsg_InvalidValueForFormattedFvc( _
            						ImageUrl, ImageUrlFormat))
        				End If
      			Else
        				str = ImageUrl
      			End If
      			Dim col As BaseColumn = GetField()
      			Dim value As ColumnValue
      			' Parse format, in order of preference: an explicit DataFormat, then the column's
      			' DisplayFormat when saving, otherwise its ToDisplayStringFormat. These match the
      			' branches SetFieldValue uses to write the value.
      			If Len(DataFormat) > 0 Then
        				value = col.ParseValue(str, DataFormat)
      			ElseIf SaveData Then
        				value = col.ParseValue(str, col.DisplayFormat)
      			Else
        				value = col.ParseValue(str, col.ToDisplayStringFormat)
      			End If
      			Return value
    		Catch ex As Exception
      			Return Nothing
    		End Try
  	  End Function

  	  Public Sub SetFieldValue(ByVal value As ColumnValue) Implements IFieldValueComponent.SetFieldValue
    		' A null value is rejected up front, whereas an empty formatted string leaves ImageUrl
    		' empty and skips ImageUrlFormat.
    		If IsNothing(value) Then
      			Throw New ArgumentNullException("value")
    		End If
    		Dim col As BaseColumn = GetField()
    		Dim str As String
    		If IsNothing(col) Then
      			' Without a column, the value's own ToString is used. FormatValue then returns
      			' that string unchanged.
      			str = value.ToString()
    		ElseIf Len(DataFormat) > 0 Then
      			str = col.FormatValue(value, DataFormat)
    		ElseIf SaveData Then
      			str = col.FormatValue(value, col.DisplayFormat)
    		Else
      			str = col.ToDisplayString(value)
    		End If
    		' FormatValue runs before ImageUrlFormat, so for a binary column the placeholder
    		' receives the record ID and not the data.
    		str = FormatValue(str)
    		If Len(ImageUrlFormat) > 0 AndAlso Len(str) > 0 Then
      			str = String.Format(ImageUrlFormat, str)
    		End If
    		ImageUrl = str
    		' Same AlternateText fallback as SetValue, applied after the final URL is known.
    		If Len(AlternateText) < 1 AndAlso Not UrlValidator.IsValidValue(ImageUrl, Nothing) Then
      			AlternateText = ImageUrl
    		End If
  	  End Sub

	  Protected Overridable Function FormatValue(ByVal value As String) As String
    		' Empty input and a missing column pass through unchanged. A binary column yields the
    		' current record's primary-key ID. A non-composite foreign-key element yields the
    		' record's value for that foreign key. Both lookups cast the container to
    		' IRecordSource and throw if it is not one.
    		If Len(value) > 0 Then
      			Dim col As BaseColumn = GetField()
      			If IsNothing(col) Then
        				Return value
      			End If
      			If col.IsColumnValueTypeBinary() Then
        				Dim rs As IRecordSource = DirectCast(GetContainer, IRecordSource)
        				Dim r As IRecord = rs.GetRecord(False)
        				Dim rwPK As IRecordWithPrimaryKey = DirectCast(r, IRecordWithPrimaryKey)
        				Return rwPK.GetID().ToString()
      			ElseIf col.IsNonCompositeForeignKeyElement() Then
        				Dim rs As IRecordSource = DirectCast(GetContainer, IRecordSource)
        				Dim r As IRecord = rs.GetRecord(False)
        				Dim foreignKey As Data.ForeignKey = _
          					r.TableAccess.TableDefinition.GetForeignKey(col)
        				Return r.GetValue(foreignKey).ToString()
      			End If
    		End If
    		Return value
  	  End Function
  
  	  Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
    		' Clearing both caches before binding makes GetContainer and GetField resolve again
    		' against the current hierarchy and record, and OnLoadData then runs with fresh
    		' values.
    		Container = Nothing
    		Column = Nothing
    		MyBase.OnDataBinding(e)
    		OnLoadData()
  	  End Sub
  
  	  Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
    		' With neither a URL nor alternate text, nothing at all is rendered, not even an empty
    		' img tag.
    		If Len(ImageUrl) < 1 AndAlso Len(AlternateText) < 1 Then
      			Return
    		End If
    		MyBase.Render(writer)
  	  End Sub

	  Protected Overrides Sub LoadViewState(ByVal savedState As Object)
    		MyBase.LoadViewState(savedState)
    		' Restores the control's own settings after the base state. A missing ViewState entry
    		' gives False for LoadData and SaveData, not their initializer defaults.
    		_Field = CStr(ViewState("Field"))
    		_DataFormat = CStr(ViewState("DataFormat"))
    		_ImageUrlFormat = CStr(ViewState("ImageUrlFormat"))
    		_LoadData = CBool(ViewState("LoadData"))
    		_SaveData = CBool(ViewState("SaveData"))
  	  End Sub
  
  	  Protected Overrides Function SaveViewState() As Object
    		' These entries must be written before MyBase.SaveViewState so that they are included
    		' in the returned state. LoadViewState reads back the same five keys.
    		ViewState("Field") = _Field
    		ViewState("DataFormat") = _DataFormat
    		ViewState("ImageUrlFormat") = _ImageUrlFormat
    		ViewState("LoadData") = _LoadData
    		ViewState("SaveData") = _SaveData
    		Return MyBase.SaveViewState()
  	  End Function
  
#End Region

	End Class

End Namespace
