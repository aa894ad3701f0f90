Imports System.ComponentModel
Imports System.Web.UI

Namespace GalvaVik.Base.Web.UI
Public Class BaseUserControl
    Inherits System.Web.UI.UserControl

#Region "Role Check"
    Private _RequiredRoles As String

    ''' <summary>
    ''' Returns Nothing when the hosting page is not a BasePage.
    ''' </summary>
    Public ReadOnly Property SystemUtils() As GalvaVik.Base.Utils.SystemUtils
        Get
            Try
                SystemUtils = DirectCast(Me.Page, BasePage).SystemUtils
            Catch
                SystemUtils = Nothing
            End Try
        End Get
    End Property

    Public Property RequiredRoles() As String
        Get
            Return _RequiredRoles
        End Get
        Set(ByVal Value As String)
            ' An empty string is stored as Nothing, so "" and Nothing mean the same here.
            If Len(Value) < 1 Then Value = Nothing
            _RequiredRoles = Value
        End Set
    End Property

    Public Property CssClass() As String
        Get
            Return _CssClass
        End Get
        Set(ByVal Value As String)
            _CssClass = Value
        End Set
    End Property
#End Region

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

    Protected Overridable Sub Page_PreRender_DataBindOnPostBack(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender

        If Not Me.IsPostBack Then Return
        If Not Me.IsShouldDataBindOnPostBack() Then Return

        Me.DataBind()
    End Sub

    ''' <summary>
    ''' Rebinding is needed when this control's view state is off, or when the nearest ancestor with
    ''' view state off is an ordinary control.
    ''' </summary>
    Protected Overridable Function IsShouldDataBindOnPostBack() As Boolean

        ' only if user control and / or page has EnableViewState FALSE
        ' without DataBindOnPostBack, the user control will not show the data
        If Me.EnableViewState = False Then Return True

        Dim ctl As Control = Me.Parent
        Do While Not IsNothing(ctl)
            ' only if user control and / or page has EnableViewState FALSE
            ' without DataBindOnPostBack, the user control will not show the data
            ' (example is Me.Page.EnableViewState = False and user control.EnableViewState = True
            '       in this case, user control should be databinded on postback)
            If ctl.EnableViewState = False Then
                ' A BaseUserControl ancestor with view state off rebinds itself, and DataBind
                ' reaches its children, so binding here as well would repeat the work.
                If TypeOf ctl Is BaseUserControl Then Return False
                If TypeOf ctl Is BasePage Then Return False
                Return True
            End If
            ctl = ctl.Parent
        Loop

        ' no one with disabled view state, no need to databind on postback
        Return False
    End Function

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        ' When the role check fails, nothing is written, not even the span.
        If Not SystemUtils.IsUserHasAllowedRole(RequiredRoles, SystemUtils.GetUserRole()) Then Return
        If Len(CssClass) > 0 Then
            writer.Write("<span class=""")
            writer.Write(System.Web.HttpUtility.HtmlAttributeEncode(CssClass))
            writer.Write(""">")
            MyBase.Render(writer)
            writer.Write("</span>")
        Else
            MyBase.Render(writer)
        End If

    End Sub

    ''' <summary>
    ''' Both fields are read after the base call, because the base call is what fills ViewState.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        MyBase.LoadViewState(savedState)
        _RequiredRoles = CType(ViewState("RequiredRoles"), String)
        _CssClass = CType(ViewState("CssClass"), String)
    End Sub

    Protected Overrides Function SaveViewState() As Object
        ' Both fields are stored before the base call, so they are included in the state it
        ' returns.
        ViewState("RequiredRoles") = _RequiredRoles
        ViewState("CssClass") = _CssClass
        Return MyBase.SaveViewState()
    End Function

#Region " Custom Properties "
    ''' <summary>
    ''' Starts as "" so that, by default, no span is written around the control.
    ''' </summary>
    Private _CssClass As String = ""
#End Region

End Class
End Namespace
