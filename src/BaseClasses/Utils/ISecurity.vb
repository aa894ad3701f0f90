Namespace BaseClasses.Utils
''' <summary>
''' A security mode as BasePage chooses it from the AuthenticationType setting: NoneSecurity,
''' RoleBasedSecurity (ProprietorySecurity), WindowsSecurity, ActiveDirectorySecurity or
''' SharePointSecurity. Sign-in and sign-out events go through the delegate given to
''' InitializeDelegate.
''' </summary>
Public Interface ISecurity
	Function GetUserStatus() As String
	Sub InitializeDelegate(ByVal logDelegate As Web.UI.BasePage.RaiseLogEventDelegate)
	Function Logout(ByVal page As Web.UI.BasePage) As Boolean
	Function SetLoginInfo(ByVal userName As String, ByVal userPassword As String, ByRef errorMessage As String) As Boolean
	Function SetUser(ByVal userName As String, Optional ByVal userID As String = "", Optional ByVal userRoles As String = "") As Boolean
	Function ValidateCurrentUser(ByVal appRoles As String) As SecurityControls.ValidationResults
End Interface
End Namespace
