' An ASP.NET label that shows one field's value and can write it back through the nearest
' field-value container. OnDataBinding starts loading: the Loading and Loaded events run, and the
' container fills the label in between, with GetContainer and GetField caching the container and
' the column. UpdateData mirrors this for saving, and only runs when SaveData is set.
' SetFieldValue and GetFieldValue turn a ColumnValue into Text and back, each applying the column
' format, HTML encoding and TextFormat in opposite order. The settings survive postbacks through
' ViewState.
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Utils

Namespace GalvaVik.Base.Web.UI.WebControls
    <DefaultProperty("Text"), ToolboxData("<{0}:FieldValueLabel runat=server></{0}:FieldValueLabel>")> _
    Public Class FieldValueLabel
        Inherits Web.UI.WebControls.Label
        Implements IFieldValueComponent


        Public Event LoadingData As ILoadsData.LoadingDataEventHandler Implements ILoadsData.LoadingData
        Public Event SavedData As ISavesData.SavedDataEventHandler Implements ISavesData.SavedData
        Public Event SavingData As ISavesData.SavingDataEventHandler Implements ISavesData.SavingData

        Public Event LoadedData As ILoadsData.LoadedDataEventHandler Implements ILoadsData.LoadedData

        ''' <summary>
        ''' Loading is on by default and saving is off, so a new label is read-only until SaveData
        ''' is set.
        ''' </summary>
        Private _LoadData As Boolean = True

        Private _SaveData As Boolean = False

        ''' <summary>
        ''' Has no field of its own: it reads and writes the inverse of SaveData, so ReadOnly = True
        ''' is the same as SaveData = False.
        ''' </summary>
        Public Property [ReadOnly]() As Boolean Implements IFieldValueComponent.ReadOnly
            Get
                Return Not SaveData
            End Get
            Set(Value As Boolean)
                SaveData = Not Value
            End Set
        End Property

        Public Property LoadData() As Boolean Implements IFieldValueComponent.LoadData
            Get
                Return _LoadData
            End Get
            Set(Value As Boolean)
                _LoadData = Value
            End Set
        End Property

        Public Property SaveData() As Boolean Implements IFieldValueComponent.SaveData
            Get
                Return _SaveData
            End Get
            Set(Value As Boolean)
                _SaveData = Value
            End Set
        End Property


        Private _Field As String

        Public Property Field() As String Implements IFieldValueComponent.Field
            Get
                Return _Field
            End Get
            Set(value As String)
                ' VB string comparison treats Nothing and "" as equal, so changing between those
                ' two keeps the cached column.
                If _Field <> value Then
                    _Field = value
                    ' Clears the cached column so the next GetField resolves the column for the
                    ' new field name.
                    Column = Nothing
                End If
            End Set
        End Property


        Private _DataFormat As String = ""


        Public Property DataFormat() As String Implements IFieldValueComponent.DataFormat
            Get
                Return _DataFormat
            End Get
            Set(value As String)
                ' Stores Nothing as "", so the Len checks on DataFormat see an empty format.
                If IsNothing(value) Then
                    value = ""
                End If
                _DataFormat = value
            End Set
        End Property

        Private _TextFormat As String = ""

        <DefaultValue(""), Bindable(True), _
        Category("Appearance")> _
        Public Property TextFormat() As String
            Get
                Return _TextFormat
            End Get
            Set(value As String)
                _TextFormat = value
            End Set
        End Property


        Private _HtmlEncodeValue As Boolean = True

        <Category("Behavior"), DefaultValue("True"), Bindable(True)> _
        Public Property HtmlEncodeValue() As Boolean
            Get
                Return _HtmlEncodeValue
            End Get
            Set(value As Boolean)
                _HtmlEncodeValue = value
            End Set
        End Property

        Private _Container As IFieldValueComponentContainer

        ''' <summary>
        ''' Filled lazily by GetContainer and cleared on every data binding.
        ''' </summary>
        Protected Property Container() As IFieldValueComponentContainer
            Get
                Return _Container
            End Get
            Set(value As IFieldValueComponentContainer)
                _Container = value
            End Set
        End Property

        Private _Column As BaseColumn
        ''' <summary>
        ''' Cache for GetField, cleared when Field changes and on every data binding.
        ''' </summary>
        Protected Property Column() As BaseColumn
            Get
                Return _Column
            End Get
            Set(value As BaseColumn)
                _Column = value
            End Set
        End Property

        Private _ResetInitialValueOnLoad As Boolean = True

        <Category("Behavior"), DefaultValue("True"), Bindable(True)> _
        Public Property ResetInitialValueOnLoad() As Boolean
            Get
                Return _ResetInitialValueOnLoad
            End Get
            Set(value As Boolean)
                _ResetInitialValueOnLoad = value
            End Set
        End Property

        Private _OnlySaveIfChanged As Boolean = True

        <Category("Behavior"), DefaultValue("True"), Bindable(True)> _
        Public Property OnlySaveIfChanged() As Boolean
            Get
                Return _OnlySaveIfChanged
            End Get
            Set(value As Boolean)
                _OnlySaveIfChanged = value
            End Set
        End Property

        ''' <summary>
        ''' The container's handler runs before the control's own LoadingData event, and both get
        ''' the same args, so either one can cancel the load.
        ''' </summary>
        Protected Overridable Sub OnLoadingData(e As System.ComponentModel.CancelEventArgs)
            Dim FieldValueComponentContainer As IFieldValueComponentContainer = GetContainer()
            If Not IsNothing(FieldValueComponentContainer) Then
                FieldValueComponentContainer.LoadingDataEventHandler(Me, e)
            End If
            RaiseEvent LoadingData(Me, e)
        End Sub

        Protected Overridable Sub OnLoadedData(e As System.EventArgs)
            Dim FieldValueComponentContainer As IFieldValueComponentContainer = GetContainer()
            If Not IsNothing(FieldValueComponentContainer) Then
                FieldValueComponentContainer.LoadedDataEventHandler(Me, e)
            End If
            RaiseEvent LoadedData(Me, e)
        End Sub

        ''' <summary>
        ''' Handlers run first; the save is then cancelled if OnlySaveIfChanged is set,
        ''' IsInitialValueCurrentValue is true, and the container reports IsDataExists.
        ''' </summary>
        Protected Overridable Sub OnSavingData(e As System.ComponentModel.CancelEventArgs)
            Dim FieldValueComponentContainer As IFieldValueComponentContainer = GetContainer()
            If Not IsNothing(FieldValueComponentContainer) Then
                FieldValueComponentContainer.SavingDataEventHandler(Me, e)
            End If
            RaiseEvent SavingData(Me, e)
            ' Set after the handlers have run, so a handler cannot undo this cancel. Without a
            ' container this check never cancels.
            If Me.OnlySaveIfChanged AndAlso Me.IsInitialValueCurrentValue AndAlso Not IsNothing(FieldValueComponentContainer) AndAlso FieldValueComponentContainer.IsDataExists() Then
                e.Cancel = True
            End If
        End Sub

        Protected Overridable Sub OnSavedData(e As System.EventArgs)
            Dim FieldValueComponentContainer As IFieldValueComponentContainer = GetContainer()
            If Not IsNothing(FieldValueComponentContainer) Then
                FieldValueComponentContainer.SavedDataEventHandler(Me, e)
            End If
            RaiseEvent SavedData(Me, e)
        End Sub


        ''' <summary>
        ''' Does nothing unless LoadData is set. The container initializes the control only if the
        ''' load was not cancelled, and LoadedData is raised only in that case.
        ''' </summary>
        Public Sub OnLoadData()
            If LoadData Then
                Dim CancelEventArgs As New CancelEventArgs()
                OnLoadingData(CancelEventArgs)
                If Not CancelEventArgs.Cancel Then
                    Dim FieldValueComponentContainer As IFieldValueComponentContainer = GetContainer()
                    If Not IsNothing(FieldValueComponentContainer) Then
                        FieldValueComponentContainer.InitializeFieldControl(Me)
                    End If
                    ' ResetInitialValue runs only when ResetInitialValueOnLoad is set and runs
                    ' after the container has set the value, so what it captures is the loaded
                    ' value.
                    If ResetInitialValueOnLoad Then
                        ResetInitialValue()
                    End If
                    OnLoadedData(EventArgs.Empty)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Does nothing unless SaveData is set. If OnSavingData cancels, the container's UpdateData
        ''' and the SavedData event are both skipped.
        ''' </summary>
        Public Sub UpdateData() Implements IFieldValueComponent.UpdateData
            If SaveData Then
                Dim CancelEventArgs As New CancelEventArgs()
                OnSavingData(CancelEventArgs)
                If Not CancelEventArgs.Cancel Then
                    Dim FieldValueComponentContainer As IFieldValueComponentContainer = GetContainer()
                    If Not IsNothing(FieldValueComponentContainer) Then
                        FieldValueComponentContainer.UpdateData(Me)
                    End If
                    OnSavedData(EventArgs.Empty)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The looked-up container is cached. If the lookup gives Nothing, every later call tries
        ''' the lookup again.
        ''' </summary>
        Public Function GetContainer() As IFieldValueComponentContainer Implements IFieldValueComponent.GetContainer
            If IsNothing(Container) Then
                Container = MiscUtils.GetFieldValueComponentContainer(Me)
            End If
            Return Container
        End Function

        Public Overridable ReadOnly Property BindingHierarchyParent() As System.Web.UI.Control Implements IFieldValueComponent.BindingHierarchyParent
            Get
                ' Gives Nothing when there is no container. A container that is not a Control
                ' makes the CType throw InvalidCastException.
                Return CType(GetContainer(), System.Web.UI.Control)
            End Get
        End Property

        ''' <summary>
        ''' Asks the container for the column once and caches it. Without a container it returns
        ''' Nothing and tries again on the next call.
        ''' </summary>
        Public Function GetField() As BaseColumn Implements IFieldValueComponent.GetField
            If IsNothing(Column) Then
                Dim FieldValueComponentContainer As IFieldValueComponentContainer = GetContainer()
                If Not IsNothing(FieldValueComponentContainer) Then
                    Column = FieldValueComponentContainer.GetField(Me)
                End If
            End If
            Return Column
        End Function


        <Obsolete("This method will be removed from future versions. Use the GetFieldValue method instead.")> _
        Public Function GetValue() As String Implements IFieldValueComponent.GetValue
            Dim value As String
            ' TextFormat is undone only when both it and Text are non-empty. The text must
            ' unformat to exactly one value, otherwise an exception is thrown.
            If Len(Me.TextFormat) > 0 AndAlso Len(Me.Text) > 0 Then
                Dim values As Object() = Utils.StringUtils.Unformat(Me.TextFormat, Me.Text)
                If CType((values), Array).Length = 1 Then
                    value = CStr(values(0))
                Else
                    Throw New Exception(Resources.RU.GetErrMsg_InvalidValueForFormattedFvc(Me.Text, Me.TextFormat))
                End If
            Else
                value = Me.Text
            End If
            ' Decodes because SetValue encodes before it formats, so both encoding and formatting
            ' must be undone to get the raw value back.
            If Me.HtmlEncodeValue Then
                value = System.Web.HttpUtility.HtmlDecode(value)
            End If
            Return value
        End Function


        <Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.")> _
        Public Sub SetValue(value As String) Implements IFieldValueComponent.SetValue
            ' FormatValue comes first so that a read-only label shows the column's display form.
            ' Encoding comes before TextFormat so that the format's own markup is not encoded.
            value = FormatValue(value)
            If Me.HtmlEncodeValue Then
                value = System.Web.HttpUtility.HtmlEncode(value)
            End If
            ' An empty value skips TextFormat, so Text becomes "" and not the bare format text.
            ' This matches the empty-Text check on the read side.
            If Len(Me.TextFormat) > 0 AndAlso Len(value) > 0 Then
                Me.Text = String.Format(Me.TextFormat, value)
            Else
                Me.Text = value
            End If
        End Sub

        Public Function GetFieldValue() As ColumnValue Implements IFieldValueComponent.GetFieldValue
            ' Any exception in here, including an unformat mismatch or a Nothing column from
            ' GetField, ends in a return of Nothing and not a thrown error.
            Try
                Dim value As String
                If Len(Me.TextFormat) > 0 AndAlso Len(Me.Text) > 0 Then
                    Dim values As Object() = Utils.StringUtils.Unformat(Me.TextFormat, Me.Text)
                    If CType((values), Array).Length = 1 Then
                        value = CStr(values(0))
                    Else
                        Throw New Exception(Resources.RU.GetErrMsg_InvalidValueForFormattedFvc(Me.Text, Me.TextFormat))
                    End If
                Else
                    value = Me.Text
                End If
                If Me.HtmlEncodeValue Then
                    value = System.Web.HttpUtility.HtmlDecode(value)
                End If
                Dim Column As BaseColumn = GetField()
                Dim ColumnValue As ColumnValue
                ' The format chosen here mirrors the one SetFieldValue used to write the text:
                ' DataFormat wins, an editable label that always saves uses DisplayFormat, and
                ' otherwise ToDisplayStringFormat. Parsing with the same format is what lets the
                ' value round-trip.
                If Len(Me.DataFormat) > 0 Then
                    ColumnValue = Column.ParseValue(value, Me.DataFormat)
                ElseIf Me.SaveData AndAlso Not Me.OnlySaveIfChanged Then
                    'force the value to be parsed in DisplayFormat
                    'if the column value is dirtied, and user may change the value through the web page
                    ColumnValue = Column.ParseValue(value, Column.DisplayFormat)
                Else
                    ColumnValue = Column.ParseValue(value, Column.ToDisplayStringFormat)
                End If
                Return ColumnValue
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Sub SetFieldValue(value As ColumnValue) Implements IFieldValueComponent.SetFieldValue
            ' Nothing is rejected outright, while GetFieldValue signals failure by returning
            ' Nothing.
            If IsNothing(value) Then
                Throw New System.ArgumentNullException("value")
            End If
            Dim Column As BaseColumn = GetField()
            Dim valueString As String
            If IsNothing(Column) Then
                ' With no column there is no format to apply, so the value's own ToString is
                ' shown.
                valueString = value.ToString()
            Else
                If Len(Me.DataFormat) > 0 Then
                    valueString = Column.FormatValue(value, Me.DataFormat)
                ElseIf Me.SaveData AndAlso Not Me.OnlySaveIfChanged Then
                    'force the value to be formatted in DisplayFormat
                    'if the column value is dirtied, and user may change the value through the web page
                    valueString = Column.FormatValue(value, Column.DisplayFormat)
                Else
                    valueString = Column.ToDisplayString(value)
                End If
            End If
            ' Example: value text a<b with TextFormat "[{0}]" is encoded to a&lt;b and then
            ' wrapped, so Text becomes [a&lt;b].
            If Me.HtmlEncodeValue Then
                valueString = System.Web.HttpUtility.HtmlEncode(valueString)
            End If
            If Len(Me.TextFormat) > 0 AndAlso Len(valueString) > 0 Then
                valueString = String.Format(Me.TextFormat, valueString)
            End If
            Me.Text = valueString
        End Sub

        ''' <summary>
        ''' For a read-only label it parses the string with the column and renders it with
        ''' ToDisplayString, which normalizes it to display form. An editable label, or one with no
        ''' column, keeps the string unchanged.
        ''' </summary>
        Protected Overridable Function FormatValue(value As String) As String
            If Not Me.SaveData Then
                Dim Column As BaseColumn = GetField()
                If Not IsNothing(Column) Then
                    Return Column.ToDisplayString(Column.ParseValue(value))
                End If
            End If
            Return value
        End Function

        Protected Overrides Sub OnDataBinding(e As System.EventArgs)
            ' Drops the cached container and column so that each binding resolves them again for
            ' the control's current place and field. The load then runs as part of binding, after
            ' the base handler.
            Container = Nothing
            Column = Nothing
            MyBase.OnDataBinding(e)
            OnLoadData()
        End Sub

        Protected Overrides Sub LoadViewState(savedState As Object)
            ' The base class must restore ViewState before the keys are read. A missing key
            ' converts to False for the Boolean settings and to Nothing for the strings, not to
            ' the field defaults.
            MyBase.LoadViewState(savedState)
            _Field = CType(Me.ViewState("Field"), String)
            _DataFormat = CType(Me.ViewState("DataFormat"), String)
            _ResetInitialValueOnLoad = CType(Me.ViewState("ResetInitialValueOnLoad"), Boolean)
            _OnlySaveIfChanged = CType(Me.ViewState("OnlySaveIfChanged"), Boolean)
            _LoadData = CType(Me.ViewState("LoadData"), Boolean)
            _SaveData = CType(Me.ViewState("SaveData"), Boolean)
            _TextFormat = CType(Me.ViewState("TextFormat"), String)
            _HtmlEncodeValue = CType(Me.ViewState("HtmlEncodeValue"), Boolean)
        End Sub

        Protected Overrides Function SaveViewState() As Object
            ' The settings are written into ViewState before the base class serializes it; writing
            ' them after MyBase.SaveViewState would leave them out of the saved state.
            Me.ViewState("Field") = _Field
            Me.ViewState("DataFormat") = _DataFormat
            Me.ViewState("ResetInitialValueOnLoad") = _ResetInitialValueOnLoad
            Me.ViewState("OnlySaveIfChanged") = _OnlySaveIfChanged
            Me.ViewState("LoadData") = _LoadData
            Me.ViewState("SaveData") = _SaveData
            Me.ViewState("TextFormat") = _TextFormat
            Me.ViewState("HtmlEncodeValue") = _HtmlEncodeValue
            Return MyBase.SaveViewState()
        End Function
    End Class
End Namespace
