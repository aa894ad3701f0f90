Option Strict On
Option Explicit On 

Imports BaseClasses.Utils.MiscUtils

Namespace BaseClasses.Web.UI.WebControls

    ''' <summary>
    ''' FileUpload is a file input control that derives from HtmlInputFile.
    ''' It sets the encoding type of the enclosing form to "multipart/form-data",
    ''' registers itself as requiring postback data and loads the posted value.
    ''' </summary>
    <System.Web.UI.ToolboxData("<{0}:FileUpload runat=server></{0}:FileUpload>")> _
    <System.Web.UI.ValidationProperty("FileContent")> _
    Public Class FileUpload
        Inherits HtmlInputFile

#Region "Properties"

        ''' <summary>
        ''' Utility accessor to the "class" keyword within the Attributes collection. 
        ''' </summary>   
        <System.ComponentModel.Category("Appearance")> _
        <System.ComponentModel.DefaultValue("")> _
        <System.ComponentModel.Bindable(True)> _
        Public Overridable Property CssClass() As String
            Get
                ' CssClass maps directly to the raw "class" attribute.
                Return Attributes("class")
            End Get
            Set(ByVal Value As String)
                Attributes("class") = Value
            End Set
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Used to set the encoding of the enclosing form to "multipart/form-data" so that
        ''' file data can correctly be posted.
        ''' </summary>
        Protected Overridable Sub UpdateFormEncodingType()
            ' If no enclosing form is found, the encoding is left unchanged.
            Dim parentForm As System.Web.UI.HtmlControls.HtmlForm = GetHtmlForm(Page)

            ' The form is only written to when its encoding differs.
            If Not IsNothing(parentForm) AndAlso CStr(parentForm.Enctype) <> "multipart/form-data" Then
                parentForm.Enctype = "multipart/form-data"
            End If
        End Sub

        ''' <summary>
        ''' Loads the posted value of the control. The first value posted under
        ''' the control's key, if any, becomes the Value of the control.
        ''' </summary>
        ''' <param name="postDataKey"></param>
        ''' <param name="postCollection"></param>
        Protected Overrides Function LoadPostData(ByVal postDataKey As String, _
            ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean

            ' GetValues returns Nothing when nothing was posted under the key. Only the first
            ' value is used.
            Dim fileData As String() = postCollection.GetValues(postDataKey)

            If Not (IsNothing(fileData)) AndAlso fileData.Length > 0 AndAlso _
                    Not IsNothing(fileData(0)) Then
                Me.Value = fileData(0)
            End If

            ' This always returns False, so no data-changed event is raised.
            Return False
        End Function

        ''' <summary>
        ''' Because this control renders exactly as an HtmlInputFile control,
        ''' the base rendering is used.
        ''' </summary>
        ''' <param name="writer"></param>
        Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
            MyBase.Render(writer)
        End Sub

        ''' <summary>
        ''' Updates the form's encoding type to "multipart/form-data" and calls
        ''' Page.RegisterRequiresPostBack so that the Page registers the control for postbacks.
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        Protected Overridable Sub FileUpload_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
            ' The encoding is set on Load, ahead of rendering, so the form posts file contents.
            UpdateFormEncodingType()
            ' Registering makes the page call LoadPostData on every postback, even when no value
            ' was posted for this control.
            Page.RegisterRequiresPostBack(Me)
        End Sub
#End Region

    End Class 'Class FileUpload 

End Namespace
