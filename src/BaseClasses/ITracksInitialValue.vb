' Holds an initial and a current value, comparable and resettable.
Namespace BaseClasses
  Public Interface ITracksInitialValue
    Function IsInitialValueCurrentValue() As Boolean
    Sub ResetInitialValue()
    Property InitialValue() As Object
    Property CurrentValue() As Object
  End Interface
End Namespace
