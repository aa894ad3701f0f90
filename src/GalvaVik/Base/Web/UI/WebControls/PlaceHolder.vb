' Derives from the standard PlaceHolder without changing any of its behaviour.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace GalvaVik.Base.Web.UI.WebControls

<ToolboxData("<{0}:PlaceHolder runat=server></{0}:PlaceHolder>")> _
Public Class PlaceHolder
    Inherits System.Web.UI.WebControls.PlaceHolder

    Public Sub New()
        MyBase.New()
    End Sub

End Class

End Namespace
