Imports System.ComponentModel
Imports System.Web
Imports System.Web.SessionState

Namespace GalvaVik.Base
Public Class [Global]
    Inherits System.Web.HttpApplication

#Region " Component Designer Generated Code "

    'Required by the Web Form Designer.
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        'This call is required by the Web Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

    End Sub

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region

    ''' <summary>
    ''' These handlers are empty hooks that a derived application class can override. The base class
    ''' does nothing in any of them.
    ''' </summary>
    Protected Overridable Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application is started
    End Sub

    Protected Overridable Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session is started

    End Sub

    Protected Overridable Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires at the beginning of each request
    End Sub

    Protected Overridable Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires upon attempting to authenticate the use
    End Sub

    Protected Overridable Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when an error occurs
    End Sub

    Protected Overridable Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session ends
    End Sub

    Protected Overridable Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application ends
    End Sub

#Region "Set Vary by Custom"

    ''' <summary>
    ''' Hands each ";"-separated piece of custom to GetVaryByCustomStringHelper. A ";" is appended
    ''' after every piece, the last included. For example, "SessionID;UserID" gives "&lt;session
    ''' id&gt;;&lt;user id&gt;;", so the cache key keeps one slot per piece.
    ''' </summary>
    Public Overrides Function GetVaryByCustomString(ByVal context As HttpContext, ByVal custom As String) As String

        Dim varyby As String
        Dim custpartArray As Array
        Dim custpart As String
        Dim strReturn As String

        'Get the varyBy paramerter that contains the differnt custom ID parameters separated by a semicolon(;)
        varyby = custom

        'Split varyBy into its various composite parameters
        custpartArray = Split(varyby, ";")

        'Handle each parameter piece
        For Each custpart In custpartArray
            'Call the Global method that actually handles the custom string
            strReturn = strReturn & GetVaryByCustomStringHelper(context, custpart)

            'Add the semicolons back to the return string that were removed when split into the array
            strReturn = strReturn & ";"
        Next

        'Return the composite varybyCustom string
        GetVaryByCustomString = CStr(strReturn)
    End Function

    ''' <summary>
    ''' Piece names are matched without regard to case. An unrecognised piece returns Nothing, which
    ''' adds nothing, so its slot in the key is left empty.
    ''' </summary>
    Public Overridable Function GetVaryByCustomStringHelper(ByVal context As HttpContext, ByVal custom As String) As String

        'Add logic to handle each varyByCustom parameter piece.
        'Each piece is either appened to the existing string, appened into an array
        'or instantiated for the first time

        Select Case UCase(custom)

            Case "BROWSER"
                GetVaryByCustomStringHelper = GetVaryByCustomStringHelper & context.Request.ServerVariables("HTTP_USER_AGENT")

            Case "LOGGEDIN"
                If IsNothing(context.Session) Then Return System.Guid.NewGuid().ToString()
                ' If USER_ID is missing, CLng(Nothing) is 0, so this yields "False". Any positive
                ' id yields "True".
                GetVaryByCustomStringHelper = GetVaryByCustomStringHelper & CStr(CLng(context.Session.Item("USER_ID")) > 0)

            Case "SESSIONID"
                If IsNothing(context.Session) Then Return System.Guid.NewGuid().ToString()
                GetVaryByCustomStringHelper = GetVaryByCustomStringHelper & CStr(context.Session.SessionID)

            Case "APPLICATIONID"
                If IsNothing(context.Session) Then Return System.Guid.NewGuid().ToString()
                GetVaryByCustomStringHelper = GetVaryByCustomStringHelper & CStr(context.Session.Item("APPLICATION_ID"))

            Case "USERID"
                If IsNothing(context.Session) Then Return System.Guid.NewGuid().ToString()
                GetVaryByCustomStringHelper = GetVaryByCustomStringHelper & CStr(context.Session.Item("USER_ID"))

            Case "URLPATH"
                GetVaryByCustomStringHelper = GetVaryByCustomStringHelper & context.Request.Url.AbsolutePath
        End Select

    End Function
#End Region

#Region " 887459 fix"

    ''' <summary>
    ''' Handles BeginRequest, so it runs before any page code. A path holding a backslash is
    ''' rejected. So is a physical path that System.IO.Path.GetFullPath rewrites, such as one with
    ''' ".." segments. Either way, no page handler runs for that request.
    ''' </summary>
    Protected Overridable Sub Global_BeginRequest_KB887459(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.BeginRequest

        ' Some applications may need to execute code at the beginning of each request.
        ' This method has been added to allow handling of "hidden" requests, i.e.
        ' requests for ASPX files that do not physically exist on the disk.
        ' If an HTTPException with a status code of 404 (Not Found) is thrown,
        ' then this indicates that a hidden request has occurred.  A hidden request
        ' is one for which there is no underlying ASPX file.  This situation can occur
        ' when two conditions have been met:
        '   1) You have disabled your web application's ability to perform 
        '      script mapping of unrecognized ASPX requests to aspnet_isapi.dll
        '   2) Your workflow has attempted to do a redirect (or window.open()) to a non-existing
        '      file or to a file with different capitalization in the file name than is physically
        '      present on disk.
        '
        ' The code in the following If block will intentionally throw an HttpException in 
        ' this hidden request situation.  This prevents a IIS/Windows vulnerability
        ' KB887459 (http://support.microsoft.com/kb/887459/en-us).
        ' This code is a per-page alternative for a per-app fix offered by Microsoft at: 
        ' http://support.microsoft.com/kb/887459/en-us.  You can enable the per-app fix in this 
        ' application by renaming DisableNonExistingPageRedirects.config.txt to
        ' DisableNonExistingPageRedirects.config (in an installed application, this is the 
        ' default configuration).  BUT, renaming DisableNonExistingPageRedirects.config.txt
        ' stops working when the BaseClasses are installed into the Global Assembly Cache (GAC).
        ' The code below will work both when the assembly is installed into your web application's
        ' private Bin directory and when it is installed into the GAC.

        If Request.Path.IndexOf("\"c) >= 0 OrElse System.IO.Path.GetFullPath(Request.PhysicalPath) <> Request.PhysicalPath Then

            ' The request ends as 404 Not Found rather than being routed to a page.
            Throw New HttpException(404, "Not Found")

        End If

    End Sub ' Global_BeginRequest_KB887459

#End Region


End Class ' global

End Namespace
