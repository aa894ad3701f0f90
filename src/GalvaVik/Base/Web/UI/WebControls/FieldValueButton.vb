' A button that shows the value of one data field and never writes it back. On data binding it
' drops its cached container and column, then OnLoadData raises the loading events, asks the
' container to initialize the control, and raises the loaded events. Value conversion runs in two
' layers: the column's own format (DataFormat, or a default chosen by SaveData), wrapped by the
' optional TextFormat. The container and column are found lazily and cached until the next data
' binding or Field change, and the property values survive postbacks through view state.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Web.UI
Imports GalvaVik.Base
Imports GalvaVik.Base.Configuration
Imports GalvaVik.Base.Resources
Imports GalvaVik.Base.Utils

Namespace GalvaVik.Base.Web.UI.WebControls

''' <summary>
''' Inherits Button, so the caption shown is the formatted field value; Render below suppresses the
''' button entirely when that caption is empty.
''' </summary>
<DefaultProperty("Text"), ToolboxData("<{0}:FieldValueButton runat=server></{0}:FieldValueButton>")> _
Public Class FieldValueButton
    Inherits Button
    Implements IFieldValueComponent

#Region " Data Binding "

    Public Event SavedData As ISavesData.SavedDataEventHandler Implements ISavesData.SavedData
    Public Event SavingData As ISavesData.SavingDataEventHandler Implements ISavesData.SavingData

    Public Event LoadedData As ILoadsData.LoadedDataEventHandler Implements ILoadsData.LoadedData
    Public Event LoadingData As ILoadsData.LoadingDataEventHandler Implements ILoadsData.LoadingData

    ''' <summary>
    ''' Defaults make the control load its value on binding and never save it; the SaveData setter
    ''' only accepts False.
    ''' </summary>
    Private _LoadData As Boolean = True
    Private _SaveData As Boolean = False
    Private _Field As String
    Private _DataFormat As String = ""

    Public Property [ReadOnly]() As Boolean Implements IFieldValueComponent.ReadOnly
        Get
            ' ReadOnly is the inverse of SaveData, so setting ReadOnly to False means SaveData =
            ' True and throws.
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
            If Value Then
                ' Any True value is rejected, so the only way _SaveData becomes True is through
                ' restored view state.
                Throw New ArgumentOutOfRangeException("Value", Value, RU.GetErrMsg(RU.ErrRes.MustBeFalse))
            End If
            _SaveData = Value
        End Set
    End Property

    Public Property Field() As String Implements IFieldValueComponent.Field
        Get
            Return _Field
        End Get
        Set(ByVal Value As String)
            ' Returning early on an unchanged name keeps the cached Column; assigning the same
            ' Field again does not force a new lookup.
            If _Field = Value Then Return
            _Field = Value

            ' The Column has to be reset whenever the Field changes.
            Column = Nothing
        End Set
    End Property

    Public Property DataFormat() As String Implements IFieldValueComponent.DataFormat
        Get
            Return _DataFormat
        End Get
        Set(ByVal Value As String)
            ' Keeps the field non-null, so an empty DataFormat means "use the column's default
            ' format" in GetFieldValue and SetFieldValue.
            If IsNothing(Value) Then Value = ""
            _DataFormat = Value
        End Set
    End Property

    ''' <summary>
    ''' Composite format wrapped around the display value; for example "Total: {0}" with value "42"
    ''' shows "Total: 42".
    ''' </summary>
    <Category("Appearance"), Bindable(True), DefaultValue("")> _
    Public Property TextFormat() As String
        Get
            Return _TextFormat
        End Get
        Set(ByVal Value As String)
            _TextFormat = Value
        End Set
    End Property

    Private _TextFormat As String = ""

    ' We hold on to a reference to the FieldValueComponentContainer and the
    ' Column during binding for performance reasons.
    Protected Property Container() As IFieldValueComponentContainer
        Get
            Return _Container
        End Get
        Set(ByVal Value As IFieldValueComponentContainer)
            _Container = Value
        End Set
    End Property
    Private _Container As IFieldValueComponentContainer
    Protected Property Column() As Base.Data.BaseColumn
        Get
            Return _Column
        End Get
        Set(ByVal Value As Base.Data.BaseColumn)
            _Column = Value
        End Set
    End Property
    Private _Column As Base.Data.BaseColumn

#Region "Field Value Component Interface"

    ' Events Raisers

    Protected Overridable Sub OnLoadingData(ByVal e As CancelEventArgs)
        ' The container's handler runs before the control's own subscribers, so it can set Cancel
        ' first, and subscribers see that flag and may still change it.
        Dim obj As IFieldValueComponentContainer = GetContainer()
        If Not IsNothing(obj) Then obj.LoadingDataEventHandler(Me, e)
        RaiseEvent LoadingData(Me, e)
    End Sub

    Protected Overridable Sub OnLoadedData(ByVal e As EventArgs)
        Dim obj As IFieldValueComponentContainer = GetContainer()
        If Not IsNothing(obj) Then obj.LoadedDataEventHandler(Me, e)
        RaiseEvent LoadedData(Me, e)
    End Sub

    Protected Overridable Sub OnSavingData(ByVal e As CancelEventArgs)
        Dim obj As IFieldValueComponentContainer = GetContainer()
        If Not IsNothing(obj) Then obj.SavingDataEventHandler(Me, e)
        RaiseEvent SavingData(Me, e)
    End Sub

    Protected Overridable Sub OnSavedData(ByVal e As EventArgs)
        Dim obj As IFieldValueComponentContainer = GetContainer()
        If Not IsNothing(obj) Then obj.SavedDataEventHandler(Me, e)
        RaiseEvent SavedData(Me, e)
    End Sub

    ''' <summary>
    ''' Not tied to an interface member; it is driven from OnDataBinding. OnLoadedData is still
    ''' raised when no container is found and nothing was initialized.
    ''' </summary>
    Public Sub OnLoadData()
        If Not DirectCast(Me, IFieldValueComponent).LoadData Then Return

        Dim e As New CancelEventArgs
        OnLoadingData(e)

        If Not e.Cancel Then
            Dim obj As IFieldValueComponentContainer = GetContainer()
            If Not IsNothing(obj) Then obj.InitializeFieldControl(Me)
            OnLoadedData(EventArgs.Empty)
        End If
    End Sub

    Public Sub UpdateData() Implements IDataUpdater.UpdateData
        ' Returns at once while SaveData is False, so the saving events and the container's
        ' UpdateData normally never run for this control.
        If Not DirectCast(Me, IFieldValueComponent).SaveData Then Return

        Dim e As New CancelEventArgs
        OnSavingData(e)

        If Not e.Cancel Then
            Dim obj As IFieldValueComponentContainer = GetContainer()
            If Not IsNothing(obj) Then obj.UpdateData(Me)
            OnSavedData(EventArgs.Empty)
        End If
    End Sub

    Public Function GetContainer() As IFieldValueComponentContainer Implements IFieldValueComponent.GetContainer
        ' Cached after the first lookup; OnDataBinding clears it so each binding pass finds the
        ' container again.
        If IsNothing(Container) Then Container = Utils.MiscUtils.GetFieldValueComponentContainer(Me)
        Return Container
    End Function

    Public Overridable ReadOnly Property BindingHierarchyParent() As Control Implements IDataBoundComponent.BindingHierarchyParent
        Get
            ' Nothing passes through as Nothing; a container that is not a Control makes CType
            ' throw.
            Return CType(GetContainer(), Control)
        End Get
    End Property

    Public Function GetField() As Base.Data.BaseColumn Implements IFieldSource.GetField
        ' Only a successful lookup is cached; with no container, Column stays Nothing and the next
        ' call tries again.
        If IsNothing(Column) Then
            Dim obj As IFieldValueComponentContainer = GetContainer()
            If Not IsNothing(obj) Then
                Column = obj.GetField(Me)
            End If
        End If

        Return Column
    End Function

    <Obsolete("This method will be removed from future versions. Use the GetFieldValue method instead.")> _
    Public Function GetValue() As String Implements IFieldValueComponent.GetValue
        ' Return the data value (not the display value) from the Text property.
        If Len(TextFormat) > 0 AndAlso Len(Text) > 0 Then
            ' TextFormat must yield exactly one embedded value from Text; any other count throws
            ' rather than guessing which part is the data.
            Dim values As Object() = StringUtils.Unformat(TextFormat, Text)
            If values.Length = 1 Then
                Return CStr(values(0))
            Else
                Throw New Exception(RU.GetErrMsg_InvalidValueForFormattedFvc(Text, TextFormat))
            End If
        Else
            Return Text
        End If
    End Function

    ' Set the Text property to the string representing data value.
    <Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.")> _
    Public Sub SetValue(ByVal value As String) Implements IFieldValueComponent.SetValue
        ' When read-only, the raw value is first normalized to the column's display string before
        ' TextFormat wraps it.
        value = FormatValue(value)
        ' An empty value skips TextFormat, so the Text stays empty and Render emits nothing.
        If Len(TextFormat) > 0 AndAlso Len(value) > 0 Then
            Text = String.Format(TextFormat, value)
        Else
            Text = value
        End If
    End Sub

    ' Get the value as a typed ColumnValue.
    Public Function GetFieldValue() As Base.Data.ColumnValue Implements IFieldValueComponent.GetFieldValue
        ' Return the data value (not the display value) from the Text property.
        Try
            Dim stringValue As String
            If Len(TextFormat) > 0 AndAlso Len(Text) > 0 Then
                Dim values As Object() = StringUtils.Unformat(TextFormat, Text)
                If values.Length = 1 Then
                    stringValue = CStr(values(0))
                Else
                    Throw New Exception(RU.GetErrMsg_InvalidValueForFormattedFvc(Text, TextFormat))
                End If
            Else
                stringValue = Text
            End If

            ' If GetField returns Nothing, the ParseValue call below throws and the Catch returns
            ' Nothing, just as for a format mismatch; callers get Nothing for any failure.
            Dim fieldColumn As Base.Data.BaseColumn = GetField()
            ' The format is chosen in the same order as SetFieldValue (DataFormat, then
            ' DisplayFormat when saving, else ToDisplayStringFormat), so a value set and read back
            ' parses with the format that produced it.
            If Len(DataFormat) > 0 Then
                Return fieldColumn.ParseValue(stringValue, DataFormat)
            ElseIf SaveData Then
                Return fieldColumn.ParseValue(stringValue, fieldColumn.DisplayFormat)
            Else
                Return fieldColumn.ParseValue(stringValue, fieldColumn.ToDisplayStringFormat)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' Set the Text property with the display string for the given ColumnValue.
    Public Sub SetFieldValue(ByVal value As Base.Data.ColumnValue) _
    Implements IFieldValueComponent.SetFieldValue
        ' Unlike GetFieldValue, failures here are not swallowed: a null value throws, and column
        ' formatting errors propagate.
        If IsNothing(value) Then Throw New ArgumentNullException("value")

        Dim fieldColumn As Base.Data.BaseColumn = GetField()
        Dim stringValue As String
        ' Without a column there is no format to apply, so the value's own ToString is shown.
        If IsNothing(fieldColumn) Then
            stringValue = value.ToString()
        ElseIf Len(DataFormat) > 0 Then
            stringValue = fieldColumn.FormatValue(value, DataFormat)
        ElseIf SaveData Then
            stringValue = fieldColumn.FormatValue(value, fieldColumn.DisplayFormat)
        Else
            stringValue = fieldColumn.ToDisplayString(value)
        End If

        ' With TextFormat "Total: {0}", "42" becomes "Total: 42"; an empty string stays empty so
        ' the button is hidden.
        If Len(TextFormat) > 0 AndAlso Len(stringValue) > 0 Then
            stringValue = String.Format(TextFormat, stringValue)
        End If
        Text = stringValue
    End Sub

    Protected Overridable Function FormatValue(ByVal value As String) As String
        If Not SaveData Then
            Dim fieldColumn As Base.Data.BaseColumn = GetField()
            If Not IsNothing(fieldColumn) Then
                ' Parsing and redisplaying through the column turns a raw stored string into the
                ' column's display form; with no column the value is returned unchanged.
                Return fieldColumn.ToDisplayString(fieldColumn.ParseValue(value))
            End If
        End If

        Return value
    End Function

#End Region

    Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
        ' Caches are cleared before binding so a changed container or Field is found again;
        ' OnLoadData runs after the base DataBinding event, so handlers can still change Field or
        ' LoadData first.
        Container = Nothing
        Column = Nothing
        MyBase.OnDataBinding(e)
        OnLoadData()
    End Sub

#End Region

    ' Do not emit HTML for the control if there is no text.
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        ' Len of Nothing is 0, so empty or missing text renders no markup at all.
        If Len(Text) < 1 Then Return
        MyBase.Render(writer)
    End Sub


    ' Retrieving the control's state.

    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        MyBase.LoadViewState(savedState)
        ' CStr and CBool of a missing entry give Nothing and False, so state saved without these
        ' keys restores LoadData as False.
        _Field = CStr(Me.ViewState("Field"))
        _DataFormat = CStr(Me.ViewState("DataFormat"))
        _LoadData = CBool(Me.ViewState("LoadData"))
        _SaveData = CBool(Me.ViewState("SaveData"))
        _TextFormat = CStr(Me.ViewState("TextFormat"))
    End Sub


    ' Saves the control's state.

    Protected Overrides Function SaveViewState() As Object
        ' The values are stored before the base call so they are part of the state it returns.
        Me.ViewState("Field") = _Field
        Me.ViewState("DataFormat") = _DataFormat
        Me.ViewState("LoadData") = _LoadData
        Me.ViewState("SaveData") = _SaveData
        Me.ViewState("TextFormat") = _TextFormat
        Return MyBase.SaveViewState()
    End Function

End Class

End Namespace
