' Exposes a repeater's item list through ICollection and a typed indexer without copying it. The
' constructor keeps the ArrayList reference, so later changes to that list show through Count, the
' indexer and enumeration.
Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BaseClasses.Web.UI.ViewState


Namespace BaseClasses.Web.UI.WebControls


	Public Class RepeaterItemCollection
		Implements ICollection

		Public Sub New(ByVal items As ArrayList)
			MyBase.new()
			_items = items
		End Sub 'New

		''' <summary>
		''' Copies every item in list order starting at index; the target array needs room for Count
		''' elements from that position.
		''' </summary>
		Public Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
			Dim iter As IEnumerator = GetEnumerator()

			While (iter.MoveNext())
				array.SetValue(iter.Current, index)
				index += 1
			End While
		End Sub

		''' <summary>
		''' The entry is cast to RepeaterItem, and an out-of-range index throws from the ArrayList.
		''' </summary>
		Default ReadOnly Property Item(ByVal index As Integer) As RepeaterItem
			Get
				Return CType(_items(index), RepeaterItem)
			End Get
		End Property

		ReadOnly Property IsReadOnly() As Boolean
			Get
				Return False
			End Get
		End Property

		Public Function GetEnumerator() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
			Return _items.GetEnumerator()
		End Function

		Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
			Get
				Return _items.Count
			End Get
		End Property

		Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
			Get
				Return False
			End Get
		End Property

		Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
			Get
				Return Me
			End Get
		End Property


		Private _items As ArrayList

	End Class 'RepeaterItemCollection

End Namespace
