Namespace BaseClasses.Utils
''' <summary>
''' Role manager that only tells anonymous users from signed-in ones; named roles are otherwise
''' ignored.
''' </summary>
Public Class NoneRoles
	Implements IRolesManagement

	Public Function ValidateUserRoles(ByVal roles As String) As SecurityControls.ValidationResults Implements IRolesManagement.ValidateUserRoles
		If (BaseClasses.Configuration.ApplicationSettings.Current.AuthenticationType = "None") Then
			'Validated_inRole - If the authentication type is configured to be "None", then the current user will always be validated
			Return SecurityControls.ValidationResults.Validated_inRole
		Else
			Dim currentUserName As String = SecurityControls.GetCurrentUserName
			Dim currentUserRoles As String = SecurityControls.GetCurrentUserRoles
			'this module contains the logic how those roles are applied
			If IsUserHasAllowedRole(roles, currentUserRoles) = False Then
				' NotValidated only when no user name is set (blank counts as none); a named user
				' who fails gets Validated_not_inRole.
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

            'NOT_ANONYMOUS - means that any logged in user has access
            If (Array.IndexOf(requiredRolesArr, "ANONYMOUS") >= 0) Then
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
        End If
    End Function
	
	''' <summary>
	''' Extracts the roles as ProprietoryRoles does, then reduces them by substring to one keyword,
	''' in the priority Everyone, NO_ACCESS, NOT_ANONYMOUS, ANONYMOUS. Any other list gives
	''' NOT_ANONYMOUS. Worked: "A;NOT_ANONYMOUS" and "Managers" both give "NOT_ANONYMOUS".
	''' </summary>
	Public Function GetMatchingRoles(ByVal requiredRoles As String) As String Implements IRolesManagement.GetMatchingRoles
		If requiredRoles Is Nothing Then
			Return Nothing
		End If
		If requiredRoles = "" Then
			Return ""
		End If
        Dim matchingRoles As String = ""
        Dim roleStartIndex As Integer = requiredRoles.IndexOf("<PRoles>", StringComparison.InvariantCulture)
        If (roleStartIndex = -1) Then
            If (requiredRoles.IndexOf("</", StringComparison.InvariantCulture) = -1) Then
                matchingRoles = requiredRoles
            ElseIf (requiredRoles.Trim.IndexOf("<", StringComparison.InvariantCulture) > 1) Then
                matchingRoles = requiredRoles.Trim.Substring(0, requiredRoles.Trim.IndexOf("<", StringComparison.InvariantCulture))
            End If
        Else
            'Skip the length of the <PRoles> tag
            roleStartIndex = roleStartIndex + "<PRoles>".Length
            Dim roleEndIndex As Integer = requiredRoles.IndexOf("</PRoles>", StringComparison.InvariantCulture)

            ' An opening tag without "</PRoles>" leaves no roles, so "" is returned.
            If Not (roleEndIndex = -1) Then
                matchingRoles = requiredRoles.Substring(roleStartIndex, roleEndIndex - roleStartIndex)
            End If
        End If
        If (matchingRoles = "") Then
            Return ""
        Else
            ' Everyone outranks NO_ACCESS: "NO_ACCESS;Everyone" gives "Everyone".
            If (matchingRoles.IndexOf("Everyone", StringComparison.InvariantCulture) <> -1) Then
                Return "Everyone"
            ElseIf (matchingRoles.IndexOf("NO_ACCESS", StringComparison.InvariantCulture) <> -1) Then
                Return "NO_ACCESS"
            ElseIf (matchingRoles.IndexOf("NOT_ANONYMOUS", StringComparison.InvariantCulture) <> -1) Then
                Return "NOT_ANONYMOUS"
            ElseIf (matchingRoles.IndexOf("ANONYMOUS", StringComparison.InvariantCulture) <> -1) Then
                Return "ANONYMOUS"
            Else
                Return "NOT_ANONYMOUS"
            End If
        End If
	End Function
	
	''' <summary>
	''' Fixed result: the user, password, provider and domains are not read.
	''' </summary>
	Public Function GetUserRoles(ByVal user As String, ByVal password As String, ByVal providerCS As String, ByVal domains As String()) As String Implements IRolesManagement.GetUserRoles
		Return "ANONYMOUS;All Domains\ANONYMOUS"
	End Function
End Class
End Namespace
