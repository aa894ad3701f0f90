' An abstract web control that keeps a filter object in step with whichever filterable data
' component last sent it work. Events arrive through OnGalvaVikEvent or Filter, which cache that
' component, drop any cached filter and then either find the filter in the component's data reader
' by a key built from the parent's UniqueID and FilterKey, or ask the derived class to create or
' update it. Data binding makes sure a filter exists, then has the derived class refresh a display
' control found by ID in the parent. DisplayControl and FilterKey are written to view state; the
' cached component, filter and display control are kept only in fields.
Option Strict On
Option Explicit On 

Imports System
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports GalvaVik.Base.Web.UI
Imports GalvaVik.Base.Security
Imports GalvaVik.Base.Utils

Imports GalvaVik.Base.Data


Namespace GalvaVik.Base.Web.UI.WebControls

    ''' <summary>
    ''' Derived classes supply CreateFilter, UpdateFilter and UpdateDisplayControl; this base class
    ''' decides when each is called.
    ''' </summary>
    <ToolboxDataAttribute("<{0}:BaseFilterControl runat=server></{0}:BaseFilterControl>")> Public MustInherit Class BaseFilterControl
        Inherits System.Web.UI.WebControls.WebControl
        Implements IEventConsumer, IEventProducer, IFilterComponent

        Public Event GalvaVikEvent As IEventProducer.GalvaVikEventEventHandler Implements IEventProducer.GalvaVikEvent

        ''' <summary>
        ''' RaiseGalvaVikEvent is the only place in this class that raises GalvaVikEvent.
        ''' </summary>
        Private Sub RaiseGalvaVikEvent(ByVal args As GalvaVikEventArgs)
            RaiseEvent GalvaVikEvent(args)
            ' The page must be a BasePage, or this cast throws. The redirect runs only after every
            ' handler of GalvaVikEvent has returned.
            CType(Me.Page, BasePage).RedirectAfterEvent(args)
        End Sub

        Public Sub OnGalvaVikEvent(ByVal args As GalvaVikEventArgs) Implements IEventConsumer.OnGalvaVikEvent
            Try

                ' Event types not listed below fall through the Select with no action.
                Select Case args.EventType
                    'these relevent events will repopulate data and then
                    '  chain the event
                    Case GalvaVikEventArgs.EventTypes.Search
                        'fire a filter event and then chain the event
                        RaiseGalvaVikEvent(New GalvaVikEventArgs(Me, _
                            GalvaVikEventArgs.EventTypes.FilterData, Nothing, args))

                    ' The sender becomes the current filterable, which also clears the cached
                    ' filter. DataBind then finds or creates the filter and refreshes the display
                    ' control through OnDataBinding.
                    Case GalvaVikEventArgs.EventTypes.DataChanged
                        ' If EventSource does not implement IFilterable, the cast throws and the
                        ' Catch below logs it.
                        SetCurrentFilterable(CType(args.EventSource, IFilterable))
                        Me.DataBind()

                    ' These types are matched on purpose so that they take no action, the same as
                    ' any unlisted type.
                    Case GalvaVikEventArgs.EventTypes.DeleteRecord, _
                        GalvaVikEventArgs.EventTypes.ExportData, _
                        GalvaVikEventArgs.EventTypes.FilterData, _
                        GalvaVikEventArgs.EventTypes.LogOut, _
                        GalvaVikEventArgs.EventTypes.Redirect, _
                        GalvaVikEventArgs.EventTypes.ResetData, _
                        GalvaVikEventArgs.EventTypes.ResetFilters

                    Case GalvaVikEventArgs.EventTypes.DataReaderCreated
                        'this handles when a sort or page event occurs on a control that is
                        'bound to the filter.  The filter must restore itself to its previous
                        'state.
                        SetCurrentFilterable(CType(args.EventSource, IFilterable))

                        'if the filter can not be found (maybe because we are on a new page) then
                        'we must go ahead and create it.
                        If IsNothing(Me.GetFilter(True)) Then
                            Me.CreateFilter()
                        End If

                End Select


            Catch ex As Exception

                ' In the format string, {0} is a newline, {1} the method name, {2} and {3} the
                ' executing path and URL, {4} the event args and {5} the exception text.
                Dim strMsg As String = String.Format("Unexpected exception in {1}.{0}" _
                    & "Page: {2}.{0}" _
                    & "URL: {3}.{0}" _
                    & "Event: {4}.{0}" _
                    & "Details:{0}{5}", _
                    ControlChars.NewLine, "BaseFilterControl.OnGalvaVikEvent" _
                    , Me.Page.Request.CurrentExecutionFilePath, Me.Page.Request.Url, args, ex.ToString)

                ' The exception is logged as a warning and not rethrown, so the caller of
                ' OnGalvaVikEvent never sees it.
                MiscUtils.LogGalvaVikEvent(strMsg, EventLogEntryType.Warning)
            End Try
        End Sub

        Public Sub Filter(ByVal fc As IFilterable, _
            ByVal args As GalvaVikEventArgs) Implements IFilterComponent.Filter

            ' Locking on the instance serialises concurrent Filter calls on the same control, so
            ' the set-then-create-or-update sequence is not interleaved.
            SyncLock Me

                Try

                    'set fc as the currently sending filterable component object
                    SetCurrentFilterable(fc)

                    ' Because SetCurrentFilterable has just cleared the cache, this lookup always
                    ' goes to the new component's data reader.
                    If IsNothing(Me.GetFilter(True)) Then
                        Me.CreateFilter()
                    Else
                        Me.UpdateFilter()
                    End If

                Catch ex As Exception
                    ' The failure is rethrown with this control's UniqueID and the original
                    ' exception kept as the inner exception.
                    Throw New Exception( _
                        String.Concat("Unable to create or update the filter object for filter """, Me.UniqueID, """."), _
                        ex)
                End Try

            End SyncLock

        End Sub

        Public ReadOnly Property HtmlAttributes() As AttributeCollectionWrapper
            Get

                ' The wrapper is created on first access and reused afterwards, always over this
                ' control's Attributes collection.
                If IsNothing(_HtmlAttributes) Then
                    _HtmlAttributes = New AttributeCollectionWrapper(Me.Attributes)
                End If

                Return _HtmlAttributes

            End Get
        End Property

        Private _HtmlAttributes As AttributeCollectionWrapper

        <Category("Behavior"), _
            Bindable(True)> _
                    Public Property DisplayControl() As String
            Get
                Return _DisplayControl
            End Get
            Set(ByVal Value As String)
                _DisplayControl = Value
                ' Clearing the cached control makes the next GetDisplayControl(True) look it up
                ' again under the new ID.
                Me.SetDisplayControl(Nothing)
            End Set
        End Property
        Private _DisplayControl As String

        <Category("Behavior"), _
            Bindable(True)> _
                    Public Property FilterKey() As String
            Get
                'if the filter key has not been set, then default the filter
                'key to the control's ID
                If IsNothing(_FilterKey) Then Return Me.ID
                Return _FilterKey
            End Get
            Set(ByVal Value As String)
                _FilterKey = Value
            End Set
        End Property
        Private _FilterKey As String

        ''' <summary>
        ''' With bFindIfNothing False, only the cache is returned. With True, an empty cache
        ''' triggers a lookup by ID, and a lookup that finds nothing is retried on every later call.
        ''' </summary>
        Protected Function GetDisplayControl(ByVal bFindIfNothing As Boolean) As System.Web.UI.Control
            'if the display control has not been specified then try to find the display control
            If bFindIfNothing AndAlso IsNothing(_CachedDisplayControl) Then
                SetDisplayControl(Me.FindDisplayControl)
            End If

            Return _CachedDisplayControl
        End Function
        Private _CachedDisplayControl As System.Web.UI.Control

        Protected Overridable Sub SetDisplayControl(ByVal c As System.Web.UI.Control)
            _CachedDisplayControl = c
        End Sub

        Protected Function FindDisplayControl() As System.Web.UI.Control

            ' Len of Nothing is 0, so an unset DisplayControl returns Nothing without searching.
            If Len(Me.DisplayControl) > 0 Then
                ' The search runs from the parent, so the display control is expected to sit
                ' within the parent's naming container.
                Return Me.Parent.FindControl(Me.DisplayControl)
            Else
                Return Nothing
            End If
        End Function

        Protected Function GetFilter(ByVal bFindIfNothing As Boolean) As BaseFilter

            ' A lookup only happens when a filterable component is current. Any exception leaves
            ' the cache at Nothing.
            If bFindIfNothing AndAlso IsNothing(_CachedDataReaderFilter) AndAlso _
                Not IsNothing(Me.GetCurrentFilterable) Then
                Try
                    Me.SetFilter(FindFilter)
                Catch ex As Exception
                End Try
            End If

            Return _CachedDataReaderFilter

        End Function

        Private Sub SetFilter(ByVal f As BaseFilter)
            _CachedDataReaderFilter = f
        End Sub

        Private Function FindFilter() As BaseFilter

            If Not IsNothing(Me.GetCurrentFilterable) Then
                Try
                    ' This walks from the component to its data reader, that reader's filter, and
                    ' the filter stored under this control's key. A failure anywhere in the chain
                    ' yields Nothing.
                    Return Me.GetCurrentFilterable.GetDataReader.GetFilter.GetFilter(Me.CreateFilterKey)
                Catch ex As Exception
                End Try
            End If

            Return Nothing
        End Function
        Private _CachedDataReaderFilter As BaseFilter

        Protected Function GetCurrentFilterable() As IFilterable
            Return _CachedFilterableComponent
        End Function

        Private Sub SetCurrentFilterable(ByVal filterable As IFilterable)
            _CachedFilterableComponent = filterable
            ' A filter cached for the previous component must not be reused, so it is dropped
            ' whenever the component changes.
            Me.SetFilter(Nothing)
        End Sub
        Private _CachedFilterableComponent As IFilterable

        Protected Overridable Function CreateFilterKey() As String
            ' For example, a parent UniqueID of "ctl00" and a FilterKey of "Name" give the key
            ' "ctl00Name". FilterKey falls back to the control's ID when it is unset.
            Return Me.Parent.UniqueID & Me.FilterKey
        End Function

        Protected Sub DisplayControlDropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
            ' The cast throws if the sender is not a DropDownList. Without AutoPostBack, the
            ' change is ignored here.
            If CType(sender, DropDownList).AutoPostBack Then

                OnGalvaVikEvent(New GalvaVikEventArgs(sender, GalvaVikEventArgs.EventTypes.Search, Nothing, e))

            End If
        End Sub

        Protected Sub DisplayControlTextBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
            If CType(sender, TextBox).AutoPostBack Then

                ' A text change with AutoPostBack is handled exactly like a dropdown change: as a
                ' Search.
                OnGalvaVikEvent(New GalvaVikEventArgs(sender, GalvaVikEventArgs.EventTypes.Search, Nothing, e))

            End If
        End Sub

        Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
            MyBase.OnDataBinding(e)

            'if the filter has not been found, then (re)create the filter.
            If IsNothing(Me.GetFilter(True)) Then
                Try
                    CreateFilter()
                Catch ex As Exception
                    Throw New Exception( _
                        String.Concat("Unable to create the filter object for filter """, Me.UniqueID, """."), _
                        ex)
                End Try
            End If

            Try
                UpdateDisplayControl()
            Catch ex As Exception
                Throw New Exception( _
                    String.Concat("Unable to update the display control for filter """ _
                    , Me.UniqueID, """.") _
                    , ex)
            End Try
        End Sub
        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            MyBase.LoadViewState(savedState)

            'add the display control to the filter information
            _DisplayControl = CType(ViewState("DisplayControl"), String)
            _FilterKey = CType(ViewState("FilterKey"), String)
        End Sub

        Protected Overrides Function SaveViewState() As Object
            ' Both values are written to ViewState before the base call, so they are part of the
            ' state it returns.
            ViewState("DisplayControl") = _DisplayControl
            ViewState("FilterKey") = _FilterKey
            Return MyBase.SaveViewState()
        End Function
        ''' <summary>
        ''' Called when no filter can be found for the current key.
        ''' </summary>
        Protected MustOverride Sub CreateFilter()
        ''' <summary>
        ''' Called from Filter when a filter for the current key already exists.
        ''' </summary>
        Protected MustOverride Sub UpdateFilter()
        ''' <summary>
        ''' Called during data binding after the filter is ensured.
        ''' </summary>
        Protected MustOverride Sub UpdateDisplayControl()
    End Class
End Namespace
