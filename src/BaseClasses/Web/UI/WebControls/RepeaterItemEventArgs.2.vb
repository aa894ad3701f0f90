Imports System.Web.UI

Namespace BaseClasses.Web.UI.WebControls
  ''' <summary>
  ''' Handler signature for item events raised by the repeater.
  ''' </summary>
  Public Delegate Sub RepeaterItemEventHandler(ByVal sender As System.Object, ByVal e As RepeaterItemEventArgs)

End Namespace
