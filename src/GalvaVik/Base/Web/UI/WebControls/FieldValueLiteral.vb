' A Literal that shows one data field's value and can write it back, acting as a field-value
' component inside an IFieldValueComponentContainer found by walking up from the control. On data
' binding, OnLoadData raises the loading events and then asks the container to fill the control.
' On save, UpdateData raises the saving events and then asks the container to store the value.
' GetFieldValue and SetFieldValue convert between the column's typed value and the Text shown on
' the page, by way of a data format, HTML encoding and an optional TextFormat wrapper. The
' container and column are resolved lazily, cached, and cleared on each data binding.
Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Utils
Imports GalvaVik.Base.Resources

Namespace GalvaVik.Base.Web.UI.WebControls

<DefaultProperty("Text"), ToolboxData("<{0}:FieldValueLiteral runat=server></{0}:FieldValueLiteral>")> _
Public Class FieldValueLiteral
    Inherits Literal
    Implements IFieldValueComponent

    Public Event LoadingData As ILoadsData.LoadingDataEventHandler Implements ILoadsData.LoadingData
    Public Event LoadedData As ILoadsData.LoadedDataEventHandler Implements ILoadsData.LoadedData
    Public Event SavingData As ISavesData.SavingDataEventHandler Implements ISavesData.SavingData
    Public Event SavedData As ISavesData.SavedDataEventHandler Implements ISavesData.SavedData

    ''' <summary>
    ''' Inverse view of SaveData. Because SaveData defaults to False, ReadOnly reads True until
    ''' something turns saving on.
    ''' </summary>
    <Obsolete("The ReadOnly property will be removed from future versions. Set the SaveData property to the opposite value.")> _
    Public Property [ReadOnly]() As Boolean Implements IFieldValueComponent.ReadOnly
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

    Private _SaveData As Boolean = False
    Public Property SaveData() As Boolean Implements IFieldValueComponent.SaveData
        Get
            Return _SaveData
        End Get
        Set(ByVal Value As Boolean)
            _SaveData = Value
        End Set
    End Property


    ''' <summary>
    ''' Name of the bound field. The setter clears the cached Column only when the name actually
    ''' changes, so the next GetField asks the container again.
    ''' </summary>
    Private _Field As String
    Public Property Field() As String Implements IFieldValueComponent.Field
        Get
            Return _Field
        End Get
        Set(ByVal value As String)
            If _Field <> value Then
                _Field = value
                Column = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing is stored as an empty string, so callers can test the format with Len and never need
    ''' a null check.
    ''' </summary>
    Private _DataFormat As String = ""
    Public Property DataFormat() As String Implements IFieldValueComponent.DataFormat
        Get
            Return _DataFormat
        End Get
        Set(ByVal value As String)
            If IsNothing(value) Then
                value = ""
            End If
            _DataFormat = value
        End Set

    End Property

    ''' <summary>
    ''' Composite format that wraps the display value, for example "Total: {0}" turns "5" into
    ''' "Total: 5". Reading the value back relies on StringUtils.Unformat pulling exactly one value
    ''' out of Text.
    ''' </summary>
    Private _TextFormat As String = ""
    <Category("Appearance"), DefaultValue(""), Bindable(True)> _
    Public Property TextFormat() As String
        Get
            Return _TextFormat
        End Get
        Set(ByVal Value As String)
            _TextFormat = Value
        End Set
    End Property

    Private _HtmlEncodeValue As Boolean = True
    <Category("Behavior"), DefaultValue("True"), Bindable(True)> _
    Public Property HtmlEncodeValue() As Boolean
        Get
            Return _HtmlEncodeValue
        End Get
        Set(ByVal Value As Boolean)
            _HtmlEncodeValue = Value
        End Set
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
    <Category("Behavior"), DefaultValue("True"), Bindable(True)> _
    Public Property ResetInitialValueOnLoad() As Boolean
        Get
            Return _ResetInitialValueOnLoad
        End Get
        Set(ByVal Value As Boolean)
            _ResetInitialValueOnLoad = Value
        End Set
    End Property

    Private _OnlySaveIfChanged As Boolean = True
    <Category("Behavior"), DefaultValue("True"), Bindable(True)> _
    Public Property OnlySaveIfChanged() As Boolean
        Get
            Return _OnlySaveIfChanged
        End Get
        Set(ByVal Value As Boolean)
            _OnlySaveIfChanged = Value
        End Set
    End Property

    ''' <summary>
    ''' The container's handler runs before this control's own LoadingData event, so either one can
    ''' cancel through e.
    ''' </summary>
    Protected Overridable Sub OnLoadingData(ByVal e As CancelEventArgs)
        Dim parentContainer As IFieldValueComponentContainer
        parentContainer = GetContainer()
        If Not IsNothing(parentContainer) Then
            parentContainer.LoadingDataEventHandler(Me, e)
        End If
        RaiseEvent LoadingData(Me, e)
    End Sub

    Protected Overridable Sub OnLoadedData(ByVal e As EventArgs)
        Dim parentContainer As IFieldValueComponentContainer
        parentContainer = GetContainer()
        If Not IsNothing(parentContainer) Then
            parentContainer.LoadedDataEventHandler(Me, e)
        End If
        RaiseEvent LoadedData(Me, e)
    End Sub

    Protected Overridable Sub OnSavingData(ByVal e As CancelEventArgs)
        Dim parentContainer As IFieldValueComponentContainer
        parentContainer = GetContainer()
        If Not IsNothing(parentContainer) Then
            parentContainer.SavingDataEventHandler(Me, e)
        End If
        RaiseEvent SavingData(Me, e)

        ' This check runs after both handlers. When only changes are saved, the value is unchanged
        ' and the container reports existing data, the save is cancelled whatever the handlers
        ' set.
        If Me.OnlySaveIfChanged AndAlso Me.IsInitialValueCurrentValue() AndAlso Not IsNothing(parentContainer) AndAlso parentContainer.IsDataExists() Then
            e.Cancel = True
        End If
    End Sub

    Protected Overridable Sub OnSavedData(ByVal e As EventArgs)
        Dim parentContainer As IFieldValueComponentContainer
        parentContainer = GetContainer()
        If Not IsNothing(parentContainer) Then
            parentContainer.SavedDataEventHandler(Me, e)
        End If
        RaiseEvent SavedData(Me, e)
    End Sub

    ''' <summary>
    ''' The LoadData flag and a cancelled LoadingData both stop the load before the container
    ''' touches the control. The initial value is reset only after the container has filled it, so
    ''' it records the freshly loaded value.
    ''' </summary>
    Public Sub OnLoadData()
        If Not Me.LoadData() Then
            Exit Sub
        End If

        Dim e As New CancelEventArgs
        Me.OnLoadingData(e)
        If e.Cancel Then
            Exit Sub
        End If

        Dim parentContainer As IFieldValueComponentContainer
        parentContainer = GetContainer()
        If Not IsNothing(parentContainer) Then
            parentContainer.InitializeFieldControl(Me)
        End If

        If ResetInitialValueOnLoad Then
            ResetInitialValue()
        End If

        Me.OnLoadedData(EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Mirrors OnLoadData on the save side. Saving can be stopped by SaveData being False, by a
    ''' handler, or by the unchanged-value rule in OnSavingData. With no container, only the events
    ''' fire.
    ''' </summary>
    Public Sub UpdateData() Implements IDataUpdater.UpdateData
        If Not Me.SaveData() Then
            Exit Sub
        End If

        Dim e As New CancelEventArgs
        Me.OnSavingData(e)
        If e.Cancel Then
            Exit Sub
        End If

        Dim parentContainer As IFieldValueComponentContainer
        parentContainer = GetContainer()
        If Not IsNothing(parentContainer) Then
            parentContainer.UpdateData(Me)
        End If
        Me.OnSavedData(EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The container is cached after the first lookup. While the lookup keeps returning Nothing, it
    ''' is repeated on every call.
    ''' </summary>
    Public Function GetContainer() As IFieldValueComponentContainer Implements IFieldValueComponent.GetContainer
        If IsNothing(Container) Then
            Container = MiscUtils.GetFieldValueComponentContainer(Me)
        End If
        Return Container
    End Function

    Public Overridable ReadOnly Property BindingHierarchyParent() As Control Implements IDataBoundComponent.BindingHierarchyParent
        Get
            ' A missing container gives Nothing.
            Return CType(GetContainer(), Control)
        End Get
    End Property

    ''' <summary>
    ''' Column is cached in the same way as the container. Field and OnDataBinding clear it to force
    ''' a new lookup.
    ''' </summary>
    Public Function GetField() As BaseColumn Implements IFieldSource.GetField
        If IsNothing(Column) Then
            Dim c As IFieldValueComponentContainer
            c = GetContainer()
            If Not IsNothing(c) Then
                Column = c.GetField(Me)
            End If
        End If
        Return Column
    End Function

    <Obsolete("This method will be removed from future versions. Use the GetFieldValue method instead.")> _
    Public Function GetValue() As String Implements IFieldValueComponent.GetValue
        Dim result As String

        ' When text is present, the TextFormat wrapper is stripped first; only a single extracted
        ' value is accepted.
        If Len(TextFormat) > 0 _
            AndAlso Len(Text) > 0 Then
            Dim values As Object()
            values = StringUtils.Unformat(TextFormat, Text)

            If values.Length = 1 Then
                result = CType(values(0), String)
            Else
                Throw New System.Exception(RU.GetErrMsg_InvalidValueForFormattedFvc(Text, TextFormat))
            End If
        Else
            result = Text
        End If

        If Me.HtmlEncodeValue Then
            result = HttpUtility.HtmlDecode(result)
        End If

        Return result
    End Function

    <Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.")> _
    Public Sub SetValue(ByVal value As String) Implements IFieldValueComponent.SetValue
        ' FormatValue normalises the value for display when the control does not save. Encoding
        ' comes before the TextFormat wrapper, so the wrapper's own text is not HTML-encoded.
        value = Me.FormatValue(value)
        If Me.HtmlEncodeValue Then
            value = HttpUtility.HtmlEncode(value)
        End If

        If Len(Me.TextFormat) > 0 _
           AndAlso Len(value) > 0 Then
            Text = String.Format(Me.TextFormat, value)
        Else
            Text = value
        End If
    End Sub

    ''' <summary>
    ''' Reverses SetFieldValue in the opposite order: the TextFormat wrapper is stripped, then the
    ''' text is HTML-decoded, then it is parsed with the same format choice. Any exception,
    ''' including one from a missing column, makes the method return Nothing instead of propagating.
    ''' </summary>
    Public Function GetFieldValue() As ColumnValue Implements IFieldValueComponent.GetFieldValue
        Try
            Dim value As String
            If Len(Me.TextFormat) > 0 _
                AndAlso Len(Me.Text) > 0 Then
                Dim values As Object()
                values = StringUtils.Unformat(Me.TextFormat, Me.Text)
                If values.Length = 1 Then
                    value = CType(values(0), String)
                Else
                    Throw New System.Exception( _
                        RU.GetErrMsg_InvalidValueForFormattedFvc(Me.Text, Me.TextFormat))
                End If
            Else
                value = Me.Text
            End If

            If Me.HtmlEncodeValue Then
                value = HttpUtility.HtmlDecode(value)
            End If

            Dim c As BaseColumn
            c = Me.GetField()

            Dim result As ColumnValue
            ' This three-way format choice must match SetFieldValue so that a value written out
            ' parses back. A non-empty DataFormat always wins. When saving on every postback
            ' (SaveData without OnlySaveIfChanged), DisplayFormat is used. Otherwise the column's
            ' plain display-string format is used.
            If Len(Me.DataFormat) > 0 Then
                result = c.ParseValue(value, Me.DataFormat)
            ElseIf Me.SaveData AndAlso Not Me.OnlySaveIfChanged Then
                result = c.ParseValue(value, c.DisplayFormat)
            Else
                result = c.ParseValue(value, c.ToDisplayStringFormat)
            End If

            Return result
        Catch e As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Null is rejected up front. Without a column, the value's own ToString is shown unformatted,
    ''' though encoding and the TextFormat wrapper still apply.
    ''' </summary>
    Public Sub SetFieldValue(ByVal value As ColumnValue) Implements IFieldValueComponent.SetFieldValue
        If IsNothing(value) Then
            Throw New ArgumentNullException("value")
        End If

        Dim c As BaseColumn
        c = Me.GetField()

        Dim displayValue As String
        If IsNothing(c) Then
            displayValue = value.ToString()
        Else
            If Len(Me.DataFormat) > 0 Then
                displayValue = c.FormatValue(value, Me.DataFormat)
            ElseIf Me.SaveData AndAlso Not Me.OnlySaveIfChanged Then
                displayValue = c.FormatValue(value, c.DisplayFormat)
            Else
                displayValue = c.ToDisplayString(value)
            End If
        End If

        If Me.HtmlEncodeValue Then
            displayValue = System.Web.HttpUtility.HtmlEncode(displayValue)
        End If

        ' Empty display text is left empty rather than wrapped, so an empty value never shows the
        ' wrapper's literal text. This matches the Len check used when reading the value back.
        If Len(Me.TextFormat) > 0 _
           AndAlso Len(displayValue) > 0 Then
            displayValue = String.Format(Me.TextFormat, displayValue)
        End If

        Me.Text = displayValue
    End Sub

    ''' <summary>
    ''' For a control that does not save, a raw string is parsed and re-rendered in the column's
    ''' display form. For a saving control, or when no column is found, the value is passed through
    ''' unchanged.
    ''' </summary>
    Protected Overridable Function FormatValue(ByVal value As String) As String
        If Not Me.SaveData Then
            Dim colum As BaseColumn
            colum = Me.GetField()
            If Not IsNothing(colum) Then
                Dim fieldValue As ColumnValue
                fieldValue = colum.ParseValue(value)
                Return colum.ToDisplayString(fieldValue)
            End If
        End If
        Return value
    End Function

    ''' <summary>
    ''' Dropping the cached container and column makes this binding resolve them against the current
    ''' control tree and field. The load runs after the base binding, so the container's values
    ''' replace whatever the base binding set.
    ''' </summary>
    Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
        Container = Nothing
        Column = Nothing
        MyBase.OnDataBinding(e)
        OnLoadData()
    End Sub

    ''' <summary>
    ''' The fields are read after the base class has restored ViewState, using the same keys written
    ''' in SaveViewState. The private fields are set directly, so the Field setter's column reset is
    ''' bypassed.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        MyBase.LoadViewState(savedState)
        Me._Field = CType(ViewState("Field"), String)
        Me._DataFormat = CType(ViewState("DataFormat"), String)
        Me._ResetInitialValueOnLoad = CType(ViewState("ResetInitialValueOnLoad"), Boolean)
        Me._OnlySaveIfChanged = CType(ViewState("OnlySaveIfChanged"), Boolean)
        Me._LoadData = CType(ViewState("LoadData"), Boolean)
        Me._SaveData = CType(ViewState("SaveData"), Boolean)
        Me._TextFormat = CType(ViewState("TextFormat"), String)
        Me._HtmlEncodeValue = CType(ViewState("HtmlEncodeValue"), Boolean)
    End Sub

    ''' <summary>
    ''' The fields are copied into ViewState before the base call, so they are part of the state the
    ''' base class returns.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
        ViewState("Field") = Me._Field
        ViewState("DataFormat") = Me._DataFormat
        ViewState("ResetInitialValueOnLoad") = Me._ResetInitialValueOnLoad
        ViewState("OnlySaveIfChanged") = Me._OnlySaveIfChanged
        ViewState("LoadData") = Me._LoadData
        ViewState("SaveData") = Me._SaveData
        ViewState("TextFormat") = Me._TextFormat
        ViewState("HtmlEncodeValue") = Me._HtmlEncodeValue
        Return MyBase.SaveViewState()
    End Function

End Class
End Namespace
