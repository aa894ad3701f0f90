' Decides whether the current web user may open a page, given a required-roles string, and reads a
' user's Active Directory group names. ValidateUserRoles takes one of two paths. When
' SecurityControls reports a current user name, it derives candidate domain names and compares the
' user's role string against the required roles. Otherwise it looks only at the roles mapped to
' the request identity's domain and admits through the ANONYMOUS, NOT_ANONYMOUS and Everyone
' markers. GetUserRoles binds to the directory, collects CN names from memberOf and, if
' configured, from nested groups, and returns them as ;domain\role entries, the same shape
' ValidateUserRoles builds for its NOT_ANONYMOUS fallback. GetMatchingRoles pulls the <WUG>
' section out of a required-roles string.
#Region " Imports "

Imports System
Imports System.DirectoryServices

Imports System.Web
Imports System.Web.SessionState
Imports System.Collections.Generic
Imports System.Data.Odbc
Imports System.Text

Imports BaseClasses.Configuration
Imports BaseClasses.Data
Imports BaseClasses.Resources

#End Region

Namespace BaseClasses.Utils

    Public Class ActiveDirectoryGroups
        Implements IRolesManagement

#Region "Class Member Declarations"

        Private currentProviderCS As String

#End Region

        Public Sub setProvider(ByVal connStr As String)

            currentProviderCS = connStr
        End Sub

        ''' <summary>
        ''' Returns Validated_inRole, Validated_not_inRole or NotValidated. The signed-in branch
        ''' yields only the first two, the identity branch only Validated_inRole or NotValidated, so
        ''' Validated_not_inRole never comes from the identity branch.
        ''' </summary>
        Public Function ValidateUserRoles(ByVal roles As String) As SecurityControls.ValidationResults Implements Utils.IRolesManagement.ValidateUserRoles

#Region "check SimpleSecurity configuration"

            ' Setting AuthenticationType to None, or passing no roles at all, admits every user
            ' before any identity is looked at.
            If (ApplicationSettings.Current.AuthenticationType = "None" OrElse roles Is Nothing OrElse roles.Trim = "") Then
                Return SecurityControls.ValidationResults.Validated_inRole
            End If

#End Region

            Dim requiredRolesForDomains As String

            Dim ingoreChars() As Char = {","c, ";"c}
            Dim domainChars() As Char = {"\"c, "/"c}

            Dim userName As String = ""
            Dim userDomain As String = ""
            Dim domain As String

            ' Read only in the ActiveDirectory branch below, where the session key UserDomains is
            ' split on semicolons into the domain list.
            Dim currentSession As HttpSessionState = System.Web.HttpContext.Current.Session

            Dim activeDirectoryUserName As String = SecurityControls.GetCurrentUserName()

            ' A non-empty name from SecurityControls chooses the role-comparison path; an empty
            ' one falls through to the marker checks on the request identity.
            If (activeDirectoryUserName IsNot Nothing AndAlso activeDirectoryUserName.Trim <> "") = True Then

                ' User is running in Windows authentication mode
                Dim domainList As New List(Of String)
                Dim currentAuthType As String = BaseClasses.Configuration.ApplicationSettings.Current.AuthenticationType

                ' Session domains are used only under ActiveDirectory authentication; other types
                ' go straight to guessing domains from the user name.
                If currentAuthType = "ActiveDirectory" Then

                    Dim domx As String = CStr(currentSession("UserDomains"))
                    Dim domainSeparators() As Char = {";"c}
                    ' RemoveEmptyEntries drops blank pieces, so a value such as sales;;hq; yields
                    ' just sales and hq.
                    Dim domarr() As String = domx.Split(domainSeparators, StringSplitOptions.RemoveEmptyEntries)

                    If ((domarr IsNot Nothing) AndAlso domarr.Length > 0) Then

                        For Each indom As String In domarr

                            domainList.Add(indom)

                        Next

                    End If
                End If

                Dim nbx As Char() = {"."c}
                Dim chars2 As Char() = {"@"c, "/"c, "\"c}
                Dim dotdelims() As String
                Dim namePiece() As String

                ' Domains are guessed from the user name only when the session supplied none.
                If (domainList.Count = 0) Then

                    If activeDirectoryUserName.Contains("@") Then

                        'We could be getting the FQ user domain out of the responses
                        'they give on the account info page
                        namePiece = activeDirectoryUserName.Split(chars2, StringSplitOptions.RemoveEmptyEntries)
                        ' dotdelims gets the lower-cased labels after the @, and all but the last
                        ' label become domains.
                        dotdelims = namePiece(1).ToLower.Split(nbx, StringSplitOptions.RemoveEmptyEntries)
                        Dim ndomain As Integer
                        Dim j As Integer

                        ndomain = dotdelims.Length() - 2

                        Select Case ndomain

                            Case -2
                            Case -1
                                domainList.Add(dotdelims(0))
                            Case Else
                                For j = 0 To ndomain

                                    domainList.Add(dotdelims(j))

                                Next
                        End Select
                    Else

                        If (activeDirectoryUserName.Contains("/") Or activeDirectoryUserName.Contains("\")) Then

                            namePiece = activeDirectoryUserName.Split(chars2, StringSplitOptions.RemoveEmptyEntries)
                            domainList.Add(namePiece(0).ToLower)

                        End If
                    End If
                End If

                Dim MymachineUserIsMemberOf As String = SecurityControls.GetCurrentUserRoles()

                ' When no roles are known for the user, each domain contributes a
                ' ;domain\NOT_ANONYMOUS entry, so a user in domains sales and hq is treated as
                ' ;sales\NOT_ANONYMOUS;hq\NOT_ANONYMOUS. With no domains the string stays empty.
                If MymachineUserIsMemberOf Is Nothing OrElse MymachineUserIsMemberOf.Trim = "" Then

                    Dim OutputRoles As String = ""

                    For Each domainName As String In domainList

                        OutputRoles &= ";" & domainName & "\NOT_ANONYMOUS"

                    Next

                    MymachineUserIsMemberOf = OutputRoles

                End If

                ' The match itself, including how domainList is used, is left to
                ' SecurityControls.CompareRoleStrings1; this method only maps its Boolean to the
                ' two Validated results.
                If SecurityControls.CompareRoleStrings1(MymachineUserIsMemberOf, roles, domainList) Then

                    Return SecurityControls.ValidationResults.Validated_inRole

                Else

                    Return SecurityControls.ValidationResults.Validated_not_inRole

                End If

            Else

                ' User is not running in Windows authentication mode

                If ((HttpContext.Current IsNot Nothing)) AndAlso (HttpContext.Current.User IsNot Nothing) AndAlso (HttpContext.Current.User.Identity IsNot Nothing) AndAlso (HttpContext.Current.User.Identity.Name IsNot Nothing) Then
                    ' Only the identity name is used, and userDomain stays empty when any link in
                    ' the HttpContext chain is missing.
                    Dim identity As System.Security.Principal.IIdentity = HttpContext.Current.User.Identity
                    userDomain = identity.Name
                End If

                If (userDomain Is Nothing OrElse userDomain.Trim = "") Then
                    domain = Nothing
                Else

                    ' A name without a backslash or slash leaves domain as Nothing, the same as an
                    ' empty name.
                    If userDomain.Contains("\") Or userDomain.Contains("/") Then
                        Dim domUser() As String = userDomain.Split(domainChars, StringSplitOptions.RemoveEmptyEntries)
                        domain = domUser(0).ToLower()
                    Else
                        domain = Nothing
                    End If

                End If

                ' Every check below is a case-sensitive substring test on the roles text that
                ' SystemUtils.GetAppRolesForDomain returns for this domain.
                requiredRolesForDomains = SystemUtils.GetAppRolesForDomain(roles, domain)

                ' NO_ACCESS passed as no one is allowed access to this page
                If (requiredRolesForDomains.Contains("NO_ACCESS")) = True Then
                    ' NO_ACCESS is checked before any admitting marker, so it wins even when
                    ' Everyone or ANONYMOUS is also listed.
                    Return SecurityControls.ValidationResults.NotValidated
                End If

                ' NOT_ANONYMOUS passed as authenticated users allowed access to this page
                If (requiredRolesForDomains.Contains("NOT_ANONYMOUS")) = True Then

                    Dim indexOfNOT_AN As Integer = requiredRolesForDomains.IndexOf("NOT_ANONYMOUS", StringComparison.InvariantCulture)
                    Dim indexOfAN As Integer = requiredRolesForDomains.IndexOf("ANONYMOUS", StringComparison.InvariantCulture)
                    ' An ANONYMOUS inside NOT_ANONYMOUS starts four characters in, after NOT_, so
                    ' a first ANONYMOUS not at indexOfNOT_AN + 4 comes earlier, outside that
                    ' NOT_ANONYMOUS. For ANONYMOUS;NOT_ANONYMOUS the indexes are 10 and 0, and 0
                    ' differs from 14.
                    If (indexOfAN <> (indexOfNOT_AN + 4)) = True Then
                        Return SecurityControls.ValidationResults.Validated_inRole
                    End If
                    ' Any further standalone "ANONYMOUS" after that first one also admits the user;
                    ' one inside a later NOT_ANONYMOUS is skipped. Otherwise
                    ' NOT_ANONYMOUS alone does not admit a user on this path, and only Everyone
                    ' can.
                    indexOfAN = requiredRolesForDomains.IndexOf("ANONYMOUS", indexOfAN + 2, StringComparison.InvariantCulture)
                    ' For NOT_ANONYMOUS;ANONYMOUS the first check sees 4 = 0 + 4. The search from
                    ' 6 then finds 14, and the four characters before it are OUS; rather than
                    ' NOT_, so the loop stops and the user is admitted.
                    While (indexOfAN >= 4 AndAlso String.CompareOrdinal(requiredRolesForDomains, indexOfAN - 4, "NOT_", 0, 4) = 0)
                        indexOfAN = requiredRolesForDomains.IndexOf("ANONYMOUS", indexOfAN + 2, StringComparison.InvariantCulture)
                    End While

                    If (indexOfAN <> -1) = True Then
                        Return SecurityControls.ValidationResults.Validated_inRole
                    End If

                Else

                    ' Without NOT_ANONYMOUS, any occurrence of ANONYMOUS admits.
                    If (requiredRolesForDomains.Contains("ANONYMOUS")) = True Then
                        Return SecurityControls.ValidationResults.Validated_inRole
                    End If

                End If

                ' Everyone passed as all users including anonymous allowed access to this page
                If (requiredRolesForDomains.Contains("Everyone")) = True Then
                    Return SecurityControls.ValidationResults.Validated_inRole
                End If

                ' Reached when no admitting marker matched, including when only NOT_ANONYMOUS is
                ' listed.
                Return SecurityControls.ValidationResults.NotValidated

            End If

        End Function

        ''' <summary>
        ''' Returns Nothing when any step inside the Try throws or the searcher yields no
        ''' collection. Otherwise it returns a string with a leading semicolon that lists each role
        ''' once per domain.
        ''' </summary>
        Public Function GetUserRoles(ByVal user As String, ByVal password As String, ByVal providerCS As String, ByVal domains() As String) As String Implements Utils.IRolesManagement.GetUserRoles

            Dim sReturn As String = ""

            Dim root As DirectoryEntry = Nothing

            Dim tmpRoles As New List(Of String)

            Dim ds As DirectorySearcher = Nothing
            Dim src As System.DirectoryServices.SearchResultCollection = Nothing

            Try

                ' connect to active directory server
                If (password Is Nothing OrElse password.Trim() = "") Then
                    ' Without a password the entry binds with the process's own security context.
                    ' RefreshCache forces the bind, so connection failures surface here and reach
                    ' the outer Catch.
                    root = New DirectoryEntry(providerCS)
                    If (Not root Is Nothing) Then
                        root.RefreshCache()
                    End If
                Else
                    ' If binding with the name as given throws, the bind is retried once with
                    ' StringUtils.ModifyName(user); a failed retry reaches the outer Catch, and
                    ' the method returns Nothing.
                    Try
                        root = New DirectoryEntry(providerCS, user, password)
                        If (root Is Nothing) Then
                            root = New DirectoryEntry(providerCS, StringUtils.ModifyName(user), password)
                        End If
                        If (Not root Is Nothing) Then
                            root.RefreshCache()
                        End If
                    Catch ex As Exception
                        root = New DirectoryEntry(providerCS, StringUtils.ModifyName(user), password)
                        If (Not root Is Nothing) Then
                            root.RefreshCache()
                        End If

                    End Try
                End If

                ' find account definition

                Dim searchString As String

                ' A name containing @ is matched as a userPrincipalName and any other as an
                ' sAMAccountName; escaping makes characters such as * or ( match literally.
                If user.Contains("@") Then
                    searchString = "userPrincipalName" & "=" & EscapeLdapFilterValue(user)
                Else
                    searchString = "sAMAccountName" & "=" & EscapeLdapFilterValue(user)
                End If

                ds = New DirectorySearcher(root, searchString)

                ds.PropertiesToLoad.Clear()
                ' Only the memberof attribute is loaded, which is all the loops below read.
                ds.PropertiesToLoad.Add("memberof")

                If (ds Is Nothing) Then
                    Return Nothing
                End If

                ds.SearchScope = SearchScope.Subtree
                ' Setting a page size makes the search paged, so FindAll can return more results
                ' than one server page holds.
                ds.PageSize = SecurityConstants.ADPageSize

                src = ds.FindAll()

                If (src Is Nothing) Then
                    Return Nothing
                End If

                Dim sr As SearchResult
                Dim objCollection As ResultPropertyValueCollection
                Dim obj As Object
                Dim strObj As String

                ' Each memberOf value is a distinguished name. GetADSIroles turns it into its CN
                ' values, and tmpRoles keeps the first copy of each name in the order found.
                For Each sr In src

                    objCollection = sr.Properties("memberOf")
                    If (objCollection.Count > 0) Then

                        For Each obj In objCollection

                            For Each strObj In GetADSIroles(obj.ToString())
                                If (Not tmpRoles.Contains(strObj)) Then
                                    tmpRoles.Add(strObj)
                                End If
                            Next

                        Next

                    End If
                Next

                If (BaseClasses.Configuration.ApplicationSettings.Current.SearchNestedGroups) Then
                    ' search nested AD groups
                    If (tmpRoles.Count <> 0) Then

                        ' The direct groups are copied into nestedList because tmpRoles grows
                        ' inside the loop, and a List cannot be changed while it is enumerated.
                        ' Only the direct groups are iterated here; their ancestors come from the
                        ' recursion in GetResultsList.
                        Dim nestedList As New List(Of String)
                        nestedList.AddRange(tmpRoles)
                        For Each s As String In nestedList
                            ' ds is reused, and GetResultsList replaces its Filter, so after this
                            ' loop the searcher no longer holds the user filter.
                            Dim iList As List(Of String) = GetResultsList(s, ds)
                            If (Not iList Is Nothing) Then
                                For Each s1 As String In iList
                                    If (Not tmpRoles.Contains(s1)) Then
                                        tmpRoles.Add(s1)
                                    End If
                                Next
                            End If
                        Next

                    End If

                End If

                ' Every successful lookup includes NOT_ANONYMOUS, so an authenticated user with no
                ' groups still yields one role per domain.
                If Not tmpRoles.Contains("NOT_ANONYMOUS") Then
                    tmpRoles.Add("NOT_ANONYMOUS")
                End If

            Catch ex As Exception
                ' Any failure in binding, searching or parsing is reported as Nothing rather than
                ' an empty string, and the Finally block still runs first.
                Return Nothing
            Finally

                If Not src Is Nothing Then
                    src.Dispose()
                End If
                If Not ds Is Nothing Then
                    ds.Dispose()
                End If

                ' Errors while closing the entry are swallowed so that they cannot replace the
                ' method's result.
                If Not (root Is Nothing) Then
                    Try
                        root.Close()
                        root.Dispose()
                    Catch ex As Exception
                        ' ignore exception
                    End Try
                End If
            End Try

            ' Runs after cleanup and outside the Try. Each role is prefixed by each domain, so
            ' domains sales and hq with roles Admins and NOT_ANONYMOUS give
            ' ;sales\Admins;sales\NOT_ANONYMOUS;hq\Admins;hq\NOT_ANONYMOUS, and an empty domains
            ' array gives an empty string.
            For Each domainStr In domains

                For Each role As String In tmpRoles

                    role = domainStr & "\" & role
                    sReturn &= ";" & role

                Next

            Next

            Return sReturn

        End Function

        ''' <summary>
        ''' Starts a fresh visited list for each top-level group, so a group reached while expanding
        ''' one direct group may be expanded again for another.
        ''' </summary>
        Private Function GetResultsList(ByVal groupName As String, ByVal ds As System.DirectoryServices.DirectorySearcher) As List(Of String)
            Return GetResultsList(groupName, ds, New List(Of String))
        End Function

        ''' <summary>
        ''' Returns the CN names of every group that groupName belongs to, directly or through
        ''' further membership, or Nothing when there are none. visited is shared across the
        ''' recursion, so a cycle such as A in B and B in A stops instead of recursing forever.
        ''' </summary>
        Private Function GetResultsList(ByVal groupName As String, ByVal ds As System.DirectoryServices.DirectorySearcher, ByVal visited As List(Of String)) As List(Of String)

            visited.Add(groupName)
            Dim rList As New List(Of String)

            ' The search is by CN alone, so every object with that CN anywhere under the
            ' searcher's root contributes its memberOf values.
            ds.Filter = "CN=" & EscapeLdapFilterValue(groupName)

            Dim src As System.DirectoryServices.SearchResultCollection = ds.FindAll()

            If (Not src Is Nothing) Then

                Dim sr As SearchResult
                Dim objCollection As ResultPropertyValueCollection
                Dim obj As Object
                Dim strObj As String

                For Each sr In src

                    objCollection = sr.Properties("memberOf")
                    If (objCollection.Count > 0) Then

                        For Each obj In objCollection

                            For Each strObj In GetADSIroles(obj.ToString)
                                ' A name already in this list is not added again, and a group
                                ' already expanded in this lookup is not expanded again.
                                ' Repeats can still enter through AddRange, and the caller
                                ' drops them.
                                If (Not rList.Contains(strObj)) Then
                                    rList.Add(strObj)
                                    Dim iList As List(Of String) = Nothing
                                    If (Not visited.Contains(strObj)) Then
                                        iList = GetResultsList(strObj, ds, visited)
                                    End If
                                    If (Not iList Is Nothing) Then
                                        rList.AddRange(iList)
                                    End If

                                End If
                            Next

                        Next
                    End If
                Next
                src.Dispose()

            End If
            If (rList.Count > 0) Then
                Return rList
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Replaces backslash, asterisk, parentheses and NUL with a backslash and two hex digits
        ''' and copies every other character unchanged, so a*b becomes a\2ab; Nothing is returned as
        ''' Nothing.
        ''' </summary>
        Private Shared Function EscapeLdapFilterValue(ByVal value As String) As String

            If value Is Nothing Then
                Return value
            End If

            Dim sb As New StringBuilder()
            For Each ch As Char In value
                Select Case ch
                    Case "\"c
                        sb.Append("\5c")
                    Case "*"c
                        sb.Append("\2a")
                    Case "("c
                        sb.Append("\28")
                    Case ")"c
                        sb.Append("\29")
                    Case ControlChars.NullChar
                        sb.Append("\00")
                    Case Else
                        sb.Append(ch)
                End Select
            Next
            Return sb.ToString()

        End Function

        ''' <summary>
        ''' Collects the text of every CN= component in a distinguished name, in order and without
        ''' repeats, so CN=Sales,CN=Users,DC=x gives Sales and Users while OU and DC parts are
        ''' skipped.
        ''' </summary>
        Private Function GetADSIroles(ByVal strObj As String) As List(Of String)

            Dim olist As New List(Of String)

            Dim st As Integer = 0
            Dim ed As Integer
            Dim pp As Integer
            Dim nd As Integer

            ed = strObj.Length - 1

            While (True)

                ' IndexOf returns -1 when no CN= remains, which makes st equal 2. A CN= with at
                ' most one character after it puts st at or past the last index. Both cases return
                ' what has been collected.
                st = strObj.IndexOf("CN=", st, StringComparison.InvariantCulture) + 3

                If (st = 2 Or st >= ed) Then

                    Return olist

                End If

                Dim test As Char() = strObj.ToCharArray()

                pp = strObj.IndexOf(",", st, StringComparison.InvariantCulture)

                ' A comma preceded by a backslash is escaped and belongs to the value, so the
                ' search moves on to the next comma.
                While (pp > 0 AndAlso test(pp - 1) = "\")

                    pp = strObj.IndexOf(",", pp + 1, StringComparison.InvariantCulture)

                End While

                nd = pp - 1

                ' With no closing comma, pp is -1 and nd becomes -2, so the value runs to the end
                ' of the string.
                If (nd < 0) Then
                    nd = ed
                End If

                Dim rolex As String = ""
                For j As Integer = st To nd

                    ' A backslash is dropped when it starts the value or the previous character is
                    ' not a backslash, so Smith\, J becomes Smith, J.
                    If (test(j) = "\" AndAlso (j <= st OrElse test(j - 1) <> "\")) = False Then
                        rolex &= test(j)
                    End If
                Next

                ' The next CN= search starts from the value's last character, past everything
                ' already read.
                st = nd

                ' A value is added only when StringUtils.ContainsInvariant reports -1 for it
                ' against olist.
                If (StringUtils.ContainsInvariant(olist, rolex) = -1) Then

                    olist.Add(rolex)

                End If

            End While
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the text between the first &lt;WUG&gt; and the first &lt;/WUG&gt;, so
        ''' x&lt;WUG&gt;a;b&lt;/WUG&gt;y gives a;b. Nothing gives Nothing, while an empty string or
        ''' a missing tag gives an empty string.
        ''' </summary>
        Public Function GetMatchingRoles(ByVal requiredRoles As String) As String Implements Utils.IRolesManagement.GetMatchingRoles

            If (requiredRoles Is Nothing) Then
                Return Nothing
            End If
            If (requiredRoles = "") Then
                Return ""
            End If
            Dim startIndex As Integer = requiredRoles.IndexOf("<WUG>", StringComparison.InvariantCulture)
            If (startIndex = -1) Then
                Return ""
            End If
            startIndex += "<WUG>".Length
            Dim endIndex As Integer = requiredRoles.IndexOf("</WUG>", StringComparison.InvariantCulture)
            If (endIndex = -1) Then
                Return ""
            End If
            Return requiredRoles.Substring(startIndex, (endIndex - startIndex))

        End Function

    End Class

End Namespace
