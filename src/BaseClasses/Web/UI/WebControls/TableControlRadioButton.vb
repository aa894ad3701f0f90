Imports System
Imports System.ComponentModel
Imports System.Web.UI
Imports BaseClasses.Web.UI.ViewState
Imports BaseClasses.Utils

Namespace BaseClasses.Web.UI.WebControls
	<ToolboxData("<{0}:TableControlRadioButton runat=server></{0}:TableControlRadioButton>")> _
	Public Class TableControlRadioButton
		Inherits RadioButton


		Private Sub UpdateGroupNamingContainer()
			' Because the columns are cloned, at runtime, each column clone
			' must render with a different "Group Container" so that only one
			' row in the table can be selected at a time; otherwise, there would
			' be a table-wide single selection list.

			Dim namingContainer As System.Web.UI.Control = DirectCast(BaseClasses.Utils.MiscUtils.GetTableComponent(Parent, True), System.Web.UI.Control)

			' If no table component is found, the group naming container is left unchanged.
			If (Not IsNothing(namingContainer)) Then
				GroupNamingContainer = namingContainer
			End If

		End Sub

		Protected Overloads Overrides Sub OnDataBinding(ByVal e As EventArgs)
			MyBase.OnDataBinding(e)
			' This runs on every data binding so that each cloned row picks up its own table
			' container.
			UpdateGroupNamingContainer()
		End Sub
	End Class
End Namespace
