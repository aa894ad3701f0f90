Option Strict On
Option Explicit On 


Namespace BaseClasses.Utils
''' <summary>
''' Role checks against the role names stored for the current user. ANONYMOUS, NOT_ANONYMOUS and
''' NO_ACCESS have fixed meanings in the checks below.
''' </summary>
Public Class ProprietoryRoles
    Implements IRolesManagement
	
	'Is the requested operation authorized for the given context?
    Public Function ValidateUserRoles(ByVal appRoles As String) As SecurityControls.ValidationResults Implements IRolesManagement.ValidateUserRoles
		' With authentication type "None" every request passes, whatever roles are required.
		If (BaseClasses.Configuration.ApplicationSettings.Current.AuthenticationType = "None") Then
			'Validated_inRole - If the authentication type is configured to be "None", then the current user will always be validated
			Return SecurityControls.ValidationResults.Validated_inRole
		Else
			Dim currentUserName As String = SecurityControls.GetCurrentUserName
			Dim currentUserRoles As String = SecurityControls.GetCurrentUserRoles
			'this module contains the logic how those roles are applied
			If IsUserHasAllowedRole(appRoles, currentUserRoles) = False Then
				' A failed check gives NotValidated when no user name is set (blank counts as
				' none) and Validated_not_inRole otherwise, so callers can tell "sign in" apart
				' from "no permission".
				If currentUserName Is Nothing OrElse currentUserName.Trim = "" Then
					'NotValidated - if the current user is not logged in
					Return SecurityControls.ValidationResults.NotValidated
				Else
					'Validated_not_inRole - User is logged in but does not have the conditions to be in role
					Return SecurityControls.ValidationResults.Validated_not_inRole
				End If
			Else
				'Validated_inRole - User is logged in and has conditions to be in role
				Return SecurityControls.ValidationResults.Validated_inRole
			End If
		End If
	End Function
	
	
    ''' <summary>
    ''' True when the user holds any required role, or when NOT_ANONYMOUS is required and the user
    ''' has any role besides ANONYMOUS. Worked: with required "A;B;NOT_ANONYMOUS", user roles ""
    ''' become "ANONYMOUS" and fail, while user "C" passes through NOT_ANONYMOUS. Matching is
    ''' case-sensitive.
    ''' </summary>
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
                ' NO_ACCESS is tested before any match, so it denies even users who hold a listed
                ' role.
                Return False
            End If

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
    End Function
	
	''' <summary>
	''' Pulls the role list out of a "&lt;PRoles&gt;...&lt;/PRoles&gt;" wrapper. Worked:
	''' "x&lt;PRoles&gt;A;B&lt;/PRoles&gt;" gives "A;B". Nothing stays Nothing and "" stays "".
	''' </summary>
	Function GetMatchingRoles (ByVal requiredRoles As String) As String Implements IRolesManagement.GetMatchingRoles
		If requiredRoles Is Nothing Then
			Return Nothing
		End If
		If requiredRoles = "" Then
			Return ""
		End If
        Dim roleStartIndex As Integer = requiredRoles.IndexOf("<PRoles>", StringComparison.InvariantCulture)
        If (roleStartIndex = -1) Then
            ' Text with no closing tag is taken as a plain role list and returned unchanged.
            If (requiredRoles.IndexOf("</", StringComparison.InvariantCulture) = -1) Then
                Return requiredRoles
            ElseIf (requiredRoles.Trim.IndexOf("<", StringComparison.InvariantCulture) > 1) Then
                Return requiredRoles.Trim.Substring(0, requiredRoles.Trim.IndexOf("<", StringComparison.InvariantCulture))
            Else
                Return ""
            End If
        End If
        'Skip the length of the <PRoles> tag
        roleStartIndex = roleStartIndex + "<PRoles>".Length
        Dim roleEndIndex As Integer = requiredRoles.IndexOf("</PRoles>", StringComparison.InvariantCulture)

        ' An opening tag without "</PRoles>" yields no roles.
        If roleEndIndex = -1 Then
            Return ""
        End If
        Return requiredRoles.Substring(roleStartIndex, roleEndIndex - roleStartIndex)
	End Function
	
	''' <summary>
	''' Builds the ";"-separated role string for a user. The user is looked up without a password
	''' when the password is empty or blank, and checked against it otherwise. A found user always
	''' carries NOT_ANONYMOUS. A user who is not found, or any exception, gives "".
	''' </summary>
	Public Function GetUserRoles(ByVal userName As String, ByVal password As String, ByVal providerCS As String, ByVal domains As String()) As String Implements IRolesManagement.GetUserRoles
		Try
			Dim user As IUserIdentityRecord
			If (password Is Nothing OrElse password.Trim() = "") Then
				user = SystemUtils.GetUserInfoNoPassword(userName, "")
			Else
				Dim errorMessage As String = ""
				user = SystemUtils.GetUserInfo(userName, password, errorMessage)
			End If
			Dim gotUser As Boolean = Not IsNothing(user)
			'create a list of roles for the user
			Dim userRoles As String = ""
			If (gotUser) Then
				'Add all the roles of the current user
				Dim roleArray() As String = user.GetUserRoles()
				If (Not IsNothing(roleArray) AndAlso Array.IndexOf(roleArray, "NOT_ANONYMOUS") >= 0) Then
					'the user already has the "NOT_ANONYMOUS" role
				Else
					'Ex: The user has a role called "Approve Leaves", then the user has 2 roles
					' "Approve Leaves" and "NOT_ANONYMOUS"
					userRoles = "NOT_ANONYMOUS;"
				End If
				' With no role array the result is "NOT_ANONYMOUS;", keeping its trailing
				' separator.
				If (Not IsNothing(roleArray)) Then
					userRoles = userRoles & Join(roleArray, ";")
				End If
			Else
				userRoles = ""
			End If
			Return userRoles
		Catch ex As Exception
			'Do not throw here; no roles are returned instead.
			Return ""
		End Try
	
	End Function
	
End Class
End Namespace
