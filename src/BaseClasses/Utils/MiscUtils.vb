Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Web.UI.WebControls
Imports BaseClasses
Imports BaseClasses.Web.UI.WebControls
Imports DropDownList = System.Web.UI.WebControls.DropDownList
Imports ListBox = System.Web.UI.WebControls.ListBox
Imports RadioButtonList = System.Web.UI.WebControls.RadioButtonList
Imports TextBox = System.Web.UI.WebControls.TextBox
Imports BaseClasses.Data
Imports BaseClasses.Data.SqlProvider
Imports System.Text
Imports System.Web.HttpContext
Imports System.Web.HttpResponse
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web.Script.Serialization
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Web.Caching
Imports BaseClasses.Web
Imports System.Configuration

Namespace BaseClasses.Utils


    ''' <summary>
    ''' Provides a set of common utility methods used for web and database (and other) development.
    ''' </summary>
    ''' 
    ''' <remarks></remarks>
    Public Module MiscUtils
#Region "Constants"


        Friend Const NOT_WRITABLE_MSG As String = "This object's properties cannot be modified because it is ReadOnly."
        Friend Const VIRTUAL_TABLE_INVALID_CALL As String = "This function call is not allowed for virtual table."
        Friend Const EXC_MSG_TEMPLATE As String = "Unable to create BaseTable instance of Type '{0}'."
        Friend Const ERR_TRANSACTION_CANT_GET As String = "Internal Error: Unable to get transaction object"

        ''' <summary>
        ''' The "page" tag in the consumer or persistence strings specifies UI settings
        ''' </summary>
        ''' <remarks></remarks>
        Public Const CONSUMER_PAGE As String = "page"

        ''' <summary>
        ''' The "parent" tag in the consumer or persistence strings specifies InSelector
        '''   settings
        ''' </summary>
        ''' <remarks></remarks>
        Public Const CONSUMER_PARENT As String = "parent"

        ''' <summary>
        ''' The "parent:record" tag in the consumer or persistence strings specifies
        ''' the index of the selected record, used by the master-detail control.
        ''' </summary>
        ''' <remarks></remarks>
        Public Const CONSUMER_PARENT_RECORD As String = "parent:record"

        ''' <summary>
        ''' The "parent:table" tag in the consumer or persistence strings specifies
        ''' the type name of the selected table.
        ''' </summary>
        ''' <remarks></remarks>
        Public Const CONSUMER_PARENT_TABLE As String = "parent:table"

        Public Const PLEASE_SELECT_DEFAULT As String = "--PLEASE_SELECT--"
        Public Const ANY_DEFAULT As String = "--ANY--"

#End Region

#Region "HTML/JavaScript"

        ''' <summary>
        ''' Register JavaScript to display alert via Modal Popup instead of standard Javascript
        ''' </summary>
        ''' <param name="sourceControl"></param>
        ''' <param name="scriptKey"></param>
        ''' <param name="messageString"></param>
        ''' <param name="bDoNotEncodeMessage"></param>
        ''' <param name="bEmitAtTopOfForm"></param>
        ''' <remarks></remarks>
        Public Sub RegisterJScriptAlert(ByVal sourceControl As System.Web.UI.Control, ByVal scriptKey As String, ByVal messageString As String, ByVal bDoNotEncodeMessage As Boolean, ByVal bEmitAtTopOfForm As Boolean)
            Dim s As String

            s = BaseClasses.Web.AspxTextWriter.CreateJScriptAlertScript(messageString, Not bDoNotEncodeMessage)

            If IsNothing(ScriptManager.GetCurrent(sourceControl.Page)) Then
                ' Without a ScriptManager on the page the alert goes through the page's own client
                ' script manager (Mono's ScriptManager then writes nothing).
                If bEmitAtTopOfForm Then
                    sourceControl.Page.ClientScript.RegisterClientScriptBlock(sourceControl.Page.GetType(), scriptKey, s, False)
                Else
                    sourceControl.Page.ClientScript.RegisterStartupScript(sourceControl.Page.GetType(), scriptKey, s, False)
                End If
            ElseIf bEmitAtTopOfForm Then

                ScriptManager.RegisterClientScriptBlock(sourceControl.Page, sourceControl.Page.GetType(), scriptKey, s, False)
            Else
                ScriptManager.RegisterStartupScript(sourceControl.Page, sourceControl.Page.GetType(), scriptKey, s, False)
            End If
        End Sub

        ''' <summary>
        ''' Register JavaScript to display alert via Modal Popup instead of standard Javascript
        ''' </summary>
        ''' <param name="sourceControl"></param>
        ''' <param name="scriptKey"></param>
        ''' <param name="messageString"></param>
        ''' <remarks></remarks>
        Public Sub RegisterJScriptAlert(ByVal sourceControl As System.Web.UI.Control, ByVal scriptKey As String, ByVal messageString As String)
            RegisterJScriptAlert(sourceControl, scriptKey, messageString, False, False)
        End Sub

        ''' <summary>
        ''' Register JavaScript
        ''' </summary>
        ''' <param name="sourceControl"></param>
        ''' <param name="target"></param>
        ''' <param name="id"></param>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Public Sub RegisterAddButtonScript(ByVal sourceControl As System.Web.UI.Control, ByVal target As String, ByVal id As String, ByVal value As String)
            Dim pageScript As String
            Dim scriptKey As String
            Dim idKey As String
            Dim valueKey As String

            pageScript = String.Format("updateTarget({0}, {1}, {2});", _
                    AspxTextWriter.CreateJScriptStringLiteral(target), _
                    AspxTextWriter.CreateJScriptStringLiteral(id), _
                    AspxTextWriter.CreateJScriptStringLiteral(value))

            scriptKey = AspxTextWriter.CreateJScriptBlock(pageScript)

            sourceControl.Page.ClientScript.RegisterStartupScript(sourceControl.Page.GetType(), "ADD_BUTTON_LINK", scriptKey)

            idKey = target & "_SelectedValue"
            valueKey = target & "_SelectedDisplayText"

            sourceControl.Page.Session.Add(idKey, id)
            sourceControl.Page.Session.Add(valueKey, value)
        End Sub

        ''' <summary>
        ''' Find the closest parent (or parent of parent...) of the current control of the specified type.
        ''' </summary>
        ''' <param name="c">the control whose parent is being searched for.</param>
        ''' <param name="typeOfParent">the type of the parent.</param>
        ''' <param name="containerOfParent">the outermost control from where the parent will be searched for.
        ''' If this paramter is specified, the method will only find the parent of the 
        ''' specified type (typeOfParent) if it is contained within (or maybe even
        ''' equals to) this control (containerOfParent). If this parameter is Nothing,
        ''' no restriction is placed on searching up the hierarchy.
        ''' </param>
        ''' <returns>the Control if found; otherwise Nothing is returned if cannot find the control
        '''  of type T.</returns>
        ''' <remarks>this method assumes there is only one parent of the given type in the tree.
        ''' </remarks>
        Friend Function GetOuterMostParent(ByVal c As Control, ByVal typeOfParent As Type, ByVal containerOfParent As Control) As Control

            If IsNothing(c) Then
                Throw New ArgumentNullException("c")
            End If

            If IsNothing(typeOfParent) Then
                Throw New ArgumentNullException("typeOfParent")
            End If

            If IsNothing(containerOfParent) Then
                containerOfParent = c.Page
            End If

            ' make sure the given control is contained within (or the same as) the container.
            If (containerOfParent.UniqueID.Length > 0) AndAlso (Not c.UniqueID.StartsWith(containerOfParent.UniqueID & GetControlNameSeparator)) Then
                Return Nothing
            End If

            Dim parts As String()
            If containerOfParent.UniqueID.Length > 0 Then
                parts = c.UniqueID.Substring(containerOfParent.UniqueID.Length + 1).Split(GetControlNameSeparator.ToCharArray()) ' this thing contains the parts of the control.
            Else
                parts = c.UniqueID.Split(GetControlNameSeparator.ToCharArray())
            End If

            ' go through all the parent parts, trying to find the parent control of 
            ' the type we are looking for.
            Dim parent As Control = containerOfParent
            Dim parentPart As String
            Dim foundControl As Control
            For Each parentPart In parts
                foundControl = parent.FindControl(parentPart)
                If IsNothing(foundControl) Then
                    Return Nothing
                ElseIf foundControl.GetType.Equals(typeOfParent) Then
                    Return foundControl
                Else
                    parent = foundControl
                End If
            Next parentPart

            Return Nothing
        End Function

        Public Sub RegisterSelectorRowClickScript(ByVal ctrl As System.Web.UI.Control, ByVal target As String, ByVal value As String, ByVal text As String)
            Dim pageScript As String
            Dim scriptKey As String

            pageScript = String.Format("SelectorRowClick({0}, {1}, {2});", _
                    AspxTextWriter.CreateJScriptStringLiteral(target), _
                    AspxTextWriter.CreateJScriptStringLiteral(value), _
                    AspxTextWriter.CreateJScriptStringLiteral(text))

            scriptKey = AspxTextWriter.CreateJScriptBlock(pageScript)

            ctrl.Page.ClientScript.RegisterStartupScript(GetType(String), "SelectorRowClick", scriptKey)
        End Sub

        '''http://msdn2.microsoft.com/en-us/library/37ck2b77(VS.80).aspx
        Public Function GetHtmlForm(ByVal c As Control) As HtmlForm

            ' Is this the HtmlForm?
            For Each a As Control In c.Controls

                If TypeOf a Is HtmlForm Then
                    Return CType(a, HtmlForm)
                End If

            Next a

            ' If we get here, it is not on this level--drill down.
            For Each a As Control In c.Controls

                Dim b As HtmlForm = GetHtmlForm(a)
                If Not IsNothing(b) Then
                    Return b
                End If

            Next a

            Return Nothing

        End Function

        Public Function FindControlsByID(ByVal container As System.Web.UI.Control, ByVal id As String) As Control()
            Dim results As New ArrayList

            Dim c As Control = container.FindControl(id)

            If Not IsNothing(c) Then
                results.Add(c)
            End If

            Dim list As New ArrayList

            FindContainedNamingContainers(container, True, list)

            For Each nc As Control In list
                c = nc.FindControl(id)
                If Not IsNothing(c) Then
                    results.Add(c)
                End If
            Next

            Return CType(results.ToArray(GetType(Control)), Control())
        End Function

        Public Sub FindContainedNamingContainers(ByVal c As Control, ByVal bRecursive As Boolean, ByVal list As IList)
            For Each a As Control In c.Controls
                If TypeOf a Is INamingContainer Then
                    list.Add(a)
                End If
                If bRecursive Then
                    FindContainedNamingContainers(a, True, list)
                End If
            Next
        End Sub

        Public Sub GetTransactionEventsControls(ByVal c As Control, ByVal list As IList)
            For Each oneControl As Control In c.Controls
                ' Bottom-up order
                GetTransactionEventsControls(oneControl, list)

                ' Is it a transactional component?
                If TypeOf oneControl Is ITransactionalComponent Then
                    ' add it to the list
                    list.Add(oneControl)
                End If
            Next oneControl
        End Sub

        ''' <summary>
        ''' Returns the nearest IFieldValueComponentContainer: c itself or one of its control parents.
        ''' </summary>
        Public Function GetFieldValueComponentContainer(ByVal c As Control) As IFieldValueComponentContainer
            While Not IsNothing(c)
                If TypeOf c Is IFieldValueComponentContainer Then
                    Return CType(c, IFieldValueComponentContainer)
                End If
                c = c.Parent
            End While
            Return Nothing
        End Function

        ''' <summary>
        ''' The next control up: the binding parent of an IDataBoundComponent when
        ''' bFollowBindingHierarchy is set, the control parent otherwise.
        ''' </summary>
        Private Function GetHierarchyParent(ByVal c As Control, ByVal bFollowBindingHierarchy As Boolean) As Control
            If bFollowBindingHierarchy AndAlso TypeOf c Is IDataBoundComponent Then
                Return CType(c, IDataBoundComponent).BindingHierarchyParent
            End If
            Return c.Parent
        End Function

        Public Function GetRecordComponentContainer(ByVal c As Control, ByVal bFollowBindingHierarchy As Boolean) As IRecordComponentContainer
            While Not IsNothing(c)
                If TypeOf c Is IRecordComponentContainer Then
                    Return CType(c, IRecordComponentContainer)
                End If
                c = GetHierarchyParent(c, bFollowBindingHierarchy)
            End While
            Return Nothing
        End Function

        Public Function GetRecordComponent(ByVal c As Control, ByVal bFollowBindingHierarchy As Boolean) As IRecordComponent
            While Not IsNothing(c)
                If TypeOf c Is IRecordComponent Then
                    Return CType(c, IRecordComponent)
                End If
                c = GetHierarchyParent(c, bFollowBindingHierarchy)
            End While
            Return Nothing
        End Function

        Public Function GetTableComponent(ByVal c As Control, ByVal bFollowBindingHierarchy As Boolean) As ITableComponent
            While Not IsNothing(c)
                If TypeOf c Is ITableComponent Then
                    Return CType(c, ITableComponent)
                End If
                c = GetHierarchyParent(c, bFollowBindingHierarchy)
            End While
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the nearest IRecordSource. A Nothing table accepts the nearest one; otherwise
        ''' sources whose record belongs to another table are passed over.
        ''' </summary>
        Public Function GetRecordSource(ByVal c As Control, ByVal bFollowBindingHierarchy As Boolean, ByVal table As BaseTable) As IRecordSource
            While Not IsNothing(c)
                If TypeOf c Is IRecordSource Then
                    Dim rs As IRecordSource = CType(c, IRecordSource)
                    If IsNothing(table) Then
                        Return rs
                    End If
                    Dim rec As IRecord = rs.GetRecordData(False)
                    If Not IsNothing(rec) AndAlso BaseTable.Equals(table, rec.TableAccess) Then
                        Return rs
                    End If
                End If
                c = GetHierarchyParent(c, bFollowBindingHierarchy)
            End While
            Return Nothing
        End Function

        Public Function GetTableSource(ByVal c As Control, ByVal bFollowBindingHierarchy As Boolean) As ITableSource
            While Not IsNothing(c)
                If TypeOf c Is ITableSource Then
                    Return CType(c, ITableSource)
                End If
                c = GetHierarchyParent(c, bFollowBindingHierarchy)
            End While
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the record components inside c, the outermost ones only: the search does not
        ''' descend into a record component.
        ''' </summary>
        Public Function GetChildRecordComponents(ByVal c As Control) As IRecordComponent()
            Dim list As New ArrayList
            AddChildRecordComponents(c, list)
            Return CType(list.ToArray(GetType(IRecordComponent)), IRecordComponent())
        End Function

        Private Sub AddChildRecordComponents(ByVal c As Control, ByVal list As ArrayList)
            For Each child As Control In c.Controls
                If TypeOf child Is IRecordComponent Then
                    list.Add(child)
                Else
                    AddChildRecordComponents(child, list)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Calls UpdateData on each IDataUpdater in the tree below c (c included). The children
        ''' of an IDataUpdater are not visited: it updates them itself.
        ''' </summary>
        Public Sub UpdateDataHelper(ByVal c As Control)
            If TypeOf c Is IDataUpdater Then
                CType(c, IDataUpdater).UpdateData()
            Else
                For Each ctrl As Control In c.Controls
                    UpdateDataHelper(ctrl)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Returns the nearest IEventConsumer: c itself or one of its control parents.
        ''' </summary>
        Public Function GetEventConsumerComponent(ByVal c As Control) As IEventConsumer
            While Not IsNothing(c)
                If TypeOf c Is IEventConsumer Then
                    Return CType(c, IEventConsumer)
                End If
                c = c.Parent
            End While
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the consumer with the given ID: the first control parent with that ID, else
        ''' the control of that ID anywhere in the page.
        ''' </summary>
        Public Function GetEventConsumerComponent(ByVal producer As Control, ByVal consumerId As String) As IEventConsumer
            If IsNothing(producer) Then Return Nothing
            Dim c As Control = producer
            Do
                If c.ID = consumerId Then
                    If TypeOf c Is IEventConsumer Then Return CType(c, IEventConsumer)
                    Return Nothing
                End If
                c = c.Parent
            Loop While Not IsNothing(c)
            If IsNothing(producer.Page) Then Return Nothing
            c = FindControlRecursively(producer.Page, consumerId)
            If TypeOf c Is IEventConsumer Then Return CType(c, IEventConsumer)
            Return Nothing
        End Function

        ''' <summary>
        ''' Registers with the producer the consumers its list names: control IDs or the keywords
        ''' page, parent, parent:record and parent:table, separated by commas or semicolons.
        ''' </summary>
        Public Sub RegisterEventConsumers(ByVal producer As Control, ByVal consumers As String, ByVal bAlsoRegisterProducerAsConsumer As Boolean)
            If String.IsNullOrEmpty(consumers) OrElse Not TypeOf producer Is IEventProducer Then Return
            For Each consumer As String In consumers.Split(New Char() {","c, ";"c})
                Dim consumerControl As IEventConsumer = Nothing
                Select Case consumer.Trim().ToLowerInvariant()
                    Case ""
                    Case CONSUMER_PAGE
                        If TypeOf producer.Page Is IEventConsumer Then consumerControl = CType(producer.Page, IEventConsumer)
                    Case CONSUMER_PARENT
                        consumerControl = GetEventConsumerComponent(producer)
                    Case CONSUMER_PARENT_RECORD
                        consumerControl = GetRecordComponent(producer, True)
                    Case CONSUMER_PARENT_TABLE
                        consumerControl = GetTableComponent(producer, True)
                    Case Else
                        consumerControl = GetEventConsumerComponent(producer, consumer.Trim())
                End Select
                If Not IsNothing(consumerControl) Then
                    ApplicationEventArgs.RegisterEventConsumer(consumerControl, CType(producer, IEventProducer), bAlsoRegisterProducerAsConsumer)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns the Control object that "caused" this postback in the current request.
        ''' </summary>
        ''' <param name="p">The Page object that represents the current page.</param>
        ''' <returns>Returns the Control object named by the __EVENTTARGET request parameter.
        ''' Returns Nothing if the request has no event target (for example, when the form was
        ''' posted back by a button) or the named control cannot be found.
        ''' </returns>
        Public Function GetPostBackEventTarget(ByVal p As Page) As Control
            Dim _control As Control = Nothing

            Dim _controlName As String = p.Request.Params("__EVENTTARGET")
            If Not IsNothing(_controlName) Then
                _control = p.FindControl(_controlName)
            End If
            Return _control
        End Function

        ''' <summary>
        ''' Find the control within the specified parent/container with given ID
        ''' </summary>
        ''' <param name="parent"></param>
        ''' <param name="id"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function FindControlRecursively(ByVal parent As Control, ByVal id As String) As Control

            If parent Is Nothing OrElse IsNothing(id) OrElse id.Length = 0 Then
                Throw New ArgumentNullException()
            End If

            Dim c As Control = parent.FindControl(id)

            If (Not IsNothing(c)) AndAlso StringUtils.InvariantEquals(c.ID, id, True) Then
                Return c
            End If

            Dim list As New ArrayList

            FindContainedNamingContainers(parent, True, list)

            For Each nc As Control In list
                c = nc.FindControl(id)
                If (Not IsNothing(c)) AndAlso StringUtils.InvariantEquals(c.ID, id, True) Then
                    Return c
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Find all the controls contained within the specified parent
        ''' </summary>
        ''' <returns>an array of controls</returns>
        ''' <param name="parent">the control to search in.</param>
        ''' <remarks>This is a recursive function.</remarks>
        Public Function FindControlsRecursively(ByVal parent As Control) As Control()
            If parent Is Nothing Then Throw New ArgumentNullException()
            Dim contains As ControlCollection = parent.Controls
            Dim found As New System.Collections.Generic.List(Of Control)

            ' find all controls in child controls
            Dim list As New ArrayList
            FindContainedNamingContainers(parent, False, list)
            For Each child As Object In list
                If child.GetType.IsSubclassOf(GetType(System.Web.UI.Control)) Then
                    found.AddRange(FindControlsRecursively(CType(child, Control)))
                End If
            Next

            For Each c As Control In contains
                If c.GetType.IsSubclassOf(GetType(System.Web.UI.Control)) OrElse c.GetType Is GetType(System.Web.UI.Control) Then
                    found.Add(c)
                    If Not TypeOf c Is INamingContainer AndAlso Not c.Controls Is Nothing AndAlso c.Controls.Count > 0 Then
                        found.AddRange(FindControlsRecursively(c))
                    End If
                End If
            Next
            Return found.ToArray
        End Function

#End Region

#Region "Value Selection"
        ' Given a radio button list, tells whether a value is selected on it.

        Public Function IsValueSelected(ByVal list As RadioButtonList) As Boolean
            Return Not (list.SelectedItem Is Nothing OrElse _
                list.SelectedItem.Value = ANY_DEFAULT OrElse _
                list.SelectedItem.Value = PLEASE_SELECT_DEFAULT)
        End Function

        Public Function IsValueSelected(ByVal list As BaseClasses.Web.UI.WebControls.QuickSelector) As Boolean
            Return Not (list.SelectedItem Is Nothing OrElse _
                list.SelectedItem.Value = ANY_DEFAULT OrElse _
                list.SelectedItem.Value = PLEASE_SELECT_DEFAULT)
        End Function


        ' Given a list box, tells whether a value is selected on it.
        Public Function IsValueSelected(ByVal list As ListBox) As Boolean

            Dim counter As Integer = 0
            For Each item As ListItem In list.Items
                If item.Selected Then
                    counter += 1
                End If
            Next
            Return Not (list.SelectedItem Is Nothing OrElse _
                    ((list.SelectedItem.Value = ANY_DEFAULT OrElse _
                    list.SelectedItem.Value = PLEASE_SELECT_DEFAULT) AndAlso counter <= 1))
        End Function


        ' Given a drop down, tells whether a value is selected on it.
        Public Function IsValueSelected(ByVal list As DropDownList) As Boolean
            Return Not (list.SelectedItem Is Nothing OrElse _
                    list.SelectedItem.Value = ANY_DEFAULT OrElse _
                    list.SelectedItem.Value = PLEASE_SELECT_DEFAULT)
        End Function

        ' Given a filter value inputText, check if it contains a valid input value or not.
        Public Function IsValueSelected(ByVal inputText As String) As Boolean
            Return Not (inputText Is Nothing OrElse _
                    inputText = ANY_DEFAULT OrElse _
                    inputText = PLEASE_SELECT_DEFAULT OrElse _
                    inputText = String.Empty)
        End Function

        Public Function GetValueSelectedPageRequest(ByVal list As DropDownList) As String
            If Not IsValueSelectedPageRequest(list) Then
                Return Nothing
            Else
                Dim strSelectedValue As String = Nothing
                If list.Visible AndAlso list.Enabled Then
                    strSelectedValue = list.Page.Request(list.UniqueID)
                Else
                    strSelectedValue = list.SelectedValue
                End If
                Return strSelectedValue
            End If
        End Function

        Public Function GetValueSelectedPageRequest(ByVal list As BaseClasses.Web.UI.WebControls.QuickSelector) As String
            If Not IsValueSelectedPageRequest(list) Then
                Return Nothing
            Else
                Dim strSelectedValue As String = Nothing
                If list.Visible AndAlso list.Enabled Then
                    Dim listItems As WebControls.ListItemCollection = DeserializeJSON(list.Page.Request(list.UniqueID & "$Value"))
                    If listItems.Count > 0 Then
                        strSelectedValue = listItems.Item(0).Value
                    End If
                Else
                    strSelectedValue = list.SelectedValue
                End If
                Return strSelectedValue
            End If
        End Function

        Public Function GetValueSelectedPageRequest(ByVal list As ListBox) As String
            If Not IsValueSelectedPageRequest(list) Then
                Return Nothing
            Else
                Dim strSelectedValue As String = Nothing
                If list.Visible AndAlso list.Enabled Then
                    strSelectedValue = list.Page.Request(list.UniqueID)
                Else
                    strSelectedValue = list.SelectedValue
                End If
                Return strSelectedValue
            End If
        End Function

        Public Function GetValueSelectedPageRequest(ByVal list As RadioButtonList) As String
            If Not IsValueSelectedPageRequest(list) Then
                Return Nothing
            Else
                Dim strSelectedValue As String = Nothing
                If list.Visible AndAlso list.Enabled Then
                    strSelectedValue = list.Page.Request(list.UniqueID)
                Else
                    strSelectedValue = list.SelectedValue
                End If
                Return strSelectedValue
            End If
        End Function

        ' Given a drop down, tells whether a value is selected on it in the page request.
        Public Function IsValueSelectedPageRequest(ByVal list As DropDownList) As Boolean
            Dim strSelectedValue As String = Nothing
            If list.Visible AndAlso list.Enabled Then
                strSelectedValue = list.Page.Request(list.UniqueID)
            Else
                strSelectedValue = list.SelectedValue
            End If
            Return Not (strSelectedValue Is Nothing OrElse _
                    strSelectedValue = ANY_DEFAULT OrElse _
                    strSelectedValue = PLEASE_SELECT_DEFAULT)
        End Function
        Public Function IsValueSelectedPageRequest(ByVal list As BaseClasses.Web.UI.WebControls.QuickSelector) As Boolean
            Dim strSelectedValue As String = Nothing
            If list.Visible AndAlso list.Enabled Then
                Dim listItems As WebControls.ListItemCollection = DeserializeJSON(list.Page.Request(list.UniqueID & "$Value"))
                If listItems.Count > 0 Then
                    strSelectedValue = listItems.Item(0).Value
                End If
            Else
                strSelectedValue = list.SelectedValue
            End If
            Return Not (strSelectedValue Is Nothing OrElse _
                    strSelectedValue = ANY_DEFAULT OrElse _
                    strSelectedValue = PLEASE_SELECT_DEFAULT)
        End Function

        ' Given a list box, tells whether a value is selected on it in the page request.
        Public Function IsValueSelectedPageRequest(ByVal list As ListBox) As Boolean
            Dim strSelectedValue As String = Nothing
            If list.Visible AndAlso list.Enabled Then
                strSelectedValue = list.Page.Request(list.UniqueID)
            Else
                strSelectedValue = list.SelectedValue
            End If
            Return Not (strSelectedValue Is Nothing OrElse _
                    strSelectedValue = ANY_DEFAULT OrElse _
                    strSelectedValue = PLEASE_SELECT_DEFAULT)
        End Function
        Public Function IsValueSelectedPageRequest(ByVal list As RadioButtonList) As Boolean
            Dim strSelectedValue As String = Nothing
            If list.Visible AndAlso list.Enabled Then
                strSelectedValue = list.Page.Request(list.UniqueID)
            Else
                strSelectedValue = list.SelectedValue
            End If
            Return Not (strSelectedValue Is Nothing OrElse _
                    strSelectedValue = ANY_DEFAULT OrElse _
                    strSelectedValue = PLEASE_SELECT_DEFAULT)
        End Function

        ' Given a text, tells whether a value is selected on it.
        Public Function IsValueSelected(ByVal text As TextBox) As Boolean
            Return Not (text.Text Is Nothing OrElse _
                    text.Text = "")
        End Function

        Public Function GetSelectedValue(ByVal text As TextBox, ByVal defaultValue As String) As String
            Dim selectedValue As String = Nothing

            If IsValueSelected(text) Then
                selectedValue = text.Text
            ElseIf Not (defaultValue Is Nothing OrElse defaultValue.Trim = "") Then
                selectedValue = defaultValue
            End If

            Return selectedValue
        End Function

        ' Return the default value if no value is selected on the comboBox.
        ' If a value is selected on the comboBox, then return that value.

        Public Function GetSelectedValue(ByVal list As ListBox, ByVal defaultValue As String) As String
            Dim selectedValue As String = Nothing

            If IsValueSelected(list) Then
                selectedValue = list.SelectedItem.Value
            ElseIf Not (defaultValue Is Nothing OrElse defaultValue.Trim = "") Then
                selectedValue = defaultValue
            End If

            Return selectedValue
        End Function

        Public Function GetSelectedValueList(ByVal list As ListBox, ByVal defaultValue As System.Collections.ArrayList) As System.Collections.ArrayList
            Dim selectedValueList As System.Collections.ArrayList = Nothing
            Dim selectedIndex As Integer

            If Not (list.GetSelectedIndices Is Nothing OrElse list.GetSelectedIndices.Length = 0) Then
                selectedValueList = New System.Collections.ArrayList
                For Each selectedIndex In list.GetSelectedIndices
                    If Not (list.Items(selectedIndex).Value.Equals(ANY_DEFAULT) OrElse list.Items(selectedIndex).Value.Equals(PLEASE_SELECT_DEFAULT)) Then
                        selectedValueList.Add(list.Items(selectedIndex).Value)
                    End If
                Next
            ElseIf Not (defaultValue Is Nothing OrElse defaultValue.Count = 0) Then
                selectedValueList = defaultValue
            End If

            Return selectedValueList
        End Function

        Public Function GetSelectedValueList(ByVal list As BaseClasses.Web.UI.WebControls.QuickSelector, ByVal defaultValue As System.Collections.ArrayList) As System.Collections.ArrayList
            Dim selectedValueList As System.Collections.ArrayList = Nothing

            If IsValueSelected(list) Then
                selectedValueList = New ArrayList
                For Each listItem As ListItem In list.Items
                    If Not (listItem.Value.Equals(ANY_DEFAULT) OrElse listItem.Value.Equals(PLEASE_SELECT_DEFAULT)) Then
                        selectedValueList.Add(listItem.Value)
                    End If
                Next
            ElseIf Not (defaultValue Is Nothing OrElse defaultValue.Count = 0) Then
                selectedValueList = defaultValue
            End If

            Return selectedValueList
        End Function

        ' Return the default value if no value is selected on the comboBox.
        ' If a value is selected on the comboBox, then return that value.

        Public Function GetSelectedValue(ByVal list As DropDownList, ByVal defaultValue As String) As String
            Dim selectedValue As String = Nothing

            If IsValueSelected(list) Then
                selectedValue = list.SelectedItem.Value
            ElseIf Not (defaultValue Is Nothing OrElse defaultValue.Trim = "") Then
                selectedValue = defaultValue
            End If

            Return selectedValue
        End Function

#End Region

        ''' <summary>
        ''' Given an instance of a drop down list, selects the given DisplayText to this comboxBox.
        ''' </summary>
        ''' <param name="list"></param>
        ''' <param name="value"></param>
        ''' <returns>true if the value is set; false otherwise.</returns>
        Public Function SetSelectedDisplayText(ByVal list As DropDownList, ByVal value As String) As Boolean
            Dim item As ListItem = list.Items.FindByText(value)

            If Not item Is Nothing Then
                item.Selected = True
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Given an instance of a list box, selects the given DisplayText to this listBox.
        ''' </summary>
        ''' <param name="list"></param>
        ''' <param name="value"></param>
        ''' <returns>true if the value is set; false otherwise.</returns>
        Public Function SetSelectedDisplayText(ByVal list As ListBox, ByVal value As String) As Boolean
            Dim item As ListItem = list.Items.FindByText(value)

            If Not item Is Nothing Then
                item.Selected = True
                Return True
            Else
                Return False
            End If
        End Function

        Public Function SetSelectedDisplayText(ByVal list As ListBox, ByVal value As System.Collections.ArrayList) As Boolean
            If Not value Is Nothing Then
                For Each s As String In value
                    Dim item As ListItem = list.Items.FindByText(s)
                    If Not item Is Nothing Then
                        item.Selected = True
                    End If
                Next
            End If
            Return True
        End Function

        ''' <summary>
        ''' Given an instance of a BaseClasses.Web.UI.WebControls.QuickSelector, selects the given DisplayText to this control.
        ''' </summary>
        ''' <param name="list"></param>
        ''' <param name="value"></param>
        ''' <returns>true if the value is set; false otherwise.</returns>
        Public Function SetSelectedDisplayText(ByVal list As BaseClasses.Web.UI.WebControls.QuickSelector, ByVal value As String) As Boolean
            If Not value Is Nothing Then
                For Each item As ListItem In list.Items
                    If item.Text = value Then
                        Return True
                    End If
                Next
            End If

            Return False
        End Function

        ''' <summary>
        ''' Given an instance of a Radio button list, selects the given value to this radio button list.
        ''' </summary>
        ''' <param name="list"></param>
        ''' <param name="value"></param>
        ''' <returns></returns>
        Public Function SetSelectedDisplayText(ByVal list As RadioButtonList, ByVal value As String) As Boolean
            Dim item As ListItem = list.Items.FindByText(value)

            If Not item Is Nothing Then
                item.Selected = True
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Given an instance of a radio button list, selects the given value to this radio button list.
        ''' </summary>
        ''' <param name="list"></param>
        ''' <param name="value"></param>
        ''' <returns></returns>
        Public Function SetSelectedValue(ByVal list As RadioButtonList, ByVal value As String) As Boolean
            Dim item As ListItem = list.Items.FindByValue(value)

            If Not item Is Nothing Then
                item.Selected = True
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Given an instance of a drop down list, selects the given value to this comboxBox.
        ''' </summary>
        ''' <param name="list"></param>
        ''' <param name="value"></param>
        ''' <returns>true if the value is set; false otherwise.</returns>
        Public Function SetSelectedValue(ByVal list As DropDownList, ByVal value As String) As Boolean
            Dim item As ListItem = list.Items.FindByValue(value)

            If Not item Is Nothing Then
                item.Selected = True
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Given an instance of a list box, selects the given value to this listbox.
        ''' </summary>
        ''' <param name="list"></param>
        ''' <param name="value"></param>
        ''' <returns>true if the value is set; false otherwise.</returns>
        Public Function SetSelectedValue(ByVal list As ListBox, ByVal value As String) As Boolean
            Dim item As ListItem = list.Items.FindByValue(value)

            If Not item Is Nothing Then
                item.Selected = True
                Return True
            Else
                Return False
            End If
        End Function

        Public Function SetSelectedValue(ByVal list As ListBox, ByVal value As System.Collections.ArrayList) As Boolean
            If Not value Is Nothing Then
                For Each s As String In value
                    Dim item As ListItem = list.Items.FindByValue(s)
                    If Not item Is Nothing Then
                        item.Selected = True
                    End If
                Next
            End If
            Return True
        End Function

        ''' <summary>
        ''' Given an instance of a BaseClasses.Web.UI.WebControls.QuickSelector, selects the given value to this control.
        ''' </summary>
        ''' <param name="list"></param>
        ''' <param name="value"></param>
        ''' <returns></returns>
        Public Function SetSelectedValue(ByVal list As BaseClasses.Web.UI.WebControls.QuickSelector, ByVal value As String) As Boolean
            If Not value Is Nothing Then

                For Each item As ListItem In list.Items
                    If item.Value = value Then
                        Return True
                    End If
                Next
            End If

            Return False
        End Function

#Region "ResetItem"

        ''' <summary>
        ''' Given a radio button list and a specific selected item, deselects all items in
        ''' the radio button list and selects the specified radio button item.
        ''' </summary>
        ''' <param name="list">the radio button list whose items are deselected.</param>
        ''' <param name="selectedItem">the item that is to be selected.</param>
        ''' <remarks>This function is needed because SetSelectedValue should not work if
        ''' no item matches the value. SetSelectedValue will return false in that case. This
        ''' function will add a radio button item for the given value if one did not exist.</remarks>
        Public Sub ResetSelectedItem(ByVal list As RadioButtonList, ByVal selectedItem As ListItem)
            ' deselect all.
            For Each _item As ListItem In list.Items
                _item.Selected = False
            Next _item

            ' add if needed
            If Not list.Items.Contains(selectedItem) Then
                list.Items.Add(selectedItem)
            End If

            ' and select the selected item.
            selectedItem.Selected = True
        End Sub

        ''' <summary>
        ''' Given a dropdown list and a specific selected item, deselects all items in
        ''' the dropdown list and selects the specified item.
        ''' </summary>
        ''' <param name="list">the dropdown list whose items are deselected.</param>
        ''' <param name="selectedItem">the item that is to be selected.</param>
        ''' <remarks>This function is needed because SetSelectedValue should not work if
        ''' no item matches the value. SetSelectedValue will return false in that case. This
        ''' function will add an item for the given value if one did not exist.</remarks>
        Public Sub ResetSelectedItem(ByVal list As DropDownList, ByVal selectedItem As ListItem)
            ' deselect all.
            For Each _item As ListItem In list.Items
                _item.Selected = False
            Next _item

            ' add if needed
            If Not list.Items.Contains(selectedItem) Then
                list.Items.Add(selectedItem)
            End If

            ' and select the selected item.
            selectedItem.Selected = True
        End Sub

        ''' <summary>
        ''' Given a list box and a specific selected item, deselects all items in
        ''' the list box and selects the specified item.
        ''' </summary>
        ''' <param name="list">the list box whose items are deselected.</param>
        ''' <param name="selectedItem">the item that is to be selected.</param>
        ''' <remarks>This function is needed because SetSelectedValue should not work if
        ''' no item matches the value. SetSelectedValue will return false in that case. This
        ''' function will add an item for the given value if one did not exist.</remarks>
        Public Sub ResetSelectedItem(ByVal list As ListBox, ByVal selectedItem As ListItem)
            ' deselect all.
            For Each _item As ListItem In list.Items
                _item.Selected = False
            Next _item

            ' add if needed
            If Not list.Items.Contains(selectedItem) Then
                list.Items.Add(selectedItem)
            End If

            ' and select the selected item.
            selectedItem.Selected = True
        End Sub

        ''' <summary>
        ''' Given a BaseClasses.Web.UI.WebControls.QuickSelector and a specific selected item, clears all items in
        ''' the control and adds the specified item.
        ''' </summary>
        ''' <param name="list">the BaseClasses.Web.UI.WebControls.QuickSelector whose items are cleared.</param>
        ''' <param name="selectedItem">the item that is to be selected.</param>
        ''' <remarks></remarks>
        Public Sub ResetSelectedItem(ByVal list As BaseClasses.Web.UI.WebControls.QuickSelector, ByVal selectedItem As ListItem)
            list.Items.Clear()
            list.Items.Add(selectedItem)
        End Sub

#End Region 'ResetItem

        Public Function GetSortListItem(ByVal listItems As ListItemCollection) As ListItem()
            Dim itemList As New SortedList(Of String, List(Of ListItem))
            For Each item As ListItem In listItems
                If itemList.ContainsKey(item.Text) Then
                    CType(itemList.Item(item.Text), List(Of ListItem)).Add(item)
                Else
                    itemList.Add(item.Text, New List(Of ListItem))
                    CType(itemList.Item(item.Text), List(Of ListItem)).Add(item)
                End If
            Next
            Dim returnList As New List(Of ListItem)
            For Each items As KeyValuePair(Of String, List(Of ListItem)) In itemList
                For Each item As ListItem In items.Value
                    returnList.Add(item)
                Next
            Next
            Return returnList.ToArray
        End Function

#Region "Populate Fields"

        ''' <summary>
        ''' Populates the radio button list with list of countries.
        ''' </summary>
        ''' <param name="list">the radio button list to populate.</param>
        ''' <remarks></remarks>
        Public Sub PopulateCountries(ByVal list As RadioButtonList)
            For Each _country As String In New BaseClasses.Data.Countries().GetCountryList()
                Dim li As ListItem = New ListItem(_country, _country)
                list.Items.Add(li)
            Next
        End Sub

        ''' <summary>
        ''' Populates the listbox with list of countries.
        ''' </summary>
        ''' <param name="list">the ListBox to populate.</param>
        ''' <remarks></remarks>
        Public Sub PopulateCountries(ByVal list As ListBox)
            For Each _country As String In New BaseClasses.Data.Countries().GetCountryList()
                Dim li As ListItem = New ListItem(_country, _country)
                list.Items.Add(li)
            Next
        End Sub

        ''' <summary>
        ''' Populates the comboBox with list of countries.
        ''' </summary>
        ''' <param name="list">the comboBox to populate.</param>
        ''' <remarks></remarks>
        Public Sub PopulateCountries(ByVal list As DropDownList)
            For Each _country As String In New BaseClasses.Data.Countries().GetCountryList()
                Dim li As ListItem = New ListItem(_country, _country)
                list.Items.Add(li)
            Next
        End Sub

        ''' <summary>
        ''' Populates the RadioButtonList with list of states.
        ''' </summary>
        ''' <param name="list">the RadioButtonList to populate.</param>
        ''' <remarks></remarks>
        Public Sub PopulateStates(ByVal list As RadioButtonList)
            For Each _state As String In New BaseClasses.Data.UsaStates().GetStateList(BaseClasses.Data.UsaStates.usstate_return_type.full_name)
                Dim li As ListItem = New ListItem(_state, _state)
                list.Items.Add(li)
            Next
        End Sub

        ''' <summary>
        ''' Populates the listbox with list of states.
        ''' </summary>
        ''' <param name="list">the listbox to populate.</param>
        ''' <remarks></remarks>
        Public Sub PopulateStates(ByVal list As ListBox)
            For Each _state As String In New BaseClasses.Data.UsaStates().GetStateList(BaseClasses.Data.UsaStates.usstate_return_type.full_name)
                Dim li As ListItem = New ListItem(_state, _state)
                list.Items.Add(li)
            Next
        End Sub

        ''' <summary>
        ''' Populates the comboBox with list of states.
        ''' </summary>
        ''' <param name="list">the comboBox to populate.</param>
        ''' <remarks></remarks>
        Public Sub PopulateStates(ByVal list As DropDownList)
            For Each _state As String In New BaseClasses.Data.UsaStates().GetStateList(BaseClasses.Data.UsaStates.usstate_return_type.full_name)
                Dim li As ListItem = New ListItem(_state, _state)
                list.Items.Add(li)
            Next
        End Sub


        ''' <summary>
        ''' Populates the radio button list with list of states formatted by the given string.
        ''' </summary>
        ''' <param name="list">the radio button list to populate.</param>
        ''' <param name="formatStr">format of state values</param>
        ''' <remarks></remarks>
        Public Sub PopulateStates(ByVal list As RadioButtonList, ByVal formatStr As String)
            ' if format string is provided, use it
            Dim returnType As BaseClasses.Data.UsaStates.usstate_return_type

            Select Case formatStr
                Case "s"
                    returnType = BaseClasses.Data.UsaStates.usstate_return_type.abbreviation
                Case Else
                    returnType = BaseClasses.Data.UsaStates.usstate_return_type.full_name
            End Select

            For Each _state As String In New BaseClasses.Data.UsaStates().GetStateList(returnType)
                Dim li As ListItem = New ListItem(_state, _state)
                list.Items.Add(li)
            Next
        End Sub

        ''' <summary>
        ''' Populates the listbox with list of states formatted by the given string.
        ''' </summary>
        ''' <param name="list">the listbox to populate.</param>
        ''' <param name="formatStr">format of state values</param>
        ''' <remarks></remarks>
        Public Sub PopulateStates(ByVal list As ListBox, ByVal formatStr As String)
            ' if format string is provided, use it
            Dim returnType As BaseClasses.Data.UsaStates.usstate_return_type

            Select Case formatStr
                Case "s"
                    returnType = BaseClasses.Data.UsaStates.usstate_return_type.abbreviation
                Case Else
                    returnType = BaseClasses.Data.UsaStates.usstate_return_type.full_name
            End Select

            For Each _state As String In New BaseClasses.Data.UsaStates().GetStateList(returnType)
                Dim li As ListItem = New ListItem(_state, _state)
                list.Items.Add(li)
            Next
        End Sub

        ''' <summary>
        ''' Populates the comboBox with list of states formatted by the given string.
        ''' </summary>
        ''' <param name="list">the comboBox to populate.</param>
        ''' <param name="formatStr">format of state values</param>
        ''' <remarks></remarks>
        Public Sub PopulateStates(ByVal list As DropDownList, ByVal formatStr As String)
            ' if format string is provided, use it
            Dim returnType As BaseClasses.Data.UsaStates.usstate_return_type

            Select Case formatStr
                Case "s"
                    returnType = BaseClasses.Data.UsaStates.usstate_return_type.abbreviation
                Case Else
                    returnType = BaseClasses.Data.UsaStates.usstate_return_type.full_name
            End Select

            For Each _state As String In New BaseClasses.Data.UsaStates().GetStateList(returnType)
                Dim li As ListItem = New ListItem(_state, _state)
                list.Items.Add(li)
            Next
        End Sub

#End Region
#Region "Populate permitted values"

        ''' <summary>
        ''' Populates the RadioButtonList with list of permitted values.
        ''' </summary>
        ''' <param name="list">the RadioButtonList to populate.</param>
        ''' <param name="permittedValues">the list of values, separated by commas.</param>
        ''' <remarks></remarks>
        Public Sub PopulatePermittedValues(ByVal list As RadioButtonList, ByVal permittedValues As String)
            For Each _state As String In ParsePermittedValues(permittedValues)
                Dim li As ListItem = New ListItem(_state, _state)
                list.Items.Add(li)
            Next
        End Sub

        ''' <summary>
        ''' Populates the listbox with list of permitted values.
        ''' </summary>
        ''' <param name="list">the listbox to populate.</param>
        ''' <param name="permittedValues">the list of values, separated by commas.</param>
        ''' <remarks></remarks>
        Public Sub PopulatePermittedValues(ByVal list As ListBox, ByVal permittedValues As String)
            For Each _state As String In ParsePermittedValues(permittedValues)
                Dim li As ListItem = New ListItem(_state, _state)
                list.Items.Add(li)
            Next
        End Sub

        ''' <summary>
        ''' Populates the comboBox with list of permitted values.
        ''' </summary>
        ''' <param name="list">the comboBox to populate.</param>
        ''' <param name="permittedValues">the list of values, separated by commas.</param>
        ''' <remarks></remarks>
        Public Sub PopulatePermittedValues(ByVal list As DropDownList, ByVal permittedValues As String)
            For Each _state As String In ParsePermittedValues(permittedValues)
                Dim li As ListItem = New ListItem(_state, _state)
                list.Items.Add(li)
            Next
        End Sub

        ''' <summary>
        ''' Parses given permitted values string into list of permitted values.
        ''' </summary>
        ''' <param name="permittedValues">the list of values, separated by commas. Single quotes are removed from the values.</param>
        ''' <remarks></remarks>
        Private Function ParsePermittedValues(ByVal permittedValues As String) As ArrayList
            Dim returnList As New ArrayList
            If IsNothing(permittedValues) OrElse permittedValues.Trim.Length = 0 Then
                Return returnList
            End If

            Dim values() As String = Split(permittedValues, ",")

            For Each v As String In values
                returnList.Add(v.Replace("'", ""))
            Next
            Return returnList
        End Function
#End Region 'Populate permitted values

        ''' <summary>
        ''' Get the file content of the given stream.
        ''' </summary>
        ''' <param name="f">a stream with file content</param>
        ''' <returns>the file content in a string format (hex)</returns>
        ''' <remarks></remarks>
        Public Function GetFileContent(ByVal f As System.Web.HttpPostedFile) As String
            If f Is Nothing Then
                Throw New ArgumentNullException("f")
            End If

            Dim s As String ' contains the file content
            If f.ContentType.StartsWith("text/", StringComparison.InvariantCulture) Then
                s = GetFileContentAsString(f)
            Else
                Dim b As Byte() = GetFileContentAsBytes(f)
                s = Data.BinaryColumn.ToHexString(b)
            End If

            Return s
        End Function
        ''' <summary>
        ''' Get the file content of the given stream.
        ''' </summary>
        ''' <param name="f">a stream with file content</param>
        ''' <returns>the file content in a byte array.</returns>
        ''' <remarks></remarks>
        Public Function GetFileContentAsBytes(ByVal f As System.Web.HttpPostedFile) As Byte()
            If f Is Nothing Then
                Throw New ArgumentNullException("f")
            End If

            Dim file As Byte() = New Byte(f.ContentLength - 1) {}
            Dim s As Stream = f.InputStream
            s.Read(file, 0, file.Length)
            Return file
        End Function

        ''' <summary>
        ''' Get the file content of the given stream.
        ''' </summary>
        ''' <param name="f">a stream with file content</param>
        ''' <returns>the file content as a string.</returns>
        Public Function GetFileContentAsString(ByVal f As System.Web.HttpPostedFile) As String
            If f Is Nothing Then
                Throw New ArgumentNullException("f")
            End If

            Dim bytes As Byte() = New Byte(f.ContentLength) {}
            Dim s As Stream = f.InputStream
            Dim streamReader As StreamReader = New StreamReader(s)
            Dim file As String = streamReader.ReadToEnd()
            Return file
        End Function
#Region "caching related"
        ''' <summary>
        ''' Gets all the keys in the given cache that start with the given prefix.
        ''' </summary>
        ''' <param name="cache">the cache collection containing all the items</param>
        ''' <param name="keyPrefix">the key that starts with given prefix</param>
        ''' <param name="bIgnoreCase">true is to be searching is case insensitive; false otherwise.</param>
        ''' <returns>an arraylist containing keys that start with the given prefix</returns>
        ''' <remarks></remarks>
        Public Function GetKeysByKeyPrefix(ByVal cache As Caching.Cache, ByVal keyPrefix As String, ByVal bIgnoreCase As Boolean) As ArrayList
            If IsNothing(cache) Then
                Throw New ArgumentNullException("cache")
            End If
            Dim returnVal As New ArrayList
            Dim cacheEnum As System.Collections.IDictionaryEnumerator = cache.GetEnumerator

            While cacheEnum.MoveNext
                Dim key As String = CType(cacheEnum.Key, String)
                If StringUtils.InvariantStartsWith(key, keyPrefix, bIgnoreCase) Then
                    returnVal.Add(key)
                End If
            End While
            Return returnVal
        End Function


        ''' <summary>
        ''' Remove items by key from cache.
        ''' </summary>
        ''' <param name="cache">the cache collection containing all the stuff</param>
        ''' <param name="keys">the list of keys to remove</param>
        ''' <remarks></remarks>
        Public Sub RemoveItems(ByVal cache As Caching.Cache, ByVal keys As System.Collections.IList)
            If IsNothing(cache) Then
                Throw New ArgumentNullException("cache")
            End If
            If IsNothing(keys) Then
                Return
            End If
            For Each key As String In keys
                cache.Remove(key)
            Next
        End Sub

        ''' <summary>
        ''' Removes all cached items that have the given key prefix.
        ''' </summary>
        ''' <param name="cache"></param>
        ''' <param name="keyPrefix"></param>
        ''' <param name="bIgnoreCase"></param>
        Public Sub RemoveItemsByKeyPrefix(ByVal cache As Caching.Cache, ByVal keyPrefix As String, ByVal bIgnoreCase As Boolean)
            Dim al As ArrayList = GetKeysByKeyPrefix(cache, keyPrefix, bIgnoreCase)
            RemoveItems(cache, al)
        End Sub
#End Region

        ' Just like VB's IIf except that this stuff is typesafe: both the trueparts and the false part
        ' have to of the same type.

#Region "IIff"

        ' CLS compatible versions of iff

        Public Function IIff(ByVal b As Boolean, ByVal truePart As Object, ByVal falsePart As Object) As Object
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function

        Public Function IIff(ByVal b As Boolean, ByVal truePart As ArrayList, ByVal falsePart As ArrayList) As ArrayList
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart As Control, ByVal falsePart As Control) As Control
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function

        ' Array versions of iff

        Public Function IIff(ByVal b As Boolean, ByVal truePart As Array, ByVal falsePart As Array) As Array
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart() As Object, ByVal falsePart() As Object) As Object()
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart() As Boolean, ByVal falsePart() As Boolean) As Boolean()
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart() As Byte, ByVal falsePart() As Byte) As Byte()
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart() As Char, ByVal falsePart() As Char) As Char()
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart() As DateTime, ByVal falsePart() As DateTime) As DateTime()
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart() As Decimal, ByVal falsePart() As Decimal) As Decimal()
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart() As Double, ByVal falsePart() As Double) As Double()
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart() As Short, ByVal falsePart() As Short) As Short()
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart() As Integer, ByVal falsePart() As Integer) As Integer()
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart() As Long, ByVal falsePart() As Long) As Long()
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function

        <CLSCompliant(False)> _
        Public Function IIff(ByVal b As Boolean, ByVal truePart() As SByte, ByVal falsePart() As SByte) As SByte()
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart() As Single, ByVal falsePart() As Single) As Single()
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart() As String, ByVal falsePart() As String) As String()
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart() As TimeSpan, ByVal falsePart() As TimeSpan) As TimeSpan()
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function

        <CLSCompliant(False)> _
        Public Function IIff(ByVal b As Boolean, ByVal truePart() As UInt16, ByVal falsePart() As UInt16) As UInt16()
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function

        <CLSCompliant(False)> _
        Public Function IIff(ByVal b As Boolean, ByVal truePart() As UInt32, ByVal falsePart() As UInt32) As UInt32()
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function

        <CLSCompliant(False)> _
        Public Function IIff(ByVal b As Boolean, ByVal truePart() As UInt64, ByVal falsePart() As UInt64) As UInt64()
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function

        ' Scalar versions of iff

        Public Function IIff(ByVal b As Boolean, ByVal truePart As Boolean, ByVal falsePart As Boolean) As Boolean
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart As Byte, ByVal falsePart As Byte) As Byte
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart As Char, ByVal falsePart As Char) As Char
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart As DateTime, ByVal falsePart As DateTime) As DateTime
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart As Decimal, ByVal falsePart As Decimal) As Decimal
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart As Double, ByVal falsePart As Double) As Double
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart As Short, ByVal falsePart As Short) As Short
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart As Integer, ByVal falsePart As Integer) As Integer
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart As Long, ByVal falsePart As Long) As Long
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function

        <CLSCompliant(False)> _
        Public Function IIff(ByVal b As Boolean, ByVal truePart As SByte, ByVal falsePart As SByte) As SByte
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart As Single, ByVal falsePart As Single) As Single
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart As String, ByVal falsePart As String) As String
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart As TimeSpan, ByVal falsePart As TimeSpan) As TimeSpan
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function

        <CLSCompliant(False)> _
        Public Function IIff(ByVal b As Boolean, ByVal truePart As UInt16, ByVal falsePart As UInt16) As UInt16
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function

        <CLSCompliant(False)> _
        Public Function IIff(ByVal b As Boolean, ByVal truePart As UInt32, ByVal falsePart As UInt32) As UInt32
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function

        <CLSCompliant(False)> _
        Public Function IIff(ByVal b As Boolean, ByVal truePart As UInt64, ByVal falsePart As UInt64) As UInt64
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        ' SqlTypes

        Public Function IIff(ByVal b As Boolean, ByVal truePart As System.Data.SqlTypes.SqlBinary, ByVal falsePart As System.Data.SqlTypes.SqlBinary) As System.Data.SqlTypes.SqlBinary
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function

        Public Function IIff(ByVal b As Boolean, ByVal truePart As System.Data.SqlTypes.SqlBoolean, ByVal falsePart As System.Data.SqlTypes.SqlBoolean) As System.Data.SqlTypes.SqlBoolean
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart As System.Data.SqlTypes.SqlByte, ByVal falsePart As System.Data.SqlTypes.SqlByte) As System.Data.SqlTypes.SqlByte
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart As System.Data.SqlTypes.SqlDateTime, ByVal falsePart As System.Data.SqlTypes.SqlDateTime) As System.Data.SqlTypes.SqlDateTime
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart As System.Data.SqlTypes.SqlDecimal, ByVal falsePart As System.Data.SqlTypes.SqlDecimal) As System.Data.SqlTypes.SqlDecimal
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart As System.Data.SqlTypes.SqlDouble, ByVal falsePart As System.Data.SqlTypes.SqlDouble) As System.Data.SqlTypes.SqlDouble
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart As System.Data.SqlTypes.SqlGuid, ByVal falsePart As System.Data.SqlTypes.SqlGuid) As System.Data.SqlTypes.SqlGuid
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart As System.Data.SqlTypes.SqlInt16, ByVal falsePart As System.Data.SqlTypes.SqlInt16) As System.Data.SqlTypes.SqlInt16
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart As System.Data.SqlTypes.SqlInt32, ByVal falsePart As System.Data.SqlTypes.SqlInt32) As System.Data.SqlTypes.SqlInt32
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function


        Public Function IIff(ByVal b As Boolean, ByVal truePart As System.Data.SqlTypes.SqlInt64, ByVal falsePart As System.Data.SqlTypes.SqlInt64) As System.Data.SqlTypes.SqlInt64
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function

        Public Function IIff(ByVal b As Boolean, ByVal truePart As System.Data.SqlTypes.SqlMoney, ByVal falsePart As System.Data.SqlTypes.SqlMoney) As System.Data.SqlTypes.SqlMoney
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function

        Public Function IIff(ByVal b As Boolean, ByVal truePart As System.Data.SqlTypes.SqlSingle, ByVal falsePart As System.Data.SqlTypes.SqlSingle) As System.Data.SqlTypes.SqlSingle
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function

        Public Function IIff(ByVal b As Boolean, ByVal truePart As System.Data.SqlTypes.SqlString, ByVal falsePart As System.Data.SqlTypes.SqlString) As System.Data.SqlTypes.SqlString
            If b Then
                Return truePart
            Else
                Return falsePart
            End If
        End Function
#End Region 'IIff
#Region "Type conversion"

        Public Function Max(ByVal val1 As DateTime, ByVal val2 As DateTime) As DateTime
            If val1 > val2 Then
                Return val1
            Else
                Return val2
            End If
        End Function

        Public Function Min(ByVal val1 As DateTime, ByVal val2 As DateTime) As DateTime
            If val1 < val2 Then
                Return val1
            Else
                Return val2
            End If
        End Function

        Public Function ToInt64(ByVal o As System.Data.SqlTypes.SqlInt64) As Int64
            If Not IsNothing(o) AndAlso Not o.IsNull Then
                Return CType(o, Int64)
            Else
                Throw New ArgumentNullException
            End If
        End Function

        Public Function ToSqlInt64(ByVal o As String) As System.Data.SqlTypes.SqlInt64
            If Not IsNothing(o) AndAlso o <> "" Then
                Return New System.Data.SqlTypes.SqlInt64(CType(o, Int64))
            Else
                Return System.Data.SqlTypes.SqlInt64.Null
            End If
        End Function

        Public Function ToDecimal(ByVal o As System.Data.SqlTypes.SqlDecimal) As Decimal
            If Not IsNothing(o) AndAlso Not o.IsNull Then
                Return CType(o, Decimal)
            Else
                Throw New ArgumentNullException
            End If
        End Function


        ''' <summary>
        ''' Converts decimal to SqlDecimal. Values passed in are converted into the
        ''' given precision and scale. and validated.
        ''' The return value returned is of the same scale and precision as 
        ''' specified. If passed in value could not be represented in given precision
        ''' and scale, throws an exception.
        ''' No round off or truncation occurs.
        ''' </summary>
        ''' <param name="o">decimal number.</param>
        ''' <param name="precision">number of significant digits (includes digits on left and right of the decimal point)</param>
        ''' <param name="scale">number of digits on the right of the decimal point</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ToSqlDecimal(ByVal o As Decimal, ByVal precision As Short, ByVal scale As Short) As System.Data.SqlTypes.SqlDecimal

            Dim exceptionThrownAlready As Boolean = False

            If Not (o = Decimal.Round(o, scale)) Then
                ' value cannot be converted without round/truncation
                Throw New ArgumentOutOfRangeException("o", o, "value cannot be converted without loss of data")
            End If

            Dim sd As System.Data.SqlTypes.SqlDecimal
            Dim modifiedSd As System.Data.SqlTypes.SqlDecimal
            Dim sqlTruncateException As System.Data.SqlTypes.SqlTruncateException

            exceptionThrownAlready = False
            Try
                sd = Decimal.Round(o, scale)
                modifiedSd = System.Data.SqlTypes.SqlDecimal.ConvertToPrecScale(sd, precision, scale)

            Catch e As System.Data.SqlTypes.SqlTruncateException
                exceptionThrownAlready = True
                sqlTruncateException = e
            End Try

            If exceptionThrownAlready OrElse Not CType(System.Data.SqlTypes.SqlDecimal.Equals(sd, modifiedSd), System.Data.SqlTypes.SqlBoolean).IsTrue Then
                Throw New ArgumentOutOfRangeException("o", o, "value cannot be converted without loss of data")
            End If

            Return modifiedSd
        End Function

        Public Function ToSqlDecimal(ByVal o As String, ByVal precision As Short, ByVal scale As Short) As System.Data.SqlTypes.SqlDecimal
            If Not IsNothing(o) AndAlso o <> "" Then
                Return ToSqlDecimal(CType(o, Decimal), precision, scale)
            Else
                Return System.Data.SqlTypes.SqlDecimal.Null
            End If

        End Function

        Public Function ToSqlDouble(ByVal o As String) As System.Data.SqlTypes.SqlDouble
            If Not IsNothing(o) AndAlso o <> "" Then
                Try
                    Return System.Data.SqlTypes.SqlDouble.Parse(o)
                Catch
                    Throw (New ArgumentOutOfRangeException("o", o, Nothing))
                End Try
            Else
                Return System.Data.SqlTypes.SqlDouble.Null
            End If
        End Function

        Public Function ToDateTime(ByVal o As System.Data.SqlTypes.SqlDateTime) As DateTime
            If Not IsNothing(o) AndAlso Not o.IsNull Then
                Return CType(o, DateTime)
            Else
                Throw New ArgumentNullException
            End If
        End Function

        Public Function ToSqlDateTime(ByVal o As DateTime) As System.Data.SqlTypes.SqlDateTime
            If DateTime.Equals(o, DateTime.MinValue) Then
                Return System.Data.SqlTypes.SqlDateTime.Null
            Else
                Return New System.Data.SqlTypes.SqlDateTime(o)
            End If
        End Function

        Public Function ToSqlDateTime(ByVal o As String) As System.Data.SqlTypes.SqlDateTime
            If Not IsNothing(o) AndAlso o <> "" Then
                Return ToSqlDateTime(CType(o, DateTime))
            Else
                Return System.Data.SqlTypes.SqlDateTime.Null
            End If
        End Function
#End Region



#Region "Dot NET system utils"
        Public Sub SetProcessWorkingSetSizes(ByVal minSize As Integer, ByVal maxSize As Integer)
            Dim proc As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess()
            proc.MaxWorkingSet = New System.IntPtr(maxSize)
            proc.MinWorkingSet = New System.IntPtr(minSize)
        End Sub

        Public Sub ReduceProcessPhysicalMemoryUsage(ByVal desiredSize As Integer)
            Dim proc As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess()

            Dim max As New System.IntPtr(desiredSize)
            Dim mid As New System.IntPtr(proc.PeakWorkingSet64)
            Dim min As System.IntPtr = proc.MinWorkingSet

            ' this sets the physical memory limit to the value 'max'
            proc.MaxWorkingSet = max
            ' vital to flush out excess pages to pagefile
            proc.MaxWorkingSet = mid
            proc.MinWorkingSet = min
        End Sub

#End Region

        ''' <summary>
        ''' Invokes the delegates in given invocation list.
        ''' </summary>
        ''' <param name="del">the multicast delegate that needs to be invoked.</param>
        ''' <param name="invocationArguments">arguments for this invocation.</param>
        ''' <returns>the final result value of calling the last delegate on the list.</returns>
        ''' <remarks>Use this method among delegate assignment where more than one target object 
        ''' is activated by an invocation. Because a single call returns only one value, 
        ''' reading the return value from an invocation list means that some of the return values are lost. 
        ''' If you want to obtain their values, you have to traverse the list manually.
        ''' We invoke each delegate in the invocation list 
        ''' ourselves and retain only the last return value. 
        ''' </remarks>
        Friend Function InvokeDelegateInvocationList(ByVal del As [Delegate], ByVal ParamArray invocationArguments() As Object) As Object
            If del Is Nothing Then
                Return Nothing
            End If

            Dim returnVal As Object = Nothing

            For Each d As [Delegate] In del.GetInvocationList()
                returnVal = d.DynamicInvoke(invocationArguments)
            Next d

            Return returnVal
        End Function

        ''' <summary>
        ''' Invokes the delegates in invocation list until one of the delegates cancels
        ''' the event
        ''' </summary>
        ''' <param name="del"></param>
        ''' <param name="e"></param>
        ''' <param name="invocationArguments"></param>
        ''' <returns>the final result value of calling the last delegate on the list
        ''' that did not cancel the event.</returns>
        ''' <remarks></remarks>
        Friend Function InvokeCancellableDelegateInvocationList(ByVal del As [Delegate], ByVal e As CancelEventArgs, ByVal ParamArray invocationArguments() As Object) As Object
            If del Is Nothing Then
                Return Nothing
            End If
            If e Is Nothing Then
                Throw New ArgumentNullException("e")
            End If

            Dim returnVal As Object = Nothing

            If Not e.Cancel Then
                For Each d As [Delegate] In del.GetInvocationList()
                    If e.Cancel Then
                        Exit For
                    End If
                    returnVal = d.DynamicInvoke(invocationArguments)
                Next d
            End If

            Return returnVal
        End Function

        Private serializer As JavaScriptSerializer

        Public Function DeserializeJSON(ByVal str As String) As ListItemCollection
            If str = "" Then
                Return New ListItemCollection
            End If
            If serializer Is Nothing Then
                Dim newSerializer As New JavaScriptSerializer
                newSerializer.RegisterConverters(New JavaScriptConverter() {New ListItemCollectionConverter})
                Volatile.Write(serializer, newSerializer)
            End If
            Return serializer.Deserialize(Of ListItemCollection)(str)
        End Function

        Public Function SerializeJSON(ByVal items As ListItemCollection) As String
            If serializer Is Nothing Then
                Dim newSerializer As New JavaScriptSerializer
                newSerializer.RegisterConverters(New JavaScriptConverter() {New ListItemCollectionConverter})
                Volatile.Write(serializer, newSerializer)
            End If
            If items Is Nothing Then
                Return serializer.Serialize(New ListItemCollection)
            End If
            Return serializer.Serialize(items)
        End Function

        ''' <summary>
        ''' Serialize given object into byte array.
        ''' Top level object must be serializable.
        ''' </summary>
        ''' <param name="obj">object to be serialized, must be serializable object.</param>
        ''' <returns>byte array with serialized object.</returns>
        ''' <remarks></remarks>
        Public Function SerializeObject(ByVal obj As Object) As Byte()
            Dim memStream As MemoryStream = New MemoryStream()
            Dim binaryFormatter As BinaryFormatter = New BinaryFormatter()

            binaryFormatter.Serialize(memStream, obj)

            Return memStream.ToArray()
        End Function

        Public Function IsNull(ByVal obj As Object) As Boolean
            Return IsNothing(obj)
        End Function

        ''' <summary>
        ''' Deserialize given byte array into original serializable object.
        ''' </summary>
        ''' <param name="bytes">byte array with serialized object.</param>
        ''' <returns>deserialized object.</returns>
        ''' <remarks></remarks>
        Public Function DeserializeObject(ByVal bytes() As Byte) As Object
            Dim memStream As MemoryStream = New MemoryStream(bytes)
            Dim binaryFormatter As BinaryFormatter = New BinaryFormatter()

            Return binaryFormatter.Deserialize(memStream)
        End Function

        ''' <summary>
        ''' Clone the given object. The object itself should be 
        ''' serializable object.
        ''' </summary>
        ''' <param name="obj">object to be cloned.</param>
        ''' <returns>cloned object.</returns>
        ''' <remarks></remarks>
        Public Function CloneObject(ByVal obj As Object) As Object
            If IsNothing(obj) Then
                Return Nothing
            End If
            Return DeserializeObject(SerializeObject(obj))
        End Function

        Public Function GetValueFromResourceFile(ByVal ResourceKey As String, Optional ByVal appName As String = Nothing) As String
            Dim returnString As String = ""

            Try
                Dim objRes As Object = System.Web.HttpContext.GetGlobalResourceObject("BaseClasses", ResourceKey)
                If Not (objRes Is Nothing) AndAlso objRes.GetType() Is GetType(String) Then
                    returnString = System.Convert.ToString(objRes)
                End If

            Catch ex As Exception
                returnString = ""
            End Try

            Return returnString
        End Function

#Region "Logging utility methods"

        ' Event log diagnostics utility functions

        Private _eventLogSource As String = "Application"

        ''' <summary>
        ''' Get EventLog object for given log name.
        ''' </summary>
        ''' <param name="logName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetEventLog(ByVal logName As String) As System.Diagnostics.EventLog
            Try
                Dim aspNetSourceName As String = "ASP.NET 1.0.3705.288"
                Dim aspNetLogName As String = System.Diagnostics.EventLog.LogNameFromSourceName(aspNetSourceName, "") 'MachineName

                Dim winLog As New System.Diagnostics.EventLog(aspNetLogName, ".", aspNetSourceName)

                Return winLog

            Catch ex As Exception
                Try
                    Dim msg As String = "Unable to create EventLog object (" & logName & ")." & ControlChars.NewLine & ex.ToString()

                    ' add to windows log ...
                    Dim winLog As New System.Diagnostics.EventLog()
                    winLog.Source = "Platform"
                    winLog.WriteEntry(msg, System.Diagnostics.EventLogEntryType.Error)

                Finally
                    Throw ex
                End Try
            End Try

        End Function

        ''' <summary>
        ''' If you want to change your log source from default "Application",
        ''' the very first call to LogApplicationEvemt should be ApplicationEventLog.InitializeEventLogging(yourLogSourceName).
        ''' Without that, you will get "Access is denied" exception, because
        ''' default asp.net account doesnt have permissions to add new source to event logs.
        ''' Instead, add your own source to event log with Local Computer/Administrator account,
        ''' or modify ASP.NET account permissions so it can add to event log.
        ''' </summary>
        ''' <param name="logSource"></param>
        ''' <remarks></remarks>
        Public Sub InitializeEventLogging(ByVal logSource As String)
            If logSource <> "" Then
                _eventLogSource = logSource
                If Not EventLog.SourceExists(logSource) Then
                    Dim objSourceData As New EventSourceCreationData(logSource, "")
                    EventLog.CreateEventSource(objSourceData)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Get EventLog object for Application (custom) log.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetApplicationEventLog() As System.Diagnostics.EventLog
            Dim eventLog As New System.Diagnostics.EventLog("", ".", _eventLogSource)

            Return eventLog
        End Function


        ''' <summary>
        ''' Write message to Application (custom) event log with given severity type.
        ''' If forceLogFlg is true, event will be written even if LogEvents in web.config is false.
        ''' </summary>
        ''' <param name="message"></param>
        ''' <param name="type"></param>
        ''' <param name="forceLogFlg"></param>
        ''' <remarks></remarks>
        Public Sub LogApplicationEvent(ByVal message As String, ByVal type As EventLogEntryType, Optional ByVal forceLogFlg As Boolean = False)
            If Not BaseClasses.Configuration.ApplicationSettings.Current.LogEvents.Equals("true", StringComparison.InvariantCultureIgnoreCase) AndAlso Not forceLogFlg Then
                Return
            End If

            Try
                Dim appName As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name
                Dim appVersion As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()

                Dim eventText As String = message & ControlChars.NewLine & appName & ", version " & appVersion

                ' add to application event log ... 
                Dim eventLog As System.Diagnostics.EventLog = GetApplicationEventLog()
                If _eventLogSource = "Application" Then
                    eventText = ControlChars.NewLine & ControlChars.NewLine & eventText
                End If
                Try
                    eventLog.WriteEntry(eventText, type)
                Finally
                    eventLog.Dispose()
                End Try

            Catch ex As Exception
                ' Exception logging cannot throw an exception
            End Try

        End Sub

#End Region 'Logging utility methods

        ''' <summary>
        ''' Return control separator for web controls 
        ''' (generally "$" without any indexes or " (0)" if indexes are used).
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetControlNameSeparator() As String
            Return "$"
        End Function

        Public Function GetControlPrefixInUserControl() As String
            Return "_"
        End Function

#Region "Binary data utility methods"

        ''' <summary>
        ''' Sends field data out for specified record.
        ''' Called on download click.
        ''' </summary>
        ''' <param name="response"></param>
        ''' <param name="r"></param>
        ''' <param name="f"></param>
        ''' <param name="fileName"></param>
        ''' <param name="offset"></param>
        ''' <remarks></remarks>
        Public Function ExportFieldData(ByVal response As System.Web.HttpResponse, ByVal r As IRecord, ByVal f As BaseClasses.Data.BaseColumn, ByVal fileName As String, ByVal offset As Integer) As Boolean
            Dim binaryData As Byte()
            Dim fieldData As BaseClasses.Data.ColumnValue = GetData(r, f)


            ' get array of byte from data

            binaryData = GetBinaryData(f, fieldData)

            ' default value for filename.
            fileName = GetFileNameWithExtension(f, binaryData, fileName)

            If binaryData Is Nothing OrElse binaryData.Length = 0 Then
                ' nothing to download.
                Return False
            End If

            ' send to client
            SendToWriteResponse(response, binaryData, fileName, f, fieldData, offset)

            Return True
        End Function

        Public Function GetImageMemoryStream(ByVal sTable As String, ByVal sRecord As String, ByVal sField As String, ByVal imgPercent As Double, ByVal imgHeight As Int32, ByVal imgWidth As Int32) As MemoryStream

            Dim memStream As MemoryStream = New MemoryStream()

            Try
                Dim binaryData As Byte()
                Dim tmpTable As PrimaryKeyTable = DirectCast(BaseTable.CreateInstance(sTable), PrimaryKeyTable)
                Dim colColumn As BaseColumn = tmpTable.TableDefinition.ColumnList.GetByAnyName(sField)
                Dim record As IRecord = tmpTable.GetRecordData(sRecord, False)
                Dim colData As ColumnValue = GetData(record, colColumn)
                binaryData = GetBinaryData(colColumn, colData)

                If imgPercent <> 0 Or Not (imgHeight = 0 Or imgWidth = 0) Then
                    binaryData = GetThumbnailSizeImage(binaryData, imgPercent, imgHeight, imgWidth)
                End If

                memStream.Write(binaryData, 0, binaryData.Length)
            Catch
            End Try

            Return memStream
        End Function

        Public Function GetThumbnailSizeImage(ByVal binaryData() As Byte, ByVal imgPercent As Double, ByVal imgHeight As Int32, ByVal imgWidth As Int32) As Byte()

            Dim imgOut() As Byte = Nothing
            Try
                Using bmStream As MemoryStream = New MemoryStream(binaryData)
                Using bmImg As System.Drawing.Image = System.Drawing.Image.FromStream(bmStream)
                Dim intHeight As Integer = bmImg.Height
                Dim intwidth As Integer = bmImg.Width

                Dim thImgHeight As Int32
                Dim thImgWidth As Int32
                Dim percent As Double
                Using thStream As MemoryStream = New MemoryStream
                If intwidth < 20 And intHeight < 20 Then
                    bmImg.Save(thStream, System.Drawing.Imaging.ImageFormat.Jpeg)
                    Dim imgtemp(CInt(thStream.Length)) As Byte
                    imgtemp = thStream.ToArray
                    Return imgtemp
                End If
                percent = imgPercent

                If imgPercent <= 1 Then
                    percent = imgPercent * 100
                End If
                percent = percent / 100
                thImgHeight = CInt(percent * intHeight)
                thImgWidth = CInt(percent * intwidth)

                Dim Thumb As System.Drawing.Image

                If imgPercent = 0 Then
                    Thumb = bmImg.GetThumbnailImage(imgWidth, imgHeight, Nothing, IntPtr.Zero)
                Else
                    Thumb = bmImg.GetThumbnailImage(thImgWidth, thImgHeight, Nothing, IntPtr.Zero)
                End If
                Thumb.Save(thStream, System.Drawing.Imaging.ImageFormat.Jpeg)
                ReDim imgOut(CInt(thStream.Length))
                imgOut = thStream.ToArray
                Thumb.Dispose()
                End Using
                End Using
                End Using

            Catch ex As Exception
            End Try

            Return imgOut
        End Function

        ''' <summary>
        ''' Gets column value for specified record.
        ''' </summary>
        ''' <param name="r"></param>
        ''' <param name="f"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetData(ByVal r As IRecord, ByVal f As BaseClasses.Data.BaseColumn) As BaseClasses.Data.ColumnValue
            If Not f.IsColumnValueTypeBinary Then
                Return Nothing
            End If
            Return r.GetValue(f)
        End Function

        ''' <summary>
        ''' Get byte array from data value.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetBinaryData(ByVal f As BaseClasses.Data.BaseColumn, ByVal fieldData As BaseClasses.Data.ColumnValue) As Byte()
            If Not f.IsColumnValueTypeBinary Then
                Return Nothing
            End If

            Dim binaryData As Byte() = Nothing
            Dim bInBinary As Boolean

            ' if convert data to binary is possible
            bInBinary = f.IsColumnValueTypeBinary
            If bInBinary Then
                ' if ok to download the file, convert it from hex to byte array
                binaryData = f.ConvertToBinary(fieldData)
            End If

            Return binaryData
        End Function


        ''' <summary>
        ''' Builds file name with extension based on given column name or binary data.
        ''' </summary>
        ''' <param name="f"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetFileNameWithExtension(ByVal f As BaseClasses.Data.BaseColumn, ByVal binaryData As Byte(), ByVal fileName As String) As String
            Dim bInBinary As Boolean

            ' if convert data to binary is possible
            bInBinary = f.IsColumnValueTypeBinary
            Dim ext As String = ""
            If Len(Trim(fileName)) < 1 Then
                ' build file name with extension based on given column name or binary data.
                If bInBinary AndAlso Not IsNothing(binaryData) Then
                    ext = FileUtils.GetFileExtension(binaryData)
                End If
                If IsNothing(ext) Then
                    If TypeOf f Is BinaryColumn Then
                        ext = DirectCast(f, BinaryColumn).GetDefaultFileExtension()
                    ElseIf TypeOf f Is Data.ClobColumn Then
                        ext = DirectCast(f, Data.ClobColumn).GetDefaultFileExtension()
                    End If
                End If

                If IsNothing(ext) Then
                    ext = IIff(bInBinary, ".bin", ".txt")
                End If

                If Len(ext) > 0 AndAlso Not ext.StartsWith(".", StringComparison.InvariantCulture) Then
                    ext = "." & ext
                End If


                fileName = f.Name

                If Len(ext) > 0 Then
                    fileName = fileName & ext
                End If
            End If
            Return fileName

        End Function

        Public Function IsTabContainerVisible(ByVal tabContainer As System.Web.UI.Control) As Boolean
            Dim isTabVisible As Boolean = False
            If Not tabContainer.Controls Is Nothing AndAlso tabContainer.Controls.Count > 0 Then
                For Each tab As Control In tabContainer.Controls
                    If tab.Visible Then
                        Return True
                    End If
                Next
            End If
            Return isTabVisible
        End Function

        Public Sub SendToWriteResponse(ByVal response As System.Web.HttpResponse, ByVal binaryData As Byte(), ByVal fileName As String, ByVal f As BaseClasses.Data.BaseColumn, ByVal fieldData As BaseClasses.Data.ColumnValue, ByVal offset As Integer)
            Dim bInBinary As Boolean
            Dim ext As String

            If Not f.IsColumnValueTypeBinary Then
                Return
            End If

            ' convert data to binary is possible
            bInBinary = f.IsColumnValueTypeBinary

            ext = Nothing
            If Not IsNothing(fileName) AndAlso fileName.Length > 0 Then
                ' if file name was given, get file extension based on file name as set by user
                ext = FileUtils.GetFileExtension(fileName)
            ElseIf bInBinary AndAlso Not IsNothing(binaryData) Then
                ' otherwise, determine file extension based on binary data (if possible)
                ext = FileUtils.GetFileExtension(binaryData)
            End If

            If bInBinary Then
                Dim is_text_file As Boolean = True

                Select Case StringUtils.InvariantLCase("." & ext)
                    Case ".jpg", ".gif", ".bmp", ".tif"
                        is_text_file = False
                    Case Else
                        is_text_file = True
                End Select
                ' send as plain binary (bytes)
                NetUtils.WriteResponseBinaryAttachment(response, fileName, binaryData, offset, is_text_file)
            Else
                ' non binary data is sent as is (hex string)
                Dim textValue As String = f.FormatValue(fieldData)
                NetUtils.WriteResponseAttachment(response, fileName, textValue)
            End If

        End Sub

#End Region 'Binary data utility methods

#Region "Secured field methods"

        ''' <summary>
        ''' Get displayable field data for specified record using clear 
        ''' (non encrypted) field values received from client.
        ''' </summary>
        ''' <param name="tableName">table name.</param>
        ''' <param name="recordID">record ID.</param>
        ''' <param name="fieldName">field name.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetFieldData(ByVal tableName As String, ByVal recordID As String, ByVal fieldName As String) As String
            Dim table As Data.PrimaryKeyTable = DirectCast(Data.BaseTable.CreateInstance(tableName), Data.PrimaryKeyTable)
            Dim rec As IRecord = table.GetRecordData(recordID, False)
            Dim fld As Data.BaseColumn = table.TableDefinition.ColumnList.GetByAnyName(fieldName)
            Dim fldValue As Data.ColumnValue = rec.GetValue(fld)

            Dim disp As String = fld.ToDisplayString(fldValue)

            Return disp
        End Function

#End Region 'Secured field methods

        Public Function GetCurrencySymbol() As String
            Return Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencySymbol
        End Function

        Public Function GetCurrencyDecimalSeparator() As String
            Return Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator
        End Function

        ''' <summary>
        ''' Find parent control object from the inner most session control up the parents.
        ''' Used for data navigators and quickselctors, where target dialog (with filter panel) 
        ''' is innermost control.
        ''' </summary>
        ''' <param name="target">target container in which given control is searched (including)</param>
        ''' <returns>target container control (including), or Nothing if not found</returns>
        ''' <remarks></remarks>
        Public Function GetParentControlObject(ByVal ctrl As System.Web.UI.Control, ByVal target As String) As System.Web.UI.Control
            If ctrl.ID = target Then
                Return ctrl
            End If

            ctrl = ctrl.Parent

            While Not IsNothing(ctrl)
                If ctrl.ID = target Then
                    Return ctrl
                End If
                ctrl = ctrl.Parent
            End While

            ' not found
            Return Nothing

        End Function

        Public Sub RemoveDuplicatedListItems(ByVal listItems As List(Of ListItem))
            Dim itemList As New Dictionary(Of String, ListItem)
            For Each item As ListItem In listItems
                Dim key As String = "<Value>" & item.Value & "</Value>" & "<DisplayText>" & item.Text & "</DisplayText>"

                If Not itemList.ContainsKey(key) Then
                    itemList.Add(key, item)
                End If
            Next
            listItems.Clear()
            Dim itemEnumerator As IDictionaryEnumerator = CType(itemList.GetEnumerator(), IDictionaryEnumerator)
            While itemEnumerator.MoveNext
                listItems.Add(CType(itemEnumerator.Value, ListItem))
            End While
        End Sub

        Public Sub SortListItemsByDisplayText(ByVal listItems As List(Of ListItem))
            Dim itemList As New SortedList(Of String, ListItem)
            For Each item As ListItem In listItems
                Dim displayText As String = item.Text
                While itemList.ContainsKey(displayText)
                    displayText &= " "
                End While
                itemList.Add(displayText, item)
            Next
            listItems.Clear()
            For Each item As KeyValuePair(Of String, ListItem) In itemList
                listItems.Add(item.Value)
            Next
        End Sub

#Region "Calculate Rows and Columns"

        ''' <summary>
        ''' Calculate columns needed for the data list control.
        ''' </summary>
        ''' <param name="dataSourceLength"></param>
        ''' <param name="columns"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CalculateColumns(dataSourceLength As Integer, columns As Integer) As Integer
            If dataSourceLength < columns Then
                Return dataSourceLength
            Else
                Return columns
            End If
        End Function

        ''' <summary>
        ''' Calculate rows needed for the data list control.
        ''' </summary>
        ''' <param name="dataSourceLength"></param>
        ''' <param name="columns"></param>
        ''' <param name="pageSize"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CalculateRows(dataSourceLength As Integer, columns As Integer, pageSize As Integer) As Integer
            If dataSourceLength < (pageSize * columns) Then
                ' Has not reached the max page size yet
                If dataSourceLength = 0 Then
                    Return dataSourceLength
                ElseIf dataSourceLength < columns OrElse dataSourceLength = columns Then
                    Return 1
                Else
                    Return CType(Math.Ceiling(dataSourceLength / columns), Integer)
                End If
            Else
                Return pageSize
            End If
        End Function

#End Region

#Region "Parse virtual data source request"

        ''' <summary>
        ''' Parse request (GET) string into list of key/value pairs to be passed and used in proxy code (i.e. in various data navigators).
        ''' </summary>
        ''' <param name="request">GET request object.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ParseRequest(request As HttpRequestMessage) As List(Of KeyValuePair(Of String, String))
            Dim queryString As String = GetRequestInString(request)
            Dim values As List(Of KeyValuePair(Of String, String)) = JsonConvert.DeserializeObject(Of List(Of KeyValuePair(Of String, String)))(queryString)

            Return values
        End Function

        ''' <summary>
        ''' Parse request object to string
        ''' </summary>
        ''' <param name="request">GET request object.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ParseRequestToString(request As HttpRequestMessage) As String
            Dim queryString As String = GetRequestInString(request)
            Dim data As Object = JsonConvert.DeserializeObject(queryString)
            Return data.ToString
        End Function

        ''' <summary>
        ''' Parse request (GET) object to string.
        ''' </summary>
        ''' <param name="request">GET request object.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetRequestInString(request As HttpRequestMessage) As String
            Dim content As HttpContent = request.Content
            Dim requestJsonString As String = content.ReadAsStringAsync().Result

            Return requestJsonString
        End Function

#End Region 'Parse data navigators request

#Region "Handling Restful request."

        Public Sub ResetRestEnabled(ByRef previousValue As Boolean)
            If BaseClasses.Configuration.ApplicationSettings.Current.RestfulEnabled Then
                ' force previous value to TRUE. We need TRUE for virtual data sources
                previousValue = True
                ' leave RestfulEnabled=false to avoid restful being in the way of regular requests
                BaseClasses.Configuration.ApplicationSettings.Current.RestfulEnabled = False
            Else
                ' restore RestEnabled to previous value (true)
                If previousValue Then
                    BaseClasses.Configuration.ApplicationSettings.Current.RestfulEnabled = previousValue
                End If
            End If
        End Sub

        ' Get current URL using request object and if hostName variable was not set, then set host name here
        ' assume running in application root directory (otherwise hostName variable should be set)
        Public Sub InitializeRestfulHostURL(request As HttpRequest)
            If Not String.IsNullOrEmpty(BaseClasses.Configuration.ApplicationSettings.Current.RestfulHost) Then
                Return
            End If

            ' the IndexOf works fine for this one since index is 0 based; search starts after the host part
            Dim currUrlIndex As Integer = request.Url.AbsoluteUri.IndexOf(request.Url.AbsolutePath, request.Url.GetLeftPart(UriPartial.Authority).Length)
            ' add 1 so it points to the next character after the next slash.
            Dim currUrlStart As String = request.Url.AbsoluteUri.Substring(0, currUrlIndex + 1)
            Dim applicationName As String = BaseClasses.Configuration.ApplicationSettings.Current.GetAppSetting(BaseClasses.Configuration.ApplicationSettings.ConfigurationKey.ApplicationName)

            If request.Url.AbsolutePath.Contains(applicationName) Then
                BaseClasses.Configuration.ApplicationSettings.Current.RestfulHost = currUrlStart & applicationName & "/"
            Else
                BaseClasses.Configuration.ApplicationSettings.Current.RestfulHost = currUrlStart
            End If
        End Sub

        Public Sub ParseData(ByVal values As List(Of KeyValuePair(Of String, String)), ByRef requestedCols As Data.SqlBuilderColumnSelection, ByRef workingSelCols As Data.SqlBuilderColumnSelection, ByRef distinctSelCols As Data.SqlBuilderColumnSelection, ByRef join As Data.BaseFilter, ByRef finalFilter As Data.BaseFilter, ByRef groupBy As Data.GroupBy, ByRef orderBy As Data.OrderBy, ByRef startIndex As Integer, ByRef pageSize As Integer, ByRef totalRows As Integer, ByRef isVirtualDataSource As Boolean)
            For Each kvp As KeyValuePair(Of String, String) In values
                Select Case kvp.Key
                    Case "requestedSelection"
                        requestedCols = Data.SqlBuilderColumnSelection.DeSerializeFromXml(NetUtils.Decrypt(kvp.Value))
                    Case "workingSelection"
                        workingSelCols = Data.SqlBuilderColumnSelection.DeSerializeFromXml(NetUtils.Decrypt(kvp.Value))
                    Case "distinctSelection"
                        distinctSelCols = Data.SqlBuilderColumnSelection.DeSerializeFromXml(NetUtils.Decrypt(kvp.Value))
                    Case "join"
                        If Not String.IsNullOrEmpty(kvp.Value) Then
                            join = Data.BaseFilter.DeSerializeFromXml(NetUtils.Decrypt(kvp.Value))
                        End If
                    Case "filter"
                        finalFilter = Data.BaseFilter.DeSerializeFromXml(NetUtils.Decrypt(kvp.Value))
                    Case "groupBy"
                        If Not String.IsNullOrEmpty(kvp.Value) Then
                            groupBy = Data.GroupBy.DeSerializeFromXml(NetUtils.Decrypt(kvp.Value))
                        End If
                    Case "OrderBy"
                        If Not String.IsNullOrEmpty(kvp.Value) Then
                            orderBy = Data.OrderBy.DeSerializeFromXml(NetUtils.Decrypt(kvp.Value))
                        End If
                    Case "GeoOrderBy"
                        Dim geoOrderBy As Data.GeoOrderBy = Nothing
                        If Not String.IsNullOrEmpty(kvp.Value) Then
                            orderBy = Data.GeoOrderBy.DeSerializeFromXml(NetUtils.Decrypt(kvp.Value))
                        End If
                    Case "startIndex"
                        startIndex = Convert.ToInt32(kvp.Value)
                    Case "pageSize"
                        pageSize = Convert.ToInt32(kvp.Value)
                    Case "totalRows"
                        totalRows = Convert.ToInt32(kvp.Value)
                    Case "isVirtualDataSource"
                        isVirtualDataSource = Convert.ToBoolean(kvp.Value)
                End Select
            Next
        End Sub

#End Region 'Handling Restful request.

#Region "Parse Record Request"

        Public Sub ParseData(values As List(Of KeyValuePair(Of String, String)), ByRef selectCols As Data.SqlBuilderColumnSelection, ByRef join As Data.BaseFilter, ByRef finalFilter As Data.BaseFilter)
            For Each kvp As KeyValuePair(Of String, String) In values
                Select Case kvp.Key
                    Case "distinctSelection"
                        selectCols = Data.SqlBuilderColumnSelection.DeSerializeFromXml(NetUtils.Decrypt(kvp.Value))
                    Case "join"
                        If Not String.IsNullOrEmpty(kvp.Value) Then
                            join = Data.BaseFilter.DeSerializeFromXml(NetUtils.Decrypt(kvp.Value))
                        End If
                    Case "filter"
                        finalFilter = Data.BaseFilter.DeSerializeFromXml(NetUtils.Decrypt(kvp.Value))
                End Select
            Next
        End Sub

        Public Sub ParseData(values As List(Of KeyValuePair(Of String, String)), ByRef pkValue As Data.KeyValue)
            For Each kvp As KeyValuePair(Of String, String) In values
                Select Case kvp.Key
                    Case "id"
                        pkValue = Data.KeyValue.XmlToKey(NetUtils.Decrypt(kvp.Value))
                End Select
            Next
        End Sub

#End Region ' Parse Record Request

        Public Function GetCorrectTypeName(typeName As String) As String
            If String.IsNullOrEmpty(typeName) Then
                ' Code view
                Return typeName
            End If

            ' If parsing failed value remain original one
            Dim newAppNamespace As String = BaseClasses.Configuration.ApplicationSettings.Current.GetAppSetting(BaseClasses.Configuration.ApplicationSettings.ConfigurationKey.ApplicationNamespace)
            Dim newAppName As String = BaseClasses.Configuration.ApplicationSettings.Current.GetAppSetting(BaseClasses.Configuration.ApplicationSettings.ConfigurationKey.ApplicationName)

            Dim appTypeName As String = String.Empty
            Dim appName As String = String.Empty
            ParseNamespace(typeName, appTypeName, appName)

            ' This is the case when application name is @ and type name is @.Namespace
            If (appTypeName <> appName) Then
                If Not String.IsNullOrEmpty(appTypeName) Then
                    ' Replace geared to @ name in type 
                    typeName = typeName.Replace(appTypeName, newAppNamespace)
                    ' If appTypeName <> appName then try to replace application name with ApplicationName from cofiguration file
                End If
                If Not String.IsNullOrEmpty(appName) AndAlso appName.Equals("App_Code") = False Then
                    typeName = typeName.Replace(appName, newAppName)
                End If
            Else
                ' This is the case when application name is geared with type name
                If appTypeName = appName Then

                    Dim lenName As Integer
                    Dim indName As Integer = IndexOfSecond(typeName, appName)
                    If indName = -1 Then
                        typeName = typeName.Replace(appTypeName, newAppNamespace)
                    Else
                        Dim firstPart As String = typeName.Substring(0, indName)
                        Dim secondPart As String = typeName.Substring(indName, appName.Length)
                        Dim lastPart As String = typeName.Substring(indName + appName.Length, (typeName.Length - (indName + appName.Length)))
                        firstPart = firstPart.Replace(appTypeName, newAppNamespace)
                        secondPart = secondPart.Replace(appName, newAppName)
                        typeName = firstPart & secondPart & lastPart
                    End If
                End If
            End If
            Return typeName
        End Function

        Public Sub ParseNamespace(typeName As String, ByRef namspace As String, ByRef appName As String)
            If String.IsNullOrEmpty(typeName) Then
                Return
            End If
            Dim countDots As Integer = 0
            Dim pattern As String() = typeName.Split(","c)
            typeName = pattern(0)
            For i As Integer = typeName.Length - 1 To 0 Step -1
                If typeName(i) = "." Then
                    countDots = countDots + 1
                End If
                If (countDots = 2) Then
                    namspace = typeName.Substring(0, i).Trim()
                    Exit For
                End If
            Next
            If pattern.Length > 1 Then
                appName = pattern(1).Split("."c)(0).Trim()
            End If
        End Sub

        Public Function IndexOfSecond(theString As String, ByRef tofind As String) As Integer
            Dim index As Integer = theString.IndexOf(tofind)

            If index = -1 Then
                ' Not found even once
                Return -1
            Else
                ' Adding 1 to the 'index' forces IndexOf to begin 
                ' searching with the next character in the string
                Return theString.IndexOf(tofind, index + 1)
            End If
        End Function

        ''' <summary>
        ''' Provides the array of columns used inside the formula.
        ''' Hierarchy of columns is important and is preserved in this list.
        ''' </summary>
        ''' <param name="formula">The formula to find columns in</param>
        ''' <param name="tableDefinition">Table definition instance</param>
        ''' <returns>Array of columns used in formula</returns>
        Public Function GetFormulaFieldList(formula As String, tableDefinition As BaseClasses.Data.TableDefinition) As Data.BaseColumn()
            Dim unsortedList As New SortedList(Of Integer, Data.BaseColumn)
            Dim sortedList As New SortedList(Of String, Data.BaseColumn)
            Dim reversedCodeNames As List(Of Data.BaseColumn) = New List(Of Data.BaseColumn)()
            For Each col As Data.BaseColumn In tableDefinition.ColumnList
                sortedList.Add(col.CodeName, col)
            Next
            reversedCodeNames.AddRange(sortedList.Values)
            reversedCodeNames.Reverse()
            For Each col As Data.BaseColumn In reversedCodeNames
                Dim found As Integer = formula.IndexOf(col.CodeName)
                While found >= 0 AndAlso unsortedList.ContainsKey(found)
                    found = formula.IndexOf(col.CodeName, found + 1)
                End While
                If found >= 0 Then
                    unsortedList.Add(found, col)
                End If
            Next
            Dim result As List(Of Data.BaseColumn) = New List(Of Data.BaseColumn)()
            result.AddRange(unsortedList.Values)
            Return result.ToArray()
        End Function

    End Module
End Namespace
