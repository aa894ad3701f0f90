Imports System.Web
Imports System.Web.SessionState
Imports BaseClasses.Web.UI.WebControls

Namespace BaseClasses.Utils

	Public Class SecurityControls

		''' <summary>
		''' The numeric values are part of the type. Keep them if results are stored or compared as
		''' numbers.
		''' </summary>
		Public Enum ValidationResults
			Validated_inRole = 0
			Validated_not_inRole = 1
			NotValidated = 2
			' The names BasePage.Authorize reads: a signed-in user without the role is sent to the
			' forbidden page, a user not signed in to the sign-in page.
			Validated_notInRole = Validated_not_inRole
			notValidated_useRedirect = NotValidated
		End Enum

		''' <summary>
		''' Returns true if user is in role. This call will bypass the 
		''' RoleManager list of valid roles and will assume the provided
		''' value is the raw role as used in the application.
		''' Do not call this function with lists that have not been transformed 
		''' through the RoleManagement.ValidateRoles call.
		''' Transformed roles could have the form "read", "edit", "delete, and "All Others"
		''' where All Others always matches when compared to any valid user role.
		''' </summary>
		Public Shared Function IsUserInRole(ByVal appRoles As String) As Boolean
			Dim context As HttpContext = HttpContext.Current
			Dim rolesArray() As String = SystemUtils.SplitRolesStringToArray(appRoles)
			Dim appRolesLst As New List(Of String)
			If rolesArray IsNot Nothing AndAlso rolesArray.Length > 0 Then
				For Each s As String In rolesArray
					appRolesLst.Add(s)
				Next
			End If
			Return IsUserInRole(context, appRolesLst)
		End Function

		''' <summary>
		''' Returns true if user is in role. This call will bypass the 
		''' RoleManager list of valid roles and will assume the provided
		''' value is the raw role as used in the application.
		''' Do not call this function with lists that have not been transformed 
		''' through the RoleManagement.ValidateRoles call.
		''' Transformed roles could have the form "read", "edit", "delete, and "All Others"
		''' where All Others always matches when compared to any valid user role.
		''' </summary>
		Public Shared Function IsUserInRole(ByVal context As HttpContext, ByVal appRolesLst As IList) As Boolean
			' If there is no context, a request with roles is denied. An empty requirement still
			' passes at the next check.
			If context Is Nothing AndAlso appRolesLst IsNot Nothing AndAlso appRolesLst.Count > 0 Then
				Return False
			End If
			' No required roles means access is granted, even without a context or a session.
			If appRolesLst Is Nothing OrElse appRolesLst.Count = 0 Then
				Return True
			End If
			Dim curSession As HttpSessionState = context.Session
			If curSession Is Nothing AndAlso appRolesLst IsNot Nothing AndAlso appRolesLst.Count > 0 Then
				Return False
			End If
			Dim userRole As String = ""
			Dim uDomains As New List(Of String)
			Dim allowedRoles As String = ""
			For Each itm In appRolesLst
				Dim ss As String = CType(itm, String)
				' Joined with ";" because CompareRoleStrings1 splits on "," and ";". A role name
				' that contains either character is therefore split into two roles.
				allowedRoles = allowedRoles & ss & ";"
			Next
			'Get current authentication type.
			Dim authenticationType As String = Configuration.ApplicationSettings.Current.AuthenticationType
			If authenticationType = "ProprietorySecurity" Then
				' Lets these users match allowed roles prefixed with "All Domains".
				uDomains.Add("All Domains")
				Dim loginInfo As Hashtable = CType(curSession("LoginInfo"), Hashtable)
				' At this point the role list is non-empty, so a missing LoginInfo always denies.
				If loginInfo Is Nothing AndAlso appRolesLst IsNot Nothing AndAlso appRolesLst.Count > 0 Then
					Return False
				End If
				Dim userName As String = CStr(loginInfo("UserName"))
				If userName Is Nothing OrElse userName.Trim = "" Then ' there is no current user or current role
					' A user with no name is compared as anonymous.
					Return CompareRoleStrings1(Nothing, allowedRoles, Nothing)
				End If
				' With RoleManagement set to "None", any signed-in user passes, whatever roles are
				' required.
				If Configuration.ApplicationSettings.Current.RoleManagement = "None" Then
					Return True
				End If
				userRole = CStr(loginInfo("UserRole"))
				If userRole Is Nothing OrElse userRole.Trim = "" Then ' there is no current role
					' A signed-in user with no role is treated as "All Domains\NOT_ANONYMOUS".
					' Only Everyone or NOT_ANONYMOUS entries can then grant access.
					userRole = "All Domains\NOT_ANONYMOUS"
					Return CompareRoleStrings1(userRole, allowedRoles, uDomains)
				End If
			ElseIf authenticationType = "ActiveDirectory" OrElse authenticationType = "WindowsSecurity" Then
				Dim userName As String = CStr(curSession("UserName"))
				If userName Is Nothing OrElse userName.Trim = "" Then ' there is no current user or current role
					Return CompareRoleStrings1(Nothing, allowedRoles, Nothing)
				End If
				If Configuration.ApplicationSettings.Current.RoleManagement = "None" Then
					Return True
				End If
				Dim uDomainsStr As String = CStr(curSession("UserDomains"))
				Dim userDomainsSeparator(0) As Char
				userDomainsSeparator(0) = ";"c
				Dim userDomainsArray() As String
				' Under Windows or Active Directory, missing or empty UserDomains denies access,
				' even when Everyone is allowed.
				If uDomainsStr Is Nothing Then
					Return False
				Else
					userDomainsArray = uDomainsStr.Split(userDomainsSeparator, StringSplitOptions.RemoveEmptyEntries)
				End If
				If userDomainsArray.Length = 0 Then ' there is no current role
					Return False
				Else
					For Each u As String In userDomainsArray
						uDomains.Add(u)
					Next
				End If

				userRole = CStr(curSession("UserRole"))
				If userRole Is Nothing OrElse userRole.Trim = "" Then ' there is no current role
					userRole = ""
					For Each domain As String In uDomains
						' For example, domains CORP and SALES give
						' ";CORP\NOT_ANONYMOUS;SALES\NOT_ANONYMOUS". The leading ";" is dropped by
						' RemoveEmptyEntries in CompareRoleStrings1.
						userRole = userRole & ";" & domain & "\NOT_ANONYMOUS"
					Next
					Return CompareRoleStrings1(userRole, allowedRoles, uDomains)
				End If
			ElseIf authenticationType = "SharePoint" Then
				Dim username = CStr(curSession("UserName"))
				userRole = CStr(curSession("UserRole"))
				If Configuration.ApplicationSettings.Current.RoleManagement = "SharePoint" Then
					' SharePoint role management decides alone. Only Validated_inRole grants
					' access.
					Dim validated As ValidationResults = Configuration.ApplicationSettings.Current.CurrentRoleManagement.ValidateUserRoles(allowedRoles)
					Select Case validated
						Case ValidationResults.NotValidated
							Return False
						Case ValidationResults.Validated_inRole
							Return True
						Case ValidationResults.Validated_not_inRole
							Return False
					End Select
				Else
					' SharePoint sign-in without SharePoint role management always denies.
					Return False
				End If
			ElseIf authenticationType = "None" Then
				Return True
			End If
			' An unrecognised authentication type reaches here with an empty role and no domains,
			' so it is judged as anonymous.
			Return CompareRoleStrings1(userRole, allowedRoles, uDomains)
		End Function
		''' <summary>
		''' Compares two string lists to see if any of the items in one list exist in the other
		''' </summary>
		''' <param name="userRoles">comma (or semicolum) separated list of user roles in form role, role,... <br/>
		''' each role must be prefixed by its domain, e.g. <br/>
		''' userRoles = "DOMAIN\ROLE1,DOMAIN\ROLE2 ...."</param>
		''' <param name="allowedRoles">comma (or semicolum) separated list of allowed roles in form role, role,... <br/>
		''' each role must be prefixed by its domain <br/>
		''' userRoles = "DOMAIN\ROLE1,DOMAIN\ROLE3...."</param>
		''' <returns>true if any of  the roles in the UserRoles exist in the AllowedRoles</returns>
		Public Shared Function CompareRoleStrings1(ByVal userRoles As String, ByVal allowedRoles As String, ByVal uDomains As List(Of String)) As Boolean
			' Both "," and ";" separate roles, in user and allowed lists alike.
			Dim uRoleSeparator(1) As Char
			uRoleSeparator(0) = ","
			uRoleSeparator(1) = ";"
			' An empty or blank allowed list grants access to anyone, including anonymous users.
			If allowedRoles Is Nothing OrElse allowedRoles.Trim = "" Then
				Return True
			End If
			Dim allowRoles() As String = allowedRoles.Split(uRoleSeparator, StringSplitOptions.RemoveEmptyEntries)
			If userRoles Is Nothing OrElse userRoles.Trim = "" Then
				Return CompareRoleArrays1(Nothing, allowRoles, uDomains)
			End If
			Dim usRoles() As String = userRoles.Split(uRoleSeparator, StringSplitOptions.RemoveEmptyEntries)

			Return CompareRoleArrays1(usRoles, allowRoles, uDomains)
		End Function


		''' <summary>
		''' Query a list of User Roles against a list of Allowed Roles and 
		''' see if any matching roles can be found.
		''' </summary>
		''' <param name="usrArray" type="String">
		''' An array of the user's current roles in the form Domain\Role
		''' </param>
		''' <param name="uDomains" type="String">
		''' A list of the user's current domains in the form Domain
		''' </param>
		''' <param name="appArray" type="String">
		''' An array of the allowed roles for the current object.  This 
		''' array may contain special roles such as "All_Others".
		''' </param>
		Private Shared Function CompareRoleArrays1(ByVal usrArray() As String, ByVal appArray() As String, ByVal uDomains As List(Of String)) As Boolean
			Dim currentRoleSeparator(1) As Char
			currentRoleSeparator(0) = "\"
			currentRoleSeparator(1) = "/"
			Dim i As Integer
			If usrArray IsNot Nothing AndAlso usrArray.Length > 0 Then
				' Trims in place, so the caller's arrays are changed.
				For i = 0 To usrArray.Length - 1
					usrArray(i) = usrArray(i).Trim
				Next
			End If

			If appArray IsNot Nothing AndAlso appArray.Length > 0 Then
				For i = 0 To appArray.Length - 1
					appArray(i) = appArray(i).Trim
				Next
			End If
			' create a flat list that specifies NO_ACCESS
			Dim appCount As Integer = appArray.Length
			Dim appDomainList As List(Of String) = New List(Of String)
			Dim appItems(appCount, 2) As String
			For i = 0 To appCount - 1
				' Splits on either "\" or "/". For example, "CORP\Admin" gives ("corp", "admin"),
				' and "Admin" gives ("all domains", "admin"). "a\b\c" has three parts, so the
				' whole string is kept as the role.
				Dim appItemsParsed() As String = appArray(i).Split(currentRoleSeparator, StringSplitOptions.None)
				If appItemsParsed.Length = 2 Then
					appItems(i, 0) = appItemsParsed(0).ToLower
					appItems(i, 1) = appItemsParsed(1).ToLower
				Else
					appItems(i, 0) = "All Domains".ToLower
					appItems(i, 1) = appArray(i).ToLower
				End If
				' if access is denied on this node, do not allow 2 on this node 
				If StringUtils.InvariantLCase(appItems(i, 1)) = StringUtils.InvariantLCase("NO_ACCESS") Then
					If StringUtils.ContainsInvariant(appDomainList, appItems(i, 0)) = -1 Then
						appDomainList.Add(appItems(i, 0))
					End If
				End If
			Next i

			' A NO_ACCESS entry with no domain, or with the domain "All Domains", denies everyone,
			' even if another entry would allow. The deny list is built from the whole list before
			' any allow is checked, so entry order does not matter.
			If StringUtils.ContainsInvariant(appDomainList, "All Domains".ToLower) >= 0 Then
				Return False
			End If
			' go through the list of roles and see if any specifies allow
			If usrArray Is Nothing Then
				' With no user roles, only an unprefixed Everyone or ANONYMOUS entry outside a
				' denied domain grants access.
				For i = 0 To appCount - 1
					' do we already know that the current domain of the app role is denied?
					If StringUtils.ContainsInvariant(appDomainList, appItems(i, 0)) = -1 Then
						' if access is allowed on this node, allow 3 on this node
						If StringUtils.InvariantLCase(appItems(i, 0)) = StringUtils.InvariantLCase("All Domains") Then
							If StringUtils.InvariantLCase(appItems(i, 1)) = StringUtils.InvariantLCase("Everyone") _
							Or StringUtils.InvariantLCase(appItems(i, 1)) = StringUtils.InvariantLCase("ANONYMOUS") Then
								Return True
							End If
						End If
					End If
				Next i

			Else
				Dim userRoleCount As Integer = usrArray.Length
				Dim usItems(userRoleCount, 2) As String
				For i = 0 To userRoleCount - 1
					Dim userItemsParsed() As String = usrArray(i).Split(currentRoleSeparator, StringSplitOptions.None)
					If userItemsParsed.Length = 2 Then
						usItems(i, 0) = userItemsParsed(0).ToLower
						usItems(i, 1) = userItemsParsed(1).ToLower
					Else
						usItems(i, 0) = "All Domains".ToLower
						usItems(i, 1) = usrArray(i).ToLower
					End If
				Next i
				For i = 0 To appCount - 1
					' do we already know that the current domain of the app role is denied?
					If StringUtils.ContainsInvariant(appDomainList, appItems(i, 0)) = -1 Then
						' A domain-prefixed allowed role counts only if the user belongs to that
						' domain. An unprefixed allowed role counts for every user.
						If StringUtils.ContainsInvariant(uDomains, appItems(i, 0)) >= 0 Or StringUtils.InvariantLCase(appItems(i, 0)) = StringUtils.InvariantLCase("All Domains") Then
							' if access is allowed on this node, allow 3 on this node
							If StringUtils.InvariantLCase(appItems(i, 1)) = StringUtils.InvariantLCase("Everyone") _
							Or StringUtils.InvariantLCase(appItems(i, 1)) = StringUtils.InvariantLCase("NOT_ANONYMOUS") Then
								Return True
							Else
								For j As Integer = 0 To userRoleCount - 1
									' A user role such as "CORP\Admin" matches an allowed "Admin"
									' or "CORP\Admin". An unprefixed user role "Admin" matches
									' only an unprefixed allowed "Admin".
									If (StringUtils.InvariantLCase(usItems(j, 0)) = StringUtils.InvariantLCase(appItems(i, 0)) Or StringUtils.InvariantLCase(appItems(i, 0)) = StringUtils.InvariantLCase("All Domains")) And StringUtils.InvariantLCase(usItems(j, 1)) = StringUtils.InvariantLCase(appItems(i, 1)) Then
										Return True
									End If
								Next j
							End If
						End If
					End If
				Next i
			End If


			Return False
		End Function

		Public Shared Function GetCurrentUserRoles() As String
			Dim curSession As HttpSessionState = HttpContext.Current.Session
			' Returns "" when there is no session, rather than failing.
			If curSession Is Nothing Then
				Return ""
			End If
			Dim userRole As String = ""


			'Get current authentication type.
			Dim authenticationType As String = Configuration.ApplicationSettings.Current.AuthenticationType
			' Any authentication type not listed here returns "".
			If authenticationType = "ProprietorySecurity" Then
				Dim loginInfo As Hashtable = CType(curSession("LoginInfo"), Hashtable)
				If loginInfo Is Nothing Then
					Return ""
				End If
				userRole = CStr(loginInfo("UserRole"))
			ElseIf authenticationType = "ActiveDirectory" OrElse authenticationType = "WindowsSecurity" OrElse authenticationType = "SharePoint" Then
				userRole = CStr(curSession("UserRole"))
			ElseIf authenticationType = "None" Then
				userRole = ""
			End If
			Return userRole
		End Function

		Public Shared Function GetCurrentUserName() As String
			Dim curSession As HttpSessionState = HttpContext.Current.Session
			If curSession Is Nothing Then
				Return ""
			End If
			Dim userName As String = ""


			'Get current authentication type.
			Dim authenticationType As String = Configuration.ApplicationSettings.Current.AuthenticationType
			If authenticationType = "ProprietorySecurity" Then
				Dim loginInfo As Hashtable = CType(curSession("LoginInfo"), Hashtable)
				If loginInfo Is Nothing Then
					Return ""
				End If
				userName = CStr(loginInfo("UserName"))
			ElseIf authenticationType = "ActiveDirectory" OrElse authenticationType = "WindowsSecurity" OrElse authenticationType = "SharePoint" Then
				userName = CStr(curSession("UserName"))
			ElseIf authenticationType = "None" Then
				userName = ""
			End If
			Return userName
		End Function

		Public Shared Function GetCurrentUserID() As String
			Dim curSession As HttpSessionState = HttpContext.Current.Session
			If curSession Is Nothing Then
				Return ""
			End If
			Dim userID As String = ""


			'Get current authentication type.
			Dim authenticationType As String = Configuration.ApplicationSettings.Current.AuthenticationType
			If authenticationType = "ProprietorySecurity" Then
				Dim loginInfo As Hashtable = CType(curSession("LoginInfo"), Hashtable)
				If loginInfo Is Nothing Then
					Return ""
				End If
				userID = CStr(loginInfo("UserId"))
			ElseIf authenticationType = "ActiveDirectory" OrElse authenticationType = "WindowsSecurity" OrElse authenticationType = "SharePoint" Then
				userID = CStr(curSession("UserId"))
			ElseIf authenticationType = "None" Then
				userID = ""
			End If
			Return userID
		End Function

		Public Shared Sub SetCurrentUserName(ByVal usrName As String)
			Dim curSession As HttpSessionState = HttpContext.Current.Session
			If curSession Is Nothing Then
				Return
			End If


			'Get current authentication type.
			Dim authenticationType As String = Configuration.ApplicationSettings.Current.AuthenticationType
			' Without LoginInfo in the session, nothing is stored. The "None" type never stores a
			' name.
			If authenticationType = "ProprietorySecurity" Then
				Dim loginInfo As Hashtable = CType(curSession("LoginInfo"), Hashtable)
				If loginInfo Is Nothing Then
					Return
				End If
				loginInfo("UserName") = usrName
				curSession("LoginInfo") = loginInfo
			ElseIf authenticationType = "ActiveDirectory" OrElse authenticationType = "WindowsSecurity" OrElse authenticationType = "SharePoint" Then
				curSession("UserName") = usrName
			ElseIf authenticationType = "None" Then
			End If
		End Sub

		Public Shared Sub SetCurrentUserID(ByVal usrID As String)
			Dim curSession As HttpSessionState = HttpContext.Current.Session
			If curSession Is Nothing Then
				Return
			End If

			'Get current authentication type.
			Dim authenticationType As String = Configuration.ApplicationSettings.Current.AuthenticationType
			' Without LoginInfo in the session, nothing is stored. The "None" type never stores an
			' id.
			If authenticationType = "ProprietorySecurity" Then
				Dim loginInfo As Hashtable = CType(curSession("LoginInfo"), Hashtable)
				If loginInfo Is Nothing Then
					Return
				End If
				loginInfo("UserId") = usrID
				curSession("LoginInfo") = loginInfo
			ElseIf authenticationType = "ActiveDirectory" OrElse authenticationType = "WindowsSecurity" OrElse authenticationType = "SharePoint" Then
				curSession("UserId") = usrID
			ElseIf authenticationType = "None" Then
			End If
		End Sub

		Public Shared Sub SetCurrentUserRoles(ByVal usrRoles As String)
			Dim curSession As HttpSessionState = HttpContext.Current.Session
			If curSession Is Nothing Then
				Return
			End If

			'Get current authentication type.
			Dim authenticationType As String = Configuration.ApplicationSettings.Current.AuthenticationType
			' Without LoginInfo in the session, nothing is stored. The "None" type never stores
			' roles.
			If authenticationType = "ProprietorySecurity" Then
				Dim loginInfo As Hashtable = CType(curSession("LoginInfo"), Hashtable)
				If loginInfo Is Nothing Then
					Return
				End If
				loginInfo("UserRole") = usrRoles
				curSession("LoginInfo") = loginInfo
			ElseIf authenticationType = "ActiveDirectory" OrElse authenticationType = "WindowsSecurity" OrElse authenticationType = "SharePoint" Then
				curSession("UserRole") = usrRoles
			ElseIf authenticationType = "None" Then
			End If
		End Sub

		Public Shared Function GetUserRecord(Optional ByVal userID As String = "") As IUserIdentityRecord
			Dim authenticationType As String = Configuration.ApplicationSettings.Current.AuthenticationType
			' Only these two types look up a record. Active Directory, SharePoint and None always
			' return Nothing.
			If authenticationType = "ProprietorySecurity" OrElse authenticationType = "WindowsSecurity" Then
				Try
					' A blank id falls back to the session's current user id. If that is also
					' blank, Nothing is returned.
					If userID Is Nothing OrElse userID.Trim = "" Then
						userID = GetCurrentUserID()
					End If
					If userID Is Nothing OrElse userID.Trim = "" Then
						Return Nothing
					End If
					Dim userTable As IUserIdentityTable = CType(Configuration.ApplicationSettings.Current.GetUserIdentityTable(), IUserIdentityTable)
					If userTable Is Nothing Then
						Return Nothing
					End If
					Dim orderBy As New BaseClasses.Data.OrderBy(False, False)
					Dim userIDColName As String = userTable.UserIdColumn.Name
					Dim pkValList As New BaseClasses.Data.KeyValue()
					pkValList.AddElement(userIDColName, userID)
					Dim joinFilter As BaseClasses.Data.BaseFilter = Nothing
					Dim totalItemCount As Integer
					Dim usrRecords As System.Collections.ArrayList = userTable.GetRecordList(pkValList, joinFilter, BaseClasses.Data.BaseFilter.CreateUserIdFilter(userTable, userID), Nothing, orderBy, 0, 1, totalItemCount)
					' Only the first matching record is returned.
					If totalItemCount > 0 Then
						Dim rec As IUserIdentityRecord = CType(usrRecords(0), IUserIdentityRecord)
						Return rec
					End If

				Catch ex As Exception
					Throw
				End Try
			End If
			Return Nothing
		End Function


	End Class

	''' <summary>
	''' Holds constants that store session variable names.
	''' </summary>
	Public Class SessionConst
		''' <summary>
		''' The security code above uses these same strings as literals. Changing a constant here
		''' does not change those keys, so both must be kept in step.
		''' </summary>
		Public Const UserID As String = "UserId"
		Public Const UserName As String = "UserName"
		Public Const UserTable As String = "UserTable"
		Public Const UserRole As String = "UserRole"
		Public Const LastPageURL As String = "LastPageBeforeLogin"
		Public Const LastPageDeviceSize As String = "LastPageDeviceSize"
		Public Const LoginInfo As String = "LoginInfo"
		Public Const UserDomains As String = "UserDomains"
		Public Const UserSites As String = "UserSites"
	End Class

End Namespace
