' A link button that shows one field of a bound record as its text, working through an enclosing
' field-value container that it finds and caches. During data binding it clears its cached
' container and column, then OnLoadData raises LoadingData, has the container fill the control,
' and raises LoadedData. UpdateData follows the same cancel-then-notify pattern for saving, but
' the SaveData setter rejects True. GetFieldValue and SetFieldValue convert between a ColumnValue
' and Text in opposite directions, using the same choice of format. Its settings are kept in view
' state across postbacks.
Imports System.ComponentModel
Imports System.Web.UI.WebControls
Imports GalvaVik.Base.Data
Imports System.Web.UI

Namespace GalvaVik.Base.Web.UI.WebControls

    <ToolboxData("<{0}:FieldValueLinkButton runat=server></{0}:FieldValueLinkButton>"), DefaultProperty("Text")> _
    Public Class FieldValueLinkButton
        Inherits LinkButton
        Implements IFieldValueComponent

        ''' <summary>
        ''' Set to True by the constructor; when False, OnLoadData returns without raising any
        ''' event.
        ''' </summary>
        <Bindable(False), Category("Behavior"), DefaultValue(True)> _
            Public Property LoadData() As _
            Boolean Implements IFieldValueComponent.LoadData
            Get
                Return _LoadData
            End Get
            Set(ByVal Value As Boolean)
                _LoadData = Value
            End Set
        End Property

        <Bindable(False), Category("Behavior"), DefaultValue(False)> _
        Public Property SaveData() As _
            Boolean Implements IFieldValueComponent.SaveData
            Get
                Return _SaveData
            End Get
            Set(ByVal Value As Boolean)
                ' The control is display-only through this setter: assigning True throws, and only
                ' False is stored.
                If Value Then
                    Throw New ArgumentOutOfRangeException("Value", Value, Resources.RU.GetErrMsg(Resources.RU.ErrRes.MustBeFalse))
                End If
                _SaveData = Value
            End Set
        End Property

        <Bindable(False), Category("Behavior"), DefaultValue(False)> _
        Public Property [ReadOnly]() As _
            Boolean Implements IFieldValueComponent.ReadOnly
            Get
                ' ReadOnly is the inverse of SaveData, so assigning False here goes through the
                ' SaveData setter and throws.
                Return Not SaveData
            End Get
            Set(ByVal Value As Boolean)
                SaveData = Not Value
            End Set
        End Property


        <Bindable(True), Category("Data")> _
            Public Property Field() As _
            String Implements IFieldValueComponent.Field
            Get
                Return _Field
            End Get
            Set(ByVal value As String)
                ' Clearing the cached Column only when the name actually changes makes the next
                ' GetField ask the container again, while re-assigning the same name keeps the
                ' cache.
                If _Field <> value Then
                    _Field = value
                    Column = Nothing
                End If
            End Set
        End Property

        ''' <summary>
        ''' A handler that sets Cancel on LoadingData or SavingData stops OnLoadData or UpdateData
        ''' before the container does any work.
        ''' </summary>
        Public Event LoadingData(ByVal sender As Object, _
            ByVal e As System.ComponentModel.CancelEventArgs) _
            Implements ILoadsData.LoadingData

        Public Event LoadedData(ByVal sender As Object, _
            ByVal e As System.EventArgs) _
            Implements ILoadsData.LoadedData

        Public Event SavingData(ByVal sender As Object, _
            ByVal e As System.ComponentModel.CancelEventArgs) _
            Implements ISavesData.SavingData

        Public Event SavedData(ByVal sender As Object, _
            ByVal e As System.EventArgs) _
            Implements ISavesData.SavedData

        Public Sub New()
            _LoadData = True
            _SaveData = False
            _DataFormat = String.Empty
            _TextFormat = String.Empty
        End Sub

        Public Property DataFormat() As String _
           Implements IFieldValueComponent.DataFormat

            Get
                Return _DataFormat

            End Get
            Set(ByVal value As String)
                ' Nothing is stored as an empty string, so DataFormat never returns Nothing.
                If IsNothing(value) Then
                    value = String.Empty
                End If

                _DataFormat = value
            End Set

        End Property

        <Bindable(True), Category("Appearance"), DefaultValue("")> _
        Public Property TextFormat() As String
            Get
                Return _TextFormat
            End Get
            Set(ByVal value As String)
                ' Stored as given, including Nothing; the Len checks elsewhere treat Nothing as
                ' length zero.
                _TextFormat = value

            End Set
        End Property

        ''' <summary>
        ''' Cached result of GetContainer; OnDataBinding resets it to Nothing so each binding looks
        ''' it up again.
        ''' </summary>
        Protected Property Container() As IFieldValueComponentContainer

        ''' <summary>
        ''' Cached result of GetField; reset by OnDataBinding and by a change to Field.
        ''' </summary>
        Protected Property Column() As BaseColumn

        ''' <summary>
        ''' Raises the LoadingData event.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub OnLoadingData( _
            ByVal e As System.ComponentModel.CancelEventArgs)
            Dim componentContainer As IFieldValueComponentContainer
            componentContainer = GetContainer()
            If Not IsNothing(componentContainer) Then
                ' The container sees the event before the control's own subscribers, and both
                ' receive the same args object, so either one can set Cancel.
                componentContainer.LoadingDataEventHandler(Me, e)
            End If
            RaiseEvent LoadingData(Me, e)
        End Sub

        ''' <summary>
        ''' Raises the LoadedData event.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub OnLoadedData( _
            ByVal e As System.EventArgs)
            Dim componentContainer As IFieldValueComponentContainer
            componentContainer = GetContainer()
            If Not IsNothing(componentContainer) Then
                componentContainer.LoadedDataEventHandler(Me, e)
            End If
            RaiseEvent LoadedData(Me, e)
        End Sub

        ''' <summary>
        ''' Raises the SavingData event.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub OnSavingData( _
            ByVal e As System.ComponentModel.CancelEventArgs)
            Dim componentContainer As IFieldValueComponentContainer
            componentContainer = GetContainer()
            If Not IsNothing(componentContainer) Then
                componentContainer.SavingDataEventHandler(Me, e)
            End If
            RaiseEvent SavingData(Me, e)
        End Sub

        ''' <summary>
        ''' Raises the SavedData event.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub OnSavedData( _
            ByVal e As System.EventArgs)
            Dim componentContainer As IFieldValueComponentContainer
            componentContainer = GetContainer()
            If Not IsNothing(componentContainer) Then
                componentContainer.SavedDataEventHandler(Me, e)
            End If
            RaiseEvent SavedData(Me, e)
        End Sub

        Public Sub OnLoadData()
            If CType(Me, IFieldValueComponent).LoadData Then
                Dim ec As New System.ComponentModel.CancelEventArgs()
                OnLoadingData(ec)
                If ec.Cancel Then
                    Return
                End If

                Dim componentContainer As IFieldValueComponentContainer
                componentContainer = GetContainer()
                If Not IsNothing(componentContainer) Then
                    ' The container fills this control's value; when no container is found,
                    ' LoadedData is still raised even though nothing was loaded.
                    componentContainer.InitializeFieldControl(Me)
                End If

                OnLoadedData(System.EventArgs.Empty)
            End If
        End Sub

        Public Sub UpdateData() Implements IDataUpdater.UpdateData
            ' Mirrors OnLoadData, but the container's UpdateData reads the value from this control
            ' instead of writing it.
            If CType(Me, IFieldValueComponent).SaveData Then
                Dim ec As New System.ComponentModel.CancelEventArgs()
                OnSavingData(ec)
                If ec.Cancel Then
                    Return
                End If

                Dim componentContainer As IFieldValueComponentContainer
                componentContainer = GetContainer()
                If Not IsNothing(componentContainer) Then
                    componentContainer.UpdateData(Me)
                End If

                OnSavedData(System.EventArgs.Empty)
            End If
        End Sub

        Public Function GetContainer() As IFieldValueComponentContainer Implements IFieldValueComponent.GetContainer

            ' The lookup runs only while the cache is empty, so a failed lookup that returns
            ' Nothing is retried on the next call.
            If IsNothing(Container) Then
                Container = Utils.MiscUtils.GetFieldValueComponentContainer(Me)
            End If

            Return Container
        End Function

        Public Overridable ReadOnly Property BindingHierarchyParent() As System.Web.UI.Control Implements IDataBoundComponent.BindingHierarchyParent
            Get
                ' A container that is not a Control makes this cast throw InvalidCastException; a
                ' missing container yields Nothing.
                Return CType(GetContainer(), System.Web.UI.Control)
            End Get
        End Property

        Public Function GetField() As BaseColumn Implements IFieldSource.GetField
            ' Asks the container for the column at most once per cache reset; with no container
            ' the result stays Nothing.
            If IsNothing(Column) Then
                Dim componentContainer As IFieldValueComponentContainer
                componentContainer = GetContainer()
                If Not IsNothing(componentContainer) Then
                    Column = componentContainer.GetField(Me)
                End If
            End If

            Return Column
        End Function

        <Obsolete("This method will be removed from future versions. Use the GetFieldValue method instead.")> _
        Public Function GetValue() As String Implements IFieldValueComponent.GetValue

            ' The TextFormat template is removed from Text only when both are non-empty, and
            ' exactly one recovered value is accepted; zero or several values raise an exception.
            If Len(TextFormat) > 0 AndAlso Len(Text) > 0 Then
                Dim values As Object() = Utils.StringUtils.Unformat(TextFormat, Text)
                If (values.Length = 1) Then
                    Return CType(values(0), String)
                Else
                    Throw New System.Exception(Resources.RU.GetErrMsg_InvalidValueForFormattedFvc(Text, TextFormat))
                End If


            Else
                Return Text
            End If

        End Function

        <Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.")> _
        Public Sub SetValue(ByVal value As String) _
            Implements IFieldValueComponent.SetValue

            ' The incoming string is first normalized by FormatValue, and an empty result is
            ' assigned without wrapping it in TextFormat.
            value = FormatValue(value)
            If Len(TextFormat) > 0 AndAlso Len(value) > 0 Then
                Text = String.Format(TextFormat, value)
            Else
                Text = value
            End If

        End Sub

#Region "FieldValueComponent GetFieldValue/SetFieldValue routines"

        Public Function GetFieldValue() As ColumnValue Implements IFieldValueComponent.GetFieldValue
            Try
                Dim result As ColumnValue

                Dim value As String
                ' Same reversal of TextFormat as GetValue, so an exception here falls through to
                ' the Catch below.
                If Len(TextFormat) > 0 AndAlso Len(Text) > 0 Then
                    Dim values As Object() = Utils.StringUtils.Unformat(TextFormat, Text)
                    If (values.Length = 1) Then
                        value = CType(values(0), String)
                    Else
                        Throw New System.Exception(Resources.RU.GetErrMsg_InvalidValueForFormattedFvc(Text, TextFormat))
                    End If
                Else
                    value = Text
                End If

                ' When no column can be resolved, col is Nothing and the ParseValue call below
                ' throws, which the Catch turns into a Nothing result.
                Dim col As BaseColumn = GetField()
                ' Format precedence is DataFormat, then the column's DisplayFormat when saving,
                ' then its ToDisplayStringFormat; SetFieldValue uses the same order so displayed
                ' text parses back.
                If Len(DataFormat) > 0 Then
                    result = col.ParseValue(value, DataFormat)
                ElseIf SaveData Then
                    result = col.ParseValue(value, col.DisplayFormat)
                Else
                    result = col.ParseValue(value, col.ToDisplayStringFormat)
                End If
                Return result
            Catch ex As Exception
                ' Would have liked to throw an exception here in case the value
                ' is incorrectly entered by the user. However... 
                ' the GetFieldValue method is called both during load as well 
                ' as during save. During load, if the database has a corrupted
                ' value, an exception should not be thrown. Therefore, 
                ' in this case, all we can return is null and let the
                ' call come down to the next layer which can throw
                ' the exception if appropriate.
                Return Nothing
            End Try

        End Function

        Public Sub SetFieldValue(ByVal value As ColumnValue) Implements IFieldValueComponent.SetFieldValue
            ' A null value is rejected here instead of rendering it as empty text.
            If IsNothing(value) Then
                Throw New ArgumentNullException("value")
            End If

            Dim col As BaseColumn = GetField()
            Dim str As String
            ' Without a column there is no format to apply, so the value's own ToString is used.
            If IsNothing(col) Then
                str = value.ToString()
            Else
                If Len(DataFormat) > 0 Then
                    str = col.FormatValue(value, DataFormat)
                ElseIf SaveData Then
                    str = col.FormatValue(value, col.DisplayFormat)
                Else
                    str = col.ToDisplayString(value)
                End If
            End If
            ' Only non-empty text is wrapped, e.g. TextFormat "Qty: {0}" with str "5" gives "Qty:
            ' 5", while an empty str leaves Text empty and Render then skips the link.
            If Len(TextFormat) > 0 AndAlso Len(str) > 0 Then
                str = System.String.Format(TextFormat, str)
            End If
            Text = str
        End Sub


#End Region

        Protected Overridable Function FormatValue(ByVal value As String) As String
            ' In read-only mode the string goes through the column's ParseValue and back out
            ' through ToDisplayString, so it shows in the column's display form; without a column
            ' it is returned unchanged.
            If Not SaveData Then
                Dim col As BaseColumn = GetField()
                If Not IsNothing(col) Then
                    value = col.ToDisplayString(col.ParseValue(value))
                End If
            End If
            Return value
        End Function

        Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)
            ' Caches are cleared before binding so a control that has moved or been rebound finds
            ' its current container and column, and loading runs after the base binding has
            ' finished.
            Container = Nothing
            Column = Nothing
            MyBase.OnDataBinding(e)

            OnLoadData()
        End Sub

        Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
            ' With no child controls and no text, nothing is written at all, not even an empty
            ' anchor tag.
            If Not Me.HasControls AndAlso Len(Me.Text) < 1 Then
                'Don't render the link if it contains nothing
                Return
            End If
            MyBase.Render(writer)

        End Sub


#Region "ViewState"

        Private _DataFormat As String
        Private _Field As String

        Private _LoadData As Boolean
        Private _SaveData As Boolean
        Private _TextFormat As String

        ''' <summary>
        ''' Fields are assigned directly, bypassing the property setters and their checks; a missing
        ''' Boolean entry converts to False.
        ''' </summary>
        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            MyBase.LoadViewState(savedState)

            _Field = CType(MyBase.ViewState("Field"), String)
            _DataFormat = CType(MyBase.ViewState("DataFormat"), String)
            _LoadData = CType(MyBase.ViewState("LoadData"), Boolean)
            _SaveData = CType(MyBase.ViewState("SaveData"), Boolean)
            _TextFormat = CType(MyBase.ViewState("TextFormat"), String)
        End Sub

        Protected Overrides Function SaveViewState() As Object
            ' Settings are written into ViewState before the base call serializes it, so they are
            ' included in the saved state.
            MyBase.ViewState("Field") = _Field
            MyBase.ViewState("DataFormat") = _DataFormat

            MyBase.ViewState("LoadData") = _LoadData
            MyBase.ViewState("SaveData") = _SaveData
            MyBase.ViewState("TextFormat") = _TextFormat

            Return MyBase.SaveViewState()
        End Function
#End Region

    End Class
End Namespace
