' Orders FileSystemInfo objects by LastAccessTime for IComparer-based sorting. Nothing sorts
' before any object. IsAscending set to False negates the date result, and InnerComparer breaks
' exact ties.
Imports System
Imports System.Collections
Imports System.IO
Imports BaseClasses.Utils

Namespace BaseClasses.IO.FileSystemInfoComparators
	''' <summary>
	''' IComparer based class that handles comparing the LastAccessTime
	''' Property of FileSystemInfo object.
	''' </summary>
	''' <remarks>
	''' </remarks>
	Public Class LastAccessTimeComparator
		Implements IComparer

		Private _IsAscending As Boolean = True
		Private _InnerComparer As IComparer = Nothing
		Public Property IsAscending() As Boolean
			Get
				Return _IsAscending
			End Get
			Set(ByVal Value As Boolean)
				_IsAscending = Value
			End Set
		End Property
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

		''' <summary>
		''' Arguments that are not FileSystemInfo make CType throw InvalidCastException.
		''' </summary>
		Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

			If IsNothing(x) AndAlso IsNothing(y) Then
				Return 0
			ElseIf IsNothing(x) Then
				Return -1
			ElseIf IsNothing(y) Then
				Return 1
			End If

			Dim file1 As FileSystemInfo = CType(x, FileSystemInfo)
			Dim file2 As FileSystemInfo = CType(y, FileSystemInfo)

			Dim nVal As Integer = DateTime.Compare(file1.LastAccessTime, file2.LastAccessTime)
			' For example, a file accessed earlier gives -1 ascending but 1 descending.
			If Not IsAscending Then
				nVal = nVal * -1
			End If
			' The tie-breaker's result is not negated, so InnerComparer keeps its own direction
			' whatever IsAscending is.
			If nVal = 0 AndAlso Not IsNothing(InnerComparer) Then
				' should be rare. items are considered equal (unlikely occurrence)
				nVal = InnerComparer.Compare(x, y)
			End If
			Return nVal

		End Function ' Compare

	End Class
End Namespace
