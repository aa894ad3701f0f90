' A base web control that links a search source to a filterable component through application
' events. Each incoming event first sets the event source as the current filterable, or clears it
' if the source is not one. Depending on the event type, it then raises its own FilterData event,
' loads filter values into the UI, or saves the UI values back. Loading and saving each run a
' cancellable Pre event, an overridable helper that subclasses fill in, and a Post event. Changing
' the current filterable raises a cancellable Changing event and then a Changed event, and
' AutoLoadData and Consumers are kept in view state across postbacks.
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.ComponentModel
Imports BaseClasses.Utils
Imports BaseClasses.Data
Imports BaseClasses.Web.UI.WebControls
Imports BaseClasses.Web.UI.ViewState.ViewStateUtils

Namespace BaseClasses.Web.UI.WebControls
<ToolboxData("<{0}:BaseFilterControl runat=server></{0}:BaseFilterControl>")> _
Public MustInherit Class BaseFilterControl
    Inherits System.Web.UI.WebControls.WebControl
    Implements BaseClasses.IFilterComponent, BaseClasses.IEventProducer, BaseClasses.IEventConsumer, BaseClasses.ILoadsData


    Public Delegate Sub CurrentFilterableChangedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Delegate Sub CurrentFilterableChangingEventHandler(ByVal sender As Object, ByVal e As CancelEventArgs)

#Region "IEventProducer Implementation"

#Region "ApplicationEvent Pattern Implementation"

    Public Event ApplicationEvent(ByVal args As BaseClasses.ApplicationEventArgs) Implements BaseClasses.IEventProducer.ApplicationEvent

    ''' <summary>
    ''' Handlers receive the event with its original source. The source is then swapped for its
    ''' parent when that parent is a UserControl, and the result goes to the page's
    ''' RedirectAfterEvent. The CType casts require the source to be a Control and the page to be a
    ''' BasePage, or they throw.
    ''' </summary>
    Private Sub RaiseApplicationEvent(ByVal args As BaseClasses.ApplicationEventArgs)
        RaiseEvent ApplicationEvent(args)
        If TypeOf (CType(args.EventSource, Control)).Parent Is UserControl Then
            args.EventSource = CType(CType(args.EventSource, Control).Parent, Control)
        End If
        CType(Me.Page, BaseClasses.Web.UI.BasePage).RedirectAfterEvent(args)
    End Sub

#End Region

#Region "RegisterEventConsumers Pattern Implementation"

    Protected Sub RegisterEventConsumers()
        MiscUtils.RegisterEventConsumers(Me, Me.Consumers, False)
    End Sub

    ''' <summary>
    ''' Explicit interface member that forwards to the protected method, so callers holding the
    ''' interface and subclasses run the same registration.
    ''' </summary>
    Private Sub IEventProducer_RegisterEventConsumers() Implements BaseClasses.IEventProducer.RegisterEventConsumers
        RegisterEventConsumers()
    End Sub

#End Region

    ''' <summary>
    ''' The auto-property's backing field _Consumers is what SaveViewState and LoadViewState
    ''' persist.
    ''' </summary>
    <Category("Behavior"), Bindable(True), DefaultValue("")> Public Property Consumers() As String Implements BaseClasses.IEventProducer.Consumers

#End Region

#Region "IEventConsumer Pattern Implementation"

    Public Sub OnApplicationEvent(ByVal args As BaseClasses.ApplicationEventArgs) Implements BaseClasses.IEventConsumer.OnApplicationEvent

        Try

            ' Every event resets the current filterable, including to Nothing when the source is
            ' not an IFilterable. The assignment goes through ChangeCurrentFilterable, so a
            ' Changing handler can veto it.
            Dim filterableAsserted As BaseClasses.IFilterable = Nothing
            If TypeOf args.EventSource Is BaseClasses.IFilterable Then
                filterableAsserted = CType(args.EventSource, BaseClasses.IFilterable)
            End If

            Me.CurrentFilterable = filterableAsserted

            Select Case args.EventType
                Case BaseClasses.ApplicationEventArgs.EventTypes.Search
                    ' The control re-raises the event as FilterData with itself as source and the
                    ' original args attached. RaiseApplicationEvent may then report its parent
                    ' user control as the source.
                    Me.RaiseApplicationEvent(New BaseClasses.ApplicationEventArgs(Me, BaseClasses.ApplicationEventArgs.EventTypes.FilterData, Nothing, args))
                Case BaseClasses.ApplicationEventArgs.EventTypes.ResetData
                    'Nothing to do here.
                Case BaseClasses.ApplicationEventArgs.EventTypes.DataChanged
                    'Retrieve filter data from the Search form/control
                    Me.OnLoadData()
                ' ResetFilters has no handling, just like ResetData above it.
                Case BaseClasses.ApplicationEventArgs.EventTypes.ResetFilters
                Case BaseClasses.ApplicationEventArgs.EventTypes.DataReaderCreated
                    'Store visible filter data to the active filter
                    Me.OnSaveData()
            End Select

        Catch ex As System.Exception
            ' Any exception is logged as a warning and swallowed, so event dispatch continues. In
            ' the message, {0} is a CrLf line break.
            Dim msg As String = String.Format("Unexpected exception in {1}.{0}Page: {2}.{0}URL: {3}.{0}Event: {4}.{0}Details:{0}{5}", ControlChars.CrLf, "BaseFilterControl.OnApplicationEvent", Me.Page.Request.CurrentExecutionFilePath, Me.Page.Request.Url, args, ex.ToString)
            Utils.MiscUtils.LogApplicationEvent(msg, EventLogEntryType.Warning)
        End Try

    End Sub

#End Region

#Region "ILoadsData Pattern Implementation"

    Public Event PreSetUIData(ByVal sender As Object, ByVal e As CancelEventArgs) Implements BaseClasses.ILoadsData.PreSetUIData
    Public Event PostSetUIData(ByVal sender As Object, ByVal e As EventArgs) Implements BaseClasses.ILoadsData.PostSetUIData

    Protected Overridable Sub OnPreSetUIData(ByVal e As CancelEventArgs)
        RaiseEvent PreSetUIData(Me, e)
    End Sub

    Protected Overridable Sub OnPostSetUIData(ByVal e As EventArgs)
        RaiseEvent PostSetUIData(Me, e)
    End Sub

    ''' <summary>
    ''' If no filterable is set, nothing happens and no events are raised. A Pre handler that sets
    ''' Cancel also skips both the helper and the Post event.
    ''' </summary>
    Public Sub OnLoadData()
        Dim filterable As BaseClasses.IFilterable = Me.CurrentFilterable
        If IsNothing(filterable) Then
            Return
        End If

        Dim args As New CancelEventArgs
        Me.OnPreSetUIData(args)
        If args.Cancel Then
            Return
        End If

        Me.OnLoadData_Helper()

        Me.OnPostSetUIData(EventArgs.Empty)

    End Sub

    ''' <summary>
    ''' Does nothing here; subclasses override it to copy filter values into their controls.
    ''' </summary>
    Protected Overridable Sub OnLoadData_Helper()
    End Sub

    Public Event PreGetUIData(ByVal sender As Object, ByVal e As CancelEventArgs) Implements BaseClasses.ILoadsData.PreGetUIData
    Public Event PostGetUIData(ByVal sender As Object, ByVal e As EventArgs) Implements BaseClasses.ILoadsData.PostGetUIData

    Protected Overridable Sub OnPreGetUIData(ByVal e As CancelEventArgs)
        RaiseEvent PreGetUIData(Me, e)
    End Sub

    Protected Overridable Sub OnPostGetUIData(ByVal e As EventArgs)
        RaiseEvent PostGetUIData(Me, e)
    End Sub

    ''' <summary>
    ''' Mirrors OnLoadData in the other direction: an empty filterable or a cancelled Pre event
    ''' skips the helper and the Post event.
    ''' </summary>
    Public Sub OnSaveData()
        Dim filterable As BaseClasses.IFilterable = Me.CurrentFilterable
        If IsNothing(filterable) Then
            Return
        End If

        Dim args As New CancelEventArgs
        Me.OnPreGetUIData(args)
        If args.Cancel Then
            Return
        End If

        Me.OnSaveData_Helper()

        Me.OnPostGetUIData(EventArgs.Empty)

    End Sub

    ''' <summary>
    ''' Does nothing here; subclasses override it to copy UI values into the filter.
    ''' </summary>
    Protected Overridable Sub OnSaveData_Helper()
    End Sub

#End Region

    Public Event CurrentFilterableChanging As CurrentFilterableChangingEventHandler
    Public Event CurrentFilterableChanged As CurrentFilterableChangedEventHandler

    Protected Overridable Sub OnCurrentFilterableChanging(ByVal e As CancelEventArgs)
        RaiseEvent CurrentFilterableChanging(Me, e)
    End Sub

    Protected Overridable Sub OnCurrentFilterableChanged(ByVal e As EventArgs)
        RaiseEvent CurrentFilterableChanged(Me, e)
    End Sub


    ''' <summary>
    ''' Uses reference identity. Assigning the instance already held, or Nothing when nothing is
    ''' held, returns early without raising either event.
    ''' </summary>
    Protected Overridable Sub ChangeCurrentFilterable(ByVal filterable As BaseClasses.IFilterable)

        If IsNothing(_CurrentFilterable) AndAlso IsNothing(filterable) Then
            Exit Sub
        End If

        If _CurrentFilterable Is filterable Then
            Exit Sub
        End If

        'Notifies of changing filterable and enables the custom logic to cancel the operation.
        Dim cancelArgs As New CancelEventArgs
        Me.OnCurrentFilterableChanging(cancelArgs)

        If cancelArgs.Cancel = True Then
            Exit Sub
        End If

        'Sets the new filterable field.
        Me.SetCurrentFilterableField(filterable)

        'Notifies that the filterable has been changed.
        Me.OnCurrentFilterableChanged(EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The getter reads _CurrentFilterable directly, so an override that skips this assignment
    ''' leaves the reported filterable unchanged.
    ''' </summary>
    Protected Overridable Sub SetCurrentFilterableField(ByVal filterable As BaseClasses.IFilterable)
        _CurrentFilterable = filterable
    End Sub

#Region "IFilterComponent Pattern Implementation"

    Public Overridable Sub Filter(ByVal fc As BaseClasses.IFilterable, ByVal args As BaseClasses.ApplicationEventArgs) Implements BaseClasses.IFilterComponent.Filter
        ' The lock makes calls on the same instance run one at a time; any exception from the save
        ' is passed on to the caller.
        SyncLock Me
            Try
                ' If a Changing handler cancels the switch, the save below runs against the
                ' previously held filterable.
                Me.CurrentFilterable = fc
                Me.OnSaveData()
            Catch ex As Exception
                Throw
            End Try
        End SyncLock
    End Sub

    Public Overridable Property CurrentFilterable() As BaseClasses.IFilterable
        Get
            Return _CurrentFilterable
        End Get
        Set(ByVal value As BaseClasses.IFilterable)
            Me.ChangeCurrentFilterable(value)
        End Set
    End Property
    Private _CurrentFilterable As BaseClasses.IFilterable

#End Region

    ''' <summary>
    ''' Defaults to True; when True, data binding also triggers OnLoadData.
    ''' </summary>
    <Bindable(True)> <Category("Behavior")> <DefaultValue("True")> Property AutoLoadData() As Boolean
        Get
            Return _AutoLoadData
        End Get
        Set(ByVal Value As Boolean)
            _AutoLoadData = Value
        End Set
    End Property
    Private _AutoLoadData As Boolean = True

    Public ReadOnly Property HtmlAttributes() As BaseClasses.Web.UI.AttributeCollectionWrapper
        Get
            ' The wrapper over Attributes is created on first access and then reused for the life
            ' of the control.
            If IsNothing(_HtmlAttributes) Then
                _HtmlAttributes = New BaseClasses.Web.UI.AttributeCollectionWrapper(Me.Attributes)
            End If
            Return _HtmlAttributes
        End Get
    End Property
    Private _HtmlAttributes As BaseClasses.Web.UI.AttributeCollectionWrapper

    Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)
        MyBase.OnDataBinding(e)
        ' Base data binding runs first, so children are bound before the filter values are loaded.
        If Me.AutoLoadData Then
            Me.OnLoadData()
        End If
    End Sub

    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        MyBase.LoadViewState(savedState)
        ' The defaults True and Nothing match those passed in SaveViewState, so a missing entry
        ' yields the same value as the field's initial state.
        Me._AutoLoadData = GetBoolean(ViewState, "AutoLoadData", True)
        Me._Consumers = GetString(ViewState, "Consumers", Nothing)
    End Sub

    Protected Overrides Function SaveViewState() As Object
        ' Values must be written into ViewState before the base SaveViewState call, or they would
        ' not be included in the state it returns.
        SaveItem(ViewState, "AutoLoadData", Me._AutoLoadData, True)
        SaveItem(ViewState, "Consumers", Me._Consumers, Nothing)
        Return MyBase.SaveViewState()
    End Function

End Class
End Namespace
