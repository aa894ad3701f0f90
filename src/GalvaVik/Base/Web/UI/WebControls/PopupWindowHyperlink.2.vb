' An ASP.NET hyperlink that opens its NavigateUrl in a new browser window, a modal dialog or a
' modeless dialog, chosen by Mode, instead of navigating the current page. The settable properties
' keep their values in private fields, and a blank string is stored as Nothing. The *Param
' properties turn each value into an escaped JScript string literal, or Nothing, for the
' AspxTextWriter call builders. OnClick assembles the script, and AddAttributesToRender writes it
' as the anchor's onclick. The fields survive postbacks through ViewState.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports GalvaVik.Base.Web

Namespace GalvaVik.Base.Web.UI.WebControls

  <ToolboxData("<{0}:PopupWindowHyperlink runat=server></{0}:PopupWindowHyperlink>"), DefaultProperty("Text")> _
  Public Class PopupWindowHyperlink : Inherits HyperLink


    <Serializable()> _
    Public Enum PopupMode
      Normal
      Modal
      Modeless
    End Enum

    ''' <summary>
    ''' Spaces become underscores and the match ignores case, so "modal" yields Modal; Enum.Parse
    ''' also accepts numeric text such as "2" (Modeless).
    ''' </summary>
    Public Shared Function ToPopupMode(ByVal s As String) As PopupMode
      Try
        Return CType([Enum].Parse(GetType(PopupWindowHyperlink.PopupMode), s.Replace(" ", "_"), True), PopupMode)
      Catch ex As Exception
        ' Any parse failure is rethrown as an ArgumentException that keeps the original as its
        ' inner exception, including a null s failing on Replace.
        Throw New ArgumentException(Resources.RU.GetErrMsg_InvalidEnumValueString(GetType(PopupMode)), "s", ex)
      End Try
    End Function

#Region " IsAutoFocus Property"
    <Bindable(True), Category("Behavior"), DefaultValue("True")> _
    Public Property IsAutoFocus() As Boolean
      Get
        Return Me._IsAutoFocus
      End Get
      Set(ByVal Value As Boolean)
        Me._IsAutoFocus = Value
      End Set
    End Property

    Private _IsAutoFocus As Boolean = True

#End Region

#Region " WindowFeatures Property"
    ' since the "open" method help clearly documents the names of these properties
    ' there shouldn't be a need to introduce an enum to help set these properties

    ' known Open window options
    '
    ' resizable - allows the window to be resizable
    ' copyhistory
    ' fullscreen
    ' toolbar - displays the tool bar
    ' location - displays the location bar
    ' directories
    ' status - displays the status bar
    ' menubar - displays the menu bar
    ' titlebar
    ' scrollbars - allows scrollbars when the page is larger than the window

    <Bindable(True), Category("Behavior"), DefaultValue("")> _
    Public Property WindowFeatures() As String
      Get
        Return Me._WindowFeatures
      End Get
      Set(ByVal Value As String)
        ' Len(Nothing) is 0, so both "" and Nothing are stored as Nothing, and the *Param
        ' properties then pass Nothing to the script builders.
        If Len(Value) < 1 Then
          Value = Nothing
        End If
        Me._WindowFeatures = Value
      End Set
    End Property

    Private _WindowFeatures As String

#End Region

#Region " OnClick Property"

    Protected Overridable ReadOnly Property WindowUrlParam() As String
      Get
        ' ResolveUrl runs only on a non-empty URL, turning paths such as "~/page.aspx" into
        ' client-usable ones; an empty but non-null URL is still escaped as a literal.
        Dim url As String = NavigateUrl
        If Len(url) > 0 Then
          url = ResolveUrl(url)
        End If
        If (IsNothing(url)) Then
          Return Nothing
        Else
          ' Escaped all global strings.  (their standards all the same.)
          Return AspxTextWriter.CreateJScriptStringLiteral(url)
        End If
      End Get
    End Property

    Protected Overridable ReadOnly Property WindowNameParam() As String
      Get
        If (IsNothing(WindowName)) Then
          Return Nothing
        Else
          ' Escaped all global strings.  (their standards all the same.)
          Return AspxTextWriter.CreateJScriptStringLiteral(WindowName)
        End If
      End Get
    End Property

    Protected Overridable ReadOnly Property WindowFeaturesParam() As String
      Get
        If (IsNothing(WindowFeatures)) Then
          Return Nothing
        Else
          ' Escaped all global strings.  (their standards all the same.)
          Return AspxTextWriter.CreateJScriptStringLiteral(WindowFeatures)
        End If
      End Get
    End Property

    ''' <summary>
    ''' For Modal and Modeless this takes the place of the window name as the second argument of the
    ''' script call.
    ''' </summary>
    Protected Overridable ReadOnly Property WindowArgumentsParam() As String
      Get
        If (IsNothing(WindowArguments)) Then
          Return Nothing
        End If
        Return AspxTextWriter.CreateJScriptStringLiteral(WindowArguments)
      End Get
    End Property

    Public Overridable ReadOnly Property OnClick() As String
      Get
        Dim anchorCommand As String

        Select Case Mode
          Case PopupMode.Normal
            ' The window.open expression yields the new window, so ".focus()" can be chained onto
            ' it directly.
            anchorCommand = AspxTextWriter.CreateJScriptFunctionCall_WindowOpen(WindowUrlParam, WindowNameParam, WindowFeaturesParam, False)
            If IsAutoFocus Then
              anchorCommand &= ".focus()"
            End If
          ' The dialog modes ignore WindowName and IsAutoFocus and pass WindowArguments instead.
          Case PopupMode.Modal
            anchorCommand = AspxTextWriter.CreateJScriptFunctionCall_WindowShowModalDialog(WindowUrlParam, WindowArgumentsParam, WindowFeaturesParam)
          Case PopupMode.Modeless
            anchorCommand = AspxTextWriter.CreateJScriptFunctionCall_WindowShowModelessDialog(WindowUrlParam, WindowArgumentsParam, WindowFeaturesParam)
        End Select

        ' Returning false from the handler keeps the browser from following the anchor's href
        ' after the script runs.
        Return String.Format("{0}; return false;", anchorCommand)

      End Get
    End Property

#End Region

#Region " WindowName Property"
    <Bindable(True), Category("Behavior"), DefaultValue("")> _
    Public Property WindowName() As String
      Get
        Return Me._WindowName
      End Get
      Set(ByVal Value As String)
        If Len(Value) < 1 Then
          Value = Nothing
        End If
        Me._WindowName = Value
      End Set
    End Property

    Private _WindowName As String

#End Region

#Region " Arguments Property"
    <Bindable(True), Category("Behavior"), DefaultValue("")> _
    Public Property WindowArguments() As String
      Get
        Return Me._WindowArguments
      End Get
      Set(ByVal Value As String)
        If Len(Value) < 1 Then
          Value = Nothing
        End If
        Me._WindowArguments = Value
      End Set
    End Property

    Private _WindowArguments As String

#End Region

#Region " Mode Property"
    <Bindable(True), Category("Behavior"), DefaultValue("Normal")> _
    Public Property Mode() As PopupMode
      Get
        Return Me._Mode
      End Get
      Set(ByVal Value As PopupMode)
        Me._Mode = Value
      End Set
    End Property

    Private _Mode As PopupMode = PopupMode.Normal

#End Region

    Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
      Dim navigateUrl As String = Me.NavigateUrl
      ' NavigateUrl is swapped to "javascript:" only while the base class writes its attributes,
      ' so the rendered href does nothing itself.
      Me.NavigateUrl = "javascript:"
      MyBase.AddAttributesToRender(writer)
      ' The real URL must be restored before OnClick is read, since WindowUrlParam builds the
      ' script from NavigateUrl; restoring also leaves the control's state unchanged.
      Me.NavigateUrl = navigateUrl
      writer.AddAttribute(HtmlTextWriterAttribute.Onclick, OnClick, True)
    End Sub

    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
      ' The base load must run first so the ViewState entries read below are populated.
      MyBase.LoadViewState(savedState)

      ' A missing "IsAutoFocus" entry converts from Nothing to False, not to the field's default
      ' of True.
      Me._IsAutoFocus = CType(Me.ViewState("IsAutoFocus"), Boolean)
      Me._WindowFeatures = CType(Me.ViewState("WindowFeatures"), String)
      Me._WindowName = CType(Me.ViewState("WindowName"), String)
      Me._WindowArguments = CType(Me.ViewState("WindowArguments"), String)
      Me._Mode = CType(Me.ViewState("Mode"), PopupMode)
    End Sub

    Protected Overrides Function SaveViewState() As Object
      ' The fields are copied into ViewState before the base save so they are included in the
      ' returned state.
      Me.ViewState("IsAutoFocus") = Me._IsAutoFocus
      Me.ViewState("WindowFeatures") = Me._WindowFeatures
      Me.ViewState("WindowName") = Me._WindowName
      Me.ViewState("WindowArguments") = Me._WindowArguments
      Me.ViewState("Mode") = Me._Mode
      Return MyBase.SaveViewState()
    End Function

  End Class

End Namespace
