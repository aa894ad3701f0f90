' Radio button that can share a group with buttons outside its naming container. When
' GroupNamingContainer is set, it renders its name as FullGroupName (container UniqueID, ":" and
' GroupName) and its value as its UniqueID. LoadPostData then checks whether the posted group
' value equals its own UniqueID, and checking it in code unchecks the other buttons found under
' the container. Without a container it defers to the base grouping. The container is persisted by
' UniqueID and found again on load.
#Region " Imports "

Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections.Specialized
Imports GalvaVik.Base.Web
Imports GalvaVik.Base.Web.UI
Imports GalvaVik.Base.Utils

#End Region

Namespace GalvaVik.Base.Web.UI.WebControls

<ToolboxData("<{0}:RadioButton runat=server></{0}:RadioButton>")> _
Public Class RadioButton
	Inherits BaseRadioButton

	Public Sub New()
		MyBase.New()
	End Sub

	''' <summary>
	''' The container ID is everything before the last ":" of the full name, so "Outer:Inner:grp"
	''' searches under "Outer:Inner". A GroupName that itself contains ":" moves the split point.
	''' </summary>
	Public Shared Function GetAllButtonsInGroup(ByVal p As System.Web.UI.Page, ByVal fullGroupName As String) As RadioButton()
		Dim list As New ArrayList
		Dim groupNamingContainerUniqueID As String = fullGroupName.Substring(0, fullGroupName.LastIndexOf(":"))
		Dim groupNamingContainer As Control = p.FindControl(groupNamingContainerUniqueID)
		AddAllButtonsInGroup(list, groupNamingContainer, fullGroupName)
		Return CType(list.ToArray(GetType(RadioButton)), RadioButton())
	End Function

	''' <summary>
	''' Depth-first over the container itself and all its descendants, matching on FullGroupName.
	''' </summary>
	Private Shared Sub AddAllButtonsInGroup(ByRef list As ArrayList, ByVal c As Control, ByVal fullGroupName As String)
		If TypeOf c Is RadioButton AndAlso CType(c, RadioButton).FullGroupName = fullGroupName Then
			list.Add(c)
		End If
		Dim child As Control
		For Each child In c.Controls
			AddAllButtonsInGroup(list, child, fullGroupName)
		Next
	End Sub

	Private _HtmlAttributes As GalvaVik.Base.Web.UI.AttributeCollectionWrapper
	Public ReadOnly Property HtmlAttributes() As GalvaVik.Base.Web.UI.AttributeCollectionWrapper
		Get
			If IsNothing(_HtmlAttributes) Then
				_HtmlAttributes = New GalvaVik.Base.Web.UI.AttributeCollectionWrapper(Me.Attributes)
			End If
			Return _HtmlAttributes
		End Get
	End Property

	Public Overrides Property Checked() As Boolean
		Get
			Return MyBase.Checked
		End Get
		Set(ByVal Value As Boolean)
			' Only checking a button under an explicit container triggers the group search. The
			' others are set to False, which skips the search, so there is no recursion.
			If Value AndAlso Not IsNothing(Me.Page) AndAlso Not IsNothing(_GroupNamingContainer) Then
				Dim list As RadioButton() = GetAllButtonsInGroup(Me.Page, Me.FullGroupName)
				Dim b As RadioButton
				For Each b In list
					If b IsNot Me Then b.Checked = False
				Next
			End If
			MyBase.Checked = Value
		End Set
	End Property

	''' <summary>
	''' Nothing means the default NamingContainer is used.
	''' </summary>
	Private _GroupNamingContainer As System.Web.UI.Control = Nothing
	<Category("Behavior")> _
	<Bindable(True)> _
	Public Property GroupNamingContainer() As Control
		Get
			If IsNothing(_GroupNamingContainer) Then
				Return Me.NamingContainer
			Else
				Return _GroupNamingContainer
			End If
		End Get
		Set(ByVal Value As Control)
			_GroupNamingContainer = Value
		End Set
	End Property

	Private ReadOnly Property IsUsesDefaultGroupNamingContainer() As Boolean
		Get
			If IsNothing(_GroupNamingContainer) Then Return True
			Return False
		End Get
	End Property

	Private ReadOnly Property FullGroupName() As String
		Get
			' For example, a container with UniqueID "Outer" and GroupName "g" gives "Outer:g",
			' the HTML name all buttons in that group share.
			Return Me.GroupNamingContainer.UniqueID & ":" & Me.GroupName
		End Get
	End Property

	Protected Overrides Function IPostBackDataHandler_LoadPostData(ByVal postDataKey As String, ByVal postCollection As NameValueCollection) As Boolean
		' A checked button on a re-request keeps its state and reports no change.
		If Me.Checked AndAlso TypeOf Me.Page Is BasePage Then
			Dim p As BasePage = CType(Me.Page, BasePage)
			If p.IsReRequest() Then
				Return False
			End If
		End If
		If Not Me.IsUsesDefaultGroupNamingContainer Then
			postDataKey = Me.FullGroupName
			Dim s As String = postCollection(postDataKey)
			' The browser posts the UniqueID of the selected button under the group name. True is
			' returned only on a change, so change events fire once.
			Dim isChecked As Boolean = (s = Me.UniqueID)
			If Me.Checked <> isChecked Then
				Me.Checked = isChecked
				Return True
			Else
				Return False
			End If
		Else
			Return MyBase.IPostBackDataHandler_LoadPostData(postDataKey, postCollection)
		End If
	End Function

	Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
		MyBase.OnPreRender(e)
		' The posted key is FullGroupName, not this UniqueID, so the page will not match it by
		' itself. Registering makes LoadPostData run for checked or disabled buttons, letting a
		' checked one clear itself.
		If Not IsUsesDefaultGroupNamingContainer AndAlso Not IsNothing(MyBase.Page) Then
			If Me.Checked OrElse Not Me.Enabled Then
				MyBase.Page.RegisterRequiresPostBack(Me)
			End If
		End If
	End Sub

	Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
		If Not Me.IsUsesDefaultGroupNamingContainer Then
			' These attributes override the default grouping, so the browser groups by
			' FullGroupName and posts this button's UniqueID as the group value.
			writer.AddAttribute(HtmlTextWriterAttribute.Name, Me.FullGroupName)
			writer.AddAttribute(HtmlTextWriterAttribute.Value, Me.UniqueID)
		End If
		MyBase.Render(writer)
	End Sub

	Protected Overrides Sub LoadViewState(ByVal savedState As Object)
		MyBase.LoadViewState(savedState)
		Dim uid As String = CType(ViewState("GroupNamingContainerUID"), String)
		If IsNothing(uid) Then
			_GroupNamingContainer = Nothing
		Else
			' If no control has the saved UniqueID, FindControl yields Nothing and the default
			' container applies again.
			_GroupNamingContainer = Me.Page.FindControl(uid)
		End If
	End Sub

	Protected Overrides Function SaveViewState() As Object
		If IsNothing(_GroupNamingContainer) Then
			' The key is removed for the default, so a container from an earlier request cannot be
			' restored.
			ViewState.Remove("GroupNamingContainerUID")
		Else
			ViewState("GroupNamingContainerUID") = _GroupNamingContainer.UniqueID
		End If
		Return MyBase.SaveViewState()
	End Function

End Class

End Namespace
