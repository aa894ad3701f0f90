#Region "Imports statements"

Imports System.Configuration
Imports System.Web
Imports System.Web.Security
Imports BaseClasses.Data.DataSource

Imports BaseClasses.Web.UI

Imports System.Security.Principal

#End Region

Namespace BaseClasses.Utils

    ''' <summary>
    ''' Implements ISecurity by storing the signed-in user in session state through
    ''' CurrentUserRecord. The user comes either from the request's Windows identity or from a
    ''' database login.
    ''' </summary>
    Public Class WindowsSecurity
        Implements ISecurity

#Region "Helper methods"

        ''' <summary>
        ''' CurrentUserRecord captures HttpContext.Current.Session when it is built, so this class
        ''' must be created during a request that has session state.
        ''' </summary>
        Private _CurrentUser As New CurrentUserRecord

        Private _loggingInDelegate As BasePage.RaiseLogEventDelegate

        ''' <summary>
        ''' Must be called before SetLoginInfo, Logout or SetUser, because they invoke
        ''' _loggingInDelegate without checking it for Nothing.
        ''' </summary>
        Public Sub InitializeDelegate(logDelegate As BasePage.RaiseLogEventDelegate) Implements ISecurity.InitializeDelegate
            _loggingInDelegate = logDelegate
        End Sub

        ''' <summary>
        ''' In-memory result of MakeUser. Its values are copied into session properties afterwards.
        ''' </summary>
        Public Class UserRecord
            Public UserSID As String = ""
            Public UserRoles As String = ""
            Public UserName As String = ""
            Public UserDomains As New List(Of String)()
        End Class

        Private Function MakeUser(ByVal uName As String) As UserRecord
            Dim user As New UserRecord()
            Dim simpleSplit() As Char = {"."c}
            Dim complexSplit() As Char = {"@"c, "/"c, "\"c}

            '  Watch out for Forms Authentication [domain] user names!
            If uName.Contains("@") Then
                user.UserName = uName
                ' Text must follow the "@" so that parts(1) exists. A name ending in "@" throws
                ' here.
                Dim parts() As String = uName.Split(complexSplit, System.StringSplitOptions.RemoveEmptyEntries)
                Dim domains() As String = parts(1).ToLower().Split(simpleSplit, System.StringSplitOptions.RemoveEmptyEntries)

                ' last is -2 when no labels remain after splitting on ".", and -1 when there is
                ' exactly one label. That single label is kept rather than dropped.
                Dim last As Integer = domains.Length - 2
                Select Case last
                    Case -2
                    Case -1
                        user.UserDomains.Add(domains(0))
                    Case Else
                        For i As Integer = 0 To last
                            user.UserDomains.Add(domains(i))
                        Next
                End Select

            ElseIf uName.Contains("/") Or uName.Contains("\") Then
                Dim parts() As String = uName.Split(complexSplit, System.StringSplitOptions.RemoveEmptyEntries)

                user.UserDomains.Add(parts(0).ToLower())
                user.UserName = parts(1)
            Else
                user.UserName = uName
            End If
            user.UserRoles = ""
            ' The SID is the full name as given, for example "CORP\jdoe", not a Windows SID. It is
            ' stored under the session key "UserId".
            user.UserSID = uName

            Return user
        End Function

        Private Function GetRoleManagementType() As String
            Return BaseClasses.Configuration.ApplicationSettings.Current.RoleManagement
        End Function


        ''' <summary>
        ''' Holds no values of its own. Every property reads or writes a session key, so all
        ''' instances in the same session see the same user.
        ''' </summary>
        Public Class CurrentUserRecord
            Private sessionData As Hashtable
            Private Session As System.Web.SessionState.HttpSessionState

            Public Property UserSID As String
                Get
                    Return CStr(Session("UserId"))
                End Get
                Set(value As String)
                    Session("UserId") = value
                End Set
            End Property
            Public Property UserRoles As String
                Get
                    Return CStr(Session("UserRole"))
                End Get
                Set(value As String)
                    Session("UserRole") = value
                End Set
            End Property
            Public Property UserName As String
                Get
                    Return CStr(Session("UserName"))
                End Get
                Set(value As String)
                    Session("UserName") = value
                End Set
            End Property
            ''' <summary>
            ''' Domains are stored as one ";"-terminated string, for example {"corp","example"}
            ''' becomes "corp;example;". A domain containing ";" would come back split in two.
            ''' </summary>
            Public Property UserDomains As List(Of String)
                Get
                    Dim separator() As Char = {";"c}
                    ' The key must already hold a string. Before the setter or Clear has run, CStr
                    ' gives Nothing and Split throws.
                    Dim list As String = CStr(Session("UserDomains"))
                    Dim parts() As String = list.Split(separator, System.StringSplitOptions.RemoveEmptyEntries)
                    ' An empty list comes back as Nothing, not as an empty List, so callers must
                    ' test for Nothing.
                    If parts.Length = 0 Then
                        Return Nothing
                    End If

                    Dim result As New List(Of String)()
                    For Each str As String In parts
                        result.Add(str)
                    Next
                    Return result
                End Get
                Set(value As List(Of String))
                    If value Is Nothing Then
                        Session("UserDomains") = ""
                    Else
                        Dim buffer As String = ""
                        For Each domain As String In value
                            buffer &= domain & ";"
                        Next
                        Session("UserDomains") = buffer
                    End If
                    Return
                End Set
            End Property
            ''' <summary>
            ''' UserSID is set to Nothing, not "", which is the value GetUserStatus tests for.
            ''' </summary>
            Public Sub Clear()
                UserSID = Nothing
                UserRoles = ""
                UserName = ""
                UserDomains = Nothing
            End Sub
            ''' <summary>
            ''' Throws if there is no current HttpContext.
            ''' </summary>
            Public Sub New()
                Session = HttpContext.Current.Session
            End Sub
        End Class

        Private Function RemoveCurrentUser() As Boolean
            If _CurrentUser IsNot Nothing Then
                _CurrentUser.Clear()
            End If
            Return True
        End Function


        ''' <summary>
        ''' With no user name and no password, the user is taken from the request's authenticated
        ''' identity. With credentials, a database login is tried only when RoleManagement is
        ''' "ProprietoryRoles". Any other setting returns False and leaves errorMessage unchanged.
        ''' </summary>
        Private Function WindowsLogin(ByRef errorMessage As String, Optional ByVal userName As String = "", Optional ByVal password As String = "") As Boolean
            Dim roles As String
            Dim result As String = ""

            Dim record As WindowsSecurity.UserRecord
            ' VB string comparison treats Nothing as "", so Nothing for both arguments also takes
            ' the identity path.
            If userName = "" AndAlso password = "" Then
                If HttpContext.Current Is Nothing OrElse HttpContext.Current.User Is Nothing OrElse HttpContext.Current.User.Identity Is Nothing Then
                    Return False
                End If

                Dim identity As System.Security.Principal.IIdentity = HttpContext.Current.User.Identity
                If identity Is Nothing Then
                    Return False
                End If

                If Not identity.IsAuthenticated Then
                    Return False

                ElseIf identity.Name Is Nothing OrElse identity.Name.Trim() = "" Then
                    Return False
                End If
                record = MakeUser(identity.Name)
            Else
                If password Is Nothing OrElse userName Is Nothing OrElse password.Trim() = "" OrElse userName.Trim() = "" Then
                    Return False
                End If
                If BaseClasses.Configuration.ApplicationSettings.Current.RoleManagement = "ProprietoryRoles" Then
                    Return DatabaseLogin(userName, password, errorMessage)
                End If

                Return False

            End If

            roles = ""


            'we may not be able to get ActivDir to respond to getroles
            Try
                ' record.UserDomains is never Nothing here because MakeUser always creates the
                ' list.
                roles = BaseClasses.Configuration.ApplicationSettings.Current.CurrentRoleManagement.GetUserRoles(record.UserName, "", "", record.UserDomains.ToArray())
            Catch err As Exception
                ' If the role lookup fails, the user still gets NOT_ANONYMOUS for each domain.
                ' {"corp","example"} gives ";corp\NOT_ANONYMOUS;example\NOT_ANONYMOUS", with a
                ' leading ";".
                If record.UserDomains IsNot Nothing AndAlso record.UserDomains.Count > 0 Then
                    For Each domain As String In record.UserDomains
                        roles &= ";" + domain & "\NOT_ANONYMOUS"
                    Next
                Else
                    roles = "NOT_ANONYMOUS"
                End If
            End Try

            ' The same fallback applies when the lookup returns no roles, so an authenticated
            ' Windows user always holds at least one NOT_ANONYMOUS role.
            If roles Is Nothing OrElse roles.Trim() = "" Then
                roles = ""
                If record.UserDomains IsNot Nothing AndAlso record.UserDomains.Count > 0 Then
                    For Each domain As String In record.UserDomains
                        roles &= ";" + domain & "\NOT_ANONYMOUS"
                    Next
                Else
                    roles = "NOT_ANONYMOUS"
                End If
            End If
            result &= roles
            record.UserRoles = result
            Me._CurrentUser.UserDomains = record.UserDomains
            Me._CurrentUser.UserName = record.UserName
            Me._CurrentUser.UserRoles = record.UserRoles
            Me._CurrentUser.UserSID = record.UserSID

            Return True
        End Function

        ''' <summary>
        ''' The database path writes the SID, name and roles but never UserDomains, so any domains
        ''' already in the session stay.
        ''' </summary>
        Public Function DatabaseLogin(userName As String, userPassword As String, ByRef errorMessage As String) As Boolean
            ' Retrieve the row of the Login table that has the provided user name and user password
            ' from the database.  If an error is encountered connecting to the database, we get an
            ' exception.
            Dim userIdentity As IUserIdentityRecord = SystemUtils.GetUserInfo(userName, userPassword, errorMessage)

            If Not IsNothing(userIdentity) Then

                ' Set the user ID, user name, and roles for the current user.
                ' Note that this automatically sets the Session Data User ID, 
                ' Session Data User Name and Session Data User Role Name  using the 
                ' properties of CurrentUserRecord (see above).

                Dim roles() As String
                ' A failure reading roles does not fail the login. The user is signed in with
                ' NOT_ANONYMOUS only.
                Try
                    roles = userIdentity.GetUserRoles()
                Catch err As Exception
                    roles = Nothing
                End Try

                Dim s As String = ""
                ' The match is exact and case-sensitive. {"Admin"} gives "NOT_ANONYMOUS;Admin",
                ' and no roles gives "NOT_ANONYMOUS;".
                If IsNothing(roles) OrElse roles.Length = 0 OrElse Array.IndexOf(roles, "NOT_ANONYMOUS") < 0 Then
                    ' everyone needs to get the NOT_ANONYMOUS role as well, so they'll pass role checks for that
                    s = "NOT_ANONYMOUS;"
                End If

                If Not IsNothing(roles) Then
                    s &= Join(roles, ";")
                End If

                ' This version of SetLoginInfo(...) just uses two pieces of information 
                ' to identify a row in the Login table (For example, User Name and User Password).
                ' We use the name of the logon table (originally specified in CodeGen as a parameter 
                ' to the CustomAuthentication page), so we can issue an additional query on 
                ' this logon table to fetch the values of other columns from the same row
                ' which has the correct user name and password. This lets us store information 
                ' in other columns of the Login table such as the user's full name, their security roles, etc.

                Dim logonTableName As String = userIdentity.TableAccess.TableDefinition.Name

                'sets the logged in user ID for security purposes.
                _CurrentUser.UserSID = userIdentity.GetUserId()
                ' Sets the User Roles and User Name values for the current user based upon the Login Name
                _CurrentUser.UserName = userName
                _CurrentUser.UserRoles = s

                Return True
            End If
            Return False
        End Function

#End Region

#Region "Login functionality"
        ''' <summary>
        ''' Attempts to validate the user's credentials against the database and set
        ''' the current user with the 3 AppRoles (or specified AppRoles if provided).
        ''' </summary>
        ''' <param name="userName"></param>
        ''' <param name="userPassword"></param>
        ''' <param name="errorMessage">A error message to display if the login fails.</param>
        ''' <returns>Returns false if the user's credentionals are not in the database.</returns>
        ''' <remarks></remarks>
        Public Function SetLoginInfo(ByVal userName As String, ByVal userPassword As String, ByRef errorMessage As String) As Boolean Implements ISecurity.SetLoginInfo
            Dim loginEvent As LogInEventArgs
            If userName Is Nothing OrElse userName.Trim() = "" Then
                loginEvent = New LogInEventArgs(Events.LoggingIn)
            Else
                loginEvent = New LogInEventArgs(Events.LoggingIn, userName, userName, False)
            End If

            ' A handler can set Cancel on the LoggingIn event to stop the login before any session
            ' values change.
            _loggingInDelegate(loginEvent)
            If loginEvent.Cancel Then
                Return False
            End If

            Dim val As Boolean = WindowsLogin(errorMessage, userName, userPassword)

            ' LoggedIn is raised whether or not the login succeeded. Its last argument is True
            ' only when the session holds a user name.
            If _CurrentUser.UserName Is Nothing OrElse _CurrentUser.UserName.Trim() = "" Then
                loginEvent = New LogInEventArgs(Events.LoggedIn, userName, userName, False)
            Else
                loginEvent = New LogInEventArgs(Events.LoggedIn, _CurrentUser.UserSID, _CurrentUser.UserName, True)
            End If
            _loggingInDelegate(loginEvent)

            Return val
        End Function

        ''' <summary>
        ''' We can NOT rely on the cookies mechanism to store user identity since
        ''' Windows logins are auto-posting, auto-connecting (i.e. no subsequent roundtrip).
        ''' We have to explicitly require the user identity lookup via IIdentity. This involves
        ''' a ping back (and this is spooky in Automatic mode), so only do this on demand.
        ''' </summary>
        ''' <param name="appRoles"></param>
        ''' <returns></returns>
        Public Function ValidateCurrentUser(ByVal appRoles As String) As SecurityControls.ValidationResults Implements ISecurity.ValidateCurrentUser
            ' The Windows identity is read only while the session holds no user name. Once a name
            ' is stored, it is reused until the session is cleared. The login result is ignored
            ' and role validation runs either way.
            If _CurrentUser Is Nothing OrElse _CurrentUser.UserName = Nothing OrElse _CurrentUser.UserName.Trim() = "" Then
                Me.WindowsLogin(Nothing, "", "")
            End If


            '' Now call the default ValidateUserRoles(...) implementation provided by the
            '' built-in RoleManagement class.

            Return BaseClasses.Configuration.ApplicationSettings.Current.CurrentRoleManagement.ValidateUserRoles(appRoles)
        End Function

#End Region
#Region "Logout functionality"
        ''' <summary>
        ''' Removes all "logged in identity" artifacts, such as the UserID and the set of User Roles.
        ''' </summary>
        ''' <param name="page">A page with valid Session and HttpContext objects.</param>
        ''' <returns>Returns false if logout is denied for any reason.</returns>
        ''' <remarks>
        ''' This should also close the existing session, unpersist any cookies, and delete any session cookie(s) on the browser.
        ''' </remarks>
        Public Function Logout(ByVal page As BasePage) As Boolean Implements ISecurity.Logout
            Dim loginEvent As LogInEventArgs
            ' The name and SID are captured before clearing so that the LoggedOut event can still
            ' report who left.
            Dim loggedOutUserName As String = ""
            Dim loggedOutUserSID As String = ""
            If _CurrentUser.UserName Is Nothing OrElse _CurrentUser.UserName.Trim() = "" Then
                loginEvent = New LogInEventArgs(Events.LoggingOut)
            Else
                loggedOutUserName = _CurrentUser.UserName
                loggedOutUserSID = _CurrentUser.UserSID
                loginEvent = New LogInEventArgs(Events.LoggingOut, _CurrentUser.UserSID, _CurrentUser.UserName, True)
            End If
            _loggingInDelegate(loginEvent)
            If loginEvent.Cancel Then
                Return False
            End If

            ' Clearing first empties the values for the rest of this request, because
            ' Session.Abandon only ends the session after the request completes.
            RemoveCurrentUser()
            HttpContext.Current.Session.Abandon()

            loginEvent = New LogInEventArgs(Events.LoggedOut, loggedOutUserSID, loggedOutUserName, False)
            _loggingInDelegate(loginEvent)


            Return True
        End Function

        Public Function GetUserStatus() As String Implements ISecurity.GetUserStatus
            ' After Clear or Logout, UserSID is Nothing and no name is shown.
            If _CurrentUser.UserSID Is Nothing Then
                Return ""
            End If
            If _CurrentUser.UserName Is Nothing OrElse _CurrentUser.UserName.Trim() = "" Then
                Return ""
            End If
            Dim result As String = _CurrentUser.UserName
            'minimize the name i.e. strip off the domain names. Don't want to send sid to the client
            If result.IndexOf("/", StringComparison.InvariantCulture) > 0 Then
                result = result.Substring(result.LastIndexOf("/", StringComparison.InvariantCulture) + 1)
            ElseIf result.IndexOf("\", StringComparison.InvariantCulture) > 0 Then
                result = result.Substring(result.LastIndexOf("\", StringComparison.InvariantCulture) + 1)
            End If
            Return result
        End Function
#End Region
        ''' <summary>
        '''    Sets the security context on the server for the asked userName. Used in Website.
        '''  This will only be set if we are using windows authentication, or if 
        '''  we are using the database authentication but passed in an CustomAuthentication page.
        ''' </summary>
        ''' <param name="userName">That users username</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SetUser(ByVal userName As String, Optional ByVal userID As String = "", Optional ByVal userRoles As String = "") As Boolean Implements ISecurity.SetUser
            ' The user parsed from userName is stored with empty roles, and the SID is set to the
            ' full name. The Cancel flag on the SettingIn event is not read.
            If userName Is Nothing OrElse userName.Trim() = "" Then Return False
            Dim metaEvent As LogInEventArgs
            metaEvent = New LogInEventArgs(Events.SettingIn, userName, userName, False)
            _loggingInDelegate(metaEvent)
            Dim c As UserRecord = MakeUser(userName)

            _CurrentUser.UserDomains = c.UserDomains
            _CurrentUser.UserName = c.UserName
            _CurrentUser.UserRoles = c.UserRoles
            _CurrentUser.UserSID = c.UserSID

            metaEvent = New LogInEventArgs(Events.SetIn, c.UserSID, c.UserName, True)
            _loggingInDelegate(metaEvent)

            Return True
        End Function

    End Class

End Namespace
