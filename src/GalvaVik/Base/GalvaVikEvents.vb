Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel

Imports GalvaVik.Base.Utility
Imports GalvaVik.Base.Web.UI.WebControls
Imports GalvaVik.Base.Web.UI

Namespace GalvaVik.Base


#Region "GalvaVikEventArgs Class"
''' <summary>
'''   GalvaVikEventArgs class - provides additional information needed by
'''   GalvaVik event handlers.  By default, this class is used by events
'''   of components that are children of RecordComponentContainerBase
'''   and TableComponentContainerBase.
''' </summary>
<Serializable()> _
Public Class GalvaVikEventArgs
  Inherits EventArgs

#Region "Private Member Attributes"
  ''' <summary>
  ''' The class is Serializable, so serializing an instance fails if EventSource, InnerEventSource,
  ''' InnerEventArgs or EventData holds a non-serializable object.
  ''' </summary>
  Private _EventSource As Object

  ''' <summary>
  ''' EventSource, EventType, InnerEventSource and InnerEventArgs are fixed at construction, and
  ''' their properties have no setters.
  ''' </summary>
  Private _EventType As EventTypes
  Private _InnerEventSource As Object

  Private _InnerEventArgs As EventArgs

  Private _CustomEventName As String

  Private _EventArgument As String
  ''' <summary>
  ''' Starts False, and consumers set it to mark the event as handled. Nothing in this class reads
  ''' it.
  ''' </summary>
  Private _IsConsumed As Boolean = False
#End Region

#Region "Public Static Member Functions"
  ''' <summary>
  ''' Maps an event name to EventTypes, ignoring case. A null, empty or unknown name throws
  ''' ArgumentException when bThrowOnError is True and gives Custom otherwise.
  ''' </summary>
  Public Shared Function ToEventType(ByVal s As String, ByVal bThrowOnError As Boolean) As EventTypes
    Try
      ' Enum.Parse also accepts numeric strings, so "4" maps to DeleteRecord rather than to
      ' Custom.
      Return CType([Enum].Parse(GetType(EventTypes), s, True), EventTypes)
    Catch e As Exception
      If bThrowOnError Then
        ' The original parse exception is kept as the InnerException.
        Throw New ArgumentException(Global.GalvaVik.Base.Resources.RU.GetErrMsg_InvalidEnumValueString(GetType(EventTypes)), "s", e)
      End If
      ' Callers that pass False rely on this fallback. The string constructor then keeps the raw
      ' name in CustomEventName.
      Return EventTypes.Custom
    End Try
  End Function

  ''' <summary>
  ''' Each call adds one more handler, so registering the same pair twice makes the consumer run
  ''' twice per event.
  ''' </summary>
  Public Shared Sub RegisterEventConsumer(ByVal consumer As IEventConsumer, ByVal producer As IEventProducer, ByVal bAlsoRegisterProducerAsConsumer As Boolean)
    AddHandler producer.GalvaVikEvent, AddressOf consumer.OnGalvaVikEvent

    ' The reverse link is added only when both objects implement both interfaces. Otherwise it is
    ' skipped without an error.
    If bAlsoRegisterProducerAsConsumer AndAlso TypeOf producer Is IEventConsumer AndAlso TypeOf consumer Is IEventProducer Then
      AddHandler CType(consumer, IEventProducer).GalvaVikEvent, AddressOf CType(producer, IEventConsumer).OnGalvaVikEvent
    End If
  End Sub
#End Region

#Region "Public Member Properties"
  ''' <summary>
  '''   Return the source (usually a RecordComponentContainerBase or
  '''   TableComponentContainerBase) of this GalvaVikEvent
  ''' </summary>
  Public ReadOnly Property EventSource() As Object
    Get
      Return _EventSource
    End Get
  End Property

  ''' <summary>
  '''   Return type of this GalvaVikEvent
  ''' </summary>
  Public ReadOnly Property EventType() As EventTypes
    Get
      Return _EventType
    End Get
  End Property

  ''' <summary>
  '''   Return the inner source (usually a control/command button) of
  '''   this GalvaVikEvent 
  ''' </summary>
  Public ReadOnly Property InnerEventSource() As Object
    Get
      Return _InnerEventSource
    End Get
  End Property

  ''' <summary>
  '''   Return arguments, if any, provided with the original event.
  ''' </summary>
  Public ReadOnly Property InnerEventArgs() As EventArgs
    Get
      Return _InnerEventArgs
    End Get
  End Property

  ''' <summary>
  '''   When EventType is Custom, return the name/description of the event
  ''' </summary>
  Public Property CustomEventName() As String
    Get
      Return _CustomEventName
    End Get
    Set(ByVal Value As String)
      _CustomEventName = Value
    End Set
  End Property

  ''' <summary>
  '''   Return the GalvaVik event argument.  This is usually the
  '''   record id.
  ''' </summary>
  Public Property EventArgument() As String
    Get
      Return _EventArgument
    End Get
    Set(ByVal Value As String)
      _EventArgument = Value
    End Set
  End Property

  ''' <summary>
  '''   True if this event has been consumed, False otherwise.
  ''' </summary>
  Public Property IsConsumed() As Boolean
    Get
      Return _IsConsumed
    End Get
    Set(ByVal Value As Boolean)
      _IsConsumed = Value
    End Set
  End Property

  Private _RedirectUrl As String
  ''' <summary>
  '''   Gets and sets the URL to redirect to when the current page processing is
  '''   complete
  ''' </summary>
  Public Property RedirectUrl() As String
    Get
      Return _RedirectUrl
    End Get
    Set(ByVal Value As String)
      _RedirectUrl = Value
    End Set
  End Property

  Private _RedirectArgument As String
  ''' <summary>
  '''   Gets and sets the custom argument to be passed (usually by way of a session state) along to
  '''   the RedirectUrl
  ''' </summary>
  Public Property RedirectArgument() As String
    Get
      Return _RedirectArgument
    End Get
    Set(ByVal Value As String)
      _RedirectArgument = Value
    End Set
  End Property

  Private _EventData As Object
  ''' <summary>
  '''   Gets and sets the custom data to be passed (usually by way of a session state) along to
  '''   the RedirectUrl or Custom Event handler
  ''' </summary>
  Public Property EventData() As Object
    Get
      Return _EventData
    End Get
    Set(ByVal Value As Object)
      _EventData = Value
    End Set
  End Property

#End Region

#Region "Public Methods"
  ''' <summary>
  ''' No argument is checked, so a Nothing source or Nothing inner args is stored as given.
  ''' </summary>
  Public Sub New(ByVal eSource As Object, ByVal eType As EventTypes, ByVal eInnerEventSource As Object, ByVal eInnerEventArgs As EventArgs)
    _EventSource = eSource
    _EventType = eType
    _InnerEventSource = eInnerEventSource
    _InnerEventArgs = eInnerEventArgs
  End Sub

  ''' <summary>
  ''' An unknown name becomes Custom and is kept in CustomEventName, while a recognised name leaves
  ''' CustomEventName as Nothing. Passing "Custom" itself gives Custom with CustomEventName
  ''' "Custom".
  ''' </summary>
  Public Sub New(ByVal eSource As Object, ByVal eType As String, ByVal eInnerEventSource As Object, ByVal eInnerEventArgs As EventArgs)
    Me.New(eSource, ToEventType(eType, False), eInnerEventSource, eInnerEventArgs)

    If EventType = EventTypes.Custom Then
      CustomEventName = eType
    End If
  End Sub

  ''' <summary>
  ''' This overload does not set RedirectArgument, so it stays Nothing.
  ''' </summary>
  Public Sub New(ByVal eSource As Object, ByVal eType As String, ByVal eInnerEventSource As Object, ByVal eInnerEventArgs As EventArgs, _
      ByVal eArgument As String, ByVal eRedirectUrl As String, ByVal eData As Object)
    Me.New(eSource, eType, eInnerEventSource, eInnerEventArgs)
    EventArgument = eArgument
    RedirectUrl = eRedirectUrl
    EventData = eData
  End Sub

  Public Overrides Function ToString() As String
    ' Nothing values format as empty text, for example <GalvaVikEventArgs type=Search args=12 url=
    ' urlargs= />. EventSource, CustomEventName and EventData are not included.
    Return String.Format("<GalvaVikEventArgs type={0} args={1} url={2} urlargs={3} />", Me.EventType, Me.EventArgument, Me.RedirectUrl, Me.RedirectArgument)
  End Function
#End Region

#Region "Public Enums"
  ''' <summary>
  '''   Enum with all the known GalvaVik EventTypes
  ''' </summary>
  <Serializable()> _
  Public Enum EventTypes
    ''' <summary>
    '''   Custom event type.  Use this if this GalvaVikEvent doesn't 
    '''   correspond with any of the other pre-defined EventTypes.
    '''   When this is set, the name of this event is stored in
    '''   CustomEventName.
    ''' </summary>
    [Custom]

    ''' <summary>
    ''' Fired by the container when a record is added
    ''' </summary>
    AddRecord
    ''' <summary>
    ''' Fired by the container when data is changed, and in turn
    ''' fires events on all components
    ''' </summary>
    DataChanged
    ''' <summary>
    ''' Fired by the container when the underlying table data reader
    ''' is created/changed
    ''' </summary>
    DataReaderCreated
    ''' <summary>
    ''' Fired by the container when a record is deleted
    ''' </summary>
    DeleteRecord
    ''' <summary>
    ''' Fired by the container when data is requested to be exported
    ''' </summary>
    ExportData
    ''' <summary>
    ''' Fired by the FilterComponent when data is filtered
    ''' </summary>
    FilterData
    ''' <summary>
    ''' Fired by LoginComponent when the user is logged out
    ''' </summary>
    LogOut
    ''' <summary>
    ''' Fired by some controls that may cause a PostBackRedirectEvent.
    ''' The event argument is the RedirectUrl
    ''' </summary>
    Redirect
    ''' <summary>
    ''' Fired by the container when data is requested to be reset
    ''' </summary>
    ResetData
    ''' <summary>
    ''' Fired by the SearchComponent when search filter are cleared
    ''' </summary>
    ResetFilters
    ''' <summary>
    ''' Fired by the SearchComponent when search is performed
    ''' </summary>
    Search

    ''' <summary>
    ''' Fired by the container when it's record is saved
    ''' </summary>
    UpdateData
  End Enum
#End Region
End Class
#End Region


''' <summary>
'''    Components that raise GalvaVikEvents need to implement this interface.
''' </summary>
Public Interface IEventProducer
  ''' <summary>
  ''' Implementation classes need to define an event with this prototype
  ''' </summary>
  Event GalvaVikEvent(ByVal args As GalvaVikEventArgs)
End Interface

''' <summary>
'''   All controls/components that need to listen and respond to GalvaVikEvents
'''   need to implement this interface.
''' </summary>
Public Interface IEventConsumer
  ''' <summary>
  '''   Component that implement IEventConsumer needs to define a OnGalvaVikEvent
  '''   method with this prototype.  This method is added as the event handler
  '''   for IEventProducer producers and will be called by them when an event
  '''   occurs.
  ''' </summary>
  ''' <param name="args"></param>
  Sub OnGalvaVikEvent(ByVal args As GalvaVikEventArgs)
End Interface

End Namespace
