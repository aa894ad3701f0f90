' Holds a table definition as an XML document and turns it into a TableDefinition object with
' columns, keys and a checksum. The constructor loads or creates the document and adds the core
' elements, so the readers and setters can dereference them. Web form fields are written in
' through UpdateXML and CreateOrUpdateColumn; keys such as "columnType7" are split by ExtractName
' into an element name and a column number. InitializeTableDefinition reads every Column element
' back through the row-based GetValue to build column objects. A shared cache lets foreign keys
' and virtual columns find other tables' definitions.
Imports GalvaVik.Base.Configuration
Imports GalvaVik.Base.Utils
Imports System.Data.SqlClient
Imports System.Xml
Imports System.IO
Imports System.Reflection
Imports System.Web

Namespace GalvaVik.Base.Data

    ''' <summary>
    ''' The constructor must run first, since every reader and writer works on the root and
    ''' ColumnDefinition elements it resolves.
    ''' </summary>
    Public Class XmlTableDefinition

#Region "=========================  Xml Constants  ===================================="

#Region "Xml Definition Tags and Attributes"
        'Table Definition
        Public Const _CAN_CREATE_RECORDS As String = "canCreateRecords"
        Public Const _CAN_EDIT_RECORDS As String = "canEditRecords"
        Public Const _CAN_DELETE_RECORDS As String = "canDeleteRecords"
        Public Const _CAN_VIEW_RECORDS As String = "canViewRecords"
        Public Const _IS_USER_TABLE As String = "IsUserTable"
        Public Const _USER_ID_FIELD As String = "UserUserIDField"
        Public Const _USER_EMAIL_FIELD As String = "UserEmailField"
        Public Const _USER_NAME_FIELD As String = "UserUserNameField"
        Public Const _USER_PASSWORD_FIELD As String = "UserPassword"
        Public Const _IS_ROLE_TABLE As String = "IsRoleTable"
        Public Const _ROLE_USER_ID_FIELD As String = "RoleUserID"
        Public Const _ROLE_ROLE_ID As String = "RoleRoleID"
        Public Const _XMLVersion As String = "Version"

        ' Column Definition
        Public Shared startingColumn As Integer = 5 'starting column to display out
        'Contains column internal name
        Public Shared _INTERNAL_NAME_LEGACY As String = "columnInternalName"
        ''' <summary>
        ''' Inside a Column this name is both an attribute, set by CreateOrUpdateColumn and matched
        ''' by the name-based GetValue, and a child element, which InitializeTableDefinition reads
        ''' as the column's internal name.
        ''' </summary>
        Public Shared _INTERNAL_NAME As String = "columnName"
        Public Shared _Parent_Table_Name As String = "ParentTableName"
        Public Shared _Parent_Table_Alias As String = "ParentTableAlias"
        Public Shared _DISPLAY_NAME As String = "columnUIName"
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
        Public Shared _VISIBLE_WIDTH As String = "columnVisibleWidth"
        Public Shared _COLUMN_TABLE_ALIAS_NAME As String = "columnTableAliasName"
        Public Shared _COLUMN_TABLE_CLASS_NAME As String = "columnTableClassName"
        'Foreign Key
        Public Shared _FK_DEFINITION As String = "foreignKey"
        ''' <summary>
        ''' These element names appear both directly inside a Column and inside nested foreignKey
        ''' elements, and InitializeTableDefinition reads both places.
        ''' </summary>
        Public Shared _FKOWNER As String = "columnFKOwner"
        Public Shared _FKTABLE As String = "columnFKTable"
        Public Shared _FKCOLUMN As String = "columnFKColumn"
        Public Shared _FKNAME As String = "columnFKName"
        Public Shared _FK_SHOW_AS As String = "columnFKColumnDisplay"


        'General File Layout
        Public Shared _TABLE_DEFINITION As String = "TableDefinition"
        ''' <summary>
        ''' Each Column element under ColumnDefinition is identified by its ColumnNum attribute, not
        ''' by its position.
        ''' </summary>
        Public Shared _COLUMN_DEFINITION As String = "ColumnDefinition"
        Public Shared _QUERY_DEFINITION As String = "QueryDefinition"

        'General Information
        Public Shared _APPLICATION_ID As String = "ApplicationId"
        ''' <summary>
        ''' AppShortName and ConcurrencyMethod are read here but never created by the constructor.
        ''' </summary>
        Public Shared _APP_SHORT_NAME As String = "AppShortName"
        Public Shared _CONCURRENCY_METHOD As String = "ConcurrencyMethod"
        Public Shared _OWNER As String = "Owner"
        Public Shared _TABLE_NAME As String = "TableName"
        Public Shared _TABLE_CODE_NAME As String = "TableCodeName"
        Public Shared _TABLE_ALIAS_NAME As String = "TableAliasName"
        Public Shared _TABLE_STORED_PROC_PREFIX As String = "TableStoredProcPrefix"
        Public Shared _CONNECTION_NAME As String = "ConnectionName"
        Public Shared _VERSION As String = "Version"


        'Column Definition
        Public Shared _COLUMN As String = "Column"
        ''' <summary>
        ''' ColumnNum is stored as an attribute on each Column and is the key that the row-based
        ''' GetValue, CreateOrUpdateColumn and RemoveColumn match with XPath.
        ''' </summary>
        Public Shared _COLUMN_NUM As String = "ColumnNum"

#End Region

#End Region


        ''' <summary>
        ''' The document and its root are fixed once the constructor runs; columnDefinition always
        ''' refers to an element in doc, while queryDefinition may stay Nothing.
        ''' </summary>
        Private doc As XmlDocument
        Private root, columnDefinition, queryDefinition As XmlElement
        Public Enum DOCTYPES
            UI
            TABLE
        End Enum


        ' Constructors

        Public Sub New(ByVal definitionStr As String)
            ' An input that is Nothing or empty leaves an empty document, which then gets a fresh
            ' TableDefinition root below; malformed XML makes LoadXml throw.
            doc = New XmlDocument()
            If Not IsNothing(definitionStr) AndAlso definitionStr <> "" Then
                doc.LoadXml(definitionStr)
            End If
            ' The root is found only when the document element is named XMLDefinition or
            ' TableDefinition. An empty input instead gets a new element named TableDefinition.
            root = doc.SelectSingleNode("./XMLDefinition")
            If IsNothing(root) Then
                root = doc.SelectSingleNode("./" & _TABLE_DEFINITION)
            End If
            If IsNothing(root) Then
                root = doc.CreateElement(_TABLE_DEFINITION)
                doc.AppendChild(root)
            End If
            ' The ColumnDefinition element is created when absent, so later column loops and XPath
            ' lookups never start from Nothing.
            columnDefinition = root(_COLUMN_DEFINITION)
            If IsNothing(columnDefinition) Then
                columnDefinition = doc.CreateElement(_COLUMN_DEFINITION)
                root.AppendChild(columnDefinition)
            End If
            ' QueryDefinition is not created, so GetXMLQueryDefinition returns Nothing for
            ' documents without it.
            queryDefinition = root(_QUERY_DEFINITION)


            'add missing nodes, if necessary
            If IsNothing(root(_APPLICATION_ID)) Then
                root.AppendChild(doc.CreateElement(_APPLICATION_ID))
            End If
            If IsNothing(root(_OWNER)) Then
                root.AppendChild(doc.CreateElement(_OWNER))
            End If
            If IsNothing(root(_TABLE_NAME)) Then
                root.AppendChild(doc.CreateElement(_TABLE_NAME))
            End If
            If IsNothing(root(_TABLE_CODE_NAME)) Then
                root.AppendChild(doc.CreateElement(_TABLE_CODE_NAME))
            End If
            If IsNothing(root(_TABLE_ALIAS_NAME)) Then
                root.AppendChild(doc.CreateElement(_TABLE_ALIAS_NAME))
            End If

            ' After these checks, the getters and setters for ApplicationId, Owner, TableName,
            ' TableCodeName, TableAliasName and Version can index root directly; other elements
            ' such as ConnectionName or the canXRecords flags must come from the loaded XML.
            If IsNothing(root(_VERSION)) Then
                root.AppendChild(doc.CreateElement(_VERSION))
            End If
        End Sub

        ' Updates
        Public Sub UpdateXML(ByVal form As Collections.Specialized.NameValueCollection, ByVal applicationId As String)
            ' Empty or missing form values leave the existing element text unchanged, because
            ' CreateOrUpdateNode writes only non-empty values.
            CreateOrUpdateNode(root, _APPLICATION_ID, applicationId)
            CreateOrUpdateNode(root, _TABLE_NAME, form("tableName"))
            CreateOrUpdateNode(root, _VERSION, form("version"))

            ' Columns
            CreateOrUpdateNode(root, _COLUMN_DEFINITION, Nothing)
            ' Every form key is offered to CreateOrUpdateColumn; keys that do not start with
            ' "column" or do not end in digits, such as "tableName", get count -1 there and are
            ' ignored.
            Dim key, fieldName As String
            Dim count As Integer
            For Each key In form.Keys
                CreateOrUpdateColumn(key, form(key))
                ExtractName(key, fieldName, count)
            Next
        End Sub

        ''' <summary>
        ''' InnerXml carries no XML declaration, which keeps the result suitable for storing in a
        ''' hidden form field or passing back to the constructor.
        ''' </summary>
        Public Function GetXML() As String
            Return doc.InnerXml
        End Function

        Public Function GetXMLColumnDefinition() As XmlElement
            Return Me.columnDefinition
        End Function

        Public Function GetXMLQueryDefinition() As XmlElement
            Return Me.queryDefinition
        End Function

        Public Sub SaveToFile(ByVal filename As String)
            doc.Save(filename)
        End Sub

        ' Readers
        '저장된 값 읽어내는 Function..
        Public Function GetApplicationId() As String
            ' Safe to index root here, since the constructor guarantees this element; the same
            ' holds for GetOwner, GetTableName and GetVersion.
            Return root(_APPLICATION_ID).InnerText
        End Function


        ''' <summary>
        ''' The AppShortName element must exist in the loaded XML; the constructor does not add it.
        ''' </summary>
        Public Function GetAppShortName() As String
            Return root(_APP_SHORT_NAME).InnerText
        End Function

        ''' <summary>
        ''' Returns Nothing when the element is absent, and InitializeTableDefinition skips checksum
        ''' setup in that case.
        ''' </summary>
        Public Function GetConCurrencyMethod() As String
            If Not IsNothing(root(_CONCURRENCY_METHOD)) Then
                Return root(_CONCURRENCY_METHOD).InnerText
            End If
            Return Nothing
        End Function

        '소유자
        Public Function GetOwner() As String
            Return root(_OWNER).InnerText
        End Function

        '테이블이름
        Public Function GetTableName() As String
            Return root(_TABLE_NAME).InnerText
        End Function

        '코드용 테이블이름
        Public Function GetTableCodeName() As String
            ' An empty code name falls back to the table name with spaces replaced, for example
            ' "Order Items" becomes "Order_Items".
            Dim code As String = root(_TABLE_CODE_NAME).InnerText
            If IsNothing(code) OrElse code.Length = 0 Then
                code = GetTableName().Replace(" ", "_")
            End If
            Return code
        End Function

        '테이블 이름에 별칭
        Public Function GetTableAliasName() As String
            ' The fallback alias adds a trailing underscore, so "Order Items" becomes
            ' "Order_Items_".
            Dim code As String = root(_TABLE_ALIAS_NAME).InnerText
            If IsNothing(code) OrElse code.Length = 0 Then
                code = GetTableName().Replace(" ", "_") & "_"
            End If
            Return code
        End Function

        '테이블 스토어드 프로시저의 접두사
        Public Function GetTableStoredProcPrefix() As String
            Dim prefix As String = Nothing
            If Not IsNothing(root(_TABLE_STORED_PROC_PREFIX)) Then
                prefix = root(_TABLE_STORED_PROC_PREFIX).InnerText
            End If
            ' Without a stored prefix, one is built from the connection's server type; with
            ' AppShortName "HR" and code name "Emp", SQL Server and unknown types give "pHREmp"
            ' and Oracle gives "HREmp". If GetConnectionName yields Nothing, the prefix stays
            ' Nothing.
            If IsNothing(prefix) OrElse prefix.Length = 0 Then
                Dim connection As String = GetConnectionName()
                If Not IsNothing(connection) Then
                    Select Case ApplicationSettings.Current.GetConnectionType(connection)
                        Case DatabaseConnection.ServerType.MS_SQL_SERVER
                            prefix = "p" & GetAppShortName() & GetTableCodeName()
                        Case DatabaseConnection.ServerType.ORACLE
                            prefix = GetAppShortName() & GetTableCodeName()
                        Case Else
                            prefix = "p" & GetAppShortName() & GetTableCodeName()
                    End Select
                End If
            End If
            Return prefix
        End Function

        '컬럼 갯수
        Public Function GetColumnNum() As String
            ' This counts child nodes, so with columns numbered 5 and 9 it returns "2" while
            ' GetLastColumnNum returns "9".
            Return CStr(columnDefinition.ChildNodes.Count)
        End Function

        Public Function GetVersion() As String
            Return root(_VERSION).InnerText
        End Function

        '데이터 연결 이름
        Public Function GetConnectionName() As String
            ' The ConnectionName element must exist in the loaded XML, since the constructor does
            ' not create it.
            Return root(_CONNECTION_NAME).InnerText
        End Function


        ' Utility functions

        Public Shared Function IsUserType(ByVal type As TableDefinition.TableTypes) As Boolean
            ' Only the User and UserView types count as user tables.
            Select Case type
                Case TableDefinition.TableTypes.User, TableDefinition.TableTypes.UserView
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Public Shared Function IsUserType(ByVal type As String) As Boolean
            ' Any exception while converting the string, such as an unrecognised name, yields
            ' False rather than propagating.
            Try
                Return IsUserType(TableDefinition.ToTableType(type))
            Catch
            End Try
            Return False
        End Function

        Public Shared Function SetUserType(ByVal type As TableDefinition.TableTypes, ByVal isUser As Boolean) As TableDefinition.TableTypes
            ' Turning the flag on maps Generic to User and View to UserView; turning it off maps
            ' them back. For example, SetUserType(View, True) gives UserView and
            ' SetUserType(UserView, False) gives View.
            If isUser Then
                Select Case type
                    Case TableDefinition.TableTypes.Generic
                        Return TableDefinition.TableTypes.User
                    Case TableDefinition.TableTypes.View
                        Return TableDefinition.TableTypes.UserView
                    Case Else
                        'Don't think there are any other cases, but just in case, we'll return a user generic
                        Return TableDefinition.TableTypes.User
                End Select
            Else
                Select Case type
                    Case TableDefinition.TableTypes.User
                        Return TableDefinition.TableTypes.Generic
                    Case TableDefinition.TableTypes.UserView
                        Return TableDefinition.TableTypes.View
                    Case Else
                        'Just return the type
                        Return type
                End Select
            End If
        End Function

        Public Shared Function SetUserType(ByVal type As String, ByVal isUser As Boolean) As TableDefinition.TableTypes
            Dim ret As TableDefinition.TableTypes
            ' A string that cannot be converted is treated as Generic, so SetUserType("bogus",
            ' True) returns User.
            Try
                ret = SetUserType(TableDefinition.ToTableType(type), isUser)
            Catch
                ret = SetUserType(TableDefinition.TableTypes.Generic, isUser)
            End Try
            Return ret
        End Function

        Public Function GetCanCreateRecords() As Boolean
            ' Only the exact, case-sensitive text "Y" means allowed; these four flag elements must
            ' exist in the XML, unlike the user and role elements below, which fall back when
            ' absent.
            Return root(_CAN_CREATE_RECORDS).InnerText = "Y"
        End Function

        Public Function GetCanDeleteRecords() As Boolean
            Return root(_CAN_DELETE_RECORDS).InnerText = "Y"
        End Function

        Public Function GetCanEditRecords() As Boolean
            Return root(_CAN_EDIT_RECORDS).InnerText = "Y"
        End Function

        Public Function GetCanViewRecords() As Boolean
            Return root(_CAN_VIEW_RECORDS).InnerText = "Y"
        End Function

        Public Function GetIsUserTable() As Boolean
            ' A missing element means False and a missing field name means ""; field names are
            ' trimmed before they are returned.
            If root(_IS_USER_TABLE) Is Nothing Then
                Return False
            Else
                Return root(_IS_USER_TABLE).InnerText = "Y"
            End If
        End Function

        Public Function GetUserUserIDField() As String
            If root(_USER_ID_FIELD) Is Nothing Then
                Return ""
            Else
                Return Trim(root(_USER_ID_FIELD).InnerText)
            End If
        End Function

        Public Function GetUserEmailField() As String
            If root(_USER_EMAIL_FIELD) Is Nothing Then
                Return ""
            Else
                Return Trim(root(_USER_EMAIL_FIELD).InnerText)
            End If
        End Function

        Public Function GetUserUserNameField() As String
            If root(_USER_NAME_FIELD) Is Nothing Then
                Return ""
            Else
                Return Trim(root(_USER_NAME_FIELD).InnerText)
            End If
        End Function

        Public Function GetUserPasswordField() As String
            If root(_USER_PASSWORD_FIELD) Is Nothing Then
                Return ""
            Else
                Return Trim(root(_USER_PASSWORD_FIELD).InnerText)
            End If
        End Function

        Public Function GetIsRoleTable() As Boolean
            If root(_IS_ROLE_TABLE) Is Nothing Then
                Return False
            Else
                Return root(_IS_ROLE_TABLE).InnerText = "Y"
            End If
        End Function

        Public Function GetRoleUserIDField() As String
            If root(_ROLE_USER_ID_FIELD) Is Nothing Then
                Return ""
            Else
                Return Trim(root(_ROLE_USER_ID_FIELD).InnerText)
            End If
        End Function

        Public Function GetRoleRoleIDField() As String
            If root(_ROLE_ROLE_ID) Is Nothing Then
                Return ""
            Else
                Return Trim(root(_ROLE_ROLE_ID).InnerText)
            End If
        End Function

        ''' <summary>
        ''' The setters rely on the elements the constructor created; they overwrite text and never
        ''' create nodes.
        ''' </summary>
        Public Sub SetApplicationId(ByVal text As String)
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

        Public Function GetDocType() As String
            ' DocType, Type and the version attribute are root attributes, not child elements;
            ' GetAttribute returns "" when an attribute is absent.
            Return root.GetAttribute("DocType")
        End Function

        Public Function GetTableType() As String
            Return root.GetAttribute("Type")
        End Function

        Public Function GetXMLVersion() As String
            ' This reads the Version attribute of the root, while GetVersion and
            ' CreateDefinitionHiddenForm use the Version child element of the same name.
            Return root.GetAttribute(_XMLVersion)
        End Function

        Public Function GetLastColumnNum() As String
            Dim colDef As XmlNode
            Dim max, val As Integer
            ' Starts at 0, so a definition with no columns returns "0"; with ColumnNum values 5, 7
            ' and 6 it returns "7". Every Column must carry a numeric ColumnNum attribute for CInt
            ' to succeed.
            max = 0
            val = 0
            For Each colDef In columnDefinition.ChildNodes
                val = CInt(colDef.Attributes(_COLUMN_NUM).Value)
                If val > max Then
                    max = val
                End If
            Next
            Return CStr(max)
        End Function


        ' Retrive value from XML with column
        '쿼리 실행 후
        '왼쪽 아래 column배열시 .. icolumn값이 차이날 수 있잖아.. 중간에 지워지면.. 그땜에 이런함수필요했구나...
        Public Function GetValue(ByVal row As Integer, ByVal col As String) As String
            'column 이름.. column자체는 있다!

            Dim element As XmlElement = columnDefinition.SelectSingleNode(_COLUMN & "[@" & _COLUMN_NUM & "='" & CStr(row) & "']")
            '_COLUM_NUM를 비교해서..
            Dim node As XmlNode = Nothing
            ' col is used as a child element name, so GetValue(7, "columnType") returns the text
            ' of the columnType child of the Column whose ColumnNum is "7".
            If Not IsNothing(element) Then
                node = element.SelectSingleNode(col)
            End If
            'XML은 주로 row에서 이루어진다.

            Select Case col
                ' The parent table name and alias are read from attributes of the Column element,
                ' not from child elements.
                Case _Parent_Table_Alias
                    GetValue = element.GetAttribute(col)
                Case _Parent_Table_Name
                    GetValue = element.GetAttribute(col)

                ' The column number is echoed from the argument without reading the document.
                Case _COLUMN_NUM
                    GetValue = CStr(row)
                Case Else
                    If IsNothing(node) Then 'XML에 없으면 ""로 return
                        GetValue = ""
                    Else
                        GetValue = node.InnerText 'XML에 값을 return
                    End If
            End Select


        End Function


        Public Function GetValue(ByVal internalName As String, ByVal col As String) As String
            ' Lookup by the current columnName attribute comes first and the legacy
            ' columnInternalName attribute second, so older definitions still resolve; the name is
            ' inserted directly into the XPath literal.
            Dim element As XmlElement = columnDefinition.SelectSingleNode( _
                    _COLUMN & "[@" & _INTERNAL_NAME & "='" & internalName & "']")

            'XML에서 찾아야..
            If IsNothing(element) Then
                element = columnDefinition.SelectSingleNode( _
                        _COLUMN & "[@" & _INTERNAL_NAME_LEGACY & "='" & internalName & "']")
            End If
            Dim node As XmlNode = Nothing
            If Not IsNothing(element) Then
                node = element.SelectSingleNode(col)
            End If
            Select Case col
                ' The passed name is returned as is; only an empty name falls back to the legacy
                ' attribute of the matched element.
                Case _INTERNAL_NAME
                    GetValue = internalName
                    If GetValue = "" Then
                        GetValue = element.GetAttribute(_INTERNAL_NAME_LEGACY)
                    End If
                Case _COLUMN_NUM
                    ' Unlike the row-based overload, ColumnNum and columnRequired are read here as
                    ' attributes of the Column element rather than child elements.
                    GetValue = element.GetAttribute(col)
                Case _COLUMN_REQUIRED
                    GetValue = element.GetAttribute(col)

                Case Else
                    If IsNothing(node) Then
                        GetValue = "" '노드 없으면 ""로 return
                    Else
                        GetValue = node.InnerText '노드에 값을 리턴
                    End If
            End Select
        End Function

        Public Function CreateDefinitionHiddenForm(ByVal newVersion As String) As String
            ' Writes the Version child element of the root before serialising; OuterXml of the
            ' document gives the same markup as InnerXml.
            root.SelectSingleNode(_XMLVersion).InnerText = newVersion
            Return doc.OuterXml
        End Function


        '여기 아래는
        ' Hidden Form 만드는 서류..
        Public Shared Function CreateNewXML(ByVal form As Collections.Specialized.NameValueCollection, ByVal applicationId As String) As String
            ' An empty string gives a fresh TableDefinition root, so the result contains only what
            ' the form supplies plus the core empty elements.
            Dim def As New XmlTableDefinition("")
            def.UpdateXML(form, applicationId)
            Return def.doc.InnerXml
        End Function


        ' Create Node or Element
        Public Sub CreateOrUpdateNode(ByRef rootNode As XmlNode, ByVal name As String, ByVal value As String)

            Dim node As XmlNode
            ' Only a direct child with this name is found; it is appended when missing, and a
            ' Nothing or empty value leaves its text untouched, which UpdateXML uses to ensure
            ' ColumnDefinition exists.
            node = rootNode(name)
            If IsNothing(node) Then
                node = doc.CreateElement(name)
                rootNode.AppendChild(node)
            End If
            If Not IsNothing(value) And value <> "" Then
                node.InnerText = value
            End If
        End Sub

        Public Sub CreateOrUpdateColumn(ByVal name As String, ByVal value As String)
            Dim count As Integer
            Dim fieldName As String
            ' For "columnUIName7", ExtractName gives name "columnUIName" and count 7; keys that
            ' fail to parse give -1, which the core overload rejects.
            ExtractName(name, fieldName, count)
            CreateOrUpdateColumn(fieldName, count, value, "")
        End Sub
        Public Sub CreateOrUpdateColumn(ByVal name As String, ByVal value As String, ByVal defaultValue As String)
            Dim count As Integer
            Dim fieldName As String
            ExtractName(name, fieldName, count)
            CreateOrUpdateColumn(fieldName, count, value, defaultValue)
        End Sub

        ' Column는 같은 내용이 여러번 반복 가능..
        Public Sub CreateOrUpdateColumn(ByVal key As String, ByVal count As Integer, ByVal value As String, ByVal defaultValue As String)
            ' A negative count means the key held no column number, so nothing is written.
            If count < 0 Then
                ' Should be an invalid count
                Exit Sub
            End If
            Dim str As String
            str = CStr(count)
            '그 column이 있는지 없는지 판별
            Dim col, colDef As XmlElement
            ' The Column with this number is created on first use, with its columnName attribute
            ' set to the number itself and ColumnNum set to match.
            colDef = columnDefinition.SelectSingleNode("descendant::" & _COLUMN & "[@" & _COLUMN_NUM & "='" & CStr(count) & "']", Nothing)
            If IsNothing(colDef) Then
                colDef = doc.CreateElement(_COLUMN)
                colDef.SetAttribute(_INTERNAL_NAME, str)
                colDef.SetAttribute(_COLUMN_NUM, CStr(count))
                columnDefinition.AppendChild(colDef)
            End If
            ' Each field is a single child element of the Column, so writing the same key twice
            ' replaces the value instead of adding a duplicate.
            col = colDef(key)
            If IsNothing(col) Then
                col = doc.CreateElement(key)
                colDef.AppendChild(col)
            End If
            ' A blank or whitespace-only value stores the default instead; for example,
            ' "columnUIName7" with "  " and default "Name" stores "Name".
            If Trim(value) <> "" Then
                col.InnerText = value
            Else
                col.InnerText = defaultValue
            End If
            '자식이 그 column이 없다면.. 새로 만들어줘야
        End Sub

        Public Sub RemoveColumn(ByVal count As Integer)
            Dim col As XmlNode
            ' Columns numbered below 5, the same value held by startingColumn, are never removed;
            ' an unknown number is ignored.
            col = columnDefinition.SelectSingleNode("descendant::" & _COLUMN & "[@" & _COLUMN_NUM & "='" & CStr(count) & "']", Nothing)
            '한 줄 날리는 건가..'

            'column 삭제

            If Not IsNothing(col) And count >= 5 Then
                columnDefinition.RemoveChild(col)
            End If
        End Sub

        '여기가 도대체 왜?
        Public Shared Sub ExtractName(ByVal key As String, ByRef name As String, ByRef count As Integer)
            ' The outputs start as "" and -1, so any key that does not match keeps count -1.
            name = ""
            count = -1

            '왜 이런 로직이 column name.. 이런 쓰잘데기..
            If key.StartsWith("column") Then

                Dim i As Integer
                'column length.Count

                For i = 4 To 1 Step -1
                    ' The loop tries the longest numeric suffix first, up to four characters; for
                    ' "columnType12" it rejects "pe12" and "e12" and stops at "12", giving name
                    ' "columnType" and count 12.
                    If IsNumeric(Right(key, i)) Then
                        Exit For
                    End If
                Next

                ' When no suffix is numeric, the loop leaves i at 0 and the outputs keep their
                ' defaults.
                If i > 0 Then
                    name = Left(key, key.Length - i)
                    count = CInt(Right(key, i))
                End If
            End If
        End Sub

        ' 아주 중요..


        Public Overridable Sub InitializeTableDefinition(ByVal tableDef As TableDefinition)
#Region "Exception Handling"
            Try
#End Region
                'Cache the table definition
                If Not IsNothing(tableDef.TableClassName) Then
                    ' Caching this definition under its class name before reading the columns lets
                    ' foreign keys or virtual columns that refer back to the same class resolve
                    ' from the cache instead of creating a new table access object.
                    SetCachedForeignTableDefinition(tableDef.TableClassName, tableDef)
                End If

                ' The table type comes from the root "Type" attribute and must be set before the
                ' column loop, which checks it for Virtual.
                tableDef.TableType = TableDefinition.ToTableType(GetTableType())
                tableDef.Owner = GetOwner()
                tableDef.Name = GetTableName()
                tableDef.TableCodeName = GetTableCodeName()
                tableDef.TableAliasName = GetTableAliasName()
                tableDef.TableStoredProcPrefix = GetTableStoredProcPrefix()
                tableDef.IsAllowsRecordCreation = GetCanCreateRecords()
                tableDef.IsAllowsRecordDeletion = GetCanDeleteRecords()
                tableDef.IsAllowsRecordModification = GetCanEditRecords()
                tableDef.IsAllowsRecordViewing = GetCanViewRecords()

                'COLUMN 하나씩 돌면서..

                Dim i As Integer = 0
                ' Columns go into the ArrayList in document order, and that order becomes the
                ' order of tableDef.Columns, whatever their ColumnNum values.
                Dim columns As Hashtable = New Hashtable(100, 0.75)
                Dim columnArrayList As ArrayList = New ArrayList  ' Use an arrayList to make it easier to add columns


                'column이 virtual table일 경우.. foreign table에 있는 걸 그대로 써먹게..
                '원래 table정보를 알고 있어야..

                Dim colDef As XmlElement
                ' Every Column element is read through the row-based GetValue, so fields such as
                ' columnRequired and the internal name come from child elements, not attributes.
                For Each colDef In GetXMLColumnDefinition.ChildNodes
                    i = CInt(colDef.GetAttribute(_COLUMN_NUM))

                    Dim colType As BaseColumn.ColumnTypes = BaseColumn.ToColumnType(GetValue(i, _TYPE))
                    Dim dbTypeStr As String = GetValue(i, _DB_TYPE)
                    ' Names are HTML-decoded because they are stored encoded, for example
                    ' "A&amp;B" becomes "A&B".
                    Dim colInternalName As String = HttpUtility.HtmlDecode(GetValue(i, _INTERNAL_NAME))
                    Dim colDisplayName As String = HttpUtility.HtmlDecode(GetValue(i, _DISPLAY_NAME))
                    Dim tableName As String = HttpUtility.HtmlDecode(tableDef.Name)
                    ' Boolean fields are true only when their text is exactly "Y"; any missing
                    ' element reads as "" and therefore false.
                    Dim required As Boolean = "Y" = GetValue(i, _COLUMN_REQUIRED)
                    Dim isIdentity As Boolean = "Y" = GetValue(i, _IDENTITY)
                    Dim colIsIndexed As Boolean = "Y" = GetValue(i, _INDEX)
                    Dim colIsUnique As Boolean = "Y" = GetValue(i, _UNIQUE)
                    Dim colReadOnly As Boolean = "Y" = GetValue(i, _READ_ONLY)
                    Dim colComputed As Boolean = "Y" = GetValue(i, _COMPUTED)
                    Dim colLengthSet As String = GetValue(i, _LENGTH_SET)
                    Dim colConstraint As String = GetValue(i, _CONSTRAINT)
                    Dim colDefault As String = GetValue(i, _DEFAULT)
                    Dim colDBDefault As String = GetValue(i, _DB_DEFAULT)
                    Dim colFormat As String = GetValue(i, _FORMAT)
                    Dim colDBFormat As String = GetValue(i, _DB_FORMAT)
                    Dim colFunction As String = GetValue(i, _FUNCTION)
                    Dim colPK As String = GetValue(i, _PK)
                    Dim colVisibleWidth As String = GetValue(i, _VISIBLE_WIDTH)
                    Dim colPhysicalTableAlias As String = HttpUtility.HtmlDecode(GetValue(i, _COLUMN_TABLE_ALIAS_NAME))
                    Dim colPhysicalTableClass As String = HttpUtility.HtmlDecode(GetValue(i, _COLUMN_TABLE_CLASS_NAME))
                    Dim fkOwner As String = GetValue(i, _FKOWNER)
                    Dim fkTable As String = GetValue(i, _FKTABLE)
                    Dim fkAlias As String = fkTable.Replace(" "c, "_"c) & "_"
                    Dim fkColumn As String = GetValue(i, _FKCOLUMN)
                    Dim fkName As String = GetValue(i, _FKNAME)
                    Dim fkShowAs As String = GetValue(i, _FK_SHOW_AS)

                    ' A computed column is always made read-only, whatever its own read-only flag
                    ' says.
                    If colComputed Then colReadOnly = True

                    ' The column number becomes the column's index as an Int16, so ColumnNum
                    ' values above 32767 would overflow here.
                    Dim col As BaseColumn = BaseColumn.CreateInstance(colType, _
                        CType(i, Int16), _
                        dbTypeStr, _
                        colInternalName, _
                        colDisplayName, _
                        tableDef, _
                        required, _
                        isIdentity, _
                        colIsIndexed, _
                        colIsUnique, _
                        colReadOnly, _
                        colComputed, _
                        colLengthSet, _
                        colConstraint, _
                        colDefault, _
                        colDBDefault, _
                        colFormat, _
                        colDBFormat, _
                        colFunction, _
                        tableDef.IsReadOnly)

                    columnArrayList.Add(col)

                    '여기도 문제..
                    If tableDef.TableType = TableDefinition.TableTypes.Virtual Then
                        ' A virtual table's column wraps a column of the physical table named by
                        ' its class, looked up through the cache or created on demand; the column
                        ' must exist there under the same internal name.
                        col.PhysicalTableAlias = colPhysicalTableAlias
                        Dim ftd As TableDefinition = GetForeignTableDefinition(tableDef, colPhysicalTableClass)

                        'Get the inner column
                        col.InnerColumn = ftd.ColumnList.GetByAnyName(colInternalName)
                    End If

                    ' The first column flagged "Y" creates the primary key and later flagged
                    ' columns join it, giving a composite key in document order.
                    If colPK = "Y" Then
                        If IsNothing(tableDef.PrimaryKey) Then
                            tableDef.PrimaryKey = New PrimaryKey("", tableDef)
                        End If
                        tableDef.PrimaryKey.AddColumn(col)
                    End If

                    'Handle Foreign Keys - foreign key가 있는 경우 처리
                    If Len(fkName) > 0 Then
                        ' A foreign key defined directly on the Column is handled first; nested
                        ' foreignKey elements below can add more keys for the same column.
                        UpdateForeignKey(tableDef, fkName, fkTable, fkColumn, fkShowAs, col)
                    End If

                    ' The values are cleared so that only what each nested foreignKey element
                    ' supplies is used for it.
                    fkOwner = ""
                    fkTable = ""
                    fkAlias = ""
                    fkColumn = ""
                    fkName = ""
                    fkShowAs = ""
                    'Handle Recursive Foreign keys
                    Dim nodes As XmlNodeList = colDef.SelectNodes("./" & _FK_DEFINITION)
                    Dim fk As XmlElement
                    ' Each foreignKey element is read child by child, and only the recognised
                    ' element names are kept.
                    For Each fk In nodes
                        Dim child As XmlElement
                        For Each child In fk
                            Select Case child.Name
                                Case _FKNAME : fkName = child.InnerText
                                Case _FKOWNER : fkOwner = child.InnerText
                                Case _FKTABLE
                                    fkTable = child.InnerText
                                    fkAlias = fkTable.Replace(" "c, "_"c) & "_"
                                Case _FKCOLUMN : fkColumn = child.InnerText
                                Case _FK_SHOW_AS : fkShowAs = child.InnerText
                            End Select
                        Next
                        ' A nested definition without a name is skipped; one with a name either
                        ' creates a new key or adds this column to an existing key of that name.
                        If Len(fkName) > 0 Then
                            UpdateForeignKey(tableDef, fkName, fkTable, fkColumn, fkShowAs, col)
                        End If
                        ' The values are cleared again so a later foreignKey element cannot
                        ' inherit this one's table, column or display values.
                        fkTable = ""
                        fkAlias = ""
                        fkColumn = ""
                        fkName = ""
                        fkShowAs = ""
                    Next
                Next
                ' The assignment replaces the column array in a single step after all columns are
                ' built.
                tableDef.Columns = CType(columnArrayList.ToArray(GetType(BaseColumn)), BaseColumn())

                'Set concurrency method
                Dim concurrencyMethod As String = GetConCurrencyMethod()
                ' A checksum is set up only when ConcurrencyMethod has text; without it
                ' tableDef.CheckSum stays as it was.
                If Len(concurrencyMethod) > 0 Then
                    Dim cs As CheckSum = New CheckSum(tableDef, CheckSum.ToCheckSumMethod(concurrencyMethod), tableDef.IsReadOnly)
                    tableDef.CheckSum = cs
                End If
#Region "Exception Handling"
            Catch e As Exception
                ' The message includes at most the first 100 characters of the XML, with quotes
                ' doubled, so `<a x="1">` appears as `"<a x=""1"">..."`.
                Dim innerXMLStr As String = "Nothing"
                If Not IsNothing(GetXML()) Then
                    innerXMLStr = """" & Left(GetXML().Replace("""", """"""), 100) & """..."
                End If
                Dim errstr As String = String.Format("Error in {0}.InitializeTableDefinition(<object>).  InnerXml = {1}.", Me.GetType().ToString(), innerXMLStr)
                MiscUtils.LogGalvaVikEvent(errstr & vbCrLf & e.ToString(), EventLogEntryType.Warning)
                ' The event is logged as a warning and then rethrown, wrapping the original
                ' exception so callers still see the failure.
                Throw New Exception(errstr, e)
            End Try
#End Region
        End Sub

#Region "Methods and properties to support Foreign Tables "
        Private Sub UpdateForeignKey(ByVal tableDef As TableDefinition, _
                                     ByVal colFKName As String, _
                                     ByVal colFKTable As String, _
                                     ByVal colFKColumn As String, _
                                     ByVal colFKDisplay As String, _
                                     ByVal col As BaseColumn)


            Try
                ' Keys are matched by name, so several columns naming the same key form one
                ' multi-column relationship.
                Dim fk As ForeignKey = tableDef.GetForeignKeyByKeyName(colFKName)
                If IsNothing(fk) Then
                    Dim ftd As TableDefinition
                    ' A key pointing at this table's own name or class name uses tableDef itself,
                    ' which avoids creating the table while it is still being built.
                    If colFKTable = tableDef.Name Or colFKTable = tableDef.TableClassName Then
                        ftd = tableDef
                    Else
                        ftd = GetForeignTableDefinition(tableDef, colFKTable)
                    End If
                    ' The new key is registered on the table before the relationship is added, so
                    ' the next column with this name finds it.
                    fk = New ForeignKey(colFKName, tableDef, ftd)
                    tableDef.ForeignKeys.Add(fk)
                End If
                fk.AddRelationship(col, colFKColumn, colFKDisplay)
            Catch e As Exception
                ' Any failure, including a foreign table that cannot be created, is rethrown
                ' wrapped with this message.
                Throw New Exception("Error updating Foreign Key.", e)
            End Try
        End Sub

        Protected Overridable Function GetForeignTableDefinition(ByVal tableDef As TableDefinition, ByVal foreignTableName As String) As TableDefinition
            ' A cache miss creates a TableAccess for the name and takes its definition; this
            ' method does not add the result to the cache.
            Dim ftd As TableDefinition = GetCachedForeignTableDefinition(foreignTableName)
            If IsNothing(ftd) Then
                ftd = TableAccess.CreateInstance(foreignTableName).TableDefinition
            End If
            Return ftd
        End Function

        ''' <summary>
        ''' One cache is shared by every instance for the life of the process, keyed by table class
        ''' name, until ClearCachedForeignTableDefinitions empties it.
        ''' </summary>
        Private Shared _ForeignTableDefinitionCache As Hashtable = New Hashtable(10)
        Protected Shared Function GetCachedForeignTableDefinition(ByVal foreignTableName As String) As TableDefinition
            ' The Hashtable indexer returns Nothing for a missing key, which
            ' GetForeignTableDefinition treats as a cache miss.
            Return _ForeignTableDefinitionCache(foreignTableName)
        End Function

        Protected Shared Sub SetCachedForeignTableDefinition(ByVal foreignTableName As String, ByVal td As TableDefinition)
            ' Assigning through the indexer overwrites an entry with the same name instead of
            ' throwing on a duplicate key.
            _ForeignTableDefinitionCache(foreignTableName) = td
        End Sub


        Protected Shared Sub ClearCachedForeignTableDefinitions()
            ' After clearing, each lookup falls back to creating the table again until entries are
            ' cached anew.
            _ForeignTableDefinitionCache.Clear()
        End Sub

#End Region
    End Class

End Namespace
