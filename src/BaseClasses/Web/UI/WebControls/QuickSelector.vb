Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace BaseClasses.Web.UI.WebControls

  ''' <summary>
  ''' A list control whose Items are the values chosen in it; the first item is the selected one.
  ''' The browser posts the chosen items as JSON under UniqueID & "$Value".
  ''' </summary>
  <ToolboxData("<{0}:QuickSelector runat=server></{0}:QuickSelector>")> _
  Public Class QuickSelector
    Inherits System.Web.UI.WebControls.ListControl

    Public Overrides ReadOnly Property SelectedItem() As ListItem
      Get
        If Items.Count > 0 Then Return Items(0)
        Return Nothing
      End Get
    End Property

    Public Overrides Property SelectedValue() As String
      Get
        If Items.Count > 0 Then Return Items(0).Value
        Return ""
      End Get
      Set(ByVal value As String)
        MyBase.SelectedValue = value
      End Set
    End Property

  End Class

End Namespace
