' An image button that shows one data field of a record as its image URL and can turn that URL
' back into a typed column value. During data binding, OnDataBinding clears the cached container
' and column and then calls OnLoadData. OnLoadData raises the pre and post set events and lets the
' container push the value in through InitializeFieldControl. GetContainer and GetField look up
' the container and the column once and cache them in Container and Column. Saving is switched off
' by the SaveData setter, which rejects True, so UpdateData only acts when SaveData has come from
' view state.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports System.Web.UI.Design
Imports System.ComponentModel.Design
Imports System.IO
Imports BaseClasses.Utils.StringUtils
Imports BaseClasses.Utils
Imports BaseClasses.Data
Imports BaseClasses.Data.SqlBuilder
Imports BaseClasses
Imports System.Web.Mail
Imports System.Text
Imports BaseClasses.Resources

Namespace BaseClasses.Web.UI.WebControls


    <DefaultProperty("Text"), _
        ToolboxData("<{0}:FieldValueImageButton runat=server></{0}:FieldValueImageButton>")> _
    Public Class FieldValueImageButton
        Inherits ImageButton
        Implements IFieldValueComponent

#Region "Data Source Events"

        ''' <summary>
        ''' Each of these events is raised after the matching container handler has run, from the
        ''' OnPre/OnPost methods below.
        ''' </summary>
        Public Event PreSetUIData As ILoadsData.PreSetUIDataEventHandler Implements ILoadsData.PreSetUIData
        Public Event PostSetUIData As ILoadsData.PostSetUIDataEventHandler Implements ILoadsData.PostSetUIData

        Public Event PreGetUIData As ILoadsData.PreGetUIDataEventHandler Implements ILoadsData.PreGetUIData
        Public Event PostGetUIData As ILoadsData.PostGetUIDataEventHandler Implements ILoadsData.PostGetUIData

#End Region

#Region "Private Member Vars"

        ''' <summary>
        ''' Field values are kept in these fields and copied into ViewState by SaveViewState, with
        ''' defaults that match the ones LoadViewState falls back to.
        ''' </summary>
        Private _LoadData As Boolean = True
        Private _SaveData As Boolean = False
        Private _Field As String
        Private _DataFormat As String = ""
        Private _ImageUrlFormat As String = ""
        ''' <summary>
        ''' The resolved container and column are caches, not view state; OnDataBinding sets them
        ''' back to Nothing so each bind looks them up again.
        ''' </summary>
        Private _Container As IFieldValueComponentContainer
        Private _Column As BaseColumn

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Inverse view of SaveData, so setting ReadOnly to False sets SaveData to True, which
        ''' throws.
        ''' </summary>
        Public Property [ReadOnly]() As Boolean
            Get
                Return Not SaveData
            End Get
            Set(ByVal Value As Boolean)
                SaveData = Not Value
            End Set
        End Property

        <Bindable(True), Category("Behavior"), DefaultValue("True")> _
        Public Property LoadData() As Boolean Implements IFieldValueComponent.LoadData
            Get
                Return _LoadData
            End Get
            Set(ByVal Value As Boolean)
                _LoadData = Value
            End Set
        End Property

        <Bindable(True), DefaultValue("False"), Category("Behavior")> _
        Public Property SaveData() As Boolean Implements IFieldValueComponent.SaveData
            Get
                Return _SaveData
            End Get
            Set(ByVal Value As Boolean)
                ' Only False is accepted; any attempt to enable saving throws
                ' ArgumentOutOfRangeException.
                If Value Then
                    Throw New ArgumentOutOfRangeException("Value", Value, RU.GetErrMsg(RU.ErrRes.MustBeFalse))
                Else
                    _SaveData = Value
                End If
            End Set
        End Property

        <DefaultValue(""), Category("Behavior"), Bindable(True)> _
        Public Property Field() As String Implements IFieldValueComponent.Field
            Get
                Return _Field
            End Get
            Set(ByVal Value As String)
                ' VB string comparison treats Nothing and "" as equal, so switching between them
                ' does not reset Column. A real change clears the cached column so GetField
                ' resolves it again for the new field name.
                If _Field <> Value Then
                    _Field = Value
                    Me.Column = Nothing
                End If
            End Set
        End Property

        <Bindable(True), DefaultValue(""), Category("Appearance")> _
        Public Property DataFormat() As String Implements IFieldValueComponent.DataFormat
            Get
                Return Me._DataFormat
            End Get
            Set(ByVal Value As String)
                ' Stores "" for Nothing, which is the same default LoadViewState uses for this
                ' key.
                If IsNothing(Value) Then
                    Value = ""
                End If
                _DataFormat = Value
            End Set
        End Property

        <DefaultValue(""), Category("Appearance"), Bindable(True)> _
        Public Property ImageUrlFormat() As String
            Get
                Return _ImageUrlFormat
            End Get
            Set(ByVal Value As String)
                ' Composite format with a {0} placeholder, e.g. "images/{0}.gif"; SetFieldValue
                ' and SetValue put the formatted value into it.
                _ImageUrlFormat = Value
            End Set
        End Property

        Protected Property Container() As IFieldValueComponentContainer
            Get
                Return _Container
            End Get
            Set(ByVal Value As IFieldValueComponentContainer)
                _Container = Value
            End Set
        End Property

        Protected Property Column() As BaseColumn
            Get
                Return Me._Column
            End Get
            Set(ByVal Value As BaseColumn)
                Me._Column = Value
            End Set
        End Property

#End Region

#Region "Public Methods"

        Protected Overridable Sub OnPreSetUIData(ByVal e As System.ComponentModel.CancelEventArgs)
            ' The container's handler sees the CancelEventArgs first and the public event second,
            ' and both share it, so either can cancel.
            Dim container As IFieldValueComponentContainer = GetContainer()
            If Not IsNothing(container) Then
                container.PreSetUIDataEventHandler(Me, e)
            End If
            RaiseEvent PreSetUIData(Me, e)
        End Sub

        Protected Overridable Sub OnPostSetUIData(ByVal e As System.EventArgs)
            Dim container As IFieldValueComponentContainer = GetContainer()
            If Not IsNothing(container) Then
                container.PostSetUIDataEventHandler(Me, e)
            End If
            RaiseEvent PostSetUIData(Me, e)
        End Sub

        Protected Overridable Sub OnPreGetUIData(ByVal e As System.ComponentModel.CancelEventArgs)
            Dim container As IFieldValueComponentContainer = GetContainer()
            If Not IsNothing(container) Then
                container.PreGetUIDataEventHandler(Me, e)
            End If
            RaiseEvent PreGetUIData(Me, e)
        End Sub

        Protected Overridable Sub OnPostGetUIData(ByVal e As System.EventArgs)
            Dim container As IFieldValueComponentContainer = GetContainer()
            If Not IsNothing(container) Then
                container.PostGetUIDataEventHandler(Me, e)
            End If
            RaiseEvent PostGetUIData(Me, e)
        End Sub

        ''' <summary>
        ''' Runs only when LoadData is True. If the pre-set event is cancelled, both
        ''' InitializeFieldControl and PostSetUIData are skipped.
        ''' </summary>
        Public Sub OnLoadData()
            If Me.LoadData Then
                ' Give the Data Source control a chance to set the Control Data object
                Dim e As New System.ComponentModel.CancelEventArgs
                OnPreSetUIData(e)

                ' If no one cancelled the event
                If (Not e.Cancel) Then
                    Dim container As IFieldValueComponentContainer = Me.GetContainer()
                    If Not IsNothing(container) Then
                        ' give the container the chance to set the value from its provider
                        container.InitializeFieldControl(Me)
                    End If
                    OnPostSetUIData(System.EventArgs.Empty)
                End If
            End If
        End Sub

        Public Sub UpdateData() Implements IFieldValueComponent.UpdateData
            ' Same pattern as OnLoadData, but in the save direction: pre-get event,
            ' container.UpdateData, then post-get event, and a cancel skips the last two.
            If Me.SaveData Then
                Dim e As New System.ComponentModel.CancelEventArgs
                OnPreGetUIData(e)

                ' If no one cancelled the event
                If (Not e.Cancel) Then
                    Dim container As IFieldValueComponentContainer = Me.GetContainer()
                    If Not IsNothing(container) Then
                        ' give the container the chance to update the value in its provider
                        container.UpdateData(Me)
                    End If
                    OnPostGetUIData(System.EventArgs.Empty)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Get the container that implements IFieldValueComponentContainer interface
        ''' </summary>
        Public Function GetContainer() As IFieldValueComponentContainer Implements IFieldValueComponent.GetContainer
            ' Lookup is lazy. If no container is found, Container stays Nothing and the search is
            ' repeated on the next call.
            If IsNothing(Me.Container) Then
                Me.Container = MiscUtils.GetFieldValueComponentContainer(Me)
            End If

            Return Me.Container
        End Function

        ''' <summary>
        ''' Get the Binding Hierarchy Parent of Field Value Component
        ''' </summary>
        ''' <returns>The Binding Hierarchy Parent</returns>
        Public Overridable ReadOnly Property BindingHierarchyParent() As System.Web.UI.Control Implements IFieldValueComponent.BindingHierarchyParent
            Get
                ' Passes Nothing through unchanged, but a container that is not a Control makes
                ' CType throw InvalidCastException.
                Return CType(Me.GetContainer(), System.Web.UI.Control)
            End Get
        End Property

        Public Function GetField() As BaseColumn Implements IFieldValueComponent.GetField

            ' The column is resolved through the container only once per bind; with no container
            ' the result stays Nothing.
            If IsNothing(Me.Column) Then
                Dim container As IFieldValueComponentContainer = Me.GetContainer

                If Not IsNothing(container) Then
                    Me.Column = container.GetField(Me)
                End If
            End If

            Return Me.Column
        End Function

        <Obsolete("This method will be removed from future versions. Use the GetFieldValue method instead.")> _
        Public Function GetValue() As String Implements IFieldValueComponent.GetValue


            ' With an ImageUrlFormat, the URL is split back into its placeholder values, and
            ' exactly one part is required; without a format the raw ImageUrl is the value.
            If Len(ImageUrlFormat) > 0 AndAlso Len(Me.ImageUrl) > 0 Then
                Dim parts() As Object = Unformat(ImageUrlFormat, Me.ImageUrl)
                If parts.Length = 1 Then
                    Return CType(parts(0), String)
                Else
                    Throw New Exception(RU.GetErrMsg_InvalidValueForFormattedFvc(Me.ImageUrl, ImageUrlFormat))
                End If
            End If
            Return Me.ImageUrl
        End Function

        <Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.")> _
        Public Sub SetValue(ByVal value As String) Implements IFieldValueComponent.SetValue
            ' FormatValue may replace the value entirely, e.g. with a record ID for binary
            ' columns, before the URL format is applied.
            value = FormatValue(value)
            If Len(ImageUrlFormat) > 0 AndAlso Len(value) > 0 Then
                Me.ImageUrl = String.Format(ImageUrlFormat, value)
            Else
                Me.ImageUrl = value
            End If

            ' Fills in AlternateText only when it is empty and the URL fails IsValidImageUrl, so
            ' Render still has text to emit.
            If Len(Me.AlternateText) < 1 AndAlso Not IsValidImageUrl(Me.ImageUrl) Then
                Me.AlternateText = Me.ImageUrl
            End If
        End Sub

        ''' <summary>
        ''' Empty URLs are invalid. Relative and app-rooted paths must exist on disk, and all other
        ''' URLs are judged by UrlValidator.
        ''' </summary>
        Private Function IsValidImageUrl(ByVal url As String) As Boolean
            If Len(url) < 1 Then
                Return False
            End If

            ' Paths starting with ".\", "..\", "~\", "./", "../" or "~/" are checked on disk, which needs Page to be
            ' set. The query string is cut off first because MapPath expects a file path.
            If StartsWithAny(url, New String() {".\", "..\", "~\", "./", "../", "~/"}) Then
                ' Example: "~/img/a.gif?v=2" is mapped as "~/img/a.gif", since only the part
                ' before the first "?" is a file path.
                Dim iQuestionMarkAt As Integer = url.IndexOf("?"c)
                Dim filePath As String
                If iQuestionMarkAt < 0 Then
                    filePath = Me.Page.MapPath(url)
                Else
                    filePath = Me.Page.MapPath(url.Substring(0, iQuestionMarkAt))
                End If
                If Not File.Exists(filePath) Then
                    Return False
                End If
            Else
                If Not UrlValidator.IsValidValue(url, Nothing) Then
                    Return False
                End If
            End If
            Return True
        End Function

        Public Function GetFieldValue() As ColumnValue Implements IFieldValueComponent.GetFieldValue
            Try
                Dim imageUrlnt As String

                ' Recovers the raw field text the same way GetValue does, throwing when Unformat
                ' does not yield exactly one part.
                If Len(ImageUrlFormat) > 0 AndAlso Len(Me.ImageUrl) > 0 Then
                    Dim parts() As Object = Unformat(ImageUrlFormat, Me.ImageUrl)
                    If parts.Length = 1 Then
                        imageUrlnt = CType(parts(0), String)
                    Else
                        Throw New Exception(RU.GetErrMsg_InvalidValueForFormattedFvc(Me.ImageUrl, ImageUrlFormat))
                    End If
                Else
                    imageUrlnt = Me.ImageUrl
                End If

                ' The column is used without a null check, so with no resolved column the call
                ' below fails and the method returns Nothing.
                Dim column As BaseColumn = GetField()
                Dim fieldValue As ColumnValue

                ' Parse format is chosen by precedence: an explicit DataFormat first, then the
                ' column's DisplayFormat when saving, otherwise its UI display format.
                If Len(DataFormat) > 0 Then
                    fieldValue = column.ParseValue(imageUrlnt, DataFormat)
                Else
                    ' assume the format of the Control is equivalent to the Database Display Format
                    If SaveData Then
                        fieldValue = column.ParseValue(imageUrlnt, column.DisplayFormat)
                    Else
                        ' assume the format of the Control is equivalent to the UI Display Format
                        fieldValue = column.ParseValue(imageUrlnt, column.ToDisplayStringFormat)
                    End If
                End If

                Return fieldValue

            Catch ex As Exception
            End Try

            Return Nothing
        End Function

        Public Sub SetFieldValue(ByVal value As ColumnValue) Implements IFieldValueComponent.SetFieldValue
            ' A null column value is rejected up front rather than shown as an empty URL.
            If IsNothing(value) Then
                Throw New ArgumentNullException("value")
            End If

            Dim column As BaseColumn = GetField()
            Dim text As String

            ' Without a column the value's ToString is used. Otherwise the format follows the same
            ' precedence as GetFieldValue: DataFormat, then DisplayFormat when saving, then the
            ' column's display string.
            If IsNothing(column) Then
                text = value.ToString
            Else
                If Len(DataFormat) > 0 Then
                    text = column.FormatValue(value, DataFormat)
                Else
                    If SaveData Then
                        text = column.FormatValue(value, column.DisplayFormat)
                    Else
                        text = column.ToDisplayString(value)
                    End If
                End If
            End If
            text = FormatValue(text)

            ' The format is applied only to non-empty text. For example, "42" with
            ' "images/{0}.gif" gives "images/42.gif", while an empty value leaves ImageUrl empty.
            If Len(ImageUrlFormat) > 0 AndAlso Len(text) > 0 Then
                text = String.Format(ImageUrlFormat, text)
            End If
            Me.ImageUrl = text
            ' Unlike SetValue, this checks only UrlValidator and does no on-disk check for
            ' relative paths.
            If Len(Me.AlternateText) < 1 AndAlso Not UrlValidator.IsValidValue(Me.ImageUrl, Nothing) Then
                Me.AlternateText = Me.ImageUrl
            End If
        End Sub


        ''' <summary>
        ''' This function is used to format the value before it is shown in the UI.
        ''' </summary>
        Protected Overridable Function FormatValue(ByVal value As String) As String
            ' Empty input is returned as is, without touching the column or the record source.
            If Len(value) > 0 Then
                Dim column As BaseColumn = GetField()
                ' Both branches need the container to be an IRecordSource and read its current
                ' record. For binary columns the incoming value is discarded and the record's ID
                ' is used instead.
                If Not IsNothing(column) AndAlso column.IsColumnValueTypeBinary Then
                    Dim record As IRecord
                    Dim _recordSource As IRecordSource = CType(GetContainer(), IRecordSource)
                    record = _recordSource.GetRecordData(False)

                    ' If the Field attached to the FVC is a LOBReference Column 
                    ' we will set the ImageUrl to the RecordId of the current Record.
                    Return CType(record, IPrimaryKeyRecord).GetID().ToString()
                ElseIf Not IsNothing(column) AndAlso column.IsNonCompositeForeignKeyElement Then
                    ' For a single-column foreign key, the value shown is the record's value for
                    ' that whole foreign key, looked up through the table definition.
                    Dim foreignKey As ForeignKey
                    Dim record As IRecord
                    Dim _recordSource As IRecordSource = CType(GetContainer(), IRecordSource)
                    record = _recordSource.GetRecordData(False)
                    foreignKey = record.TableAccess.TableDefinition.GetForeignKey(column)
                    ' If the Field attached to FVC is a ForeignKeyElement we will set the ImageUrl
                    ' to the FKElmentValue of the ForeignKey in the current Record,
                    Return record.GetValue(foreignKey).ToString
                End If
            End If

            Return value
        End Function

        ''' <summary>
        ''' Caches are cleared before the base call and OnLoadData runs after it, so DataBinding
        ''' handlers have already run when the value is loaded against the newly resolved container
        ''' and column.
        ''' </summary>
        Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)
            ' Reset data-bound members
            Container = Nothing
            Column = Nothing
            MyBase.OnDataBinding(e)
            OnLoadData()
        End Sub

        Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
            ' The button is omitted only when both the URL and the alternate text are empty;
            ' alternate text alone still renders.
            If Len(Me.ImageUrl) < 1 AndAlso Len(Me.AlternateText) < 1 Then
                ' Skip rendering if there is no image url
                Exit Sub
            End If

            MyBase.Render(writer)
        End Sub

#End Region

#Region "ViewState Management"

        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            ' The base call must come first, because it restores the ViewState collection these
            ' fields are read from.
            MyBase.LoadViewState(savedState)
            ' Fields are assigned directly, bypassing the setters, so the SaveData check and the
            ' Field-change reset of Column do not run here.
            _Field = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(Me.ViewState, "Field", Nothing)
            _DataFormat = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(Me.ViewState, "DataFormat", "")
            _ImageUrlFormat = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(Me.ViewState, "ImageUrlFormat", "")
            _LoadData = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetBoolean(Me.ViewState, "LoadData", True)
            _SaveData = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetBoolean(Me.ViewState, "SaveData", False)
        End Sub

        Protected Overrides Function SaveViewState() As Object
            ' Items are written before the base call so that they are part of the state the base
            ' method returns.
            BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "Field", _Field, CType(Nothing, String))
            BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "DataFormat", _DataFormat, "")
            BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "ImageUrlFormat", _ImageUrlFormat, "")
            BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "LoadData", _LoadData, True)
            BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "SaveData", _SaveData, False)
            Return MyBase.SaveViewState()

        End Function

#End Region

    End Class ' FieldValueImageButton


End Namespace
