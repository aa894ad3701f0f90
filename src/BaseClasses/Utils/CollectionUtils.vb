Imports System.Collections.Generic
Namespace BaseClasses.Utils
Public Module CollectionUtils
  ''' <summary>
  ''' A Nothing collection counts as 0 instead of throwing.
  ''' </summary>
  Public Function GetCount(ByVal collection As ICollection) As Integer
    If IsNothing(collection) Then Return 0 Else Return (collection.Count)
  End Function
End Module
End Namespace
