' Literal that tracks an initial value against its Text, hides itself from users without a
' required role, and at render time substitutes NullValueText for empty text and optionally
' encodes whitespace. InitialValue and the other settings live in fields and are copied into
' ViewState on save, so a snapshot taken by ResetInitialValue survives postbacks.
Imports System
Imports System.Web.UI
Imports GalvaVik.Base.Web.UI
Imports GalvaVik.Base.Utils

Namespace GalvaVik.Base.Web.UI.WebControls

<ToolboxData("<{0}:Literal runat=server></{0}:Literal>")> _
<System.ComponentModel.DefaultProperty("Text")> _
Public Class Literal
    Inherits System.Web.UI.WebControls.Literal
    Implements ITracksInitialValue

    Public Overridable Sub ResetInitialValue() Implements ITracksInitialValue.ResetInitialValue
        Me.InitialValue = Me.Text
    End Sub
    ''' <summary>
    ''' Object.Equals treats two Nothings as equal, but Nothing and "" as different, so an unset
    ''' snapshot against empty Text counts as changed.
    ''' </summary>
    Public Overridable Function IsInitialValueCurrentValue() As Boolean Implements ITracksInitialValue.IsInitialValueCurrentValue
        Return System.Object.Equals(Me.InitialValue, Me.Text)
    End Function

	Private _InitialValue As String
	Public Overridable Property InitialValue() As Object Implements ITracksInitialValue.InitialValue
		Get
			Return _InitialValue
		End Get
		Set(ByVal Value As Object)
			' CType uses VB string conversion, so a non-string value such as 5 is stored as "5".
			_InitialValue = CType(Value, String)
		End Set
	End Property

    Public Overridable Property CurrentValue() As Object Implements ITracksInitialValue.CurrentValue
        Get
            Return Me.Text
        End Get
        Set(ByVal Value As Object)
            Me.Text = CType(Value, String)
        End Set
    End Property

	Public Sub New()
		MyBase.New()
	End Sub

	Private _RequiredRoles As String
	<ComponentModel.Bindable(True)> _
	<ComponentModel.Category("Appearance")> _
	<ComponentModel.DefaultValue("")> _
	Public Property RequiredRoles() As String
		Get
			Return _RequiredRoles
		End Get
		Set(ByVal Value As String)
			' An empty string is stored as Nothing, so "" and unset are treated alike by the role
			' check.
			If Len(Value) < 1 Then Value = Nothing
			_RequiredRoles = Value
		End Set
	End Property

	Private _NullValueText As String
	<ComponentModel.Category("Behavior")> _
	<ComponentModel.Bindable(True)> _
	<ComponentModel.DefaultValue("")> _
	Public Property NullValueText() As String
		Get
			Return _NullValueText
		End Get
        Set(ByVal Value As String)
            _NullValueText = Value
        End Set
    End Property

    Private _HtmlEncodeWhiteSpace As Boolean = False
    <ComponentModel.Category("Behavior")> _
    <ComponentModel.Bindable(True)> _
    <ComponentModel.DefaultValue("False")> _
    Public Property HtmlEncodeWhiteSpace() As Boolean
        Get
            Return _HtmlEncodeWhiteSpace
        End Get
        Set(ByVal Value As Boolean)
            _HtmlEncodeWhiteSpace = Value
        End Set
    End Property

	''' <summary>
	''' The role check comes first, so hidden literals skip the text changes. Because the null text
	''' is substituted before encoding, NullValueText is whitespace-encoded too. Render runs after
	''' view state is saved, so these changes to Text are not persisted.
	''' </summary>
	Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
		If TypeOf Me.Page Is BasePage Then
			Dim sysUtils As SystemUtils = CType(Me.Page, BasePage).SystemUtils
			If Not sysUtils.IsUserHasAllowedRole(Me.RequiredRoles, sysUtils.GetUserRole()) Then Return
		End If

		If Len(Me.Text) < 1 AndAlso Len(Me.NullValueText) > 0 Then
			Me.Text = Me.NullValueText
		End If

        If Me.HtmlEncodeWhiteSpace AndAlso Len(Me.Text) > 0 Then
            Me.Text = NetUtils.HtmlEncodeWhiteSpace(Me.Text)
        End If

		MyBase.Render(writer)
	End Sub

	Protected Overrides Sub LoadViewState(ByVal savedState As Object)
		MyBase.LoadViewState(savedState)
		_RequiredRoles = CType(ViewState("RequiredRoles"), String)
		_InitialValue = CType(ViewState("InitialValue"), String)
		_NullValueText = CType(ViewState("NullValueText"), String)
        ' A missing key converts to False through CType(Nothing, Boolean).
        _HtmlEncodeWhiteSpace = CType(ViewState("HtmlEncodeWhiteSpace"), Boolean)
    End Sub

	Protected Overrides Function SaveViewState() As Object
		ViewState("RequiredRoles") = _RequiredRoles
		ViewState("NullValueText") = _NullValueText
        ViewState("InitialValue") = _InitialValue
        ViewState("HtmlEncodeWhiteSpace") = _HtmlEncodeWhiteSpace
		Return MyBase.SaveViewState()
	End Function

End Class

End Namespace
