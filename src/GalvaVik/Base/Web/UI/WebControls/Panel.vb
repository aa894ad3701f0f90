' Extends the standard panel with a lazily created HtmlAttributes wrapper over its Attributes
' collection.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports GalvaVik.Base.Web.UI

Namespace GalvaVik.Base.Web.UI.WebControls

<ToolboxData("<{0}:Panel runat=server></{0}:Panel>")> _
Public Class Panel
	Inherits System.Web.UI.WebControls.Panel

	Private _HtmlAttributes As GalvaVik.Base.Web.UI.AttributeCollectionWrapper
	Public ReadOnly Property HtmlAttributes() As GalvaVik.Base.Web.UI.AttributeCollectionWrapper
		Get
			' Created once, on first access, and reused for later calls.
			If IsNothing(_HtmlAttributes) Then
				_HtmlAttributes = New GalvaVik.Base.Web.UI.AttributeCollectionWrapper(Me.Attributes)
			End If
			Return _HtmlAttributes
		End Get
	End Property

	Public Sub New()
		MyBase.New()
	End Sub

End Class

End Namespace
