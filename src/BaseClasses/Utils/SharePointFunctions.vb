Namespace BaseClasses.Utils
''' <summary>
''' The SharePoint site the application runs in, as SharePointSecurity and SharePointGroups ask
''' for it through ApplicationSettings.CurrentSharePointFunctions: the current SharePoint context,
''' its user, and the user's groups as roles in the form "Site{id}|Group".
''' </summary>
Public Class SharePointFunctions
	Implements ISharePointFunctions

	Public Function IsSPContextPresent() As Boolean Implements ISharePointFunctions.IsSPContextPresent
		Return Microsoft.SharePoint.SPContext.Current IsNot Nothing
	End Function

	''' <summary>
	''' The login name is the user's ID; no user (anonymous access) leaves both empty.
	''' </summary>
	Public Sub SetUserInfo(ByRef userId As String, ByRef userName As String) Implements ISharePointFunctions.SetUserInfo
		Dim user As Microsoft.SharePoint.SPUser = Microsoft.SharePoint.SPContext.Current.Web.CurrentUser
		If user Is Nothing Then
			userId = ""
			userName = ""
		Else
			userId = user.LoginName
			userName = user.Name
		End If
	End Sub

	Public Function GetUserRoles() As String Implements ISharePointFunctions.GetUserRoles
		Dim roles As String = ""
		If Not IsSPContextPresent() Then Return roles
		Dim web As Microsoft.SharePoint.SPWeb = Microsoft.SharePoint.SPContext.Current.Web
		If web.CurrentUser Is Nothing Then Return roles
		For Each group As Microsoft.SharePoint.SPGroup In web.CurrentUser.Groups
			roles &= web.Title & "{" & web.ID.ToString() & "}|" & group.Name & ";"
		Next
		Return roles
	End Function

End Class
End Namespace
