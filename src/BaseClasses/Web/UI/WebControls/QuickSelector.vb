Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace BaseClasses.Web.UI.WebControls

  ''' <summary>
  ''' A list control whose Items are the values chosen in it; the first item is the selected one.
  ''' It keeps them as JSON in a hidden field named UniqueID & "$Value" and takes them back from it on a postback.
  ''' </summary>
  <ToolboxData("<{0}:QuickSelector runat=server></{0}:QuickSelector>")> _
  Public Class QuickSelector
    Inherits System.Web.UI.WebControls.ListControl
    Implements IPostBackDataHandler

    Public Overrides ReadOnly Property SelectedItem() As ListItem
      Get
        If Items.Count > 0 Then Return Items(0)
        Return Nothing
      End Get
    End Property

    Public Overrides Property SelectedValue() As String
      Get
        If Items.Count > 0 Then Return Items(0).Value
        Return ""
      End Get
      Set(ByVal value As String)
        MyBase.SelectedValue = value
      End Set
    End Property

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
      MyBase.OnPreRender(e)
      Page.RegisterRequiresPostBack(Me)
    End Sub

    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
      MyBase.Render(writer)
      writer.AddAttribute(HtmlTextWriterAttribute.Type, "hidden")
      writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID & "$Value")
      writer.AddAttribute(HtmlTextWriterAttribute.Value, BaseClasses.Utils.MiscUtils.SerializeJSON(Items))
      writer.RenderBeginTag(HtmlTextWriterTag.Input)
      writer.RenderEndTag()
    End Sub

    Public Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
      Items.Clear()
      For Each item As ListItem In BaseClasses.Utils.MiscUtils.DeserializeJSON(postCollection(postDataKey & "$Value"))
        Items.Add(item)
      Next
      Return False
    End Function

    Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
    End Sub

  End Class

End Namespace
