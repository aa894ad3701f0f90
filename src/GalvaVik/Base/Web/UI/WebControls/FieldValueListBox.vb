Option Explicit On 
Option Strict On

Imports System.ComponentModel
Imports GalvaVik.Base.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports GalvaVik.Base.Web.UI
Imports GalvaVik.Base.Resources
Imports GalvaVik.Base.Utils

#Region " FieldValueListBox "
Namespace GalvaVik.Base.Web.UI.WebControls
<ToolboxData("<{0}:FieldValueListBox runat=server></{0}:FieldValueListBox>")> _
Public Class FieldValueListBox
    Inherits ListBox
    Implements IFieldValueListComponent
    Implements ITracksInitialValue

#Region "IFieldValueComponent Implementations"

    ' Register LoadingData event
    Public Event LoadingData As ILoadsData.LoadingDataEventHandler _
        Implements ILoadsData.LoadingData

    ' Register SavingData event
    Public Event SavingData As ISavesData.SavingDataEventHandler _
        Implements ISavesData.SavingData

    ' Register SavedData event
    Public Event SavedData As ISavesData.SavedDataEventHandler _
        Implements ISavesData.SavedData

    ' Register LoadedData event
    Public Event LoadedData As ILoadsData.LoadedDataEventHandler _
        Implements ILoadsData.LoadedData

#End Region


    ' Auto-generate Items
    <Bindable(True), DefaultValue("True"), Category("Behavior")> _
    Public Property AutoGenerateItems() As Boolean Implements IFieldValueListComponent.AutoGenerateItems
        Get
            Return Me._AutoGenerateItems
        End Get
        Set(ByVal Value As Boolean)
            Me._AutoGenerateItems = Value
        End Set
    End Property
    Private _AutoGenerateItems As Boolean = True

    <Bindable(True), DefaultValue("10000"), _
        Category("Behavior")> _
    Public Property MaxGeneratedItems() As Integer Implements IFieldValueListComponent.MaxGeneratedItems
        Get
            ' A negative setting means no limit. For example, -1 reads back as Integer.MaxValue,
            ' while the stored value stays -1.
            If _MaxGeneratedItems < 0 Then
                Return Integer.MaxValue
            Else
                Return Me._MaxGeneratedItems
            End If
        End Get
        Set(ByVal Value As Integer)
            Me._MaxGeneratedItems = Value
        End Set
    End Property
    Private _MaxGeneratedItems As Integer = 10000

    ''' <summary>
    ''' Cancels the page redirect while this control is visible and enabled. A cancel already set by
    ''' another consumer is left as it is, so any one consumer can block the redirect.
    ''' </summary>
    Public Sub OnGalvaVikPrePostBackRedirectEvent(ByVal source As BasePage, ByRef bCancelRedirect As Boolean)
        If Not bCancelRedirect AndAlso Me.Visible AndAlso Me.Enabled Then
            bCancelRedirect = True
        End If
    End Sub

    Public Sub New()
        ' Forces single selection from construction onward, matching the SelectionMode override.
        Me.SelectionMode = ListSelectionMode.Single
    End Sub

    Private Sub RegisterAsPostBackRedirectEventConsumer(ByVal sender As Object, _
        ByVal e As System.EventArgs) Handles MyBase.Init
        ' The page must implement IPostBackRedirectEventProducer. Otherwise the cast fails during
        ' Init and the control cannot run on that page.
        AddHandler CType(CObj(Me.Page), IPostBackRedirectEventProducer).GalvaVikPrePostBackRedirectEvent, AddressOf OnGalvaVikPrePostBackRedirectEvent
    End Sub

    Public Property [ReadOnly]() As Boolean Implements IFieldValueComponent.ReadOnly
        Get
            ' ReadOnly has no storage of its own. It is the inverse of SaveData, so setting one
            ' changes the other.
            Return Not Me.SaveData
        End Get
        Set(ByVal Value As Boolean)
            Me.SaveData = Not Value
        End Set
    End Property

    ' If LoadData is set to False. Will not initialize the field value in the control.
    ' Default value of the LoadData property is True.
    Public Property LoadData() As Boolean Implements IFieldValueComponent.LoadData
        Get
            Return Me._LoadData
        End Get
        Set(ByVal Value As Boolean)
            Me._LoadData = Value
        End Set
    End Property
    Private _LoadData As Boolean = True

    ' If SaveData is set to False. Will not write value back to the database.
    ' Default value of the SaveData property is True.
    Public Property SaveData() As Boolean Implements IFieldValueComponent.SaveData
        Get
            Return Me._SaveData
        End Get
        Set(ByVal Value As Boolean)
            Me._SaveData = Value
        End Set
    End Property
    Private _SaveData As Boolean = True

    Public Property Field() As String Implements IFieldValueComponent.Field
        Get
            Return Me._Field
        End Get
        Set(ByVal value As String)
            If Me._Field <> value Then
                Me._Field = value
                ' Changing Field drops the cached column so the next GetField asks the container
                ' again. Setting the same name keeps the cache.
                Me.Column = Nothing
            End If
        End Set
    End Property
    Private _Field As String

    Public Property DataFormat() As String Implements IFieldValueComponent.DataFormat
        Get
            Return Me._DataFormat
        End Get
        Set(ByVal value As String)
            ' The stored format is never Nothing; Nothing is kept as "".
            If IsNothing(value) Then
                value = ""
            End If
            Me._DataFormat = value
        End Set
    End Property
    Private _DataFormat As String = ""

#Region "Properties that should not show up in the designer"

    ' We show this property as browsable false and set the value so as to hide
    ' this from showing up in property window in designer. This is designed
    ' NOT to mirror the ListBox base class where SelectionMode determines the
    ' selection of more than 1 item at a time, which is not the case in a
    ' FieldValueListBox where each item is coming from a column and selecting
    ' more than one makes no sense.
    Public Overrides Property SelectionMode() As System.Web.UI.WebControls.ListSelectionMode
        Get
            Return MyBase.SelectionMode
        End Get
        Set(ByVal Value As System.Web.UI.WebControls.ListSelectionMode)
            ' The assigned value is ignored, so selection mode is always Single.
            MyBase.SelectionMode = ListSelectionMode.Single
        End Set
    End Property

#End Region

    ' The container of this component.
    Protected Property Container() As IFieldValueComponentContainer
        Get
            Return Me._Container
        End Get
        Set(ByVal Value As IFieldValueComponentContainer)
            Me._Container = Value
        End Set
    End Property
    Private _Container As IFieldValueComponentContainer

    ' The column to which this is bound.
    Protected Property Column() As BaseColumn
        Get
            Return Me._Column
        End Get
        Set(ByVal Value As BaseColumn)
            Me._Column = Value
        End Set
    End Property
    Private _Column As BaseColumn


    ' Call all LoadData handlers
    Protected Overridable Sub OnLoadingData(ByVal e As CancelEventArgs)
        ' The container's handler runs before this control's own event. Either one may set Cancel.
        Dim parent As IFieldValueComponentContainer = Me.GetContainer()

        ' Delegate to the parent first.
        If Not IsNothing(parent) Then
            parent.LoadingDataEventHandler(Me, e)
        End If
        ' Then, fire my event.
        RaiseEvent LoadingData(Me, e)
    End Sub

    ' Call all LoadedData handlers
    Protected Overridable Sub OnLoadedData(ByVal e As EventArgs)
        Dim parent As IFieldValueComponentContainer = Me.GetContainer()

        ' Delegate to the parent first.
        If Not IsNothing(parent) Then
            parent.LoadedDataEventHandler(Me, e)
        End If
        ' Then, fire my event.
        RaiseEvent LoadedData(Me, e)
    End Sub

    ' Call all UpdateData handlers
    Protected Overridable Sub OnSavingData(ByVal e As CancelEventArgs)
        Dim parent As IFieldValueComponentContainer = Me.GetContainer()

        ' Delegate to the parent first.
        If Not IsNothing(parent) Then
            parent.SavingDataEventHandler(Me, e)
        End If
        ' Then, fire my event.
        RaiseEvent SavingData(Me, e)

        ' If nothing was changed then don't bother saving
        ' using the default save logic.
        If Me.OnlySaveIfChanged AndAlso _
           Me.IsInitialValueCurrentValue() AndAlso _
           Not IsNothing(parent) AndAlso _
           parent.IsDataExists() Then
            e.Cancel = True
        End If
    End Sub

    ' Call all DataUpdated handlers
    Protected Overridable Sub OnSavedData(ByVal e As EventArgs)
        Dim parent As IFieldValueComponentContainer = Me.GetContainer()

        ' Delegate to the parent first.
        If Not IsNothing(parent) Then
            parent.SavedDataEventHandler(Me, e)
        End If
        ' Then, fire my event.
        RaiseEvent SavedData(Me, e)
    End Sub

    ' Load the data.
    Public Sub OnLoadData()
        ' With LoadData False, neither LoadingData nor LoadedData is raised.
        If (Not Me.LoadData) Then
            Return
        End If
        Dim e As New CancelEventArgs
        Me.OnLoadingData(e)
        If (e.Cancel) Then
            Return
        End If
        Dim parent As IFieldValueComponentContainer = Me.GetContainer()

        ' Delegate to the parent first.
        If Not IsNothing(parent) Then
            parent.InitializeFieldControl(Me)
        End If
        ' This runs after the container has filled the control, so the initial value is the value
        ' just loaded from the record. That value is what OnlySaveIfChanged later compares
        ' against.
        If Me.ResetInitialValueOnLoad Then
            CType(Me, ITracksInitialValue).ResetInitialValue()
        End If
        OnLoadedData(EventArgs.Empty)
    End Sub

    ' Save the data.
    Public Sub UpdateData() Implements IDataUpdater.UpdateData
        ' With SaveData False, no saving events are raised.
        If (Not Me.SaveData) Then
            Return
        End If

        Dim e As New CancelEventArgs
        Me.OnSavingData(e)
        If (e.Cancel) Then
            Return
        End If

        Dim parent As IFieldValueComponentContainer = Me.GetContainer()

        ' Delegate to the parent first.
        If Not IsNothing(parent) Then
            parent.UpdateData(Me)
        End If
        OnSavedData(EventArgs.Empty)
    End Sub

    ' Retrieve the field container for this file component.
    Public Function GetContainer() As IFieldValueComponentContainer Implements IFieldValueComponent.GetContainer
        ' The container is looked up once and cached. OnDataBinding clears the cache.
        If IsNothing(Me.Container) Then
            Me.Container = MiscUtils.GetFieldValueComponentContainer(Me)
        End If
        Return Me.Container
    End Function

    ' This is used to provide DataBinding Inheritance. Derived classes can override this 
    ' to point to things like DataGridColumn etc. In the base case, points to its field container.
    Public Overridable ReadOnly Property BindingHierarchyParent() As System.Web.UI.Control Implements IDataBoundComponent.BindingHierarchyParent
        Get
            Return CType(CObj(Me.GetContainer()), System.Web.UI.Control)
        End Get
    End Property

    Public Function GetField() As BaseColumn Implements IFieldSource.GetField
        ' If no container is found, Column stays Nothing and the lookup is tried again on the next
        ' call.
        If IsNothing(Me.Column) Then
            Dim parent As IFieldValueComponentContainer = Me.GetContainer()
            If Not IsNothing(parent) Then
                Me.Column = parent.GetField(Me)
            End If
        End If
        Return Me.Column
    End Function

    ' If you use this, you should consider using the GetFieldValue instead.
    <Obsolete("This method will be removed from future versions. Use the GetFieldValue method instead.")> _
    Public Function GetValue() As String Implements IFieldValueComponent.GetValue
        If Not IsNothing(Me.SelectedItem) Then
            Return Me.SelectedItem.Value
        Else
            Return Nothing
        End If
    End Function

    ' If you use this, you should consider using the SetFieldValue instead.
    <Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.")> _
    Public Sub SetValue(ByVal value As String) Implements IFieldValueComponent.SetValue
        ' When no item has this value, the string is parsed and reformatted through the column,
        ' then looked up again. A new item is added only if that canonical form is still missing.
        Dim item As ListItem = Me.Items.FindByValue(value)

        If IsNothing(item) Then
            Try
                ' If the string cannot be parsed, will throw an exception
                Dim col As BaseColumn = Me.GetField

                Dim fieldValue As ColumnValue = col.ParseValue(value)

                ' For a value the column rejects, item stays Nothing. Any current selection is
                ' then cleared and nothing is selected.
                If col.IsValidValue(fieldValue) Then
                    ' We want to add the value equivalent of formatted value
                    Dim strFormattedValue As String = col.FormatValue(fieldValue)
                    If IsNothing(strFormattedValue) Then
                        strFormattedValue = ""
                    End If

                    item = Me.Items.FindByValue(strFormattedValue)
                    If IsNothing(item) Then
                        Dim strDisplayValue As String = col.ToDisplayString(fieldValue)
                        item = New ListItem(strDisplayValue, strFormattedValue)
                        Me.Items.Add(item)
                    End If
                End If
            Catch ex As Exception
                ' Parse, format and column lookup errors all surface as ArgumentException, with
                ' the cause kept as the inner exception.
                Throw New ArgumentException(RU.GetErrMsg(RU.ErrRes.InvalidColumnValue), ex)
            End Try
        End If
        Dim oldListValue As Boolean = Not IsNothing(Me.SelectedItem)
        ' Save a call to ClearSelection() & Select if the values are the same.
        If Not oldListValue OrElse Not Object.Equals(item, Me.SelectedItem) Then
            If oldListValue Then
                Me.ClearSelection() ' Need to do if setting the same value again - the postback data does not automatically clear the selection.
            End If
            If Not IsNothing(item) Then
                item.Selected = True
            End If
        End If
    End Sub

    Public Function GetFieldValue() As ColumnValue Implements IFieldValueComponent.GetFieldValue
        Dim value As ColumnValue
        Try
            Dim field As BaseColumn = Me.GetField()
            ' With no selection, Nothing is parsed, so the column decides what an empty value
            ' means.
            If IsNothing(Me.SelectedItem) Then
                value = field.ParseValue(Nothing, field.DisplayFormat)
            Else
                Dim val As String = Me.SelectedItem.Value
                value = field.ParseValue(val, field.DisplayFormat)
            End If
            Return value
        Catch ex As Exception
            ' If the string cannot be parsed, just return nothing
            Return Nothing
        End Try
    End Function

    Public Sub SetFieldValue(ByVal value As ColumnValue) Implements IFieldValueComponent.SetFieldValue
        If IsNothing(value) Then
            Throw New ArgumentNullException("value")
        End If

        Dim col As BaseColumn = Me.GetField()
        Dim displayvalue As String
        ' With no column, the value's ToString() is matched against existing items. Adding a new
        ' item still calls the column, and any failure there is rethrown as ArgumentException.
        If IsNothing(col) Then
            displayvalue = value.ToString()
        Else
            displayvalue = col.FormatValue(value, col.DisplayFormat)
        End If
        If IsNothing(displayvalue) Then
            displayvalue = ""
        End If
        ' The item value uses the column's DisplayFormat, the same format GetFieldValue parses
        ' with, so a selected value converts back to the same field value.
        Dim item As ListItem = Me.Items.FindByValue(displayvalue)

        If IsNothing(item) Then
            Try
                Dim textValue As String
                ' Only the visible text follows DataFormat. When DataFormat is empty, the column's
                ' display string is used instead.
                If Len(Me.DataFormat) > 0 Then
                    textValue = col.FormatValue(value, Me.DataFormat)
                Else
                    textValue = col.ToDisplayString(value)
                End If

                item = New ListItem(textValue, displayvalue)
                Me.Items.Add(item)
            Catch ex As Exception
                Throw New ArgumentException(RU.GetErrMsg(RU.ErrRes.InvalidColumnValue), ex)
            End Try
        End If
        Dim oldListValue As Boolean = Not IsNothing(Me.SelectedItem)
        ' Save a call to ClearSelection() & Select if the values are the same.
        If Not oldListValue OrElse Not Object.Equals(item, Me.SelectedItem) Then
            If oldListValue Then
                Me.ClearSelection() ' Need to do if setting the same value again - the postback data does not automatically clear the selection.
            End If
            If Not IsNothing(item) Then
                item.Selected = True
            End If
        End If
    End Sub

    Private ReadOnly Property IFieldValueListComponent_Items() As ListItemCollection Implements IFieldValueListComponent.Items
        Get
            Return Me.Items
        End Get
    End Property

    ''' <summary>
    ''' Compares the stored string with SelectedValue, so it depends on both being the same string.
    ''' </summary>
    Public Overridable Function IsInitialValueCurrentValue() As Boolean Implements ITracksInitialValue.IsInitialValueCurrentValue
        Return Object.Equals(Me.InitialValue, Me.SelectedValue)

    End Function
    Public Overridable Sub ResetInitialValue() Implements ITracksInitialValue.ResetInitialValue
        Me.InitialValue = Me.SelectedValue
    End Sub

    Public Overridable Property InitialValue() As Object Implements ITracksInitialValue.InitialValue
        Get
            Return Me._InitialValue
        End Get
        Set(ByVal Value As Object)
            Me._InitialValue = CType(Value, String)
        End Set
    End Property
    Private _InitialValue As String

    Public Overridable Property CurrentValue() As Object Implements ITracksInitialValue.CurrentValue
        Get
            Return Me.SelectedValue
        End Get
        Set(ByVal Value As Object)
            Me.SelectedValue = CType(Value, String)
        End Set
    End Property

    ''' <summary>
    ''' Clearing the cached container and column first makes GetField resolve them again for the new
    ''' data source. OnLoadData runs after the base call, which raises DataBinding, so a Field set
    ''' by a binding expression is already assigned when loading starts.
    ''' </summary>
    Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)
        ' We need to reset existing information kept by this
        ' class when the datasource changes. Otherwise, it 
        ' will pick up the previous settings to do any data
        ' binding.
        Me.Container = Nothing
        Me.Column = Nothing

        MyBase.OnDataBinding(e)

        ' Load the data.
        Me.OnLoadData()
    End Sub

    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        ' The base state is restored first, which puts back the ViewState entries written in
        ' SaveViewState. The fields are then copied out of those entries.
        MyBase.LoadViewState(savedState)

        ' Populate all the member variables.
        Me._Field = CType(Me.ViewState("Field"), String)
        Me._DataFormat = CType(Me.ViewState("DataFormat"), String)
        Me._ResetInitialValueOnLoad = CType(Me.ViewState("ResetInitialValueOnLoad"), Boolean)
        Me._OnlySaveIfChanged = CType(Me.ViewState("OnlySaveIfChanged"), Boolean)
        Me._LoadData = CType(Me.ViewState("LoadData"), Boolean)
        Me._SaveData = CType(Me.ViewState("SaveData"), Boolean)
        Me._AutoGenerateItems = CType(Me.ViewState("AutoGenerateItems"), Boolean)
        Me._MaxGeneratedItems = CType(Me.ViewState("MaxGeneratedItems"), Integer)
        Me._InitialValue = CType(Me.ViewState("InitialValue"), String)
    End Sub

    Protected Overrides Function SaveViewState() As Object
        ' Save all the member variables.
        Me.ViewState.Item("InitialValue") = Me._InitialValue
        Me.ViewState.Item("Field") = Me._Field
        Me.ViewState.Item("DataFormat") = Me._DataFormat
        Me.ViewState.Item("ResetInitialValueOnLoad") = Me._ResetInitialValueOnLoad
        Me.ViewState.Item("OnlySaveIfChanged") = Me._OnlySaveIfChanged
        Me.ViewState.Item("LoadData") = Me._LoadData
        Me.ViewState.Item("SaveData") = Me._SaveData
        Me.ViewState.Item("AutoGenerateItems") = Me._AutoGenerateItems
        Me.ViewState.Item("MaxGeneratedItems") = Me._MaxGeneratedItems

        Return MyBase.SaveViewState()
    End Function

    ' If ResetInitialValueOnLoad is set to False, the value at load time will
    ' be used as the initial value, irrespective of wheather LoadData is set 
    ' to True. If value is not reset on load, timestamp & initial value will 
    ' remain as they were set the last time. Default is True.
    <Bindable(True), _
       DefaultValue("True"), _
       Category("Behavior")> _
    Public Property ResetInitialValueOnLoad() As Boolean
        Get
            Return Me._ResetInitialValueOnLoad
        End Get
        Set(ByVal Value As Boolean)
            Me._ResetInitialValueOnLoad = Value
        End Set
    End Property
    Private _ResetInitialValueOnLoad As Boolean = True

    ' If OnlySaveIfChanged is set to True, then on data save, if the value of the 
    ' control is equal to the initial value, the control will not be saved. 
    ' Default is True.
    <Bindable(True), _
       DefaultValue("True"), _
       Category("Behavior")> _
    Public Property OnlySaveIfChanged() As Boolean
        Get
            Return Me._OnlySaveIfChanged
        End Get
        Set(ByVal Value As Boolean)
            Me._OnlySaveIfChanged = Value
        End Set
    End Property
    Private _OnlySaveIfChanged As Boolean = True

End Class
End Namespace
#End Region
