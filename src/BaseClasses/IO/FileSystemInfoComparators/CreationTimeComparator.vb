Imports System
Imports System.Collections
Imports System.IO
Imports BaseClasses.Utils

Namespace BaseClasses.IO.FileSystemInfoComparators
	''' <summary>
	''' IComparer based class that handles comparing the CreationTime
	''' Property of FileSystemInfo object.
	''' </summary>
	''' <remarks>
	''' </remarks>
	Public Class CreationTimeComparator
		Implements IComparer

		''' <summary>
		''' Defaults are ascending with no tie-breaker. The constructor overwrites both.
		''' </summary>
		Private _IsAscending As Boolean = True
		Private _InnerComparer As IComparer = Nothing

		''' <summary>
		''' IComparer based class that handles comparing the CreationTime
		''' Property of FileSystemInfo object.
		''' </summary>
		''' <remarks>
		''' </remarks>
		Public Sub New(ByVal bAscending As Boolean, ByVal subComparer As IComparer)

			IsAscending = bAscending
			InnerComparer = subComparer

		End Sub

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

		''' <summary>
		''' Executes the comparator
		''' </summary>
		''' <remarks>
		''' </remarks>
		Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

			' Nothing always sorts before any file, in both directions, because these returns
			' bypass the IsAscending flip.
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

			Dim nVal As Integer = DateTime.Compare(file1.CreationTime, file2.CreationTime)
			If Not IsAscending Then
				nVal = nVal * -1
			End If
			' The inner comparer runs after the flip, so it keeps its own direction. For example,
			' newest-created first, then name ascending.
			If nVal = 0 AndAlso Not IsNothing(InnerComparer) Then
				' should be rare. items are considered equal (unlikely occurrence)
				nVal = InnerComparer.Compare(x, y)
			End If
			Return nVal

		End Function ' Compare

	End Class
End Namespace
