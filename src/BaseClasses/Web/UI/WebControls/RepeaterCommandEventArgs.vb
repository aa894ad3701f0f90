' Carries a command raised inside a repeater item together with that item and the control that
' raised it, keeping the original command name and argument through the base constructor.
#Region "Imports statements"

Imports System
Imports System.Web.UI.WebControls
Imports System.Web.UI

#End Region


Namespace BaseClasses.Web.UI.WebControls

	Public NotInheritable Class RepeaterCommandEventArgs
		Inherits CommandEventArgs

		Public ReadOnly Property CommandSource() As Object
			Get
				Return _commandSource
			End Get
		End Property
		Private _commandSource As Object


		Public ReadOnly Property Item() As RepeaterItem
			Get
				Return _item
			End Get
		End Property
		Private _item As RepeaterItem


		Public Sub New(ByVal item As RepeaterItem, ByVal commandSource As Object, ByVal originalArgs As CommandEventArgs)
			MyBase.New(originalArgs)
			Me._item = item
			Me._commandSource = commandSource
		End Sub
	End Class	'RepeaterCommandEventArgs

  Public Delegate Sub RepeaterCommandEventHandler(ByVal source As Object, ByVal e As RepeaterCommandEventArgs)

End Namespace
