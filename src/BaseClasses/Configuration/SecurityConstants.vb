Option Strict On
Option Explicit On

Namespace BaseClasses.Configuration
''' <summary>
''' ASPMembershipSecurity and ASPMembershipRoles share the value "ASPNetMembership", so that string
''' alone cannot tell a sign-in mode from a role source; read it in the context of the setting it
''' came from. Each role-source tag has an open and close pair that together wrap a role name, for
''' example "&lt;SP&gt;" + name + "&lt;/SP&gt;". SimpleUserName and CompleteUserName hold Active
''' Directory attribute names, not user names. Every member is a Const, so other assemblies copy the
''' value at compile time and must be rebuilt after a change.
''' </summary>
Public Class SecurityConstants

	''' <summary>		
	''' The Active Directory SecStandardn mode (user name is stored as <NetBIOS domain name>\<SAM account name>)
	''' </summary>
	Public Const ActiveDirectorySecurity As String = "ActiveDirectory"

	''' <summary>
	''' The Microsoft SecStandardn provider for ASP.NET SecStandardn mode (user name is stored as programmer-defined value)
	''' </summary>
	Public Const ASPMembershipSecurity As String = "ASPNetMembership"

	''' <summary>
	''' The Proprietary SecStandardn mode (user name is stored as programmer-defined value)
	''' </summary>
	Public Const ProprietorySecurity As String = "ProprietorySecurity"

	''' <summary>
	''' The Windows Integrated SecStandardn mode (user name is stored as <NetBIOS domain name>\<SAM account name>)
	''' </summary>
	Public Const WindowsSecurity As String = "WindowsSecurity"

	''' <summary>
	''' Sharepoint secStandardn mode (user name is stored as DOMAIN\UserName)
	''' </summary>
	Public Const SharePoint As String = "SharePoint"

	''' <summary>No security mode</summary>
	Public Const None As String = "None"

	''' <summary>
	''' Use proprietary roles
	''' </summary>
	Public Const ProprietoryRoles As String = "ProprietoryRoles"

	''' <summary>
	''' Use ASP.NET membership for roles
	''' </summary>
	Public Const ASPMembershipRoles As String = "ASPNetMembership"

	''' <summary>
	''' Microsoft Windows Authorization Manager
	''' </summary>
	Public Const AzMan As String = "AzMan"

	''' <summary>
	''' Microsoft Windows 
	''' </summary>
	Public Const WindowsUsersGroups As String = "WindowsUsersGroups"

	''' <summary>
	''' Use the simple SAM username.
	''' </summary>
	Public Const SimpleUserName As String = "sAMAccountName"

	''' <summary>
	''' Use the full user principal name.
	''' </summary>
	Public Const CompleteUserName As String = "userPrincipalName"

	''' <summary>The tag used to delimit listing a role as "Microsoft Windows" Group .</summary>
	Public Const WindowsUsersGroupsTagOpen As String = "<WUG>"

	''' <summary>The tag used to delimit listing a role as "Microsoft Windows" Group .</summary>
	Public Const WindowsUsersGroupsTagClose As String = "</WUG>"

	''' <summary>The tag used to delimit listing a role as Proprietory Roles.</summary>
	Public Const ProprietoryRolesTagOpen As String = "<PRoles>"

	''' <summary>The tag used to delimit listing a role as Proprietory Roles.</summary>
	Public Const ProprietoryRolesTagClose As String = "</PRoles>"

	''' <summary>The tag used to delimit listing a role as Microsoft Authorization Manager.</summary>
	Public Const AzManTagOpen As String = "<AM>"

	''' <summary>The tag used to delimit listing a role as Microsoft Authorization Manager.</summary>
	Public Const AzManTagClose As String = "</AM>"

	''' <summary>The tag used to delimit listing a role as SharePoint.</summary>
	Public Const SharePointTagOpen As String = "<SP>"

	''' <summary>The tag used to delimit listing a role as SharePoint.</summary>
	Public Const SharePointTagClose As String = "</SP>"

    ''' <summary>This is the string used to indicate searching all domains.</summary>
    Public Const AllDomains As String = "All Domains"

    ''' <summary>This is the string used to indicate searching all sites.</summary>
    Public Const AllSites As String = "All Sites"

    ''' <SCFUserDefined>gets or holds the page size used when paging the active directory search results</SCFUserDefined>
    Public Const ADPageSize As Int32 = 199
End Class
End Namespace
