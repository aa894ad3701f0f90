' A drop-down list that shows and edits one field of a record held by a container control. It
' finds its container lazily and caches it, then asks the container for the column it edits and
' caches that too. Loading runs during data binding: the container fills the control, and then the
' current value is recorded as the initial value. Saving runs when UpdateData is called and hands
' the control back to the container. Each direction raises a cancelable "before" event and an
' "after" event. Values are matched to list items by their formatted string, and a value missing
' from the list is added as a new item.
#Region "Imports statements"

Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Web.UI
Imports GalvaVik.Base.Resources
Imports GalvaVik.Base.Utils

#End Region

Namespace GalvaVik.Base.Web.UI.WebControls

#Region "FieldValueDropDown class"

  ''' <summary>
  ''' Extends the standard DropDownList with the field-binding contract. Its settings survive
  ''' postbacks through the view state overrides at the end of the class.
  ''' </summary>
  <ToolboxData("<{0}:FieldValueDropDown runat=server></{0}:FieldValueDropDown>"), _
  DefaultProperty("Text")> _
  Public Class FieldValueDropDown
    Inherits DropDownList
	 Implements IFieldValueListComponent

#Region "Constructor(s)"

    Public Sub New()
      MyBase.New()
    End Sub

#End Region ' Constructor(s)

#Region "Event Consumers"

    ''' <summary>
    ''' Sets the by-reference flag to cancel the page's pending redirect, but only while this
    ''' control is visible and enabled. A cancel already set by an earlier handler is left as it is.
    ''' </summary>
    Public Sub OnGalvaVikPrePostBackRedirectEvent(ByVal source As BasePage, ByRef bCancelRedirect As Boolean)
      If bCancelRedirect OrElse Not Me.Visible OrElse Not Me.Enabled Then
        Return
      End If

      bCancelRedirect = True
      Return
    End Sub

    ''' <summary>
    ''' Runs on Init, so Page must already be set. The cast throws InvalidCastException if the page
    ''' does not implement IPostBackRedirectEventProducer.
    ''' </summary>
    Private Sub RegisterAsPostBackRedirectEventConsumer(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init
      AddHandler CType(CObj(Me.Page), IPostBackRedirectEventProducer).GalvaVikPrePostBackRedirectEvent, AddressOf OnGalvaVikPrePostBackRedirectEvent
    End Sub

#End Region ' Event Consumers

#Region "IFieldValueComponent implementation"

    Public Event LoadingData(ByVal sender As Object, ByVal e As CancelEventArgs) Implements ILoadsData.LoadingData
    Public Event SavingData(ByVal sender As Object, ByVal e As CancelEventArgs) Implements ISavesData.SavingData
    Public Event SavedData(ByVal sender As Object, ByVal e As EventArgs) Implements ISavesData.SavedData
    Public Event LoadedData(ByVal sender As Object, ByVal e As EventArgs) Implements ILoadsData.LoadedData

    ''' <summary>
    ''' Both flags default to True, so a new control loads and saves unless told otherwise.
    ''' </summary>
    Private _LoadData As Boolean = True
    Private _SaveData As Boolean = True
    Private _Field As String
    Private _DataFormat As String = ""
    Private _Container As IFieldValueComponentContainer
    Private _Column As BaseColumn

    ''' <summary>
    ''' Has no storage of its own and is simply the inverse of SaveData. Setting ReadOnly to True
    ''' sets SaveData to False, and the reverse.
    ''' </summary>
    Public Property [ReadOnly]() As Boolean Implements IFieldValueComponent.ReadOnly
      Get
        Return Me.SaveData = False
      End Get
      Set(ByVal Value As Boolean)
        Me.SaveData = Not Value
      End Set
    End Property

    ''' <summary>
    ''' Indicates whether any data should be loaded into the control.
    ''' </summary>
    Public Property LoadData() As Boolean Implements IFieldValueComponent.LoadData
      Get
        Return _LoadData
      End Get
      Set(ByVal Value As Boolean)
        _LoadData = Value
      End Set
    End Property

    ''' <summary>
    ''' Indicates whether data updates should be performed by the record
    ''' that this control belongs to.
    ''' </summary>
    Public Property SaveData() As Boolean Implements IFieldValueComponent.SaveData
      Get
        Return _SaveData
      End Get
      Set(ByVal Value As Boolean)
        _SaveData = Value
      End Set
    End Property

    ''' <summary>
    ''' Determines the table corresponding to the control which is used
    ''' for any system values used by the control. For instance,
    ''' a control displaying a customer name would typically specify
    ''' a field in the Customers table.
    ''' </summary>
    Public Property Field() As String Implements IFieldValueComponent.Field
      Get
        Field = _Field
      End Get
      Set(ByVal value As String)
        ' Only a real change drops the cached column, so the next GetField asks the container
        ' again. VB string comparison treats Nothing and "" as equal, so switching between those
        ' two keeps the cache.
        If _Field <> value Then
          _Field = value
          Column = Nothing
        End If
      End Set
    End Property

    ''' <summary>
    ''' Specify the format to be used when a value is converted to a
    ''' display string. The value of this property is normally
    ''' "System". See BaseColumn.ToDisplayString for more details.
    ''' </summary>
    ''' <seealso cref="BaseColumn.ToDisplayString">See BaseColumn.ToDisplayString</seealso>
    Property DataFormat() As String Implements IFieldValueComponent.DataFormat
      Get
        Return _DataFormat
      End Get
      Set(ByVal value As String)
        ' Nothing is stored as "", so the field never holds Nothing. SetFieldValue tests its
        ' length to choose the display format.
        If IsNothing(value) Then
          value = ""
        End If
        _DataFormat = value
      End Set
    End Property

    ''' <summary>
    ''' Determines the record that owns this control.
    ''' </summary>
    Protected Property Container() As IFieldValueComponentContainer
      Get
        Return _Container
      End Get
      Set(ByVal Value As IFieldValueComponentContainer)
        _Container = Value
      End Set
    End Property

    ''' <summary>
    ''' Determines the system Column object corresponding to the specified
    ''' table and field names. This value will usually be cached in the
    ''' control and should not be changed by the user.
    ''' </summary>
    Protected Property Column() As BaseColumn
      Get
        Return _Column
      End Get
      Set(ByVal Value As BaseColumn)
        _Column = Value
      End Set
    End Property

    <Bindable(True), DefaultValue("True"), Category("Behavior")> _
    Public Property AutoGenerateItems() As Boolean Implements IFieldValueListComponent.AutoGenerateItems
      Get
        Return _AutoGenerateItems
      End Get
      Set(ByVal Value As Boolean)
        _AutoGenerateItems = Value
      End Set
    End Property
    Private _AutoGenerateItems As Boolean = True

    <Bindable(True), DefaultValue("10000"), Category("Behavior")> _
    Public Property MaxGeneratedItems() As Integer Implements IFieldValueListComponent.MaxGeneratedItems
      Get
        ' A negative stored value means no limit. For example, -1 reads back as Integer.MaxValue,
        ' while -1 itself is what gets written to view state.
        If _MaxGeneratedItems < 0 Then
          Return Integer.MaxValue
        End If
        Return _MaxGeneratedItems
      End Get
      Set(ByVal Value As Integer)
        _MaxGeneratedItems = Value
      End Set
    End Property
    Private _MaxGeneratedItems As Integer = 10000

    ''' <summary>
    ''' Used internally on selection controls to decide whether or not
    ''' to reset the control's initial value from its current value during
    ''' OnLoad.
    ''' </summary>
    <Bindable(True), DefaultValue("True"), Category("Behavior")> _
    Public Property ResetInitialValueOnLoad() As Boolean
      Get
        Return _ResetInitialValueOnLoad
      End Get
      Set(ByVal Value As Boolean)
        _ResetInitialValueOnLoad = Value
      End Set
    End Property
    Private _ResetInitialValueOnLoad As Boolean = True

    <Bindable(True), DefaultValue("True"), Category("Behavior")> _
    Public Property OnlySaveIfChanged() As Boolean
      Get
        Return _OnlySaveIfChanged
      End Get
      Set(ByVal Value As Boolean)
        _OnlySaveIfChanged = Value
      End Set
    End Property
    Private _OnlySaveIfChanged As Boolean = True

    ''' <summary>
    ''' The container's handler runs before this control's own event, and both receive the same
    ''' args. Either can set Cancel, and the later one sees what the earlier one set.
    ''' </summary>
    Protected Overridable Sub OnLoadingData(ByVal e As CancelEventArgs)
      Dim cont As IFieldValueComponentContainer = Me.GetContainer()
      If Not IsNothing(cont) Then
        cont.LoadingDataEventHandler(Me, e)
      End If

      RaiseEvent LoadingData(Me, e)
    End Sub

    Protected Overridable Sub OnLoadedData(ByVal e As EventArgs)
      Dim cont As IFieldValueComponentContainer = Me.GetContainer()
      If Not IsNothing(cont) Then
        cont.LoadedDataEventHandler(Me, e)
      End If

      RaiseEvent LoadedData(Me, e)
    End Sub

    Protected Overridable Sub OnSavingData(ByVal e As CancelEventArgs)
      Dim cont As IFieldValueComponentContainer = Me.GetContainer()
      If Not IsNothing(cont) Then
        cont.SavingDataEventHandler(Me, e)
      End If

      RaiseEvent SavingData(Me, e)

      ' Treated as created when the container is not a RecordControl or returns no record. The
      ' skip below then depends only on the value being unchanged.
      Dim bIsRecCreated As Boolean = True
      If TypeOf Me.Container Is RecordControl Then
        Dim rec As IRecord = CType(Me.Container, RecordControl).GetRecord(False)
        If Not rec Is Nothing Then
          bIsRecCreated = rec.IsCreated
        End If
      End If

      ' This check runs after both handlers, so it can cancel a save that they left enabled. It
      ' skips the save when the value is unchanged and the record already exists. For a record
      ' that is not yet created, an unchanged selection is still saved.
      If Me.OnlySaveIfChanged AndAlso CType(Me, ITracksInitialValue).IsInitialValueCurrentValue AndAlso _
        bIsRecCreated Then
        e.Cancel = True
      End If
    End Sub

    Protected Overridable Sub OnSavedData(ByVal e As EventArgs)
      Dim cont As IFieldValueComponentContainer = Me.GetContainer()
      If Not IsNothing(cont) Then
        cont.SavedDataEventHandler(Me, e)
      End If

      RaiseEvent SavedData(Me, e)
    End Sub

    ''' <summary>
    ''' Sequence: LoadData gate, then the cancelable LoadingData, then the container fills the
    ''' control, then the initial value is optionally reset, then LoadedData. The reset comes after
    ''' filling, so the initial value is the loaded one that OnSavingData later compares against.
    ''' </summary>
    Public Sub OnLoadData()
      If Not CType(Me, IFieldValueComponent).LoadData Then
        Return
      End If

      Dim e As New System.ComponentModel.CancelEventArgs
      OnLoadingData(e)
      If e.Cancel Then
        Return
      End If

      Dim cont As IFieldValueComponentContainer = Me.GetContainer()
      If Not IsNothing(cont) Then
        cont.InitializeFieldControl(Me)
      End If

      If Me.ResetInitialValueOnLoad Then
        CType(Me, ITracksInitialValue).ResetInitialValue()
      End If

      OnLoadedData(EventArgs.Empty)
      Return
    End Sub

    ''' <summary>
    ''' Mirrors OnLoadData for writing: SaveData gate, then the cancelable SavingData (which may
    ''' also cancel an unchanged value), then the container's UpdateData, then SavedData.
    ''' </summary>
    Public Sub UpdateData() Implements IDataUpdater.UpdateData
      If Not CType(Me, IFieldValueComponent).SaveData Then
        Return
      End If

      Dim e As New System.ComponentModel.CancelEventArgs
      OnSavingData(e)
      If e.Cancel Then
        Return
      End If

      Dim cont As IFieldValueComponentContainer = Me.GetContainer()
      If Not IsNothing(cont) Then
        cont.UpdateData(Me)
      End If

      OnSavedData(EventArgs.Empty)
      Return
    End Sub

    ''' <summary>
    ''' The lookup result is cached in Container. If no container is found, Nothing is returned and
    ''' the search is repeated on the next call.
    ''' </summary>
    Public Function GetContainer() As IFieldValueComponentContainer Implements IFieldValueComponent.GetContainer
      If IsNothing(Container) Then
        ' try to find container
        Me.Container = MiscUtils.GetFieldValueComponentContainer(Me)
      End If
      Return CType(Me.Container, IFieldValueComponentContainer)
    End Function

    ''' <summary>
    ''' The container is cast to Control. No container gives Nothing, and a container that is not a
    ''' Control throws InvalidCastException.
    ''' </summary>
    Public Overridable ReadOnly Property BindingHierarchyParent() As Control Implements IDataBoundComponent.BindingHierarchyParent
      Get
        Return CType(Me.GetContainer, Control)
      End Get
    End Property

    ''' <summary>
    ''' Like GetContainer, the column is cached only once found. With no container, Nothing is
    ''' returned and the lookup is retried on the next call.
    ''' </summary>
    Public Function GetField() As BaseColumn Implements IFieldSource.GetField
      If IsNothing(Column) Then
        ' initialize column cache
        Dim cont As IFieldValueComponentContainer = Me.GetContainer()
        If Not IsNothing(cont) Then
          Column = cont.GetField(Me)
        End If
      End If

      Return Me.Column

    End Function

    <Obsolete("This method will be removed from future versions. Use the GetFieldValue method instead.")> _
    Public Function GetValue() As String Implements IFieldValueComponent.GetValue
      ' Returns Nothing when no item is selected.
      If Not IsNothing(SelectedItem) Then
        Return SelectedItem.Value
      End If
      Return Nothing
    End Function

    <Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.")> _
    Public Sub SetValue(ByVal value As String) Implements IFieldValueComponent.SetValue
      ' Tries an exact match on the raw string first. If that fails, the string is parsed and
      ' re-formatted so that a differently written but equal value can still match. A valid value
      ' that is still not found is added with its display text. An invalid value leaves item
      ' Nothing, so any selection is cleared and nothing is selected.
      Dim item As ListItem = Items.FindByValue(value)

      If IsNothing(item) Then
        Try
          Dim c As BaseColumn = GetField()
          Dim colv As ColumnValue = c.ParseValue(value)
          If c.IsValidValue(colv) Then
            Dim fmtval As String = c.FormatValue(colv)
            If IsNothing(fmtval) Then fmtval = ""
            item = Items.FindByValue(fmtval)
            If IsNothing(item) Then
              'lastly try to find a display string, and if available add it to the dropdown
              Dim displayStr As String = c.ToDisplayString(colv)
              item = New ListItem(displayStr, fmtval)
              Items.Add(item)
            End If
          End If
        Catch ex As Exception
          ' Any failure, including a missing column, is rethrown as an ArgumentException with the
          ' original as inner exception.
          Throw New ArgumentException(RU.GetErrMsg(RU.ErrRes.InvalidColumnValue), ex)
        End Try
      End If

      ' Reselecting the current item changes nothing. Otherwise the old selection is cleared first
      ' so that exactly one item is selected, which a DropDownList requires.
      Dim bHasSelection As Boolean = (Not IsNothing(SelectedItem))
      If bHasSelection AndAlso Equals(item, SelectedItem) Then Return

      If bHasSelection Then
        ClearSelection()
      End If
      If Not IsNothing(item) Then
        item.Selected = True
      End If
    End Sub

    ''' <summary>
    ''' Parses with the column's DisplayFormat, the same format SetFieldValue uses to build item
    ''' values, so the two round-trip. No selection parses Nothing. Any exception, including one
    ''' caused by a missing column, returns Nothing, so callers must handle Nothing.
    ''' </summary>
    Public Function GetFieldValue() As ColumnValue Implements IFieldValueComponent.GetFieldValue
      Try
        Dim c As BaseColumn = GetField()
        If IsNothing(SelectedItem) Then
          Return c.ParseValue(CStr(Nothing), c.DisplayFormat)
        Else
          Dim valStr As String = SelectedItem.Value
          Dim colv As ColumnValue = c.ParseValue(valStr, c.DisplayFormat)
          Return colv
        End If
      Catch ex As Exception
        Return Nothing
      End Try
    End Function

    ''' <summary>
    ''' Rejects Nothing outright. The list key is the value formatted with DisplayFormat, or
    ''' ToString() when there is no column.
    ''' </summary>
    Public Sub SetFieldValue(ByVal value As ColumnValue) Implements IFieldValueComponent.SetFieldValue
      If IsNothing(value) Then
        Throw New ArgumentNullException("value")
      End If

      Dim c As BaseColumn = GetField()
      Dim valueStr As String
      If IsNothing(c) Then
        valueStr = value.ToString()
      Else
        valueStr = c.FormatValue(value, c.DisplayFormat)
      End If
      If IsNothing(valueStr) Then valueStr = ""
      Dim item As ListItem = Items.FindByValue(valueStr)

      If IsNothing(item) Then
        ' Runs only when no item matches. It needs the column: without one, the null reference is
        ' wrapped into the ArgumentException below.
        Try
          Dim displayStr As String
          ' A non-empty DataFormat controls only the visible text. The item's value stays in
          ' DisplayFormat so that GetFieldValue can parse it.
          If Len(Me.DataFormat) > 0 Then
            ' Use the DataFormat as display format
            displayStr = c.FormatValue(value, Me.DataFormat)
          Else
            displayStr = c.ToDisplayString(value)
          End If

          item = New ListItem(displayStr, valueStr)
          Items.Add(item)
        Catch ex As Exception
          Throw New ArgumentException(RU.GetErrMsg(RU.ErrRes.InvalidColumnValue), ex)
        End Try
      End If

      ' Same single-selection handling as SetValue.
      Dim bHasSelection As Boolean = (Not IsNothing(SelectedItem))
      If bHasSelection AndAlso Equals(item, SelectedItem) Then Return

      If bHasSelection Then
        ClearSelection()
      End If
      If Not IsNothing(item) Then
        item.Selected = True
      End If
    End Sub

    ''' <summary>
    ''' Exposes the base Items collection through the list interface.
    ''' </summary>
    Private ReadOnly Property I_Items() As ListItemCollection Implements IFieldValueListComponent.Items
      Get
        Return Items
      End Get
    End Property

#End Region ' IFieldValueComponent implementation

    ''' <summary>
    ''' Containers can change between bindings, so both caches are cleared before the container and
    ''' column are looked up again. The base binding runs before OnLoadData, so a loaded value can
    ''' match the bound items instead of being appended as a new one.
    ''' </summary>
    Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
      ' reset the container, in case control is moved across containers
      Container = Nothing
      ' also reset the cached table and field objects
      Me.Column = Nothing

      MyBase.OnDataBinding(e)
      Me.OnLoadData()
    End Sub

    ''' <summary>
    ''' Restores each setting after the base state is loaded. This depends on SaveViewState having
    ''' written every key, because CBool or CInt of a missing entry yields False or 0 rather than
    ''' the field's initial default.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
      MyBase.LoadViewState(savedState)
      _Field = CStr(ViewState("Field"))
      _DataFormat = CStr(ViewState("DataFormat"))
      _ResetInitialValueOnLoad = CBool(ViewState("ResetInitialValueOnLoad"))
      _OnlySaveIfChanged = CBool(ViewState("OnlySaveIfChanged"))
      _LoadData = CBool(ViewState("LoadData"))
      _SaveData = CBool(ViewState("SaveData"))
      _AutoGenerateItems = CBool(ViewState("AutoGenerateItems"))
      _MaxGeneratedItems = CInt(ViewState("MaxGeneratedItems"))
    End Sub

    ''' <summary>
    ''' The fields are copied into ViewState before calling the base method, so they are included in
    ''' the state object it returns.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
      ViewState("Field") = _Field
      ViewState("DataFormat") = _DataFormat
      ViewState("ResetInitialValueOnLoad") = _ResetInitialValueOnLoad
      ViewState("OnlySaveIfChanged") = _OnlySaveIfChanged
      ViewState("LoadData") = _LoadData
      ViewState("SaveData") = _SaveData
      ViewState("AutoGenerateItems") = _AutoGenerateItems
      ViewState("MaxGeneratedItems") = _MaxGeneratedItems

      Return MyBase.SaveViewState()
    End Function

  End Class

#End Region

End Namespace
