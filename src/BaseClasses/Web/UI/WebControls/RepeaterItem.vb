' Represents one row of a repeater: a naming container that holds its template's controls, wraps
' commands from its children and can be marked destroyed. Destroying an item clears its children,
' and a destroyed item renders nothing and skips UpdateData. The flag is written in SaveViewState
' and reapplied in LoadViewState, so it survives postbacks.
Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports BaseClasses
Imports BaseClasses.Web.UI.ViewState


Namespace BaseClasses.Web.UI.WebControls


	<ToolboxItem(False)> _
	Public Class RepeaterItem
		Inherits System.Web.UI.Control
		Implements INamingContainer, IDataUpdater

		''' <summary>
		''' The repeater passes -1 for header and footer items and, for a separator, the index of
		''' the item before it.
		''' </summary>
		Public Sub New(ByVal itemIndex As Integer, ByVal itemType As System.Web.UI.WebControls.ListItemType)
			_itemIndex = itemIndex
			_itemType = itemType
		End Sub 'New


		Public Overridable Property DataItem() As Object
			Get
				Return _dataItem
			End Get
			Set(ByVal value As Object)
				_dataItem = value
			End Set
		End Property
		Private _dataItem As Object


		Public Overridable ReadOnly Property ItemIndex() As Integer
			Get
				Return _itemIndex
			End Get
		End Property


		Public Overridable ReadOnly Property ItemType() As System.Web.UI.WebControls.ListItemType
			Get
				Return _itemType
			End Get
		End Property


		''' <summary>
		''' Any CommandEventArgs from a child is wrapped with this item and its original source and
		''' bubbled on, so the repeater can raise ItemCommand knowing the item. The original event
		''' goes no further.
		''' </summary>
		Protected Overrides Function OnBubbleEvent(ByVal source As Object, ByVal e As EventArgs) As Boolean
			Dim handled As Boolean = False

			If TypeOf e Is CommandEventArgs Then
				Dim args As New RepeaterCommandEventArgs(Me, source, CType(e, CommandEventArgs))
				RaiseBubbleEvent(Me, args)
				handled = True
			End If

			Return handled
		End Function 'OnBubbleEvent


		Overridable ReadOnly Property IsDestroyed() As Boolean
			Get
				Return _isDestroyed
			End Get
		End Property
		Private _isDestroyed As Boolean = False


		''' <summary>
		''' Acts only once; clearing child view state as well keeps the saved state of the removed
		''' controls from being applied again.
		''' </summary>
		Sub Destroy()
			If _isDestroyed = False Then
				'
				'    Set the destroyed flag.
				'
				_isDestroyed = True

				'
				'    Clear the child controls.
				'
				Me.Controls.Clear()
				Me.ClearChildViewState()
			End If
		End Sub


		''' <summary>
		''' Only the flag is reset here; the optional DataBind is the only step in this method that
		''' can repopulate the item.
		''' </summary>
		Sub Undestroy(ByVal dataBind As Boolean)
			If _isDestroyed = True Then
				'
				'   Reset the destroyed flag
				'
				_isDestroyed = False

				'
				'    Databind to restore the child controls.
				'
				If dataBind = True Then
					Me.DataBind()
				End If
			End If
		End Sub


		''' <summary>
		''' The base load runs first so the flag can be read from ViewState; a saved True destroys
		''' the item again after a postback.
		''' </summary>
		Protected Overrides Sub LoadViewState(ByVal savedState As Object)
			MyBase.LoadViewState(savedState)

			Dim tempIsDestroyed As Boolean = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetBoolean(ViewState, "_isDestroyed", False)

			If tempIsDestroyed Then
				Me.Destroy()
			End If
		End Sub 'LoadViewState


		Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
			If IsDestroyed Then
				Return
			End If

			MyBase.Render(writer)
		End Sub 'Render

		Protected Overrides Function SaveViewState() As Object
			'
			'    Save _isDestroyed
			'
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "_isDestroyed", _isDestroyed, False)

			Return MyBase.SaveViewState()
		End Function

		''' <summary>
		''' Pushes data from each direct child through MiscUtils.UpdateDataHelper; a destroyed item
		''' contributes nothing.
		''' </summary>
		Public Overridable Sub UpdateData() Implements BaseClasses.IDataUpdater.UpdateData
			'
			'    Walk through the tree and update the data for controls that implement IDataUpdater.
			'
			If IsDestroyed Then
				Return
			End If

			Dim ctl As Control
			For Each ctl In Me.Controls
				BaseClasses.Utils.MiscUtils.UpdateDataHelper(ctl)
			Next
		End Sub


		'
		'   Data members
		'
		Private _itemIndex As Integer
		Private _itemType As System.Web.UI.WebControls.ListItemType
	End Class

End Namespace
