' A TextBox web control that shows and saves the value of one field held by a surrounding
' field-value container. Data binding clears the cached container and column and then runs the
' load cycle: LoadingData, max-length setup, container initialization, an optional initial-value
' reset, then LoadedData. UpdateData runs the save cycle, in which the container writes the value.
' The container and column are looked up once and cached, and Text is converted to and from
' ColumnValue with a format chosen from DataFormat, SaveData and OnlySaveIfChanged. The settings
' are kept in view state, and while the box is visible and enabled it cancels the page's
' pre-postback redirect.
Imports System
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Reflection
Imports GalvaVik.Base
Imports GalvaVik.Base.Utils
Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Web.UI.WebControls
Imports GalvaVik.Base.Web.UI

Namespace GalvaVik.Base.Web.UI.WebControls
    <DefaultPropertyAttribute("Text"), ToolboxDataAttribute("<{0}:FieldValueTextBox runat=server></{0}:FieldValueTextBox>")> _
    Public Class FieldValueTextBox
        Inherits TextBox
        Implements IFieldValueComponent
        ' These are the custom events the developer can subscribe to
        Public Event SavedData(ByVal sender As Object, ByVal e As EventArgs) Implements ISavesData.SavedData
        ''' <summary>
        ''' SavingData and LoadingData pass CancelEventArgs, so a subscriber that sets Cancel stops
        ''' the save in UpdateData or the load in OnLoadData.
        ''' </summary>
        Public Event SavingData(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements ISavesData.SavingData
        Public Event LoadedData(ByVal sender As Object, ByVal e As EventArgs) Implements ILoadsData.LoadedData
        Public Event LoadingData(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements ILoadsData.LoadingData

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Handles the page's pre-redirect event. The flag is ByRef and shared by every consumer,
        ''' so once any consumer has set it to True it is left alone. Otherwise a visible, enabled
        ''' box sets it to cancel the redirect, and a hidden or disabled one leaves it unchanged.
        ''' </summary>
        Public Sub OnGalvaVikPrePostBackRedirectEvent(ByVal source As GalvaVik.Base.Web.UI.BasePage, ByRef bCancelRedirect As Boolean)
            If Not bCancelRedirect = True Then
                If Me.Visible AndAlso Me.Enabled Then
                    bCancelRedirect = True
                End If

            End If

        End Sub

        ''' <summary>
        ''' Runs on Init. The page must implement IPostBackRedirectEventProducer, because otherwise
        ''' the CType throws an InvalidCastException.
        ''' </summary>
        Private Sub RegisterAsPostBackRedirectEventConsumer(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init
            AddHandler CType(Me.Page, IPostBackRedirectEventProducer).GalvaVikPrePostBackRedirectEvent, New IPostBackRedirectEventProducer.GalvaVikPrePostBackRedirectEventEventHandler(AddressOf OnGalvaVikPrePostBackRedirectEvent)
        End Sub


        ''' <summary>
        ''' Stored as the inverse of SaveData, so setting ReadOnly to True sets SaveData to False.
        ''' Because it shadows rather than overrides, code that holds the control as a plain TextBox
        ''' reaches the base ReadOnly instead.
        ''' </summary>
        <Obsolete("This member will be removed from future versions. Use the SaveData member."), DefaultValueAttribute("False"), BindableAttribute(True), CategoryAttribute("Behavior")> _
        Public Shadows Property [ReadOnly]() As Boolean Implements IFieldValueComponent.ReadOnly
            'use the SaveData member instead
            Get
                Return Not SaveData
            End Get

            Set(ByVal Value As Boolean)
                SaveData = Not Value
            End Set
        End Property

        ''' <summary>
        ''' When False, OnLoadData does nothing at all, and no load events are raised.
        ''' </summary>
        Private _LoadData As Boolean = True
        Public Property [LoadData]() As Boolean Implements IFieldValueComponent.LoadData
            Get
                Return _LoadData
            End Get

            Set(ByVal Value As Boolean)
                _LoadData = Value
            End Set
        End Property


        ''' <summary>
        ''' Gates UpdateData. It also affects the conversion format in GetFieldValue and
        ''' SetFieldValue when OnlySaveIfChanged is False.
        ''' </summary>
        Private _SaveData As Boolean = True
        Public Property [SaveData]() As Boolean Implements IFieldValueComponent.SaveData
            Get
                Return _SaveData
            End Get

            Set(ByVal Value As Boolean)
                _SaveData = Value
            End Set
        End Property


        Private _Field As String
        Public Property Field() As String Implements IFieldValueComponent.Field
            Get
                Return _Field
            End Get
            Set(ByVal value As String)
                ' Only a real change clears the cached Column, so that GetField looks it up again.
                ' VB string comparison treats Nothing and "" as equal, so changing between those
                ' two values keeps the cache.
                If value <> _Field Then
                    _Field = value
                    Column = Nothing
                End If
            End Set
        End Property


        Private _DataFormat As String = ""
        Public Property DataFormat() As String Implements IFieldValueComponent.DataFormat
            Get
                Return _DataFormat
            End Get
            Set(ByVal value As String)
                ' Normalizing Nothing to "" lets the Len(DataFormat) checks fall through to the
                ' column's own formats.
                If IsNothing(value) Then value = ""
                _DataFormat = value
            End Set
        End Property

        ''' <summary>
        ''' Cache filled lazily by GetContainer and cleared by OnDataBinding.
        ''' </summary>
        Protected Property Container() As IFieldValueComponentContainer
            Get
                Return _Container
            End Get
            Set(ByVal value As IFieldValueComponentContainer)
                _Container = value
            End Set
        End Property

        Private _Container As IFieldValueComponentContainer

        ''' <summary>
        ''' Cache filled lazily by GetField. It is cleared when Field changes and again on data
        ''' binding.
        ''' </summary>
        Protected Property Column() As BaseColumn
            Get
                Return _Column
            End Get
            Set(ByVal value As BaseColumn)
                _Column = value
            End Set
        End Property

        Private _Column As BaseColumn

        ''' <summary>
        ''' Maps the column kind to a length: a StringColumn gives its GetSize, a ClobColumn gives
        ''' 0, a NumberColumn gives 100 and a UniqueIdentifierColumn gives 40. Nothing or any other
        ''' kind gives -1. AutoInitMaxLength applies only positive results.
        ''' </summary>
        Protected Shared Function CalculateMaxLength(ByVal column As BaseColumn) As Integer
            If IsNothing(column) Then Return -1
            If TypeOf column Is StringColumn Then
                Return CType(column, StringColumn).GetSize
            End If

            If TypeOf column Is ClobColumn Then
                Return 0
            End If

            If TypeOf column Is NumberColumn Then
                Return 100
            End If

            If TypeOf column Is UniqueIdentifierColumn Then
                Return 40
            End If
            Return -1
        End Function

        ''' <summary>
        ''' Returns exactly the same mapping as CalculateMaxLength for every column kind.
        ''' </summary>
        Protected Shared Function CalculatePreferredWidth(ByVal column As BaseColumn) As Integer
            If IsNothing(column) Then Return -1
            If TypeOf column Is StringColumn Then
                Return CType(column, StringColumn).GetSize
            End If

            If TypeOf column Is ClobColumn Then
                Return 0
            End If

            If TypeOf column Is NumberColumn Then
                Return 100
            End If

            If TypeOf column Is UniqueIdentifierColumn Then
                Return 40
            End If
            Return -1
        End Function


        ''' <summary>
        ''' When True, each successful load records the current value as the initial one, which
        ''' OnSavingData later compares against.
        ''' </summary>
        Private _ResetInitialValueOnLoad As Boolean = True
        <DefaultValueAttribute("True"), BindableAttribute(True), CategoryAttribute("Behavior")> _
        Public Property [ResetInitialValueOnLoad]() As Boolean
            Get
                Return _ResetInitialValueOnLoad
            End Get

            Set(ByVal Value As Boolean)
                _ResetInitialValueOnLoad = Value
            End Set
        End Property


        ''' <summary>
        ''' When True, OnSavingData cancels the save of an unchanged value into existing data. When
        ''' False and SaveData is True, values are parsed and formatted with the column's
        ''' DisplayFormat.
        ''' </summary>
        Private _OnlySaveIfChanged As Boolean = True
        <DefaultValueAttribute("True"), BindableAttribute(True), CategoryAttribute("Behavior")> _
        Public Property [OnlySaveIfChanged]() As Boolean
            Get
                Return _OnlySaveIfChanged
            End Get

            Set(ByVal Value As Boolean)
                _OnlySaveIfChanged = Value
            End Set
        End Property


        ''' <summary>
        ''' The container's handler runs before the LoadingData subscribers on the same args, so
        ''' subscribers can see and overwrite the container's Cancel.
        ''' </summary>
        Protected Overridable Sub OnLoadingData(ByVal e As System.ComponentModel.CancelEventArgs)
            Dim fieldContainer As IFieldValueComponentContainer = GetContainer()
            If Not IsNothing(fieldContainer) Then fieldContainer.LoadingDataEventHandler(Me, e)
            RaiseEvent LoadingData(Me, e)

        End Sub


        Protected Overridable Sub OnLoadedData(ByVal e As EventArgs)
            Dim fieldContainer As IFieldValueComponentContainer = GetContainer()
            If Not IsNothing(fieldContainer) Then fieldContainer.LoadedDataEventHandler(Me, e)
            RaiseEvent LoadedData(Me, e)

        End Sub

        ''' <summary>
        ''' After the container and the subscribers have run, the last check forces Cancel, and no
        ''' handler can undo it. For example, a field loaded as "abc" and still "abc" is skipped
        ''' when the container reports IsDataExists. For new data, where IsDataExists is False, it
        ''' is saved even though unchanged.
        ''' </summary>
        Protected Overridable Sub OnSavingData(ByVal e As System.ComponentModel.CancelEventArgs)
            Dim fieldContainer As IFieldValueComponentContainer = GetContainer()
            If Not IsNothing(fieldContainer) Then fieldContainer.SavingDataEventHandler(Me, e)
            RaiseEvent SavingData(Me, e)
            ' cancels saving data if data not changed when OnlySaveIfChanged = true
            If Me.OnlySaveIfChanged AndAlso DirectCast(Me, ITracksInitialValue).IsInitialValueCurrentValue AndAlso Not IsNothing(fieldContainer) AndAlso fieldContainer.IsDataExists Then
                e.Cancel = True
            End If

        End Sub


        Protected Overridable Sub OnSavedData(ByVal e As EventArgs)
            Dim fieldContainer As IFieldValueComponentContainer = GetContainer()
            If Not IsNothing(fieldContainer) Then fieldContainer.SavedDataEventHandler(Me, e)
            RaiseEvent SavedData(Me, e)


        End Sub

        ''' <summary>
        ''' MaxLength is set first, and the container then initializes the control. The initial
        ''' value is reset after that, so the recorded value is what the container put into Text. A
        ''' cancelled LoadingData skips all of these steps and LoadedData.
        ''' </summary>
        Public Sub OnLoadData()

            If Me.LoadData Then
                Dim args As New CancelEventArgs
                OnLoadingData(args)
                If Not args.Cancel Then

                    AutoInitMaxLength()

                    Dim fieldContainer As IFieldValueComponentContainer = GetContainer()
                    If Not IsNothing(fieldContainer) Then fieldContainer.InitializeFieldControl(Me)
                    If Me.ResetInitialValueOnLoad Then
                        DirectCast(Me, ITracksInitialValue).ResetInitialValue()
                    End If
                    OnLoadedData(EventArgs.Empty)
                End If
            End If

        End Sub


        ''' <summary>
        ''' The container performs the actual write. With no container, nothing is written, but
        ''' SavedData is still raised.
        ''' </summary>
        Public Sub UpdateData() Implements IDataUpdater.UpdateData
            If Me.SaveData Then
                Dim args As New CancelEventArgs
                OnSavingData(args)
                If Not args.Cancel Then

                    Dim fieldContainer As IFieldValueComponentContainer = GetContainer()
                    If Not IsNothing(fieldContainer) Then fieldContainer.UpdateData(Me)

                    OnSavedData(EventArgs.Empty)
                End If
            End If
        End Sub

        'If the MaxLength of the field is set, set this on the control
        Protected Sub AutoInitMaxLength()
            ' With no column, GetField returns Nothing and the size is -1. A ClobColumn gives 0.
            ' In both cases the guard leaves the existing MaxLength as it is.
            Dim size As Integer = CalculateMaxLength(GetField())
            If size > 0 Then MaxLength = size
        End Sub

        'This sets an appropriate Size on the control based on the type of the field
        Protected Sub AutoInitSize()
            ' Set the TextMode for text fields 
            Select Case Me.Column.ColumnType
                ' Reads the cached Column directly rather than calling GetField, so Column must
                ' already be set. Each width is 1.5 times MaxLength, capped per type. For example,
                ' an Email column with MaxLength 50 gives 1.5 × 30 = 45 columns. A MaxLength of 0
                ' gives 0 columns.
                Case BaseColumn.ColumnTypes.Email, BaseColumn.ColumnTypes.File
                    Me.TextMode = TextBoxMode.SingleLine
                    ' Columns is an Integer, so the Double product is rounded. With MaxLength 25
                    ' the product 37.5 becomes 38.
                    Me.Columns = 1.5 * Math.Min(MaxLength, 30)
                Case BaseColumn.ColumnTypes.Web_Url
                    Me.TextMode = TextBoxMode.SingleLine
                    Me.Columns = 1.5 * Math.Min(MaxLength, 40)
                Case BaseColumn.ColumnTypes.USA_State, BaseColumn.ColumnTypes.Country
                    Me.TextMode = TextBoxMode.SingleLine
                    Me.Columns = 1.5 * Math.Min(MaxLength, 20)
                Case BaseColumn.ColumnTypes.USA_Zip_Code
                    Me.TextMode = TextBoxMode.SingleLine
                    Me.Columns = 1.5 * Math.Min(MaxLength, 12)
                Case BaseColumn.ColumnTypes.Credit_Card_Date
                    Me.TextMode = TextBoxMode.SingleLine
                    Me.Columns = 1.5 * Math.Min(MaxLength, 10)
                Case BaseColumn.ColumnTypes.Percentage
                    Me.TextMode = TextBoxMode.SingleLine
                    Me.Columns = 1.5 * Math.Min(MaxLength, 10)
                Case BaseColumn.ColumnTypes.Credit_Card_Number
                    Me.TextMode = TextBoxMode.SingleLine
                    Me.Columns = 1.5 * Math.Min(MaxLength, 22)
                Case BaseColumn.ColumnTypes.Password
                    Me.TextMode = TextBoxMode.SingleLine
                    Me.Columns = 1.5 * Math.Min(MaxLength, 40)
                Case Else
                    If TypeOf Column Is StringColumn Then
                        ' Example: MaxLength 200 gives 1.5 × 40 = 60 columns. Since 200 > 60 the
                        ' box becomes multiline with Min(Ceiling(200/60), 6) = 4 rows. With
                        ' MaxLength 30 the width is 45, and 30 is not greater than 45, so it stays
                        ' single line.
                        Me.Columns = 1.5 * Math.Min(MaxLength, 40)
                        If (Me.MaxLength > Me.Columns) Then
                            Me.TextMode = TextBoxMode.MultiLine
                            Me.Rows = Math.Min(Math.Ceiling(Me.MaxLength / Me.Columns), 6)
                        Else
                            Me.TextMode = TextBoxMode.SingleLine
                        End If
                    ElseIf TypeOf Column Is ClobColumn Then
                        ' Large text columns get a fixed 60 × 6 multiline box whatever MaxLength
                        ' is.
                        Me.TextMode = TextBoxMode.MultiLine
                        Me.Columns = 60
                        Me.Rows = 6
                    ElseIf TypeOf Column Is NumberColumn Then
                        Me.TextMode = TextBoxMode.SingleLine
                        Me.Columns = 30
                    ElseIf TypeOf Column Is DateColumn Then
                        Me.TextMode = TextBoxMode.SingleLine
                        Me.Columns = 30
                    ElseIf TypeOf Column Is UniqueIdentifierColumn Then
                        Me.TextMode = TextBoxMode.SingleLine
                        Me.Columns = 60
                    Else
                        Me.TextMode = TextBoxMode.SingleLine
                        Me.Columns = 60
                    End If
            End Select
        End Sub

        Public Function GetContainer() As IFieldValueComponentContainer Implements IFieldValueComponent.GetContainer
            ' A Nothing result is not cached, so the lookup is retried on the next call.
            If IsNothing(Container) Then Container = MiscUtils.GetFieldValueComponentContainer(Me)
            Return Container
        End Function

        Public Overridable ReadOnly Property BindingHierarchyParent() As Control Implements IDataBoundComponent.BindingHierarchyParent
            Get
                ' The container is cast to Control. A missing container yields Nothing.
                Return CType(GetContainer, Control)
            End Get
        End Property

        Public Function GetField() As BaseColumn Implements IFieldSource.GetField
            ' The column comes from the container only when none is cached. With no container,
            ' Nothing is returned and the lookup is retried on the next call.
            If IsNothing(Column) Then
                Dim fieldContainer As IFieldValueComponentContainer = GetContainer()
                If Not IsNothing(fieldContainer) Then Column = fieldContainer.GetField(Me)
            End If
            Return Column
        End Function

        <Obsolete("This method will be removed from future versions. Use the GetFieldValue method instead.")> _
        Public Function GetValue() As String Implements IFieldValueComponent.GetValue
            Return Me.Text
        End Function

        <Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.")> _
        Public Sub SetValue(ByVal [value] As String) Implements IFieldValueComponent.SetValue
            Me.Text = value
        End Sub

        ''' <summary>
        ''' The format is chosen in order: a non-empty DataFormat first, then DisplayFormat when
        ''' SaveData is True and OnlySaveIfChanged is False, otherwise ToDisplayStringFormat. Any
        ''' exception, including one from a missing column or a parse failure, makes the function
        ''' return Nothing rather than throw.
        ''' </summary>
        Public Function GetFieldValue() As GalvaVik.Base.Data.ColumnValue Implements IFieldValueComponent.GetFieldValue
            Dim cv As GalvaVik.Base.Data.ColumnValue

            Try
                Dim val As String = Me.Text
                Dim col As BaseColumn = GetField()

                If Len(DataFormat) > 0 Then
                    cv = col.ParseValue(val, DataFormat)
                ElseIf SaveData AndAlso Not OnlySaveIfChanged Then
                    cv = col.ParseValue(val, col.DisplayFormat)
                Else
                    cv = col.ParseValue(val, col.ToDisplayStringFormat)
                End If

                Return cv
            Catch ex As System.Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Formats with the same priority as GetFieldValue, so the text round-trips with the parse
        ''' side. With no column it falls back to ToString.
        ''' </summary>
        Public Sub SetFieldValue(ByVal value As GalvaVik.Base.Data.ColumnValue) Implements IFieldValueComponent.SetFieldValue
            If IsNothing(value) Then
                Throw New ArgumentNullException("value")
            End If
            Dim col As BaseColumn = GetField()
            Dim val As String
            If IsNothing(col) Then
                val = value.ToString()
            ElseIf Len(DataFormat) > 0 Then
                val = col.FormatValue(value, DataFormat)
            ElseIf SaveData AndAlso Not OnlySaveIfChanged Then
                val = col.FormatValue(value, col.DisplayFormat)
            Else
                val = col.ToDisplayString(value)
            End If
            Me.Text = val
        End Sub

        ''' <summary>
        ''' Clearing both caches makes GetContainer and GetField find the current container and
        ''' column before the load cycle runs.
        ''' </summary>
        Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)
            ' Initialize the component in case the base's control property values change
            Container = Nothing
            Column = Nothing
            MyBase.OnDataBinding(e)
            OnLoadData()
        End Sub

        ''' <summary>
        ''' Restores the fields from the same keys SaveViewState writes, so the two methods must
        ''' stay in step. A missing key gives Nothing, which CType turns into False for the Boolean
        ''' settings.
        ''' </summary>
        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            MyBase.LoadViewState(savedState)

            _Field = CType(ViewState("Field"), String)
            _DataFormat = CType(ViewState("DataFormat"), String)
            _ResetInitialValueOnLoad = CType(ViewState("ResetInitialValueOnLoad"), Boolean)
            _OnlySaveIfChanged = CType(ViewState("OnlySaveIfChanged"), Boolean)
            _LoadData = CType(ViewState("LoadData"), Boolean)
            _SaveData = CType(ViewState("SaveData"), Boolean)
        End Sub

        ''' <summary>
        ''' The entries are written before the base call so that they are included in the state the
        ''' base returns.
        ''' </summary>
        Protected Overrides Function SaveViewState() As Object

            ViewState("Field") = _Field
            ViewState("DataFormat") = _DataFormat
            ViewState("ResetInitialValueOnLoad") = _ResetInitialValueOnLoad
            ViewState("OnlySaveIfChanged") = _OnlySaveIfChanged
            ViewState("LoadData") = _LoadData
            ViewState("SaveData") = _SaveData

            Return MyBase.SaveViewState()
        End Function

    End Class

End Namespace
