Imports System.Web.UI

Namespace GalvaVik.Base.Web.UI
Public Class GenericPage
    Inherits BasePage

#Region " Web Form Designer Generated Code "

    'Required by the Web Form Designer
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The page is bound only on the first request. On postback, its controls keep their view state
    ''' values, and BaseUserControl rebinds itself when view state is off.
    ''' </summary>
    Protected Overridable Sub Page_Load_DataBind(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Not Me.IsPostBack Then
            Me.Page.DataBind()
        End If
    End Sub

End Class ' GenericPage

End Namespace
