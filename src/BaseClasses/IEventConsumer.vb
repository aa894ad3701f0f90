Namespace BaseClasses
  '''	Interface implemented in a component to indicate that it receives events
  '''	broadcast on the Application.
  '''	<seealso cref="BaseClasses.RecordEventArgs"/>
  Public Interface IEventConsumer

    '''	OnApplicationEvent is called whenever an event is broadcast on the Application.
    Sub OnApplicationEvent(ByVal args As ApplicationEventArgs)

  End Interface

End Namespace
