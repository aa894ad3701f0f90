' Keeps per-request login state and one database transaction for an ASP.NET page, built from the
' page's server, request, response and session objects. Login data lives in the session as a
' Hashtable under "LoginInfo". IsLoggedIn reloads that table into sessionData, so each
' user-reading method calls it before reading. Roles travel as one semicolon-delimited string,
' built at sign-in and tested by IsUserHasAllowedRole. The transaction runs StartTransaction, then
' optionally CommitTransaction or RollBackTransaction, then EndTransaction, which commits or rolls
' back, releases the transaction and may show an error alert depending on
' shouldRollBackTransaction.
Option Strict On
Option Explicit On
Imports GalvaVik.Base.Resources

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient

Namespace GalvaVik.Base.Utils

    Public Class SystemUtils

        Public SysPage As GalvaVik.Base.Web.UI.BasePage
        Public SysPageServer As HttpServerUtility
        Public SysPageRequest As HttpRequest
        Public SysPageResponse As HttpResponse
        Public SysPageSession As System.Web.SessionState.HttpSessionState

        ''' <summary>
        ''' Cached copy of the session's "LoginInfo" table. IsLoggedIn refreshes it, and
        ''' ClearLoginInfo or SetLoginInfo replace it, so it is valid only after one of them has run
        ''' in this request.
        ''' </summary>
        Public sessionData As Hashtable
        Public pageApplicationId As Integer
        ''' <summary>
        ''' These reserved role names are matched exactly inside role strings. EncodeCustomRole
        ''' prefixes user-defined roles that happen to equal one of them, so they are not treated as
        ''' reserved.
        ''' </summary>
        Public Const ROLE_NO_ACCESS As String = "NO_ACCESS"
        Public Const ROLE_ANONYMOUS As String = "ANONYMOUS"
        Public Const ROLE_NOT_ANONYMOUS As String = "NOT_ANONYMOUS"

        Public Const ROLE_DELIMITER As String = ";"
        Public Const ROLE_ESCAPE_CHAR As Char = "\"c
        ''' <summary>
        ''' Evaluates to "\CUSTOM_". Because EncodeCustomRole doubles every backslash in a custom
        ''' role, no encoded user role can begin with this single-backslash prefix by accident.
        ''' </summary>
        Public Const CUSTOM_ROLE_PREFIX As String = ROLE_ESCAPE_CHAR & "CUSTOM_"

        Public Const ERR_TRANSACTION_CANT_GET As String = "Internal Error: Unable to get transaction object"
        ''' <summary>
        ''' Default value of transactionErrorMsg. It is HTML and reaches the user through
        ''' RedirectToErrorPage when EndTransaction finishes with a pending rollback.
        ''' </summary>
        Public Const ERR_TRANSACTION_ERROR_MSG As String = "<BR><BR><H1 ALIGN=CENTER>Unable to access data.</H1>" _
                & "<P ALIGN=CENTER>Please contact your system administrator or customer support.</P>" _
                    & "<BR><BR>"

#Region "Constructor"
        Public Sub New(ByVal page As Page)
            ' CType throws InvalidCastException unless the page derives from BasePage, so this
            ' class only works on such pages.
            SysPage = CType(page, GalvaVik.Base.Web.UI.BasePage)
            SysPageServer = page.Server
            SysPageRequest = page.Request
            SysPageResponse = page.Response
            SysPageSession = page.Session

            ' Reading the role validates the session early. If anything in it fails, the session
            ' is reset to the anonymous login record instead of letting the constructor throw.
            If Me.IsLoggedIn() Then
                Try
                    Me.GetUserRole()
                Catch ex As Exception
                    ' This can happen when onLoad events fire automatically when an event has
                    ' occured and the user's session has expired.
                    Me.ClearLoginInfo()
                End Try
            End If

            ' DBNull.Value marks "no transaction yet". Nothing marks a failed acquisition.
            ' StartTransaction and EndTransaction both test for DBNull to tell the two apart.
            transactionObj = DBNull.Value

        End Sub
#End Region

        Public Function IsLoggedIn() As Boolean
            ' A missing or expired session gives Nothing here.
            Me.sessionData = CType(Me.SysPageSession("LoginInfo"), Hashtable)

            If Not IsNothing(Me.sessionData) Then
                Dim userId As String = CStr(Me.sessionData("UserId"))

                If Len(userId) > 0 Then
                    Return True
                End If
            Else
                ' Writes an anonymous record into the session, so later reads of sessionData in
                ' this request never see Nothing.
                ClearLoginInfo()
            End If

            Return False
        End Function

        Public Sub ClearLoginInfo()
            Me.SetLoginInfo(Nothing, Nothing, Nothing, Nothing)
        End Sub

        Public Sub SetLoginInfo(ByVal userId As String, ByVal userName As String, ByVal userTableName As String, ByVal userRoles As String)
            Dim loginData As New Hashtable()

            ' Len treats Nothing as length 0, so ClearLoginInfo's Nothing arguments take the
            ' anonymous branch. That branch stores empty strings and the ANONYMOUS role.
            If Len(userId) > 0 Then
                loginData.Add(SessionConst.UserID, userId)
                loginData.Add(SessionConst.UserName, userName)
                loginData.Add(SessionConst.UserTable, userTableName)
                loginData.Add(SessionConst.UserRole, userRoles)
            Else
                loginData.Add(SessionConst.UserID, "")
                loginData.Add(SessionConst.UserName, "")
                loginData.Add(SessionConst.UserTable, "")
                loginData.Add(SessionConst.UserRole, ROLE_ANONYMOUS)
            End If

            Me.SysPageSession("LoginInfo") = loginData
            Me.sessionData = loginData
        End Sub

        Public Function SetLoginInfo(ByVal userName As String, ByVal userPassword As String) As Boolean
            Dim userInfo As IUserIdentityRecord = Me.GetUserInfo(userName, userPassword)
            Dim success As Boolean = Not IsNothing(userInfo)

            If success Then
                Dim roles As String

                Dim rolesArray As String() = userInfo.GetUserRoles()
                Dim userTable As String = userInfo.TableAccess.TableDefinition.Name

                ' Every signed-in user gets NOT_ANONYMOUS. For example, roles {"Admin","Editor"}
                ' become "NOT_ANONYMOUS;Admin;Editor". Nothing gives "NOT_ANONYMOUS;", whose
                ' trailing delimiter later splits into an extra empty entry.
                If IsNothing(rolesArray) OrElse Array.IndexOf(rolesArray, ROLE_NOT_ANONYMOUS) < 0 Then
                    roles = ROLE_NOT_ANONYMOUS & ROLE_DELIMITER
                End If
                If Not IsNothing(rolesArray) Then
                    roles = roles & Join(rolesArray, ROLE_DELIMITER)
                End If
                ' The page's existing login is ended before the new user's record is written to
                ' the session.
                Me.SysPage.LogOut()
                Me.SetLoginInfo(userInfo.GetUserId(), userName, userTable, roles)
                Return True
            End If

            Return False
        End Function

        Public Function GetLoginId() As String

            Return Me.GetUserLoginId()
        End Function

        Private Function GetUserLoginId() As String

            If Not Me.IsLoggedIn() Then
                Return Nothing
            End If

            Dim userI As IUserIdentityRecord
            Dim userTable As IUserIdentityTable = CType(Configuration.ApplicationSettings.Current.GetUserIdentityTable(), IUserIdentityTable)

            ' Reads the first record of a one-row page filtered by the session's user id. It
            ' returns the name stored in the table, not the name cached in the session.
            userI = CType(CType(userTable, ITable).GetRecordList(Data.BaseFilter.CreateUserIdFilter(userTable, GetUserID), New Data.SqlBuilderSortOrder(False, False), Data.TableAccess.MIN_PAGE_NUMBER, 1, 0)(0), IUserIdentityRecord)
            Return userI.GetUserName

        End Function

        Public Function GetUserRole() As String
            If Not Me.IsLoggedIn() Then
                Return ROLE_ANONYMOUS
            End If

            ' An empty role string here is still treated as ANONYMOUS by IsUserHasAllowedRole.
            Return CStr(Me.sessionData("UserRole"))
        End Function

        ''' <summary>
        ''' Any exception is logged and gives Nothing, so callers cannot tell a failed lookup
        ''' from wrong credentials.
        ''' </summary>
        Public Function GetUserInfo(ByVal userName As String, ByVal userPassword As String) As IUserIdentityRecord
            Try
                Dim userIdentityTable As IUserIdentityTable = CType(Configuration.ApplicationSettings.Current.GetUserIdentityTable, IUserIdentityTable)

                Dim sortOrder As Data.SqlBuilderSortOrder = New Data.SqlBuilderSortOrder(False, False)   ' No distinct

                Dim recordCount As Integer


                ' An empty password is passed to the filter as Nothing, so "" and Nothing produce
                ' the same query.
                If Len(userPassword) < 1 Then userPassword = Nothing
                Dim results As ArrayList = CType(userIdentityTable, ITable).GetRecordList(Data.BaseFilter.CreateUserAuthenticationFilter(userIdentityTable, userName, userPassword), sortOrder, Data.TableAccess.MIN_PAGE_NUMBER, 1, recordCount)

                ' recordCount starts at 0 and is handed to GetRecordList. A match is accepted only
                ' when it comes back above zero, and only the first row is used.
                If recordCount > 0 Then
                    Dim userInfo As IUserIdentityRecord = CType(results.Item(0), IUserIdentityRecord)
                    Return userInfo
                End If
            Catch ex As Exception
                ' Invalid RoutineId or some other error.
                MiscUtils.LogGalvaVikEvent("Error in SystemUtils.GetUserInfo()." & vbCrLf & ex.ToString(), EventLogEntryType.Error)
            End Try

            Return Nothing

        End Function
        Public Function SplitRolesString(ByVal roles As String) As String()
            Return Split(roles, ROLE_DELIMITER)
        End Function

        Public Shared Function EncodeCustomRole(ByVal role As String) As String
            ' Backslashes are doubled before ";" becomes "\S". Reversing the order would double
            ' the escape just added. For example, "a;b\c" becomes "a;b\\c" and then "a\Sb\\c". A
            ' role of Nothing throws here.
            If role.IndexOf(ROLE_ESCAPE_CHAR) >= 0 OrElse _
                role.IndexOf(ROLE_DELIMITER) >= 0 Then
                role = role.Replace(ROLE_ESCAPE_CHAR, ROLE_ESCAPE_CHAR & ROLE_ESCAPE_CHAR)
                role = role.Replace(ROLE_DELIMITER, ROLE_ESCAPE_CHAR & "S")
            End If
            ' Reserved names contain neither "\" nor ";", so escaping cannot change them before
            ' this comparison.
            Select Case role
                Case ROLE_ANONYMOUS, ROLE_NOT_ANONYMOUS, ROLE_NO_ACCESS
                    role = CUSTOM_ROLE_PREFIX & role
            End Select
            Return role
        End Function

        Public Function IsUserHasAllowedRole(ByVal requiredRoles As String, ByVal userRoles As String) As Boolean

            ' An empty requirement allows everyone, even a user whose role string includes
            ' NO_ACCESS.
            If Len(requiredRoles) < 1 Then
                Return True
            End If

            If Len(userRoles) < 1 Then
                userRoles = ROLE_ANONYMOUS
            End If

            Dim requiredRolesArray As String() = SplitRolesString(requiredRoles)
            Dim userRolesArray As String() = SplitRolesString(userRoles)

            ' NO_ACCESS in the required list denies every user, before any user role is examined.
            If Array.IndexOf(requiredRolesArray, ROLE_NO_ACCESS) >= 0 Then
                Return False
            End If
            ' NOT_ANONYMOUS in the requirements admits any user role other than ANONYMOUS. For
            ' example, required "Admin;NOT_ANONYMOUS" with user "NOT_ANONYMOUS;Editor" returns
            ' True on the first user role.
            Dim allowNotAnonymous As Boolean = (Array.IndexOf(requiredRolesArray, ROLE_NOT_ANONYMOUS) >= 0)

            Dim userRole As String
            For Each userRole In userRolesArray

                If allowNotAnonymous AndAlso (userRole <> ROLE_ANONYMOUS) Then
                    Return True
                End If

                ' Other roles must match exactly. Array.IndexOf uses string equality, so "admin"
                ' does not satisfy "Admin".
                If Array.IndexOf(requiredRolesArray, userRole) >= 0 Then
                    Return True
                End If
            Next

            Return False
        End Function

        Public Function GetUserID() As String
            If Not Me.IsLoggedIn() Then
                ' When no user is signed in, GetUserID and GetUserName return an empty string,
                ' while GetLoginId returns Nothing.
                Return ""
            End If

            Return CStr(Me.sessionData("UserId"))
        End Function

        Public Function GetUserName() As String
            If Not Me.IsLoggedIn() Then
                Return ""
            End If

            Return CStr(Me.sessionData("UserName"))
        End Function

        Public Sub SetDataAccessSettings()
            Dim settings As Data.DataAccessSettings = Data.DataAccessSettings.Current
            ' For anonymous requests both values become empty strings.
            settings.SignedInUserId = GetUserID()
            settings.SignedInUserName = GetUserName()
        End Sub

        Public Sub SetDataAccessSettingsParameterValue(ByVal param As String, ByVal val As String)
            ' Any existing entry is removed first, so the key is absent when Add runs.
            Me.RemoveDataAccessSettingsParameterValue(param)
            Dim settings As Data.DataAccessSettings = Data.DataAccessSettings.Current
            settings.Add(param, val)
        End Sub

        ''' <summary>
        ''' Returns the value of the parameter passed in from DataAccessSettings.
        ''' </summary>
        ''' <param name="param">The parameter name</param>
        ''' <returns>The value of the parameter in DataAccessSettings or Nothing if the parameter is not currently in DataAccessSettings.</returns>
        ''' <remarks></remarks>
        Public Function GetDataAccessSettingsParameterValue(ByVal param As String) As String
            Dim settings As Data.DataAccessSettings = Data.DataAccessSettings.Current
            ' DirectCast throws InvalidCastException if the stored value is not a String.
            Return DirectCast(settings.Item(param), String)
        End Function

        Public Sub RemoveDataAccessSettingsParameterValue(ByVal param As String)
            Dim settings As Data.DataAccessSettings = Data.DataAccessSettings.Current
            If settings.ContainsKey(param) Then
                settings.Remove(param)
            End If
        End Sub

        ''' <summary>
        ''' Holds DBNull.Value, Nothing or a SqlTransaction; see the constructor's comment for what
        ''' each state means.
        ''' </summary>
        Private transactionObj As Object

        ''' <summary>
        ''' True if the transaction should be rolled back when the page is done processing or when CommitTransaction() is 
        ''' called without auto rollback.
        ''' </summary>
        ''' <remarks>Defaults to False.</remarks>
        Public shouldRollBackTransaction As Boolean = False

        ''' <summary>
        ''' Set to False to suppress the transaction error displayed to the user and redirection to the error page.  The
        ''' developer will need to handle the error in custom code and set shouldRollBackTransaction as needed.
        ''' </summary>
        ''' <remarks>Defaults to True.</remarks>
        Public shouldDisplayTransactionError As Boolean = True

        ''' <summary>
        ''' Gets or sets the transaction error message to be displayed to the user if a rollback displayed occurs.
        ''' </summary>
        ''' <remarks></remarks>
        Public transactionErrorMsg As String = ERR_TRANSACTION_ERROR_MSG

        ''' <summary>
        ''' Gets the transaction object for the current page execution.  Should be called only once in the page since 
        ''' the transaction is gotten only once.
        ''' </summary>
        Public Sub StartTransaction()
            If IsDBNull(Me.transactionObj) Then
                Try
                    ' Acquires only when no transaction is held, so repeated calls reuse the
                    ' current one. The request URL names the transaction.
                    Me.transactionObj = Data.SqlProvider.SqlTransaction.GetOrCreateTransaction("ASP: " & CStr(Me.SysPageRequest.ServerVariables("URL")))
                Catch ex As Exception
                    MiscUtils.LogGalvaVikEvent("Error in SystemUtils.StartTransaction()." & vbCrLf & ex.ToString(), EventLogEntryType.Error)
                    ' Leaves the Nothing state with a pending rollback and a specific message.
                    ' EndTransaction's failing commit and release are logged, then that message is
                    ' shown because the flag stays True.
                    Me.transactionObj = Nothing
                    shouldRollBackTransaction = True
                    transactionErrorMsg = "Internal Error: Unable to get transaction object (" & CStr(Err.Number) & ") " & Err.Description
                End Try
            End If
        End Sub

        Public Sub CommitTransaction(ByVal autoRollback As Boolean)
            If IsNothing(Me.transactionObj) Then
                MiscUtils.LogGalvaVikEvent("Error in SystemUtils.CommitTransaction(" & autoRollback & ").  transactionObj is Nothing.", EventLogEntryType.Error)
            End If

            ' With a rollback pending, autoRollback chooses between rolling back and throwing
            ' InvalidOperationException.
            If Me.shouldRollBackTransaction Then
                If Not autoRollback Then
                    Throw New InvalidOperationException("Unable to commit transaction.  'shouldRollBackTransaction' is True.")
                Else
                    Me.RollBackTransaction()
                End If
            Else
                Dim ex As Exception

                Try
                    DirectCast(Me.transactionObj, Data.SqlProvider.SqlTransaction).Commit()
                Catch ex

                    Me.shouldRollBackTransaction = True
                    Throw ex
                Finally
                    ' Runs after the Catch has set the flag, so a failed commit is rolled back
                    ' before the exception leaves. A successful rollback clears the flag again.
                    If autoRollback And Me.shouldRollBackTransaction Then
                        Me.RollBackTransaction()
                    End If
                End Try
            End If

        End Sub

        Public Sub CommitTransaction()
            Me.CommitTransaction(True)
        End Sub

        Public Sub RollBackTransaction()
            Try
                DirectCast(Me.transactionObj, Data.SqlProvider.SqlTransaction).RollBack()
                ' Only a successful rollback clears the pending flag. A failure keeps it True so
                ' EndTransaction can still show the error.
                Me.shouldRollBackTransaction = False
            Catch ex As Exception
                MiscUtils.LogGalvaVikEvent("Error in SystemUtils.RollBackTransaction()." & vbCrLf & ex.ToString(), EventLogEntryType.Error)
                Me.shouldRollBackTransaction = True
                Throw New Exception("Unable to roll back transaction.", ex)
            End Try
        End Sub

        ''' <summary>
        '''  Call EndTransaction() if you are done with the current transaction and want to call 
        ''' StartTransaction() again. Do not call EndTransaction() at the end of your page unless
        ''' you don't want to handle errors based on the value of shouldRollBackTransaction. It
        ''' is called automatically at the end of every page after any custom code is run.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub EndTransaction()
            If IsNothing(Me.transactionObj) Then
                MiscUtils.LogGalvaVikEvent("Error in SystemUtils.EndTransaction().  transactionObj is Nothing.", EventLogEntryType.Error)
            End If
            ' Also runs when acquisition failed and the field is Nothing. Only the untouched
            ' DBNull state is skipped.
            If Not IsDBNull(Me.transactionObj) Then

                Try
                    ' Commit and release failures are logged as warnings and swallowed, so the
                    ' cleanup steps below always run.
                    Me.CommitTransaction(True)
                Catch ex As Exception
                    Dim errMsg As String = String.Format("Error in SystemUtils.EndTransaction(). Unable to commit.{0}{1}", ControlChars.NewLine, ex.ToString())
                    MiscUtils.LogGalvaVikEvent(errMsg, EventLogEntryType.Warning)
                End Try

                Try
                    DirectCast(Me.transactionObj, Data.SqlProvider.SqlTransaction).Release(True)
                Catch ex As Exception
                    Dim errMsg As String = String.Format("Error in SystemUtils.EndTransaction(). Unable to return transaction.{0}{1}", ControlChars.NewLine, ex.ToString())
                    MiscUtils.LogGalvaVikEvent(errMsg, EventLogEntryType.Warning)
                End Try

                ' Returning to DBNull lets a later StartTransaction acquire a new transaction.
                Me.transactionObj = DBNull.Value

                ' The alert appears only while a rollback is still pending, for example after a
                ' failed rollback or failed acquisition. It does not appear after an automatic
                ' rollback that succeeded.
                If Me.shouldRollBackTransaction And Me.shouldDisplayTransactionError Then
                    Me.RedirectToErrorPage(Me.transactionErrorMsg)
                End If
            End If
        End Sub

        Public Sub RedirectToErrorPage(ByVal errorMsg As String)
            ' No HTTP redirect is issued. A script alert is registered under a fixed key and the
            ' response is ended, so no later page output is sent.
            MiscUtils.RegisterJScriptAlert(Me.SysPage, "UnableToEndTransactionAlert", errorMsg)
            Me.SysPageResponse.End()
        End Sub
        Public Function GenerateEnterKeyCaptureBeginTag(ByVal c As Control) As String
            If IsNothing(c) Then Return ""
            ' The span intercepts key presses and cancels the event when
            ' Fev_HandleFormSubmitKeyPress, given the control's ClientID, returns True.
            Dim sBeginTag As String = String.Format("<span onKeyPress=""return (!Fev_HandleFormSubmitKeyPress('{0}'));"" >", c.ClientID)
            Return sBeginTag
        End Function

        Public Function GenerateEnterKeyCaptureEndTag(ByVal c As Control) As String
            ' Returns "" for Nothing just as the begin tag does, so passing the same control to
            ' both keeps the span balanced.
            If IsNothing(c) Then Return ""
            Dim sEndTag As String = "</span>"
            Return sEndTag
        End Function

    End Class
End Namespace
