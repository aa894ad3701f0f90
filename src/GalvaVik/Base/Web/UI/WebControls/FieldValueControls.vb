' Provides two ASP.NET web controls that show or edit one record field: an image whose URL is
' built from the field value, and a file upload bound to the field. Each control finds its
' enclosing IFieldValueComponentContainer lazily and caches it along with the resolved column.
' Data binding clears both caches and then runs the load cycle: a cancellable LoadingData event,
' then the container fills the control, then LoadedData. Saving follows the same pattern through
' UpdateData with SavingData and SavedData. Values move between ColumnValue and text through the
' column's parse and format methods, using DataFormat first when it is set, and the field name and
' flags persist in ViewState.
Option Explicit On
Option Strict On


Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Utils
Imports GalvaVik.Base.Resources
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.ComponentModel
Imports System.Web


Namespace GalvaVik.Base.Web.UI.WebControls
''' <summary>
''' Display-only image control. The field value becomes the ImageUrl, optionally inserted into
''' ImageUrlFormat, and saving is blocked because SaveData cannot be set to True.
''' </summary>
<System.Web.UI.ToolboxDataAttribute("<{0}:FieldValueImage runat=server></{0}:FieldValueImage>"), DefaultProperty("Text")> Public Class FieldValueImage
    Inherits Image
    Implements IFieldValueComponent

    ''' <summary>
    ''' The container's handler runs before the control's own subscribers, and both receive the same
    ''' CancelEventArgs. Either can set Cancel, and OnLoadData checks it only after both have run.
    ''' </summary>
    Protected Overridable Sub OnLoadingData(ByVal e As CancelEventArgs)
        Dim container As IFieldValueComponentContainer = Me.GetContainer()
        If (Not IsNothing(container)) Then container.LoadingDataEventHandler(Me, e)
        RaiseEvent LoadingData(Me, e)
    End Sub
    Protected Overridable Sub OnLoadedData(ByVal e As EventArgs)
        Dim container As IFieldValueComponentContainer = Me.GetContainer()
        If (Not IsNothing(container)) Then container.LoadedDataEventHandler(Me, e)
        RaiseEvent LoadedData(Me, e)
    End Sub
    Protected Overridable Sub OnSavingData(ByVal e As CancelEventArgs)
        Dim container As IFieldValueComponentContainer = Me.GetContainer()
        If (Not IsNothing(container)) Then container.SavingDataEventHandler(Me, e)
        RaiseEvent SavingData(Me, e)
    End Sub
    Protected Overridable Sub OnSavedData(ByVal e As EventArgs)
        Dim container As IFieldValueComponentContainer = Me.GetContainer()
        If (Not IsNothing(container)) Then container.SavedDataEventHandler(Me, e)
        RaiseEvent SavedData(Me, e)
    End Sub
    Public Event LoadingData(ByVal sender As Object, ByVal e As CancelEventArgs) Implements ILoadsData.LoadingData
    Public Event LoadedData(ByVal sender As Object, ByVal e As EventArgs) Implements ILoadsData.LoadedData
    Public Event SavingData(ByVal sender As Object, ByVal e As CancelEventArgs) Implements ISavesData.SavingData
    Public Event SavedData(ByVal sender As Object, ByVal e As EventArgs) Implements ISavesData.SavedData

    ''' <summary>
    ''' ReadOnly is the inverse of SaveData, so setting ReadOnly to False tries to set SaveData to
    ''' True, which throws for this control.
    ''' </summary>
    Public Property [ReadOnly]() As Boolean Implements IFieldValueComponent.ReadOnly
        Get
            Return Not SaveData
        End Get
        Set(ByVal Value As Boolean)
            SaveData = Not Value
        End Set
    End Property
    Private _LoadData As Boolean = True
    Public Overloads Property LoadData() As Boolean Implements IFieldValueComponent.LoadData
        Get
            Return _LoadData
        End Get
        Set(ByVal Value As Boolean)
            _LoadData = Value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False, so UpdateData skips the save cycle unless the flag is restored as True
    ''' from ViewState.
    ''' </summary>
    Private _SaveData As Boolean = False
    Public Overloads Property SaveData() As Boolean Implements IFieldValueComponent.SaveData
        Get
            Return _SaveData
        End Get
        Set(ByVal Value As Boolean)
            ' Only False is accepted; True raises ArgumentOutOfRangeException.
            If (Value) Then
                Throw New ArgumentOutOfRangeException("Value", Value, RU.GetErrMsg(RU.ErrRes.MustBeFalse))
            Else
                _SaveData = Value
            End If
        End Set
    End Property

    Private _Field As String
    Public Property Field() As String _
    Implements IFieldValueComponent.Field
        Get
            Return _Field
        End Get
        Set(ByVal value As String)
            ' Clearing the cached column makes GetField ask the container again for the new field
            ' name. VB string comparison treats Nothing and "" as equal, so switching between them
            ' keeps the cache.
            If _Field <> value Then
                _Field = value
                Me.Column = Nothing
            End If
        End Set
    End Property

    Private _DataFormat As String = ""
    Public Property DataFormat() As String Implements IFieldValueComponent.DataFormat
        Get
            Return _DataFormat
        End Get
        Set(ByVal value As String)
            ' Nothing is normalized to "" so the Len checks elsewhere see an empty format.
            If IsNothing(value) Then value = ""
            _DataFormat = value
        End Set
    End Property

    ''' <summary>
    ''' Composite format whose {0} placeholder receives the formatted value, so "img/{0}.png" with
    ''' "42" gives "img/42.png". When it is empty, the value is used as the URL directly.
    ''' </summary>
    Private _ImageUrlFormat As String = ""
    <BindableAttribute(True), DefaultValueAttribute(""), CategoryAttribute("Appearance")> _
    Public Property ImageUrlFormat() As String
        Get
            Return _ImageUrlFormat
        End Get
        Set(ByVal Value As String)
            _ImageUrlFormat = Value
        End Set
    End Property

    ''' <summary>
    ''' Cached result of the container lookup; OnDataBinding resets it.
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
    ''' Cached column resolved by GetField; reset whenever Field changes and at each data binding.
    ''' </summary>
    Private _Column As BaseColumn
    Protected Property Column() As BaseColumn
        Get
            Return _Column
        End Get
        Set(ByVal value As BaseColumn)
            _Column = value
        End Set
    End Property

    ''' <summary>
    ''' Skipped entirely when LoadData is False. If no handler cancels, the container's
    ''' InitializeFieldControl receives this control, and LoadedData fires even when no container
    ''' was found.
    ''' </summary>
    Public Sub OnLoadData()
        If (Me.LoadData) Then
            Dim e As CancelEventArgs = New CancelEventArgs()
            Me.OnLoadingData(e)
            If (Not e.Cancel) Then
                Dim container As IFieldValueComponentContainer = Me.GetContainer()
                If (Not IsNothing(container)) Then container.InitializeFieldControl(Me)
                Me.OnLoadedData(EventArgs.Empty)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Save cycle mirroring OnLoadData; for this class it proceeds only when SaveData is True.
    ''' </summary>
    Public Sub UpdateData() Implements IDataUpdater.UpdateData
        If (Me.SaveData) Then
            Dim e As CancelEventArgs = New CancelEventArgs()
            Me.OnSavingData(e)
            If (Not e.Cancel) Then
                Dim container As IFieldValueComponentContainer = Me.GetContainer()
                If (Not IsNothing(container)) Then container.UpdateData(Me)
                Me.OnSavedData(EventArgs.Empty)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lazy lookup. A Nothing result is not cached, so later calls search again.
    ''' </summary>
    Public Function GetContainer() As IFieldValueComponentContainer Implements IFieldValueComponent.GetContainer
        If (IsNothing(Me.Container)) Then Me.Container = MiscUtils.GetFieldValueComponentContainer(Me)
        Return Container
    End Function

    ''' <summary>
    ''' CType throws InvalidCastException if the container is not a Control; a Nothing container
    ''' passes through as Nothing.
    ''' </summary>
    Public Overridable ReadOnly Property BindingHierarchyParent() As Control Implements IDataBoundComponent.BindingHierarchyParent
        Get
            Return CType(CObj(Me.GetContainer()), Control)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when there is no container, and caches the column only once the container
    ''' supplies a non-Nothing one.
    ''' </summary>
    Public Function GetField() As BaseColumn Implements IFieldSource.GetField
        If (IsNothing(Column)) Then
            Dim container As IFieldValueComponentContainer = Me.GetContainer()
            If (Not IsNothing(container)) Then
                Column = container.GetField(Me)
            End If
        End If
        Return Column
    End Function

    <Obsolete("This method will be removed from future versions. Use the GetFieldValue method instead.", False)> _
    Public Function GetValue() As String Implements IFieldValueComponent.GetValue
        ' Reverses ImageUrlFormat: the URL must yield exactly one substituted piece, otherwise an
        ' exception reports both the URL and the format. Without a format or URL, the raw ImageUrl
        ' is the value.
        If (Len(Me.ImageUrlFormat) > 0 AndAlso Len(Me.ImageUrl) > 0) Then
            Dim arrSubstr As Object() = StringUtils.Unformat(Me.ImageUrlFormat, Me.ImageUrl)
            If (arrSubstr.Length = 1) Then
                Return CStr(arrSubstr(0))
            Else
                'Cannot get a proper value
                Throw New Exception(Resources.RU.GetErrMsg_InvalidValueForFormattedFvc(Me.ImageUrl, Me.ImageUrlFormat))
            End If
        Else
            Return Me.ImageUrl
        End If
    End Function

    <Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.", False)> _
    Public Sub SetValue(ByVal value As String) Implements IFieldValueComponent.SetValue
        ' Unlike SetFieldValue, no column formatting is applied here, only the binary and
        ' foreign-key substitutions in FormatValue.
        value = FormatValue(value)
        If (Len(Me.ImageUrlFormat) > 0 AndAlso Len(value) > 0) Then
            Me.ImageUrl = String.Format(Me.ImageUrlFormat, value)
        Else
            Me.ImageUrl = value
        End If
        ' When no alternate text is set and the URL fails UrlValidator, the text itself becomes
        ' AlternateText, so a non-URL value still has visible text.
        If (Len(Me.AlternateText) < 1 AndAlso Not Web.UI.WebControls.UrlValidator.IsValidValue(Me.ImageUrl, Nothing)) Then
            Me.AlternateText = Me.ImageUrl
        End If
    End Sub

    ''' <summary>
    ''' Text recovery matches GetValue. The column then parses it with the same format SetFieldValue
    ''' used: DataFormat if set, DisplayFormat when saving, otherwise the display-string format. Any
    ''' exception, including a missing column, yields Nothing.
    ''' </summary>
    Public Function GetFieldValue() As ColumnValue Implements IFieldValueComponent.GetFieldValue
        Try
            Dim value As String
            If (Len(Me.ImageUrlFormat) > 0 AndAlso Len(Me.ImageUrl) > 0) Then
                Dim arrSubstr As Object() = StringUtils.Unformat(Me.ImageUrlFormat, Me.ImageUrl)
                If (arrSubstr.Length = 1) Then
                    value = CStr(arrSubstr(0))
                Else
                    'Cannot get a proper value
                    Throw New Exception(Resources.RU.GetErrMsg_InvalidValueForFormattedFvc(Me.ImageUrl, Me.ImageUrlFormat))
                End If
            Else
                value = Me.ImageUrl
            End If

            Dim column As BaseColumn = Me.GetField()
            If (Len(Me.DataFormat) > 0) Then
                Return column.ParseValue(value, Me.DataFormat)
            ElseIf (Me.SaveData) Then
                Return column.ParseValue(value, column.DisplayFormat)
            Else
                Return column.ParseValue(value, column.ToDisplayStringFormat)
            End If
        Catch ex As Exception
            'Just consume the exception and return nothing.
        End Try
        Return Nothing
    End Function

    Public Sub SetFieldValue(ByVal value As ColumnValue) Implements IFieldValueComponent.SetFieldValue
        ' A null value throws at once. If no column is resolved, value.ToString is used
        ' unformatted.
        If (IsNothing(value)) Then Throw New ArgumentNullException("value")

        Dim column As BaseColumn = Me.GetField()
        Dim s As String
        If (IsNothing(column)) Then
            s = value.ToString
        ElseIf (Len(Me.DataFormat) > 0) Then
            s = column.FormatValue(value, Me.DataFormat)
        ElseIf (Me.SaveData) Then
            s = column.FormatValue(value, column.DisplayFormat)
        Else
            s = column.ToDisplayString(value)
        End If

        ' FormatValue may replace the text with a record ID or a foreign-key value before it goes
        ' into the URL.
        s = FormatValue(s)

        ' The URL format is skipped for empty text, so an empty value gives an empty ImageUrl
        ' (which Render can omit) instead of a URL made of the format's fixed parts.
        If (Len(Me.ImageUrlFormat) > 0 AndAlso Len(s) > 0) Then
            s = String.Format(Me.ImageUrlFormat, s)
        End If

        Me.ImageUrl = s

        If (Len(Me.AlternateText) < 1 AndAlso Not Web.UI.WebControls.UrlValidator.IsValidValue(Me.ImageUrl, Nothing)) Then
            Me.AlternateText = Me.ImageUrl
        End If
    End Sub

    ''' <summary>
    ''' Empty text is returned unchanged. Both substitution branches cast the container to
    ''' IRecordSource, which throws InvalidCastException if it does not implement it, and read its
    ''' current record with GetRecord(False).
    ''' </summary>
    Protected Overridable Function FormatValue(ByVal value As String) As String
        If (Len(value) > 0) Then
            Dim column As BaseColumn = Me.GetField()

            ' For a binary column, the text becomes the current record's primary-key ID rather
            ' than the binary content.
            If ((Not IsNothing(column)) AndAlso (column.IsColumnValueTypeBinary)) Then
                Dim record As IRecord
                Dim parent As IRecordSource
                parent = CType(Me.GetContainer, IRecordSource)
                record = parent.GetRecord(False)
                Return (CType(record, IRecordWithPrimaryKey).GetID()).ToString
            End If

            ' For a non-composite foreign-key element, the foreign key is found in the record's
            ' table definition and the record's value for that key is used as text.
            If ((Not IsNothing(column)) AndAlso (column.IsNonCompositeForeignKeyElement)) Then
                Dim fk As ForeignKey
                Dim record As IRecord
                Dim parent As IRecordSource
                parent = CType(Me.GetContainer, IRecordSource)
                record = parent.GetRecord(False)
                fk = record.TableAccess.TableDefinition.GetForeignKey(column)
                Return record.GetValue(fk).ToString
            End If
        End If
        Return value
    End Function

    ''' <summary>
    ''' Clearing both caches makes the lookups run against the hierarchy at bind time. Base binding
    ''' runs before the load cycle so bound properties are already set.
    ''' </summary>
    Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
        Me.Container = Nothing
        Me.Column = Nothing
        MyBase.OnDataBinding(e)
        Me.OnLoadData()
    End Sub

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        ' With neither URL nor alternate text, nothing is written at all.
        If Len(ImageUrl) < 1 AndAlso Len(AlternateText) < 1 Then
            Return
        End If
        MyBase.Render(writer)
    End Sub

#Region "Persistence Support"
    'Need to override below two methods to load/save FVC specific properties in ViewState.
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        ' Base state is restored first so ViewState holds the saved entries. A missing key yields
        ' Nothing for the strings and False for the Boolean flags.
        MyBase.LoadViewState(savedState)
        Me._Field = CType(Me.ViewState("Field"), String)
        Me._DataFormat = CType(Me.ViewState("DataFormat"), String)
        Me._ImageUrlFormat = CType(Me.ViewState("ImageUrlFormat"), String)
        Me._LoadData = CType(Me.ViewState("LoadData"), Boolean)
        Me._SaveData = CType(Me.ViewState("SaveData"), Boolean)
    End Sub

    Protected Overrides Function SaveViewState() As Object
        ' Entries are written before the base call so they are included in the state it returns.
        Me.ViewState("Field") = Me._Field
        Me.ViewState("DataFormat") = Me._DataFormat
        Me.ViewState("ImageUrlFormat") = Me._ImageUrlFormat
        Me.ViewState("LoadData") = Me._LoadData
        Me.ViewState("SaveData") = Me._SaveData
        Return MyBase.SaveViewState()
    End Function

#End Region

End Class

''' <summary>
''' File upload bound to one field. SaveData defaults to True, so UpdateData runs the save cycle
''' unless it is turned off.
''' </summary>
<System.Web.UI.ToolboxDataAttribute("<{0}:FieldValueFileUpload runat=server></{0}:FieldValueFileUpload>")> Public Class FieldValueFileUpload
    Inherits FileUpload
    Implements IFieldValueComponent

#Region "Events"

    Protected Overridable Sub OnLoadingData(ByVal e As CancelEventArgs)
        Dim container As IFieldValueComponentContainer = Me.GetContainer()
        If (Not IsNothing(container)) Then container.LoadingDataEventHandler(Me, e)
        RaiseEvent LoadingData(Me, e)
    End Sub
    Protected Overridable Sub OnLoadedData(ByVal e As EventArgs)
        Dim container As IFieldValueComponentContainer = Me.GetContainer()
        If (Not IsNothing(container)) Then container.LoadedDataEventHandler(Me, e)
        RaiseEvent LoadedData(Me, e)
    End Sub
    Protected Overridable Sub OnSavingData(ByVal e As CancelEventArgs)
        Dim container As IFieldValueComponentContainer = Me.GetContainer()
        If (Not IsNothing(container)) Then container.SavingDataEventHandler(Me, e)
        RaiseEvent SavingData(Me, e)
    End Sub
    Protected Overridable Sub OnSavedData(ByVal e As EventArgs)
        Dim container As IFieldValueComponentContainer = Me.GetContainer()
        If (Not IsNothing(container)) Then container.SavedDataEventHandler(Me, e)
        RaiseEvent SavedData(Me, e)
    End Sub
    Public Event LoadingData(ByVal sender As Object, ByVal e As CancelEventArgs) Implements ILoadsData.LoadingData
    Public Event LoadedData(ByVal sender As Object, ByVal e As EventArgs) Implements ILoadsData.LoadedData
    Public Event SavingData(ByVal sender As Object, ByVal e As CancelEventArgs) Implements ISavesData.SavingData
    Public Event SavedData(ByVal sender As Object, ByVal e As EventArgs) Implements ISavesData.SavedData

#End Region

    Public Property [ReadOnly]() As Boolean Implements IFieldValueComponent.ReadOnly
        Get
            Return Not SaveData
        End Get
        Set(ByVal Value As Boolean)
            SaveData = Not Value
        End Set
    End Property

    Private _LoadData As Boolean = True
    Public Overloads Property LoadData() As Boolean Implements IFieldValueComponent.LoadData
        Get
            Return _LoadData
        End Get
        Set(ByVal Value As Boolean)
            _LoadData = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the image control, any value is accepted here.
    ''' </summary>
    Private _SaveData As Boolean = True
    Public Overloads Property SaveData() As Boolean Implements IFieldValueComponent.SaveData
        Get
            Return _SaveData
        End Get
        Set(ByVal Value As Boolean)
            _SaveData = Value
        End Set
    End Property

    Private _Field As String
    Public Property Field() As String _
    Implements IFieldValueComponent.Field
        Get
            Return _Field
        End Get
        Set(ByVal value As String)
            If _Field <> value Then
                _Field = value
                Me.Column = Nothing
            End If
        End Set
    End Property

    Private _DataFormat As String = ""
    Public Property DataFormat() As String Implements IFieldValueComponent.DataFormat
        Get
            Return _DataFormat
        End Get
        Set(ByVal value As String)
            If IsNothing(value) Then value = ""
            _DataFormat = value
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
        Set(ByVal value As BaseColumn)
            _Column = value
        End Set
    End Property

    Public Sub OnLoadData()
        If (Me.LoadData) Then
            Dim e As CancelEventArgs = New CancelEventArgs()
            Me.OnLoadingData(e)
            If (Not e.Cancel) Then
                Dim container As IFieldValueComponentContainer = Me.GetContainer()
                If (Not IsNothing(container)) Then container.InitializeFieldControl(Me)
                Me.OnLoadedData(EventArgs.Empty)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs when SaveData is True, its default, and passes this control to the container's
    ''' UpdateData to store the value.
    ''' </summary>
    Public Sub UpdateData() Implements IDataUpdater.UpdateData
        If (Me.SaveData) Then
            Dim e As CancelEventArgs = New CancelEventArgs()
            Me.OnSavingData(e)
            If (Not e.Cancel) Then
                Dim container As IFieldValueComponentContainer = Me.GetContainer()
                If (Not IsNothing(container)) Then container.UpdateData(Me)
                Me.OnSavedData(EventArgs.Empty)
            End If
        End If
    End Sub

    Public Function GetContainer() As IFieldValueComponentContainer Implements IFieldValueComponent.GetContainer
        'If the GetContainer is called from a databinding event, the Parent or the NamingContainer are not
        'correctly set at that point. Cache the Instance so that repeated calls will return the cached instance.
        If (IsNothing(Me.Container)) Then Me.Container = MiscUtils.GetFieldValueComponentContainer(Me)
        Return Container
    End Function

    Public Overridable ReadOnly Property BindingHierarchyParent() As Control Implements IDataBoundComponent.BindingHierarchyParent
        Get
            Return CType(CObj(Me.GetContainer()), Control)
        End Get
    End Property

    Public Function GetField() As BaseColumn Implements IFieldSource.GetField
        'If the GetField is called from a databinding event, the Parent or the NamingContainer are not
        'correctly set at that point. Cache the Instance so that repeated calls will return the cached instance.
        If (IsNothing(Me.Column)) Then
            Dim container As IFieldValueComponentContainer = Me.GetContainer()
            If (Not IsNothing(container)) Then
                Column = container.GetField(Me)
            End If
        End If
        Return Column
    End Function

    <Obsolete("This method will be removed from future versions. Use the GetFieldValue method instead.", False)> _
    Public Overloads Function GetValue() As String Implements IFieldValueComponent.GetValue
        ' Returns FileContent with no format applied.
        Return Me.FileContent
    End Function

    <Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.", False)> _
    Public Overloads Sub SetValue(ByVal value As String) Implements IFieldValueComponent.SetValue
        'THis is the trick - tell the column to convert the string to binary and give you an
        'http posted file, instead of just treating the string value as the filename
        Dim column As BaseColumn = Me.GetField()
        ' For binary columns, the string is wrapped as a posted file with a generic octet-stream
        ' content type, instead of being treated as a filename.
        If ((Not IsNothing(column)) AndAlso (column.IsColumnValueTypeBinary)) Then
            Me.SetFile(New HttpPostedFileInfo(value, Nothing, "application/octet-stream"))
        Else
            Me.FileContent = value
        End If
    End Sub

    ''' <summary>
    ''' Parses FileContent with DataFormat when it is set, otherwise with the column's
    ''' DisplayFormat; there is no read-only branch. Exceptions, including a missing column, give
    ''' Nothing.
    ''' </summary>
    Public Function GetFieldValue() As ColumnValue Implements IFieldValueComponent.GetFieldValue
        Try
            Dim value As String

            value = Me.FileContent

            Dim column As BaseColumn = Me.GetField()
            If (Len(Me.DataFormat) > 0) Then
                Return column.ParseValue(value, Me.DataFormat)
            Else
                Return column.ParseValue(value, column.DisplayFormat)
            End If
        Catch ex As Exception
            'Just consume the exception and return nothing.
        End Try
        Return Nothing
    End Function

    Public Sub SetFieldValue(ByVal value As ColumnValue) Implements IFieldValueComponent.SetFieldValue
        If (IsNothing(value)) Then Throw New ArgumentNullException("value")

        ' Same format choice as GetFieldValue so the text parses back with the same pattern.
        Dim column As BaseColumn = Me.GetField()
        Dim s As String
        If (IsNothing(column)) Then
            s = value.ToString
        ElseIf (Len(Me.DataFormat) > 0) Then
            s = column.FormatValue(value, Me.DataFormat)
        Else
            s = column.FormatValue(value, column.DisplayFormat)
        End If

        ' Binary columns go through SetFile as in SetValue; all other columns set FileContent
        ' directly.
        If ((Not IsNothing(column)) AndAlso (column.IsColumnValueTypeBinary)) Then
            Me.SetFile(New HttpPostedFileInfo(s, Nothing, "application/octet-stream"))
        Else
            Me.FileContent = s
        End If
    End Sub

    ''' <summary>
    ''' Normalizes the text by parsing it with the column and converting it back to its display
    ''' string. On any failure, the original text is kept, and the base formatting runs either way.
    ''' </summary>
    Protected Overrides Function FormatFileContent(ByVal s As String) As String
        Try
            Dim column As BaseColumn = Me.GetField()
            If (Not IsNothing(column)) Then
                s = column.ToDisplayString(column.ParseValue(s))
            End If
        Catch ex As Exception
            Dim dummy As String = ex.ToString
        End Try
        Return MyBase.FormatFileContent(s)
    End Function

    ''' <summary>
    ''' Same cache reset and ordering as the image control: caches cleared, base binding, then the
    ''' load cycle.
    ''' </summary>
    Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
        Me.Container = Nothing
        Me.Column = Nothing
        MyBase.OnDataBinding(e)
        Me.OnLoadData()
    End Sub

#Region "Persistence Support"
    'Need to override below two methods to load/save FVC specific properties in ViewState.
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        ' Same restore order as the image control, without an ImageUrlFormat entry. A missing
        ' LoadData or SaveData key restores as False.
        MyBase.LoadViewState(savedState)
        Me._Field = CType(Me.ViewState("Field"), String)
        Me._DataFormat = CType(Me.ViewState("DataFormat"), String)
        Me._LoadData = CType(Me.ViewState("LoadData"), Boolean)
        Me._SaveData = CType(Me.ViewState("SaveData"), Boolean)
    End Sub

    Protected Overrides Function SaveViewState() As Object
        ' Written before the base call so these entries are part of the saved state.
        Me.ViewState("Field") = Me._Field
        Me.ViewState("DataFormat") = Me._DataFormat
        Me.ViewState("LoadData") = Me._LoadData
        Me.ViewState("SaveData") = Me._SaveData
        Return MyBase.SaveViewState()
    End Function

#End Region
End Class

End Namespace
