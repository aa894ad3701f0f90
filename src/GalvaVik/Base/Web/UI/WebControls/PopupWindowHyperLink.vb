' Hyperlink that opens its NavigateUrl in a popup instead of navigating. It chooses a normal
' window, a modal dialog or a modeless dialog from Mode. AddAttributesToRender writes an href of
' "javascript:" and an onclick script from OnClick. OnClick assembles that script from the
' Window*Param properties, each a JScript string literal or Nothing. Its own settings are kept in
' fields and copied into ViewState on save.
#Region " Imports "

Imports System
Imports System.ComponentModel
Imports System.Web.UI

#End Region

Namespace GalvaVik.Base.Web.UI.WebControls

<ComponentModel.DefaultProperty("Text")> _
<ToolboxData("<{0}:PopupWindowHyperLink runat=server></{0}:PopupWindowHyperLink>")> _
Public Class PopupWindowHyperLink
	Inherits HyperLink

	<Serializable()> _
	Public Enum PopupMode
		Normal
		Modal
		Modeless
	End Enum

	''' <summary>
	''' Spaces become underscores and matching ignores case, so "modal" gives Modal. Enum.Parse also
	''' accepts numbers, so "2" gives Modeless. A null or unknown string is rethrown as
	''' ArgumentException with the original as inner exception.
	''' </summary>
	Public Shared Function ToPopupMode(ByVal s As String) As PopupMode
		Try
			Dim result As PopupMode = CType([Enum].Parse(GetType(PopupMode), s.Replace(" ", "_"), True), PopupMode)
			Return result
		Catch ex As System.Exception
            Throw New ArgumentException(GalvaVik.Base.Resources.RU.GetErrMsg_InvalidEnumValueString(GetType(PopupMode)), "s", ex)
		End Try
	End Function

	Public Sub New()
		MyBase.New()
	End Sub

	Private _IsAutoFocus As Boolean = True
	<ComponentModel.DefaultValue("True")> _
	<Category("Behavior")> _
	<Bindable(True)> _
	Public Property IsAutoFocus() As Boolean
		Get
			Return _IsAutoFocus
		End Get
		Set(ByVal Value As Boolean)
			_IsAutoFocus = Value
		End Set
	End Property

	Private _WindowFeatures As String
	<Category("Behavior")> _
	<Bindable(True)> _
	<ComponentModel.DefaultValue("")> _
	Public Property WindowFeatures() As String
		Get
			Return _WindowFeatures
		End Get
		Set(ByVal Value As String)
			' Empty is stored as Nothing so WindowFeaturesParam returns Nothing rather than an
			' empty literal.
			If Len(Value) < 1 Then Value = Nothing
			_WindowFeatures = Value
		End Set
	End Property

	Protected Overridable ReadOnly Property WindowUrlParam() As String
		Get
			Dim url As String = Me.NavigateUrl
			' Only a non-empty URL is resolved, so "~/" paths become app-relative. An empty URL
			' still becomes an empty string literal, because only Nothing returns Nothing.
			If Len(url) > 0 Then url = Me.ResolveUrl(url)
			If IsNothing(url) Then Return Nothing
			Return AspxTextWriter.CreateJScriptStringLiteral(url)
		End Get
	End Property

	Protected Overridable ReadOnly Property WindowNameParam() As String
		Get
			If IsNothing(Me.WindowName) Then Return Nothing
			Return AspxTextWriter.CreateJScriptStringLiteral(Me.WindowName)
		End Get
	End Property

	Protected Overridable ReadOnly Property WindowFeaturesParam() As String
		Get
			If IsNothing(Me.WindowFeatures) Then Return Nothing
			Return AspxTextWriter.CreateJScriptStringLiteral(Me.WindowFeatures)
		End Get
	End Property

	Protected Overridable ReadOnly Property WindowArgumentsParam() As String
		Get
			If IsNothing(Me.WindowArguments) Then Return Nothing
			Return AspxTextWriter.CreateJScriptStringLiteral(Me.WindowArguments)
		End Get
	End Property

	Public Overridable ReadOnly Property OnClick() As String
		Get
			Dim s As String
			' A Mode outside the three members leaves s as Nothing, and the result is just ";
			' return false;".
			Select Case Me.Mode
				Case PopupMode.Normal
					s = AspxTextWriter.CreateJScriptFunctionCall_WindowOpen(Me.WindowUrlParam, Me.WindowNameParam, Me.WindowFeaturesParam, False)
					' Focus is applied to the window that window.open returns, so it exists only
					' in Normal mode.
					If Me.IsAutoFocus Then s &= ".focus()"
				Case PopupMode.Modal
					s = AspxTextWriter.CreateJScriptFunctionCall_WindowShowModalDialog(Me.WindowUrlParam, Me.WindowArgumentsParam, Me.WindowFeaturesParam)
				Case PopupMode.Modeless
					s = AspxTextWriter.CreateJScriptFunctionCall_WindowShowModelessDialog(Me.WindowUrlParam, Me.WindowArgumentsParam, Me.WindowFeaturesParam)
			End Select
			' The trailing "return false;" cancels the link's own navigation after the popup
			' opens.
			Return String.Format("{0}; return false;", s)
		End Get
	End Property

    Private _WindowName As String
	<ComponentModel.DefaultValue("")> _
	<Category("Behavior")> _
	<Bindable(True)> _
	Public Property WindowName() As String
		Get
			Return _WindowName
		End Get
		Set(ByVal Value As String)
			If Len(Value) < 1 Then Value = Nothing
			_WindowName = Value
		End Set
	End Property

	Private _WindowArguments As String
	<ComponentModel.DefaultValue("")> _
	<Bindable(True)> _
	<Category("Behavior")> _
	Public Property WindowArguments() As String
		Get
			Return _WindowArguments
		End Get
		Set(ByVal Value As String)
			If Len(Value) < 1 Then Value = Nothing
			_WindowArguments = Value
		End Set
	End Property

	Private _Mode As PopupMode = PopupMode.Normal
	<ComponentModel.DefaultValue("Normal")> _
	<Category("Behavior")> _
	<Bindable(True)> _
	Public Property Mode() As PopupMode
		Get
			Return _Mode
		End Get
		Set(ByVal Value As PopupMode)
			_Mode = Value
		End Set
	End Property

	Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
		Dim s As String = Me.NavigateUrl
		' The base writes href from NavigateUrl, so it is swapped for "javascript:" while base
		' attributes are added. It is restored before OnClick runs, because WindowUrlParam reads
		' the real NavigateUrl.
		Me.NavigateUrl = "javascript:"
		MyBase.AddAttributesToRender(writer)
		Me.NavigateUrl = s
		' The last argument asks the writer to encode the script as an attribute value.
		writer.AddAttribute(HtmlTextWriterAttribute.Onclick, OnClick, True)
	End Sub

	Protected Overrides Sub LoadViewState(ByVal savedState As Object)
		MyBase.LoadViewState(savedState)
		_IsAutoFocus = CType(ViewState("IsAutoFocus"), Boolean)
		_WindowFeatures = CType(ViewState("WindowFeatures"), String)
		_WindowName = CType(ViewState("WindowName"), String)
		_WindowArguments = CType(ViewState("WindowArguments"), String)
		' A missing key converts to 0, which is PopupMode.Normal, and missing booleans convert to
		' False.
		_Mode = CType(ViewState("Mode"), PopupMode)
	End Sub

	Protected Overrides Function SaveViewState() As Object
		ViewState("IsAutoFocus") = _IsAutoFocus
		ViewState("WindowFeatures") = _WindowFeatures
		ViewState("WindowName") = _WindowName
		ViewState("WindowArguments") = _WindowArguments
		ViewState("Mode") = _Mode
		Return MyBase.SaveViewState()
	End Function

End Class

End Namespace
