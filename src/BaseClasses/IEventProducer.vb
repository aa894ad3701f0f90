Namespace BaseClasses
  '''	Interface is implemented by components that broadcast events to other components
  '''	on the Page.
  Public Interface IEventProducer

    ''' <summary>
    ''' The signature matches IEventConsumer.OnApplicationEvent, so a consumer's method can be
    ''' attached directly as the handler.
    ''' </summary>
    Event ApplicationEvent(ByVal args As ApplicationEventArgs)

    '''	Tells the producer to search for objects implementing IEventConsumer and register
    '''	itself with them.
    Sub RegisterEventConsumers()

    ' We've included the Consumers property so designers can expose the list of consumers.
    ' This is necessary since the Page also maintains the list of event consumers which
    ' takes into accout those added via RegisterEventConsumer and those discovered 
    ' locally.
    '''	A semi-colon-separated list of Control ID's which an event consumer will
    ''' discover and register to receive events from this event producer.
    Property Consumers() As String

  End Interface

End Namespace
