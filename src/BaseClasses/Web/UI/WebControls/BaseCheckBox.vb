Imports System.Web.UI

Namespace BaseClasses.Web.UI.WebControls

  ''' <summary>
  ''' Check box whose post-data loading can be overridden through IPostBackDataHandler_LoadPostData.
  ''' </summary>
  Public Class BaseCheckBox
    Inherits System.Web.UI.WebControls.CheckBox

    ''' <summary>
    ''' Routes the framework's post-data load through the overridable method below, so a subclass
    ''' can change the check box's post-back handling without overriding LoadPostData itself.
    ''' </summary>
    Protected Overrides Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean
      Return IPostBackDataHandler_LoadPostData(postDataKey, postCollection)
    End Function

    Protected Overridable Function IPostBackDataHandler_LoadPostData(ByVal postDataKey As String, ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean
      ' The default keeps CheckBox's own handling; an override that skips this call leaves Checked
      ' unchanged by the post.
      Return MyBase.LoadPostData(postDataKey, postCollection)
    End Function

  End Class

End Namespace
