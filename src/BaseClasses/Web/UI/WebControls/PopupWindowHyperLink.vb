Option Strict On
Option Explicit On 

Imports BaseClasses.Utils
Imports BaseClasses.Web.UI.ViewState

Namespace BaseClasses.Web.UI.WebControls

''' <summary>
''' This class implements the ability to popup a window from within a HyperLink.
''' Depending on the Mode, a normal window, a modal dialog or a modeless dialog is opened.
'''  </summary>
''' <remarks>
''' The window is only opened in direct response to user input (the onclick of the link),
''' and the onclick returns false so the link itself is not followed.
''' </remarks>
<System.Web.UI.ToolboxData("<{0}:PopupWindowHyperLink runat=server></{0}:PopupWindowHyperLink>")> _
<System.ComponentModel.DefaultProperty("Text")> _
Public Class PopupWindowHyperLink
    Inherits HyperLink

#Region "Nested Types"

    <Serializable()> _
    Public Enum PopupMode
        ' DO NOT Change this order because it will de-sync with our use of ordinal values
        Normal = 0
        Modal = 1
        Modeless = 2
    End Enum

#End Region

#Region "Creation Methods"

    ''' <summary>
    ''' Converts a string to a popup mode. Throws an exception if a valid value can't
    ''' be found for popup mode.
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    Public Shared Function ToPopupMode(ByVal s As String) As PopupMode
        Try
            ' Spaces become underscores and case is ignored, so "modal" gives Modal. Enum.Parse
            ' also accepts numeric strings.
            Return DirectCast([Enum].Parse(GetType(PopupMode), _
                    s.Replace(" ", "_"), True), PopupMode)
        Catch ex As Exception
            ' Every failure is reported as an ArgumentException for "s" with the original
            ' exception inside. This includes a Nothing input, which fails at Replace.
            Throw New ArgumentException(Resources.RU.GetErrMsg_InvalidEnumValueString(GetType(PopupMode)), "s", ex)
        End Try
    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' Determines whether the normal popup window gets the focus after it is opened.
    ''' </summary>
    <System.ComponentModel.Bindable(True)> _
    <System.ComponentModel.DefaultValue("True")> _
    <System.ComponentModel.Category("Behavior")> _
    Property IsAutoFocus() As Boolean
        Get
            Return _IsAutoFocus
        End Get
        Set(ByVal Value As Boolean)
            _IsAutoFocus = Value
        End Set
    End Property
    Private _IsAutoFocus As Boolean = True

    ''' <summary>
    ''' Additional window features for the popup window. 
    ''' </summary>
    ''' <remarks>
    ''' See http://developer.netscape.com/docs/manuals/js/client/jsref/window.htm
    ''' for available window features and more information on formatting this 
    ''' string.
    ''' </remarks>
    <System.ComponentModel.Bindable(True)> _
    <System.ComponentModel.DefaultValue("")> _
    <System.ComponentModel.Category("Behavior")> _
    Property WindowFeatures() As String
        Get
            Return _WindowFeatures
        End Get
        Set(ByVal Value As String)
            ' An empty string is stored as Nothing. The Param property then returns Nothing, and
            ' the value matches the Nothing default used for view state.
            If Len(Value) < 1 Then
                Value = Nothing
            End If
            _WindowFeatures = Value
        End Set
    End Property
    Private _WindowFeatures As String

#End Region

#Region "Internal Properties"

    ''' <summary>
    ''' Utility readonly property for OnClick that returns the javascript-string
    ''' literal escaped NavigateUrl property or Nothing if the NavigateUrl
    ''' is not set.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable ReadOnly Property WindowUrlParam() As String
        Get
            Dim urlParam As String = NavigateUrl
            ' ResolveUrl is skipped for an empty URL. Only a Nothing NavigateUrl yields a Nothing
            ' parameter.
            If Len(urlParam) > 0 Then urlParam = ResolveUrl(urlParam)

            If (IsNothing(urlParam)) Then
                Return Nothing
            Else
                Return AspxTextWriter.CreateJScriptStringLiteral(urlParam)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Utility readonly property for OnClick that returns the javascript-string
    ''' literal escaped window name or Nothing if the window Name hasn't been set.
    ''' </summary>
    Protected Overridable ReadOnly Property WindowNameParam() As String
        Get
            If (IsNothing(WindowName)) Then
                Return Nothing
            Else
                Return AspxTextWriter.CreateJScriptStringLiteral(WindowName)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Utility readonly property for OnClick that returns the javascript-string
    ''' literal escaped window features or Nothing if the window features haven't 
    ''' been set.
    ''' </summary>
    Protected Overridable ReadOnly Property WindowFeaturesParam() As String
        Get
            If (IsNothing(WindowFeatures)) Then
                Return Nothing
            Else
                Return AspxTextWriter.CreateJScriptStringLiteral(WindowFeatures)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Utility readonly property for OnClick that returns the javascript-string
    ''' literal escaped window arguments or Nothing if the window arguments haven't 
    ''' been set.
    ''' </summary>
    Protected Overridable ReadOnly Property WindowArgumentsParam() As String
        Get
            If (IsNothing(WindowArguments)) Then
                Return Nothing
            Else
                Return AspxTextWriter.CreateJScriptStringLiteral(WindowArguments)
            End If
        End Get
    End Property

#End Region

#Region "Client-Facing Properties"

    ''' <summary>
    ''' Javascript text that implements opening the popup window.
    ''' </summary>
    ''' <remarks>This is an automatically generated client script.</remarks>
    Public Overridable ReadOnly Property OnClick() As String
        Get
            Dim script As String = ""

            Select Case Mode
                Case PopupMode.Normal
                    script = AspxTextWriter.CreateJScriptFunctionCall_WindowOpen( _
                        WindowUrlParam, WindowNameParam, WindowFeaturesParam, False)
                    ' focus() is chained onto the result of window.open. It applies only in Normal
                    ' mode.
                    If IsAutoFocus Then
                        script &= ".focus()"
                    End If

                Case PopupMode.Modal
                    ' Modal and modeless dialogs receive WindowArguments. WindowName and
                    ' IsAutoFocus are ignored in these modes.
                    script = AspxTextWriter.CreateJScriptFunctionCall_WindowShowModalDialog( _
                        WindowUrlParam, WindowArgumentsParam, WindowFeaturesParam)

                Case PopupMode.Modeless
                    script = AspxTextWriter.CreateJScriptFunctionCall_WindowShowModelessDialog( _
                        WindowUrlParam, WindowArgumentsParam, WindowFeaturesParam)
            End Select

            ' "return false" stops the link from being followed. For example, script X becomes "X;
            ' return false;". A Mode outside the enum leaves the script empty, giving "; return
            ' false;".
            Return String.Format("{0}; return false;", script)
        End Get
    End Property

#End Region

#Region "Popup Properties"

    ''' <summary>
    ''' Name of window opened by the popup. If no window open w/ that name
    ''' exists, a new window of that name is opened.
    ''' 
    ''' This essentially serves the same purpose as Target does on normal 
    ''' HREF tags.
    ''' 
    ''' Note: the keywords _top, _parent, _self, and _blank are reserved for
    ''' a special purpose.
    ''' </summary>
    <System.ComponentModel.Bindable(True)> _
    <System.ComponentModel.DefaultValue("")> _
    <System.ComponentModel.Category("Behavior")> _
    Property WindowName() As String
        Get
            Return _WindowName
        End Get
        Set(ByVal Value As String)
            If Len(Value) < 1 Then
                Value = Nothing
            End If
            _WindowName = Value
        End Set
    End Property
    Private _WindowName As String

    ''' <summary>
    ''' Arguments passed to a Modal popup window.
    ''' </summary>
    <System.ComponentModel.Bindable(True)> _
    <System.ComponentModel.Category("Behavior")> _
    <System.ComponentModel.DefaultValue("")> _
    Property WindowArguments() As String
        Get
            Return _WindowArguments
        End Get
        Set(ByVal value As String)
            If Len(value) < 1 Then
                value = Nothing
            End If
            _WindowArguments = value
        End Set
    End Property
    Private _WindowArguments As String

    ''' <summary>Defines the way windows are opened from referencing this hyperlink control</summary>
    <System.ComponentModel.Bindable(True)> _
    <System.ComponentModel.Category("Behavior")> _
    <System.ComponentModel.DefaultValue("Normal")> _
    Property Mode() As PopupMode
        Get
            Return _Mode
        End Get
        Set(ByVal value As PopupMode)
            _Mode = value
        End Set
    End Property
    Private _Mode As PopupMode = PopupMode.Normal

#End Region

#Region "Client-Facing Methods"

    Protected Overrides Sub AddAttributesToRender(ByVal writer As System.Web.UI.HtmlTextWriter)
        ' Render the href as "javascript:" so the link itself does not navigate

        Dim oldUrl As String = NavigateUrl
        ' NavigateUrl is swapped only while the base adds its attributes, so the href renders as
        ' "javascript:". It is restored before OnClick reads it, so the popup still uses the real
        ' URL.
        NavigateUrl = "javascript:"
        MyBase.AddAttributesToRender(writer)
        NavigateUrl = oldUrl

        ' Setup a JScript onclick handler to open the popup window
        writer.AddAttribute(System.Web.UI.HtmlTextWriterAttribute.Onclick, Me.OnClick, True)
    End Sub

#End Region

#Region "Stated Persistance"

    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        MyBase.LoadViewState(savedState)

        _IsAutoFocus = ViewStateUtils.GetBoolean(ViewState, "IF", True)
        _WindowFeatures = ViewStateUtils.GetString(ViewState, "WF", Nothing)
        _WindowName = ViewStateUtils.GetString(ViewState, "WN", Nothing)
        _WindowArguments = ViewStateUtils.GetString(ViewState, "WA", _
                                                    Nothing)
        ' When "Mo" is absent, CType of Nothing gives 0, which is Normal.
        _Mode = CType(ViewState("Mo"), PopupMode)
    End Sub

    Protected Overrides Function SaveViewState() As Object
        ViewStateUtils.SaveItem(ViewState, "IF", _IsAutoFocus, _
                                True)
        ViewStateUtils.SaveItem(ViewState, "WF", _WindowFeatures, _
                                Nothing)
        ViewStateUtils.SaveItem(ViewState, "WN", _WindowName, Nothing)
        ViewStateUtils.SaveItem(ViewState, "WA", _WindowArguments, _
                                Nothing)
        ' Mode is saved on every request, unlike the other items, which are saved through SaveItem
        ' with a default.
        ViewState("Mo") = _Mode

        Return MyBase.SaveViewState()
    End Function

#End Region

End Class
End Namespace
