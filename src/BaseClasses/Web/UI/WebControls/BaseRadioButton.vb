Imports System.Web.UI

Namespace BaseClasses.Web.UI.WebControls

  ''' <summary>
  ''' Radio button whose post-data loading can be overridden through IPostBackDataHandler_LoadPostData.
  ''' </summary>
  Public Class BaseRadioButton
    Inherits System.Web.UI.WebControls.RadioButton

    ''' <summary>
    ''' Routes the framework's post-data load through the overridable method below, so a subclass
    ''' can change the radio button's post-back handling without overriding LoadPostData itself.
    ''' </summary>
    Protected Overrides Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean
      Return IPostBackDataHandler_LoadPostData(postDataKey, postCollection)
    End Function

    Protected Overridable Function IPostBackDataHandler_LoadPostData(ByVal postDataKey As String, ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean
      ' The default keeps RadioButton's own handling; an override that skips this call leaves
      ' Checked unchanged by the posted group value.
      Return MyBase.LoadPostData(postDataKey, postCollection)
    End Function

  End Class

End Namespace
