#Region "Imports statements"

Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports BaseClasses.Configuration
Imports BaseClasses.Utils

#End Region


Namespace BaseClasses.Web.UI.WebControls

''' <summary>
''' Control which sets up the page and adds common headers.
''' </summary>
''' <remarks>
''' This control is not actually rendered - instead, it's used to setup
''' common properties on the page that it appears in.  Currently, it
''' sets the cacheability and SSL requirements for the page.
''' </remarks>
<ToolboxData("<{0}:BasePageSettings runat=server></{0}:BasePageSettings>"), _
DefaultProperty("LoginRequired")> _
Public Class BasePageSettings
	Inherits System.Web.UI.WebControls.WebControl

#Region " Properties "

#Region " HtmlAttributes "

	' Objects used to hold the HTML attributes.
	Private _HtmlAttributes As AttributeCollectionWrapper

	''' <summary>
	''' Provides access to the HTML attributes collection of the control.
	''' </summary>
	Public ReadOnly Property HtmlAttributes() As AttributeCollectionWrapper
		Get
			' The wrapper is created on first access and reused afterward.
			If IsNothing(_HtmlAttributes) Then
				_HtmlAttributes = New AttributeCollectionWrapper(Attributes)
			End If
			Return _HtmlAttributes
		End Get
	End Property

#End Region

#End Region

#Region " Events "

#Region " Life Cycle "

	Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) _
		Handles Me.Load

		' Cacheability, access and protocol settings are applied on every Load, including postbacks.
		Me.InitPageSettings()

	End Sub

	Private IsInitialized As Boolean = False
	Protected Friend Sub InitPageSettings()

		IsInitialized = True

		Me.UpdateCacheability()
		Me.CheckAccessRequirements()
		Me.CheckProtocol()

	End Sub

#End Region

#End Region

#Region " Methods "

#Region " Page Setting Checks "

	''' <summary>
	''' Checks the Cache attribute of the control and updates the page accordingly.
	''' </summary>
	''' <remarks>
	''' The values "custom", "yes", "true" and "always" leave the page as it is;
	''' "never" marks the response as uncacheable.
	''' </remarks>
	Protected Sub UpdateCacheability()

		' The value is lowercased before matching, so "Never" acts like "never". Only "never"
		' changes the response.
		Select Case StringUtils.InvariantLCase(Me.Attributes("Cache"))
			Case "custom", "yes"

			Case "true", "always"

			Case "never"
				Dim p As Page = Me.Page
				' The host page must be a BasePage. Any other page throws InvalidCastException
				' here.
				Dim bp As BasePage = CType(p, BasePage)

				bp.SetResponseUncacheable()

			Case Else
				' Treat both "either" and unspecified value as "either"

		End Select

	End Sub

	''' <summary>
	''' Check for the 'LoginRequired' attribute which marks
	''' pages as requiring users to be authorized. 
	''' </summary>
	''' <remarks>
	'''	The LoginRequired property consists of a list of roles.
	'''	if the property is definied (i.e. not Nothing) then the current user
	'''	must be in one of those roles in order for access to the page
	'''	</remarks>
	Protected Friend Sub CheckAccessRequirements()

		' The host page must be a BasePage. The roles passed are the matched roles from
		' LoginRequired.
		Call CType(Me.Page, BasePage).Authorize(Me.LoginRequired)

	End Sub

	''' <summary>
	''' Redirects the request to a more secure connection if required
	''' </summary>
	''' <remarks>
	''' The roles in the LoginRequired property are passed to the page,
	''' which redirects the request to a secure version of the same URL
	''' when needed.
	''' </remarks>
	Protected Friend Sub CheckProtocol()

		' DirectCast throws InvalidCastException unless the page is a BasePage.
		DirectCast(Me.Page, BasePage).EnforceSSL(Me.LoginRequired)

	End Sub

#End Region

#End Region

#Region " Properties "

	''' <summary>
	''' A list of roles that are allowed to access the page.
	''' </summary>
	Public Property LoginRequired() As String
		Get
			' This returns matched roles rather than the raw attribute, so Get can differ from
			' what Set stored.
			Return ApplicationSettings.Current.CurrentRoleManagement.GetMatchingRoles( _
			  Me.Attributes.Item("LoginRequired"))
		End Get
		Set(ByVal Value As String)
			Me.Attributes.Item("LoginRequired") = Value
		End Set
	End Property

#End Region

End Class

End Namespace
