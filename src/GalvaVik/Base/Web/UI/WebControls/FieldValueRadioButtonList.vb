Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports GalvaVik.Base.Data
Imports GalvaVik.Base
Imports GalvaVik.Base.Utils
Imports GalvaVik.Base.Web.UI
Imports GalvaVik.Base.Resources


Namespace GalvaVik.Base.Web.UI.WebControls
  <ToolboxData("<{0}:RadioButtonList runat=server></{0}:RadioButtonList>")> _
  Public Class FieldValueRadioButtonList
    Inherits Web.UI.WebControls.RadioButtonList
    Implements IFieldValueListComponent


#Region " Declarations & Init "

    Public Event LoadingData As ILoadsData.LoadingDataEventHandler Implements ILoadsData.LoadingData
    Public Event SavingData As ISavesData.SavingDataEventHandler Implements ISavesData.SavingData
    Public Event SavedData As ISavesData.SavedDataEventHandler Implements ISavesData.SavedData
    Public Event LoadedData As ILoadsData.LoadedDataEventHandler Implements ILoadsData.LoadedData

    Private _LoadData As Boolean = True
    Private _SaveData As Boolean = True
    Private _Field As String
    Private _DataFormat As String = ""


    'Added ReadOnly property to replace it with a dummy so that Design 
    'time errors show up in the Web page designer.  Will remove in 
    'future version
    Public Shadows Property [ReadOnly]() As Boolean Implements IFieldValueComponent.ReadOnly
      Get
        ' ReadOnly has no storage of its own and is the inverse of SaveData. Setting it to True
        ' stops saving only; loading is unaffected.
        Return Not SaveData
      End Get
      Set(ByVal Value As Boolean)
        SaveData = Not Value
      End Set
    End Property

    Public Property LoadData() As Boolean Implements IFieldValueComponent.LoadData
      Get
        Return _LoadData
      End Get
      Set(ByVal Value As Boolean)
        _LoadData = Value
      End Set
    End Property

    Public Property SaveData() As Boolean Implements IFieldValueComponent.SaveData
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
        ' Setting the same name keeps the cached column. A new name clears it, so GetField looks
        ' the column up again.
        If (_Field = value) Then
          Return
        End If
        _Field = value
        _Column = Nothing
      End Set
    End Property


    Public Property DataFormat() As String Implements IFieldValueComponent.DataFormat
      Get
        Return _DataFormat
      End Get
      Set(ByVal value As String)
        ' The setter stores "" for Nothing.
        If (IsNothing(value)) Then
          _DataFormat = ""
        Else
          _DataFormat = value
        End If
      End Set
    End Property

    Protected Property Container() As IFieldValueComponentContainer

    Protected Property Column() As Data.BaseColumn


    ' Register for postbacks redirection
    Private Sub RegisterAsPostBackRedirectEventConsumer(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
      ' CType throws InvalidCastException unless the hosting page implements
      ' IPostBackRedirectEventProducer.
      Dim producer As IPostBackRedirectEventProducer = CType(Page, IPostBackRedirectEventProducer)
      AddHandler producer.GalvaVikPrePostBackRedirectEvent, AddressOf OnGalvaVikPrePostBackRedirectEvent
    End Sub


    ' Handler for GalvaVikPrePostBackRedirectEvent
    Public Sub OnGalvaVikPrePostBackRedirectEvent(ByVal source As BasePage, ByRef bCancelRedirect As Boolean)
      ' While the control is visible and enabled, it cancels any pending post-back redirect. It
      ' never sets the flag back to False, so a cancel from another consumer stands.
      If (Not bCancelRedirect) AndAlso Visible AndAlso Enabled Then
        bCancelRedirect = True
      End If
    End Sub

    <Category("Behavior"), DefaultValue("True"), Bindable(True)> _
    Public Property AutoGenerateItems() As Boolean Implements IFieldValueListComponent.AutoGenerateItems
      Get
        Return _AutoGenerateItems
      End Get
      Set(ByVal Value As Boolean)
        _AutoGenerateItems = Value
      End Set
    End Property
    Private _AutoGenerateItems As Boolean = True

    <Category("Behavior"), DefaultValue("1000"), Bindable(True)> _
    Public Property MaxGeneratedItems() As Integer Implements IFieldValueListComponent.MaxGeneratedItems
      Get
        ' A negative limit means no limit and is reported as Int32.MaxValue. The field keeps the
        ' negative number, and that is what view state saves.
        If _MaxGeneratedItems < 0 Then
          Return Int32.MaxValue
        End If
        Return _MaxGeneratedItems
      End Get
      Set(ByVal Value As Integer)
        _MaxGeneratedItems = Value
      End Set
    End Property
    Private _MaxGeneratedItems As Integer = 1000

    <Category("Behavior"), DefaultValue("True"), Bindable(True)> _
    Public Property ResetInitialValueOnLoad() As Boolean
      Get
        Return _ResetInitialValueOnLoad
      End Get
      Set(ByVal Value As Boolean)
        _ResetInitialValueOnLoad = Value
      End Set
    End Property
    Private _ResetInitialValueOnLoad As Boolean = True

    <Category("Behavior"), DefaultValue("True"), Bindable(True)> _
    Public Property OnlySaveIfChanged() As Boolean
      Get
        Return _OnlySaveIfChanged
      End Get
      Set(ByVal Value As Boolean)
        _OnlySaveIfChanged = Value
      End Set
    End Property
    Private _OnlySaveIfChanged As Boolean = True

#End Region


#Region " Loading Data "

    ' This method is called to tell this component to load the data that
    ' it is associated with from the parent (typically GalvaVik.Base.Web.UI.FormRecord)
    ' into itself.  The loading of the data happens at various times, such as 
    ' FormRecord's databinding or explicit requests by the developer onto the parent 
    ' object.
    Protected Overridable Sub OnLoadingData(ByVal e As System.ComponentModel.CancelEventArgs)

      Dim oContainer As IFieldValueComponentContainer = GetContainer()

      If (Not IsNothing(oContainer)) Then
        oContainer.LoadingDataEventHandler(Me, e)
      End If

      ' The container handler runs before the public event, and both share e, so either can cancel
      ' the load.
      RaiseEvent LoadingData(Me, e)
    End Sub

    ' This method marks the end of the loading of the data for this
    ' control and raises the LoadedData event, in case somebody is listening
    ' to this event
    Protected Overridable Sub OnLoadedData(ByVal e As EventArgs)

      Dim oContainer As IFieldValueComponentContainer = GetContainer()
      'Initialize the control already bound to a GalvaVik.Base.Data.Field
      If (Not IsNothing(oContainer)) Then
        oContainer.LoadedDataEventHandler(Me, e)
      End If

      RaiseEvent LoadedData(Me, e)
    End Sub

    ' Save time behavior for a data bound control is to implicitly save the value
    ' if the value is not already saved.  This method allows this behavior to be
    ' turned off by the developer by using the OnlySaveIfChanged property.
    Protected Overridable Sub OnSavingData(ByVal e As System.ComponentModel.CancelEventArgs)

      Dim oContainer As IFieldValueComponentContainer = GetContainer()

      If (Not IsNothing(oContainer)) Then
        oContainer.SavingDataEventHandler(Me, e)
      End If

      RaiseEvent SavingData(Me, e)

      ' The save is cancelled only when the value still equals its initial value and the record
      ' already exists, so a new record still gets the value written. This runs after the
      ' container handler and the SavingData event, so a listener cannot undo it by setting Cancel
      ' back to False.
      If (OnlySaveIfChanged AndAlso Me.IsInitialValueCurrentValue() AndAlso (Not IsNothing(oContainer)) AndAlso oContainer.IsDataExists()) Then
        e.Cancel = True
      End If
    End Sub

    ' This is called to let the component know that it finished saving its data
    ' to the parent container
    Protected Overridable Sub OnSavedData(ByVal e As EventArgs)

      Dim oContainer As IFieldValueComponentContainer = GetContainer()

      If (Not IsNothing(oContainer)) Then
        oContainer.SavedDataEventHandler(Me, e)
      End If

      RaiseEvent SavedData(Me, e)
    End Sub

    Public Sub OnLoadData()

      ' With LoadData off, nothing is loaded and no events are raised.
      If LoadData = False Then
        Exit Sub
      End If

      Dim cancelEventArgs As New System.ComponentModel.CancelEventArgs()

      OnLoadingData(cancelEventArgs)

      ' A cancelled load skips initialization and the LoadedData event.
      If (cancelEventArgs.Cancel = False) Then
        Dim oContainer As IFieldValueComponentContainer = GetContainer()
        If (Not IsNothing(oContainer)) Then
          oContainer.InitializeFieldControl(Me)
        End If

        ' The initial value is reset after InitializeFieldControl has loaded the stored value, so
        ' that value becomes the baseline for the IsInitialValueCurrentValue check at save time.
        If (ResetInitialValueOnLoad) Then
          Me.ResetInitialValue()
        End If
        OnLoadedData(EventArgs.Empty)
      End If
    End Sub

    Public Sub UpdateData() Implements IDataUpdater.UpdateData

      ' With SaveData off, nothing is saved and no events are raised.
      If SaveData = False Then
        Exit Sub
      End If

      Dim cancelEventArgs As New System.ComponentModel.CancelEventArgs()

      OnSavingData(cancelEventArgs)

      If (cancelEventArgs.Cancel = False) Then
        Dim oContainer As IFieldValueComponentContainer = GetContainer()
        If (Not IsNothing(oContainer)) Then
          oContainer.UpdateData(Me)
        End If

        OnSavedData(EventArgs.Empty)
      End If
    End Sub

#End Region


#Region " Getting Value and Field Information "

    ' This is the container for which this component works.  Typically this
    ' would be the FormRecord.  Because of the way ASP.NET works, the component
    ' may be placed in places other than the expected container, such as in
    ' an Repeater or a HTML Table.  Hence, this method is used to find the
    ' real parent container.
    Public Function GetContainer() As IFieldValueComponentContainer Implements IFieldValueComponent.GetContainer

      ' The container is looked up once and cached. OnDataBinding clears the cache.
      If (IsNothing(Container)) Then
        Container = MiscUtils.GetFieldValueComponentContainer(Me)
      End If

      Return Container

    End Function

    Public Overridable ReadOnly Property BindingHierarchyParent() As System.Web.UI.Control Implements IDataBoundComponent.BindingHierarchyParent
      Get
        ' CType throws if the container found is not a Control.
        Return CType(Me.GetContainer(), System.Web.UI.Control)
      End Get
    End Property

    ' Gets the field information for this component.  This information is retrieved from
    ' the underlying FormRecord information.
    Public Function GetField() As Data.BaseColumn Implements IFieldSource.GetField

      ' When no container is found, Nothing is returned and the lookup is tried again on the next
      ' call.
      If (IsNothing(Column)) Then
        Dim oContainer As IFieldValueComponentContainer = GetContainer()
        If (Not IsNothing(oContainer)) Then
          Column = oContainer.GetField(Me)
        End If
      End If
      Return Column
    End Function

    ' Returns the value in its string default format.  NOTE: This function can have
    ' unexpected behavior if any DataFormat has been specified using the DataFormat
    ' property.
    <Obsolete("This method will be removed from future versions. Use the GetFieldValue method instead.")> _
    Public Function GetValue() As String Implements IFieldValueComponent.GetValue
      If (Not IsNothing(Me.SelectedItem)) Then
        Return Me.SelectedItem.Value
      Else
        Return Nothing
      End If
    End Function

    ' Sets the value given in its string default format.  This function should 
    ' behave as expected if any DataFormat has been specified using the DataFormat
    ' property.
    <Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.")> _
    Public Sub SetValue(ByVal value As String) Implements IFieldValueComponent.SetValue
      ' A value missing from Items is parsed by the column and looked up again in its formatted
      ' form. It is added as a new item only if the column accepts it.
      Dim li As System.Web.UI.WebControls.ListItem = Me.Items.FindByValue(value)
      Dim FoundInSelections As Boolean = False
      If (IsNothing(li)) Then
        Try
          Dim xfr As BaseColumn
          Dim oColValue As ColumnValue
          Dim formattedValue As String
          Dim displayValue As String
          xfr = Me.GetField()
          oColValue = xfr.ParseValue(value)
          If xfr.IsValidValue(oColValue) Then
            formattedValue = xfr.FormatValue(oColValue)
            If IsNothing(formattedValue) Then
              formattedValue = ""
            End If
            ' See if the value is there in the selections.  It is possible that
            ' Items collection is different from the selections.  The semantics
            ' of "SetValue" is that it should return the selection for the given
            ' value.  As long as it exists in the selections (regardless of wheather it
            ' is in the Items), it is ok.
            '
            ' Why the string sent in be in the selections but not Items collection?
            '
            ' This may be because the underlying field used requires database access
            ' to get to the right values.  And because the number of values is so great
            ' they we simply can not populate that list.  That is, we can not do
            ' AutoGenerateItems = True. We should still be able to show the selection
            ' as unbound values saveed in the database.
            '
            ' So why not set AutoGenerateItems = False then?
            '
            ' populating the UI with just one item does not work - there is
            ' no UI mechanism to populate eht entire list from the database
            ' (there is a mechanism for doing this with Dropdowns though)
            li = Me.Items.FindByValue(formattedValue)
            If (IsNothing(li)) Then
              displayValue = xfr.ToDisplayString(oColValue)
              li = New System.Web.UI.WebControls.ListItem(displayValue, formattedValue)
              Me.Items.Add(li)
            End If
          End If
        Catch ex As Exception
          ' Any failure while parsing, validating or formatting is rethrown as ArgumentException,
          ' with the original exception as the inner one.
          Throw New ArgumentException(RU.GetErrMsg(RU.ErrRes.InvalidColumnValue), ex)
        End Try
      End If


      ' If li is Nothing because the column rejected the value, an existing selection is cleared
      ' and nothing is selected. With no selection, nothing changes.
      FoundInSelections = Not IsNothing(Me.SelectedItem)

      ' it is found in selections and the current field is equal to the to be selected item
      ' then we do not need to do anything.
      ' otherwise, select the current field only.
      If (Not FoundInSelections OrElse Not Object.Equals(li, Me.SelectedItem)) Then
        If FoundInSelections Then
          Me.ClearSelection()
        End If
        If Not IsNothing(li) Then
          li.Selected = True
        End If
      End If
    End Sub

    ' Returns the value as an GalvaVik.Base.Data.ColumnValue.
    Public Function GetFieldValue() As Data.ColumnValue Implements IFieldValueComponent.GetFieldValue
      Try
        Dim fld As BaseColumn
        fld = GetField()

        If IsNothing(Me.SelectedItem) Then
          ' With no selection, Nothing is parsed, so the column decides what an empty value is.
          Return fld.ParseValue(Nothing, fld.DisplayFormat)
        End If
        Dim strValue As String = Me.SelectedItem.Value
        ' Parsing uses DisplayFormat, the same format SetFieldValue uses to build item values, so
        ' a value set and read back round-trips.
        Return fld.ParseValue(strValue, fld.DisplayFormat)
      Catch ex As Exception
        ' suppress any exception
      End Try
      ' Every exception is swallowed, so callers must handle Nothing.
      Return Nothing
    End Function

    ' Sets the value given as an GalvaVik.Base.Data.ColumnValue.
    Public Sub SetFieldValue(ByVal value As Data.ColumnValue) Implements IFieldValueComponent.SetFieldValue
      If IsNothing(value) Then
        ' An empty value must be passed as a ColumnValue, not as Nothing.
        Throw New ArgumentNullException("value")
      End If
      ' Format the given ColumnValue into a string according to the column
      ' for this component.
      Dim formattedValue As String
      Dim fld As BaseColumn
      Dim FoundInSelections As Boolean = False
      fld = GetField()
      If (IsNothing(fld)) Then
        ' Without a column, the value's ToString result becomes the item value.
        formattedValue = value.ToString()
      Else
        formattedValue = fld.FormatValue(value, fld.DisplayFormat)
      End If

      If (IsNothing(formattedValue)) Then
        formattedValue = ""
      End If

      Dim li As System.Web.UI.WebControls.ListItem = Me.Items.FindByValue(formattedValue)
      If (IsNothing(li)) Then
        Try
          Dim displayValue As String
          ' DataFormat changes only the text of an added item, never its Value. When no column is
          ' found, this lookup fails and ends as ArgumentException.
          If (Len(DataFormat) > 0) Then
            displayValue = fld.FormatValue(value, DataFormat)
          Else
            displayValue = fld.ToDisplayString(value)
          End If
          li = New System.Web.UI.WebControls.ListItem(displayValue, formattedValue)
          Me.Items.Add(li)
        Catch ex As Exception
          Throw New ArgumentException(RU.GetErrMsg(RU.ErrRes.InvalidColumnValue), ex)
        End Try
      End If

      FoundInSelections = Not IsNothing(Me.SelectedItem)

      ' it is found in selections and the current field is equal to the to be selected item
      ' then we do not need to do anything.
      ' otherwise, select the current field only.
      If (Not FoundInSelections OrElse Not li.Equals(Me.SelectedItem)) Then
        If FoundInSelections Then
          Me.ClearSelection()
        End If
        If Not IsNothing(li) Then
          li.Selected = True
        End If
      End If
    End Sub

#End Region


#Region " Databinding "

    ' Returns the collection of selection listitems
    Private ReadOnly Property IFieldValueListComponent_Items() As System.Web.UI.WebControls.ListItemCollection Implements IFieldValueListComponent.Items
      Get
        Return Me.Items
      End Get
    End Property


    Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)

      ' The container and column of this component may not be set at this point.
      ' This is because the control may be dynamically created by the developer.
      ' Therefore, we need to blank out the container and column at this point.
      Container = Nothing
      Column = Nothing

      ' The base binding fills Items before OnLoadData selects the stored value, or adds it as an
      ' item if it is missing.
      MyBase.OnDataBinding(e)

      OnLoadData()
    End Sub

#End Region


#Region " View State Management "

    Protected Overrides Sub LoadViewState(ByVal savedState As Object)

      MyBase.LoadViewState(savedState)

      ' A missing key reads back as Nothing, False or 0. SaveViewState writes every key, so they
      ' are present together.
      _Field = CType(ViewState("Field"), String)
      _DataFormat = CType(ViewState("DataFormat"), String)
      _ResetInitialValueOnLoad = CType(ViewState("ResetInitialValueOnLoad"), Boolean)
      _OnlySaveIfChanged = CType(ViewState("OnlySaveIfChanged"), Boolean)
      _LoadData = CType(ViewState("LoadData"), Boolean)
      _SaveData = CType(ViewState("SaveData"), Boolean)
      _AutoGenerateItems = CType(ViewState("AutoGenerateItems"), Boolean)
      _MaxGeneratedItems = CType(ViewState("MaxGeneratedItems"), Integer)


    End Sub

    Protected Overrides Function SaveViewState() As Object

      ' These entries are written before MyBase.SaveViewState so that the base call includes them
      ' in the state it returns.
      ViewState("Field") = _Field
      ViewState("DataFormat") = _DataFormat
      ViewState("ResetInitialValueOnLoad") = _ResetInitialValueOnLoad
      ViewState("OnlySaveIfChanged") = _OnlySaveIfChanged
      ViewState("LoadData") = _LoadData
      ViewState("SaveData") = _SaveData
      ViewState("AutoGenerateItems") = _AutoGenerateItems
      ' The raw field is saved, so a negative limit still means unlimited after a postback.
      ViewState("MaxGeneratedItems") = _MaxGeneratedItems


      Return MyBase.SaveViewState()
    End Function

#End Region

  End Class
End Namespace
