' Keeps the SharePoint login state for the current visitor in the ASP.NET session and reports
' logins and logouts through a delegate supplied by the page. SetLoginInfo takes the user's ID and
' name from the SharePoint function object and the roles from the role-management object, while
' SetUser stores values given by the caller. Logout clears them and abandons the session.
' ValidateCurrentUser logs the visitor in from the SharePoint context when no user ID is stored,
' then hands the roles check to the configured role management. InitializeDelegate must be called
' first, since SetUser, Logout and SetLoginInfo invoke the delegate directly.
#Region "Imports statements"

Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.SessionState
Imports System.Data.OracleClient
Imports BaseClasses
Imports BaseClasses.Configuration
Imports BaseClasses.Data
Imports BaseClasses.Utils
Imports BaseClasses.Resources
Imports BaseClasses.Web.UI

#End Region

Namespace BaseClasses.Utils
	
	Public Class SharePointSecurity
		Implements ISecurity
		#Region "Events"

        Private Dim _loggingInDelegate As BasePage.RaiseLogEventDelegate

        Public Sub InitializeDelegate(ByVal logDelegate As BasePage.RaiseLogEventDelegate) Implements ISecurity.InitializeDelegate
            _loggingInDelegate = logDelegate

        End Sub


        ''' <summary>
        ''' Raises SettingIn before and SetIn after writing the session; a blank name returns False
        ''' with no event, and a blank ID falls back to the name.
        ''' </summary>
        Public Function SetUser(ByVal userName As String, Optional ByVal userID As String = "", Optional ByVal userRoles As String = "") As Boolean Implements ISecurity.SetUser
            'called from SetUserInfo function of SecurityControls
            Dim arg As LogInEventArgs
            Dim arg2 As LogInEventArgs

            If userName Is Nothing OrElse userName.Trim() = "" Then
                Return False
            End If

            'build the event which will be raised
            arg = New LogInEventArgs(Events.SettingIn, userName, userName, False)
            _loggingInDelegate.Invoke(arg)

            _CurrentUser.UserName = userName

            If userID <> "" Then
                _CurrentUser.UserID = userID
            Else
                'sharePoint user name is ID
                _CurrentUser.UserID = userName
            End If

            ' The default is read by GetHashRoles as NOT_ANONYMOUS under All Sites, so a user set
            ' here never has a blank role string.
            If userRoles Is Nothing OrElse userRoles.Trim() = "" Then
                _CurrentUser.UserRoles = "All Sites|NOT_ANONYMOUS;"
            Else
                'logged-In user
                _CurrentUser.UserRoles = userRoles
            End If

            'notify
            arg2 = New LogInEventArgs(Events.SetIn, _CurrentUser.UserID, _CurrentUser.UserName, True)
            _loggingInDelegate.Invoke(arg2)

            Return True

        End Function

        ''' <summary>
        ''' After Logout the ID is Nothing, so this returns "".
        ''' </summary>
        Public Function GetUserStatus() As String Implements ISecurity.GetUserStatus
            If _CurrentUser.UserID Is Nothing Then
                Return ""
            End If

            If _CurrentUser.UserName Is Nothing OrElse _CurrentUser.UserName.Trim() = "" Then
                Return ""
            Else
                Return _CurrentUser.UserName
            End If
        End Function

        ''' <summary>
        ''' A cancelled logout returns False and changes nothing. Otherwise LoggedOut carries the
        ''' name and ID read before clearing, or empty strings when no user was stored.
        ''' </summary>
        Public Function Logout(ByVal page As Web.UI.BasePage) As Boolean Implements ISecurity.Logout
            Dim userName As String = ""
            Dim userID As String = ""
            Dim arg As LogInEventArgs

            If _CurrentUser.UserID Is Nothing OrElse _CurrentUser.UserID.Trim() = "" OrElse _CurrentUser.UserName Is Nothing OrElse _CurrentUser.UserName.Trim() = "" Then
                'the security object was already purged by an authentication cookie expiration
                arg = New LogInEventArgs(Events.LoggingOut)
            Else
                userName = _CurrentUser.UserName
                userID = _CurrentUser.UserID
                arg = New LogInEventArgs(Events.LoggingOut, _CurrentUser.UserID, _CurrentUser.UserName, True)
            End If

            'notify
            _loggingInDelegate.Invoke(arg)

            If arg.Cancel Then
                'cancelled the logout
                Return False
            End If

            ' Clearing before Abandon empties the values at once, because Abandon only ends the
            ' session when the request finishes.
            RemoveCurrentUser()
            'remove all session values
            Dim state As HttpSessionState = HttpContext.Current.Session
            state.Abandon()

            'notify
            arg = New LogInEventArgs(Events.LoggedOut, userID, userName, False)
            _loggingInDelegate.Invoke(arg)

            Return True
        End Function

        ''' <summary>
        ''' Fills the session from the current SharePoint context instead of checking the given
        ''' credentials. The name only labels the LoggingIn event, and the password goes to the role
        ''' manager. Returns False on cancellation, when no SharePoint function object exists, or on
        ''' any exception; errorMessage is left unchanged.
        ''' </summary>
        Public Function SetLoginInfo(ByVal userName As String, ByVal userPassword As String, ByRef errorMessage As String) As Boolean Implements ISecurity.SetLoginInfo

            Dim arg As LogInEventArgs

            Try


                If userName Is Nothing OrElse userName.Trim() = "" Then
                    arg = New LogInEventArgs(Events.LoggingIn)
                Else
                    arg = New LogInEventArgs(Events.LoggingIn, userName, userName, False)
                End If
                'notify
                _loggingInDelegate.Invoke(arg)
                'cancelled the logging in
                If arg.Cancel Then
                    Return False
                End If

                'now test the SharePoint object to compute the security variables
                If ApplicationSettings.Current.CurrentSharePointFunctions Is Nothing Then
                    Return False
                End If

                Dim currentUserId As String = ""
                Dim currentUserName As String = ""
                ' The stored ID and name are whatever SetUserInfo leaves in these locals, or "" if
                ' it sets nothing.
                ApplicationSettings.Current.CurrentSharePointFunctions.SetUserInfo(currentUserId, currentUserName)

                _CurrentUser.UserID = currentUserId
                _CurrentUser.UserName = currentUserName
                _CurrentUser.UserRoles = ApplicationSettings.Current.CurrentRoleManagement.GetUserRoles(_CurrentUser.UserID, userPassword, "", Nothing)

                ' A blank SharePoint name still succeeds as anonymous access, and the event then
                ' carries the passed name with a False flag.
                If _CurrentUser.UserName Is Nothing OrElse _CurrentUser.UserName.Trim() = "" Then
                    'anonymous access
                    arg = New LogInEventArgs(Events.LoggedIn, userName, userName, False)
                Else
                    arg = New LogInEventArgs(Events.LoggedIn, _CurrentUser.UserID, _CurrentUser.UserName, True)
                End If

                'notify
                _loggingInDelegate.Invoke(arg)

                Return True
            Catch ex As Exception
                Return False
            End Try

        End Function

        ''' <summary>
        ''' The automatic login runs only with no stored user ID and a SharePoint context present.
        ''' Its failures are swallowed, so the roles check below always decides the result.
        ''' </summary>
        Public Function ValidateCurrentUser(ByVal appRoles As String) As BaseClasses.Utils.SecurityControls.ValidationResults Implements ISecurity.ValidateCurrentUser
            'this function returns whether or not the current user have one of the roles specified in the roles argument
            'test SharePoint
            If _CurrentUser Is Nothing OrElse _CurrentUser.UserID Is Nothing OrElse _CurrentUser.UserID.Trim() = "" Then
                Try

                    If Not ApplicationSettings.Current.CurrentSharePointFunctions Is Nothing AndAlso ApplicationSettings.Current.CurrentSharePointFunctions.IsSPContextPresent() Then
                        'test now after loggingin
                        Dim errorMessage As String = ""
                        SetLoginInfo("", "", errorMessage)
                    End If
                Catch ex As Exception

                End Try
            End If

            'delegate role management (CurrentUser.UserRoles)
            Return ApplicationSettings.Current.CurrentRoleManagement.ValidateUserRoles(appRoles)

        End Function

#End Region

#Region "Private methods"


        ''' <summary>
        ''' The record built here is standalone and is not stored in the session.
        ''' </summary>
        Private Function MakeUser(ByVal uName As String, ByVal userID As String, ByVal userRoles As String) As UserRecord
            Dim usr As New UserRecord
            usr.UserID = userID
            usr.UserName = uName
            usr.UserRoles = userRoles
            Return usr
        End Function

        Private Function GetRoleManagementType() As String
            Return ApplicationSettings.Current.RoleManagement
        End Function


        Private Function RemoveCurrentUser() As Boolean

            If Not _CurrentUser Is Nothing Then
                _CurrentUser.Clear()
            End If
            Return True
        End Function

#End Region

#Region "UserRecord"
        Public Class UserRecord
            Public UserID As String = ""
            Public UserRoles As String = ""
            Public UserName As String = ""
        End Class
#End Region

#Region "CurrentUserRecord"
        ''' <summary>
        ''' Each property reads and writes the "UserId", "UserRole" or "UserName" key of the session
        ''' captured at construction, so records on the same session see the same values.
        ''' </summary>
        Public Class CurrentUserRecord

            Private sessionData As Hashtable
            Private Session As System.Web.SessionState.HttpSessionState

            Public Property UserID() As String
                Get
                    Return CType(Session("UserId"), String)
                End Get
                Set(ByVal Value As String)
                    Session("UserId") = Value
                End Set
            End Property

            Public Property UserRoles() As String
                Get
                    Return CType(Session("UserRole"), String)
                End Get
                Set(ByVal Value As String)
                    Session("UserRole") = Value
                End Set
            End Property

            Public Property UserName() As String
                Get
                    Return CType(Session("UserName"), String)
                End Get
                Set(ByVal Value As String)
                    Session("UserName") = Value
                End Set
            End Property


            Public Sub New()
                Session = HttpContext.Current.Session
            End Sub


            ''' <summary>
            ''' UserID becomes Nothing and the rest "", which GetUserStatus, Logout and
            ''' ValidateCurrentUser all read as no user.
            ''' </summary>
            Public Sub Clear()
                Me.UserID = Nothing
                Me.UserRoles = ""
                Me.UserName = ""
            End Sub

        End Class
#End Region

		''' <summary>
		''' Created with each SharePointSecurity instance, so that instance needs an HTTP context
		''' with session state when it is built.
		''' </summary>
		Private _CurrentUser As New CurrentUserRecord

	End Class
	
End Namespace
