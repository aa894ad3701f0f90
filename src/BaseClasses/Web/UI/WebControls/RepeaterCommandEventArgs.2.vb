Imports System.Web.UI

Namespace BaseClasses.Web.UI.WebControls
  ''' <summary>
  ''' Handler signature for command events raised from repeater items.
  ''' </summary>
  Public Delegate Sub RepeaterCommandEventHandler(ByVal source As Object, ByVal e As RepeaterCommandEventArgs)

End Namespace
