Imports System.Collections.Generic

Namespace BaseClasses.Utils

''' -----------------------------------------------------------------------
''' <summary>
'''    This class contains static methods for array manipulation.
''' </summary>
Public Module ArrayUtils

  ''' <summary>
  ''' Negative startIndex is clamped to 0, and a negative count means "to the end". A count past the
  ''' end is trimmed to what remains. For example, a 5-element array with startIndex 2 and count 10
  ''' gets count 3 and returns elements 2 to 4. A Nothing source, or a start at or past the end,
  ''' yields an empty array rather than an exception.
  ''' </summary>
  Public Function GetSubArray(ByVal srcArray As Object(), ByVal startIndex As Integer, ByVal count As Integer) As Object()
    If IsNothing(srcArray) Then
      Return New Object(-1) {}
    End If
    If startIndex < 0 Then
      startIndex = 0
    End If
    If count < 0 Then
      count = srcArray.Length - startIndex
    ElseIf count > srcArray.Length - startIndex Then
      count = srcArray.Length - startIndex
    End If
    If count > 0 Then
      Dim destArray(count - 1) As Object
      Array.Copy(srcArray, startIndex, destArray, 0, count)
      Return destArray
    Else
      Return New Object(-1) {}
    End If
  End Function

  ''' <summary>
  ''' Passing -1 as the count selects every element from startIndex to the end.
  ''' </summary>
  Public Function GetSubArray(ByVal srcArray As Object(), ByVal startIndex As Integer) As Object()
    Return GetSubArray(srcArray, startIndex, -1)
  End Function

  ''' <summary>
  ''' Uses the same clamping rules as the Object overload, but returns a String() so callers keep
  ''' the element type.
  ''' </summary>
  Public Function GetSubArray(ByVal srcArray As String(), ByVal startIndex As Integer, ByVal count As Integer) As String()
    If IsNothing(srcArray) Then
      Return New String(-1) {}
    End If
    If startIndex < 0 Then
      startIndex = 0
    End If
    If count < 0 Then
      count = srcArray.Length - startIndex
    ElseIf count > srcArray.Length - startIndex Then
      count = srcArray.Length - startIndex
    End If
    If count > 0 Then
      Dim destArray(count - 1) As String
      Array.Copy(srcArray, startIndex, destArray, 0, count)
      Return destArray
    Else
      Return New String(-1) {}
    End If
  End Function

  Public Function GetSubArray(ByVal srcArray As String(), ByVal startIndex As Integer) As String()
    Return GetSubArray(srcArray, startIndex, -1)
  End Function

  ''' <summary>
  ''' Keeps the non-Nothing items in their original order in a new list. Capacity is preallocated to
  ''' the input size and then trimmed. A Nothing input gives an empty list.
  ''' </summary>
  Public Function RemoveNulls(ByVal list As IList) As ArrayList
    If IsNothing(list) Then
      Return New ArrayList(0)
    End If
    Dim returnArray As New ArrayList(list.Count)
    For Each obj As Object In list
      If Not IsNothing(obj) Then
        returnArray.Add(obj)
      End If
    Next
    returnArray.TrimToSize()
    Return returnArray
  End Function

  Public Function Contains(ByVal srcArray As Array, ByVal value As Object) As Boolean
    Return Array.IndexOf(srcArray, value) >= 0
  End Function

  ''' <summary>
  ''' Stops at the first value found. An empty values list returns False.
  ''' </summary>
  Public Function ContainsAny(ByVal srcArray As Array, ByVal ParamArray values() As Object) As Boolean
    For Each value As Object In values
      If Contains(srcArray, value) Then
        Return True
      End If
    Next

    Return False
  End Function
End Module
End Namespace
