' Carries application-level events between producers and consumers: an ApplicationEventArgs
' records the event kind, the sender, an optional wrapped inner event with its arguments, and
' free-form argument, redirect and data values. ToEventType turns a name into an EventTypes value.
' The string constructors use it so that unknown names become Custom, with the original text kept
' in CustomEventName. RegisterEventConsumer and UnRegisterEventConsumer wire and unwire a
' consumer's OnApplicationEvent to a producer's ApplicationEvent, optionally in both directions.
' They should be called in matching pairs with the same flag.
Namespace BaseClasses

    ''' <summary>
    ''' Binary serialization of an instance only succeeds if every object held in EventSource,
    ''' InnerEventSource, InnerEventArgs and EventData is itself serializable.
    ''' </summary>
    <System.Serializable()> _
    Public Class ApplicationEventArgs
        Inherits System.EventArgs

        ''' <summary>
        ''' Custom has the value 0, so it is also the default of an uninitialised EventTypes, and it
        ''' is the fallback for names that do not parse.
        ''' </summary>
        Public Enum EventTypes
            Custom
            AddRecord
            DataChanged
            DataReaderCreated
            DeleteRecord
            ExportData
            FilterData
            LogOut
            Redirect
            ResetData
            ResetFilters
            Search
            UpdateData
        End Enum

        ''' <summary>
        ''' Parsing ignores case, so "search" and "SEARCH" both give Search. Enum.Parse also accepts
        ''' numeric text, so "4" gives DeleteRecord. Null, empty or unknown text throws inside
        ''' Parse. With bThrowOnError False that becomes Custom; otherwise it becomes an
        ''' ArgumentException that wraps the original exception.
        ''' </summary>
        Public Shared Function ToEventType(ByVal s As String, ByVal bThrowOnError As Boolean) As EventTypes
            Dim r As EventTypes
            Try
                r = [Enum].Parse(GetType(EventTypes), s, True)
            Catch ex As Exception
                If bThrowOnError = False Then
                    Return EventTypes.Custom
                End If
                Throw New ArgumentException(Global.BaseClasses.Resources.RU.GetErrMsg_InvalidEnumValueString(GetType(EventTypes)), "s", ex)
            End Try

            Return r
        End Function

        ''' <summary>
        ''' Each call adds another delegate to the event, so registering the same pair twice makes
        ''' the consumer receive every event twice until it is unregistered twice.
        ''' </summary>
        Public Shared Sub RegisterEventConsumer(ByVal consumer As IEventConsumer, ByVal producer As IEventProducer, ByVal bAlsoRegisterProducerAsConsumer As Boolean)
            AddHandler producer.ApplicationEvent, AddressOf consumer.OnApplicationEvent

            ' The reverse link is added only when the flag is set and each object also plays the
            ' other role. If either object lacks the other interface, only the one-way link above
            ' exists and no error is raised.
            If bAlsoRegisterProducerAsConsumer AndAlso TypeOf producer Is IEventConsumer AndAlso TypeOf consumer Is IEventProducer Then
                Dim pIsProducerAndConsumer As IEventProducer = consumer
                Dim cIsConsumerAndProducer As IEventConsumer = producer

                AddHandler pIsProducerAndConsumer.ApplicationEvent, AddressOf cIsConsumerAndProducer.OnApplicationEvent
            End If
        End Sub

        ''' <summary>
        ''' RemoveHandler drops one matching delegate and does nothing if none is attached. Pass the
        ''' same flag used at registration so that a two-way link is fully undone.
        ''' </summary>
        Public Shared Sub UnRegisterEventConsumer(ByVal consumer As IEventConsumer, ByVal producer As IEventProducer, ByVal bAlsoUnRegisterProducerAsConsumer As Boolean)
            RemoveHandler producer.ApplicationEvent, AddressOf consumer.OnApplicationEvent

            If bAlsoUnRegisterProducerAsConsumer AndAlso TypeOf producer Is IEventConsumer AndAlso TypeOf consumer Is IEventProducer Then
                Dim pIsProducerAndConsumer As IEventProducer = consumer
                Dim cIsConsumerAndProducer As IEventConsumer = producer

                RemoveHandler pIsProducerAndConsumer.ApplicationEvent, AddressOf cIsConsumerAndProducer.OnApplicationEvent
            End If
        End Sub


        Public Sub New(ByVal eSource As Object, ByVal eType As EventTypes, ByVal eInnerEventSource As Object, ByVal eInnerEventArgs As System.EventArgs)
            _EventSource = eSource
            _EventType = eType
            _InnerEventSource = eInnerEventSource
            _InnerEventArgs = eInnerEventArgs
        End Sub

        ''' <summary>
        ''' Never throws for an unrecognised name, because ToEventType is called with False. For
        ''' example, "Approve" gives EventType Custom and CustomEventName "Approve", while
        ''' "redirect" gives Redirect and leaves CustomEventName Nothing. Passing "Custom" itself
        ''' also stores "Custom" as the name.
        ''' </summary>
        Public Sub New(ByVal eSource As Object, ByVal eType As String, ByVal eInnerEventSource As Object, ByVal eInnerEventArgs As System.EventArgs)
            Me.New(eSource, ToEventType(eType, False), eInnerEventSource, eInnerEventArgs)
            If Me.EventType = EventTypes.Custom Then
                Me.CustomEventName = eType
            End If
        End Sub

        ''' <summary>
        ''' RedirectArgument is not taken here and stays Nothing until set through its property.
        ''' </summary>
        Public Sub New(ByVal eSource As Object, ByVal eType As String, ByVal eInnerEventSource As Object, ByVal eInnerEventArgs As System.EventArgs, ByVal eArgument As String, ByVal eRedirectUrl As String, ByVal eData As Object)
            Me.New(eSource, eType, eInnerEventSource, eInnerEventArgs)
            Me.EventArgument = eArgument
            Me.RedirectUrl = eRedirectUrl
            Me.EventData = eData
        End Sub

        ''' <summary>
        ''' Produces text such as &lt;ApplicationEventArgs type=Redirect args=x url=page.aspx
        ''' urlargs= /&gt;. EventSource and CustomEventName are not included.
        ''' </summary>
        Public Overloads Overrides Function ToString() As String
            Return String.Format("<ApplicationEventArgs type={0} args={1} url={2} urlargs={3} />", Me.EventType, Me.EventArgument, Me.RedirectUrl, Me.RedirectArgument)
        End Function


        Private _EventSource As Object
        Public Property EventSource() As Object
            Get
                Return _EventSource
            End Get
            Set(ByVal Value As Object)
                _EventSource = Value
            End Set
        End Property


        ''' <summary>
        ''' EventType, InnerEventSource and InnerEventArgs are read-only and set only by the
        ''' constructors, whereas EventSource can be replaced afterwards.
        ''' </summary>
        Private _EventType As EventTypes
        Public ReadOnly Property EventType() As EventTypes
            Get
                Return _EventType
            End Get
        End Property


        Private _InnerEventSource As Object
        Public ReadOnly Property InnerEventSource() As Object
            Get
                Return _InnerEventSource
            End Get
        End Property

        Private _InnerEventArgs As EventArgs
        Public ReadOnly Property InnerEventArgs() As EventArgs
            Get
                Return _InnerEventArgs
            End Get
        End Property

        Private _CustomEventName As String
        Public Property CustomEventName() As String
            Get
                Return _CustomEventName
            End Get
            Set(ByVal Value As String)
                _CustomEventName = Value
            End Set
        End Property

        Private _EventArgument As String
        Public Property EventArgument() As String
            Get
                Return _EventArgument
            End Get
            Set(ByVal Value As String)
                _EventArgument = Value
            End Set
        End Property

        ''' <summary>
        ''' Starts False and is writable, so whoever receives the event can mark it after
        ''' construction.
        ''' </summary>
        Private _IsConsumed As Boolean = False
        Public Property IsConsumed() As Boolean
            Get
                Return _IsConsumed
            End Get
            Set(ByVal Value As Boolean)
                _IsConsumed = Value
            End Set
        End Property

        Private _RedirectUrl As String
        Public Property RedirectUrl() As String
            Get
                Return _RedirectUrl
            End Get
            Set(ByVal Value As String)
                _RedirectUrl = Value
            End Set
        End Property

        Private _RedirectArgument As String
        Public Property RedirectArgument() As String
            Get
                Return _RedirectArgument
            End Get
            Set(ByVal Value As String)
                _RedirectArgument = Value
            End Set
        End Property

        Private _EventData As Object
        Public Property EventData() As Object
            Get
                Return _EventData
            End Get
            Set(ByVal Value As Object)
                _EventData = Value
            End Set
        End Property
    End Class

End Namespace
