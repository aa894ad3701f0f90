' Declares handler delegates for repeater command and item events.
Namespace GalvaVik.Base.Web.UI.WebControls

  Public Delegate Sub RepeaterCommandEventHandler(ByVal source As Object, ByVal e As RepeaterCommandEventArgs)

  Public Delegate Sub RepeaterItemEventHandler(ByVal sender As Object, ByVal e As RepeaterItemEventArgs)

End Namespace
