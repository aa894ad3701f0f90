Imports System.ComponentModel
Imports BaseClasses.Web.UI
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BaseClasses.Utils

Namespace BaseClasses.Web.UI.WebControls
	#Region "Controls"

	''' <summary>
	''' This control implements a simple Image Button
	''' </summary>
	<ToolboxData("<{0}:ImageButton runat=server></{0}:ImageButton>"), _
	DefaultProperty("ImageURL")> _
	Public Class ImageButton
		Inherits System.Web.UI.WebControls.ImageButton
		Implements BaseClasses.IEventProducer

#Region "IEventProducer Members"
		Public Event ApplicationEvent(ByVal eventArgs As BaseClasses.ApplicationEventArgs) Implements IEventProducer.ApplicationEvent

		Protected Sub RegisterEventConsumers() Implements BaseClasses.IEventProducer.RegisterEventConsumers
			MiscUtils.RegisterEventConsumers(Me, Consumers, False)
		End Sub

		Private _Consumers As String
		<Category("Behavior"), DefaultValue(""), Bindable(True)> _
		Public Property Consumers() As String Implements IEventProducer.Consumers
			Get
				Return _Consumers
			End Get
			Set(ByVal value As String)
				_Consumers = value
			End Set
		End Property

		''' <summary>
		''' Handlers see the button itself as EventSource. Only after they run is the source moved
		''' up one level to an enclosing UserControl, so the redirect sees the user control.
		''' </summary>
		Private Sub RaiseApplicationEvent(ByVal args As ApplicationEventArgs)
			RaiseEvent ApplicationEvent(args)

			If TypeOf CType(args.EventSource, Control).Parent Is System.Web.UI.UserControl Then
				args.EventSource = CType(args.EventSource, Control).Parent
			End If

			' Clicks need a BasePage host. This cast has no type check, unlike Render.
			CType(Me.Page, BasePage).RedirectAfterEvent(args)
		End Sub
#End Region

		Private Sub ImageButton_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles Me.Click
			'if a CausesValidation button was used to post back, check whether the
			'validation was successfull. Buttons may be placed on a page to be used with
			'client interface, and should not be used to post to the server.
			'We don't check for validation on ASP buttons that don't have CausesValidation="true".
			If Me.CausesValidation AndAlso Not Me.Page.IsValid Then
				'cancel the OnClick event
				Return
			End If
			'Raise the event
			Dim args As New ApplicationEventArgs(Me, Me.CommandName _
					, sender, e, Me.CommandArgument, Me.RedirectUrl, Nothing)
			' Len(Nothing) is 0, so an unset or empty RedirectArgument keeps whatever the event
			' args already hold.
			If Len(RedirectArgument) > 0 Then
				args.RedirectArgument = RedirectArgument
			End If

			' A redirect that ends the response arrives as a ThreadAbortException. View state is
			' cached first and the abort is then passed on, so the request still ends.
			Try
				RaiseApplicationEvent(args)
			Catch ex As System.Threading.ThreadAbortException
				BaseClasses.Web.UI.WebControls.Button.CachePageViewStateBeforeRedirecting(Me.Page)
				Throw ex
			Catch ex As Exception
				BaseClasses.Web.UI.WebControls.Button.RegisterButtonClickExceptionAlert( _
				    Me, Me.AlternateText, ex)
			End Try
		End Sub

		Private _HtmlAttributes As AttributeCollectionWrapper
		Public ReadOnly Property HtmlAttributes() As AttributeCollectionWrapper
			Get
				If IsNothing(_HtmlAttributes) Then
					_HtmlAttributes = New AttributeCollectionWrapper(MyBase.Attributes)
				End If
				Return _HtmlAttributes
			End Get
		End Property

		Private _RequiredRoles As String
		<Bindable(True), _
			DefaultValue(""), _
			Category("Appearance")> _
				Public Property RequiredRoles() As String
			Get
				Return _RequiredRoles
			End Get
			Set(ByVal value As String)
				' An empty string is stored as Nothing, so "no roles" and "unset" are the same
				' value and match the Nothing default used in SaveViewState.
				If Len(value) < 1 Then
					value = Nothing
				End If
				_RequiredRoles = value
			End Set
		End Property

		Private _RedirectUrl As String
		<Category("Behavior"), Bindable(True), DefaultValue("")> _
		Public Property RedirectUrl() As String
			Get
				Return _RedirectUrl
			End Get
			Set(ByVal value As String)
				_RedirectUrl = value
			End Set
		End Property

		Private _RedirectArgument As String
		<Bindable(True), Category("Behavior"), DefaultValue("")> _
		Public Property RedirectArgument() As String
			Get
				Return _RedirectArgument
			End Get
			Set(ByVal value As String)
				_RedirectArgument = value
			End Set
		End Property

		Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
			' On a page that is not a BasePage the role check is skipped and the control always
			' renders.
			If TypeOf (Page) Is BasePage Then
				Dim sysutils As SystemUtils = DirectCast(Page, BasePage).SystemUtils
				' A user without the role gets no markup at all. The control still stays in the
				' tree and keeps its view state.
				If Not sysutils.IsUserHasAllowedRole(Me.RequiredRoles, sysutils.GetUserRole()) Then
					Return
				End If
			End If
			MyBase.Render(writer)
		End Sub

		''' <summary>
		''' Base state is loaded first so the ViewState bag is filled before these entries are read
		''' back into the fields.
		''' </summary>
		Protected Overrides Sub LoadViewState(ByVal savedState As Object)
			MyBase.LoadViewState(savedState)
			_RequiredRoles = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "RequiredRoles", Nothing)
			_Consumers = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "Consumers", Nothing)
			_RedirectUrl = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "RedirectUrl", Nothing)
			_RedirectArgument = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "RedirectArgument", Nothing)
		End Sub

		''' <summary>
		''' Fields are copied into ViewState before MyBase.SaveViewState, so they are part of the
		''' state it returns. Reversing the order would drop them.
		''' </summary>
		Protected Overrides Function SaveViewState() As Object
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "RequiredRoles", _RequiredRoles, Nothing)
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "Consumers", _Consumers, Nothing)
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "RedirectUrl", _RedirectUrl, Nothing)
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "RedirectArgument", _RedirectArgument, Nothing)
			Return MyBase.SaveViewState()
		End Function
	End Class

	''' <summary>
	''' This Label control implements a simple Label
	''' </summary>
	<DefaultProperty("Text"), ToolboxData("<{0}:Label runat=server></{0}:Label>")> _
	Public Class Label
		Inherits System.Web.UI.WebControls.Label
        Implements ITracksInitialValue

        'Viewstate key
        Friend Const TextViewStateKey As String = "Text"

        Private _InitialValue As String
        ''' <summary>
        ''' InitialValue starts as Nothing while an unset Label.Text reads as "".
        ''' Object.Equals(Nothing, "") is False, so this is False until ResetInitialValue or a load
        ''' from view state.
        ''' </summary>
        Public Overridable Function IsInitialValueCurrentValue() As Boolean Implements ITracksInitialValue.IsInitialValueCurrentValue
            Return Object.Equals(Me.InitialValue, Me.Text)
        End Function
        Public Overridable Sub ResetInitialValue() Implements ITracksInitialValue.ResetInitialValue
            InitialValue = Me.Text
        End Sub
        Public Overridable Property InitialValue() As Object Implements ITracksInitialValue.InitialValue
            Get
                Return _InitialValue
            End Get
            Set(ByVal value As Object)
                ' The field is a String, so any object is kept in string form. Setting 5 reads
                ' back "5".
                _InitialValue = value
            End Set
        End Property
        Public Overridable Property CurrentValue() As Object Implements ITracksInitialValue.CurrentValue
            Get
                Return Text
            End Get
            Set(ByVal value As Object)
                Text = value
            End Set
        End Property

		Private _HtmlAttributes As AttributeCollectionWrapper
		Public ReadOnly Property HtmlAttributes() As AttributeCollectionWrapper
			Get
				If IsNothing(_HtmlAttributes) Then
					_HtmlAttributes = New AttributeCollectionWrapper(MyBase.Attributes)
				End If
				Return _HtmlAttributes
			End Get
		End Property
		Private _RequiredRoles As String
		<Bindable(True), _
			Category("Appearance"), _
			DefaultValue("")> _
		Public Property RequiredRoles() As String
			Get
				Return _RequiredRoles
			End Get
			Set(ByVal value As String)
				If Len(value) < 1 Then
					value = Nothing
				End If
				_RequiredRoles = value
			End Set
		End Property

		Private _NullValueText As String
		''' <summary>
		''' Gets or sets the text that is displayed when the text is not set.
		''' </summary>
		<DefaultValue(""), Category("Behavior"), Bindable(True)> _
		Public Property NullValueText() As String
			Get
				Return _NullValueText
			End Get
			Set(ByVal value As String)
				_NullValueText = value
			End Set
		End Property

		Private _HtmlEncodeWhiteSpace As Boolean = False
		''' <summary>
		''' Gets or sets a value for indicating whether the displayed text is encoded using HTML encoded
		''' </summary>
		<Category("Behavior"), Bindable(True), DefaultValue("False")> _
		Public Property HtmlEncodeWhiteSpace() As Boolean
			Get
				Return _HtmlEncodeWhiteSpace
			End Get
			Set(ByVal value As Boolean)
				_HtmlEncodeWhiteSpace = value
			End Set
		End Property

		Private _RenderContentsOnly As Boolean = False
		<DefaultValue("False"), Bindable(True), Category("Behavior")> _
		Public Property RenderContentsOnly() As Boolean
			Get
				Return _RenderContentsOnly
			End Get
			Set(ByVal value As Boolean)
				_RenderContentsOnly = value
			End Set
		End Property

		Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
			' Label needs a BasePage host. Unlike the buttons there is no type check before this
			' cast.
			Dim sysutils As SystemUtils = DirectCast(Page, BasePage).SystemUtils
			'check whether the current user is allowed based on role
			If Not sysutils.IsUserHasAllowedRole(Me.RequiredRoles, sysutils.GetUserRole()) Then
				Return
			End If

			' With non-literal child controls the base rendering outputs the children, not Text,
			' so fallback text and encoding are skipped.
			If Me.ChildControlsCreated AndAlso HasControls() AndAlso Not IsLiteralContent() Then
				' Do not provide a default text because of the child controls
			Else
				' Provide default text because no databinding
				If Len(Me.Text) < 1 AndAlso Len(NullValueText) > 0 Then
					' Render runs after view state is saved, so this substitute text is never
					' persisted and a later postback still sees an empty Text.
					Me.Text = NullValueText
				End If
				' Encoding comes after the fallback so NullValueText is encoded too. The encoded
				' Text is not saved either, so it is never encoded twice across postbacks.
				If HtmlEncodeWhiteSpace AndAlso Len(Text) > 0 Then
					Text = NetUtils.HtmlEncodeWhiteSpace(Text)
				End If
			End If

			' Writes only the text or children, without the surrounding span and its attributes.
			If RenderContentsOnly Then
				RenderContents(writer)
			Else
				MyBase.Render(writer)
			End If
		End Sub 'Render

		Protected Overrides Sub LoadViewState(ByVal savedState As Object)
			MyBase.LoadViewState(savedState)
			_RequiredRoles = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "RequiredRoles", Nothing)
            ' InitialValue travels with the page so the comparison uses the value captured in an
            ' earlier request.
            _InitialValue = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "InitialValue", Nothing)
			_NullValueText = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "NullValueText", Nothing)
			_HtmlEncodeWhiteSpace = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetBoolean(ViewState, "HtmlEncodeWhiteSpace", False)
			_RenderContentsOnly = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetBoolean(ViewState, "RenderContentsOnly", False)
		End Sub

		Protected Overrides Function SaveViewState() As Object
			' Do not save the ViewState Text if there are child controls that already handle the state
			If Me.ChildControlsCreated AndAlso Me.HasControls() AndAlso Not IsLiteralContent Then
				If Not IsNothing(ViewState(TextViewStateKey)) Then
					ViewState(TextViewStateKey) = Nothing
				End If
			End If

			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "RequiredRoles", _RequiredRoles, Nothing)
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "NullValueText", _NullValueText, Nothing)
            BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "InitialValue", _InitialValue, Nothing)
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "HtmlEncodeWhiteSpace", _HtmlEncodeWhiteSpace, False)
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "RenderContentsOnly", _RenderContentsOnly, False)
			Return MyBase.SaveViewState()
		End Function
	End Class

	''' <summary>
	''' Summary description for LinkButton.
	''' </summary>
	<DefaultProperty("Text"), ToolboxData("<{0}:LinkButton runat=server></{0}:LinkButton>")> _
	Public Class LinkButton
		Inherits System.Web.UI.WebControls.LinkButton
		Implements BaseClasses.IEventProducer

#Region "IEventProducer Members"

		Public Event ApplicationEvent(ByVal eventArgs As BaseClasses.ApplicationEventArgs) Implements IEventProducer.ApplicationEvent

		Protected Sub RegisterEventConsumers() Implements BaseClasses.IEventProducer.RegisterEventConsumers
			MiscUtils.RegisterEventConsumers(Me, Consumers, False)
		End Sub

		Private _Consumers As String
		<DefaultValue(""), Bindable(True), Category("Behavior")> _
		Public Property Consumers() As String Implements IEventProducer.Consumers
			Get
				Return _Consumers
			End Get
			Set(ByVal value As String)
				_Consumers = value
			End Set
		End Property

		Private Sub RaiseApplicationEvent(ByVal args As ApplicationEventArgs)
			RaiseEvent ApplicationEvent(args)

			If TypeOf CType(args.EventSource, Control).Parent Is System.Web.UI.UserControl Then
				args.EventSource = CType(args.EventSource, Control).Parent
			End If

			CType(Me.Page, BasePage).RedirectAfterEvent(args)
		End Sub

#End Region

		Private Sub Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
			' if a CausesValidation button was used to post back, check whether the
			' validation was successfull. Buttons may be placed on a page to be used with
			' client interface, and should not be used to post to the server.
			' We don't check for validation on ASP buttons that don't have CausesValidation="true".
			If Me.CausesValidation AndAlso Not Me.Page.IsValid Then
				' cancel the OnClick event
				Exit Sub
			End If
			' Raise the event
			Dim args As New ApplicationEventArgs(Me, Me.CommandName, sender, e, Me.CommandArgument, Me.RedirectUrl, Nothing)
			If Len(RedirectArgument) > 0 Then
				args.RedirectArgument = Me.RedirectArgument
			End If

			Try
				Me.RaiseApplicationEvent(args)
			Catch ex As System.Threading.ThreadAbortException
				BaseClasses.Web.UI.WebControls.Button.CachePageViewStateBeforeRedirecting(Me.Page)
				Throw ex
			Catch ex As Exception
				BaseClasses.Web.UI.WebControls.Button.RegisterButtonClickExceptionAlert( _
				    Me, Me.Text, ex)
			End Try
		End Sub

		Private _HtmlAttributes As AttributeCollectionWrapper
		Public ReadOnly Property HtmlAttributes() As AttributeCollectionWrapper
			Get
				If IsNothing(_HtmlAttributes) Then
					_HtmlAttributes = New AttributeCollectionWrapper(MyBase.Attributes)
				End If
				Return _HtmlAttributes
			End Get
		End Property
		Private _RequiredRoles As String
		<DefaultValue(""), Category("Appearance"), Bindable(True)> _
		Public Property RequiredRoles() As String
			Get
				Return _RequiredRoles
			End Get
			Set(ByVal value As String)
				If Len(value) < 1 Then
					value = Nothing
				End If
				_RequiredRoles = value
			End Set
		End Property
		Private _RedirectUrl As String
		<Bindable(True), Category("Behavior"), DefaultValue("")> _
		Public Property RedirectUrl() As String
			Get
				Return _RedirectUrl
			End Get
			Set(ByVal value As String)
				_RedirectUrl = value
			End Set
		End Property
		Private _RedirectArgument As String
		<Category("Behavior"), Bindable(True), DefaultValue("")> _
		Public Property RedirectArgument() As String
			Get
				Return _RedirectArgument
			End Get
			Set(ByVal value As String)
				_RedirectArgument = value
			End Set
		End Property

		Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
			If TypeOf (Page()) Is BasePage Then
				Dim sysutils As SystemUtils = DirectCast(Page, BasePage).SystemUtils
				If Not sysutils.IsUserHasAllowedRole(Me.RequiredRoles, sysutils.GetUserRole()) Then
					Return
				End If
			End If
			MyBase.Render(writer)
		End Sub

		Protected Overrides Sub LoadViewState(ByVal savedState As Object)
			MyBase.LoadViewState(savedState)
			_RequiredRoles = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "RequiredRoles", Nothing)
			_Consumers = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "Consumers", Nothing)
			_RedirectUrl = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "RedirectUrl", Nothing)
			_RedirectArgument = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "RedirectArgument", Nothing)
		End Sub
		Protected Overrides Function SaveViewState() As Object
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "RequiredRoles", _RequiredRoles, Nothing)
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "Consumers", _Consumers, Nothing)
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "RedirectUrl", _RedirectUrl, Nothing)
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "RedirectArgument", _RedirectArgument, Nothing)
			Return MyBase.SaveViewState()
		End Function
	End Class

	''' <summary>
	''' This ListBox control implements the functionality which allows to restore this control
	''' to its initial (empty) state by clearing values of other controls.
	''' </summary>
	<ToolboxData("<{0}:ListBox runat=server></{0}:ListBox>")> _
	Public Class ListBox
		Inherits System.Web.UI.WebControls.ListBox
		Private _HtmlAttributes As AttributeCollectionWrapper
		Public ReadOnly Property HtmlAttributes() As AttributeCollectionWrapper
			Get
				If IsNothing(_HtmlAttributes) Then
					_HtmlAttributes = New AttributeCollectionWrapper(MyBase.Attributes)
				End If
				Return _HtmlAttributes
			End Get
		End Property

	End Class

	''' <summary>
	''' This Literal control implements a simple Literal and is similar to the BaseClasses.Web.UI.WebControls.Label control
	''' Due to the fact that this is not derived from the BaseClasses.Web.UI.WebControls.Label, only a subset of Label functionality is provided.
	''' This is done to eliminate an unnecessary shared viewstate data. 
	''' This control is expected to have performance advantage over Label.
	''' </summary>
	<DefaultProperty("Text"), ToolboxData("<{0}:Literal runat=server></{0}:Literal>")> _
	Public Class Literal
        Inherits System.Web.UI.WebControls.Literal
        Implements ITracksInitialValue

        Private _InitialValue As String
        Public Overridable Function IsInitialValueCurrentValue() As Boolean Implements ITracksInitialValue.IsInitialValueCurrentValue
            Return Object.Equals(Me.InitialValue, Me.Text)
        End Function
        Public Overridable Sub ResetInitialValue() Implements ITracksInitialValue.ResetInitialValue
            InitialValue = Me.Text
        End Sub
        Public Overridable Property InitialValue() As Object Implements ITracksInitialValue.InitialValue
            Get
                Return _InitialValue
            End Get
            Set(ByVal value As Object)
                _InitialValue = value
            End Set
        End Property
        Public Overridable Property CurrentValue() As Object Implements ITracksInitialValue.CurrentValue
            Get
                Return Text
            End Get
            Set(ByVal value As Object)
                Text = value
            End Set
        End Property

		Private _RequiredRoles As String
		<Bindable(True), _
				DefaultValue(""), _
				Category("Appearance")> _
		Public Property RequiredRoles() As String
			Get
				Return _RequiredRoles
			End Get
			Set(ByVal value As String)
				If Len(value) < 1 Then
					value = Nothing
				End If
				_RequiredRoles = value
			End Set
		End Property

		Private _NullValueText As String
		''' <summary>
		''' Gets or sets the text that is displayed when the text is not set.
		''' </summary>
        <DefaultValue(""), Bindable(True), Category("Behavior")> _
        Public Property NullValueText() As String
            Get
                Return _NullValueText
            End Get
            Set(ByVal value As String)
                _NullValueText = value
            End Set
        End Property

		Private _HtmlEncodeWhiteSpace As Boolean = False
		''' <summary>
		''' Gets or sets a value for indicating whether the displayed text is encoded using HTML encoded
		''' </summary>
		<DefaultValue("False"), Category("Behavior"), Bindable(True)> _
		Public Property HtmlEncodeWhiteSpace() As Boolean
			Get
				Return _HtmlEncodeWhiteSpace
			End Get
			Set(ByVal value As Boolean)
				_HtmlEncodeWhiteSpace = value
			End Set
		End Property

		Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
			' Literal also needs a BasePage host, with no type check before the cast.
			Dim sysutils As SystemUtils = DirectCast(Page(), BasePage).SystemUtils
			' check whether the current user is allowed based on role
			If Not sysutils.IsUserHasAllowedRole(Me.RequiredRoles, sysutils.GetUserRole()) Then
				Return
			End If

			' This follows the same order as Label: fallback first, then encoding. The changed
			' Text is not saved because saving happens before Render.
			If Len(Me.Text) < 1 AndAlso Len(NullValueText) > 0 Then
                Me.Text = NullValueText
            End If
            If HtmlEncodeWhiteSpace AndAlso Len(Text) > 0 Then
                Text = BaseClasses.Utils.NetUtils.HtmlEncodeWhiteSpace(Text)
            End If

            MyBase.Render(writer)
        End Sub

		Protected Overrides Sub LoadViewState(ByVal savedState As Object)
			MyBase.LoadViewState(savedState)
			_RequiredRoles = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "RequiredRoles", Nothing)
            _InitialValue = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "InitialValue", Nothing)
			_NullValueText = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "NullValueText", Nothing)
			_HtmlEncodeWhiteSpace = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetBoolean(ViewState, "HtmlEncodeWhiteSpace", False)
		End Sub

		Protected Overrides Function SaveViewState() As Object
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "RequiredRoles", _RequiredRoles, Nothing)
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "NullValueText", _NullValueText, Nothing)
            BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "InitialValue", _InitialValue, Nothing)
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "HtmlEncodeWhiteSpace", _HtmlEncodeWhiteSpace, False)
			Return MyBase.SaveViewState()
		End Function
	End Class

	''' <summary>
	''' This Panel control implements a simple Panel control with populated ID 
	''' </summary>
	<ToolboxData("<{0}:Panel runat=server></{0}:Panel>")> _
	Public Class Panel
		Inherits System.Web.UI.WebControls.Panel
		Private _HtmlAttributes As AttributeCollectionWrapper
		Public ReadOnly Property HtmlAttributes() As AttributeCollectionWrapper
			Get
				If IsNothing(_HtmlAttributes) Then
					_HtmlAttributes = New AttributeCollectionWrapper(MyBase.Attributes)
				End If
				Return _HtmlAttributes
			End Get
		End Property

	End Class

	''' <summary>
	''' This PlaceHolder control implements a simple PlaceHolder control with populated ID 
	''' </summary>
	<ToolboxData("<{0}:PlaceHolder runat=server></{0}:PlaceHolder>")> _
	Public Class PlaceHolder
		Inherits System.Web.UI.WebControls.PlaceHolder
	End Class

	''' <summary>
	''' Summary description for RadioButton.
	''' </summary>
	<ToolboxData("<{0}:RadioButton runat=server></{0}:RadioButton>")> _
	Public Class RadioButton
		Inherits BaseRadioButton

		''' <summary>
		''' Returns instances of all radio buttons from specified group on the given page.
		''' </summary>
		''' <param name="fullGroupName">This parameter should be composed by calling the
		''' constructName(string, bool) method of SystemUtils before calling this method.
		''' </param>
		''' <example>
		''' Here is an example of calling this method:
		''' btn.GetAllButtonsInGroup(SystemUtils.constructName(btn.GroupName, true));
		''' </example>
		Public Shared Function GetAllButtonsInGroup(ByVal p As System.Web.UI.Page, ByVal fullGroupName As String) As RadioButton()
			Dim res As New ArrayList
			' The full name is the container UniqueID, the separator, then GroupName. Cutting at
			' the last separator gives back the container id. With separator "$",
			' "ctl00$Grid$Size" gives "ctl00$Grid". GroupName must not contain the separator, and
			' a name with no separator makes Substring throw.
			Dim namingContainerUid As String = fullGroupName.Substring(0, fullGroupName.LastIndexOf(MiscUtils.GetControlNameSeparator()))
			Dim namingContainer As Control = p.FindControl(namingContainerUid)
			AddAllButtonsInGroup(res, namingContainer, fullGroupName)
			Return CType(res.ToArray(GetType(RadioButton)), RadioButton())
		End Function

		''' <summary>
		''' Depth-first walk that also tests c itself. Every match below the container is collected,
		''' at any nesting depth.
		''' </summary>
		Private Shared Sub AddAllButtonsInGroup(ByRef list As ArrayList, ByVal c As Control, ByVal fullGroupName As String)
			If TypeOf c Is RadioButton AndAlso CType(c, RadioButton).FullGroupName = fullGroupName Then
				list.Add(c)
			End If
			Dim ctrl As Control
			For Each ctrl In c.Controls
				AddAllButtonsInGroup(list, ctrl, fullGroupName)
			Next
		End Sub

		Private _HtmlAttributes As AttributeCollectionWrapper
		Public ReadOnly Property HtmlAttributes() As AttributeCollectionWrapper
			Get
				If IsNothing(_HtmlAttributes) Then
					_HtmlAttributes = New AttributeCollectionWrapper(MyBase.Attributes)
				End If
				Return _HtmlAttributes
			End Get
		End Property

		Public Overrides Property Checked() As Boolean
			Get
				Return MyBase.Checked
			End Get
			Set(ByVal b As Boolean)
				' Only an explicit group container spreads grouping across containers. Otherwise
				' the browser groups by name. Clearing the others passes False, which does not
				' recurse into this loop.
				If b AndAlso Not IsNothing(Page) AndAlso Not IsNothing(_GroupNamingContainer) Then
					' Uncheck all other radio buttons with same group name
					Dim b2() As RadioButton = GetAllButtonsInGroup(Page, Me.FullGroupName)
					Dim btn As RadioButton
					For Each btn In b2
						If btn IsNot Me Then
							btn.Checked = False
						End If
					Next
				End If
				' The base value is set only after the other buttons in the group are cleared.
				MyBase.Checked = b
			End Set
		End Property


		''' <summary>
		''' Specifies the control which uniquely identifies the container within which the 
		''' GroupName property must not repeat among radio buttons. By default this is the Form tag control.
		''' </summary>
		''' <remarks>
		''' Use this property with caution. This feature is expected to be primarily
		''' used in cases when this control is placed within repeating or templated control that
		''' has a Form tag inside. The second case is when the radio button is placed within
		''' an ActiveX control, in which case the ActiveX control must be specified.
		''' </remarks>
		<Category("Behavior"), Bindable(True)> _
		Public Property GroupNamingContainer() As Control
			Get
				' With no explicit container the ordinary NamingContainer scopes the group.
				If IsNothing(_GroupNamingContainer) Then
					Return NamingContainer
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
				If IsNothing(_GroupNamingContainer) Then
					Return True
				Else
					Return False
				End If
			End Get
		End Property

		''' <summary>
		''' Example: container UniqueID "ctl00$Grid" and GroupName "Size" give "ctl00$Grid" &amp;
		''' separator &amp; "Size".
		''' </summary>
		Private ReadOnly Property FullGroupName() As String
			Get
				Return GroupNamingContainer.UniqueID & MiscUtils.GetControlNameSeparator() & GroupName
			End Get
		End Property

		Public Sub New()
			_GroupNamingContainer = Nothing
		End Sub

		Private _GroupNamingContainer As Control

		Protected Overrides Function IPostBackDataHandler_LoadPostData( _
		 ByVal postDataKey As String, _
				ByVal postCollection As System.Collections.Specialized.NameValueCollection _
			) As Boolean

			' On a re-request an already checked button ignores the posted data. Returning False
			' means no changed event is raised.
			If Me.Checked AndAlso TypeOf Page Is BasePage Then
				If DirectCast(Page, BasePage).IsReRequest Then
					Return False
				End If
			End If

			' Render gives every button in the group the same name, FullGroupName, and its own
			' UniqueID as value. The browser posts only the checked button's UniqueID under that
			' name.
			If Not IsUsesDefaultGroupNamingContainer Then
				postDataKey = FullGroupName
				Dim val As String = postCollection(postDataKey)
				Dim newChecked As Boolean = (val = UniqueID)
				' True only when the state actually flips, so the changed event fires once per
				' change.
				If Checked <> newChecked Then
					Checked = newChecked
					Return True
				Else
					Return False
				End If
			Else
				' Default grouping leaves posting to the base handler, keyed by the normal name.
				Return MyBase.IPostBackDataHandler_LoadPostData(postDataKey, postCollection)
			End If
		End Function

		''' <summary>
		''' Post data arrives under FullGroupName, not this control's UniqueID, so LoadPostData must
		''' be requested explicitly. A checked button needs it because nothing names it when another
		''' button is chosen, and without it it would stay checked.
		''' </summary>
		Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
			MyBase.OnPreRender(e)
			If Not IsUsesDefaultGroupNamingContainer Then
				If Page IsNot Nothing AndAlso (Checked OrElse Not Enabled) Then
					Page.RegisterRequiresPostBack(Me)
				End If
			End If
		End Sub

		Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
			' These attributes must be added before MyBase.Render writes the input tag. Only the
			' explicit-container mode changes name and value.
			If Not IsUsesDefaultGroupNamingContainer Then
				writer.AddAttribute(HtmlTextWriterAttribute.Name, FullGroupName)
				writer.AddAttribute(HtmlTextWriterAttribute.Value, Me.UniqueID)
			End If
			MyBase.Render(writer)
		End Sub

		Protected Overrides Sub LoadViewState(ByVal savedState As Object)
			MyBase.LoadViewState(savedState)
			' The container is kept as a UniqueID because a Control reference cannot go into view
			' state. If FindControl finds nothing, the button falls back to the default naming
			' container.
			Dim g As String = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(ViewState, "GroupNamingContainerUID", Nothing)
			If IsNothing(g) Then
				_GroupNamingContainer = Nothing
			Else
				_GroupNamingContainer = Page.FindControl(g)
			End If
		End Sub

		Protected Overrides Function SaveViewState() As Object
			' s stays Nothing when the default container is used, matching the Nothing default
			' passed to SaveItem.
			Dim s As String
			If Not IsNothing(_GroupNamingContainer) Then
				s = _GroupNamingContainer.UniqueID
			End If
			BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(ViewState, "GroupNamingContainerUID", s, Nothing)
			Return MyBase.SaveViewState()
		End Function
	End Class
	#End Region
End Namespace
