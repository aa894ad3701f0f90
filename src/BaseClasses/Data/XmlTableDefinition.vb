' Wraps an XML table definition document. It loads or creates the document, offers typed getters
' and setters over the root's child elements, and edits per-column property elements that are
' keyed by a column number. The constructor makes sure the root, the ColumnDefinition element and
' six root children exist, so the getters and setters for those can run on a brand-new document.
' Form keys such as columnPK12 are split by ExtractName into a property name and a column number,
' then written by CreateOrUpdateColumn. InitializeTableDefinition reads each Column element back
' through GetValue to build BaseColumn objects, keys and a checksum on a TableDefinition, with
' help from a shared cache of foreign table definitions.
Imports System.Xml
Imports System.Web

Namespace BaseClasses.Data
''' <summary>
''' Each instance owns one XmlDocument. The Public Shared name fields and the foreign table
''' definition cache are common to every instance in the process.
''' </summary>
<CLSCompliant(False)>
Public Class XmlTableDefinition

    '-------------------------------------------------------------------------------------
    ' 1. Methods to create TableDefinition from XML
    ' 2. Methods for Table Designer UI
    '-------------------------------------------------------------------------------------

    Private doc As New XmlDocument
    ''' <summary>
    ''' The TableDefinition (or legacy XMLDefinition) element. All root-level getters and setters
    ''' index into it by child element name.
    ''' </summary>
    Private root As XmlElement
    ''' <summary>
    ''' Cached reference to the ColumnDefinition element. It is set in the constructor and is never
    ''' Nothing afterwards, so the column methods can use it without checks.
    ''' </summary>
    Private columnDefinition As XmlElement
    ''' <summary>
    ''' Unlike columnDefinition, this is not created when missing, so GetXMLQueryDefinition can
    ''' return Nothing.
    ''' </summary>
    Private queryDefinition As XmlElement

    ''' <summary>
    ''' Root child elements holding Y/N permission flags. The matching getters return True only when
    ''' the text is exactly "Y", and they throw if the element is absent, because the constructor
    ''' does not create these elements.
    ''' </summary>
    Public Const _CAN_CREATE_RECORDS As String = "canCreateRecords"
    Public Const _CAN_EDIT_RECORDS As String = "canEditRecords"
    Public Const _CAN_DELETE_RECORDS As String = "canDeleteRecords"
    Public Const _CAN_VIEW_RECORDS As String = "canViewRecords"

    ''' <summary>
    ''' Root child elements describing a user table. Their getters return False or "" when the
    ''' element is missing and trim surrounding spaces from field names.
    ''' </summary>
    Public Const _IS_USER_TABLE As String = "IsUserTable"
    Public Const _USER_ID_FIELD As String = "UserUserIDField"
    Public Const _USER_EMAIL_FIELD As String = "UserEmailField"
    Public Const _USER_NAME_FIELD As String = "UserUserNameField"
    Public Const _USER_PASSWORD_FIELD As String = "UserPassword"

    ''' <summary>
    ''' Root child elements describing a role table. The getters are null-tolerant in the same way
    ''' as the user-table ones.
    ''' </summary>
    Public Const _IS_ROLE_TABLE As String = "IsRoleTable"
    Public Const _ROLE_USER_ID_FIELD As String = "RoleUserID"
    Public Const _ROLE_ROLE_ID As String = "RoleRoleID"

    ''' <summary>
    ''' Used as an attribute name by GetXMLVersion and as a child element path by
    ''' CreateDefinitionHiddenForm. These are two different nodes even though both are called
    ''' Version.
    ''' </summary>
    Public Const _XMLVersion As String = "Version"

    '-------------------------------------------------------------------------------------
    ' Class Level Constants
    '-------------------------------------------------------------------------------------

    Public Shared startingColumn As Integer = 5
    ''' <summary>
    ''' Attribute names that identify a column by internal name. GetValue(String, String) searches
    ''' the current name first and falls back to the legacy one.
    ''' </summary>
    Public Shared _INTERNAL_NAME_LEGACY As String = "columnInternalName"
    Public Shared _INTERNAL_NAME As String = "columnName"
    Public Shared _Parent_Table_Name As String = "ParentTableName"
    Public Shared _Parent_Table_Alias As String = "ParentTableAlias"

    ''' <summary>
    ''' Holds the same string as _INTERNAL_NAME. Column lookups by either field therefore match the
    ''' same attribute or element.
    ''' </summary>
    Public Shared _COLUMN_NAME As String = "columnName"
    Public Shared _DISPLAY_NAME As String = "columnUIName"

    ''' <summary>
    ''' Names of the child elements stored under each Column element. These fields are Shared and
    ''' not Const, so changing one at run time changes what every instance reads and writes.
    ''' </summary>
    Public Shared _TYPE As String = "columnType"
    Public Shared _DB_TYPE As String = "columnDBType"
    Public Shared _LENGTH_SET As String = "columnLengthSet"
    Public Shared _DEFAULT As String = "columnDefault"
    Public Shared _DB_DEFAULT As String = "columnDBDefault"
    Public Shared _CONSTRAINT As String = "columnConstraint"

    Public Shared _INDEX As String = "columnIndex"
    Public Shared _UNIQUE As String = "columnUnique"
    Public Shared _FUNCTION As String = "columnFunction"
    Public Shared _FORMAT As String = "columnFormat"
    Public Shared _DB_FORMAT As String = "columnDBFormat"
    Public Shared _PK As String = "columnPK"
    Public Shared _COMPUTED As String = "columnComputed"
    Public Shared _IDENTITY As String = "columnIdentity"
    Public Shared _READ_ONLY As String = "columnReadOnly"
    Public Shared _COLUMN_REQUIRED As String = "columnRequired"
    Public Shared _CASE_SENSITIVE As String = "columnCaseSensitive"
    Public Shared _COLLATION As String = "columnCollation"
    Public Shared _FULL_TEXT As String = "columnFullText"
    Public Shared _VISIBLE_WIDTH As String = "columnVisibleWidth"
    Public Shared _COLUMN_TABLE_ALIAS_NAME As String = "columnTableAliasName"
    Public Shared _COLUMN_TABLE_CLASS_NAME As String = "columnTableClassName"
    Public Shared _IS_DEFAULT_VALUE_FORMULA As String = "columnTableClassName"

    ''' <summary>
    ''' A column may carry one foreign key directly as these child elements, and may also carry any
    ''' number of foreignKey child elements that each hold the same set of names.
    ''' InitializeTableDefinition reads both forms.
    ''' </summary>
    Public Shared _FK_DEFINITION As String = "foreignKey"
    Public Shared _FKOWNER As String = "columnFKOwner"
    Public Shared _FKTABLE As String = "columnFKTable"
    Public Shared _FKCOLUMN As String = "columnFKColumn"
    Public Shared _FKNAME As String = "columnFKName"
    Public Shared _FK_SHOW_AS As String = "columnFKColumnDisplay"

    ''' <summary>
    ''' Structural element names: the document root, the container of Column elements, and the
    ''' optional query section.
    ''' </summary>
    Public Shared _TABLE_DEFINITION As String = "TableDefinition"
    Public Shared _COLUMN_DEFINITION As String = "ColumnDefinition"
    Public Shared _QUERY_DEFINITION As String = "QueryDefinition"

    ''' <summary>
    ''' Root-level child elements. Only ApplicationId, Owner, TableName, TableCodeName,
    ''' TableAliasName and Version are guaranteed to exist by the constructor.
    ''' </summary>
    Public Shared _APPLICATION_ID As String = "ApplicationId"
    Public Shared _APP_SHORT_NAME As String = "AppShortName"
    Public Shared _CONCURRENCY_METHOD As String = "ConcurrencyMethod"
    Public Shared _PAGE_METHOD As String = "PagingMethod"
    Public Shared _INUSED As String = "InUse"
    Public Shared _OWNER As String = "Owner"
    Public Shared _COMPARE_DFKA As String = "CompareDFKA"
    Public Shared _TABLE_NAME As String = "TableName"
    Public Shared _TABLE_CODE_NAME As String = "TableCodeName"
    Public Shared _TABLE_ALIAS_NAME As String = "TableAliasName"
    Public Shared _TABLE_STORED_PROC_PREFIX As String = "TableStoredProcPrefix"
    Public Shared _CONNECTION_NAME As String = "ConnectionName"
    Public Shared _VERSION As String = "Version"

    Public Shared _COLUMN As String = "Column"
    Public Shared _COLUMN_NUM As String = "ColumnNum"

    ''' <summary>
    ''' Presentation-layer Y/N flags per column. InitializeTableDefinition turns each one into a
    ''' Boolean that is True only for "Y".
    ''' </summary>
    Public Shared _APPLY_DEFAULT_VALUE As String = "applyDefaultValue"
    Public Shared _APPLY_LABEL_TEXT As String = "applyLabelText"
    Public Shared _APPLY_DISPLAY_AS As String = "applyDFKA"

    Public Shared _APPLY_INITIALIZE_INSERTING_RECORD As String = "applyInitializeInsertingRecord"
    Public Shared _APPLY_INITIALIZE_UPDATING_RECORD As String = "applyInitializeUpdatingRecord"
    Public Shared _APPLY_VALIDATE_INSERTING_RECORD As String = "applyValidateInsertingRecord"
    Public Shared _APPLY_VALIDATE_UPDATING_RECORD As String = "applyValidateUpdatingRecord"
    Public Shared _APPLY_INITIALIZE_READING_RECORD As String = "applyInitializeReadingRecord"

    ''' <summary>
    ''' Per-column formula text elements. They are passed through to BaseColumn.CreateInstance
    ''' unchanged, with "" when absent.
    ''' </summary>
    Public Shared _INSERTING_RECORD_FORMULA As String = "insertingRecordFormula"
    Public Shared _UPDATING_RECORD_FORMULA As String = "updatingRecordFormula"
    Public Shared _READING_RECORD_FORMULA As String = "readingRecordFormula"

    Public Shared _INSERTING_FORMULA As String = "insertingFormula"
    Public Shared _UPDATING_FORMULA As String = "updatingFormula"

    Public Shared _EXCLUDE_FROM_PAGE As String = "excludeFromPage"


    '-------------------------------------------------------------------------------------
    ' 1. Methods to create TableDefinition from XML
    '-------------------------------------------------------------------------------------
    Public Sub New(ByVal definitionStr As String)
        ' Clearing the resolver stops LoadXml from fetching external DTDs or entities referenced
        ' by the definition text.
        doc.XmlResolver = Nothing
        ' Nothing and "" both skip loading, so the document starts empty and gets a fresh
        ' TableDefinition root below.
        Dim anyContent As Boolean = (Not IsNothing(definitionStr) AndAlso definitionStr <> "")

        ' Malformed XML makes LoadXml throw, and the exception leaves the constructor.
        If anyContent Then doc.LoadXml(definitionStr)

        ' XPath "./TableDefinition" is relative to the document node, so it matches only a
        ' top-level element with that name.
        root = doc.SelectSingleNode("./" & _TABLE_DEFINITION)
        ' Accepts the older root element name, so existing definitions keep loading.
        If IsNothing(root) Then root = doc.SelectSingleNode("./XMLDefinition")

        ' Reached for an empty input, or when neither root name matched. In the second case
        ' AppendChild fails, because a document may hold only one element.
        If IsNothing(root) Then
            root = doc.CreateElement(_TABLE_DEFINITION)
            doc.AppendChild(root)
        End If

        ' The default indexer returns the first child element with that name, or Nothing.
        columnDefinition = root(_COLUMN_DEFINITION)
        If IsNothing(columnDefinition) Then
            columnDefinition = doc.CreateElement(_COLUMN_DEFINITION)
            root.AppendChild(columnDefinition)
        End If

        queryDefinition = root(_QUERY_DEFINITION)
        ' Ensures the elements behind the Set methods and the plain getters exist, so they don't
        ' dereference Nothing. Existing elements and their text are left alone.
        If IsNothing(root(_APPLICATION_ID)) Then root.AppendChild(doc.CreateElement(_APPLICATION_ID))
        If IsNothing(root(_OWNER)) Then root.AppendChild(doc.CreateElement(_OWNER))
        If IsNothing(root(_TABLE_NAME)) Then root.AppendChild(doc.CreateElement(_TABLE_NAME))
        If IsNothing(root(_TABLE_CODE_NAME)) Then root.AppendChild(doc.CreateElement(_TABLE_CODE_NAME))
        If IsNothing(root(_TABLE_ALIAS_NAME)) Then root.AppendChild(doc.CreateElement(_TABLE_ALIAS_NAME))
        If IsNothing(root(_VERSION)) Then root.AppendChild(doc.CreateElement(_VERSION))
    End Sub

    ''' <summary>
    ''' Copies posted form values into the document. The table-level fields are written first, and
    ''' then each key is offered to CreateOrUpdateColumn. Keys that don't start with "column" and
    ''' end in a number, such as tableName, get count -1 and are ignored there.
    ''' </summary>
    Public Sub UpdateXML(ByVal form As Collections.Specialized.NameValueCollection, ByVal applicationId As String)
        Dim colNameStr As String = ""
        Dim colCount As Integer
        Dim baseName As String = "" ' aka internal name

        ' CreateOrUpdateNode leaves the existing text in place when the posted value is Nothing or
        ' "". A missing form field therefore never blanks a stored value.
        CreateOrUpdateNode(root, _APPLICATION_ID, applicationId)
        CreateOrUpdateNode(root, _TABLE_NAME, form("tableName"))
        CreateOrUpdateNode(root, _VERSION, form("version"))
        ' Passing Nothing only ensures the element exists. No text is written.
        CreateOrUpdateNode(root, _COLUMN_DEFINITION, Nothing)

        For Each colNameStr In form.Keys
            'baseName is the column internal name
            CreateOrUpdateColumn(colNameStr, form(colNameStr))
            ' The parsed name and number are not used after this call within the loop.
            ExtractName(colNameStr, baseName, colCount)
        Next
    End Sub

    ''' <summary>
    ''' InnerXml of the document omits nothing but is not indented. CreateDefinitionHiddenForm
    ''' returns OuterXml, which for a document is the same text.
    ''' </summary>
    Public Function GetXML() As String
        Return doc.InnerXml
    End Function

    ''' <summary>
    ''' Returns the live element, not a copy, so changes made by the caller go into this document.
    ''' </summary>
    Public Function GetXMLColumnDefinition() As XmlElement
        Return columnDefinition
    End Function

    Public Function GetXMLQueryDefinition() As XmlElement
        Return queryDefinition
    End Function

    Public Sub SaveToFile(ByVal filename As String)
        doc.Save(filename)
    End Sub

    ''' <summary>
    ''' Throws if ApplicationId is missing. The constructor creates it, though, so the call always
    ''' succeeds on an instance.
    ''' </summary>
    Public Function GetApplicationId() As String
        Return root(_APPLICATION_ID).InnerText
    End Function

    ''' <summary>
    ''' AppShortName is not created by the constructor. The XML must contain it or this getter
    ''' throws, and so does GetTableStoredProcPrefix, which calls it.
    ''' </summary>
    Public Function GetAppShortName() As String
        Return root(_APP_SHORT_NAME).InnerText
    End Function

    ''' <summary>
    ''' An existing ConcurrencyMethod element wins even when empty. Without one, editable tables
    ''' default to "BinaryChecksum" and other tables return Nothing, which InitializeTableDefinition
    ''' treats as no checksum.
    ''' </summary>
    Public Function GetConCurrencyMethod() As String
        If Not IsNothing(root(_CONCURRENCY_METHOD)) Then
            Return root(_CONCURRENCY_METHOD).InnerText
        Else
            If (GetCanEditRecords()) Then
                Return "BinaryChecksum"
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' The default "Somersault" applies only when the element is absent. An empty element returns
    ''' "".
    ''' </summary>
    Public Function GetPagingMethod() As String
        If Not IsNothing(root(_PAGE_METHOD)) Then
            Return root(_PAGE_METHOD).InnerText
        Else
            Return "Somersault"
        End If
    End Function

    ''' <summary>
    ''' Anything other than exactly "N", including empty text, counts as in use. A missing element
    ''' also means in use.
    ''' </summary>
    Public Function GetInUse() As Boolean
        If Not IsNothing(root(_INUSED)) Then
            Return (root(_INUSED).InnerText <> "N")
        Else
            Return True
        End If
    End Function

    Public Function GetOwner() As String
        Return root(_OWNER).InnerText
    End Function

    Public Overridable Function GetTableName() As String
        Return root(_TABLE_NAME).InnerText
    End Function

    ''' <summary>
    ''' Overridable hook that maps a schema and table name to the name used for foreign-key lookups.
    ''' The base version returns the table name unchanged.
    ''' </summary>
    Public Overridable Function GetTableName(ByVal connectionName As String, ByVal schemaName As String, ByVal tableName As String) As String
        Return tableName
    End Function
    ''' <summary>
    ''' Falls back to the table name with spaces turned into underscores. Example: "Order Items"
    ''' becomes "Order_Items".
    ''' </summary>
    Public Function GetTableCodeName() As String
        Dim text As String = root(_TABLE_CODE_NAME).InnerText

        If IsNothing(text) OrElse text.Length = 0 Then
            text = GetTableName().Replace(" ", "_")
        End If

        Return text
    End Function

    ''' <summary>
    ''' Falls back to the code-style name plus a trailing underscore. Example: "Order Items" becomes
    ''' "Order_Items_".
    ''' </summary>
    Public Function GetTableAliasName() As String

        Dim text As String = root(_TABLE_ALIAS_NAME).InnerText

        If IsNothing(text) OrElse text.Length = 0 Then
            text = GetTableName().Replace(" ", "_") & "_"
        End If

        Return text
    End Function

    ''' <summary>
    ''' An explicit, non-empty TableStoredProcPrefix is used as-is. Otherwise the prefix is built
    ''' from the app short name and table code name. Example: for AppShortName "HR" and code name
    ''' "Order_Items", SQL Server gives "HROrder_Items" and every other server type gives
    ''' "pHROrder_Items".
    ''' </summary>
    Public Function GetTableStoredProcPrefix() As String
        Dim text As String = Nothing
        If Not IsNothing(root(_TABLE_STORED_PROC_PREFIX)) Then
            text = root(_TABLE_STORED_PROC_PREFIX).InnerText
        End If
        If IsNothing(text) OrElse text.Length = 0 Then
            ' GetConnectionName throws when the ConnectionName element is missing, rather than
            ' returning Nothing.
            Dim connectionName As String = GetConnectionName()
            If Not IsNothing(connectionName) Then
                ' Only this branch consults the application settings. A prefix read from the XML
                ' never depends on the server type.
                Select Case Configuration.ApplicationSettings.Current.GetServerType(connectionName)

                    Case Configuration.DatabaseConnection.ServerType.Oracle,
                         Configuration.DatabaseConnection.ServerType.Access
                        text = "p" & GetAppShortName() & GetTableCodeName()

                    Case Configuration.DatabaseConnection.ServerType.SqlServer
                        text = GetAppShortName() & GetTableCodeName()

                    Case Configuration.DatabaseConnection.ServerType.MySql
                        text = "p" & GetAppShortName() & GetTableCodeName()

                    Case Configuration.DatabaseConnection.ServerType.Firebird
                        text = "p" & GetAppShortName() & GetTableCodeName()

                    Case Configuration.DatabaseConnection.ServerType.SQLCE
                        text = "p" & GetAppShortName() & GetTableCodeName()

                    Case Else
                        text = "p" & GetAppShortName() & GetTableCodeName()

                End Select
            End If
        End If
        Return text

    End Function

    ''' <summary>
    ''' Counts every child node of ColumnDefinition, including whitespace or comment nodes if
    ''' present. The Integer is converted to String implicitly on return.
    ''' </summary>
    Public Function GetColumnNum() As String
        Return columnDefinition.ChildNodes.Count
    End Function

    Public Function GetVersion() As String
        Return root(_VERSION).InnerText
    End Function

    Public Function GetConnectionName() As String
        Return root(_CONNECTION_NAME).InnerText
    End Function

    ''' <summary>
    ''' Both the plain and the virtual user table types count as user types.
    ''' </summary>
    Public Shared Function IsUserType(type As TableDefinition.TableTypes) As Boolean
        Select Case type
            Case TableDefinition.TableTypes.User,
                 TableDefinition.TableTypes.VirtualUser
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Any failure to parse the text as a table type, including an unknown name, yields False
    ''' instead of an exception.
    ''' </summary>
    Public Shared Function IsUserType(type As String) As Boolean
        Try
            Return IsUserType(TableDefinition.ToTableType(type))
        Catch
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Requires canCreateRecords to be present. The remaining permission getters have the same
    ''' requirement for their own elements.
    ''' </summary>
    Public Function GetCanCreateRecords() As Boolean
        Return (root(_CAN_CREATE_RECORDS).InnerText = "Y")
    End Function

    Public Function GetCanDeleteRecords() As Boolean
        Return (root(_CAN_DELETE_RECORDS).InnerText = "Y")
    End Function

    Public Function GetCanEditRecords() As Boolean
        Return (root(_CAN_EDIT_RECORDS).InnerText = "Y")
    End Function

    Public Function GetCanViewRecords() As Boolean
        Return (root(_CAN_VIEW_RECORDS).InnerText = "Y")
    End Function

    ''' <summary>
    ''' Unlike the permission getters, this and the following user and role getters check for a
    ''' missing element before reading it.
    ''' </summary>
    Public Function GetIsUserTable() As Boolean
        If (root(_IS_USER_TABLE) Is Nothing) Then
            Return False
        End If
        Return (root(_IS_USER_TABLE).InnerText = "Y")
    End Function

    Public Function GetUserUserIDField() As String
        If (root(_USER_ID_FIELD) Is Nothing) Then
            Return ""
        End If
        Return Trim(root(_USER_ID_FIELD).InnerText)
    End Function

    Public Function GetUserEmailField() As String
        If (root(_USER_EMAIL_FIELD) Is Nothing) Then
            Return ""
        End If
        Return Trim(root(_USER_EMAIL_FIELD).InnerText)
    End Function

    Public Function GetUserUserNameField() As String
        If (root(_USER_NAME_FIELD) Is Nothing) Then
            Return ""
        End If
        Return Trim(root(_USER_NAME_FIELD).InnerText)
    End Function

    Public Function GetUserPasswordField() As String
        If (root(_USER_PASSWORD_FIELD) Is Nothing) Then
            Return ""
        End If
        Return Trim(root(_USER_PASSWORD_FIELD).InnerText)
    End Function

    Public Function GetIsRoleTable() As Boolean
        If (root(_IS_ROLE_TABLE) Is Nothing) Then
            Return False
        End If
        Return (root(_IS_ROLE_TABLE).InnerText = "Y")
    End Function

    Public Function GetRoleUserIDField() As String
        If (root(_ROLE_USER_ID_FIELD) Is Nothing) Then
            Return ""
        End If
        Return Trim(root(_ROLE_USER_ID_FIELD).InnerText)
    End Function

    Public Function GetRoleRoleIDField() As String
        If (root(_ROLE_ROLE_ID) Is Nothing) Then
            Return ""
        End If
        Return Trim(root(_ROLE_ROLE_ID).InnerText)
    End Function

    '-------------------------------------------------------------------------------------
    ' 2. Methods for Table Designer UI
    '-------------------------------------------------------------------------------------
    Public Sub SetApplicationId(ByVal text As String)
        ' Works only because the constructor created ApplicationId. The same holds for each setter
        ' below.
        root(_APPLICATION_ID).InnerText = text
    End Sub

    Public Sub SetOwner(ByVal text As String)
        root(_OWNER).InnerText = text
    End Sub

    Public Sub SetTableName(ByVal text As String)
        root(_TABLE_NAME).InnerText = text
    End Sub

    Public Sub SetTableCodeName(ByVal text As String)
        root(_TABLE_CODE_NAME).InnerText = text
    End Sub

    Public Sub SetTableALiasName(ByVal text As String)
        root(_TABLE_ALIAS_NAME).InnerText = text
    End Sub

    Public Sub SetVersion(ByVal text As String)
        root(_VERSION).InnerText = text
    End Sub

    ''' <summary>
    ''' Reads attributes on the root element. XmlElement.GetAttribute returns "" when the attribute
    ''' is absent, so these never return Nothing.
    ''' </summary>
    Public Function GetDocType() As String
        Return root.GetAttribute("DocType")
    End Function

    Public Function GetTableType() As String
        Return root.GetAttribute("Type")
    End Function

    Public Function GetXMLVersion() As String
        Return root.GetAttribute(_XMLVersion)
    End Function

    ''' <summary>
    ''' Scans every column and returns the highest ColumnNum as text, or "0" when there are no
    ''' columns. Every child of ColumnDefinition must carry a ColumnNum attribute, or reading it
    ''' fails.
    ''' </summary>
    Public Function GetLastColumnNum() As String
        Dim node As XmlNode
        Dim max As Integer = 0
        Dim num As Integer = 0

        For Each node In columnDefinition.ChildNodes()
            ' A non-numeric ColumnNum makes CInt throw.
            num = CInt(node.Attributes(_COLUMN_NUM).Value)
            If (num > max) Then
                max = num
            End If
        Next

        Return CStr(max)
    End Function

    ''' <summary>
    ''' Looks a column up by its ColumnNum, then reads one property. Parent table name and alias
    ''' come from attributes on the Column element, ColumnNum is echoed back from the argument, and
    ''' anything else is the inner text of the named child element, or "" if that child is absent.
    ''' </summary>
    Public Function GetValue(ByVal row As Integer, ByVal col As String) As String
        ' Builds an XPath such as Column[@ColumnNum='4'].
        Dim n As XmlElement = columnDefinition.SelectSingleNode(_COLUMN & "[@" & _COLUMN_NUM & "='" & row & "']")
        Dim m As XmlNode = Nothing

        If Not IsNothing(n) Then
            m = n.SelectSingleNode(col)
        End If

        Select Case col
            Case Is = _Parent_Table_Alias
                Return n.GetAttribute(col)
            Case Is = _Parent_Table_Name
                Return n.GetAttribute(col)
            Case Is = _COLUMN_NUM
                Return CStr(row)
            Case Else
                If IsNothing(m) Then
                    Return ""
                End If
                Return m.InnerText
        End Select

    End Function

    ''' <summary>
    ''' Looks a column up by internal name, first in the columnName attribute and then in
    ''' columnInternalName. ColumnNum and columnRequired are read as attributes, and other
    ''' properties as child element text.
    ''' </summary>
    Public Function GetValue(ByVal internalName As String, ByVal col As String) As String
        ' The name is placed inside single quotes in the XPath, so a name containing an apostrophe
        ' makes the expression invalid.
        Dim n As XmlElement = columnDefinition.SelectSingleNode(_COLUMN & "[@" & _INTERNAL_NAME & "='" & internalName & "']")
        Dim m As XmlNode = Nothing
        Dim value As String

        If IsNothing(n) Then
            n = columnDefinition.SelectSingleNode(_COLUMN & "[@" & _INTERNAL_NAME_LEGACY & "='" & internalName & "']")
        End If

        If Not IsNothing(n) Then
            m = n.SelectSingleNode(col)
        End If

        Select Case col
            Case Is = _INTERNAL_NAME
                value = internalName
                ' With an empty internalName the legacy attribute of the matched column is
                ' returned instead.
                If value = "" Then
                    value = n.GetAttribute(_INTERNAL_NAME_LEGACY)
                End If
            Case Is = _COLUMN_NUM
                value = n.GetAttribute(col)
            Case Is = _COLUMN_REQUIRED
                value = n.GetAttribute(col)
            Case Else
                If IsNothing(m) Then
                    value = ""
                Else
                    value = m.InnerText
                End If
        End Select

        Return value
    End Function

    ''' <summary>
    ''' Writes the new version into the Version child element (not the Version attribute) and
    ''' returns the whole document as text.
    ''' </summary>
    Public Function CreateDefinitionHiddenForm(ByVal newVersion As String) As String
        ' Throws if the root has no Version child. The constructor guarantees it, so it is present
        ' on any instance.
        root.SelectSingleNode(_XMLVersion).InnerText = newVersion
        Return doc.OuterXml
    End Function

    ''' <summary>
    ''' Builds a definition from scratch. The empty string gives a new root with the standard
    ''' children, and then the form values are applied.
    ''' </summary>
    Public Shared Function CreateNewXML(ByVal form As Collections.Specialized.NameValueCollection, ByVal applicationId As String) As String

        Dim def As New XmlTableDefinition("")
        def.UpdateXML(form, applicationId)

        Return def.doc.InnerXml

    End Function

    ''' <summary>
    ''' Finds or creates a child element by name. Existing text is overwritten only with a non-empty
    ''' value, so Nothing or "" just ensures the element exists.
    ''' </summary>
    Public Sub CreateOrUpdateNode(ByRef rootNode As XmlNode, ByVal name As String, ByVal value As String)
        Dim node As XmlNode = rootNode(name)

        If IsNothing(node) Then
            node = doc.CreateElement(name)
            rootNode.AppendChild(node)
        End If

        ' Because And evaluates both sides, value <> "" is still computed when value is Nothing.
        ' Nothing compares equal to "", so the result is False.
        If Not IsNothing(value) And value <> "" Then
            node.InnerText = value
        End If
    End Sub

    ''' <summary>
    ''' Splits a form-style key such as columnPK12 into property columnPK and column 12, then writes
    ''' with "" as the default.
    ''' </summary>
    Public Sub CreateOrUpdateColumn(ByVal name As String, ByVal value As String)
        Dim baseName As String = ""
        Dim count As Integer
        ExtractName(name, baseName, count)
        CreateOrUpdateColumn(baseName, count, value, "")
    End Sub

    Public Sub CreateOrUpdateColumn(ByVal name As String, ByVal value As String, ByVal defaultValue As String)
        Dim baseName As String = ""
        Dim count As Integer
        ExtractName(name, baseName, count)
        CreateOrUpdateColumn(baseName, count, value, defaultValue)
    End Sub

    ''' <summary>
    ''' Ensures a Column element with this number exists and sets one property on it. A
    ''' whitespace-only value is replaced by defaultValue. A negative count, as produced for keys
    ''' ExtractName cannot parse, does nothing. Example: key columnPK, count 12, value "Y" gives a
    ''' Column element with columnName and ColumnNum attributes both "12" and a child element
    ''' columnPK holding "Y".
    ''' </summary>
    Public Sub CreateOrUpdateColumn(ByVal key As String, ByVal count As Integer,
                                    ByVal value As String, ByVal defaultValue As String)
        Dim n As XmlElement
        Dim num As String
        Dim c As XmlElement

        If count >= 0 Then
            num = CStr(count)

            ' column xml
            n = columnDefinition.SelectSingleNode("descendant::" & _COLUMN & "[@" & _COLUMN_NUM & "='" & count & "']", Nothing)

            If IsNothing(n) Then
                n = doc.CreateElement(_COLUMN)
                ' A new column's internal-name attribute starts as its number. Its real name, if
                ' posted, is stored separately as a columnName child element.
                n.SetAttribute(_INTERNAL_NAME, num)
                n.SetAttribute(_COLUMN_NUM, CStr(count))
                columnDefinition.AppendChild(n)
            End If

            ' property element
            c = n(key)

            If IsNothing(c) Then
                c = doc.CreateElement(key)
                n.AppendChild(c)
            End If

            ' property value
            If Trim(value) <> "" Then
                c.InnerText = value
            Else
                c.InnerText = defaultValue
            End If
        End If

    End Sub

    ''' <summary>
    ''' Deletes the Column element with this number. Numbers below 5 are never removed by this
    ''' method, even when such a column exists.
    ''' </summary>
    Public Sub RemoveColumn(ByVal count As Integer)
        Dim n As XmlNode

        n = columnDefinition.SelectSingleNode("descendant::" & _COLUMN & "[@" & _COLUMN_NUM & "='" & count & "']", Nothing)

        ' The non-short-circuit And is harmless here, because neither side has side effects.
        If Not IsNothing(n) And count >= 5 Then
            columnDefinition.RemoveChild(n)
        End If
    End Sub

    ''' <summary>
    ''' Splits a key into a property name and a trailing column number. It tries the last 4, 3, 2
    ''' and then 1 characters until IsNumeric accepts them. Example: "columnPK12" fails on "PK12",
    ''' succeeds on "12", and gives name "columnPK" and count 12. Keys not starting with "column",
    ''' or with no numeric tail, give name "" and count -1. At most four trailing digits are ever
    ''' examined.
    ''' </summary>
    Public Shared Sub ExtractName(ByVal key As String, ByRef name As String, ByRef count As Integer)
        Dim i As Integer

        name = ""
        count = -1

        If key.StartsWith("column", StringComparison.InvariantCulture) Then
            i = 4
            ' VB's And evaluates both sides, but at i = 0 Right returns "", which IsNumeric
            ' rejects, so the loop still stops.
            While Not IsNumeric(Right(key, i)) And i > 0
                i -= 1
            End While

            If i > 0 Then
                name = Left(key, key.Length - i)
                count = CInt(Right(key, i))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shorthand that also builds primary keys, foreign keys and virtual-column links.
    ''' </summary>
    Public Sub InitializeTableDefinition(ByVal tabelDef As TableDefinition)
        InitializeTableDefinition(tabelDef, True)
    End Sub

    ''' <summary>
    ''' Fills tableDef from this document. It copies the table-level settings, builds one BaseColumn
    ''' per Column element, and, when initializeForeignKeys is True, attaches the primary key,
    ''' foreign keys and virtual-table inner columns, then sets the checksum. Any exception is
    ''' logged and rethrown wrapped with the first 100 characters of the XML.
    ''' </summary>
    Public Overridable Sub InitializeTableDefinition(ByVal tableDef As TableDefinition, ByVal initializeForeignKeys As Boolean)
        Try
            If Not (IsNothing(tableDef.TableClassName)) Then
                ' Caches the definition under its class name before the columns are built. A
                ' foreign key or virtual column that refers back to this table then resolves to
                ' this same object instead of creating another.
                SetCachedForeignTableDefinition(tableDef.TableClassName, tableDef)
            End If
            tableDef.TableType = TableDefinition.ToTableType(GetTableType())

            tableDef.Owner = GetOwner()
            tableDef.Name = GetTableName()
            tableDef.ConnectionName = GetConnectionName()

            tableDef.TableCodeName = GetTableCodeName()

            tableDef.TableAliasName = GetTableAliasName()

            tableDef.TableStoredProcPrefix = GetTableStoredProcPrefix()
            tableDef.IsAllowsRecordCreation = GetCanCreateRecords()
            tableDef.IsAllowsRecordDeletion = GetCanDeleteRecords()
            tableDef.IsAllowsRecordModification = GetCanEditRecords()
            tableDef.IsAllowsRecordViewing = GetCanViewRecords()
            tableDef.PagingMethod = GetPagingMethod()
            tableDef.InUse = GetInUse()

            Dim count As Integer = 0
            Dim n As XmlElement
            Dim columnName As String
            Dim displayName As String
            Dim temp As String
            Dim tableName As String

            Dim colType As BaseColumn.ColumnTypes
            Dim colDBType As String
            Dim colRequired As Boolean
            Dim colIdentity As Boolean
            Dim colIndexed As Boolean
            Dim colUnique As Boolean
            Dim colComputed As Boolean
            Dim colPrimaryKey As String
            Dim colCaseSensitive As Boolean
            Dim colFullTextIndexed As Boolean
            Dim colUseDefaultValue As Boolean
            Dim colApplyLabelText As Boolean
            Dim colApplyDisplayAs As Boolean
            Dim colApplyInitializeInsertingRecord As Boolean
            Dim colApplyInitializeUpdatingRecord As Boolean
            Dim colApplyValidateInsertingRecord As Boolean
            Dim colApplyValidateUpdatingRecord As Boolean
            Dim colApplyInitializeReadingRecord As Boolean
            Dim colReadOnly As Boolean
            Dim colCollation As String
            Dim colLengthSet As String
            Dim colConstraint As String
            Dim colDefault As String
            Dim colDBDefault As String
            Dim colUserFormat As String
            Dim colDBFormat As String
            Dim colFunction As String
            Dim colIsDefaultValueFormula As Boolean
            Dim colInitializeInsertingRecordFormula As String
            Dim colInitializeUpdatingRecordFormula As String
            Dim colInitializeReadingRecordFormula As String
            Dim colInitializeInsertingFormula As String
            Dim colInitializeUpdatingFormula As String
            Dim colTableAlias As String
            Dim colTableClass As String
            Dim colVisibleWidth As String

            Dim column As BaseColumn
            Dim list As ArrayList

            list = New ArrayList

            Dim relfkname As String
            Dim relfkTable As String
            Dim relfkColumn As String
            Dim relfkDisplay As String
            Dim relfkOwner As String

            For Each n In GetXMLColumnDefinition().ChildNodes
                ' Every column property below is fetched again by this number. Two Column elements
                ' with the same ColumnNum would both read the first one.
                count = CInt(n.GetAttribute(_COLUMN_NUM))

                colType = BaseColumn.ToColumnType(GetValue(count, _TYPE))
                colDBType = GetValue(count, _DB_TYPE)
                ' Names and aliases are stored HTML-encoded, so they are decoded before use. Other
                ' values pass through as stored.
                columnName = HttpUtility.HtmlDecode(GetValue(count, _INTERNAL_NAME))
                displayName = HttpUtility.HtmlDecode(GetValue(count, _DISPLAY_NAME))
                ' Holds the same decoded display name as displayName. Both are passed to
                ' CreateInstance, at different argument positions.
                temp = HttpUtility.HtmlDecode(GetValue(count, _DISPLAY_NAME))
                tableName = HttpUtility.HtmlDecode(tableDef.Name)
                colRequired = (GetValue(count, _COLUMN_REQUIRED) = "Y")
                colIdentity = (GetValue(count, _IDENTITY) = "Y")
                colIndexed = (GetValue(count, _INDEX) = "Y")
                colUnique = (GetValue(count, _UNIQUE) = "Y")
                colReadOnly = (GetValue(count, _READ_ONLY) = "Y")
                colComputed = (GetValue(count, _COMPUTED) = "Y")
                ' Defaults apply when the XML lacks the element. Columns are case-sensitive and
                ' not full-text indexed unless a non-empty element says otherwise, which the
                ' checks further down apply.
                colCaseSensitive = True
                colCollation = GetValue(count, _COLLATION)
                colFullTextIndexed = False
                colLengthSet = GetValue(count, _LENGTH_SET)
                colConstraint = GetValue(count, _CONSTRAINT)
                colDefault = GetValue(count, _DEFAULT)
                colDBDefault = GetValue(count, _DB_DEFAULT)
                colUserFormat = GetValue(count, _FORMAT)
                colDBFormat = GetValue(count, _DB_FORMAT)
                colFunction = GetValue(count, _FUNCTION)
                colPrimaryKey = GetValue(count, _PK)
                colVisibleWidth = GetValue(count, _VISIBLE_WIDTH)
                colIsDefaultValueFormula = (GetValue(count, _IS_DEFAULT_VALUE_FORMULA) = "Y")

                colTableAlias = HttpUtility.HtmlDecode(GetValue(count, _COLUMN_TABLE_ALIAS_NAME))
                colTableClass = HttpUtility.HtmlDecode(GetValue(count, _COLUMN_TABLE_CLASS_NAME))

                'Presentation Layer
                colUseDefaultValue = (GetValue(count, _APPLY_DEFAULT_VALUE) = "Y")
                colApplyLabelText = (GetValue(count, _APPLY_LABEL_TEXT) = "Y")
                colApplyDisplayAs = (GetValue(count, _APPLY_DISPLAY_AS) = "Y")
                colApplyInitializeInsertingRecord = (GetValue(count, _APPLY_INITIALIZE_INSERTING_RECORD) = "Y")
                colApplyInitializeUpdatingRecord = (GetValue(count, _APPLY_INITIALIZE_UPDATING_RECORD) = "Y")
                colApplyValidateInsertingRecord = (GetValue(count, _APPLY_VALIDATE_INSERTING_RECORD) = "Y")
                colApplyValidateUpdatingRecord = (GetValue(count, _APPLY_VALIDATE_UPDATING_RECORD) = "Y")
                colApplyInitializeReadingRecord = (GetValue(count, _APPLY_INITIALIZE_READING_RECORD) = "Y")

                colInitializeInsertingRecordFormula = GetValue(count, _INSERTING_RECORD_FORMULA)
                colInitializeUpdatingRecordFormula = GetValue(count, _UPDATING_RECORD_FORMULA)
                colInitializeInsertingFormula = GetValue(count, _INSERTING_FORMULA)
                colInitializeUpdatingFormula = GetValue(count, _UPDATING_FORMULA)
                colInitializeReadingRecordFormula = GetValue(count, _READING_RECORD_FORMULA)

                If GetValue(count, _CASE_SENSITIVE) <> "" Then colCaseSensitive = (GetValue(count, _CASE_SENSITIVE) = "Y")
                If GetValue(count, _COLLATION) <> "" Then colCollation = GetValue(count, _COLLATION)
                If GetValue(count, _FULL_TEXT) <> "" Then colFullTextIndexed = (GetValue(count, _FULL_TEXT) = "Y")

                ' An empty default is passed on as Nothing, so CreateInstance sees no default
                ' rather than an empty string.
                If IsNothing(colDefault) OrElse colDefault.Length = 0 Then
                    colDefault = Nothing
                End If

                If IsNothing(colDBDefault) OrElse colDBDefault.Length = 0 Then
                    colDBDefault = Nothing
                End If

                ' CShort limits column numbers to the Int16 range. A ColumnNum above 32767 throws
                ' here and fails the whole load.
                column = BaseColumn.CreateInstance(colType, CShort(count), colDBType, columnName, temp,
                                                   tableDef, colRequired, colIdentity, colIndexed, colUnique,
                                                   colReadOnly, colComputed, colCaseSensitive, colCollation,
                                                   colFullTextIndexed, colLengthSet, colConstraint, colDefault,
                                                   colDBDefault, colUserFormat, colDBFormat, colFunction, tableDef.IsReadOnly,
                                                   colUseDefaultValue, colApplyLabelText, colApplyDisplayAs, colApplyInitializeInsertingRecord,
                                                   colApplyInitializeUpdatingRecord, colApplyValidateInsertingRecord, colApplyValidateUpdatingRecord,
                                                   colApplyInitializeReadingRecord, colInitializeInsertingRecordFormula,
                                                   colInitializeUpdatingRecordFormula, colInitializeInsertingFormula, colInitializeUpdatingFormula,
                                                   colInitializeReadingRecordFormula, displayName)

                list.Add(column)

                ' Primary-key membership is also set only inside this branch. Passing False leaves
                ' tableDef.PrimaryKey untouched.
                If (initializeForeignKeys) Then

                    relfkOwner = GetValue(count, _FKOWNER)
                    relfkTable = GetValue(count, _FKTABLE)
                    Dim connectionName As String = GetConnectionName()
                    ' Every server type takes the Else branch, so tableName becomes the foreign
                    ' table name with spaces replaced by underscores and a trailing underscore.
                    Select Case Configuration.ApplicationSettings.Current.GetServerType(connectionName)

                        Case Else
                            tableName = relfkTable.Replace(" "c, "_"c) & "_"
                    End Select
                    relfkColumn = GetValue(count, _FKCOLUMN)
                    relfkname = GetValue(count, _FKNAME)
                    relfkDisplay = GetValue(count, _FK_SHOW_AS)
                    ' Lets an overriding class map the foreign table name per connection and
                    ' schema before the key is looked up.
                    relfkTable = GetTableName(connectionName, relfkOwner, relfkTable)
                    tableName = GetTableName(connectionName, relfkOwner, tableName)

                    ' For a virtual table, each column is linked to the matching column of the
                    ' physical table it comes from. The alias names that table, and the class name
                    ' is used to find its definition.
                    If (tableDef.TableType = TableDefinition.TableTypes.Virtual) Then
                        column.PhysicalTableAlias = colTableAlias
                        Dim ftd As TableDefinition

                        ' Assembly.GetEntryAssembly is Nothing when the code runs without a
                        ' managed entry point, as under ASP.NET hosting. There the class name is
                        ' used directly, and otherwise it is first translated to a unique table
                        ' name by code name, then by file name.
                        If (System.Reflection.Assembly.GetEntryAssembly() Is Nothing) Then
                            ftd = GetForeignTableDefinition(tableDef, colTableClass)
                        Else
                            Dim tableName2 As String = BaseTableNamingManager.GetTableUniqueNameFromTableCodeName(colTableClass)
                            If (tableName2 = "") Then
                                tableName2 = BaseTableNamingManager.GetTableUniqueNameFromFileName(colTableClass)
                            End If

                            ftd = GetForeignTableDefinition(tableDef, tableName2)
                        End If


                        ' Throws if no definition is found for the physical table, and the error
                        ' surfaces through the Catch below.
                        column.InnerColumn = ftd.ColumnList.GetByAnyName(columnName)
                    End If

                    If colPrimaryKey = "Y" Then
                        ' The primary key is created on the first key column. Later key columns
                        ' are appended in document order, which sets the composite key's column
                        ' order.
                        If (IsNothing(tableDef.PrimaryKey)) Then
                            tableDef.PrimaryKey = New PrimaryKey("", tableDef)
                        End If

                        tableDef.PrimaryKey.AddColumn(column)
                    End If

                    'Create or update FK object in table definition
                    If (Len(relfkname) > 0) Then
                        UpdateForeignKey(tableDef, relfkname, relfkTable, relfkColumn, relfkDisplay, column)
                    End If

                    ' Cleared so values from the direct foreign key do not leak into a nested
                    ' foreignKey element that omits some children.
                    relfkOwner = ""
                    relfkTable = ""
                    tableName = ""
                    relfkColumn = ""
                    relfkname = ""
                    relfkDisplay = ""

                    Dim fkDefinitions As XmlNodeList
                    Dim fkDefinition As XmlElement
                    Dim relfkChild As XmlElement

                    ' Each foreignKey child may describe another relationship for the same column.
                    ' Children with unrecognised names are ignored.
                    fkDefinitions = n.SelectNodes("./" + _FK_DEFINITION)

                    For Each fkDefinition In fkDefinitions

                        For Each relfkChild In fkDefinition
                            Select Case relfkChild.Name
                                Case _FKNAME
                                    relfkname = relfkChild.InnerText
                                Case _FKOWNER
                                    relfkOwner = relfkChild.InnerText
                                Case _FKTABLE
                                    relfkTable = relfkChild.InnerText
                                    tableName = relfkTable.Replace(" "c, "_"c) & "_"
                                Case _FKCOLUMN
                                    relfkColumn = relfkChild.InnerText
                                Case _FK_SHOW_AS
                                    relfkDisplay = relfkChild.InnerText
                            End Select
                        Next

                        'Create or update FK object in table definition
                        relfkTable = GetTableName(connectionName, relfkOwner, relfkTable)
                        tableName = GetTableName(connectionName, relfkOwner, tableName)

                        If (Len(relfkname) > 0) Then
                            UpdateForeignKey(tableDef, relfkname, relfkTable, relfkColumn, relfkDisplay, column)
                        End If

                        relfkTable = ""
                        tableName = ""
                        relfkColumn = ""
                        relfkname = ""
                        relfkDisplay = ""

                    Next
                End If
            Next

            ' Columns are assigned only after every Column element is processed, in document
            ' order.
            tableDef.Columns = CType(list.ToArray(GetType(BaseColumn)), BaseColumn())

            Dim concurrencyMethod As String = GetConCurrencyMethod()
            ' Len of Nothing is 0, so a table with no concurrency method and no edit permission
            ' gets no checksum.
            If (Len(concurrencyMethod) > 0) Then
                Dim cs As New CheckSum(tableDef, CheckSum.ToCheckSumMethod(concurrencyMethod), tableDef.IsReadOnly)
                tableDef.CheckSum = cs
            End If
        Catch ex As Exception
            Dim Inner As String
            If IsNothing(GetXML) Then
                Inner = "Nothing"
            Else
                ' Doubles embedded quotes and keeps only the first 100 characters, so the message
                ' stays short and quoted. Example: XML starting with <TableDefinition Type="x">
                ' appears as "<TableDefinition Type=""x"">...".
                Inner = """" & Left(GetXML.Replace("""", """"""), 100) & """..."
            End If
            Dim msg As String
            msg = String.Format(
                        "Error in {0}.InitializeTableDefinition(<object>).  InnerXml = {1}.", Me.GetType().ToString(),
                        Inner)
            BaseClasses.Utils.MiscUtils.LogApplicationEvent(msg & vbCrLf & ex.ToString,
                                                            EventLogEntryType.Warning,
                                                            False)
            ' The original exception is kept as InnerException. Callers see one generic Exception
            ' type for every load failure.
            Throw New Exception(msg, ex)
        End Try


    End Sub

    ''' <summary>
    ''' Adds one column pairing to a foreign key, creating the key on first use by name. Repeated
    ''' calls with the same name build a multi-column key. Any failure, such as an unresolvable
    ''' foreign table, is caught and discarded, so the relationship is skipped and loading
    ''' continues.
    ''' </summary>
    Private Sub UpdateForeignKey(ByVal tableDef As TableDefinition, ByVal colFKName As String, ByVal colFKTable As String, ByVal colFKColumn As String,
                                 ByVal colFKDisplay As String, ByVal col As BaseColumn)

        Try
            Dim fk As ForeignKey = tableDef.GetForeignKeyByKeyName(colFKName)
            Dim rtd As TableDefinition

            If (IsNothing(fk)) Then

                ' A key pointing at the table's own name or class name refers to tableDef itself,
                ' and the foreign table is not loaded a second time.
                If colFKTable = tableDef.Name Or colFKTable = tableDef.TableClassName Then
                    rtd = tableDef
                Else
                    rtd = GetForeignTableDefinition(tableDef, colFKTable)
                End If

                fk = New ForeignKey(colFKName, tableDef, rtd)
                tableDef.ForeignKeys.Add(fk)
            End If

            fk.AddRelationship(col, colFKColumn, colFKDisplay)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns the cached definition for this exact name, or else creates it through
    ''' BaseTable.CreateInstance. The created definition is not added to the cache by this method.
    ''' </summary>
    Protected Overridable Function GetForeignTableDefinition(ByVal tableDef As TableDefinition,
                                                             ByVal foreignTableName As String) As TableDefinition
        Dim ut As TableDefinition = GetCachedForeignTableDefinition(foreignTableName)

        If IsNothing(ut) Then

            ut = BaseTable.CreateInstance(foreignTableName).TableDefinition
        End If

        Return ut
    End Function


    ''' <summary>
    ''' Shared across every instance and thread in the process. The key is the name exactly as
    ''' passed, so the same table cached under a class name and looked up under another name is not
    ''' found.
    ''' </summary>
    Private Shared _ForeignTableDefinitionCache As Hashtable = New Hashtable(10)

    ''' <summary>
    ''' Hashtable returns Nothing for a missing key, and DirectCast of Nothing is Nothing, so a miss
    ''' gives Nothing rather than an exception.
    ''' </summary>
    Protected Shared Function GetCachedForeignTableDefinition(ByVal foreignTableName As String) As TableDefinition
        Return DirectCast(_ForeignTableDefinitionCache(foreignTableName), TableDefinition)
    End Function

    ''' <summary>
    ''' Replaces any existing entry under the same name instead of throwing.
    ''' </summary>
    Protected Shared Sub SetCachedForeignTableDefinition(ByVal foreignTableName As String, ByVal td As TableDefinition)
        _ForeignTableDefinitionCache(foreignTableName) = td
    End Sub


    ''' <summary>
    ''' Drops every cached definition, so later lookups create fresh ones through
    ''' BaseTable.CreateInstance.
    ''' </summary>
    Protected Shared Sub ClearCachedForeignTableDefinitions()
        _ForeignTableDefinitionCache.Clear()
    End Sub

    Public Enum DOCTYPES
        UI
        TABLE
    End Enum

End Class
End Namespace
