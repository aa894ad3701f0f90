' Carries the item being created or bound to ItemCreated and ItemDataBound handlers, along with
' the matching handler delegate.
#Region "Imports statements"

Imports System
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI

#End Region


Namespace BaseClasses.Web.UI.WebControls

	Public NotInheritable Class RepeaterItemEventArgs
		Inherits EventArgs

		Public Sub New(ByVal item As RepeaterItem)
			MyBase.New()
			Me._item = item
		End Sub


		Public ReadOnly Property Item() As RepeaterItem
			Get
				Return _item
			End Get
		End Property
		Private _item As RepeaterItem


	End Class	'RepeaterItemEventArgs

  Public Delegate Sub RepeaterItemEventHandler(ByVal sender As System.Object, ByVal e As RepeaterItemEventArgs)

End Namespace
