' A security mode that checks nothing. Each sign-in or sign-out call returns True, and
' ValidateCurrentUser answers Validated_inRole whatever roles are passed. No method here raises a
' login event.
Namespace BaseClasses.Utils
Public Class NoneSecurity
    Implements ISecurity

	'Returns the status of the current user
	Public Function GetUserStatus() As String Implements ISecurity.GetUserStatus
		' Returns Nothing, not an empty string, so callers must handle Nothing.
		Return Nothing
	End Function
	
	Public Sub InitializeDelegate(ByVal logDelegate As Web.UI.BasePage.RaiseLogEventDelegate) Implements ISecurity.InitializeDelegate
		' The delegate is only stored; nothing in this class invokes it.
		_loggingInDelegate = logDelegate
	End Sub
	
	Public Function SetUser(ByVal userName As String, Optional ByVal userID As String="", Optional ByVal userRoles As String = "") As Boolean Implements ISecurity.SetUser
		Return true
	End Function
	
	Public Function Logout(ByVal page As  Web.UI.BasePage) As Boolean Implements ISecurity.Logout
		Return true
	End Function
	
	''' <summary>
	''' errorMessage is left unchanged.
	''' </summary>
	Function SetLoginInfo(ByVal userName As String, ByVal userPassword As String, ByRef errorMessage As String) As Boolean Implements ISecurity.SetLoginInfo
		Return true
	End Function
	
	' Is the requested operation authorized for the given context?
	Public Function ValidateCurrentUser(ByVal appRoles As String) As SecurityControls.ValidationResults Implements ISecurity.ValidateCurrentUser
		Return SecurityControls.ValidationResults.Validated_inRole
	End Function

	Private _loggingInDelegate As Web.UI.BasePage.RaiseLogEventDelegate
		
End Class
End Namespace
