Imports System.Collections.Generic
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.Security
Imports System.Security.Principal

Namespace BaseClasses.Utils
''' <summary>
''' Answers role questions with two sources: role strings made of domain\role entries for a
''' signed-in user, and role-provider lookups that can log on with supplied credentials.
''' </summary>
Public Class AzManRoles
  Implements IRolesManagement


  ''' <summary>
  ''' If a current user name exists, the user's domain list and role string are checked by
  ''' CompareRoleStrings1, giving Validated_inRole or Validated_not_inRole. Otherwise the app roles
  ''' for the identity's domain are scanned for marker words, giving Validated_inRole or
  ''' NotValidated.
  ''' </summary>
  Public Function ValidateUserRoles(ByVal roles As String) As SecurityControls.ValidationResults Implements IRolesManagement.ValidateUserRoles
    ' An authentication type of "None" grants access to everything without looking at roles.
    If (Configuration.ApplicationSettings.Current.AuthenticationType = "None") Then
      Return (SecurityControls.ValidationResults.Validated_inRole)
    End If
    Dim delimArray As [Char]() = {","c, ";"c}
    Dim slashesDelimArray As [Char]() = {"\"c, "/"c}
    Dim roleList As String = ""

    Dim userName As String = ""

    Dim sessionObject As HttpSessionState = HttpContext.Current.Session
    Dim currentUser_tmp As String = SecurityControls.GetCurrentUserName()
    If currentUser_tmp IsNot Nothing AndAlso Not currentUser_tmp.Trim = "" Then
      Dim userDomains As New List(Of String)
      Dim authType As String = BaseClasses.Configuration.ApplicationSettings.Current.AuthenticationType
      If authType = "ActiveDirectory" Then
        ' In ActiveDirectory mode, the session "UserRole" value is a semicolon-separated list, and
        ' each entry becomes one domain entry.
        Dim currentUserRolesArray As String = CStr(sessionObject("UserRole"))

        Dim RoleDelimArray As [Char]() = {";"c}

        Dim rolesArr As String() = currentUserRolesArray.Split(RoleDelimArray, StringSplitOptions.RemoveEmptyEntries)
        If rolesArr IsNot Nothing AndAlso rolesArr.Length > 0 Then
          For Each roleName As String In rolesArr
            userDomains.Add(roleName)
          Next
        End If

      End If

      If userDomains.Count = 0 Then
        Dim userRoleAttributes As [Char]() = {"@"c, "/"c, "\"c}
        Dim dotDelimArray As [Char]() = {"."c}


        If currentUser_tmp.Contains("@") Then

          Dim tmpRoles As String() = currentUser_tmp.Split(userRoleAttributes, StringSplitOptions.RemoveEmptyEntries)
          Dim tmpUserDomains As String() = tmpRoles(1).ToLower.Split(dotDelimArray, StringSplitOptions.RemoveEmptyEntries)

          For i As Integer = 0 To tmpUserDomains.Length - 2
            userDomains.Add(tmpUserDomains(i))
          Next
        ElseIf currentUser_tmp.Contains("/") Or currentUser_tmp.Contains("\") Then
          Dim tmpRoles As String() = currentUser_tmp.Split(userRoleAttributes, StringSplitOptions.RemoveEmptyEntries)
          userDomains.Add(tmpRoles(0).ToLower())
        End If
      End If

      roleList = SecurityControls.GetCurrentUserRoles

      ' With no stored roles, a ";domain\NOT_ANONYMOUS" entry is made for each domain, so any
      ' signed-in user matches not-anonymous rules. With no domains the list stays empty.
      If roleList Is Nothing OrElse roleList.Trim = "" Then

        Dim additions As String = ""

        For Each userDomain As String In userDomains
          additions = additions + ";" + userDomain + "\" + "NOT_ANONYMOUS"
        Next

        roleList = additions

      End If

      If SecurityControls.CompareRoleStrings1(roleList, roles, userDomains) Then
        Return (SecurityControls.ValidationResults.Validated_inRole)
      End If
      Return (SecurityControls.ValidationResults.Validated_not_inRole)

    Else
      ' No current user name, so the domain comes straight from the request identity, if there is
      ' one.
      If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.User IsNot Nothing AndAlso HttpContext.Current.User.Identity IsNot Nothing AndAlso HttpContext.Current.User.Identity.Name IsNot Nothing Then
        Dim principal As IIdentity = HttpContext.Current.User.Identity
        userName = principal.Name
      End If

      Dim currentDomain As String

      If userName Is Nothing OrElse userName.Trim = "" Then
        currentDomain = Nothing
      Else
        ' The domain is the lowercased text before the first slash. A name without a slash gives a
        ' Nothing domain.
        If userName.Contains("\") Or userName.Contains("/") Then
          Dim tmp As String() = userName.Split(slashesDelimArray, StringSplitOptions.RemoveEmptyEntries)
          currentDomain = tmp(0).ToLower
        Else
          currentDomain = Nothing
        End If
      End If

      roleList = SystemUtils.GetAppRolesForDomain(roles, currentDomain)

      ' NO_ACCESS wins over every other marker.
      If (roleList.Contains("NO_ACCESS")) Then
        Return (SecurityControls.ValidationResults.NotValidated)
      End If

      ' Access is granted only if a bare ANONYMOUS appears, one not preceded by "NOT_". If the
      ' first ANONYMOUS does not start 4 characters after the first NOT_ANONYMOUS, the bare one
      ' comes earlier.
      If (roleList.Contains("NOT_ANONYMOUS")) Then
        Dim beginingDomainNotAnon, ind1 As Integer
        ind1 = roleList.IndexOf("NOT_ANONYMOUS", StringComparison.InvariantCulture)
        beginingDomainNotAnon = roleList.IndexOf("ANONYMOUS", StringComparison.InvariantCulture)

        If beginingDomainNotAnon <> ind1 + 4 Then
          Return SecurityControls.ValidationResults.Validated_inRole
        End If

        ' Later matches are scanned, skipping those preceded by "NOT_". For
        ' "NOT_ANONYMOUS;ANONYMOUS" the next match is at 14, preceded by "OUS;", so access is
        ' granted. NOT_ANONYMOUS alone grants nothing here, because there is no signed-in user.
        beginingDomainNotAnon = roleList.IndexOf("ANONYMOUS", beginingDomainNotAnon + 2, StringComparison.InvariantCulture)
        While beginingDomainNotAnon >= 4 AndAlso String.CompareOrdinal(roleList, beginingDomainNotAnon - 4, "NOT_", 0, 4) = 0
          beginingDomainNotAnon = roleList.IndexOf("ANONYMOUS", beginingDomainNotAnon + 2, StringComparison.InvariantCulture)
        End While

        If beginingDomainNotAnon <> -1 Then
          Return SecurityControls.ValidationResults.Validated_inRole
        End If
      ElseIf (roleList.Contains("ANONYMOUS")) Then
        Return (SecurityControls.ValidationResults.Validated_inRole)
      End If

      If (roleList.Contains("Everyone")) Then
        Return (SecurityControls.ValidationResults.Validated_inRole)
      End If
      ' NotValidated, not Validated_not_inRole, marks a request with no known user.
      Return (SecurityControls.ValidationResults.NotValidated)
    End If
  End Function

  ''' <summary>
  ''' Builds "domain\NOT_ANONYMOUS;domain\role;..." for each domain. For example, domain "corp" with
  ''' role "Admin" gives "corp\NOT_ANONYMOUS;corp\Admin;". Returns Nothing when nothing was
  ''' collected.
  ''' </summary>
  Public Function GetUserRoles(ByVal user As String, ByVal password As String, ByVal providerCS As String, ByVal domains As String()) As String Implements IRolesManagement.GetUserRoles
    Dim tmpRoles As String = ""
    Dim members As String()
    If password Is Nothing OrElse password.Trim = "" OrElse user Is Nothing OrElse user.Trim = "" Then
      Try
        ' Without credentials, the current identity's roles are repeated under every given domain.
        ' A missing identity or any exception returns Nothing.
        If HttpContext.Current Is Nothing OrElse HttpContext.Current.User Is Nothing OrElse HttpContext.Current.User.Identity Is Nothing OrElse HttpContext.Current.User.Identity.Name Is Nothing OrElse HttpContext.Current.User.Identity.Name.Trim() = "" Then
          Return Nothing
        End If

        members = System.Web.Security.Roles.GetRolesForUser(HttpContext.Current.User.Identity.Name())

        For Each domain As String In domains
          If members IsNot Nothing Then
            tmpRoles = tmpRoles + domain + "\" + "NOT_ANONYMOUS" + ";"

            For Each s As String In members
              tmpRoles = tmpRoles + domain + "\" + s + ";"
            Next
          End If
        Next

      Catch ex As Exception
        Return Nothing
      End Try

    Else
      ' With credentials, each domain is looked up on its own. Domains that return Nothing add no
      ' entries, not even NOT_ANONYMOUS.
      For Each domain As String In domains
        members = myGetRolesForUser(user, password, domain)
        If members IsNot Nothing Then
          tmpRoles = tmpRoles + domain + "\" + "NOT_ANONYMOUS" + ";"

          For Each s As String In members
            tmpRoles = tmpRoles + domain + "\" + s + ";"
          Next
        End If
      Next
    End If

    If tmpRoles = "" Then
      Return Nothing
    Else
      Return (tmpRoles)
    End If
  End Function

  ''' <summary>
  ''' Called with logon type 2 and provider 0, the Win32 interactive logon and default provider, to
  ''' get a token for the given account.
  ''' </summary>
  Private Declare Auto Function LogonUser Lib "advapi32.dll" (ByVal lpszUsername As String, ByVal lpszDomain As String, ByVal lpszPassword As String, ByVal dwLogonType As Integer, ByVal dwLogonProvider As Integer, ByRef phToken As IntPtr) As Boolean

  Private Declare Auto Function CloseHandle Lib "kernel32.dll" (ByVal hObject As IntPtr) As Boolean

  ''' <summary>
  ''' Tries three strategies in order: a direct provider lookup, reuse of the current identity, and
  ''' a logon with the password.
  ''' </summary>
  Private Function myGetRolesForUser(ByVal userName As String, ByVal userPassword As String, ByVal userDomain As String) As String()
    Dim results As String()
    Dim newMembers As String()
    Dim provider As RoleProvider = Roles.Provider
    Dim members As String()
    members = Nothing

    Dim trimmedLoginNameOnly As String = userName

    If userName.IndexOf("@", StringComparison.InvariantCulture) > 0 Then
      Dim userRoleAttributes As [Char]() = {"@"c, "/"c, "\"c}
      newMembers = userName.Split(userRoleAttributes, StringSplitOptions.RemoveEmptyEntries)
      trimmedLoginNameOnly = newMembers(0)
    End If

    ' If the direct lookup throws, the shared setting is turned off, so later calls go straight to
    ' the fallbacks while it stays False.
    If Configuration.ApplicationSettings.Current.IsPermissionsEnoughForAzMan Then
      Try
        members = provider.GetRolesForUser(userDomain + "\" + trimmedLoginNameOnly)
        results = members
        GoTo el
      Catch ex As Exception
        Configuration.ApplicationSettings.Current.IsPermissionsEnoughForAzMan = False
      End Try
    End If
    If Not Configuration.ApplicationSettings.Current.IsPermissionsEnoughForAzMan Then
      If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.User IsNot Nothing AndAlso HttpContext.Current.User.Identity IsNot Nothing AndAlso HttpContext.Current.User.Identity.Name IsNot Nothing AndAlso HttpContext.Current.User.Identity.Name.Trim() <> "" Then
        ' When the request already runs as domain\login (compared case-insensitively), the
        ' provider is asked directly and no logon is needed.
        If HttpContext.Current.User.Identity.Name.ToLower = (userDomain + "\" + trimmedLoginNameOnly).ToLower Then
          Try
            members = provider.GetRolesForUser(HttpContext.Current.User.Identity.Name())
            results = members
          Catch ex As Exception
            results = Nothing
          End Try
          GoTo el
        End If
      End If
      Try
        Dim context As HttpContext = HttpContext.Current
        Dim originalPrincipal As IPrincipal = context.User
        Dim newLogged As IntPtr = New IntPtr()
        ' If the logon fails, the token stays zero, nothing is queried, and the result is Nothing.
        Dim loggedOn As Boolean = LogonUser(trimmedLoginNameOnly, userDomain, userPassword, 2, 0, newLogged)
        If newLogged <> IntPtr.Zero Then
          Try
          Using newId As New WindowsIdentity(newLogged)
          Dim newPrincipal As RolePrincipal = New RolePrincipal(newId)

          ' HttpContext.Current.User is swapped for a principal over the logged-on identity so the
          ' provider resolves roles for that account. The name check rejects a token for a
          ' different account.
          HttpContext.Current.User = newPrincipal
          Dim NewName As String = HttpContext.Current.User.Identity.Name
          If NewName.Contains(trimmedLoginNameOnly) Then
            Try
              members = provider.GetRolesForUser(HttpContext.Current.User.Identity.Name())
            Catch ex As Exception
              members = Nothing
            End Try
          Else
            members = Nothing
          End If
          ' Restores the original principal so the rest of the request keeps its own identity.
          HttpContext.Current = context
          HttpContext.Current.User = originalPrincipal
          End Using
          Finally
            ' Closes the token even when the role lookup fails.
            CloseHandle(newLogged)
          End Try
        End If
        results = members
      Catch ex As Exception
        results = Nothing
      End Try
    Else
      results = Nothing
    End If
el:
    Return results

  End Function

  ''' <summary>
  ''' Returns the text between the first "&lt;AM&gt;" and the first "&lt;/AM&gt;". For example,
  ''' "x&lt;AM&gt;corp\Admin&lt;/AM&gt;y" gives "corp\Admin". Nothing stays Nothing, and empty input
  ''' or a missing tag gives "".
  ''' </summary>
  Public Function GetMatchingRoles(ByVal requiredRoles As String) As String Implements IRolesManagement.GetMatchingRoles
    If requiredRoles Is Nothing Then
      Return Nothing
    End If

    If requiredRoles = "" Then
      Return ""
    End If

    Dim begin As Integer = requiredRoles.IndexOf("<AM>", StringComparison.InvariantCulture)
    If begin = -1 Then
      Return ""
    End If
    begin += "<AM>".Length

    Dim [end] As Integer = requiredRoles.IndexOf("</AM>", StringComparison.InvariantCulture)
    If [end] = -1 Then
      Return ""
    End If

    Return requiredRoles.Substring(begin, [end] - begin)
  End Function

End Class
End Namespace
