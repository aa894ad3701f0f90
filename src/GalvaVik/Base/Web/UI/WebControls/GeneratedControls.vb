Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing.Design
Imports System.Web.UI.HtmlControls
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Text
Imports System.IO


Imports GalvaVik.Base.Utils
Imports GalvaVik.Base.Data

Imports System.Collections.Specialized

Namespace GalvaVik.Base.Web.UI.WebControls

    '''<summary>
    ''' Generated WebControl.
    '''</summary>
    <ToolboxData("<{0}:Label runat=server></{0}:Label>")> _
    <DefaultProperty("Text")> _
    Public Class Label
        Inherits System.Web.UI.WebControls.Label
        Implements ITracksInitialValue

        Friend Const TextViewStateKey As String = "Text"

        Private _InitialValue As String

        Private _HtmlAttributes As GalvaVik.Base.Web.UI.AttributeCollectionWrapper

        Private _RequiredRoles As String

        Private _NullValueText As String
        Private _HtmlEncodeWhiteSpace As Boolean = False
        Private _RenderContentsOnly As Boolean = False

        ''' <summary>
        ''' Object.Equals treats Nothing and an empty string as different, so an unset InitialValue
        ''' never matches an empty Text.
        ''' </summary>
        Public Overridable Function IsInitialValueCurrentValue() As Boolean Implements ITracksInitialValue.IsInitialValueCurrentValue
            Return Object.Equals(InitialValue, Text)
        End Function

        Public Overridable Sub ResetInitialValue() Implements ITracksInitialValue.ResetInitialValue
            InitialValue = Text
        End Sub

        Public Overridable Property InitialValue() As Object Implements ITracksInitialValue.InitialValue
            Get
                Return _InitialValue
            End Get
            Set(ByVal Value As Object)
                _InitialValue = CType(Value, String)
            End Set
        End Property

        Public Overridable Property CurrentValue() As Object Implements ITracksInitialValue.CurrentValue
            Get
                Return Text
            End Get
            Set(ByVal Value As Object)
                Text = CType(Value, String)
            End Set
        End Property

        '''<summary>
        ''' Adds supports for custom HTML attributes. 
        '''</summary>
        Public ReadOnly Property HtmlAttributes() As GalvaVik.Base.Web.UI.AttributeCollectionWrapper
            Get
                If IsNothing(_HtmlAttributes) Then
                    _HtmlAttributes = New GalvaVik.Base.Web.UI.AttributeCollectionWrapper(Me.Attributes)
                End If
                Return _HtmlAttributes
            End Get
        End Property

        <DefaultValue(""), Category("Appearance"), Bindable(True)> _
        Public Property RequiredRoles() As String
            Get
                Return _RequiredRoles
            End Get
            Set(ByVal Value As String)
                ' An empty string is stored as Nothing, so empty and unset are the same state
                ' after a view-state round trip.
                If Len(Value) < 1 Then Value = Nothing
                _RequiredRoles = Value
            End Set
        End Property


        <Bindable(True), DefaultValue(""), Category("Behavior")> Public Property NullValueText() As String
            Get
                Return _NullValueText
            End Get
            Set(ByVal Value As String)
                _NullValueText = Value
            End Set
        End Property

        <Bindable(True), DefaultValue("False"), Category("Behavior")> Public Property HtmlEncodeWhiteSpace() As Boolean
            Get
                Return _HtmlEncodeWhiteSpace
            End Get
            Set(ByVal Value As Boolean)
                _HtmlEncodeWhiteSpace = Value
            End Set
        End Property

        <Bindable(True), DefaultValue("False"), Category("Behavior")> Public Property RenderContentsOnly() As Boolean
            Get
                Return _RenderContentsOnly
            End Get
            Set(ByVal Value As Boolean)
                _RenderContentsOnly = Value
            End Set
        End Property

        ''' <summary>
        ''' The role check is made only on a BasePage. A user without an allowed role gets no markup
        ''' at all, not even an empty span. On any other page the label always renders.
        ''' </summary>
        Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
            If TypeOf page Is BasePage Then
                With CType(page, BasePage).SystemUtils
                    If Not .IsUserHasAllowedRole(RequiredRoles, .GetUserRole) Then
                        Exit Sub
                    End If
                End With
            End If
            ' Render runs after view state is saved, so putting NullValueText or encoded
            ' whitespace into Text changes only this response's output. The next postback still
            ' sees the original Text. Both substitutions are skipped when the label renders child
            ' controls instead of literal text.
            If Not ChildControlsCreated OrElse Not HasControls() OrElse IsLiteralContent() Then
                If Len(text) < 1 AndAlso Len(NullValueText) > 0 Then
                    Text = NullValueText
                End If
                ' This runs after the placeholder step, so NullValueText is whitespace-encoded
                ' too.
                If HtmlEncodeWhiteSpace AndAlso Len(text) > 0 Then
                    Text = NetUtils.HtmlEncodeWhiteSpace(Text)
                End If
            End If
            ' Only the inner content is written. The outer span is skipped, and with it
            ' HtmlAttributes, CssClass and any other tag attributes.
            If RenderContentsOnly Then
                RenderContents(writer)
            Else
                MyBase.Render(writer)
            End If
        End Sub

        Protected Overrides Sub LoadViewState(ByVal savedState As Object)

            ' Base state is loaded first, and each custom entry then overwrites its field. A
            ' missing Boolean entry converts to False and a missing String entry to Nothing.
            MyBase.LoadViewState(savedState)

            _RequiredRoles = CType(ViewState("RequiredRoles"), String)

            _InitialValue = CType(ViewState("InitialValue"), String)

            _NullValueText = CType(ViewState("NullValueText"), String)
            _HtmlEncodeWhiteSpace = CType(ViewState("HtmlEncodeWhiteSpace"), Boolean)
            _RenderContentsOnly = CType(ViewState("RenderContentsOnly"), Boolean)

        End Sub

        Protected Overrides Function SaveViewState() As Object

            ' When the label renders child controls rather than literal content, any Text kept in
            ' view state would go unused, so it is cleared before saving.
            If ChildControlsCreated AndAlso HasControls AndAlso Not IsLiteralContent() AndAlso Not IsNothing(ViewState(TextViewStateKey)) Then
                ViewState(TextViewStateKey) = Nothing
            End If

            ' These entries must be written before MyBase.SaveViewState builds the returned state,
            ' or they would be lost. InitialValue is saved with them so IsInitialValueCurrentValue
            ' still works after a postback.
            ViewState("RequiredRoles") = _RequiredRoles
            ViewState("NullValueText") = _NullValueText
            ViewState("InitialValue") = _InitialValue
            ViewState("HtmlEncodeWhiteSpace") = _HtmlEncodeWhiteSpace
            ViewState("RenderContentsOnly") = _RenderContentsOnly
            Return MyBase.SaveViewState
        End Function

    End Class


    '''<summary>
    ''' Generated WebControl.
    '''</summary>
    <ToolboxData("<{0}:ImageButton runat=server></{0}:ImageButton>")> _
    <DefaultProperty("ImageURL")> _
    Public Class ImageButton
        Inherits System.Web.UI.WebControls.ImageButton
        Implements IEventProducer

        Event GalvaVikEvent(ByVal args As GalvaVikEventArgs) Implements IEventProducer.GalvaVikEvent

        ''' <summary>
        ''' The order is fixed: listeners run first, then the nearest consumer may rewrite the
        ''' redirect, then the page redirects using the final args.
        ''' </summary>
        Private Sub RaiseGalvaVikEvent(ByVal args As GalvaVikEventArgs)

            RaiseEvent GalvaVikEvent(args)

            Dim consumer As IEventConsumer = MiscUtils.GetEventConsumerComponent(Me)
            If Not IsNothing(consumer) Then
                ' Only the first matching type is asked to modify the redirect. A consumer of any
                ' other type leaves args unchanged.
                If TypeOf consumer Is RecordControl Then
                    CType(consumer, RecordControl).ModifyRedirectUrl(args)
                ElseIf TypeOf consumer Is TableControl Then
                    CType(consumer, TableControl).ModifyRedirectUrl(args)
                ElseIf TypeOf consumer Is BasePage Then
                    CType(consumer, BasePage).ModifyRedirectUrl(args)
                End If
            End If

            ' The hosting page must be a BasePage. On any other page this cast throws, and the
            ' Click handler reports it like any other failure.
            CType(Page, BasePage).RedirectAfterEvent(args)
        End Sub



        Private _HtmlAttributes As GalvaVik.Base.Web.UI.AttributeCollectionWrapper

        Private _RequiredRoles As String

        Private _Consumers As String

        '''<summary>
        ''' Generated WebControl.
        '''</summary>
        Sub New()
            MyBase.New()

        End Sub

        Private Sub ImageButton_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles MyClass.Click
            'Validating the page for control having CausesValidation=true
            If Me.CausesValidation AndAlso Not page.IsValid Then Exit Sub

            Dim args As New GalvaVikEventArgs(Me, CommandName, sender, e, CommandArgument, RedirectUrl, Nothing)
            ' The constructor receives Nothing as the redirect argument, and only a non-empty
            ' RedirectArgument replaces it.
            If Len(RedirectArgument) > 0 Then args.RedirectArgument = RedirectArgument
            Try
                RaiseGalvaVikEvent(args)
            Catch ex As System.Threading.ThreadAbortException
                Button.CachePageViewStateBeforeRedirecting(page)
                Throw
            Catch ex As Exception
                ' Any other failure is shown to the user as an alert and does not propagate, so
                ' the page still renders.
                Button.RegisterButtonClickExceptionAlert(Me, AlternateText, ex)
            End Try
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
            MyBase.OnLoad(e)
            ' Registration runs on every load, after the base OnLoad.
            Button.RegisterButtonEventConsumers(Me, Consumers)
        End Sub

        '''<summary>
        ''' Adds supports for custom HTML attributes. 
        '''</summary>
        Public ReadOnly Property HtmlAttributes() As GalvaVik.Base.Web.UI.AttributeCollectionWrapper
            Get
                If IsNothing(_HtmlAttributes) Then
                    _HtmlAttributes = New GalvaVik.Base.Web.UI.AttributeCollectionWrapper(Me.Attributes)
                End If
                Return _HtmlAttributes
            End Get
        End Property

        <Category("Appearance"), Bindable(True), DefaultValue("")> _
        Public Property RequiredRoles() As String
            Get
                Return _RequiredRoles
            End Get
            Set(ByVal Value As String)
                If Len(Value) < 1 Then Value = Nothing
                _RequiredRoles = Value
            End Set
        End Property

        <DefaultValue(""), Bindable(True), Category("Behavior")> Public Property Consumers() As String
            Get
                Return _Consumers
            End Get
            Set(ByVal Value As String)
                _Consumers = Value
            End Set
        End Property

        ''' <summary>
        ''' These are auto-implemented properties. Their hidden backing fields, _RedirectUrl and
        ''' _RedirectArgument, are what the view-state methods read and write.
        ''' </summary>
        <DefaultValue(""), Bindable(True), Category("Behavior")> Public Property RedirectUrl() As String

        <Bindable(True), DefaultValue(""), Category("Behavior")> Public Property RedirectArgument() As String

        Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
            ' The same role rule as the label applies: on a BasePage, users without an allowed
            ' role get no markup.
            If TypeOf page Is BasePage Then
                With CType(page, BasePage).SystemUtils
                    If Not .IsUserHasAllowedRole(RequiredRoles, .GetUserRole) Then
                        Exit Sub
                    End If
                End With
            End If
            MyBase.Render(writer)
        End Sub

        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            MyBase.LoadViewState(savedState)

            _RequiredRoles = CType(ViewState("RequiredRoles"), String)
            _Consumers = CType(ViewState("Consumers"), String)
            _RedirectUrl = CType(ViewState("RedirectUrl"), String)
            _RedirectArgument = CType(ViewState("RedirectArgument"), String)

        End Sub

        Protected Overrides Function SaveViewState() As Object
            ' These are written before MyBase.SaveViewState so they are part of the returned
            ' state. Missing entries load back as Nothing.
            ViewState("RequiredRoles") = _RequiredRoles
            ViewState("Consumers") = _Consumers
            ViewState("RedirectUrl") = _RedirectUrl
            ViewState("RedirectArgument") = _RedirectArgument
            Return MyBase.SaveViewState
        End Function

    End Class

    '''<summary>
    ''' Generated WebControl.
    '''</summary>
    <DefaultProperty("Text"), ToolboxData("<{0}:Image runat=server></{0}:Image>")> _
    Public Class Image
        Inherits System.Web.UI.WebControls.Image

        Private _HtmlAttributes As GalvaVik.Base.Web.UI.AttributeCollectionWrapper

        '''<summary>
        ''' Adds supports for custom HTML attributes. 
        '''</summary>
        Public ReadOnly Property HtmlAttributes() As GalvaVik.Base.Web.UI.AttributeCollectionWrapper
            Get
                If IsNothing(_HtmlAttributes) Then
                    _HtmlAttributes = New GalvaVik.Base.Web.UI.AttributeCollectionWrapper(Me.Attributes)
                End If
                Return _HtmlAttributes
            End Get
        End Property

        '''<summary>
        ''' Generated WebControl.
        '''</summary>
        Sub New()
            MyBase.New()
        End Sub
    End Class

    '''<summary>
    ''' Generated WebControl.
    '''</summary>
    <ToolboxData("<{0}:HyperLink runat=server></{0}:HyperLink>"), DefaultProperty("Text")> _
    Public Class HyperLink
        Inherits System.Web.UI.WebControls.HyperLink

        Private _HtmlAttributes As GalvaVik.Base.Web.UI.AttributeCollectionWrapper

        '''<summary>
        ''' Adds supports for custom HTML attributes. 
        '''</summary>
        Public ReadOnly Property HtmlAttributes() As GalvaVik.Base.Web.UI.AttributeCollectionWrapper
            Get
                If IsNothing(_HtmlAttributes) Then
                    _HtmlAttributes = New GalvaVik.Base.Web.UI.AttributeCollectionWrapper(Me.Attributes)
                End If
                Return _HtmlAttributes
            End Get
        End Property

        '''<summary>
        ''' Generated WebControl.
        '''</summary>
        Sub New()
            MyBase.New()
        End Sub
    End Class


    '''<summary>
    ''' FileUpload control
    '''</summary>
    <ToolboxData("<{0}:FileUpload runat=server></{0}:FileUpload>")> _
    <ValidationProperty("FileContent")> _
    Public Class FileUpload
        Inherits HtmlInputFile

        '''<summary>
        ''' Construcator
        '''</summary>
        Sub New()
            MyBase.new()
        End Sub


        '''<summary>
        ''' Flag that indicates whether the file info will be displayed or not.
        ''' The file info includes file name, type and size.
        ''' Default is False.
        '''</summary>
        Private _IsDisplayFileInfo As Boolean = False
        <Bindable(True), DefaultValue("False"), Category("Appearance")> _
        Public Property IsDisplayFileInfo() As Boolean
            Get
                Return _IsDisplayFileInfo
            End Get
            Set(ByVal value As Boolean)
                _IsDisplayFileInfo = value
            End Set
        End Property


        '''<summary>
        ''' CSS class name that is applied to the control.
        '''</summary>
        <DefaultValue(""), Bindable(True), Category("Appearance")> _
        Public Overridable Property [CssClass]() As String
            Get
                Return Attributes("class")
            End Get
            Set(ByVal value As String)
                Attributes("class") = value
            End Set
        End Property


        '''<summary>
        ''' Key for cached file.
        '''</summary>
        Private _FileKey As String
        Protected Overridable ReadOnly Property FileKey() As String
            Get
                Return _FileKey
            End Get
        End Property


        '''<summary>
        ''' Gets the uploaded file.
        ''' If there is no any uploaded file, returns Nothing.
        '''</summary>
        Public Overridable ReadOnly Property File() As HttpPostedFileInfo
            Get
                If Len(FileKey) < 1 Then Return Nothing
                Dim f As HttpPostedFileInfo = GetCachedFile(FileKey)
                Return f
            End Get
        End Property
        '''<summary>
        ''' Sets the uploaded file.
        '''</summary>
        '''<param name="f">Uploaded file (ASP.NET built-in HttpPostedFile object).</param>
        Protected sub SetFile(ByVal f As HttpPostedFile)
            If IsNothing(f) Then
                ' The cast selects the HttpPostedFileInfo overload, since a bare Nothing would fit
                ' both overloads.
                SetFile(CType(Nothing, HttpPostedFileInfo))
            Else
                ' The whole upload is read into memory here. It stays in session for as long as
                ' the key points at it.
                SetFile(New HttpPostedFileInfo(f))
            End If
        End sub
        '''<summary>
        ''' Sets the uploaded file.
        '''</summary>
        '''<param name="f">Uploaded file HttpPostedFileInfo object which contains file name, type, size and content.</param>
        Protected Overridable sub SetFile(ByVal f As HttpPostedFileInfo)
            ' The key is a GUID created on the first SetFile and kept in view state. Only the key
            ' travels with the page; the file itself stays in session. The key is never reset, so
            ' later files replace the same entry.
            If Len(FileKey) < 1 Then
                _FileKey = Guid.NewGuid().ToString()
            End If

            CacheFile(FileKey, f)
        End sub

        '''<summary>
        ''' Gets or sets file content.
        '''</summary>
        '''<table>
        ''' <tr>
        '''   <th>Get b/h Modes</th>
        '''   <th>Type of returned content</th>
        ''' </tr>
        ''' <tr>
        '''   <td>Design mode</td>
        '''   <td>String. In design mode, ASP.NET runtime cannot load file content during controls
        '''       initialization. Therefore control will put here either name of the uploaded file
        '''       or something like "*** file will be uploaded ***" for the first time page is opened
        '''       and file is not uploaded yet.
        '''  </td>
        ''' </tr>
        ''' <tr>
        '''   <td>Run mode</td>
        '''   <td>String if uploaded file is text file (has content type text/plain, text/html, etc).
        '''       BLOB (expressed as hexadecimal string) if file is binary file. Set to Nothing (or 
        '''       Empty String) if file is not uploaded.
        '''   </td>
        ''' </tr>
        ''' <tr>
        '''   <td>Set method</td>
        '''   <td>You can set Nothing here to clear the uploaded file.</td>
        ''' </tr>
        '''</table>
        Public Overridable Property FileContent() As String
            Get
                ' Validators read this property, as named by ValidationProperty, so a missing file
                ' validates as Nothing.
                Dim f As HttpPostedFileInfo = [File]
                If IsNothing(f) Then Return Nothing
                Return f.Content
            End Get
            Set(ByVal value As String)
                ' Setting Nothing still stores an entry, with Content Nothing and ContentLength 0.
                ' FileContent then reads back Nothing while File is not Nothing.
                SetFile(New HttpPostedFileInfo(value))
            End Set
        End Property


        '''<summary>
        ''' Reads content of the uploaded file.
        '''</summary>
        '''<param name="f">Uploaded file</param>
        '''<returns>File content. See FileContent for detailed information.</returns>
        Protected Shared Function GetFileContent(ByVal f As HttpPostedFile) As String
            If IsNothing(f) Then Throw New ArgumentNullException("f")

            ' The check is case-sensitive, so only types starting with lowercase "text/" are read
            ' as text. Every other type, including an empty one, is turned into a hex string.
            If f.ContentType.StartsWith("text/") Then Return GetFileContentAsString(f)

            Dim bytes() As Byte = GetFileContentAsBytes(f)
            Dim s As String = BinaryColumn.ToHexString(bytes)
            Return s
        End Function


        '''<summary>
        ''' Reads content of the uploaded file.
        '''</summary>
        '''<param name="f">Uploaded file</param>
        '''<returns>File content.</returns>
        Protected Shared Function GetFileContentAsBytes(ByVal f As HttpPostedFile) As Byte()
            If IsNothing(f) Then Throw New ArgumentNullException("f")
            ' VB gives the upper bound, so ContentLength 5 makes bytes(4), which has five
            ' elements. A zero-length file gives an empty array.
            Dim bytes(f.ContentLength - 1) As Byte
            Dim sm As Stream = f.InputStream
            sm.Read(bytes, 0, bytes.Length)
            Return bytes
        End Function

        '''<summary>
        ''' Reads content of the uploaded file.
        '''</summary>
        '''<param name="f">Uploaded file</param>
        '''<returns>File content.</returns>
        Protected Shared Function GetFileContentAsString(ByVal f As HttpPostedFile) As String
            If IsNothing(f) Then Throw New ArgumentNullException("f")
            Dim s As String
            Dim sm As Stream = f.InputStream
            ' StreamReader defaults to UTF-8 and honours a byte-order mark, so text in other
            ' encodings is decoded as UTF-8 unless marked.
            Dim r As New StreamReader(sm)
            s = r.ReadToEnd()
            Return s
        End Function


        '''<summary>
        ''' Puts file contents to the cache.
        '''</summary>
        Protected Overridable Sub CacheFile(ByVal key As String, ByVal f As HttpPostedFileInfo)
            ' A Nothing file is allowed and means remove; only the key is required.
            If IsNothing(key) Then Throw New ArgumentNullException("Key")

            CacheFileInSession(key, f)
        End Sub


        '''<summary>
        ''' Gets file contents from the cache.
        '''</summary>
        Protected Overridable Function GetCachedFile(ByVal key As String) As HttpPostedFileInfo
            Return GetFileFromSession(key)
        End Function

        '''<summary>
        ''' Puts file in HTTP Session.
        '''</summary>
        Private Sub CacheFileInSession(ByVal key As String, ByVal f As HttpPostedFileInfo)
            If IsNothing(f) Then
                ' Removing the entry, rather than storing Nothing, keeps empty entries out of the
                ' session.
                Page.Session.Remove(key)
            Else
                ' Out-of-process session state serializes stored values, which is why
                ' HttpPostedFileInfo is marked Serializable.
                Page.Session(key) = f
            End If
        End Sub

        '''<summary>
        ''' Gets file from HTTP Session.
        '''</summary>
        Private Function GetFileFromSession(ByVal key As String) As HttpPostedFileInfo
            Dim o As Object = Page.Session(key)
            ' A missing key yields Nothing. Any object other than an HttpPostedFileInfo under this
            ' key makes the cast throw.
            Return CType(o, HttpPostedFileInfo)
        End Function


        '''<summary>
        ''' Puts file in the cache
        '''</summary>
        Private Sub CacheFileInCache(ByVal key As String, ByVal f As HttpPostedFileInfo)
            If IsNothing(key) Then Throw New ArgumentNullException("Key")

            If IsNothing(f) Then
                Page.Cache.Remove(key)
                Return
            End If

            'File will persist in the cache while page is open,
            'or until default ASP.NET session expiration interval
            '(if such interval is set).
            'If ASP.NET session expiration interval is not set,
            'file will persist for the 24 hours.
            Dim s As TimeSpan
            ' Session.Timeout is in minutes, so a 20-minute session gives a 21-minute sliding
            ' expiration, one minute past the session.
            If Page.Session.Timeout > 0 Then
                s = New TimeSpan(0, Page.Session.Timeout + 1, 0)

            Else
                s = New TimeSpan(24, 0, 0)

            End If
            ' DateTime.MaxValue is Cache.NoAbsoluteExpiration. The cache rejects an item that has
            ' both an absolute and a sliding expiration.
            Page.Cache.Insert(key, f, Nothing, DateTime.MaxValue, s, _
                System.Web.Caching.CacheItemPriority.High, Nothing)
        End Sub

        '''<summary>
        ''' Gets file from the cache.
        '''</summary>
        Private Function GetFileFromCache(ByVal key As String) As HttpPostedFileInfo
            Dim o As Object = Page.Cache(key)
            Return CType(o, HttpPostedFileInfo)
        End Function

        '''<summary>
        ''' Set correct encoding type to form in which the control is placed.
        '''</summary>
        Protected Overridable Sub UpdateFormEncodingType()
            Dim form As HtmlForm = MiscUtils.GetHtmlForm(Page)
            ' Browsers send file bytes only with multipart/form-data; without it PostedFile
            ' carries no content.
            If Not IsNothing(form) AndAlso form.Enctype <> "multipart/form-data" Then
                form.Enctype = "multipart/form-data"
            End If
        End Sub

        '''<summary>
        ''' When user uploads the file, this method puts it in the cache.
        ''' </summary>
        '''<param name="postDataKey">The unique identifier of the file upload control.</param>
        Protected Overrides Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As NameValueCollection) As Boolean
            ' Only the first posted value is kept, and a missing value leaves Value unchanged.
            Dim v As String() = postCollection.GetValues(postDataKey)
            If Not IsNothing(v) AndAlso v.Length > 0 AndAlso Not IsNothing(v(0)) Then Value = v(0)
            Dim f As HttpPostedFile = [PostedFile]
            ' An empty post, whether no file was chosen or the file has zero bytes, leaves the
            ' earlier cached file in place. An upload therefore survives later postbacks that
            ' leave the field blank. Returning True tells the page the data changed.
            If Not IsNothing(f) AndAlso f.ContentLength > 0 Then
                SetFile(f)
                Return True
            Else
                Return False
            End If
        End Function

        '''<summary>
        ''' Renders control
        '''</summary>
        '''<param name="writer">Output where control must be rendered.</param>
        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            MyBase.Render(writer)

            If IsDisplayFileInfo Then
                RenderFileInfo(writer)
            End If
        End Sub

        '''<summary>
        ''' Renders file info (file name, type and size) into the output stream.
        '''</summary>
        Protected Overridable Sub RenderFileInfo(ByVal writer As HtmlTextWriter)
            Dim f As HttpPostedFileInfo = [File]
            ' Only the file name is written, HTML-encoded. Nothing is written when there is no
            ' file or no name.
            If IsNothing(f) OrElse Len(f.FileName) < 1 Then Exit Sub
            writer.Write(HttpUtility.HtmlEncode(String.Format("{0}", f.FileName)))
        End Sub


        '''<summary>
        ''' Shortens long file content for display.
        '''</summary>
        '''<param name="s">File content as string</param>
        Protected Overridable Function FormatFileContent(ByVal s As String) As String
            ' Text longer than 100 characters keeps its first 97 plus "..", so 150 characters
            ' become 99. Exactly 100 characters are returned unchanged.
            If Len(s) > 100 Then Return s.Substring(0, 97) + ".."
            Return s
        End Function


        '''<summary>
        ''' Page Load event handler.
        '''</summary>
        '''<param name="sender">Page that sends event.</param>
        '''<param name="e">Event arguments.</param>
        Protected Overridable Sub FileUpload_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyClass.Load
            UpdateFormEncodingType()
            ' File bytes arrive outside the form's name/value pairs, so registering makes sure
            ' LoadPostData runs on postback.
            Page.RegisterRequiresPostBack(Me)
        End Sub


        '''<summary>
        ''' _ DataBinding raises the data binding event. OnDataBinding is called before the control is bound to its data source.
        ''' </summary>
        '''<remarks>
        ''' Inheriting classes can override this to add custom initialization.
        ''' The base implementation should be called at the beginning of the overriding method.
        ''' If call to default implementation throws an exception overriden method must not continue.
        '''</remarks>
        '''<param name="e">The event arguments.</param>
        Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
            ' Data binding starts from an empty file: the cached entry is removed, but the key is
            ' kept.
            If Not IsNothing([File]) Then
                SetFile(CType(Nothing, HttpPostedFileInfo))
            End If
            MyBase.OnDataBinding(e)
        End Sub


        '''<summary>
        '''  Restores view-state information from a previous request that was saved with the SaveViewState method.
        '''</summary>
        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            MyBase.LoadViewState(savedState)
            ' Missing entries load back as False and Nothing, and a Nothing key makes File return
            ' Nothing.
            _IsDisplayFileInfo = CType(ViewState("_IsDisplayFileInfo"), Boolean)
            _FileKey = CType(ViewState("_FileKey"), String)
        End Sub

        '''<summary>
        ''' Saves any server control view-state changes that have occurred since the time the page was posted back to the server.
        ''' Returns the server control's current view state. 
        '''</summary>
        Protected Overrides Function SaveViewState() As Object
            ' These are written before MyBase.SaveViewState so they are part of the returned
            ' state.
            ViewState("_IsDisplayFileInfo") = _IsDisplayFileInfo
            ViewState("_FileKey") = _FileKey

            Return MyBase.SaveViewState()
        End Function


        '''<summary>
        ''' Key in cache or session where file content is stored
        '''</summary>
        <Serializable()> _
        Public Class HttpPostedFileInfo
            '''<summary>
            ''' Basic constructor
            '''</summary>
            '''<param name="f">ASP.NET built-in HttpPostedFile object.</param>
            Public Sub New(ByVal f As HttpPostedFile)
                ' Here ContentLength is the posted byte count, which for a binary file differs
                ' from the length of the hex Content.
                ContentLength = f.ContentLength
                FileName = f.FileName
                ContentType = f.ContentType
                Content = GetFileContent(f)
            End Sub

            '''<summary>
            ''' Simple constructor.
            '''</summary>
            '''<param name="fileContent">File content.</param>
            Public Sub New(ByVal fileContent As String)
                ' This defaults to no file name and text/plain.
                Me.New(fileContent, Nothing, "text/plain")
            End Sub

            '''<summary>
            ''' Simple constructor.
            '''</summary>
            '''<param name="fileContent">File content.</param>
            '''<param name="name">File name.</param>
            '''<param name="mimeType">File content type.</param>
            Public Sub New(ByVal fileContent As String, ByVal name As String, ByVal mimeType As String)
                ' Here ContentLength is a character count, and Len gives 0 for Nothing. For
                ' example, "abc" gives 3.
                ContentLength = Len(fileContent)
                FileName = name
                ContentType = mimeType
                Content = fileContent
            End Sub


            '''<summary>
            ''' File size in bytes.
            '''</summary>
            Private _Length As Integer
            Public Property ContentLength() As Integer
                Get
                    Return _Length
                End Get
                Set(ByVal value As Integer)
                    _Length = value
                End Set
            End Property

            '''<summary>
            ''' File content.
            '''</summary>
            Private _Content As String
            Public Property Content() As String
                Get
                    Return _Content
                End Get
                Set(ByVal value As String)
                    _Content = value
                End Set
            End Property

            '''<summary>
            ''' File content type (text/html, application/pdf, etc).
            '''</summary>
            Private _Type As String
            Public Property ContentType() As String
                Get
                    Return _Type
                End Get
                Set(ByVal value As String)
                    _Type = value
                End Set
            End Property


            '''<summary>
            ''' File name.
            '''</summary>
            Private _Name As String
            Public Property FileName() As String
                Get
                    Return _Name
                End Get
                Set(ByVal value As String)
                    _Name = value
                End Set
            End Property
        End Class
    End Class

End Namespace
