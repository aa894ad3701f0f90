Namespace BaseClasses.Utils
''' <summary>
''' Keeps the signed-in user in the session under "LoginInfo" as a Hashtable with keys UserId,
''' UserName, UserTable and UserRole. A user counts as signed in only while UserId is non-empty.
''' </summary>
Public Class RoleBasedSecurity
    Implements ISecurity

    Public Sub New()
        ' Must be created during a request that has session state. The session is captured once
        ' here and used for the object's whole lifetime.
        Session = System.Web.HttpContext.Current.Session
	End Sub
	
	'Returns the status of the current user
    Public Function GetUserStatus() As String Implements ISecurity.GetUserStatus
        ' Returns the signed-in user's name, or "" when nobody is signed in.
        If GetUserName() = "" Then
            Return ""
        End If
        Return GetUserName()
    End Function

    ''' <summary>
    ''' Must be called before SetUser, SetLoginInfo or Logout. SetUser and SetLoginInfo invoke the
    ''' delegate without a null check.
    ''' </summary>
    Public Sub InitializeDelegate(ByVal logDelegate As Web.UI.BasePage.RaiseLogEventDelegate) Implements ISecurity.InitializeDelegate
        _loggingInDelegate = logDelegate
    End Sub

    'Set the current user as logged in
    Public Function SetUser(ByVal userName As String, Optional ByVal userID As String = "", Optional ByVal userRoles As String = "") As Boolean Implements ISecurity.SetUser

        ' Signs a user in without a password. If the SettingIn handler cancels, nothing changes
        ' and SetIn is not raised. Three cases follow, chosen by which of userID and userRoles are
        ' given.
        Dim eventArgs As LogInEventArgs
        If IsNothing(userName) OrElse userName.Trim() = "" Then
            eventArgs = New LogInEventArgs(Events.SettingIn)
        Else
            eventArgs = New LogInEventArgs(Events.SettingIn, userID, userName, False)
        End If
        _loggingInDelegate.Invoke(eventArgs)
        If eventArgs.Cancel Then
            Return False
        End If

        Try
            ' Neither ID nor roles given: the user is looked up by name. A found user gets their
            ' stored roles plus NOT_ANONYMOUS. Otherwise the name is also used as the ID, with
            ' roles "NOT_ANONYMOUS;".
            If (IsNothing(userID) OrElse userID.Trim = "") _
                    AndAlso (IsNothing(userRoles) OrElse userRoles.Trim = "") Then

                Dim user As IUserIdentityRecord = SystemUtils.GetUserInfoNoPassword(userName, "")
                Dim gotUser As Boolean = Not IsNothing(user)
                If gotUser Then
                    'Add all the roles of the current user
                    Dim roleArray() As String = user.GetUserRoles()
                    Dim userRolesString As String = ""
                    If (Not IsNothing(roleArray) AndAlso Array.IndexOf(roleArray, "NOT_ANONYMOUS") >= 0) Then
                        'the user already has the "NOT_ANONYMOUS" role
                    Else
                        'Ex: The user has a role called "Approve Leaves", then the user has 2 roles
                        ' "Approve Leaves" and "NOT_ANONYMOUS"
                        userRolesString = "NOT_ANONYMOUS;"
                    End If
                    If (Not IsNothing(roleArray)) Then
                        userRolesString = userRolesString & Join(roleArray, ";")
                    End If
                    Dim userTableName As String = user.TableAccess.TableDefinition.Name
                    ' The existing login is replaced, not merged, so roles from a previous user
                    ' never carry over.
                    If (IsLoggedIn) Then
                        ClearLoginInfo()
                    End If
                    SetLoginInfo(user.GetUserId, userName, userTableName, userRolesString)
                    Return True
                Else
                    'if userroles does not contain NOT_ANONYMOUS, add it

                    If IsNothing(userRoles) Then
                        userRoles = ""
                    End If
                    userRoles = userRoles.Trim()
                    ' The test is case-insensitive and by substring, so a "not_anonymous" already
                    ' in the string is not added twice. Worked: "Sales" becomes
                    ' "NOT_ANONYMOUS;Sales", and "" becomes "NOT_ANONYMOUS;".
                    If Not userRoles.ToUpperInvariant().Contains("NOT_ANONYMOUS".ToUpperInvariant()) Then
                        userRoles = "NOT_ANONYMOUS" & ";" & userRoles
                    End If

                    ' With an empty name this stores the anonymous record (empty UserId), and True
                    ' is still returned.
                    SetLoginInfo(userName, userName, "", userRoles)
                    Return True
                End If
            Else
                ' ID given without roles: the user is looked up by name and ID. If not found, the
                ' given ID is stored with roles "NOT_ANONYMOUS;".
                If (Not IsNothing(userID) AndAlso userID.Trim <> "") AndAlso (IsNothing(userRoles) OrElse userRoles.Trim = "") Then

                    Dim user As IUserIdentityRecord = SystemUtils.GetUserInfoNoPassword(userName, userID)
                    Dim gotUser As Boolean = Not IsNothing(user)
                    If gotUser Then
                        'Add all the roles of the current user
                        Dim roleArray() As String = user.GetUserRoles()
                        Dim userRolesString As String = ""
                        If (Not IsNothing(roleArray) AndAlso Array.IndexOf(roleArray, "NOT_ANONYMOUS") >= 0) Then
                            'the user already has the "NOT_ANONYMOUS" role
                        Else
                            'Ex: The user has a role called "Approve Leaves", then the user has 2 roles
                            ' "Approve Leaves" and "NOT_ANONYMOUS"
                            userRolesString = "NOT_ANONYMOUS;"
                        End If
                        If (Not IsNothing(roleArray)) Then
                            userRolesString = userRolesString & Join(roleArray, ";")
                        End If
                        Dim userTableName As String = user.TableAccess.TableDefinition.Name
                        If (IsLoggedIn) Then
                            ClearLoginInfo()
                        End If
                        SetLoginInfo(user.GetUserId, userName, userTableName, userRolesString)
                        Return True
                    Else
                        'if userroles does not contain NOT_ANONYMOUS, add it

                        If IsNothing(userRoles) Then
                            userRoles = ""
                        End If
                        userRoles = userRoles.Trim()
                        If Not userRoles.ToUpperInvariant().Contains("NOT_ANONYMOUS".ToUpperInvariant()) Then
                            userRoles = "NOT_ANONYMOUS" & ";" & userRoles
                        End If

                        SetLoginInfo(userID, userName, "", userRoles)
                        Return True
                    End If
                Else
                    ' Roles given: there is no lookup. The roles are stored as passed plus
                    ' NOT_ANONYMOUS, the table is "", and the name is used as the ID when none is
                    ' given.
                    If (IsNothing(userID) OrElse userID.Trim = "") Then
                        userID = userName
                    End If
                    'if userroles does not contain NOT_ANONYMOUS, add it

                    If IsNothing(userRoles) Then
                        userRoles = ""
                    End If
                    userRoles = userRoles.Trim()
                    If Not userRoles.ToUpperInvariant().Contains("NOT_ANONYMOUS".ToUpperInvariant()) Then
                        userRoles = "NOT_ANONYMOUS" & ";" & userRoles
                    End If

                    SetLoginInfo(userID, userName, "", userRoles)
                    Return True
                End If
            End If
        Catch ex As Exception
            'Do not throw here; the user is not set and False is returned.
        Finally
            ' Raised after every attempt that got past cancellation, including failed ones and
            ' exceptions. ID and name are read back from the session, so they reflect whatever it
            ' holds at this point, and LoggedIn is always True.
            _loggingInDelegate.Invoke(New LogInEventArgs(Events.SetIn, GetUserID, GetUserName, True))
        End Try
        Return False
    End Function
	
	''' <summary>
	''' Cached copy of Session("LoginInfo"). IsLoggedIn reloads it, which is why each getter calls
	''' IsLoggedIn before reading it.
	''' </summary>
	Private sessionData As Hashtable

    Private Function GetUserRole() As String
        If Not IsLoggedIn() Then
            Return "ANONYMOUS" 'important
        End If
        Return CStr(sessionData.Item("UserRole"))
    End Function

    Private Function GetUserID() As String
        If Not IsLoggedIn() Then
            Return ""
        End If
        Return CStr(sessionData.Item("UserId"))
    End Function

    Private Function GetUserName() As String
        If Not IsLoggedIn() Then
            Return ""
        End If
        Return CStr(sessionData.Item("UserName"))
    End Function
	
	'Is the requested operation authorized for the given context?
	Public Function ValidateCurrentUser(ByVal appRoles As String) As SecurityControls.ValidationResults Implements ISecurity.ValidateCurrentUser
        ' Role rules come from the configured IRolesManagement implementation, not from this
        ' class.
        Return BaseClasses.Configuration.ApplicationSettings.Current.CurrentRoleManagement.ValidateUserRoles(appRoles)

    End Function

    'Compare the current user roles to the required roles passed in requiredRoles
    Private Function IsUserHasAllowedRole(ByVal requiredRoles As String, ByVal userRoles As String) As Boolean
        'EXAMPLES:
        'Authorizedroles value is
        ' A;B; NOT_ANONYMOUS - at run-time this should return true if
        'the current user has a role of A or B or is assigned to a role

        If (userRoles Is Nothing) Then
            userRoles = ""
        End If
        'if no roles are required in the AuthorizedRoles field,
        'then no roles checking is required
        If Len(requiredRoles) < 1 Then
            Return True
        Else
            'If the user doesn't have any role assigned, make him an anonymous user
            If Len(userRoles) < 1 Then
                userRoles = "ANONYMOUS"
            End If

            'split the required roles string to array
            Dim requiredRolesArr() As String = SystemUtils.SplitRolesStringToArray(requiredRoles)
            'get the user's roles
            Dim userRolesArr() As String = SystemUtils.SplitRolesStringToArray(userRoles)

            'Return False if the required roles contain NO_ACCESS
            If Array.IndexOf(requiredRolesArr, "NO_ACCESS") >= 0 Then
                Return False
            End If

            If BaseClasses.Configuration.ApplicationSettings.Current.RoleManagement = "None" Then
                If (Array.IndexOf(requiredRolesArr, "ANONYMOUS") >= 0) Then
                    'NOT_ANONYMOUS - means that any logged in user has access
                    If (Array.IndexOf(requiredRolesArr, "NOT_ANONYMOUS") >= 0) Then
                        Return True
                    ElseIf (userRoles = "ANONYMOUS") Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    If (userRoles = "ANONYMOUS") Then
                        Return False
                    Else
                        Return True
                    End If
                End If
            Else
                Dim boolNotAnonymous As Boolean = (Array.IndexOf(requiredRolesArr, "NOT_ANONYMOUS") >= 0)

                For Each userRole As String In userRolesArr
                    'NOT_ANONYMOUS - means that any logged in user has access
                    'Return true, if the page was "NOT_ANONYMOUS" and the role
                    'of the user is not ANONYMOUS (which we add by default)
                    If (boolNotAnonymous AndAlso userRole <> "ANONYMOUS") Then
                        Return True
                    End If
                    'run thru the user assigned roles to see if any of them is
                    'in the required roles.
                    'If so, return true, don't bother to check the other roles
                    If (Array.IndexOf(requiredRolesArr, userRole) >= 0) Then
                        Return True
                    End If
                Next
                Return False
            End If
        End If
    End Function

    'Set the login information for the user(s) who have successfully logged in
    'or by default when none is logged in
    Private Sub SetLoginInfo(ByVal userId As String, ByVal userName As String, ByVal userTableName As String, ByVal userRoles As String)
        ' An empty or Nothing userId stores the anonymous record: empty ID, name and table, with
        ' role "ANONYMOUS". ClearLoginInfo relies on this.
        Dim localLoginData As New Hashtable()
        If Len(userId) > 0 Then
            localLoginData.Add("UserId", userId)
            localLoginData.Add("UserName", userName)
            localLoginData.Add("UserTable", userTableName)
            localLoginData.Add("UserRole", userRoles)
        Else
            localLoginData.Add("UserId", "")
            localLoginData.Add("UserName", "")
            localLoginData.Add("UserTable", "")
            localLoginData.Add("UserRole", "ANONYMOUS")
        End If
        ' A new Hashtable replaces the old one, so no key from a previous login survives.
        Session.Item("LoginInfo") = localLoginData
        sessionData = localLoginData
    End Sub

    ''' <summary>
    ''' Used after a failed password sign-in. On Error Resume Next skips any failing statement, so
    ''' LoggedOut is still attempted. LoggingOut is raised only when a name is present, and its
    ''' Cancel is not read here.
    ''' </summary>
    Private Sub LogOutCurrentUser()
        On Error Resume Next
        If IsLoggedIn() Then
            'fire the logout event 
            If (GetUserName() <> "") Then
                _loggingInDelegate.Invoke(New LogInEventArgs(Events.LoggingOut, GetUserID(), GetUserName(), True))
            End If
            ' Abandon takes effect at the end of the request. ClearLoginInfo still writes the
            ' anonymous record, so later calls in this request see nobody signed in.
            Session.Abandon()
            ClearLoginInfo()
            _loggingInDelegate.Invoke(New LogInEventArgs(Events.LoggedOut))
        End If
    End Sub

    'Logs the user out of the application
    Public Function Logout(ByVal page As Web.UI.BasePage) As Boolean Implements ISecurity.Logout
        ' On Error Resume Next skips any failing statement, so sign-out continues and LoggedOut is
        ' raised even if a step or a handler throws.
        On Error Resume Next
        Dim eventArgs As LogInEventArgs
        If GetUserName() = "" Then
            eventArgs = New LogInEventArgs(Events.LoggingOut)
        Else
            eventArgs = New LogInEventArgs(Events.LoggingOut, GetUserID(), GetUserName(), True)
        End If
        _loggingInDelegate.Invoke(eventArgs)
		' Only a cancel from the LoggingOut handler stops sign-out. The user stays signed in and
		' False is returned.
		If eventArgs.Cancel Then
			Return false
		End If

        ' When nobody is signed in, nothing is cleared, but LoggedOut is still raised and True
        ' returned.
        If IsLoggedIn() Then
            'Delete all the cached page state for this particular session
            Dim toBeDeleted As New ArrayList()
            ' Keys are collected first and removed after the loop, so the cache is not changed
            ' while it is being enumerated.
            Dim enum1 As IDictionaryEnumerator = page.Cache.GetEnumerator()
            While enum1.MoveNext()
                If (CStr(enum1.Key).StartsWith("CachedPageState:" & Session.SessionID, StringComparison.InvariantCulture)) Then
                    toBeDeleted.Add(CStr(enum1.Key))
                End If
            End While
            For Each key As String In toBeDeleted
                page.Cache.Remove(key)
            Next
            Session.Abandon()
            ClearLoginInfo()

            ' Marks the page's session as no longer valid for the rest of this request.
            page.IsSessionValid = False
            MiscUtils.LogApplicationEvent("User logged out (" & CStr(page.SystemUtils.pageApplicationId) & "," & page.SystemUtils.GetUserID() & "," & page.SystemUtils.GetLoginId() & ")", EventLogEntryType.SuccessAudit, False)
        End If
        eventArgs = New LogInEventArgs(Events.LoggedOut)
        _loggingInDelegate.Invoke(eventArgs)
        Return True
    End Function

    ''' <summary>
    ''' Signed in means LoginInfo exists with a non-empty UserId. Each call reloads sessionData.
    ''' When LoginInfo is missing it writes the anonymous record, so this check also initializes the
    ''' session.
    ''' </summary>
    Private Function IsLoggedIn() As Boolean
        sessionData = CType(Session("LoginInfo"), Hashtable)
        If (Not IsNothing(sessionData)) Then
            Dim userId As String = CStr(sessionData.Item("UserId"))
            If Len(userId) > 0 Then
                Return True
            End If
        Else
            ClearLoginInfo()
        End If
        Return False
    End Function

    Private Sub ClearLoginInfo()
        SetLoginInfo(Nothing, Nothing, Nothing, Nothing)
    End Sub

    'Set the username and password
    Public Function SetLoginInfo(ByVal userName As String, ByVal userPassword As String, ByRef errorMessage As String) As Boolean Implements ISecurity.SetLoginInfo
        ' Password sign-in. LoggingIn carries the name as both ID and name, because the real ID is
        ' unknown until the lookup. errorMessage is passed through to GetUserInfo.
        Dim eventArgs As LogInEventArgs
        If IsNothing(userName) OrElse userName.Trim() = "" Then
            eventArgs = New LogInEventArgs(Events.LoggingIn)
        Else
            eventArgs = New LogInEventArgs(Events.LoggingIn, userName, userName, False)
        End If
        _loggingInDelegate.Invoke(eventArgs)
        If eventArgs.Cancel Then
            Return False
        End If
        Dim user As IUserIdentityRecord = SystemUtils.GetUserInfo(userName, userPassword, errorMessage)
        Dim gotUser As Boolean = Not IsNothing(user)
        If gotUser Then
            'Add all the roles of the current user
            Dim roleArray() As String = user.GetUserRoles()
            Dim userRoles As String = ""
            If (Not IsNothing(roleArray) AndAlso Array.IndexOf(roleArray, "NOT_ANONYMOUS") >= 0) Then
                'the user already has the "NOT_ANONYMOUS" role
            Else
                'Ex: The user has a role called "Approve Leaves", then the user has 2 roles
                ' "Approve Leaves" and "NOT_ANONYMOUS"
                userRoles = "NOT_ANONYMOUS;"
            End If
            If (Not IsNothing(roleArray)) Then
                userRoles = userRoles & Join(roleArray, ";")
            End If
            Dim userTableName As String = user.TableAccess.TableDefinition.Name
            If IsLoggedIn() Then
                ClearLoginInfo()
            End If
            SetLoginInfo(user.GetUserId, userName, userTableName, userRoles)
            ' LoggedIn carries the user only when both the name and the looked-up ID are
            ' non-blank; otherwise the event has empty values.
            If (IsNothing(userName) OrElse userName.Trim = "" OrElse IsNothing(user.GetUserId) OrElse user.GetUserId.Trim = "") Then
                eventArgs = New LogInEventArgs(Events.LoggedIn)
            Else
                eventArgs = New LogInEventArgs(Events.LoggedIn, user.GetUserId, userName, True)
            End If
            _loggingInDelegate.Invoke(eventArgs)

            Return True
        Else
            eventArgs = New LogInEventArgs(Events.LoggedIn, "", userName, False)
            _loggingInDelegate.Invoke(eventArgs)
            ' A failed sign-in also signs out any current user and abandons the session.
            LogOutCurrentUser()
            Return False
        End If
    End Function

	
	Private _loggingInDelegate As Web.UI.BasePage.RaiseLogEventDelegate
	
	
	
	' Fields
	Private Session As System.Web.SessionState.HttpSessionState

	

End Class
End Namespace
