Namespace BaseClasses.Utils
''' <summary>
''' What SharePointSecurity and SharePointGroups ask of the SharePoint site the application runs
''' in (ApplicationSettings.CurrentSharePointFunctions).
''' </summary>
Public Interface ISharePointFunctions
	Function IsSPContextPresent() As Boolean
	Sub SetUserInfo(ByRef userId As String, ByRef userName As String)
	Function GetUserRoles() As String
End Interface
End Namespace
