' Check box that records an initial checked value for change detection and can join a group of
' boxes sharing one HTML name. When GroupNamingContainer is set, Render uses the container's
' UniqueID, ":", and GroupName as the name, and the box's own UniqueID as the value. LoadPostData
' reads that shared field back and checks the box only if its UniqueID is among the posted values.
' GetAllCheckBoxesInGroup rebuilds a group by searching from the container named in a full group
' name. Group settings and the initial value persist in view state, the container by UniqueID.
Option Explicit On

Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports GalvaVik.Base.Web.UI
Imports GalvaVik.Base
Imports GalvaVik.Base.Utils
Imports System.Collections.Specialized

Namespace GalvaVik.Base.Web.UI.WebControls
<ToolboxData("<{0}:CheckBox runat=server></{0}:CheckBox>")> _
Public Class CheckBox
Inherits BaseCheckBox        
Implements ITracksInitialValue

    ''' <summary>
    ''' Drops the text after the last ":" to get the container's UniqueID, e.g. "ctl00:Grid:Colors"
    ''' gives "ctl00:Grid". It then collects each CheckBox under it whose FullGroupName equals the
    ''' argument. A name without ":" makes Substring throw.
    ''' </summary>
    Public Shared Function GetAllCheckBoxesInGroup(ByVal p As Page, ByVal fullGroupName As String) As CheckBox()
        Dim l As New ArrayList
        Dim partialGroupUniqueId As String
        partialGroupUniqueId = fullGroupName.Substring(0, fullGroupName.LastIndexOf(":"))
        Dim c As Control = p.FindControl(partialGroupUniqueId)
        AddAllButtonsInGroup(l, c, fullGroupName)
        Return CType(l.ToArray(GetType(CheckBox)), CheckBox())
    End Function

    ''' <summary>
    ''' Depth-first and recursive; the starting control itself is tested too.
    ''' </summary>
    Private Shared Sub AddAllButtonsInGroup(ByRef list As ArrayList, ByVal c As Control, ByVal fullGroupName As String)
        If TypeOf c Is CheckBox AndAlso CType(c, CheckBox).FullGroupName = fullGroupName Then
            list.Add(c)
        End If
        For Each ctrl As Control In c.Controls
            AddAllButtonsInGroup(list, ctrl, fullGroupName)
        Next
    End Sub

#Region " ITracksInitialValue "
    Private _InitialValue As Boolean

    Public Overridable Function IsInitialValueCurrentValue() As Boolean Implements GalvaVik.Base.ITracksInitialValue.IsInitialValueCurrentValue
        ' Object.Equals compares the boxed Boolean values, so this is True when Checked has not
        ' moved from the recorded value.
        Return Object.Equals(InitialValue, Checked)
    End Function

    Public Overridable Sub ResetInitialValue() Implements GalvaVik.Base.ITracksInitialValue.ResetInitialValue
        InitialValue = Checked
    End Sub

    Public Overridable Property InitialValue() As Object Implements GalvaVik.Base.ITracksInitialValue.InitialValue
        Get
            Return _InitialValue
        End Get
        Set(ByVal Value As Object)
            ' CBool turns Nothing into False and throws on values it cannot convert.
            _InitialValue = CBool(Value)
        End Set
    End Property

    Public Overridable Property CurrentValue() As Object Implements GalvaVik.Base.ITracksInitialValue.CurrentValue
        Get
            Return Checked
        End Get
        Set(ByVal Value As Object)
            Checked = CType(Value, Boolean)
        End Set
    End Property
#End Region


#Region " HTML Pass-thru "
    Public ReadOnly Property HtmlAttributes() As AttributeCollectionWrapper
        Get
            If IsNothing(_HtmlAttributes) Then
                _HtmlAttributes = New AttributeCollectionWrapper(Attributes)
            End If
            Return _HtmlAttributes
        End Get
    End Property
    Private _HtmlAttributes As AttributeCollectionWrapper
#End Region


#Region " Supporting groups of check boxes "
    Private _GroupNamingContainer As Control = Nothing
    Public Sub New()
    End Sub
    <Category("Behavior"), Bindable(True)> _
    Public Property GroupNamingContainer() As Control
        Get
            ' Falls back to NamingContainer for callers, but IsUsesDefaultGroupNamingContainer
            ' tests the field. Grouping is therefore active only when a container was set
            ' explicitly.
            If IsNothing(_GroupNamingContainer) Then
                Return NamingContainer
            End If
            Return _GroupNamingContainer
        End Get

        Set(ByVal Value As Control)
            _GroupNamingContainer = Value
        End Set
    End Property

    Private ReadOnly Property IsUsesDefaultGroupNamingContainer() As Boolean
        Get
            Return IsNothing(_GroupNamingContainer)
        End Get
    End Property

    <DefaultValue(""), Category("Behavior"), Bindable(True)> _
    Public Property GroupName() As String
        Get
            Return _GroupName
        End Get
        Set(ByVal Value As String)
            ' A blank name is stored as Nothing, which makes FullGroupName end in a bare ":".
            If Len(Value) < 1 Then Value = Nothing
            _GroupName = Value
        End Set
    End Property

    Private ReadOnly Property FullGroupName() As String
        Get
            Return GroupNamingContainer.UniqueID + ":" + GroupName
        End Get
    End Property

    Private _GroupName As String

    Protected Overrides Function IPostBackDataHandler_LoadPostData(ByVal postDataKey As String, ByVal postCollection As NameValueCollection) As Boolean
        ' Check if checkbox is initially checked and this is a re-request
        If Checked AndAlso TypeOf Page Is BasePage Then
            Dim p As BasePage = CType(Page, BasePage)
            ' On a re-request, a box that is already checked keeps its state and reports no
            ' change.
            If p.IsReRequest Then
                Return False
            End If
        End If
        If Not IsUsesDefaultGroupNamingContainer Then
            ' A disabled box is not posted by the browser, so its checked state is kept as is.
            If Not Me.Enabled Then
                Return False
            End If
            ' The group name is the field Render wrote as this box's name, so the box's own
            ' UniqueID is not a posted key.
            postDataKey = FullGroupName
            Dim values As String = postCollection.Get(postDataKey)
            Dim newPresentOnPost As Boolean = False
            If Not IsNothing(values) Then
                Dim groupCheckedAndSubmitted() As String
                ' Each checked box in the group posts the same name, and NameValueCollection.Get
                ' joins the values with commas, e.g. "ctl00:a,ctl00:b". IndexOf needs an exact
                ' match of this box's UniqueID.
                groupCheckedAndSubmitted = Split(values, ",")
                If Not IsNothing(groupCheckedAndSubmitted) Then
                    newPresentOnPost = (Array.IndexOf(groupCheckedAndSubmitted, Me.UniqueID) >= 0)
                End If
            End If
            ' Returns True only on a real change, so the change notification fires only then.
            If Checked <> newPresentOnPost Then
                Checked = newPresentOnPost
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
        ' Makes sure LoadPostData is called for a disabled grouped box too; there it returns False
        ' and Checked is left as it was.
        If Not IsUsesDefaultGroupNamingContainer AndAlso Not IsNothing(Page) AndAlso Not Me.Enabled Then
            Page.RegisterRequiresPostBack(Me)
        End If
    End Sub

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        If Not IsUsesDefaultGroupNamingContainer Then
            ' Set Name to be the group name, and value to be the uniqueID
            writer.AddAttribute(HtmlTextWriterAttribute.Name, FullGroupName)
            writer.AddAttribute(HtmlTextWriterAttribute.Value, UniqueID)
        End If
        MyBase.Render(writer)
    End Sub

    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        MyBase.LoadViewState(savedState)
        Me._InitialValue = CType(ViewState("InitialValue"), Boolean)
        Me._GroupName = CType(ViewState("GroupName"), String)
        ' The container is saved as a UniqueID and looked up again with Page.FindControl; if the
        ' lookup finds nothing, the box returns to default, ungrouped behaviour.
        Dim groupNamingContainerUid As String = CType(Me.ViewState("GroupNamingContainerUID"), String)
        If IsNothing(groupNamingContainerUid) Then
            Me._GroupNamingContainer = Nothing
        Else
            Me._GroupNamingContainer = CType(Page.FindControl(groupNamingContainerUid), Control)
        End If
    End Sub

    Protected Overrides Function SaveViewState() As Object
        If IsNothing(_GroupNamingContainer) Then
            ' Removed when unset, so a container UID from an earlier request does not linger in
            ' view state.
            ViewState.Remove("GroupNamingContainerUID")
        Else
            ViewState("GroupNamingContainerUID") = _GroupNamingContainer.UniqueID
        End If
        ViewState("GroupName") = _Groupname
        ViewState("InitialValue") = _InitialValue
        Return MyBase.SaveViewState()
    End Function
#End Region

End Class
End Namespace
