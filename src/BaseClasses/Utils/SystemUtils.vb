Imports BaseClasses.Utils.StringUtils
Imports BaseClasses.Data
Imports Newtonsoft.Json
Imports System.Xml
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI.WebControls
Imports System.Web.UI


Namespace BaseClasses.Utils
#Region "SystemUtils Class"
	''' <summary>
	''' This class contains utility functions.
	''' </summary>
	Public Class SystemUtils

#Region "Class Variables"
		' Many functions in this class use the page context. 
		Public SysPage As Web.UI.BasePage
		Public SysPageServer As HttpServerUtility
		Public SysPageRequest As HttpRequest
		Public SysPageResponse As HttpResponse
		Public SysPageSession As HttpSessionState
		Public sessionData As Hashtable

		' If for whatever reason pages are using multiple databases, this value should be pushed down to the database level only
		' The page ApplicationId should be removed.
		Public pageApplicationId As Integer

		' Constants for the role strings.
		Public Const ROLE_NO_ACCESS As String = "NO_ACCESS"
		Public Const ROLE_ANONYMOUS As String = "ANONYMOUS"
		Public Const ROLE_NOT_ANONYMOUS As String = "NOT_ANONYMOUS"
		Public Const ROLE_EVERYONE As String = "Everyone"
		''' <summary>
		''' SplitRolesString and SetLoginInfo use a literal ";", so changing this constant alone
		''' does not change how stored roles are split.
		''' </summary>
		Public Const ROLE_DELIMITER As String = ";"
		''' <summary>
		''' GetAppRolesForDomain also treats this character as a domain separator, alongside
		''' ROLE_DOMAIN_SEPARATOR.
		''' </summary>
		Public Const ROLE_ESCAPE_CHAR As Char = "\"c
		''' <summary>
		''' This starts with a single backslash followed by 'C', which escaped custom names never
		''' contain. A prefixed reserved name therefore cannot collide with an encoded custom name.
		''' </summary>
		Public Const CUSTOM_ROLE_PREFIX As String = "\CUSTOM_"
		Public Const ROLE_SITE_SEPARATOR As String = "|"
		Public Const ROLE_DOMAIN_SEPARATOR As String = "/"

		''' <summary>
		''' This shared field is built once, when the class is first used; each instance copies it
		''' in the constructor.
		''' </summary>
		Public Shared ERR_TRANSACTION_ERROR_MSG As String = "<BR/><BR/><H1 ALIGN=CENTER>" + Resources.RU.GetErrMsg(Resources.RU.ErrRes.AccessData) _
		  + "</H1><P ALIGN=CENTER>" + Resources.RU.GetStdMsg(Resources.RU.StdMsg.ContactSystemAdministrator) + "</P><BR/><BR/>"

		Private transactionObj As Object
		Public shouldRollBackTransaction As Boolean
		Public shouldDisplayTransactionError As Boolean
		Public transactionErrorMsg As String

#End Region ' Class Variables

#Region "Constructor"
		''' <summary>
		''' Creates a new SystemUtils object for the given page.
		''' </summary>
		Public Sub New(ByVal page As System.Web.UI.Page)
			' The page must derive from BasePage; any other page type makes this cast throw.
			Me.SysPage = CType(page, Web.UI.BasePage)
			Me.SysPageServer = page.Server
			Me.SysPageRequest = page.Request
			Me.SysPageResponse = page.Response
			Me.SysPageSession = page.Session
			' IsLoggedIn also loads sessionData. If reading the role throws, the stored login is
			' replaced with the anonymous one instead of failing the constructor.
			If Me.IsLoggedIn() Then
				Try
					Me.GetUserRole()
				Catch e As Exception
					Me.ClearLoginInfo()
				End Try
			End If

			transactionObj = DBNull.Value
			shouldRollBackTransaction = False
			shouldDisplayTransactionError = True
			' Reassigning this field changes the message for this instance only.
			Me.transactionErrorMsg = ERR_TRANSACTION_ERROR_MSG

		End Sub
#End Region

#Region "Identity/Authentication Related Code"

		' The next five methods handle login and information about the logged-in user.  
		' You should NOT call ctx.Session("UserId") directly, 
		' instead you should call the methods below to ensure proper handling of the information.

		''' <summary>
		''' Returns true if the current user has logged in via the login page.
		''' </summary>
		Public Function IsLoggedIn() As Boolean

			' Every call reloads sessionData from the session. GetUserRole, GetUserID and
			' GetUserName read sessionData only after calling this.
			Me.sessionData = CType(Me.SysPageSession("LoginInfo"), Hashtable)
			If Not IsNothing(Me.sessionData) Then
				Dim userId As String = CType(Me.sessionData("UserId"), String)
				' Len of Nothing is 0, so a missing UserId counts as not logged in.
				If Len(userId) > 0 Then
					Return True
				End If
			Else
				' A session with no LoginInfo gets an anonymous entry written to it. An entry that
				' exists but has an empty UserId is left as is.
				Me.ClearLoginInfo()
			End If

			Return False
		End Function

		''' <summary>
		''' Clears the login info.
		''' </summary>
		Public Sub ClearLoginInfo()
			Me.SetLoginInfo(Nothing, Nothing, Nothing, Nothing)
		End Sub
		''' <summary>
		''' Sets the login info.  To clear pass in blank or Nothing for userId.
		''' </summary>
		Public Sub SetLoginInfo(ByVal userId As String, ByVal userName As String, ByVal userTableName As String, ByVal userRoles As String)
			Dim loginInfo As New Hashtable()
			' Blank and Nothing both take the anonymous branch. Empty strings are stored rather
			' than Nothing, so the getters return "".
			If Len(userId) > 0 Then
				loginInfo.Add("UserId", userId)
				loginInfo.Add("UserName", userName)
				loginInfo.Add("UserTable", userTableName)
				loginInfo.Add("UserRole", userRoles)
			Else
				loginInfo.Add("UserId", "")
				loginInfo.Add("UserName", "")
				loginInfo.Add("UserTable", "")
				loginInfo.Add("UserRole", ROLE_ANONYMOUS)
			End If

			' A new Hashtable replaces the session entry, so references to the old one keep the
			' old values.
			Me.SysPageSession("LoginInfo") = loginInfo
			Me.sessionData = loginInfo
		End Sub

		Public Function SetLoginInfo(ByVal userName As String, ByVal userPassword As String, ByRef errorMessage As String) As Boolean
			Dim loginOK As Boolean = False
			' errorMessage changes only when the lookup throws. A wrong password or rejected input
			' returns False and leaves it untouched.
			Dim userIdentityRecord As IUserIdentityRecord = SystemUtils.GetUserInfo(userName, userPassword, errorMessage)
			loginOK = Not IsNothing(userIdentityRecord)

			If loginOK Then
				Dim userRoles() As String = userIdentityRecord.GetUserRoles()
				Dim loginRoles As String = ""
				' NOT_ANONYMOUS always ends up in the stored roles, and only once. Roles
				' {"Admin","Sales"} become "NOT_ANONYMOUS;Admin;Sales". With no roles the result
				' is "NOT_ANONYMOUS;", and its trailing delimiter later splits into an extra empty
				' entry.
				If Not IsNothing(userRoles) AndAlso Array.IndexOf(userRoles, SystemUtils.ROLE_NOT_ANONYMOUS) >= 0 Then
				Else
					loginRoles = SystemUtils.ROLE_NOT_ANONYMOUS + ";"
				End If
				If Not IsNothing(userRoles) Then
					loginRoles = loginRoles + String.Join(";", userRoles)
				End If

				Dim loginTable As String = userIdentityRecord.TableAccess.TableDefinition.Name
				' LogOut runs before the new login is stored, so whatever it clears cannot touch
				' the values written on the next line.
				Me.SysPage.LogOut()
				Me.SetLoginInfo(userIdentityRecord.GetUserId(), userName, loginTable, loginRoles)
				Return True
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Returns the loginId for the currently logged in user.
		''' </summary>
		Public Function GetLoginId() As String
			' Returns Nothing when not logged in, unlike GetUserID and GetUserName, which return
			' "".
			Return Me.GetUserLoginId()

		End Function

		Private Function GetUserLoginId() As String
			Dim loginId As String
			If Not Me.IsLoggedIn() Then
				Return Nothing
			End If

			Dim userIdentityTable As IUserIdentityTable = CType(BaseClasses.Configuration.ApplicationSettings.Current.GetUserIdentityTable, IUserIdentityTable)
			Dim filter As BaseFilter = Nothing
			Dim where As ColumnValueFilter = BaseFilter.CreateUserIdFilter(userIdentityTable, CStr(Me.GetUserID()))
			Dim rc As Integer
			' Reads the record at index 0, so the stored UserId is expected to still match a row.
			Dim userIdentityRecord As IUserIdentityRecord = CType(userIdentityTable.GetRecordList(filter, where, Nothing, New OrderBy(False, False), 0, 1, rc)(0), IUserIdentityRecord)

			loginId = userIdentityRecord.GetUserName()
			Return loginId

		End Function


		''' <summary>
		''' Returns the role for the currently logged in user.  If the user isn't logged in, returns "ANONYMOUS".
		''' </summary>
		''' <returns>ANONYMOUS if not logged in</returns>
		Public Function GetUserRole() As String
			If Not Me.IsLoggedIn() Then
				Return ROLE_ANONYMOUS
			End If

			Return CStr(sessionData("UserRole"))
		End Function

		Public Shared Function SplitRolesString(ByVal roles As String) As String()
			' Splits on a literal ";" without trimming or unescaping, so "A;;B" yields an empty
			' middle entry.
			Return Split(roles, ";")
		End Function

		Public Shared Function SplitRolesStringToArray(ByVal roles As String) As String()
			Dim list() As String = Split(roles, SystemUtils.ROLE_DELIMITER)
			If Not list Is Nothing AndAlso list.Length > 0 Then
				For i As Integer = 0 To list.Length - 1
					' Each entry is trimmed, so " Admin ; Sales" gives {"Admin","Sales"}.
					list(i) = list(i).Trim
				Next
			End If
			Return list
		End Function

		Public Shared Function EncodeCustomRole(ByVal role As String) As String
			' Backslashes are doubled before ';' becomes "\S". In the other order, the backslash
			' of each "\S" would be doubled too. Example: "a;b\c" becomes "a\Sb\\c". A Nothing
			' role throws here.
			If role.IndexOf("\"c) >= 0 OrElse role.IndexOf(SystemUtils.ROLE_DELIMITER) >= 0 Then
				role = role.Replace("\", "\\")
				role = role.Replace(SystemUtils.ROLE_DELIMITER, "\S")
			End If
			' Only exact, case-sensitive matches of the reserved names get the prefix, so a custom
			' role named ANONYMOUS never acts like the built-in one.
			Select Case role
				Case SystemUtils.ROLE_ANONYMOUS, SystemUtils.ROLE_NOT_ANONYMOUS, SystemUtils.ROLE_NO_ACCESS
					role = SystemUtils.CUSTOM_ROLE_PREFIX + role
			End Select
			Return role
		End Function

		''' <summary>
		''' Returns True if the user has at least one role that is allowed access to the data object.
		''' </summary>
		''' <param name="requiredRoles">The allowed roles.  An EVERYONE value is implied for blank or null values.</param>
		''' <param name="userRoles">A list of the user's roles. "NO_ACCESS" should not be included in this list.  
		''' An EVERYONE value is always implied for authenticated users and need not be included in this list.</param>
		''' <returns>True if the user has at least one role that is allowed access to the data object.</returns>
		Public Function IsUserHasAllowedRole(ByVal requiredRoles As String, ByVal userRoles As String) As Boolean

			' An EVERYONE value is implied by the Access security model when roles is Nothing or is an empty string.
			If Len(requiredRoles) < 1 Then Return True

			' An empty user role list is checked as if the user were anonymous.
			If Len(userRoles) < 1 Then
				userRoles = ROLE_ANONYMOUS
			End If

			Dim requiredRolesArray() As String = SplitRolesString(requiredRoles)
			Dim userRolesArray() As String = SplitRolesString(userRoles)

			' NO_ACCESS overrides every other required or user role.
			If Array.IndexOf(requiredRolesArray, ROLE_NO_ACCESS) >= 0 Then
				Return False ' No Access!
			End If

			' When NOT_ANONYMOUS is required, any user role other than ANONYMOUS passes. Example:
			' required "Admin;NOT_ANONYMOUS" with user "Sales" gives True, and with user
			' "ANONYMOUS" gives False.
			Dim notAnonymous As Boolean = Array.IndexOf(requiredRolesArray, ROLE_NOT_ANONYMOUS) >= 0
			For Each userRole As String In userRolesArray
				If notAnonymous AndAlso userRole <> SystemUtils.ROLE_ANONYMOUS Then
					Return True
				End If

				' The match is exact and case-sensitive, with no trimming. Required "Admin; Sales"
				' does not match a user role "Sales". "Everyone" gets no special handling here; it
				' matches only when the user list contains it.
				If Array.IndexOf(requiredRolesArray, userRole) >= 0 Then
					Return True
				End If
			Next

			Return False
		End Function


		''' <summary>
		''' Retrieves current user's UserID.  Returns blank string if not logged in.
		''' </summary>
		Public Function GetUserID() As String
			If Not Me.IsLoggedIn() Then
				Return ""
			End If

			Return CStr(sessionData("UserId"))
		End Function

		''' <summary>
		''' Retrieves current user's user name.  Returns blank string if not logged in.
		''' </summary>
		Public Function GetUserName() As String
			If Not Me.IsLoggedIn() Then
				Return ""
			End If

			Return CStr(sessionData("UserName"))
		End Function

		''' <summary>
		''' Sets the information about the current user in the DataAccessSettings.
		''' </summary>
		Public Sub SetDataAccessSettings()
			Dim d As DataAccessSettings = DataAccessSettings.Current
			' These values come from SecurityControls, not from this instance's sessionData.
			d.SignedInUserId = SecurityControls.GetCurrentUserID()
			d.SignedInUserName = SecurityControls.GetCurrentUserName()
		End Sub

		''' <summary>
		''' Set a DataAccessSettings parameter.
		''' </summary>
		Public Sub SetDataAccessSettingsParameterValue(ByVal param As String, ByVal val As String)
			' Any existing entry is removed first, so the call replaces the value instead of
			' adding a second one.
			RemoveDataAccessSettingsParameterValue(param)
			Dim d As DataAccessSettings = DataAccessSettings.Current
			d.Add(param, val)
		End Sub

		''' <summary>
		''' Retrieves a parameter in the DataAccessSettings
		''' </summary>
		Public Function GetDataAccessSettingsParameterValue(ByVal param As String) As String
			Dim d As DataAccessSettings = DataAccessSettings.Current
			' DirectCast throws if the stored value is not a String.
			Dim val As String = DirectCast(d(param), String)
			Return val
		End Function

		''' <summary>
		''' Removes a parameter in the DataAccessSettings
		''' </summary>
		Public Sub RemoveDataAccessSettingsParameterValue(ByVal param As String)
			Dim d As DataAccessSettings = DataAccessSettings.Current
			If d.ContainsKey(param) Then
				d.Remove(param)
			End If
		End Sub

		''' <summary>
		''' Rolls back the page's current database transaction, if there is one.
		''' </summary>
		Public Sub RollBackTransaction()
			DbUtils.RollBackTransaction()
		End Sub

		''' <summary>
		''' This method is called when an unhandled exception is encountered in the error handler.
		''' It shows the transaction error message in an alert and ends the response.
		''' </summary>
		Public Sub RedirectToErrorPage(ByVal errorMsg As String)
			MiscUtils.RegisterJScriptAlert(SysPage, "UnableToEndTransactionAlert", Me.transactionErrorMsg)
			' Response.End aborts the request, so code after a call to this method does not run.
			Me.SysPageResponse.End()
		End Sub

		''' <summary>
		''' Generates an opening tag that attaches an onkeypress event handler to the specified control,
		''' so that the form submit key press is handled by the client script.
		''' </summary>
		''' <param name="c">The control for which to add this event handler.  Does nothing if the control is null.</param>
		Public Function GenerateEnterKeyCaptureBeginTag(ByVal c As Control) As String
			If IsNothing(c) Then
				Return ""
			End If

			' The ':' separators in UniqueID become '$'. The handler's result is negated, so the
			' keypress is cancelled whenever the handler returns true.
			Dim generatedTag As String = String.Format("<div onkeypress=""return (!Fev_HandleFormSubmitKeyPress('{0}', event));"" >", _
				c.UniqueID.Replace(":", "$"))
			Return generatedTag
		End Function

		''' <summary>
		''' When using the infinite scroll feature, this method generates the script to determine the pageSize value which begins with a "_" 
		''' The generated expression will be used in querystring values for sort related callbacks.
		''' </summary>
		''' <param name="c">The control; passed from the <#= Tablename #>Grid control script</param>
		Public Function InfinitePagination(ByVal c As Control) As String
			If IsNothing(c) Then
				Return ""
			End If

			' This part of function provides the variable to identify pageSize used with infinite scroll
			If c.ID.ToString.Equals("_PageSize") Then
				Dim addPageSize As String = c.UniqueID.Replace(":", "$")
				' Example: UniqueID "ctl00$Main$_PageSize" becomes "ctl00_Main__PageSize".
				addPageSize = addPageSize.Replace("$", "_")
				addPageSize = addPageSize
				Return addPageSize
			End If

			' This part of function provides the variable to identify frames used with infinite scroll
			If c.ID.ToString.Equals("Infiniteframe") Then
				Dim addPageFrame As String = c.UniqueID.Replace(":", "$")
				addPageFrame = addPageFrame.Replace("$", "_")
				addPageFrame = addPageFrame
				Return addPageFrame
			End If
			Dim j As Integer = 0
			Dim loop_ As String = "True"
			Dim loop_f As Boolean = True
			Dim PaginationAdd As String
			PaginationAdd = ""

			Dim ctl As Control = c
			Dim finder As Type

			' The walk starts at the parent, so c itself is never tested. It stops at the first
			' ancestor with a base type named BaseApplicationTableControl, matched by name in any
			' namespace. An ancestor with ID "OrdersTable" gives "OrdersTableGrid"; with no such
			' ancestor the result is "".
			Do Until loop_ = "False"
				If ctl.Parent IsNot Nothing Then
					ctl = ctl.Parent
					' A string compared with Nothing is compared with "", so ancestors with an
					' empty ClientID are skipped.
					If ctl.ClientID <> Nothing AndAlso loop_f = True Then
						finder = ctl.GetType.BaseType
						Do While Not (finder Is Nothing)
							If finder.Name.Equals("BaseApplicationTableControl") Then
								PaginationAdd = ctl.ID + "Grid"
								finder = Nothing
								loop_f = False
								loop_ = "False"
							Else
								finder = finder.BaseType
							End If
						Loop
					End If
				Else
					loop_ = "False"
				End If
			Loop

			Return PaginationAdd
		End Function

		''' <summary>
		''' See the comments with GenerateEnterKeyCaptureBeginTag.
		''' </summary>
		''' <param name="c">The control for which to add this event handler.  Does nothing if the control is null.</param>
		Public Function GenerateEnterKeyCaptureEndTag(ByVal c As Control) As String
			' Returns "" for Nothing, just as the begin tag does, so the pair stays balanced.
			If IsNothing(c) Then
				Return ""
			End If

			Return "</div>"

		End Function


		' Sample method for generating increment and decrement buttons which are collapsed into current cell space
		' when the input keyboard is not focused on the TextBox being decorated. 
		Public Function GenerateIncrementDecrementButtons(ByVal isFrameWork20 As Boolean, ByVal controlToDeal As Control, _
		 ByVal controlType As String, ByVal pattern As String, ByVal subPattern As String, ByVal info As String, ByVal role As String) As String
			' Unlike the overload below, this one uses controlToDeal before any null check. It
			' must not be Nothing and must sit on a BasePage. Buttons render only for
			' Validated_inRole.
			Dim validateReturnValue As SecurityControls.ValidationResults = CType(controlToDeal.Page, BaseClasses.Web.UI.BasePage).CurrentSecurity.ValidateCurrentUser(role)
			If validateReturnValue = SecurityControls.ValidationResults.Validated_inRole Then
				Return GenerateIncrementDecrementButtons(isFrameWork20, controlToDeal, controlType, pattern, subPattern, info)
			Else
				Return ""
			End If
		End Function

		' Sample method for generating increment and decrement buttons which are collapsed into current cell space
		' when the input keyboard is not focused on the TextBox being decorated. 
		Public Function GenerateIncrementDecrementButtons(ByVal isFrameWork20 As Boolean, ByVal controlToDeal As Control, _
		 ByVal controlType As String, ByVal pattern As String, ByVal subPattern As String, ByVal info As String) As String

			If IsNothing(controlToDeal) Then
				Return ""
			End If


			' Control types match case-insensitively; unknown types return "".
			Dim ctrlType As String = StringUtils.InvariantUCase(controlType)
			Dim generatedTag As String = ""
			Dim ctrlClientId As String = controlToDeal.ClientID

			Dim generatedFrNum1 As String = ""

			Select Case ctrlType
				Case StringUtils.InvariantUCase("PaginationTextBox1")
					' The increment link passes 38 and the decrement link passes 40. Both
					' pagination cases emit identical markup.
					generatedTag = String.Format("<td class=""prbg""><a onclick=""if(checkDisable(document.getElementById('{0}')))adjustPageSize(document.getElementById('{0}'),38,1,999);"" onmouseover=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonBarIncrementOver.gif';"" onmouseout=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonBarIncrement.gif';"" title=""Increment""><img src=""../Images/ButtonBarIncrement.gif"" border=""0"" alt=""Increment""/></a><br/><a onclick=""if(checkDisable(document.getElementById('{0}')))adjustPageSize(document.getElementById('{0}'),40,1,999);"" onmouseover=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonBarDecrementOver.gif';"" onmouseout=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonBarDecrement.gif';"" title=""Decrement""><img src=""../Images/ButtonBarDecrement.gif"" border=""0"" alt=""Decrement""/></a></td>", ctrlClientId)
				Case StringUtils.InvariantUCase("PaginationTextBox2")
					generatedTag = String.Format("<td class=""prbg""><a onclick=""if(checkDisable(document.getElementById('{0}')))adjustPageSize(document.getElementById('{0}'),38,1,999);"" onmouseover=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonBarIncrementOver.gif';"" onmouseout=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonBarIncrement.gif';"" title=""Increment""><img src=""../Images/ButtonBarIncrement.gif"" border=""0"" alt=""Increment""/></a><br/><a onclick=""if(checkDisable(document.getElementById('{0}')))adjustPageSize(document.getElementById('{0}'),40,1,999);"" onmouseover=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonBarDecrementOver.gif';"" onmouseout=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonBarDecrement.gif';"" title=""Decrement""><img src=""../Images/ButtonBarDecrement.gif"" border=""0"" alt=""Decrement""/></a></td>", ctrlClientId)
				Case StringUtils.InvariantUCase("DateTextBox")
					Dim strPattern As String = ""
					' pattern is concatenated into a String.Format template, so braces in it make
					' the later Format call throw. An empty or Nothing pattern falls back to
					' "m/d/yyyy".
					If Not IsNothing(pattern) AndAlso pattern <> "" Then
						strPattern = pattern
					Else
						strPattern = "m/d/yyyy"
					End If

					If BaseClasses.Configuration.ApplicationSettings.Current.CurrentSharePointFunctions IsNot Nothing _
					   AndAlso BaseClasses.Configuration.ApplicationSettings.Current.CurrentSharePointFunctions.IsSPContextPresent Then
						' Inside a SharePoint context the span uses a 1px font and top alignment;
						' otherwise it uses 4px.
						generatedFrNum1 = "<span style=""font-size:1px;padding:0px;vertical-align:top""><a onclick=""if(checkDisable(document.getElementById('{0}'))) DateFormat(document.getElementById('{0}'),document.getElementById('{0}').value,38,'" + strPattern + "');"" onmouseover=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonIncrementOver.gif';"" onmouseout=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonIncrement.gif';"" title =""Increment""><img src=""../Images/ButtonIncrement.gif"" border=""0"" alt=""Increment"" style=""display: block; padding-bottom: 2px;""/></a><a onclick=""if(checkDisable(document.getElementById('{0}')))DateFormat(document.getElementById('{0}'),document.getElementById('{0}').value,40,'" + strPattern + "');"" onmouseover=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonDecrementOver.gif';"" onmouseout=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonDecrement.gif';"" title =""Decrement""><img src=""../Images/ButtonDecrement.gif"" border=""0"" alt=""Decrement""/></a></span>"
					Else
						generatedFrNum1 = "<span style=""font-size:4px;padding:0px;""><a onclick=""if(checkDisable(document.getElementById('{0}'))) DateFormat(document.getElementById('{0}'),document.getElementById('{0}').value,38,'" + strPattern + "');"" onmouseover=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonIncrementOver.gif';"" onmouseout=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonIncrement.gif';"" title =""Increment""><img src=""../Images/ButtonIncrement.gif"" border=""0"" alt=""Increment"" style=""display: block; padding-bottom: 2px;""/></a><a onclick=""if(checkDisable(document.getElementById('{0}')))DateFormat(document.getElementById('{0}'),document.getElementById('{0}').value,40,'" + strPattern + "');"" onmouseover=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonDecrementOver.gif';"" onmouseout=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonDecrement.gif';"" title =""Decrement""><img src=""../Images/ButtonDecrement.gif"" border=""0"" alt=""Decrement""/></a></span>"
					End If
					generatedTag = String.Format(generatedFrNum1, ctrlClientId)
				Case StringUtils.InvariantUCase("CurrencyTextBox")
					Dim strPattern As String = ""
					Dim strSubPattern As String = ""
					Dim strInfo As Boolean = True
					' pattern, subPattern and info are used only when all three are non-empty;
					' otherwise "$", "." and True apply. Nothing equals "" in Visual Basic, so a
					' Nothing info also takes the defaults. Boolean.Parse throws for anything
					' other than "True" or "False". Braces in either pattern make Format throw.
					If Not IsNothing(pattern) AndAlso pattern <> "" AndAlso Not IsNothing(subPattern) AndAlso subPattern <> "" AndAlso info <> "" Then
						strPattern = pattern
						strSubPattern = subPattern
						strInfo = Boolean.Parse(info)
					Else
						strPattern = "$"
						strSubPattern = "."
					End If

					If BaseClasses.Configuration.ApplicationSettings.Current.CurrentSharePointFunctions IsNot Nothing _
						AndAlso BaseClasses.Configuration.ApplicationSettings.Current.CurrentSharePointFunctions.IsSPContextPresent Then
						generatedFrNum1 = "<span style=""font-size:1px;padding:0px;vertical-align:top""><a onclick=""if(checkDisable(document.getElementById('{0}')))adjustCurrency(document.getElementById('{0}'),38,'" + strPattern + "','" + strSubPattern + "','" + strInfo.ToString() + "');"" onmouseover=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonIncrementOver.gif';"" onmouseout=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonIncrement.gif';"" title =""Increment""><img src=""../Images/ButtonIncrement.gif"" border=""0"" alt=""Increment"" style=""display: block; padding-bottom: 2px;""/></a><a onclick=""if(checkDisable(document.getElementById('{0}')))adjustCurrency(document.getElementById('{0}'),40,'" + strPattern + "','" + strSubPattern + "', '" + strInfo.ToString() + "');"" onmouseover=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonDecrementOver.gif';"" onmouseout=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonDecrement.gif';"" title =""Decrement""><img src=""../Images/ButtonDecrement.gif"" border=""0"" alt=""Decrement""/></a></span>"
					Else
						generatedFrNum1 = "<span style=""font-size:1px;padding:0px;""><a onclick=""if(checkDisable(document.getElementById('{0}')))adjustCurrency(document.getElementById('{0}'),38,'" + strPattern + "','" + strSubPattern + "','" + strInfo.ToString() + "');"" onmouseover=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonIncrementOver.gif';"" onmouseout=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonIncrement.gif';"" title =""Increment""><img src=""../Images/ButtonIncrement.gif"" border=""0"" alt=""Increment"" style=""display: block; padding-bottom: 2px;""/></a><a onclick=""if(checkDisable(document.getElementById('{0}')))adjustCurrency(document.getElementById('{0}'),40,'" + strPattern + "','" + strSubPattern + "', '" + strInfo.ToString() + "');"" onmouseover=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonDecrementOver.gif';"" onmouseout=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonDecrement.gif';"" title =""Decrement""><img src=""../Images/ButtonDecrement.gif"" border=""0"" alt=""Decrement""/></a></span>"
					End If
					generatedTag = String.Format(generatedFrNum1, ctrlClientId)
				Case StringUtils.InvariantUCase("NumberTextBox")
					If BaseClasses.Configuration.ApplicationSettings.Current.CurrentSharePointFunctions IsNot Nothing _
						AndAlso BaseClasses.Configuration.ApplicationSettings.Current.CurrentSharePointFunctions.IsSPContextPresent Then
						generatedFrNum1 = "<span style=""font-size:1px;padding:0px;vertical-align:top""><a onclick=""if(checkDisable(document.getElementById('{0}')))adjustInteger(document.getElementById('{0}'),38);"" onmouseover=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonIncrementOver.gif';"" onmouseout=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonIncrement.gif';"" title =""Increment""><img src=""../Images/ButtonIncrement.gif"" border=""0"" alt=""Increment"" style=""display: block; padding-bottom: 2px;"" /></a><a onclick=""if(checkDisable(document.getElementById('{0}')))adjustInteger(document.getElementById('{0}'),40);"" onmouseover=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonDecrementOver.gif';"" onmouseout=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonDecrement.gif';"" title =""Decrement""><img src=""../Images/ButtonDecrement.gif"" border=""0"" alt=""Decrement""/></a></span>"
					Else
						generatedFrNum1 = "<span style=""font-size:1px;padding:0px;""><a onclick=""if(checkDisable(document.getElementById('{0}')))adjustInteger(document.getElementById('{0}'),38);"" onmouseover=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonIncrementOver.gif';"" onmouseout=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonIncrement.gif';"" title =""Increment""><img src=""../Images/ButtonIncrement.gif"" border=""0"" alt=""Increment"" style=""display: block; padding-bottom: 2px;""/></a><a onclick=""if(checkDisable(document.getElementById('{0}')))adjustInteger(document.getElementById('{0}'),40);"" onmouseover=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonDecrementOver.gif';"" onmouseout=""var lImgNode=this.getElementsByTagName('img');lImgNode[0].src='../Images/ButtonDecrement.gif';"" title =""Decrement""><img src=""../Images/ButtonDecrement.gif"" border=""0"" alt=""Decrement""/></a></span>"
					End If
					generatedTag = String.Format(generatedFrNum1, ctrlClientId)
				Case Else
					Return ""
			End Select
			Return generatedTag
		End Function

		''' <summary>
		''' This function is used to retrieve a UserIdentityRecord which contains user information.
		''' </summary>
		Public Shared Function GetUserInfoNoPassword(ByVal userName As String, Optional ByVal userID As String = "") As IUserIdentityRecord
			' Every exception is swallowed, so Nothing means either no match or a failed lookup.
			Try
				Dim userIDTable As IUserIdentityTable = CType(BaseClasses.Configuration.ApplicationSettings.Current.GetUserIdentityTable, IUserIdentityTable)
				Dim userOrder As New OrderBy(False, False)
				' When a userID is given, the record must match both that ID and the user name.
				If userID IsNot Nothing AndAlso userID <> "" Then
					Dim equalColumnsKeyValue As New KeyValue()
					Dim userIDColumnName As String = userIDTable.UserIdColumn.Name
					equalColumnsKeyValue.AddElement(userIDColumnName, userID)
					Dim userRecord As IUserIdentityRecord
					Dim userWhere As BaseFilter = Nothing
					Dim rc As Integer
					Dim userRecords As System.Collections.ArrayList = userIDTable.GetRecordList(equalColumnsKeyValue, userWhere, BaseFilter.CreateUserNameFilter(userIDTable, userName), Nothing, userOrder, 0, 1, rc)
					If rc > 0 Then
						userRecord = CType(userRecords(0), IUserIdentityRecord)
						Return userRecord
					End If
				Else
					Dim userRecord As IUserIdentityRecord
					Dim userWhere As BaseFilter = Nothing
					Dim rc As Integer
					Dim userRecords As System.Collections.ArrayList = userIDTable.GetRecordList(userWhere, BaseFilter.CreateUserNameFilter(userIDTable, userName), Nothing, userOrder, 0, 1, rc)
					If rc > 0 Then
						userRecord = CType(userRecords(0), IUserIdentityRecord)
						Return userRecord
					End If
				End If

			Catch exc As Exception
			End Try
			Return Nothing
		End Function

		''' <summary>
		''' This function is used to validate a user's password, and return a UserIdentityRecord which contains user information.
		''' </summary>
		Public Shared Function GetUserInfo(ByVal userName As String, ByVal userPassword As String, ByRef errMsg As String) As IUserIdentityRecord

			Try
				Dim userIDTable As IUserIdentityTable = CType(BaseClasses.Configuration.ApplicationSettings.Current.GetUserIdentityTable, IUserIdentityTable)

				Dim userOrder As New OrderBy(False, False)
				' An empty password becomes Nothing before CheckType and the filter see it. Input
				' that CheckType rejects returns Nothing without setting errMsg.
				If Len(userPassword) < 1 Then userPassword = Nothing

				' Ensure no bad input causes issues
				If Not CheckType(userIDTable, userName, userPassword) Then
					' Bad Input
					Return Nothing
				End If

				Dim userWhere As BaseFilter = Nothing
				Dim rc As Integer
				Dim userRecords As ArrayList = userIDTable.GetRecordList(userWhere, BaseFilter.CreateUserAuthenticationFilter(userIDTable, userName, userPassword), Nothing, userOrder, 0, 1, rc)
				If rc > 0 Then
					Dim userRecord As IUserIdentityRecord
					userRecord = CType(userRecords(0), IUserIdentityRecord)

					Return userRecord
				End If
			Catch exc As Exception
				' Only an exception sets errMsg; no match leaves it unchanged.
				errMsg = exc.Message
			End Try

			Return Nothing
		End Function

		''' <summary>
		''' This function validates that the userName and password conform to the expected formats.
		''' </summary>
		Public Shared Function CheckType(ByVal uTable As IUserIdentityTable, ByVal userName As String, ByVal userPassword As String) As Boolean
			Dim f As ColumnValueFilter = BaseFilter.CreateUserNameFilter(uTable, userName)

			Try
				' A value the column cannot parse rejects the login before the user table is
				' queried.
				f.Column.ParseValue(f.ColumnValue)
			Catch ex As Exception
				Return False
			End Try

			f = BaseFilter.CreateUserPasswordFilter(uTable, userPassword)

			Try
				f.Column.ParseValue(f.ColumnValue)
			Catch ex As Exception
				Return False
			End Try

			Return True
		End Function
		''' <summary>
		''' This function checks if the AppRoles that are passed in from LDAP have entries for a particular domain.
		''' </summary>
		Public Shared Function GetAppRolesForDomain(ByVal appRoles As String, ByVal domain As String) As String
			Dim LDAPseparators() As Char = {","c, ";"c}
			Dim DomainSepararators() As Char = {"/"c, "\"c}
			Dim userRolesString As String = ""

			' Nothing, "" or a single space yields "Everyone" with no trailing ';'. Any other
			' input yields entries that each end in ';', or "" when nothing matches. Or does not
			' short-circuit, but comparing Nothing with "" does not throw.
			If appRoles Is Nothing Or appRoles = "" Or appRoles = " " Then
				Return ROLE_EVERYONE
			End If
			If Not domain Is Nothing Then domain = domain.ToLower
			' Separate each role
			Dim temprolesArray() As String = appRoles.Split(LDAPseparators, StringSplitOptions.RemoveEmptyEntries)
			Dim key As String = ""
			For Each key In temprolesArray
				' Roles without a domain are kept whatever the domain.
				If Not key.Contains(ROLE_DOMAIN_SEPARATOR) And Not key.Contains(ROLE_ESCAPE_CHAR) Then
					' Everyone excluding those that need to be mapped.
					userRolesString += key & ";"

				Else
					'Separate the value into two parts which has / and \ as the separator char
					Dim mks As String() = key.Split(DomainSepararators, StringSplitOptions.None)
					' Only entries with exactly one '/' or '\' are mapped; "A/B/C" is dropped.
					' Example: "Sales,CORP/Admin,All Domains/Viewer,OTHER\Ops" for domain "Corp"
					' gives "Sales;Admin;Viewer;". With domain Nothing, only "All Domains" entries
					' match.
					If mks.Length = 2 Then
						If StringUtils.InvariantLCase(mks(0)) = StringUtils.InvariantLCase("All Domains") OrElse (Not domain Is Nothing AndAlso StringUtils.InvariantLCase(mks(0)) = StringUtils.InvariantLCase(domain)) Then
							' match domain; if the role part is empty, the role is Everyone
							If mks(1).Trim = "" Then
								userRolesString += "Everyone;"
							Else
								userRolesString += mks(1) & ";"
							End If
						End If
					End If
				End If
			Next
			Return userRolesString

		End Function
#End Region

	End Class

#End Region

End Namespace
