' Decides whether the current user meets a required-roles string for SharePoint-based security,
' and supplies user roles and the SharePoint part of a role specification. Required roles and user
' roles use the same format: entries split by commas or semicolons, each either "site|role" or a
' bare role. GetHashRoles turns that format into a Hashtable from site name to a list of roles,
' and bare roles go under "All Sites". ValidateUserRoles first applies the tokens NO_ACCESS,
' NOT_ANONYMOUS, ANONYMOUS and Everyone found under "All Sites". It then requires a logged-in user
' and passes both tables to CompareHash, which succeeds on the first shared role.
#Region "Imports statements"

Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.SessionState
Imports System.Data.OracleClient
Imports System.Web.UI.WebControls
Imports BaseClasses
Imports BaseClasses.Configuration
Imports BaseClasses.Data
Imports BaseClasses.Utils
Imports BaseClasses.Resources
Imports BaseClasses.Utils.StringUtils
Imports BaseClasses.Web.UI

Imports System.Web.Configuration

#End Region

Namespace BaseClasses.Utils
	
	Public Class SharePointGroups
		Implements BaseClasses.Utils.IRolesManagement

        ''' <summary>
        ''' NotValidated is returned only when logging in could still grant access, and any
        ''' exception during the check gives Validated_not_inRole.
        ''' </summary>
        Public Function ValidateUserRoles(ByVal roles As String) As BaseClasses.Utils.SecurityControls.ValidationResults Implements BaseClasses.Utils.IRolesManagement.ValidateUserRoles

            Dim appHash As Hashtable

            Try

                ' With authentication off, or nothing required, every caller passes, anonymous
                ' ones included.
                If ApplicationSettings.Current.AuthenticationType = "None" OrElse roles Is Nothing OrElse roles.Trim() = "" Then
                    Return SecurityControls.ValidationResults.Validated_inRole
                End If

                Dim seps() As Char = New Char() {","c, ";"c}
                Dim roleSeps() As String = {"|"}
                Dim currentSite As String = ""
                Dim role As String = ""

                Dim state As HttpSessionState = HttpContext.Current.Session
                Dim currentUser = SecurityControls.GetCurrentUserID()

                appHash = GetHashRoles(roles)
                ' A string of only separators, or of entries with more than one "|", parses to an
                ' empty table and counts as no requirement.
                If appHash.Count = 0 Then
                    Return SecurityControls.ValidationResults.Validated_inRole
                End If

                'logged in user must be
                If appHash.ContainsKey("All Sites") Then
                    Dim lSitesList As List(Of String) = DirectCast(appHash("All Sites"), List(Of String))
                    ' NO_ACCESS is tested first, so it refuses everyone even when other tokens are
                    ' listed beside it.
                    If lSitesList.Contains("NO_ACCESS") Then
                        Return SecurityControls.ValidationResults.Validated_not_inRole
                    End If
                    If lSitesList.Contains("NOT_ANONYMOUS") AndAlso lSitesList.Contains("ANONYMOUS") Then
                        Return SecurityControls.ValidationResults.Validated_inRole
                    End If
                    ' A logged-in user passes here with no role check; an anonymous one gets
                    ' NotValidated, meaning a login may help.
                    If lSitesList.Contains("NOT_ANONYMOUS") Then
                        If Not (currentUser Is Nothing) AndAlso currentUser.Trim() <> "" Then
                            'logged in
                            Return SecurityControls.ValidationResults.Validated_inRole
                        Else
                            Return SecurityControls.ValidationResults.NotValidated
                        End If
                    End If
                    ' Logged-in users are refused outright rather than asked to log in again.
                    If lSitesList.Contains("ANONYMOUS") Then
                        If currentUser Is Nothing OrElse currentUser.Trim() = "" Then
                            'loggedout
                            Return SecurityControls.ValidationResults.Validated_inRole
                        Else
                            Return SecurityControls.ValidationResults.Validated_not_inRole
                        End If
                    End If
                    ' When none of the tokens apply, the All Sites roles are still matched against
                    ' the user's roles below.
                    If lSitesList.Contains("Everyone") Then
                        Return SecurityControls.ValidationResults.Validated_inRole
                    End If

                End If

                ' From here an actual role match is needed, which an anonymous user cannot have.
                If currentUser Is Nothing OrElse currentUser.Trim() = "" Then
                    'user is not logged in
                    Return SecurityControls.ValidationResults.NotValidated
                End If

                Dim userRoles As String = SecurityControls.GetCurrentUserRoles()
                ' A logged-in user with no roles cannot match, so the answer is a refusal rather
                ' than a login request.
                If userRoles Is Nothing OrElse userRoles.Trim() = "" Then
                    Return SecurityControls.ValidationResults.Validated_not_inRole
                End If

                'hash the string
                Dim usrHash As Hashtable
                usrHash = GetHashRoles(userRoles)

                ' Example: required "Admins;Site1|Members" and user "Site1|Members" share Members
                ' under Site1, so the user is in role.
                If CompareHash(usrHash, appHash) Then
                    Return SecurityControls.ValidationResults.Validated_inRole
                Else
                    Return SecurityControls.ValidationResults.Validated_not_inRole
                End If

            Catch ex As Exception
                Return SecurityControls.ValidationResults.Validated_not_inRole
            End Try

        End Function

        ''' <summary>
        ''' Tries three rules in order: a role under All Sites matches that role held under any user
        ''' site; a required key containing "{" matches only the identical user key; other keys
        ''' match every user key whose text before "{" equals them. In the last two rules, Everyone
        ''' under the key admits any user who has it. Both tables must come from GetHashRoles, since
        ''' values are cast to List(Of String).
        ''' </summary>
        Private Function CompareHash(ByVal usrRoles As Hashtable, ByVal appRoles As Hashtable) As Boolean
            Dim usrLst As List(Of String)
            Dim appLst As List(Of String)
            Dim appKey As String
            Dim usrKey As String

            If appRoles.Count = 0 Then
                'no app then everyone is "in"
                Return True
            End If

            If appRoles.ContainsKey("All Sites") Then
                appLst = DirectCast(appRoles("All Sites"), List(Of String))
                If Not appLst Is Nothing AndAlso appLst.Count > 0 Then
                    ' Example: required "Admins" puts Admins under All Sites, so a user holding
                    ' "Site2|Admins" passes here.
                    For Each lSite As String In appLst
                        For Each itm As Object In usrRoles.Values
                            usrLst = DirectCast(itm, List(Of String))
                            If usrLst.Contains(lSite) Then
                                Return True
                            End If
                        Next
                    Next
                End If
            End If

            For Each app_key As Object In appRoles.Keys
                appKey = CType(app_key, String)
                'Check for subsite first
                If appKey.IndexOf("{") >= 0 AndAlso usrRoles.ContainsKey(appKey) Then
                    If DirectCast(appRoles.Item(appKey), List(Of String)).Contains("Everyone") Then
                        Return True
                    End If
                    'for a particular site, check the specific roles
                    For Each itm As String In DirectCast(appRoles.Item(appKey), List(Of String))
                        If DirectCast(usrRoles.Item(appKey), List(Of String)).Contains(itm) Then
                            Return True
                        End If
                    Next
                Else
                    'check parent site as wellas any lists in the parent site.
                    For Each usrKey In usrRoles.Keys
                        ' Example: required key "Site1" matches user keys "Site1" and "Site1{X}",
                        ' so roles held on either count.
                        If If(usrKey.IndexOf("{") >= 0, usrKey.Substring(0, usrKey.IndexOf("{")), usrKey) = appKey Then
                            If DirectCast(appRoles.Item(appKey), List(Of String)).Contains("Everyone") Then
                                Return True
                            End If
                            For Each itm As String In DirectCast(appRoles.Item(appKey), List(Of String))
                                If DirectCast(usrRoles.Item(usrKey), List(Of String)).Contains(itm) Then
                                    Return True
                                End If
                            Next
                        End If
                    Next
                End If
            Next

            Return False

        End Function

        ''' <summary>
        ''' Convert the string to a hash
        ''' </summary>
        Public Shared Function GetHashRoles(ByVal appRoles As String) As Hashtable
            ' Site keys and role names are compared exactly and case-sensitively, and a Nothing
            ' argument is not handled, so callers pass a string.
            Dim seps() As Char = New Char() {","c, ";"c}
            Dim roleSeps() As String = {"|"}
            Dim appHash As Hashtable = New Hashtable()

            'split roles by comma
            Dim roles As String() = appRoles.Split(seps, StringSplitOptions.RemoveEmptyEntries)

            Dim role As String = ""
            Dim currentSite As String = ""
            Dim currentRoles As String = ""

            'no roles
            If roles Is Nothing OrElse roles.Length = 0 Then
                Return appHash
            End If

            For Each role In roles

                'get current site 
                Dim siteRole As String() = role.Split(roleSeps, StringSplitOptions.RemoveEmptyEntries)
                currentSite = ""
                currentRoles = ""
                ' Empty pieces are dropped by the split, so "|y" and "y|" count as one part and
                ' land under All Sites; three or more parts leave the site blank and the entry is
                ' skipped.
                If siteRole IsNot Nothing AndAlso siteRole.Length = 2 Then
                    currentSite = siteRole(0).Trim()
                    currentRoles = siteRole(1).Trim()
                ElseIf siteRole IsNot Nothing AndAlso siteRole.Length = 1 Then
                    'all site
                    currentSite = "All Sites"
                    currentRoles = siteRole(0).Trim()
                End If

                If currentSite = "" OrElse currentRoles = "" Then
                    Continue For
                End If

                ' A role already listed for a site is not added twice. Example: "A|x, y; A|x; A|z"
                ' gives A → [x, z] and All Sites → [y].
                If appHash.ContainsKey(currentSite) AndAlso DirectCast(appHash(currentSite), List(Of String)).Contains(currentRoles) = False Then
                    'Add additional roles to the site list
                    DirectCast(appHash(currentSite), List(Of String)).Add(currentRoles)
                ElseIf Not appHash.ContainsKey(currentSite) Then
                    'Just add a hash key with list
                    Dim lstRoles As New List(Of String)
                    lstRoles.Add(currentRoles)
                    appHash.Add(currentSite, lstRoles)
                End If

            Next
            Return appHash

        End Function

        ''' <summary>
        ''' Returns the roles reported by the SharePoint function object in the application
        ''' settings, or "" when that object is not set.
        ''' </summary>
        Public Function GetUserRoles(ByVal userName As String, ByVal password As String, ByVal providerCS As String, ByVal domains() As String) As String Implements BaseClasses.Utils.IRolesManagement.GetUserRoles
            'in case of SharePoint we get the user roles from the site itself
            Dim userRoles As String = ""
            If Not ApplicationSettings.Current.CurrentSharePointFunctions Is Nothing Then
                userRoles = ApplicationSettings.Current.CurrentSharePointFunctions.GetUserRoles()
            End If
            Return userRoles
        End Function

        ''' <summary>
        ''' Returns the text between the first "&lt;SP&gt;" and the first "&lt;/SP&gt;": "" if
        ''' either is missing, Nothing only for a Nothing argument. Example:
        ''' "a&lt;SP&gt;Site1|Owners&lt;/SP&gt;b" gives "Site1|Owners". The closing tag must follow
        ''' the opening one, otherwise Substring gets a negative length and throws.
        ''' </summary>
        Public Function GetMatchingRoles(ByVal requiredRoles As String) As String Implements BaseClasses.Utils.IRolesManagement.GetMatchingRoles
            'this function returns the matching roles between a list of roles and the current users roles from the current Web application 
            Dim startPos As Integer
            Dim endPos As Integer

            If requiredRoles Is Nothing Then
                Return Nothing
            ElseIf requiredRoles = "" Then
                Return ""
            End If

            startPos = requiredRoles.IndexOf("<SP>", StringComparison.InvariantCulture)
            If startPos = -1 Then
                Return ""
            End If
            startPos = startPos + "<SP>".Length
            endPos = requiredRoles.IndexOf("</SP>", StringComparison.InvariantCulture)
            If endPos = -1 Then
                Return ""
            End If
            Return requiredRoles.Substring(startPos, endPos - startPos)

        End Function

    End Class

End Namespace
