Namespace BaseClasses.Utils
''' <summary>
''' A role management as ApplicationSettings.CurrentRoleManagement chooses it from the
''' RoleManagement setting: NoneRoles, ProprietoryRoles, ActiveDirectoryGroups (and
''' WindowsGroups), SharePointGroups or AzManRoles.
''' </summary>
Public Interface IRolesManagement
	Function GetMatchingRoles(ByVal requiredRoles As String) As String
	Function GetUserRoles(ByVal user As String, ByVal password As String, ByVal providerCS As String, ByVal domains As String()) As String
	Function ValidateUserRoles(ByVal roles As String) As SecurityControls.ValidationResults
End Interface
End Namespace
