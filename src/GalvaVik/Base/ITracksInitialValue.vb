' Declares how an object keeps an initial value, compares it with its current value and resets it.
Namespace GalvaVik.Base

#Region "ITracksInitialValue interface"
  Public Interface ITracksInitialValue
    Function IsInitialValueCurrentValue() As Boolean
    Property InitialValue() As Object
    Property CurrentValue() As Object
    Sub ResetInitialValue()
  End Interface
#End Region

End Namespace
