Namespace BaseClasses
  '''	Implemented by components that apply a filter to a filterable component
  '''	in response to an application event.
  Public Interface IFilterComponent

    ''' <summary>
    ''' Applies this component's filter to fvc. args carries the application event that triggered
    ''' it.
    ''' </summary>
    Sub Filter(ByVal fvc As IFilterable, ByVal args As ApplicationEventArgs)

  End Interface

End Namespace
