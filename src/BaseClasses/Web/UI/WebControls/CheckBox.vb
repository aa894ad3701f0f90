Imports System.ComponentModel
Imports System.Web.UI
Imports BaseClasses.Web.UI.ViewState
Imports BaseClasses.Web.UI

Namespace BaseClasses.Web.UI.WebControls

    ''' <summary>
    ''' Extends the base check box so that boxes placed in different naming containers can post back
    ''' as one group. When a group naming container is set explicitly, Render gives the input a
    ''' shared name built from that container's UniqueID and GroupName, and uses the control's own
    ''' UniqueID as its value. OnPreRender registers the control for post-back processing, and
    ''' LoadPostData sets the checked state by looking for its UniqueID among the posted values.
    ''' Without an explicit container the base behaviour applies. The control also records an
    ''' initial checked state for change tracking and keeps the group settings in view state.
    ''' </summary>
    <ToolboxData("<{0}:CheckBox runat=server></{0}:CheckBox>")> _
    Public Class CheckBox
        Inherits BaseClasses.Web.UI.WebControls.BaseCheckBox
        Implements BaseClasses.ITracksInitialValue

        ''' <summary>
        ''' Finds every CheckBox whose full group name equals fullGroupName. The container is found
        ''' by cutting the name at its last control-name separator and searching from
        ''' Page.FindControl of that prefix. For a name made of container ID "Grid", the separator
        ''' and group "Opts", the search starts at FindControl("Grid"). The name must contain the
        ''' separator, because LastIndexOf returning -1 makes Substring throw.
        ''' </summary>
        Public Shared Function GetAllCheckBoxesInGroup(ByVal p As Page, ByVal fullGroupName As String) As CheckBox()
            Dim list As New ArrayList
            Dim containerName As String = fullGroupName.Substring(0, fullGroupName.LastIndexOf(BaseClasses.Utils.MiscUtils.GetControlNameSeparator()))
            Dim group As Control = p.FindControl(containerName)
            AddAllButtonsInGroup(list, group, fullGroupName)
            Return CType(list.ToArray(GetType(BaseClasses.Web.UI.WebControls.CheckBox)), BaseClasses.Web.UI.WebControls.CheckBox())
        End Function 'GetAllCheckBoxesInGroup

        ''' <summary>
        ''' Depth-first walk: c itself is added when it matches, then every child is visited, so
        ''' nested containers are covered.
        ''' </summary>
        Private Shared Sub AddAllButtonsInGroup(ByRef list As ArrayList, ByVal c As Control, ByVal fullGroupName As String)
            If TypeOf c Is BaseClasses.Web.UI.WebControls.CheckBox AndAlso CType(c, BaseClasses.Web.UI.WebControls.CheckBox).FullGroupName = fullGroupName Then
                list.Add(c)
            End If
            Dim child As Control
            For Each child In c.Controls
                AddAllButtonsInGroup(list, child, fullGroupName)
            Next
        End Sub 'AddAllButtonsInGroup

#Region "Initial Value Support"

        ''' <summary>
        ''' Compares the boxed stored Boolean with Checked, so the result is True only when the
        ''' checked state equals the recorded one.
        ''' </summary>
        Public Overridable Function IsInitialValueCurrentValue() As Boolean Implements BaseClasses.ITracksInitialValue.IsInitialValueCurrentValue
            Return Object.Equals(InitialValue, Checked)
        End Function 'IsInitialValueCurrentValue

        Public Overridable Sub ResetInitialValue() Implements BaseClasses.ITracksInitialValue.ResetInitialValue
            InitialValue = Checked
        End Sub 'ResetInitialValue

        ''' <summary>
        ''' Held as Boolean although exposed as Object. The setter converts with CType, so Nothing
        ''' becomes False and a value that cannot convert throws.
        ''' </summary>
        Private _InitialValue As Boolean
        Public Overridable Property InitialValue() As Object Implements BaseClasses.ITracksInitialValue.InitialValue
            Get
                Return _InitialValue
            End Get
            Set(ByVal Value As Object)
                _InitialValue = CType(Value, Boolean)
            End Set
        End Property

        Public Overridable Property CurrentValue() As Object Implements BaseClasses.ITracksInitialValue.CurrentValue
            Get
                Return Checked
            End Get
            Set(ByVal Value As Object)
                Me.Checked = CType(Value, Boolean)
            End Set
        End Property

#End Region

#Region "Html Attributes Collection"

        Private _HtmlAttributes As BaseClasses.Web.UI.AttributeCollectionWrapper
        Public ReadOnly Property HtmlAttributes() As BaseClasses.Web.UI.AttributeCollectionWrapper
            Get
                If IsNothing(_HtmlAttributes) Then
                    _HtmlAttributes = New BaseClasses.Web.UI.AttributeCollectionWrapper(Attributes)
                End If
                Return _HtmlAttributes
            End Get
        End Property

#End Region

#Region "Implementation of the BaseClasses.Web.UI.WebControls.CheckBox"

        ''' <summary>
        ''' Explicit container that scopes the group name. Nothing means NamingContainer is used and
        ''' the base post-back handling applies.
        ''' </summary>
        Private _GroupNamingContainer As Control = Nothing

        <Category("Behavior"), Bindable(True)> _
        Public Property GroupNamingContainer() As Control
            Get
                If IsNothing(_GroupNamingContainer) Then
                    Return Me.NamingContainer
                Else
                    Return _GroupNamingContainer
                End If
            End Get
            Set(ByVal value As Control)
                _GroupNamingContainer = value
            End Set
        End Property

        ''' <summary>
        ''' This switch chooses between the base behaviour and the shared-name grouping in
        ''' LoadPostData, OnPreRender and Render.
        ''' </summary>
        Private ReadOnly Property IsUsesDefaultGroupNamingContainer() As Boolean
            Get
                If IsNothing(_GroupNamingContainer) Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Private _GroupName As String
        <DefaultValue(""), Bindable(True), Category("Behavior")> _
        Public Overloads Property GroupName() As String
            Get
                Return _GroupName
            End Get
            Set(ByVal value As String)
                ' An empty string is stored as Nothing, so an empty group name and no group name
                ' are kept the same way in view state.
                If Len(value) < 1 Then value = Nothing

                _GroupName = value
            End Set
        End Property

        ''' <summary>
        ''' Shared input name for the group: the container's UniqueID, the separator and GroupName.
        ''' With no group name the result ends with the separator.
        ''' </summary>
        Private ReadOnly Property FullGroupName() As String
            Get
                Return GroupNamingContainer.UniqueID & BaseClasses.Utils.MiscUtils.GetControlNameSeparator & GroupName
            End Get
        End Property

        Protected Overrides Function IPostBackDataHandler_LoadPostData(ByVal postDataKey As String, ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean

            ' On a re-request of a BasePage, a checked box keeps its state and reports no change
            ' without reading the posted data.
            If Checked AndAlso TypeOf Page Is BasePage Then
                If CType(Page, BasePage).IsReRequest Then
                    Return False
                End If
            End If

            If Not IsUsesDefaultGroupNamingContainer Then
                ' Posted data is keyed by the shared name written in Render, not by this control's
                ' UniqueID.
                postDataKey = FullGroupName
                Dim val As String = postCollection.Get(postDataKey)
                Dim changed As Boolean
                changed = False

                If Not IsNothing(val) Then
                    Dim values As String()

                    ' When several inputs share a name, NameValueCollection.Get joins their values
                    ' with commas, and each value is the UniqueID of a checked box. For example,
                    ' "A,B" splits into {"A","B"}, and the box whose UniqueID is "B" becomes
                    ' checked.
                    values = Split(val, ",", -1, CompareMethod.Binary)

                    If Not IsNothing(values) Then
                        changed = Array.IndexOf(Of String)(values, UniqueID) >= 0
                    End If
                End If

                ' Returns True only when the checked state flips, which tells the page to raise
                ' the change event. A missing key leaves changed False, so the box is unchecked.
                If Checked <> changed Then
                    Checked = changed
                    Return True
                End If

                Return False

            End If

            Return MyBase.IPostBackDataHandler_LoadPostData(postDataKey, postCollection)
        End Function 'IPostBackDataHandler.LoadPostData

        Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
            MyBase.OnPreRender(e)

            ' Browsers post nothing for an unchecked box, and the posted key here is the group
            ' name rather than UniqueID. Registering the control makes LoadPostData run on every
            ' post back anyway.
            If Not IsUsesDefaultGroupNamingContainer Then
                If IsEnabled AndAlso Not IsNothing(Page) Then
                    Page.RegisterRequiresPostBack(Me)
                End If
            End If
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            If Not IsUsesDefaultGroupNamingContainer Then
                ' Attributes queued on the writer apply to the next tag the base render opens. The
                ' value written here is what LoadPostData searches for.
                writer.AddAttribute(HtmlTextWriterAttribute.Name, FullGroupName)
                writer.AddAttribute(HtmlTextWriterAttribute.Value, UniqueID)
            End If

            MyBase.Render(writer)
        End Sub 'Render

#End Region

#Region "Base ViewState override"

        ''' <summary>
        ''' Base state is loaded first, so the ViewState bag holds the saved items before they are
        ''' read back.
        ''' </summary>
        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            MyBase.LoadViewState(savedState)

            Dim v As String
            _InitialValue = ViewStateUtils.GetBoolean(ViewState, "InitialValue", False)
            _GroupName = ViewStateUtils.GetString(ViewState, "GroupName", Nothing)

            ' The container is saved as its UniqueID and resolved again through Page.FindControl.
            ' If nothing is found the field stays Nothing, and GroupNamingContainer falls back to
            ' NamingContainer.
            v = ViewStateUtils.GetString(ViewState, "GroupNamingContainerUID", Nothing)
            If IsNothing(v) Then
                _GroupNamingContainer = Nothing
            Else
                _GroupNamingContainer = Page.FindControl(v)
            End If
        End Sub 'LoadViewState

        ''' <summary>
        ''' Items are written into the ViewState bag before the base call, so the base save includes
        ''' them.
        ''' </summary>
        Protected Overrides Function SaveViewState() As Object
            Dim str As String = Nothing
            If Not IsNothing(_GroupNamingContainer) Then
                str = _GroupNamingContainer.UniqueID
            End If

            ViewStateUtils.SaveItem(ViewState, "GroupNamingContainerUID", str, CType(Nothing, String))
            ViewStateUtils.SaveItem(ViewState, "GroupName", _GroupName, CType(Nothing, String))
            ViewStateUtils.SaveItem(ViewState, "InitialValue", _InitialValue, False)

            Return MyBase.SaveViewState()
        End Function 'SaveViewState

#End Region

        Public Sub New()
        End Sub 'New
    End Class 'CheckBox

End Namespace 'BaseClasses.Web.UI.WebControls
