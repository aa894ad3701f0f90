#Region "Imports statements"

Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports BaseClasses.Utils
Imports BaseClasses.Data
Imports BaseClasses.Web.UI.WebControls
Imports BaseClasses.Web.UI
Imports BaseClasses.Resources

#End Region

Namespace BaseClasses.Web.UI.WebControls

    ''' <summary>
    ''' This component is a smart web server control that can be used on a page to display field value information from a database.
    ''' </summary>
    ''' <remarks>
    '''   FieldValueLabels have a Text property that contains the string value to be displayed.
    ''' </remarks>
    <ToolboxData("<{0}:FieldValueLabel runat=server></{0}:FieldValueLabel>"), _
        DefaultProperty("Text")> _
    Public Class FieldValueLabel
        Inherits Label


        Implements IFieldValueComponent


#Region "Functions to save and restore state."

        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            MyBase.LoadViewState(savedState)

            ' Runs after MyBase.LoadViewState so the ViewState bag is already restored. Each
            ' default here must match the one passed in SaveViewState and the field initializer,
            ' or an unsaved setting comes back with a different value.
            _Field = Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "Field", Nothing)
            _DataFormat = Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "DataFormat", "")
            _ResetInitialValueOnLoad = Web.UI.ViewState.ViewStateUtils.GetBoolean(ViewState, "ResetInitialValueOnLoad", True)
            _OnlySaveIfChanged = Web.UI.ViewState.ViewStateUtils.GetBoolean(ViewState, "OnlySaveIfChanged", True)
            _LoadData = Web.UI.ViewState.ViewStateUtils.GetBoolean(ViewState, "LoadData", True)
            _SaveData = Web.UI.ViewState.ViewStateUtils.GetBoolean(ViewState, "SaveData", False)
            _TextFormat = Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "TextFormat", "")
            _HtmlEncodeValue = Web.UI.ViewState.ViewStateUtils.GetBoolean(ViewState, "HtmlEncodeValue", True)
        End Sub

        Protected Overrides Function SaveViewState() As Object

            ' Written into ViewState before MyBase.SaveViewState so these items are part of the
            ' state it returns. Keep keys and defaults identical to LoadViewState.
            Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "Field", _Field, Nothing)
            Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "DataFormat", _DataFormat, "")
            Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "ResetInitialValueOnLoad", _ResetInitialValueOnLoad, True)
            Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "OnlySaveIfChanged", _OnlySaveIfChanged, True)
            Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "LoadData", _LoadData, True)
            Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "SaveData", _SaveData, False)
            Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "TextFormat", _TextFormat, "")
            Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "HtmlEncodeValue", _HtmlEncodeValue, True)

            Return MyBase.SaveViewState()

        End Function

#End Region


#Region "Events"

        Public Event PreSetUIData As ILoadsData.PreSetUIDataEventHandler Implements ILoadsData.PreSetUIData


        Public Event PostSetUIData As ILoadsData.PostSetUIDataEventHandler Implements ILoadsData.PostSetUIData


        Public Event PreGetUIData As ILoadsData.PreGetUIDataEventHandler Implements ILoadsData.PreGetUIData


        Public Event PostGetUIData As ILoadsData.PostGetUIDataEventHandler Implements ILoadsData.PostGetUIData


#End Region


#Region "Properties"

        ''' <summary>
        '''   Description: indicates whether or not the control is read only, that is, does not save its data from the UI to the database.  
        ''' </summary>
        Public Property [ReadOnly]() As Boolean
            Get
                ' ReadOnly has no storage of its own; it is always the inverse of SaveData.
                Return Not SaveData
            End Get
            Set(ByVal Value As Boolean)
                SaveData = Not Value
            End Set
        End Property

        Private _LoadData As Boolean = True

        ''' <summary>
        '''   Description: indicates whether or not the control loads its data from the database.  
        ''' </summary>
        <Category("Behavior"), _
        DefaultValue("True"), _
        Bindable(True)> _
        Public Property LoadData() As Boolean Implements IFieldValueComponent.LoadData
            Get
                Return _LoadData
            End Get
            Set(ByVal value As Boolean)
                _LoadData = value
            End Set
        End Property

        Private _SaveData As Boolean = False

        ''' <summary>
        '''   Description: Controls whether the control saves its data to the database.  
        ''' </summary>
        <Category("Behavior"), _
        DefaultValue("False"), _
        Bindable(True)> _
        Public Property SaveData() As Boolean Implements IFieldValueComponent.SaveData
            Get
                Return _SaveData
            End Get
            Set(ByVal value As Boolean)
                _SaveData = value
            End Set
        End Property

        Private _Field As String

        ''' <summary>
        '''   Description: specifies the field that the control displays.  
        ''' </summary>
        <Category("Behavior"), _
        DefaultValue(""), _
        Bindable(True)> _
            Public Property Field() As String Implements IFieldValueComponent.Field
            Get
                Return _Field
            End Get
            Set(ByVal value As String)
                ' A changed field name clears the cached Column so GetField resolves it again.
                ' Assigning the same name keeps the cache.
                If _Field <> value Then
                    _Field = value
                    Column = Nothing
                End If
            End Set
        End Property

        Private _DataFormat As String = ""

        ''' <summary>
        '''   Description: The format string to use to convert the component's value to a string for storage in the UI.
        ''' </summary>
        <Bindable(True), _
        Category("Appearance"), _
        DefaultValue("")> _
            Public Property DataFormat() As String Implements IFieldValueComponent.DataFormat
            Get
                Return _DataFormat
            End Get
            Set(ByVal value As String)
                ' DataFormat never holds Nothing; it is stored as "".
                If IsNothing(value) Then
                    value = ""
                End If
                _DataFormat = value
            End Set
        End Property

        Private _TextFormat As String = ""

        ''' <summary>
        '''   Description: This format string formats the string the control displays in the UI.
        ''' </summary>
        ''' <remarks>
        '''   If the format string is "[{0}]" then the UI string will be bracketed with [].
        ''' </remarks>
        <Category("Appearance"), _
        DefaultValue(""), _
        Bindable(True)> _
            Public Property TextFormat() As String
            Get
                Return _TextFormat
            End Get
            Set(ByVal value As String)
                _TextFormat = value
            End Set
        End Property

        Private _HtmlEncodeValue As Boolean = True

        ''' <summary>
        '''   Description: indicates whether or not the control should HTML encode its value when it writes it to the UI and decode its value when reading from the UI.
        ''' </summary>
        <Category("Behavior"), _
        DefaultValue("True"), _
        Bindable(True)> _
            Public Property HtmlEncodeValue() As Boolean
            Get
                Return _HtmlEncodeValue
            End Get
            Set(ByVal value As Boolean)
                _HtmlEncodeValue = value
            End Set
        End Property

        Private _Container As IFieldValueComponentContainer

        Protected Property Container() As IFieldValueComponentContainer
            Get
                Return _Container
            End Get
            Set(ByVal value As IFieldValueComponentContainer)
                _Container = value
            End Set
        End Property

        Private _Column As BaseColumn

        Protected Property Column() As BaseColumn
            Get
                Return _Column
            End Get
            Set(ByVal value As BaseColumn)
                _Column = value
            End Set
        End Property

        Private _ResetInitialValueOnLoad As Boolean = True

        ''' <summary>
        '''   Description: This Boolean indicates whether or not the component should automatically reset its initial value when the OnLoadData method is called.
        ''' </summary>
        <Bindable(True), _
        Category("Behavior"), _
        DefaultValue("True")> _
            Public Property ResetInitialValueOnLoad() As Boolean
            Get
                Return _ResetInitialValueOnLoad
            End Get
            Set(ByVal value As Boolean)
                _ResetInitialValueOnLoad = value
            End Set
        End Property

        Private _OnlySaveIfChanged As Boolean = True

        ''' <summary>
        ''' Description: This Boolean indicates whether or not the component should only update a column in the database if its current value is different from its initial value.
        ''' </summary>
        <Category("Behavior"), _
    DefaultValue("True"), _
    Bindable(True)> _
        Public Property OnlySaveIfChanged() As Boolean
            Get
                Return _OnlySaveIfChanged
            End Get
            Set(ByVal value As Boolean)
                _OnlySaveIfChanged = value
            End Set
        End Property



#End Region


#Region "Overridables"

        ''' <summary>
        '''   Description: Called before this component sets the value in the UI from the database.
        ''' </summary>
        ''' <remarks>
        '''   Setting Cancel on the e argument stops the value from being set.
        ''' </remarks>
        Protected Overridable Sub OnPreSetUIData(ByVal e As System.ComponentModel.CancelEventArgs)
            ' The container's handler runs before this control's subscribers. Both get the same e,
            ' so either can set Cancel.
            Dim C As IFieldValueComponentContainer = GetContainer()
            If Not IsNothing(C) Then
                C.PreSetUIDataEventHandler(Me, e)
            End If
            RaiseEvent PreSetUIData(Me, e)
        End Sub

        ''' <summary>
        '''   Description: Called immediately after this component sets the value in the UI from the database.
        ''' </summary>
        Protected Overridable Sub OnPostSetUIData(ByVal e As System.EventArgs)
            Dim C As IFieldValueComponentContainer = GetContainer()
            If Not IsNothing(C) Then
                C.PostSetUIDataEventHandler(Me, e)
            End If
            RaiseEvent PostSetUIData(Me, e)
        End Sub

        ''' <summary>
        '''   Description: Called before this component gets the value from the UI and saves it in the database.
        ''' </summary>
        ''' <remarks>
        '''   Setting Cancel on the e argument stops the value from being saved.
        ''' </remarks>
        Protected Overridable Sub OnPreGetUIData(ByVal e As System.ComponentModel.CancelEventArgs)
            Dim C As IFieldValueComponentContainer = GetContainer()
            If Not IsNothing(C) Then
                C.PreGetUIDataEventHandler(Me, e)
            End If
            RaiseEvent PreGetUIData(Me, e)

            ' This is checked after every handler has run, so handlers cannot get an unchanged
            ' value saved to an existing record. When the record does not exist yet, the value is
            ' saved even if unchanged. IsDataExists is only reached when the first two conditions
            ' are true.
            If OnlySaveIfChanged AndAlso DirectCast(Me, ITracksInitialValue).IsInitialValueCurrentValue() AndAlso Not IsNothing(C) AndAlso C.IsDataExists() Then
                e.Cancel = True
            End If
        End Sub

        ''' <summary>
        '''   Description: Called immediately after this component gets the value from the UI and saves it in the database.
        ''' </summary>
        Protected Overridable Sub OnPostGetUIData(ByVal e As System.EventArgs)
            Dim C As IFieldValueComponentContainer = GetContainer()
            If Not IsNothing(C) Then
                C.PostGetUIDataEventHandler(Me, e)
            End If
            RaiseEvent PostGetUIData(Me, e)
        End Sub

#End Region


#Region "Database access methods"

        ''' <summary>
        '''   Description: Load the value from the database and put it in the UI.
        ''' </summary>
        ''' <remarks>
        '''   Calls the OnPreSetUIData event handler before setting the value and the OnPostSetUIData handler afterwards.
        ''' </remarks>
        Public Sub OnLoadData()
            ' With LoadData off, neither the Pre nor the Post events are raised.
            If Not LoadData Then
                Exit Sub
            End If

            Dim e As New ComponentModel.CancelEventArgs
            Me.OnPreSetUIData(e)

            ' A cancelled load also skips OnPostSetUIData and leaves the initial value untouched.
            If e.Cancel Then
                Exit Sub
            End If

            Dim C As IFieldValueComponentContainer = GetContainer()
            If Not IsNothing(C) Then
                C.InitializeFieldControl(Me)
            End If

            ' This must follow InitializeFieldControl so the freshly loaded value becomes the
            ' baseline that OnlySaveIfChanged compares against.
            If ResetInitialValueOnLoad Then
                DirectCast(Me, ITracksInitialValue).ResetInitialValue()
            End If

            Me.OnPostSetUIData(EventArgs.Empty)

        End Sub

        ''' <summary>
        '''   Description: Get the value from the UI and put it in the database.
        ''' </summary>
        ''' <remarks>
        '''   Calls the OnPreGetUIData event handler before setting the value and the OnPostGetUIData handler afterwards.
        ''' </remarks>
        Public Sub UpdateData() Implements IFieldValueComponent.UpdateData

            ' With SaveData off, no events are raised and nothing is written.
            If Not SaveData Then
                Exit Sub
            End If

            Dim e As New ComponentModel.CancelEventArgs
            Me.OnPreGetUIData(e)

            ' When the save is cancelled, including by the unchanged-value rule, OnPostGetUIData
            ' is not raised.
            If e.Cancel Then
                Exit Sub
            End If

            Dim C As IFieldValueComponentContainer = GetContainer()
            If Not IsNothing(C) Then
                C.UpdateData(Me)
            End If

            Me.OnPostGetUIData(EventArgs.Empty)

        End Sub

        ''' <summary>
        ''' Description: Searches the parent control hierarchy for the first parent of this component
        ''' that implements the IFieldValueComponentContainer interface. 
        ''' </summary>
        ''' <returns>
        '''   If found, returns the IFieldValueComponentContainer that contains this component, else returns Nothing.
        ''' </returns>
        Public Function GetContainer() As IFieldValueComponentContainer Implements IFieldValueComponent.GetContainer

            ' The result is cached. A Nothing result is not cached, so the hierarchy is searched
            ' again on the next call. OnDataBinding clears the cache.
            If IsNothing(Container) Then
                Container = Utils.MiscUtils.GetFieldValueComponentContainer(Me)
            End If
            Return Container
        End Function

        ''' <summary>
        '''   Description: Returns the container of this component as the parent in the binding hierarchy.
        ''' </summary>
        Public Overridable ReadOnly Property BindingHierarchyParent() As System.Web.UI.Control Implements IDataBoundComponent.BindingHierarchyParent
            Get
                ' Returns Nothing when there is no container. A container that is not a Control
                ' throws InvalidCastException.
                Return DirectCast(GetContainer(), System.Web.UI.Control)
            End Get
        End Property

        ''' <summary>
        '''   Description: Returns the column that
        '''   this component is bound to.
        ''' </summary>
        ''' <returns>
        ''' Returns the database column accessed by this field value component if there is one bound to it, otherwise returns Nothing.
        ''' </returns>
        Public Function GetField() As BaseClasses.Data.BaseColumn Implements IFieldValueComponent.GetField
            ' The column is cached like the container. It is cleared when Field changes and on
            ' data binding.
            If IsNothing(Column) Then
                Dim C As IFieldValueComponentContainer = GetContainer()
                If Not IsNothing(C) Then
                    Column = C.GetField(Me)
                End If
            End If
            Return Column
        End Function

#End Region


#Region "GetValue and SetValue methods"

        ''' <summary>
        '''   Description: Gets the text value from the UI in a string.
        ''' </summary>
        ''' <remarks>
        '''   If the TextFormat property is non-empty, then the value returned will be unformatted using that property.
        ''' </remarks>
        <Obsolete("This method will be removed from future versions. Use the GetFieldValue method instead.", False)>
        Public Function GetValue() As String Implements IFieldValueComponent.GetValue

            Dim value As String

            ' TextFormat is stripped only from non-empty text, matching SetValue, which never
            ' wraps an empty value. For example, TextFormat "[{0}]" and Text "[42]" give "42". The
            ' text must yield exactly one value, or an exception is thrown.
            If Len(TextFormat) > 0 AndAlso Len(Text) > 0 Then

                Dim unFormattedValues() As Object
                unFormattedValues = Utils.StringUtils.Unformat(TextFormat, Text)
                If unFormattedValues.Length = 1 Then
                    value = CStr(unFormattedValues(0))
                Else
                    Throw New Exception(RU.GetErrMsg_InvalidValueForFormattedFvc(Text, TextFormat))
                End If

            Else
                value = Text
            End If

            ' Decoding comes after unformatting because SetValue encodes before formatting. The
            ' literal text of TextFormat is therefore never encoded.
            If HtmlEncodeValue Then
                value = HttpUtility.HtmlDecode(value)
            End If

            Return value

        End Function

        ''' <summary>
        '''   Description: Sets the text value into the UI from a string.
        ''' </summary>
        ''' <remarks>
        '''   If the TextFormat property is non-empty, then this value will be formatted using that property.
        ''' </remarks>
        <Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.", False)>
        Public Sub SetValue(ByVal value As String) Implements IFieldValueComponent.SetValue
            ' The value is normalised first, then encoded, then wrapped. For example, "a<b"
            ' becomes "a&lt;b" and then "[a&lt;b]".
            value = FormatValue(value)

            If HtmlEncodeValue Then
                value = HttpUtility.HtmlEncode(value)
            End If

            If Len(TextFormat) > 0 AndAlso Len(value) > 0 Then
                Me.Text = String.Format(TextFormat, value)
            Else
                Me.Text = value
            End If
        End Sub

#End Region


        Function GetFieldValue() As ColumnValue Implements IFieldValueComponent.GetFieldValue
            Dim parsedValue As ColumnValue

            ' Any failure returns Nothing: a text that does not match TextFormat, a value the
            ' column cannot parse, or no bound column. Callers cannot tell these cases from each
            ' other.
            Try
                Dim rawString As String
                If Len(TextFormat) > 0 AndAlso Len(Text) > 0 Then

                    Dim unFormattedValues() As Object
                    unFormattedValues = Utils.StringUtils.Unformat(TextFormat, Text)
                    If unFormattedValues.Length = 1 Then
                        rawString = CStr(unFormattedValues(0))
                    Else
                        Throw New Exception(RU.GetErrMsg_InvalidValueForFormattedFvc(Text, TextFormat))
                    End If

                Else
                    rawString = Text
                End If

                If HtmlEncodeValue Then
                    rawString = HttpUtility.HtmlDecode(rawString)
                End If

                Dim col As BaseColumn = GetField()
                ' The format chosen here must mirror the one in SetFieldValue so that a value
                ' written to Text parses back. For example, an editable control that saves every
                ' time uses DisplayFormat in both places.
                If Len(DataFormat) > 0 Then
                    parsedValue = col.ParseValue(rawString, DataFormat)
                ElseIf SaveData AndAlso Not OnlySaveIfChanged Then
                    parsedValue = col.ParseValue(rawString, col.DisplayFormat)
                Else
                    parsedValue = col.ParseValue(rawString, col.ToDisplayStringFormat)
                End If

            Catch ex As Exception
                Return Nothing
            End Try

            Return parsedValue
        End Function

        Sub SetFieldValue(value As ColumnValue) Implements IFieldValueComponent.SetFieldValue
            ' A Nothing value is rejected. A missing column is not; it falls back to
            ' value.ToString.
            If IsNothing(value) Then
                Throw New System.ArgumentNullException("value")
            End If

            Dim col As BaseColumn = GetField()
            Dim rawString As String
            If IsNothing(col) Then
                rawString = value.ToString
            Else
                ' Precedence is an explicit DataFormat, then DisplayFormat when always saving,
                ' then the column's default display string. Keep this in step with GetFieldValue.
                If Len(DataFormat) > 0 Then
                    rawString = col.FormatValue(value, DataFormat)
                ElseIf SaveData AndAlso Not OnlySaveIfChanged Then
                    rawString = col.FormatValue(value, col.DisplayFormat)
                Else
                    rawString = col.ToDisplayString(value)
                End If
            End If

            If HtmlEncodeValue Then
                rawString = HttpUtility.HtmlEncode(rawString)
            End If

            ' An empty string is not wrapped, so an empty value shows nothing rather than "[]" and
            ' still reads back as empty.
            If Len(TextFormat) > 0 AndAlso Len(rawString) > 0 Then
                Me.Text = String.Format(TextFormat, rawString)
            Else
                Me.Text = rawString
            End If

        End Sub

        Protected Overridable Function FormatValue(value As String) As String
            ' The value is only normalised through the column when the control does not save.
            ' Editable values pass through as given. A value the column cannot parse raises here.
            If Not SaveData Then
                Dim col As BaseColumn = GetField()
                If Not IsNothing(col) Then
                    Return col.ToDisplayString(col.ParseValue(value))
                End If
            End If
            Return value
        End Function

        Protected Overrides Sub OnDataBinding(e As EventArgs)

            ' Both caches are cleared before binding so the container and column are resolved
            ' again for the current hierarchy and Field.
            Container = Nothing
            Column = Nothing
            MyBase.OnDataBinding(e)
            ' Loading runs after MyBase.OnDataBinding so DataBinding handlers can set Field,
            ' LoadData or formats first.
            Me.OnLoadData()

        End Sub
    End Class

End Namespace
