' Extends BasePage so that the whole page is data-bound once, during Load, on the first request;
' on postbacks this handler binds nothing.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports BaseClasses
Imports BaseClasses.Utils
Imports BaseClasses.Data
Imports System
Imports System.Collections
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace BaseClasses.Web.UI
	
Public Class GenericPage
	Inherits BasePage

#Region "Generic Methods for Setting the Choice Fields Properties"


      
#End Region

#Region "Class Event Handlers"

	<Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
	Private Sub InitializeComponent()

	End Sub

	''' <summary>
	''' Attach event handlers on initialization.
	''' </summary>
	Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init

		InitializeComponent()

	End Sub

	''' <summary>
	''' Overide this event to ensure DataBind() is called
	''' </summary>
	Protected Overridable Sub Page_Load_DataBind(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' Me.Page is this page itself, so DataBind cascades to every child control.
		If Not Me.IsPostBack Then Me.Page.DataBind()
	End Sub	
#End Region	

End Class

End Namespace
