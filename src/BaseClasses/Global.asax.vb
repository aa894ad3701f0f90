' Serves as the web application's base class: its lifecycle event handlers are empty overridable
' hooks for subclasses to fill in. It builds output-cache variation keys from semicolon-separated
' tokens, reading the request or the session for each token. On every request it answers 404 when
' the path contains a backslash or the physical path is not already in full canonical form.
Imports System.Web
Imports System.Web.SessionState
Imports BaseClasses.Utils

Namespace BaseClasses

Public Class [Global]
    Inherits System.Web.HttpApplication

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()
        'This call is required by the Component Designer.
        InitializeComponent()
	End Sub

	<System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    Protected Overridable Sub Application_Start(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Protected Overridable Sub Session_Start(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Protected Overridable Sub Application_BeginRequest(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Protected Overridable Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Protected Overridable Sub Application_Error(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Protected Overridable Sub Session_End(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Protected Overridable Sub Application_End(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Each token is resolved separately and followed by ";", so "browser;URLPath" gives "&lt;user
    ''' agent&gt;;/dir/page.aspx;". An unknown token adds an empty segment.
    ''' </summary>
    Public Overrides Function GetVaryByCustomString(ByVal context As HttpContext, ByVal [custom] As String) As String

        Dim values() As String = Split([custom], ";")
        Dim ret As String = ""

        For Each value As String In values

            ret &= GetVaryByCustomStringHelper(context, value)
            ret &= ";"

        Next

        Return ret

    End Function

    Public Overridable Function GetVaryByCustomStringHelper(ByVal context As HttpContext, ByVal [custom] As String) As String

        Dim sRet As String = ""

        ' The token is matched case-insensitively.
        Select Case (UCase([custom]))

        Case "BROWSER"
            sRet = sRet & context.Request.ServerVariables("HTTP_USER_AGENT")
        Case "LOGGEDIN"
            ' Without a session, a new GUID is returned, so this key never matches a cached entry.
            If context.Session Is Nothing Then Return System.Guid.NewGuid().ToString()
            ' CLng of a missing USER_ID gives 0, so this yields "False"; any positive id yields
            ' "True".
            sRet = sRet & CBool(CLng(context.Session("USER_ID")) > 0)
        Case "SESSIONID"
            If context.Session Is Nothing Then Return System.Guid.NewGuid().ToString()
            sRet = sRet & (context.Session.SessionID)
        Case "APPLICATIONID"
            If context.Session Is Nothing Then Return System.Guid.NewGuid().ToString()
            sRet = sRet & CStr(context.Session("APPLICATION_ID"))
        Case "USERID"
            If context.Session Is Nothing Then Return System.Guid.NewGuid().ToString()
            sRet = sRet & CStr(context.Session("USER_ID"))
        Case "URLPATH"
            sRet = sRet & context.Request.Url.AbsolutePath
            
        End Select

        Return sRet

    End Function

    Protected Overridable Sub Global_BeginRequest_KB887459(ByVal sender As Object, _
        ByVal e As EventArgs) Handles Me.BeginRequest

        ' The request continues only when there is no backslash and GetFullPath leaves the
        ' physical path unchanged; anything else falls through to the 404.
        If Not (Request.Path.IndexOf("\"c) >= 0 OrElse System.IO.Path.GetFullPath(Request.PhysicalPath) <> Request.PhysicalPath) Then Exit Sub

        Throw New HttpException(404, "Not Found")

    End Sub
End Class
End Namespace
