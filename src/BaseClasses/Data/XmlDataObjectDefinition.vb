' Converts query and record pieces to and from XmlElement nodes: columns, column operations, order
' and group items, string and boolean lists, record values and tables. The short tag and attribute
' names are defined as constants here. Every serializer builds its nodes through
' MakeXmlElementNode, so they all share the per-thread document and can be appended to one another
' freely. Column serializers store the owning table as a serialized string attribute next to the
' column's unique name, and deserializers rebuild the table to look the column up again. Record
' values can pass through Utils.NetUtils.Encrypt and Decrypt, and both directions must use the
' same flag.
Imports System.Xml
Imports BaseClasses.Data

Namespace BaseClasses.Data
    ''' <summary>
    ''' Every member is Shared, so the class is used without instances; its only state is the
    ''' per-thread document, which derived classes can also reach.
    ''' </summary>
    Public Class XmlDataObjectDefinition

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Define Tag Constants for XML
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        Public Const IML_ATTRIBUTE_NAME As String = "Name"
        ''' <summary>
        ''' Every element made by MakeXmlElementNode is owned by this document, one per thread. To place
        ''' such an element into another XmlDocument it must first go through ImportNode, because
        ''' AppendChild across documents throws.
        ''' </summary>
        <ThreadStatic> Protected Shared doc As New XmlDocument()
        ''' <summary>
        ''' The "tu" attribute holds a whole BaseTable serialized by BaseTable.SerializeToXml; the
        ''' column, column-operation and table methods below write it, and
        ''' BaseTable.DeserializeFromXml reads it back.
        ''' </summary>
        Public Const IML_TAG_TABLE_UTILS As String = "tUt"
        Public Const IML_ATTRIBUTE_TABLE_UTILS As String = "tu"
        Public Const IML_ATTRIBUTE_APP_ID As String = "appId"
        Public Const IML_ATTRIBUTE_TABLE_NAME As String = "tName"

        ''' <summary>
        ''' "cUN" carries BaseColumn.UniqueName, which is resolved through
        ''' ColumnList.GetByUniqueName; "cOp" carries an operation enum as its integer text.
        ''' </summary>
        Public Const IML_ATTRIBUTE_COLUMN_UNIQUE_NAME As String = "cUN"
        Public Const IML_ATTRIBUTE_COLUMNOP_OPERATION As String = "cOp"
        Public Const IML_ATTRIBUTE_ENABLED As String = "enabled"
        ''' <summary>
        ''' "Cols" wraps both plain column lists and column-operation lists, and "Col" tags each
        ''' item of either kind, so the element alone doesn't tell which deserializer applies.
        ''' </summary>
        Public Const IML_TAG_COLUMNS As String = "Cols"
        Public Const IML_TAG_COLUMN As String = "Col"
        Public Const IML_TAG_ORDER_COLUMNS As String = "OrdCols"
        Public Const IML_TAG_ORDER_COLUMN As String = "OrdCol"
        Public Const IML_TAG_GROUP_COLUMNS As String = "GrpCols"
        Public Const IML_TAG_GROUP_COLUMN As String = "GrpCol"
        Public Const IML_TAG_COLUMN_VALUE As String = "ColVal"
        Public Const IML_TAG_COLUMN_PARAMETER As String = "ColParam"

        Public Const IML_TAG_ROOT As String = "rootnode"

        Public Const IML_TAG_COLUMN_CHANGED As String = "ColumnChanged"
        Public Const IML_TAG_COLUMNS_CHANGED As String = "ColumnsChanged"
        Public Const IML_TAG_IS_AUTO_SAVED_ENABLED = "isAutoSavedEnabled"
        Public Const IML_TAG_IS_EXISTING_IN_DATABASE = "isExistingInDatabase"
        Public Const IML_TAG__IS_SAVED = "isSaved"
        Public Const IML_TAG_IS_VALID = "isValid"
        Public Const IML_TAG_IS_WRITABLE = "isWritable"
        Public Const IML_TAG_PRIMARY_KEY_VALUE = "primaryKeyValue"
        Public Const IML_TAG_CHECKSUM_VALUE = "CheckSumValue"
        Public Const IML_TAG_COLUMN_VALUES = "ColumnValues"
        Public Const IML_TAG_TABLEACCESS = "tableAccess"
        Public Const IML_TAG_RECORDVALUE = "RecordValue"
        Public Const IML_TAG_REQUESTED_SELECTION = "requestedSelection"
        Public Const IML_TAG_WORKING_SELECTION = "workingSelection"
        Public Const IML_TAG_DISTINCT_SELECTION = "distinctSelection"
        Public Const IML_TAG_JOIN = "join"
        Public Const IML_TAG_FILTER = "filter"

        Public Const IML_TAG_GROUPBY = "groupBy"
        Public Const IML_TAG_ORDERBY = "OrderBy"
        Public Const IML_TAG_GEOORDERBY = "GeoOrderBy"
        Public Const IML_TAG_START_INDEX = "startIndex"
        Public Const IML_TAG_PAGE_SIZE = "pageSize"
        Public Const IML_TAG_TOTAL_ROWS = "totalRows"
        Public Const IML_TAG_IS_VIRTUAL_DATASOURCE = "isVirtualDataSource"
        ''' <summary>
        ''' Despite the JSON and ATTRIBUTE wording, these are the names of the two child elements
        ''' written under each ColVal by the record value serializer.
        ''' </summary>
        Public Const IML_JSON_ATTRIBUTE_VALUE = "Value"
        Public Const IML_JSON_ATTRIBUTE_VALUE_TYPE = "ValueType"

        ''' <summary>
        ''' The shared constructor runs once, on whichever thread first touches the class, so only
        ''' that thread's document gets PreserveWhitespace here; GetDoc applies the same setting on
        ''' other threads.
        ''' </summary>
        Shared Sub New()
            doc.PreserveWhitespace = True
        End Sub

        ''' <summary>
        ''' Deserializes values from a XmlElement node
        ''' </summary>
        Public Shared Function DeserializeElementNode(myRoot As XmlElement, parentTag As String) As String
            ' Stays "" when the root is Nothing or has no child of that name, so callers can't
            ' tell a missing tag from an empty one.
            Dim valueStr As String = ""

            If Not IsNothing(myRoot) Then
                ' The XmlNode indexer returns the first direct child element with this name, so
                ' deeper descendants are not found. For example, with <r><a>x</a></r> and
                ' parentTag "a" the result is "x".
                Dim myElement As XmlElement = myRoot(parentTag)
                If Not IsNothing(myElement) Then
                    valueStr = myElement.InnerText
                End If
            End If

            Return valueStr
        End Function

        Public Shared Function MakeXmlElementNode(tag As String, innerText As String) As XmlElement
            ' The element is created but not attached anywhere; its owner is this thread's
            ' document, which lets results from different serializers be appended together on the
            ' same thread.
            Dim myElement As XmlElement = GetDoc().CreateElement(tag)
            ' When innerText is Nothing the assignment is skipped, and the element is returned
            ' with no children.
            If Not IsNothing(innerText) Then
                myElement.InnerText = innerText
            End If
            Return myElement
        End Function

        Public Shared Function MakeXmlElementNode(tag As String) As XmlElement
            Return MakeXmlElementNode(tag, Nothing)
        End Function

        Private Shared Function GetDoc() As XmlDocument
            ' A ThreadStatic field is initialized only on the thread that ran the shared
            ' constructor, and every other thread starts with Nothing, so this creates that
            ' thread's document lazily with the same whitespace setting.
            If IsNothing(doc) Then
                doc = New XmlDocument()
                doc.PreserveWhitespace = True
            End If
            Return doc
        End Function

        ' this function works only for lists
        Public Shared Function DeserializeColumnsFromXmlElement(columnsElement As XmlElement) As BaseColumn()
            ' Children must be elements, since the loop variable is typed XmlElement. Items whose
            ' deserializer returns Nothing are dropped, so the result can be shorter than the
            ' child count.
            Dim columnArrList As New ArrayList

            If Not IsNothing(columnsElement) Then
                Dim column As BaseColumn
                Dim node As XmlElement

                For Each node In columnsElement.ChildNodes
                    If Not IsNothing(node) Then
                        column = DeserializeColumnFromXmlElement(node)
                        If Not IsNothing(column) Then
                            columnArrList.Add(column)
                        End If
                    End If
                Next
            End If

            ' ToArray with the element type yields a real BaseColumn array instead of an Object
            ' array, so it converts to the return type.
            Return columnArrList.ToArray(GetType(BaseColumn))
        End Function

        Public Shared Function SerializeColumnsToXmlElement(columnsArray() As BaseColumn) As XmlElement
            ' A Nothing array gives an empty Cols element. Nothing entries are skipped, so item
            ' positions are not kept in the output.
            Dim outerEl As XmlElement = MakeXmlElementNode(IML_TAG_COLUMNS)

            If Not IsNothing(columnsArray) Then
                Dim column As BaseColumn
                Dim el As XmlElement
                For Each column In columnsArray
                    If Not IsNothing(column) Then
                        el = SerializeColumnToXmlElement(column)
                        outerEl.AppendChild(el)
                    End If
                Next
            End If

            Return outerEl
        End Function

        Public Shared Function DeserializeColumnFromXmlElement(columnElement As XmlElement) As BaseColumn
            Dim column As BaseColumn = Nothing
            ' A Nothing element gives Nothing. Otherwise the table is rebuilt from its serialized
            ' string, and the column is taken from that table definition's ColumnList by unique
            ' name, not constructed anew.
            If Not IsNothing(columnElement) Then
                Dim BaseTable As BaseTable
                BaseTable = BaseTable.DeserializeFromXml(columnElement.GetAttribute(IML_ATTRIBUTE_TABLE_UTILS))
                Dim UniqueName As String = columnElement.GetAttribute(IML_ATTRIBUTE_COLUMN_UNIQUE_NAME)
                column = BaseTable.TableDefinition.ColumnList.GetByUniqueName(UniqueName)
            End If
            Return column
        End Function

        Public Shared Function SerializeColumnToXmlElement(column As BaseColumn) As XmlElement
            ' Always tagged Col; a Nothing column yields a bare <Col/> with no attributes.
            Dim element As XmlElement = MakeXmlElementNode(IML_TAG_COLUMN)
            If Not IsNothing(column) Then
                ' The table is obtained through the column's TableDefinition.CreateBaseTable, so
                ' the deserializer can rebuild it and find the same column by name.
                element.SetAttribute(IML_ATTRIBUTE_TABLE_UTILS, BaseTable.SerializeToXml(column.TableDefinition.CreateBaseTable))
                element.SetAttribute(IML_ATTRIBUTE_COLUMN_UNIQUE_NAME, column.UniqueName)
            End If
            Return element
        End Function

        ' this function works only for lists
        Public Shared Function DeserializeSqlColumnOperationsFromXmlElement(columnsElement As XmlElement) As SqlBuilderColumnOperation()
            ' Follows the same pattern as DeserializeColumnsFromXmlElement: element children only,
            ' and Nothing results are skipped.
            Dim columnArrList As New ArrayList

            If Not IsNothing(columnsElement) Then
                Dim node As XmlElement
                Dim columnOp As SqlBuilderColumnOperation

                For Each node In columnsElement.ChildNodes
                    If Not IsNothing(node) Then
                        columnOp = DeserializeSqlColumnOperationFromXmlElement(node)
                        If Not IsNothing(columnOp) Then
                            columnArrList.Add(columnOp)
                        End If
                    End If
                Next
            End If

            Return columnArrList.ToArray(GetType(SqlBuilderColumnOperation))
        End Function

        Public Shared Function SerializeSqlColumnOperationsToXmlElement(columnOpsArray() As SqlBuilderColumnOperation) As XmlElement
            ' Uses the same Cols wrapper as plain columns; each item also gets the cOp attribute.
            Dim outerEl As XmlElement = MakeXmlElementNode(IML_TAG_COLUMNS)

            If Not IsNothing(columnOpsArray) Then
                Dim columnOp As SqlBuilderColumnOperation
                Dim el As XmlElement
                For Each columnOp In columnOpsArray
                    If Not IsNothing(columnOp) Then
                        el = SerializeSqlColumnOperationToXmlElement(columnOp)
                        outerEl.AppendChild(el)
                    End If
                Next
            End If

            Return outerEl
        End Function

        Public Shared Function DeserializeSqlColumnOperationFromXmlElement(columnOpElement As XmlElement) As SqlBuilderColumnOperation
            Dim columnOp As SqlBuilderColumnOperation = Nothing
            Dim column As BaseColumn
            If Not IsNothing(columnOpElement) Then
                Dim BaseTable As BaseTable
                BaseTable = BaseTable.DeserializeFromXml(columnOpElement.GetAttribute(IML_ATTRIBUTE_TABLE_UTILS))
                Dim UniqueName As String = columnOpElement.GetAttribute(IML_ATTRIBUTE_COLUMN_UNIQUE_NAME)
                ' CInt parses the integer text written by SerializeSqlColumnOperationToXmlElement.
                ' CType then maps it onto the enum, so cOp="2" becomes the OperationType member
                ' whose value is 2.
                Dim op As Integer = CInt(columnOpElement.GetAttribute(IML_ATTRIBUTE_COLUMNOP_OPERATION))
                column = BaseTable.TableDefinition.ColumnList.GetByUniqueName(UniqueName)
                Dim columnOperation As SqlBuilderColumnOperation.OperationType
                columnOperation = CType(op, SqlBuilderColumnOperation.OperationType)
                columnOp = New SqlBuilderColumnOperation(column, columnOperation)
            End If
            Return columnOp
        End Function

        Public Shared Function SerializeSqlColumnOperationToXmlElement(columnOp As SqlBuilderColumnOperation) As XmlElement
            Dim element As XmlElement = MakeXmlElementNode(IML_TAG_COLUMN)
            If Not IsNothing(columnOp) Then
                element.SetAttribute(IML_ATTRIBUTE_TABLE_UTILS, BaseTable.SerializeToXml(columnOp.Column.TableDefinition.CreateBaseTable))
                element.SetAttribute(IML_ATTRIBUTE_COLUMN_UNIQUE_NAME, columnOp.Column.UniqueName)
                ' The enum is stored as its number, so renumbering OperationType members would
                ' change the meaning of already serialized data.
                element.SetAttribute(IML_ATTRIBUTE_COLUMNOP_OPERATION, CInt(columnOp.Operation).ToString())
            End If
            Return element
        End Function

        ' this function works only for lists
        Public Shared Function DeserializeOrderColumnsFromXmlElement(columnsElement As XmlElement) As OrderByItem()
            ' Each child is passed whole, tag included, as an OuterXml string to
            ' OrderByItem.DeSerializeFromXml; this method doesn't interpret the item's contents.
            Dim columnArrList As New ArrayList

            If Not IsNothing(columnsElement) Then
                Dim column As OrderByItem
                Dim node As XmlElement

                For Each node In columnsElement.ChildNodes
                    If Not IsNothing(node) Then
                        column = OrderByItem.DeSerializeFromXml(node.OuterXml)
                        If Not IsNothing(column) Then
                            columnArrList.Add(column)
                        End If
                    End If
                Next
            End If

            Return columnArrList.ToArray(GetType(OrderByItem))
        End Function

        ''' <summary>
        ''' Follows the same pattern as the order columns, but delegates each child's OuterXml to
        ''' GroupByItem.DeSerializeFromXml.
        ''' </summary>
        Public Shared Function DeserializeGroupByColumnsFromXmlElement(columnsElement As XmlElement) As GroupByItem()
            Dim columnArrList As New ArrayList

            If Not IsNothing(columnsElement) Then
                Dim column As GroupByItem
                Dim node As XmlElement

                For Each node In columnsElement.ChildNodes
                    If Not IsNothing(node) Then
                        column = GroupByItem.DeSerializeFromXml(node.OuterXml)
                        If Not IsNothing(column) Then
                            columnArrList.Add(column)
                        End If
                    End If
                Next
            End If

            Return columnArrList.ToArray(GetType(GroupByItem))
        End Function

        'serializes the multiple order by columns.
        Public Shared Function SerializeOrderColumnsToXmlElement(ByVal columnsArray As SqlBuilderSortDirection()) As XmlElement
            ' Each SqlBuilderSortDirection serializes itself under the OrdCol tag inside OrdCols.
            ' columnsArray must not be Nothing, because only its entries are checked.
            Dim serializedColumn As XmlElement
            Dim columnElement As XmlElement

            serializedColumn = MakeXmlElementNode(IML_TAG_ORDER_COLUMNS)
            For Each column As SqlBuilderSortDirection In columnsArray
                If Not IsNothing(column) Then
                    columnElement = column.SerializeToXml(IML_TAG_ORDER_COLUMN)
                    serializedColumn.AppendChild(columnElement)
                End If
            Next column

            Return serializedColumn
        End Function

        ''' <summary>
        ''' Same shape as the overload above, OrdCols holding OrdCol items. Here too the array
        ''' itself must be non-Nothing, and Nothing entries are skipped.
        ''' </summary>
        Public Shared Function SerializeOrderColumnsToXmlElement(columnsArray() As OrderByItem) As XmlElement
            Dim outerEl As XmlElement = MakeXmlElementNode(IML_TAG_ORDER_COLUMNS)

            Dim column As OrderByItem
            Dim el As XmlElement
            For Each column In columnsArray
                If Not IsNothing(column) Then
                    el = column.SerializeToXml(IML_TAG_ORDER_COLUMN)
                    outerEl.AppendChild(el)
                End If
            Next
            Return outerEl
        End Function

        Public Shared Function SerializeGroupByColumnsToXmlElement(columnsArray() As GroupByItem) As XmlElement
            ' Group items go under GrpCols, each serialized by the item itself with the GrpCol
            ' tag; columnsArray must be non-Nothing.
            Dim outerEl As XmlElement = MakeXmlElementNode(IML_TAG_GROUP_COLUMNS)

            Dim column As GroupByItem
            Dim el As XmlElement
            For Each column In columnsArray
                If Not IsNothing(column) Then
                    el = column.SerializeToXml(IML_TAG_GROUP_COLUMN)
                    outerEl.AppendChild(el)
                End If
            Next
            Return outerEl
        End Function

        Public Shared Function DeserializeStringsFromXmlElement(myRoot As XmlElement, parentTag As String, nodeTag As String) As String()
            Dim stringArrayList As New ArrayList

            ' OrElse stops before the indexer runs on a Nothing root; either condition gives an
            ' empty array.
            If Not (IsNothing(myRoot) OrElse IsNothing(myRoot(parentTag))) Then
                Dim valueData As String
                Dim myElement As XmlElement = myRoot.Item(parentTag)
                Dim node As XmlElement
                ' Every child element of parentTag adds its InnerText, in document order and
                ' whatever its tag is.
                For Each node In myElement.ChildNodes
                    If Not IsNothing(node) Then
                        valueData = node.InnerText
                        stringArrayList.Add(valueData)
                    End If
                Next
            End If

            Return stringArrayList.ToArray(GetType(String))

        End Function

        Public Shared Function SerializeStringsToXmlElement(stringArray() As String, parentTag As String, nodeTag As String) As XmlElement
            ' Order is preserved, and stringArray must not be Nothing. A Nothing entry becomes an
            ' empty element, so {"a", Nothing} is written as <p><n>a</n><n/></p> and reads back as
            ' {"a", ""}.
            Dim myElement As XmlElement = MakeXmlElementNode(parentTag)

            Dim i As Integer = 0
            Dim myStr As String
            Dim node As XmlElement
            For Each myStr In stringArray
                node = MakeXmlElementNode(nodeTag, myStr)
                myElement.AppendChild(node)
                i += 1
            Next myStr
            Return myElement
        End Function

        Public Shared Function SerializeBooleansToXmlElement(booleanArray() As Boolean, parentTag As String, nodeTag As String) As XmlElement
            Dim myElement As XmlElement = MakeXmlElementNode(parentTag)

            Dim myBoolean As Boolean
            Dim node As XmlElement
            For Each myBoolean In booleanArray
                ' CStr of a Boolean gives "True" or "False", so True becomes <n>True</n>.
                node = MakeXmlElementNode(nodeTag, CStr(myBoolean))
                myElement.AppendChild(node)
            Next myBoolean
            Return myElement
        End Function

        Public Shared Function DeserializeBooleansFromXmlElement(myRoot As XmlElement, parentTag As String, nodeTag As String) As Boolean()
            Dim boolArray As New ArrayList

            If Not (IsNothing(myRoot) OrElse IsNothing(myRoot(parentTag))) Then
                Dim valueBoolean As Boolean
                Dim myElement As XmlElement = myRoot.Item(parentTag)
                Dim node As XmlElement
                For Each node In myElement.ChildNodes
                    If Not IsNothing(node) Then
                        ' CBool parses the "True"/"False" text written by
                        ' SerializeBooleansToXmlElement; text it can't convert throws instead of
                        ' being skipped.
                        valueBoolean = CBool(node.InnerText)
                        boolArray.Add(valueBoolean)
                    End If
                Next
            End If

            Return boolArray.ToArray(GetType(Boolean))

        End Function

        ''' <summary>
        ''' Produces RecordValue &gt; ColumnValues &gt; one ColVal per column, each holding Value
        ''' and ValueType children, followed by CheckSumValue. Every column gets a ColVal even when
        ''' empty, so positions survive and the deserializer can size the record from the ColVal
        ''' count.
        ''' </summary>
        Public Shared Function SerializeRecordValueToXmlElement(rv As RecordValue, Optional encrypt As Boolean = True) As XmlElement
            Dim recordElement As XmlElement = MakeXmlElementNode(IML_TAG_RECORDVALUE)
            Dim columnValuesElement As XmlElement
            Dim columnValueElement As XmlElement
            Dim valueElement As XmlElement
            Dim typeElement As XmlElement

            columnValuesElement = MakeXmlElementNode(IML_TAG_COLUMN_VALUES)
            For i As Integer = 0 To rv.ColumnValues.Length - 1
                columnValueElement = MakeXmlElementNode(IML_TAG_COLUMN_VALUE)

                ' proceed only if the Value node is not empty
                If Not IsNothing(rv.ColumnValues(i)) AndAlso Not IsNothing(rv.ColumnValues(i).Value) Then
                    Dim myValue As String = ""
                    Dim myValueType As String = ""
                    ' Values of type Object are treated as byte arrays and Base64-encoded. All
                    ' other values are flattened with ToString and labelled String, so an integer
                    ' 42 comes back from the deserializer as the string "42".
                    If rv.ColumnValues(i).ValueType = TypeCode.Object Then
                        myValue = Convert.ToBase64String(CType(rv.ColumnValues(i).Value, Byte()))
                        myValueType = TypeCode.Object.ToString()
                    Else
                        myValue = rv.ColumnValues(i).Value.ToString()
                        myValueType = TypeCode.String.ToString()
                    End If

                    ' The flag encrypts the value text and the type text alike;
                    ' DeserializeRecordValueFromXmlElement must get the matching decrypt flag, or
                    ' it compares ciphertext against "Object".
                    If encrypt Then
                        valueElement = MakeXmlElementNode(IML_JSON_ATTRIBUTE_VALUE, Utils.NetUtils.Encrypt(myValue))
                        typeElement = MakeXmlElementNode(IML_JSON_ATTRIBUTE_VALUE_TYPE, Utils.NetUtils.Encrypt(myValueType))
                    Else
                        valueElement = MakeXmlElementNode(IML_JSON_ATTRIBUTE_VALUE, myValue)
                        typeElement = MakeXmlElementNode(IML_JSON_ATTRIBUTE_VALUE_TYPE, myValueType)
                    End If
                Else
                    ' A Nothing column or value writes both children empty; the deserializer turns
                    ' an empty Value back into Nothing without reading the type.
                    valueElement = MakeXmlElementNode(IML_JSON_ATTRIBUTE_VALUE, "")
                    typeElement = MakeXmlElementNode(IML_JSON_ATTRIBUTE_VALUE_TYPE, "")
                End If

                columnValueElement.AppendChild(valueElement)
                columnValueElement.AppendChild(typeElement)

                columnValuesElement.AppendChild(columnValueElement)
            Next

            recordElement.AppendChild(columnValuesElement)

            Dim checkSumValueElement As XmlElement
            ' The checksum is stored as the text of its Value, or as "" when absent; the
            ' deserializer passes that text to the CheckSumValue constructor.
            If IsNothing(rv.CheckSumValue) Then
                checkSumValueElement = MakeXmlElementNode(IML_TAG_CHECKSUM_VALUE, "")
            Else
                checkSumValueElement = MakeXmlElementNode(IML_TAG_CHECKSUM_VALUE, rv.CheckSumValue.Value.ToString())
            End If
            recordElement.AppendChild(checkSumValueElement)
            Return recordElement
        End Function

        Public Shared Function DeserializeRecordValueFromXmlElement(myRoot As XmlElement, parentTag As String, Optional decrypt As Boolean = True) As RecordValue
            Dim myElement As XmlElement
            ' A missing root or tag doesn't give Nothing; callers always receive a RecordValue
            ' object, built here with a length of 1.
            If IsNothing(myRoot) OrElse IsNothing(myRoot(parentTag)) Then
                Return New RecordValue(1)
            Else
                myElement = myRoot.Item(parentTag)
                Dim recordNode As XmlNodeList = myElement.ChildNodes

                ' This expects the ColumnValues and CheckSumValue children that
                ' SerializeRecordValueToXmlElement always writes; the record length is the number
                ' of ColVal children.
                Dim columnValuesElement As XmlElement = myElement.Item(IML_TAG_COLUMN_VALUES)
                Dim length As Integer = columnValuesElement.ChildNodes.Count

                Dim Record As New RecordValue(length)
                Dim RecordNumber As Integer = 0
                Dim columnValueElement As XmlNode
                Dim typeElement As XmlElement
                Dim valueElement As XmlElement
                Dim decodedValue As String
                Dim decodedType As String
                For i As Integer = 0 To length - 1
                    ' RecordNumber advances in step with i, so slot i always corresponds to the
                    ' i-th ColVal.
                    Record.ColumnValues(RecordNumber) = New ColumnValue()
                    columnValueElement = columnValuesElement.ChildNodes.Item(i)
                    typeElement = columnValueElement.Item(IML_JSON_ATTRIBUTE_VALUE_TYPE)
                    valueElement = columnValueElement.Item(IML_JSON_ATTRIBUTE_VALUE)

                    ' proceed only if the Value node is not empty
                    If String.IsNullOrEmpty(valueElement.InnerText) Then
                        Record.ColumnValues(RecordNumber).Value = Nothing
                    Else
                        decodedValue = ""
                        decodedType = ""
                        If decrypt Then
                            decodedValue = Utils.NetUtils.Decrypt(valueElement.InnerText)
                            decodedType = Utils.NetUtils.Decrypt(typeElement.InnerText)
                        Else
                            decodedValue = valueElement.InnerText
                            decodedType = typeElement.InnerText
                        End If

                        ' Only the text "Object", the name of TypeCode.Object, selects Base64
                        ' decoding; every other type keeps the value as a string.
                        If decodedType = TypeCode.Object.ToString() Then
                            Try
                                Record.ColumnValues(RecordNumber).Value = Convert.FromBase64String(decodedValue)
                            Catch ex As Exception
                                Try
                                    ' The retry reads spaces as '+', the Base64 character that
                                    ' turns into a space when text goes through URL form decoding.
                                    ' If that also fails, the value becomes Nothing instead of the
                                    ' exception spreading.
                                    Record.ColumnValues(RecordNumber).Value = Convert.FromBase64String(decodedValue.Replace(" ", "+"))
                                Catch ex1 As Exception
                                    Record.ColumnValues(RecordNumber).Value = Nothing
                                End Try
                            End Try
                        Else
                            Record.ColumnValues(RecordNumber).Value = decodedValue
                        End If
                    End If
                    RecordNumber += 1
                Next

                Dim checkSumValueElement As XmlElement = myElement.Item(IML_TAG_CHECKSUM_VALUE)
                ' Empty checksum text restores Nothing, mirroring the serializer's "" for a
                ' missing checksum.
                If String.IsNullOrEmpty(checkSumValueElement.InnerText) Then
                    Record.CheckSumValue = Nothing
                Else
                    Record.CheckSumValue = New CheckSumValue(checkSumValueElement.InnerText)
                End If

                Return Record
            End If
        End Function

        Public Shared Function DeserializeBaseTableFromXmlElement(myRoot As XmlElement, parentTag As String) As BaseTable
            Dim BaseTable As BaseTable = Nothing
            ' Gives Nothing when the root, the tag or the tu attribute is missing. GetAttribute
            ' returns "" for a missing attribute, so Len is 0 and no table is deserialized.
            If Not (IsNothing(myRoot) OrElse IsNothing(myRoot(parentTag))) Then
                Dim myElement As XmlElement = myRoot.Item(parentTag)
                Dim value As String = myElement.GetAttribute(IML_ATTRIBUTE_TABLE_UTILS)
                If Len(value) > 0 Then
                    BaseTable = BaseTable.DeserializeFromXml(value)
                End If
            End If

            Return BaseTable
        End Function

        Public Shared Function SerializeBaseTableToXmlElement(BaseTable As BaseTable, parentTag As String) As XmlElement
            ' The element is always returned, but tu is set only for a non-Nothing table, which is
            ' what the deserializer's length check relies on.
            Dim myElement As XmlElement = MakeXmlElementNode(parentTag)
            If Not IsNothing(BaseTable) Then
                myElement.SetAttribute(IML_ATTRIBUTE_TABLE_UTILS, Data.BaseTable.SerializeToXml(BaseTable))
            End If
            Return myElement
        End Function

        Public Shared Function MakeXmlElementFromString(myXmlStr As String) As XmlElement
            ' A new document is used rather than the per-thread one, so the returned element
            ' belongs to myXmlDoc and needs ImportNode before it can join elements from
            ' MakeXmlElementNode.
            Dim myXmlDoc As New XmlDocument()
            myXmlDoc.PreserveWhitespace = True
            ' With no resolver, external resources that a DTD refers to are not fetched while
            ' loading.
            myXmlDoc.XmlResolver = Nothing
            ' Malformed text makes LoadXml throw, and the exception is not caught here.
            myXmlDoc.LoadXml(myXmlStr)
            ' The root element is returned even when an XML declaration, a comment, or leading
            ' whitespace comes before it.
            Return myXmlDoc.DocumentElement
        End Function


    End Class
End Namespace
