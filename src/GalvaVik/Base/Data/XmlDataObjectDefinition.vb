' Converts column lists, SQL column operations, sort directions, string lists and table access
' objects to and from XML elements, and reads text out of named child elements. Serializers build
' their elements through MakeXmlElementNode on the per-thread shared document and store a column
' as two attributes: the serialized XML of a table access for the column's table, and the column's
' unique name. Deserializers rebuild a table access from the first attribute and look the column
' up in its column list by the second. The plural methods wrap the singular ones: writing makes a
' container element and appends one child per non-Nothing item, and reading skips children that
' give back Nothing.
Imports System.Xml

Namespace GalvaVik.Base.Data

    Public Class XmlDataObjectDefinition

        Public Const IML_ATTRIBUTE_NAME As String = "Name"

        ''' <summary>
        ''' Every element made by MakeXmlElementNode belongs to this document, one per thread. Appending
        ''' such an element to a node of another document throws unless the element is first
        ''' imported there.
        ''' </summary>
        <ThreadStatic()> Protected Shared doc As XmlDocument

        Public Const IML_TAG_TABLE_UTILS As String = "tUt"
        ''' <summary>
        ''' Holds the string from TableAccess.SerializeToXml, which the Deserialize methods pass
        ''' back to TableAccess.DeserializeFromXml.
        ''' </summary>
        Public Const IML_ATTRIBUTE_TABLE_UTILS As String = "tu"

        Public Const IML_ATTRIBUTE_APP_ID As String = "appId"
        Public Const IML_ATTRIBUTE_TABLE_NAME As String = "tName"

        ''' <summary>
        ''' Key used with ColumnList.GetByUniqueName to find the column again inside the rebuilt
        ''' table definition.
        ''' </summary>
        Public Const IML_ATTRIBUTE_COLUMN_UNIQUE_NAME As String = "cUN"
        ''' <summary>
        ''' Holds the integer value of SqlBuilderColumnOperation.OperationType as decimal text.
        ''' </summary>
        Public Const IML_ATTRIBUTE_COLUMNOP_OPERATION As String = "cOp"
        Public Const IML_ATTRIBUTE_ENABLED As String = "enabled"

        Public Const IML_TAG_COLUMNS As String = "Cols"             ' includes single & multiple column operations
        Public Const IML_TAG_COLUMN As String = "Col"
        Public Const IML_TAG_ORDER_COLUMNS As String = "OrdCols"
        Public Const IML_TAG_ORDER_COLUMN As String = "OrdCol"
        Public Const IML_TAG_COLUMN_VALUE As String = "ColVal"
        Public Const IML_TAG_COLUMN_PARAMETER As String = "ColParam"

        ''' <summary>
        ''' A shared constructor runs once, on whichever thread first uses the class, and doc is
        ''' ThreadStatic, so only that thread sees this document. Every other thread starts with doc
        ''' set to Nothing, which is why MakeXmlElementNode repeats the creation.
        ''' </summary>
        Shared Sub New()
            doc = New XmlDocument()
            doc.PreserveWhitespace = True
        End Sub

        ' Deserializes an XML Node 
        Public Shared Function DeserializeElementNode( _
                                    ByVal myRoot As XmlElement, _
                                    ByVal parentTag As String) As String
            Dim myElement As XmlElement
            Dim retVal As String = ""

            If Not IsNothing(myRoot) Then
                ' Item returns the first direct child element with that name, so deeper
                ' descendants and later duplicates are ignored. A missing root or child yields "",
                ' the same as an element with empty text.
                myElement = myRoot.Item(parentTag)
                If Not IsNothing(myElement) Then
                    retVal = myElement.InnerText
                End If
            End If

            Return retVal
        End Function

        'serializes an XML Node
        Public Shared Function MakeXmlElementNode( _
                                            ByVal tag As String, _
                                            ByVal innerText As String) As XmlElement
            Dim returnNode As XmlElement
            ' Creates this thread's document on first use when this thread did not run the shared
            ' constructor.
            If doc Is Nothing Then
                doc = New XmlDocument()
                doc.PreserveWhitespace = True
            End If
            returnNode = doc.CreateElement(tag)
            ' Leaving innerText as Nothing gives an element with no content, as with
            ' MakeXmlElementNode("Cols") producing an empty Cols element.
            If (Not IsNothing(innerText)) Then
                returnNode.InnerText = innerText
            End If
            Return returnNode
        End Function

        'serializes an XML Node
        Public Shared Function MakeXmlElementNode(ByVal tag As String) As XmlElement
            Return MakeXmlElementNode(tag, Nothing)
        End Function

        Public Shared Function DeserializeColumnsFromXmlElement(ByVal columnsElement As XmlElement) As BaseColumn()

            Dim columnsList As New ArrayList()
            If Not IsNothing(columnsElement) Then
                Dim child As XmlElement
                ' Each child node is cast to XmlElement, so the container is expected to hold
                ' element children only.
                For Each child In columnsElement.ChildNodes
                    If Not IsNothing(child) Then
                        Dim column As BaseColumn = DeserializeColumnFromXmlElement(child)
                        If Not IsNothing(column) Then
                            columnsList.Add(column)
                        End If
                    End If
                Next child
            End If
            ' Returns an empty array, never Nothing, when columnsElement is Nothing or has no
            ' usable children.
            Return CType(columnsList.ToArray(GetType(BaseColumn)), BaseColumn())
        End Function

        Public Shared Function SerializeColumnsToXmlElement(ByVal columnsArray As BaseColumn()) As XmlElement
            Dim columnsElement As XmlElement
            Dim columnElement As XmlElement
            Dim column As BaseColumn

            columnsElement = MakeXmlElementNode(IML_TAG_COLUMNS)

            ' A Nothing array still gives an empty Cols element, which reads back as an empty
            ' array.
            If Not IsNothing(columnsArray) Then
                For Each column In columnsArray
                    If Not IsNothing(column) Then
                        columnElement = SerializeColumnToXmlElement(column)
                        columnsElement.AppendChild(columnElement)
                    End If
                Next
            End If

            Return columnsElement
        End Function

        Public Shared Function DeserializeColumnFromXmlElement(ByVal columnElement As XmlElement) As BaseColumn
            Dim column As BaseColumn

            ' With no element, column keeps its default of Nothing, and
            ' DeserializeColumnsFromXmlElement then leaves that entry out.
            If Not IsNothing(columnElement) Then
                Dim tableUt As TableAccess
                Dim uniqueName As String
                ' A new table access is deserialized for every column element, so reading N
                ' columns rebuilds N table accesses even when they share a table.
                tableUt = TableAccess.DeserializeFromXml(columnElement.GetAttribute(XmlDataObjectDefinition.IML_ATTRIBUTE_TABLE_UTILS))
                uniqueName = columnElement.GetAttribute(XmlDataObjectDefinition.IML_ATTRIBUTE_COLUMN_UNIQUE_NAME)
                column = tableUt.TableDefinition.ColumnList.GetByUniqueName(uniqueName)

            End If

            Return column
        End Function

        Public Shared Function SerializeColumnToXmlElement(ByVal column As BaseColumn) As XmlElement
            Dim columnElement As XmlElement

            ' The Col element is created even for a Nothing column, giving a Col element with no
            ' attributes.
            columnElement = MakeXmlElementNode(IML_TAG_COLUMN)

            If Not IsNothing(column) Then
                ' A table access is built from the column's own table definition so that its
                ' serialized form can travel inside the attribute.
                Dim tableUt As TableAccess = column.TableDefinition.CreateTableAccess()

                columnElement.SetAttribute(IML_ATTRIBUTE_TABLE_UTILS, TableAccess.SerializeToXml(tableUt))
                columnElement.SetAttribute(IML_ATTRIBUTE_COLUMN_UNIQUE_NAME, column.UniqueName)
            End If

            Return columnElement
        End Function
        Public Shared Function DeserializeSqlColumnOperationsFromXmlElement(ByVal columnsElement As XmlElement) As SqlBuilderColumnOperation()

            Dim columnsList As New ArrayList()
            If Not IsNothing(columnsElement) Then
                Dim child As XmlElement
                ' As with plain columns, every child is cast to XmlElement.
                For Each child In columnsElement.ChildNodes
                    If Not IsNothing(child) Then
                        Dim colOp As SqlBuilderColumnOperation = DeserializeSqlColumnOperationFromXmlElement(child)
                        If Not IsNothing(colOp) Then
                            columnsList.Add(colOp)
                        End If
                    End If
                Next child
            End If
            ' Empty array when the element is Nothing or no child produced an operation.
            Return CType(columnsList.ToArray(GetType(SqlBuilderColumnOperation)), SqlBuilderColumnOperation())
        End Function

        Public Shared Function SerializeSqlColumnOperationsToXmlElement(ByVal columnOpsArray As SqlBuilderColumnOperation()) As XmlElement
            Dim columnsElement As XmlElement
            Dim columnElement As XmlElement
            Dim column As SqlBuilderColumnOperation

            columnsElement = MakeXmlElementNode(IML_TAG_COLUMNS)

            If Not IsNothing(columnOpsArray) Then
                For Each column In columnOpsArray
                    If Not IsNothing(column) Then
                        columnElement = SerializeSqlColumnOperationToXmlElement(column)
                        columnsElement.AppendChild(columnElement)
                    End If
                Next
            End If

            Return columnsElement
        End Function

        Public Shared Function DeserializeSqlColumnOperationFromXmlElement(ByVal columnOpElement As XmlElement) As SqlBuilderColumnOperation
            Dim column As SqlBuilderColumnOperation

            If Not IsNothing(columnOpElement) Then
                Dim column1 As BaseColumn
                Dim operation As Integer
                Dim uniqueName As String
                Dim operationType As SqlBuilderColumnOperation.OperationType
                Dim tableUt As TableAccess
                tableUt = TableAccess.DeserializeFromXml(columnOpElement.GetAttribute(XmlDataObjectDefinition.IML_ATTRIBUTE_TABLE_UTILS))
                uniqueName = columnOpElement.GetAttribute(XmlDataObjectDefinition.IML_ATTRIBUTE_COLUMN_UNIQUE_NAME)
                ' CInt reads back the number written by SerializeSqlColumnOperationToXmlElement; a
                ' missing cOp attribute gives "" and CInt throws on it.
                operation = CInt(columnOpElement.GetAttribute(XmlDataObjectDefinition.IML_ATTRIBUTE_COLUMNOP_OPERATION))
                column1 = tableUt.TableDefinition.ColumnList.GetByUniqueName(uniqueName)
                ' The integer is cast back to the enum, so a value written as "3" becomes the
                ' OperationType member whose underlying value is 3.
                operationType = CType(operation, SqlBuilderColumnOperation.OperationType)

                column = New SqlBuilderColumnOperation(column1, operationType)
            End If

            Return column
        End Function

        Public Shared Function SerializeSqlColumnOperationToXmlElement(ByVal columnOp As SqlBuilderColumnOperation) As XmlElement
            Dim columnElement As XmlElement

            ' Uses the same Col tag as plain columns; the only difference in the output is the
            ' extra cOp attribute.
            columnElement = MakeXmlElementNode(IML_TAG_COLUMN)

            If Not IsNothing(columnOp) Then
                Dim tableUt As TableAccess = columnOp.Column.TableDefinition.CreateTableAccess()

                columnElement.SetAttribute(IML_ATTRIBUTE_TABLE_UTILS, TableAccess.SerializeToXml(tableUt))
                columnElement.SetAttribute(IML_ATTRIBUTE_COLUMN_UNIQUE_NAME, columnOp.Column.UniqueName)
                ' Writes the enum's underlying integer rather than its name, which is what the
                ' CInt and CType pair in the reader expects.
                columnElement.SetAttribute(IML_ATTRIBUTE_COLUMNOP_OPERATION, CInt(columnOp.Operation).ToString())
            End If

            Return columnElement
        End Function
        Public Shared Function DeserializeOrderColumnsFromXmlElement(ByVal columnsElement As XmlElement) As SqlBuilderSortDirection()

            Dim columnsList As New ArrayList()
            If Not IsNothing(columnsElement) Then
                Dim child As XmlElement
                For Each child In columnsElement.ChildNodes
                    If Not IsNothing(child) Then
                        ' Each child is handed over as its OuterXml text, so
                        ' SqlBuilderSortDirection parses its own markup and this class only
                        ' collects the non-Nothing results.
                        Dim orderColumn As SqlBuilderSortDirection = SqlBuilderSortDirection.DeSerializeFromXml(child.OuterXml)
                        If Not IsNothing(orderColumn) Then
                            columnsList.Add(orderColumn)
                        End If
                    End If
                Next child
            End If
            Return CType(columnsList.ToArray(GetType(SqlBuilderSortDirection)), SqlBuilderSortDirection())
        End Function

        'serializes the multiple order by columns.
        Public Shared Function SerializeOrderColumnsToXmlElement(ByVal columnsArray As SqlBuilderSortDirection()) As XmlElement
            Dim serializedColumn As XmlElement
            Dim columnElement As XmlElement

            serializedColumn = MakeXmlElementNode(IML_TAG_ORDER_COLUMNS)
            ' Each non-Nothing entry builds its own OrdCol element through its SerializeToXml, and
            ' that element is appended under OrdCols in array order.
            For Each column As SqlBuilderSortDirection In columnsArray
                If Not IsNothing(column) Then
                    columnElement = column.SerializeToXml(IML_TAG_ORDER_COLUMN)
                    serializedColumn.AppendChild(columnElement)
                End If
            Next column

            Return serializedColumn
        End Function

        Public Shared Function DeserializeStringsFromXmlElement( _
            ByVal myRoot As XmlElement, _
                   ByVal parentTag As String, _
                   ByVal nodeTag As String) As String()
            Dim sList As New ArrayList()
            Dim myElement As XmlElement
            Dim myChildElement As XmlElement
            Dim value As String

            If Not IsNothing(myRoot) Then
                ' Deserialize items
                If Not IsNothing(myRoot.Item(parentTag)) Then
                    ' Text is taken from every child of the parentTag element, whatever the
                    ' child's name, so nodeTag has no effect on reading.
                    myChildElement = myRoot.Item(parentTag)
                    For Each myElement In myChildElement.ChildNodes
                        If Not IsNothing(myElement) Then
                            ' InnerText joins all descendant text, and a child that has no content
                            ' gives "".
                            value = myElement.InnerText
                            sList.Add(value)
                        End If
                    Next myElement
                End If
            End If

            Return CType(sList.ToArray(GetType(String)), String())
        End Function

        Public Shared Function SerializeStringsToXmlElement( _
                                            ByVal stringArray As String(), _
                                            ByVal parentTag As String, _
                                            ByVal nodeTag As String) As XmlElement
            Dim sValue As String
            Dim serializedStrings As XmlElement
            Dim serializedString As XmlElement

            Dim i As Integer

            serializedStrings = MakeXmlElementNode(parentTag)
            i = 0

            ' Every entry becomes one child element, including Nothing entries, so {"a", Nothing}
            ' writes two children and reads back as {"a", ""}.
            For Each sValue In stringArray
                serializedString = MakeXmlElementNode(nodeTag, sValue)
                serializedStrings.AppendChild(serializedString)
                i = i + 1
            Next sValue

            Return serializedStrings
        End Function

        '  Similarly we deserialize & serialize the Table access 
        ' inside a element 
        Public Shared Function DeserializeTableAccessFromXmlElement( _
                                 ByVal myRoot As XmlElement, _
                                 ByVal parentTag As String) As TableAccess
            Dim myElement As XmlElement
            Dim retVal As TableAccess = Nothing
            Dim tableUtXml As String

            ' AndAlso stops at a Nothing root before Item is called on it.
            If Not IsNothing(myRoot) AndAlso Not IsNothing(myRoot.Item(parentTag)) Then
                myElement = myRoot.Item(parentTag)
                tableUtXml = myElement.GetAttribute(XmlDataObjectDefinition.IML_ATTRIBUTE_TABLE_UTILS)
                ' GetAttribute returns "" for a missing attribute, so an element written for a
                ' Nothing table access reads back as Nothing.
                If (Len(tableUtXml)) > 0 Then
                    retVal = TableAccess.DeserializeFromXml(tableUtXml)
                End If
            End If

            Return retVal
        End Function

        Public Shared Function SerializeTableAccessToXmlElement( _
                             ByVal tableAccess As TableAccess, _
                             ByVal parentTag As String) As XmlElement
            Dim retVal As XmlElement

            retVal = MakeXmlElementNode(parentTag)
            If Not IsNothing(tableAccess) Then
                retVal.SetAttribute(IML_ATTRIBUTE_TABLE_UTILS, TableAccess.SerializeToXml(tableAccess))
            End If

            Return retVal
        End Function

        ' Make xml node from string.
        Public Shared Function MakeXmlElementFromString(ByVal myXmlStr As String) As XmlElement
            Dim retVal As XmlElement
            ' Uses a fresh document rather than the shared one, so the returned element must be
            ' imported before it is appended to elements made by MakeXmlElementNode. LoadXml
            ' throws on text that is not well-formed XML.
            Dim retDoc As XmlDocument = New XmlDocument()
            retDoc.PreserveWhitespace = True
            retDoc.LoadXml(myXmlStr)
            retVal = retDoc.DocumentElement
            Return retVal
        End Function


    End Class
End Namespace
