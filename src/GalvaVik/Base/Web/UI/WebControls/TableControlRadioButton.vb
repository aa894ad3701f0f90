' Sets the radio button's group naming container to the nearest enclosing table component on each
' data binding, so buttons inside one component form one group. If no component is found, the
' existing container is kept.
Imports System
Imports System.Web.UI

Namespace GalvaVik.Base.Web.UI.WebControls
    <ToolboxData("<{0}:TableControlRadioButton runat=server></{0}:TableControlRadioButton>")> _
    Public Class TableControlRadioButton
        Inherits RadioButton

        Private Sub UpdateGroupNamingContainer()
            Dim container As Control
            container = CType(Utils.MiscUtils.GetTableComponent(Me.Parent, True), Control)
            If Not IsNothing(container) Then
                Me.GroupNamingContainer = container
            End If
        End Sub

        Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
            MyBase.OnDataBinding(e)

            UpdateGroupNamingContainer()
        End Sub
    End Class
End Namespace
