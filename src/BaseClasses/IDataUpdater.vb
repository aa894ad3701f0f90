Namespace BaseClasses
  '''	Interface implemented in a component to indicate that it implements UpdateData,
  '''	which is used to allow controls to update their underlying value(s) from their
  '''	user-interface.
  '''	<seealso cref="GetUIData"/>
  Public Interface IDataUpdater

    '''	Command method to update the underlying datasource field from the container's
    '''	user-interface.
    Sub UpdateData()

  End Interface

End Namespace
