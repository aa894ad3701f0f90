Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports BaseClasses
Imports BaseClasses.Utils
Imports BaseClasses.Data
Imports System
Imports System.Web
Imports System.Web.UI

Namespace BaseClasses.Web.UI

''' <summary>
''' Base for user controls that render only for users in RequiredRoles, wrap their output in a
''' CssClass span, and may rebind on postback. Both properties persist in view state.
''' </summary>
Public Class BaseUserControl
	Inherits UserControl

#Region "Transaction Methods"
' These methods commit or roll back the current
' database transaction

	Public Overridable Sub CommitTransaction(ByVal sender As Object)
		DbUtils.CommitTransaction()
	End Sub

	Public Overridable Sub RollBackTransaction(ByVal sender As Object)
		DbUtils.RollBackTransaction()
	End Sub

#End Region

	Public ReadOnly Property SystemUtils() As BaseClasses.Utils.SystemUtils
		Get
			try
				' Returns Nothing when the hosting page is not a BasePage, because the failed
				' DirectCast is caught.
				return DirectCast(Page,BasePage).SystemUtils
			Catch
				return nothing
			End Try
			
		End Get
	End Property
	Private _RequiredRoles As String
	Public Property RequiredRoles() As String
		Get
			Return _RequiredRoles
		End Get
		Set(Value As String)
			' An empty string is stored as Nothing so that it matches the Nothing default used
			' when saving and restoring "RR".
			If Len(Value) < 1 Then Value = Nothing
			_RequiredRoles = Value
		End Set
	End Property


	Private _CssClass As String = ""
	Public Property CssClass() As String
		Get
			Return _CssClass
		End Get
		Set(Value As String)
			_CssClass = Value
		End Set
	End Property
	
	<Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
	Private Sub InitializeComponent()

	End Sub

	''' <summary>
	''' Attach event handlers on initialization.
	''' </summary>
	Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init

		InitializeComponent()
		EnforceMenuCompatibility
	End Sub

	Protected Overridable Sub EnforceMenuCompatibility()	
		'the below code clears the browser adapters of WebKit browsers for IOS 7 compatibility
		Try
			If Request.UserAgent IsNot Nothing AndAlso
				Request.UserAgent.Contains("AppleWebKit") Then
				Request.Browser.Adapters.Clear()
			End If
		Catch ex As Exception
			
		End Try
	End Sub

	''' <summary>
	''' Default Page PreRender event handler.
	''' </summary>
   Protected Overridable Sub Page_PreRender_DataBindOnPostBack(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender

		' This runs in PreRender, after postback event handlers, so data they change is bound
		' before output is written.
		If Me.IsPostBack AndAlso IsShouldDataBindOnPostBack() Then DataBind()

	End Sub
	
	Protected Overridable Function IsShouldDataBindOnPostBack() As Boolean

		' If page adds a datasource to controls and uses post backs, then the postback
		' should do databind (otherwise, databinding causes controls to loose their displayed data)
		' However, if postback is only caused by some message being posted to the user,
		' (without controls), then the databind is not necessary. Unfortunately there is no
		' way for the system to infer the correct action, so instead we check the data controls to
		' see if a parent disables the viewstate (which means that there is no user input and
		' no dynamic content, so no databind is required).
		'
		' Note, of course, that the QuickHelp message box on your aspx should set enableviewstate="false"
		'

		If (Not Me.EnableViewState) Then
			Return True
		End If

		Dim cParent As Control = Me.Parent
		' Only the nearest ancestor with view state off decides. A BaseUserControl or BasePage
		' means no rebind, and any other control means rebind.
		While (Not IsNothing(cParent))
			If (Not cParent.EnableViewState) Then
				If TypeOf cParent Is BaseUserControl Then
					Return False
				End If
				If TypeOf cParent Is BasePage Then
					Return False
				End If
                Return True
            End If
			cParent = cParent.Parent
		End While

		' No ancestor disables view state, so the restored state is used without rebinding.
		Return False

	End Function

	protected overrides sub Render(writer as HtmlTextWriter)
		' A blank or Nothing RequiredRoles shows the control to everyone. Otherwise users outside
		' the roles get no output at all, not even the span.
		if not(RequiredRoles is nothing) AndAlso not( RequiredRoles.Trim() = "")  AndAlso not SecurityControls.IsUserInRole(RequiredRoles) then
			return
		end if
		if len(cssClass) > 0 then
			' The class name is encoded so that quotes in CssClass cannot end the attribute early.
			writer.Write("<span class=""" & HttpUtility.HtmlAttributeEncode(cssClass) & """>")
			mybase.Render(writer)
			writer.Write("</span>")
		else
			mybase.Render(writer)
		end if
	End Sub


	#Region "ViewState Save/Store Handlers"

	''' <summary>
	''' Restore ViewState inputs to data members on restore action.
	''' </summary>
	''' <param name="savedState"></param>
	Protected Overrides Sub LoadViewState(ByVal savedState As Object)
		MyBase.LoadViewState(savedState)
		' Keys and defaults here must match those passed to SaveItem in SaveViewState.
		_RequiredRoles = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "RR", Nothing)
		_CssClass = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "Css", "")
	End Sub

	''' <summary>
	''' Include the control's data members in ViewState save action.
	''' </summary>
	''' <returns></returns>
	Protected Overrides Function SaveViewState() As Object
		' These are written before MyBase.SaveViewState so that they are part of the state it
		' returns.
		BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "RR", _RequiredRoles, Nothing)
		BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "Css", _CssClass, "")
		Return MyBase.SaveViewState()
	End Function
	#End Region

	Protected Overridable Sub BasePage_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.PreRender
       
    End Sub

End Class

End Namespace
