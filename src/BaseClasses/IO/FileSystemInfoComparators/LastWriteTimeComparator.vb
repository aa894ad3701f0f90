Imports System
Imports System.Collections
Imports System.IO
Imports BaseClasses.Utils

Namespace BaseClasses.IO.FileSystemInfoComparators
	''' <summary>
	''' IComparer based class that handles comparing the LastWriteTime
	''' Property of FileSystemInfo object.
	''' </summary>
	''' <remarks>
	''' </remarks>
	Public Class LastWriteTimeComparator
		Implements IComparer

		Private _IsAscending As Boolean = True
		Private _InnerComparer As IComparer = Nothing

		''' <summary>
		''' Is the comparison ordering operatoring sorting ascending or descending
		''' </summary>
		''' <remarks>
		''' </remarks>
		Public Property IsAscending() As Boolean
			Get
				Return _IsAscending
			End Get
			Set(ByVal Value As Boolean)
				_IsAscending = Value
			End Set
		End Property

		''' <summary>
		''' Allows two-level sorting by setting a second comparer that is only
		''' active when this comparer's comparison returns zero (items are identical)
		''' </summary>
		''' <remarks>
		''' </remarks>
		Public Property InnerComparer() As IComparer
			Get
				Return _InnerComparer
			End Get
			Set(ByVal Value As IComparer)
				_InnerComparer = Value
			End Set
		End Property

		Public Sub New(ByVal bAscending As Boolean, ByVal subComparer As IComparer)

			IsAscending = bAscending
			InnerComparer = subComparer

		End Sub

		Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

			' Nulls are ordered before the direction flip, so Nothing always comes first,
			' ascending or descending.
			If IsNothing(x) AndAlso IsNothing(y) Then
				Return 0
			ElseIf IsNothing(x) Then
				Return -1
			ElseIf IsNothing(y) Then
				Return 1
			End If

			' Non-null items must be FileSystemInfo, or CType throws InvalidCastException.
			Dim file1 As FileSystemInfo = CType(x, FileSystemInfo)
			Dim file2 As FileSystemInfo = CType(y, FileSystemInfo)

			Dim nVal As Integer = DateTime.Compare(file1.LastWriteTime, file2.LastWriteTime)
			If Not IsAscending Then
				nVal = nVal * -1
			End If
			' The tie-breaker sees the original x and y and is not negated. Its own IsAscending
			' alone decides the secondary order.
			If nVal = 0 AndAlso Not IsNothing(InnerComparer) Then
				' should be rare. items are considered equal (unlikely occurrence)
				nVal = InnerComparer.Compare(x, y)
			End If
			Return nVal

		End Function ' Compare

	End Class
End Namespace
