' Authenticates web users against Active Directory and keeps the signed-in user's name,
' identifier, roles and domains in the ASP.NET session. Configured domain controller paths are
' parsed into providers, and each provider carries a list of lowercase domain labels. The domain
' in an account name decides which providers are used, and the first provider is used when the
' name has no domain. SetLoginInfo binds to each chosen provider with the given or integrated
' credentials, confirms the account with a directory search and gathers roles, while SetUser
' records a user without any bind. SetUser, Logout and SetLoginInfo raise log events through a
' delegate, so InitializeDelegate must be called before any of them.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.Mail
Imports System.IO
Imports System.DirectoryServices
Imports System.Collections
Imports System.Collections.Generic
Imports System.Web.Configuration
Imports System.Data.SqlClient
Imports System.Security.Principal
Imports BaseClasses
Imports BaseClasses.Utils
Imports BaseClasses.Data
Imports BaseClasses.Configuration
Imports BaseClasses.Web.UI

Namespace BaseClasses.Utils

    Public Class ActiveDirectorySecurity
        Implements ISecurity
        ''' <summary>
        ''' Holds a user while it is being built, before it is copied into the session. UserDomains
        ''' starts as an empty list rather than Nothing, so MakeUser can add to it directly.
        ''' </summary>
        Public Class UserRecord
            Public UserSID As String = ""
            Public UserRoles As String = ""
            Public UserName As String = ""
            Public UserDomains As New List(Of String)
        End Class

        ''' <summary>
        ''' Keeps the current user in session state under the keys UserId, UserRole, UserName and
        ''' UserDomains, so the user survives across requests even though the outer object may not.
        ''' </summary>
        Class CurrentUserRecord
            Dim sessionData As Hashtable
            Dim Session As System.Web.SessionState.HttpSessionState

            Property UserSID() As String
                Get
                    Return CType(Session("UserId"), String)
                End Get
                Set(ByVal value As String)
                    Session("UserId") = value
                End Set
            End Property

            Property UserRoles() As String
                Get
                    Return CType(Session("UserRole"), String)
                End Get
                Set(ByVal value As String)
                    Session("UserRole") = value
                End Set
            End Property

            Property UserName() As String
                Get
                    Return CType(Session("UserName"), String)
                End Get
                Set(ByVal value As String)
                    Session("UserName") = value
                End Set
            End Property

            ''' <summary>
            ''' Domains are stored in session as one string with a ';' after each entry, such as
            ''' "corp;example;". Reading splits that string and drops empty pieces, so a stored ""
            ''' comes back as Nothing rather than an empty list.
            ''' </summary>
            Property UserDomains() As List(Of String)
                Get

                    Dim domainList As String = CType(Session("UserDomains"), String)
                    Dim separatorChars() As Char = {";"c}
                    Dim members() As String = domainList.Split(separatorChars, StringSplitOptions.RemoveEmptyEntries)
                    If members.Length = 0 Then Return Nothing

                    Dim list As New List(Of String)
                    For Each member As String In members
                        list.Add(member)
                    Next
                    Return list
                End Get
                Set(ByVal value As List(Of String))

                    ' Nothing is stored as "", which the getter turns back into Nothing.
                    If value Is Nothing Then
                        Session("UserDomains") = ""
                    Else
                        Dim listAsStr As String = String.Empty
                        For Each domain As String In value
                            listAsStr &= domain & ";"
                        Next
                        Session("UserDomains") = listAsStr
                    End If


                End Set
            End Property

            ''' <summary>
            ''' Binds to the session of the current request, so an instance can only be created
            ''' while HttpContext.Current has session state.
            ''' </summary>
            Sub New()
                Session = HttpContext.Current.Session
            End Sub

            ''' <summary>
            ''' Blanks every session value. UserSID becomes Nothing, which GetUserStatus treats as
            ''' "no user".
            ''' </summary>
            Sub Clear()
                Me.UserSID = Nothing
                Me.UserRoles = ""
                Me.UserName = ""
                Me.UserDomains = Nothing
            End Sub
        End Class


        ''' <summary>
        ''' Created together with the security object, so constructing ActiveDirectorySecurity needs
        ''' a live request session.
        ''' </summary>
        Dim _CurrentUser As CurrentUserRecord = New CurrentUserRecord
        ''' <summary>
        ''' Receives the SettingIn, SetIn, LoggingIn, LoggedIn, LoggingOut and LoggedOut events.
        ''' Calling a method that invokes it before InitializeDelegate has set it would fail on a
        ''' null delegate.
        ''' </summary>
        Private _loggingInDelegate As BasePage.RaiseLogEventDelegate

        Public Sub InitializeDelegate(ByVal logDelegate As BasePage.RaiseLogEventDelegate) Implements ISecurity.InitializeDelegate
            _loggingInDelegate = logDelegate
        End Sub


        ''' <summary>
        ''' Records a user in the session without checking a password. Providers are chosen by the
        ''' domains in the name, and when no roles are passed, every domain of those providers gets
        ''' a NOT_ANONYMOUS role. A blank name returns False before any event is raised, and the
        ''' SettingIn event is not checked for Cancel.
        ''' </summary>
        Public Function SetUser(ByVal userName As String, ByVal Optional userID As String = "", ByVal Optional userRoles As String = "") As Boolean Implements ISecurity.SetUser
            If userName Is Nothing OrElse userName.Trim = "" Then Return False
            Dim loginInfo As New LogInEventArgs(Events.SettingIn, userName, userName, False)
            _loggingInDelegate.Invoke(loginInfo)
            Dim user As UserRecord = MakeUser(userName)
            Dim providersList As List(Of ADSIProvider) = GetADSIProviders()
            Dim usedProviders As New List(Of ADSIProvider)
            ' When no providers are configured, the session gets the domains from MakeUser and the
            ' roles stay "", even if roles were passed in.
            If providersList IsNot Nothing AndAlso providersList.Count > 0 Then
                If user.UserDomains Is Nothing Then

                    usedProviders.Add(providersList(0))
                    user.UserDomains = providersList(0).Domains

                Else
                    If user.UserDomains.Count = 0 Then
                        usedProviders.Add(providersList(0))
                        user.UserDomains = providersList(0).Domains
                    Else
                        ' A provider is added once for each of its domains that matches a user
                        ' domain, so it can appear more than once. The rolesList check below
                        ' removes those repeats.
                        For Each domainName As String In user.UserDomains
                            For Each provider In providersList
                                For Each dName As String In provider.Domains
                                    If dName.ToLower = domainName.ToLower Then
                                        usedProviders.Add(provider)
                                    End If
                                Next
                            Next
                        Next
                    End If
                End If

                ' For providers with domains corp and example, the default roles become
                ' "corp\NOT_ANONYMOUS;example\NOT_ANONYMOUS;".
                If userRoles Is Nothing OrElse userRoles.Trim = "" Then
                    Dim roleString As String = ""
                    Dim rolesList As New List(Of String)
                    For Each provider As ADSIProvider In usedProviders
                        For Each domainName As String In provider.Domains
                            If Not rolesList.Contains(domainName) Then rolesList.Add(domainName)
                        Next
                    Next
                    For Each domain As String In rolesList
                        roleString &= domain & "\NOT_ANONYMOUS" & ";"
                    Next
                    user.UserRoles = roleString
                Else
                    user.UserRoles = userRoles
                End If
            End If

            _CurrentUser.UserDomains = user.UserDomains
            _CurrentUser.UserName = user.UserName
            _CurrentUser.UserRoles = user.UserRoles
            _CurrentUser.UserSID = user.UserSID
            ' The SetIn event reports the raw name as the SID, because MakeUser stores the input
            ' unchanged there.
            loginInfo = New LogInEventArgs(Events.SetIn, user.UserSID, user.UserName, True)
            _loggingInDelegate.Invoke(loginInfo)
            Return True
        End Function

        ''' <summary>
        ''' Returns the bare account name for display, or "" when no user is in session.
        ''' </summary>
        Public Function GetUserStatus() As String Implements ISecurity.GetUserStatus
            If (_CurrentUser.UserSID Is Nothing) Then
                Return ""
            End If

            If _CurrentUser.UserName Is Nothing OrElse _CurrentUser.UserName.Trim() = "" Then
                Return ""
            End If
            Dim userName As String = _CurrentUser.UserName
            ' Only the part after the last separator is kept, so "CORP\jdoe" becomes "jdoe". A '/'
            ' is looked for before a '\'. The check is "> 0", so a separator in the first position
            ' is left in place.
            If userName.IndexOf("/", StringComparison.InvariantCulture) > 0 Then
                userName = userName.Substring(userName.LastIndexOf("/", StringComparison.InvariantCulture) + 1)
            ElseIf userName.IndexOf("\", StringComparison.InvariantCulture) > 0 Then
                userName = userName.Substring(userName.LastIndexOf("\", StringComparison.InvariantCulture) + 1)

            End If
            Return userName

        End Function

        ''' <summary>
        ''' A handler can cancel the LoggingOut event, and then False is returned and nothing is
        ''' cleared. The old name and SID are captured first, so the LoggedOut event can still
        ''' report them after the session is cleared.
        ''' </summary>
        Public Function Logout(ByVal page As BasePage) As Boolean Implements ISecurity.Logout

            Dim logoutInfo As LogInEventArgs
            Dim oldUser As String = ""
            Dim oldSID As String = ""
            If _CurrentUser.UserName Is Nothing OrElse _CurrentUser.UserName.Trim = "" Then
                logoutInfo = New LogInEventArgs(Events.LoggingOut)
            Else
                oldUser = _CurrentUser.UserName
                oldSID = _CurrentUser.UserSID
                logoutInfo = New LogInEventArgs(Events.LoggingOut, _CurrentUser.UserSID, _CurrentUser.UserName, True)
            End If

            _loggingInDelegate.Invoke(logoutInfo)
            If logoutInfo.Cancel Then Return False

            ' The session values are cleared before Abandon. Abandon only takes effect at the end
            ' of the request, so code that reads the session later in this request would otherwise
            ' still see the old user.
            RemoveCurrentUser()
            Dim sess As System.Web.SessionState.HttpSessionState = HttpContext.Current.Session
            sess.Abandon()

            logoutInfo = New LogInEventArgs(Events.LoggedOut, oldSID, oldUser, False)
            _loggingInDelegate.Invoke(logoutInfo)

            Return True


        End Function

        ''' <summary>
        ''' Raises a cancellable LoggingIn event, runs the directory login, then raises LoggedIn and
        ''' returns the login result. errorMessage receives any exception message from the bind or
        ''' search.
        ''' </summary>
        Function SetLoginInfo(ByVal userName As String, ByVal userPassword As String, ByRef errorMessage As String) As Boolean Implements ISecurity.SetLoginInfo


            Dim loginInfo As LogInEventArgs
            If userName Is Nothing OrElse userName.Trim = "" Then
                loginInfo = New LogInEventArgs(Events.LoggingIn)
            Else
                loginInfo = New LogInEventArgs(Events.LoggingIn, userName, userName, False)
            End If

            _loggingInDelegate.Invoke(loginInfo)
            If loginInfo.Cancel Then Return False

            Dim loginResult As Boolean = ADSILogin(userName, userPassword, errorMessage)

            ' LoggedIn is raised whether or not the login succeeded. It carries the user the
            ' session holds at this point, with the flag True, or the typed name with the flag
            ' False when the session has no user.
            If _CurrentUser.UserName Is Nothing OrElse _CurrentUser.UserName.Trim = "" Then
                loginInfo = New LogInEventArgs(Events.LoggedIn, userName, userName, False)
            Else
                loginInfo = New LogInEventArgs(Events.LoggedIn, _CurrentUser.UserSID, _CurrentUser.UserName, True)
            End If

            _loggingInDelegate.Invoke(loginInfo)
            Return loginResult
        End Function

        ''' <summary>
        ''' Role checking is handed entirely to the role manager configured in application settings.
        ''' </summary>
        Function ValidateCurrentUser(ByVal appRoles As String) As SecurityControls.ValidationResults Implements ISecurity.ValidateCurrentUser
            Return ApplicationSettings.Current.CurrentRoleManagement.ValidateUserRoles(appRoles)
        End Function

        ''' <summary>
        ''' One configured directory endpoint. LDAPString is the bind path, and Domains holds the
        ''' lowercase domain labels parsed from it and used to match user domains.
        ''' </summary>
        Public Structure ADSIProvider
            Public LDAPString As String
            Public Domains As List(Of String)
        End Structure

        Private Function GetADSIProviders() As List(Of ADSIProvider)
            Dim adsiProvidersStr As String = ApplicationSettings.Current.ADDomainControllers
            If adsiProvidersStr Is Nothing Then Return Nothing
            Dim separators1() As Char = {";"c}
            Dim providers() As String = adsiProvidersStr.Split(separators1, StringSplitOptions.RemoveEmptyEntries)
            Dim separators2() As Char = {"."c, ","c}
            Dim separators3() As Char = {"/"c}

            Dim providersList As New List(Of ADSIProvider)


            For Each provider As String In providers
                Dim domains As New List(Of String)
                Dim wrongProvider As Boolean = False
                Dim index As Integer = provider.IndexOf("LDAP://", StringComparison.InvariantCulture)


                Dim prov As New ADSIProvider
                If index = -1 Then
                    ' A bare "LDAP:" entry means the default directory of the machine. The path of
                    ' the searcher's default root takes the place of the entry, and any failure
                    ' while looking it up drops the entry.
                    If provider = "LDAP:" Then
                        Dim rootDSE As DirectoryEntry = Nothing
                        Try
                            Dim rootSearcher As New DirectorySearcher()
                            Dim rootPath As String = rootSearcher.SearchRoot.Path

                            rootDSE = New DirectoryEntry(rootPath)

                            provider = rootDSE.Path
                        Catch ex As Exception
                            wrongProvider = True
                        Finally
                            If rootDSE IsNot Nothing Then
                                Try
                                    rootDSE.Close()
                                    rootDSE.Dispose()
                                Catch ex As Exception
                                    'just to make sure to close it and eliminate the pool entry if possible
                                    ' no other exception handling needed.
                                End Try
                            End If
                        End Try

                    Else
                        wrongProvider = True
                    End If
                End If

                If Not wrongProvider Then

                    prov.LDAPString = provider


                    Dim tempStr As String() = provider.Substring(index + 7).Split(separators3, StringSplitOptions.RemoveEmptyEntries)

                    ' With a DN first, the last dc= label is left out when there are several.
                    ' "DC=corp,DC=example,DC=com" counts 3, so corp and example are added and com
                    ' is skipped when the count falls to 1. A single "DC=corp" gives corp.
                    If tempStr(0).ToLower.Contains("dc=") Then
                        Dim localProviders() As String = tempStr(0).ToLower.Split(separators2, StringSplitOptions.RemoveEmptyEntries)
                        Dim nrOfdcNames As Integer = 0
                        For Each tempProvider As String In localProviders
                            If tempProvider.Contains("dc=") Then nrOfdcNames += 1
                        Next
                        If nrOfdcNames > 1 Then
                            For Each tempProvStr As String In localProviders
                                If tempProvStr.Contains("dc=") Then
                                    Dim temp As String = tempProvStr.Substring(tempProvStr.IndexOf("dc=", StringComparison.InvariantCulture) + 3).ToLower
                                    If nrOfdcNames > 1 Then
                                        domains.Add(temp)
                                    End If
                                    nrOfdcNames -= 1
                                End If
                            Next
                        Else
                            For Each tempProvStr As String In localProviders
                                If tempProvStr.Contains("dc=") Then
                                    Dim temp As String = tempProvStr.Substring(tempProvStr.IndexOf("dc=", StringComparison.InvariantCulture) + 3).ToLower
                                    domains.Add(temp)
                                End If
                            Next

                        End If

                    ElseIf tempStr(0).ToLower.Contains(".") Then
                        Dim realms As String() = tempStr(0).ToLower.Split(separators2, StringSplitOptions.RemoveEmptyEntries)
                        For i As Integer = 0 To realms.Length - 2
                            domains.Add(realms(i).ToLower)
                        Next
                        If tempStr.Length = 2 Then
                            Dim realms1() As String = tempStr(1).ToLower.Split(separators2, StringSplitOptions.RemoveEmptyEntries)

                            Dim nrOfdcNames As Integer = 0
                            For Each tempProvider As String In realms1
                                If tempProvider.Contains("dc=") Then nrOfdcNames += 1
                            Next
                            If nrOfdcNames > 1 Then
                                For Each tempProvStr As String In realms1
                                    If tempProvStr.Contains("dc=") Then
                                        Dim temp As String = tempProvStr.Substring(tempProvStr.IndexOf("dc=", StringComparison.InvariantCulture) + 3).ToLower
                                        If Not domains.Contains(temp) And nrOfdcNames > 1 Then
                                            domains.Add(temp)
                                        End If
                                        nrOfdcNames -= 1
                                    End If
                                Next
                            Else
                                For Each tempProvStr As String In realms1
                                    If tempProvStr.Contains("dc=") Then
                                        Dim temp As String = tempProvStr.Substring(tempProvStr.IndexOf("dc=", StringComparison.InvariantCulture) + 3).ToLower
                                        domains.Add(temp)
                                    End If
                                Next
                            End If
                        End If
                    Else

                    End If


                    ' A provider with no parsed domains can never match a user, so it is not kept.
                    If domains.Count > 0 Then
                        prov.Domains = domains

                        Dim alreadyIn As Boolean = False
                        For Each provider2 As ADSIProvider In providersList
                            If provider2.LDAPString = prov.LDAPString Then
                                alreadyIn = True
                            End If
                        Next

                        If Not alreadyIn Then
                            providersList.Add(prov)
                        End If

                    End If
                End If
            Next

            Return providersList

        End Function

        Private Function MakeUser(ByVal uName As String) As UserRecord
            Dim user As New UserRecord
            Dim separators() As Char = {"."c}
            Dim accountSeparators() As Char = {"@"c, "/"c, "\"c}
            If uName.Contains("@") Then

                user.UserName = uName
                Dim tmp() As String = uName.Split(accountSeparators, StringSplitOptions.RemoveEmptyEntries)
                Dim provider() As String = If(tmp.Length > 1, tmp(1).ToLower.Split(separators, StringSplitOptions.RemoveEmptyEntries), New String() {}) 'this splits the domain name lets say dc.somehost.internal.com
                ' last is the index of the last label to keep. It is -2 when there is no domain
                ' after '@', -1 for a single label such as "corp", which is kept as it is, and
                ' otherwise it stops one label short of the end.
                Dim last As Integer = provider.Length - 2
                Select Case last
                    Case -2

                    Case -1
                        user.UserDomains.Add(provider(0))

                    Case Else
                        For i As Integer = 0 To last
                            user.UserDomains.Add(provider(i))
                        Next
                End Select
            Else
                ' Only the first two pieces are used, so for "CORP\sub\jdoe" the domain is corp
                ' and the name is sub.
                If uName.Contains("/") Or uName.Contains("\") Then
                    Dim tmp() As String = uName.Split(accountSeparators, StringSplitOptions.RemoveEmptyEntries)
                    If tmp.Length > 1 Then
                        user.UserDomains.Add(tmp(0).ToLower)
                        user.UserName = tmp(1)
                    Else
                        user.UserName = uName
                    End If
                Else
                    user.UserName = uName
                End If
            End If

            user.UserRoles = ""
            user.UserSID = uName

            Return user
        End Function

        Private Function GetRoleManagementType() As String
            Return ApplicationSettings.Current.RoleManagement
        End Function

        ''' <summary>
        ''' Escapes the characters that carry meaning in an LDAP search filter as a backslash and
        ''' two hex digits, so a typed name cannot change the filter. For example "a*b" becomes
        ''' "a\2ab". Nothing becomes "".
        ''' </summary>
        Private Shared Function EscapeLdapFilterValue(ByVal value As String) As String
            If value Is Nothing Then Return ""
            Dim sb As New System.Text.StringBuilder()
            For Each c As Char In value
                Select Case c
                    Case "\"c
                        sb.Append("\5c")
                    Case "*"c
                        sb.Append("\2a")
                    Case "("c
                        sb.Append("\28")
                    Case ")"c
                        sb.Append("\29")
                    Case ChrW(0)
                        sb.Append("\00")
                    Case Else
                        sb.Append(c)
                End Select
            Next
            Return sb.ToString()
        End Function


        ''' <summary>
        ''' Always returns True. It only blanks the session values and leaves ending the session to
        ''' the caller.
        ''' </summary>
        Private Function RemoveCurrentUser() As Boolean
            If _CurrentUser IsNot Nothing Then
                _CurrentUser.Clear()
            End If
            Return True
        End Function

        ''' <summary>
        ''' Authenticates against every provider that matches the user's domains. Success with any
        ''' one of them is enough, and roles from each successful provider are joined. The session
        ''' is written only when at least one provider found the account, and ErrMess holds the
        ''' message of the last exception raised by any provider.
        ''' </summary>
        Private Function ADSILogin(ByVal uName As String, ByVal uPass As String, ByRef ErrMess As String) As Boolean
            Dim roleString As String = ""
            Dim loginOk As Boolean = False

            Dim user As UserRecord
            ' When both name and password are blank, the Windows identity already authenticated
            ' for the request is used instead. It must be domain-qualified, such as "CORP\jdoe",
            ' so that a domain can pick a provider.
            If (uName Is Nothing OrElse uName.Trim = "") And (uPass Is Nothing OrElse uPass.Trim = "") Then
                If HttpContext.Current Is Nothing OrElse HttpContext.Current.User Is Nothing OrElse HttpContext.Current.User.Identity Is Nothing Then
                    Return False
                End If
                Dim id As IIdentity = HttpContext.Current.User.Identity
                If id Is Nothing OrElse Not id.IsAuthenticated OrElse id.Name Is Nothing OrElse id.Name.Trim = "" Then
                    Return False
                End If
                If id.Name.Contains("\") Or id.Name.Contains("/") Then
                    user = MakeUser(id.Name)
                Else
                    Return False
                End If

            ElseIf uPass Is Nothing OrElse uPass.Trim = "" Then
                Return False
            Else
                user = MakeUser(uName)
            End If

            Dim providersList As List(Of ADSIProvider) = GetADSIProviders()
            Dim usedProviders As New List(Of ADSIProvider)

            If providersList Is Nothing OrElse providersList.Count = 0 Then
                Return False
            End If
            If user.UserDomains Is Nothing Then
                usedProviders.Add(providersList(0))
                user.UserDomains = providersList(0).Domains
            Else
                If user.UserDomains.Count = 0 Then
                    usedProviders.Add(providersList(0))
                    user.UserDomains = providersList(0).Domains
                Else
                    For Each domainName As String In user.UserDomains
                        For Each provider In providersList
                            For Each dName As String In provider.Domains
                                If dName.ToLower = domainName.ToLower Then
                                    usedProviders.Add(provider)
                                End If
                            Next
                        Next
                    Next
                End If
            End If

            For Each provider As ADSIProvider In usedProviders

                Dim rootDSE As DirectoryEntry = Nothing
                Dim wrongLogin As Boolean = False

                Try
                    ' This branch is reached only from the integrated-identity case. Binding with
                    ' just the path uses the identity the process is running under, and
                    ' RefreshCache forces the bind to actually happen.
                    If uPass Is Nothing OrElse uPass.Trim = "" Then
                        uPass = ""
                        rootDSE = New DirectoryEntry(provider.LDAPString)
                        If rootDSE IsNot Nothing Then
                            rootDSE.RefreshCache()
                        End If

                    Else
                        Try
                            ' A bind or RefreshCache failure with the plain user name is retried
                            ' once with StringUtils.ModifyName applied to it. An exception from
                            ' that retry reaches the outer Catch and marks this provider as
                            ' failed.
                            rootDSE = New DirectoryEntry(provider.LDAPString, user.UserName, uPass)
                            If rootDSE Is Nothing Then
                                rootDSE = New DirectoryEntry(provider.LDAPString, StringUtils.ModifyName(user.UserName), uPass)
                            End If
                            If rootDSE IsNot Nothing Then
                                rootDSE.RefreshCache()
                            End If
                        Catch ex As Exception
                            If rootDSE IsNot Nothing Then
                                rootDSE.Dispose()
                            End If
                            rootDSE = New DirectoryEntry(provider.LDAPString, StringUtils.ModifyName(user.UserName), uPass)
                            If rootDSE IsNot Nothing Then
                                rootDSE.RefreshCache()
                            End If
                        End Try

                    End If

                    If rootDSE.Name Is Nothing OrElse rootDSE.Name.ToString.Contains("Logon failure") Then
                        wrongLogin = True
                    Else
                        Dim str As String

                        ' A name containing '@' is looked up by userPrincipalName, and any other
                        ' name by sAMAccountName. Both are escaped before they go into the filter.
                        If user.UserName.Contains("@") Then
                            str = "userPrincipalName=" + EscapeLdapFilterValue(user.UserName)
                        Else
                            str = "sAMAccountName=" + EscapeLdapFilterValue(user.UserName)
                        End If

                        Using search As DirectorySearcher = New DirectorySearcher(rootDSE, str)
                            If search.FindOne() IsNot Nothing Then
                                loginOk = True
                            Else
                                wrongLogin = True
                            End If
                        End Using

                    End If

                Catch ex As Exception
                    ErrMess = ex.Message
                    wrongLogin = True
                Finally
                    ' Closing and disposing in Finally releases the connection for every provider,
                    ' whether the login worked or not. Errors during cleanup are ignored so they
                    ' cannot hide the login result.
                    If rootDSE IsNot Nothing Then
                        Try
                            rootDSE.Close()
                            rootDSE.Dispose()
                        Catch ex As Exception
                            'just to make sure to close it and eliminate the pool entry if possible
                            ' no other exception handling needed.
                        End Try
                    End If
                End Try
                If Not wrongLogin Then
                    Dim rolTmp As String = ""
                    Try
                        Dim tmpPass As String = uPass
                        ' Under the "ProprietoryRoles" setting the role manager is given an empty
                        ' password rather than the user's.
                        If ApplicationSettings.Current.RoleManagement = "ProprietoryRoles" Then
                            tmpPass = ""
                        End If
                        rolTmp = ApplicationSettings.Current.CurrentRoleManagement.GetUserRoles(user.UserName, tmpPass, provider.LDAPString, provider.Domains.ToArray())
                    Catch ex As Exception
                        For Each domainName As String In provider.Domains
                            rolTmp &= ";" & domainName & "\NOT_ANONYMOUS"
                        Next
                    End Try
                    If rolTmp Is Nothing OrElse rolTmp.Trim = "" Then
                        rolTmp = ""
                        For Each domainName As String In provider.Domains
                            rolTmp &= ";" & domainName & "\NOT_ANONYMOUS"
                        Next
                    End If
                    roleString &= rolTmp
                End If
            Next

            ' Failed providers add no roles, and a login where no provider succeeded leaves the
            ' existing session untouched.
            If Not loginOk Then Return False

            user.UserRoles = roleString
            _CurrentUser.UserDomains = user.UserDomains
            _CurrentUser.UserName = user.UserName
            _CurrentUser.UserRoles = user.UserRoles
            _CurrentUser.UserSID = user.UserSID

            Return True

        End Function

    End Class
End Namespace
