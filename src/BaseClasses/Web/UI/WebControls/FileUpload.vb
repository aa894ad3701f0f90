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

        ''' <summary>
        ''' Key under which the file is kept in the session; kept in view state.
        ''' </summary>
        Private _FileKey As String
        Protected Overridable ReadOnly Property FileKey() As String
            Get
                Return _FileKey
            End Get
        End Property

        ''' <summary>
        ''' Gets the file set on the control, or Nothing.
        ''' </summary>
        Public Overridable ReadOnly Property File() As HttpPostedFileInfo
            Get
                If Len(FileKey) < 1 Then Return Nothing
                Return GetCachedFile(FileKey)
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the file content; Nothing when no file is set.
        ''' </summary>
        Public Overridable Property FileContent() As String
            Get
                Dim f As HttpPostedFileInfo = [File]
                If IsNothing(f) Then Return Nothing
                Return f.Content
            End Get
            Set(ByVal value As String)
                SetFile(New HttpPostedFileInfo(value, Nothing, "text/plain"))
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
        ''' Loads the posted file of the control: a file that is not empty becomes the control's
        ''' file, with its name and type (its content as text for a text type, else as hex). It is
        ''' read from the request's files: PostedFile is filled by the base LoadPostData on Mono.
        ''' </summary>
        ''' <param name="postDataKey"></param>
        ''' <param name="postCollection"></param>
        Protected Overrides Function LoadPostData(ByVal postDataKey As String, _
            ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean
            Dim f As System.Web.HttpPostedFile = Page.Request.Files(postDataKey)
            If IsNothing(f) OrElse f.ContentLength < 1 Then Return False
            SetFile(New HttpPostedFileInfo(GetFileContent(f), f.FileName, f.ContentType))
            Return True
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
        ''' <summary>
        ''' Sets the file; it is kept in the session under FileKey.
        ''' </summary>
        Protected Overridable Sub SetFile(ByVal f As HttpPostedFileInfo)
            If Len(FileKey) < 1 Then
                _FileKey = Guid.NewGuid().ToString()
            End If

            CacheFile(FileKey, f)
        End Sub

        Protected Overridable Sub CacheFile(ByVal key As String, ByVal f As HttpPostedFileInfo)
            If IsNothing(key) Then Throw New ArgumentNullException("Key")

            If IsNothing(f) Then
                Page.Session.Remove(key)
            Else
                Page.Session(key) = f
            End If
        End Sub

        Protected Overridable Function GetCachedFile(ByVal key As String) As HttpPostedFileInfo
            Return CType(Page.Session(key), HttpPostedFileInfo)
        End Function

        ''' <summary>
        ''' Shortens long file content for display.
        ''' </summary>
        Protected Overridable Function FormatFileContent(ByVal s As String) As String
            If Len(s) > 100 Then Return s.Substring(0, 97) + ".."
            Return s
        End Function

        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            MyBase.LoadViewState(savedState)
            _FileKey = CType(ViewState("_FileKey"), String)
        End Sub

        Protected Overrides Function SaveViewState() As Object
            ViewState("_FileKey") = _FileKey
            Return MyBase.SaveViewState()
        End Function
#End Region

        ''' <summary>
        ''' File name, type, size and content, kept in the session.
        ''' </summary>
        <Serializable()> _
        Public Class HttpPostedFileInfo
            Public Sub New(ByVal fileContent As String, ByVal name As String, ByVal mimeType As String)
                ContentLength = Len(fileContent)
                FileName = name
                ContentType = mimeType
                Content = fileContent
            End Sub

            Public Property ContentLength() As Integer
            Public Property Content() As String
            Public Property ContentType() As String
            Public Property FileName() As String
        End Class


    End Class 'Class FileUpload 

End Namespace
