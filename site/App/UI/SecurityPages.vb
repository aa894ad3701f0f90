Imports System.Web.UI.WebControls
Imports BaseClasses.Configuration
Imports BaseClasses.Resources

Namespace BackEndExample.UI

    ''' <summary>
    ''' SignIn.aspx: the database sign-in of the security mode the AuthenticationType setting
    ''' chooses. A user let in goes back to the page that sent them here (or to the default page);
    ''' a refused one sees the application's sign-in message.
    ''' </summary>
    Public Class SignInPage
        Inherits BaseApplicationPage

        Protected Sub SignIn_Click(ByVal sender As Object, ByVal e As EventArgs)
            Dim userName As String = CType(FindControlRecursively("UserName"), TextBox).Text
            Dim password As String = CType(FindControlRecursively("Password"), TextBox).Text
            Dim errorMessage As String = ""
            If Me.CurrentSecurity.SetLoginInfo(userName, password, errorMessage) Then
                Me.RedirectBack()
            Else
                If String.IsNullOrEmpty(errorMessage) Then errorMessage = AppResources.GetResourceValue("SignInRefused", Nothing)
                CType(FindControlRecursively("Message"), Label).Text = errorMessage
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Managers.aspx: a page for the Managers role (its page settings name it); it shows who is
    ''' signed in and signs them out.
    ''' </summary>
    Public Class ManagersPage
        Inherits BaseApplicationPage

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            CType(FindControlRecursively("SignedInUser"), Label).Text = Me.CurrentSecurity.GetUserStatus()
        End Sub

        Protected Sub SignOut_Click(ByVal sender As Object, ByVal e As EventArgs)
            Me.CurrentSecurity.Logout(Me)
            Response.Redirect(ApplicationSettings.Current.SignedOutPageUrl, False)
        End Sub

    End Class

    ''' <summary>Forbidden.aspx: where a signed-in user without the page's role is sent.</summary>
    Public Class ForbiddenPage
        Inherits BaseApplicationPage
    End Class

End Namespace
