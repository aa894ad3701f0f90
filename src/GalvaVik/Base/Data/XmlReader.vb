' Loads an XML definition string once in the constructor and then answers queries against it. The
' constructor sets doc, root and the ColumnDefinition child, and the getters read those fields,
' returning "" or Nothing when no definition was loaded. The Find methods and GetDataValue build
' XPath expressions that match direct children of a given node by an attribute or by a child
' element's text. GetInternalNameByPriority uses GetAllPriorities to get a sorted list of
' priorities, then looks each one up again to list the children's internal names in ascending
' priority.
Imports System.Xml

Namespace GalvaVik.Base.Data
    Public Class XmlReader
        ''' <summary>
        ''' GetTableType compares the DocType attribute with the member name from ToString, so a
        ''' table document must carry DocType="TABLE" in exactly that case.
        ''' </summary>
        Public Enum DOCTYPES
            UI
            TABLE
            DASHBOARD                       ' New document type
            APPLICATION
            MENU
        End Enum

        Public Const _DEFAULT_ROOT_NAME As String = "XMLDefinition"
        Public Const _DEFAULT_COLUMN_DEFINTION_NAME As String = "ColumnDefinition"
        Public Const _DEFAULT_DATA_DEFINTION_NAME As String = "DataDefinition"

        Public Const _FORM_COLUMN_PREFIX As String = "COLUMNXML"
        Public Const _FORM_MISC_PREFIX As String = "MISCXML"

        Public Const _DATA As String = "Data"
        ''' <summary>
        ''' Attribute that GetDataValue and GetInternalNameByPriority use to identify a child.
        ''' </summary>
        Public Const _DATA_INTERNAL_NAME As String = "InternalName"
        ''' <summary>
        ''' Read as an attribute and parsed as an integer, unlike other data tags, which are read
        ''' from child element text.
        ''' </summary>
        Public Const _DATA_PRIORITY As String = "Priority"
        Public Const _DATA_ATTRIBUTE_UPDATE_RECORDS As String = "Update"
        Public Const _DATA_ATTRIBUTE_UPDATE_RECORDS_KEY_COLUMN As String = "UpdateKeyColumn"

        Public Const _GENERATOR As String = "Generator"

        Public Const _COMPANY As String = "Contoso Builder"

        Public Const _XMLVersion As String = "Version"

        Public Const _DOCTYPE As String = "DocType"
        Public Const _TABLETYPE As String = "Type"

        Protected adjustment As Integer = 999
        Protected doc As XmlDocument = Nothing

        Protected root As XmlElement = Nothing
        Protected columnDefinition As XmlElement = Nothing

        Public Sub New(ByVal definitionString As String)
            Dim definitionToInit As String = definitionString
            doc = New XmlDocument()

            If Not IsNothing(definitionToInit) _
                   AndAlso definitionToInit <> "" Then
                ' LoadXml throws on malformed text, so a bad definition fails here in the
                ' constructor.
                doc.LoadXml(definitionToInit)
                ' root is the document element of the loaded document. An empty or Nothing string
                ' leaves the document empty, so root and columnDefinition stay Nothing and the
                ' getters return "".
                root = doc.DocumentElement
            End If

            ' get the root and column definition nodes
            If Not IsNothing(root) Then
                ' Nothing when the root has no direct ColumnDefinition child.
                columnDefinition = root.Item(_DEFAULT_COLUMN_DEFINTION_NAME)
            End If
        End Sub

        Public Function GetDocType() As String
            Dim docType As String = ""


            If Not IsNothing(root) Then
                docType = root.GetAttribute(_DOCTYPE)
            End If
            Return docType
        End Function

        Public Function GetTableType() As String
            Dim tableType As String = ""

            ' GetDocType returns "" when root is Nothing, so the comparison fails before
            ' GetXMLRoot is dereferenced.
            If GetDocType() = DOCTYPES.TABLE.ToString Then
                tableType = GetXMLRoot().GetAttribute(_TABLETYPE)
            End If

            Return tableType
        End Function

        Public Function GetXMLVersion() As String
            Dim versionString As String = ""
            If Not IsNothing(root) Then
                versionString = root.GetAttribute(_XMLVersion)
            End If
            Return versionString
        End Function

        Public Function GetXml() As String
            If IsNothing(doc) Then
                Return ""
            Else
                Return doc.InnerXml
            End If
        End Function

        Public Function GetXMLRoot() As XmlElement
            Return root
        End Function

        Public Function GetXMLColumnDefinition() As XmlElement
            Return columnDefinition
        End Function

        Public Function GetMiscValue(ByRef rootNode As XmlElement, ByVal tag As String) As String
            Dim miscValue As String = ""
            ' rootNode must not be Nothing; only the first direct child named tag is read.
            If Not IsNothing(rootNode.Item(tag)) Then
                miscValue = rootNode.Item(tag).InnerText
            End If
            Return miscValue
        End Function

        Public Function GetDataValue(ByVal rootNode As XmlElement, ByVal tag As String, ByVal internalName As String) As String
            ' internalName is placed inside single quotes in the expression, so it selects the
            ' first direct child whose InternalName attribute equals it.
            Dim dataElement As XmlElement = rootNode.SelectSingleNode("./*[@InternalName='" & internalName & "']")
            Dim value As String = ""

            If Not IsNothing(dataElement) Then
                If tag = _DATA_PRIORITY Then
                    value = dataElement.GetAttribute(tag)
                Else
                    If Not IsNothing(dataElement.Item(tag)) Then
                        value = dataElement.Item(tag).InnerText
                    End If
                End If
            End If

            Return value
        End Function

        Public Function FindColumnByAttribute(ByVal rootNode As XmlElement, ByVal attribute As String, ByVal value As String) As XmlElement
            If Not IsNothing(rootNode) Then
                Return rootNode.SelectSingleNode("./*[@" & attribute & "='" & value & "']")
            End If

            Return Nothing
        End Function

        Public Function FindColumnsByAttribute(ByVal rootNode As XmlElement, ByVal attribute As String, ByVal value As String) As XmlNodeList
            If Not IsNothing(rootNode) Then
                Return rootNode.SelectNodes("./*[@" & attribute & "='" & value & "']")
            End If

            Return Nothing
        End Function

        Public Function FindColumnByValue(ByVal rootNode As XmlElement, ByVal tag As String, ByVal value As String) As XmlElement
            If Not IsNothing(rootNode) Then
                Return rootNode.SelectSingleNode("./*[" & tag & "='" & value & "']")
            End If

            Return Nothing
        End Function

        Public Function FindColumnsByValue(ByVal rootNode As XmlElement, ByVal tag As String, ByVal value As String) As XmlNodeList
            If Not IsNothing(rootNode) Then
                Return rootNode.SelectNodes("./*[" & tag & "='" & value & "']")
            End If

            Return Nothing
        End Function

        Protected Function GetAllPriorities(ByVal rootNode As XmlElement) As ArrayList
            ' Children without a Priority attribute are left out; every child that is kept must
            ' hold an integer, or CInt throws.
            Dim priorityNodes As XmlNodeList = rootNode.SelectNodes("./*[@" & _DATA_PRIORITY & "]")
            Dim priorities As New ArrayList(priorityNodes.Count)

            Dim dataElement As XmlElement
            For Each dataElement In priorityNodes
                priorities.Add(CInt(dataElement.GetAttribute(_DATA_PRIORITY)))
            Next

            ' Sorts the boxed integers in ascending numeric order.
            priorities.Sort()
            Return priorities
        End Function

        'needed to create a new node based on internalname because you can not guarentee things based on priority (ie, lookup to order)
        Public Function GetInternalNameByPriority(ByVal rootNode As XmlElement) As ArrayList
            Dim dataElement As XmlElement
            Dim returnList As ArrayList = GetAllPriorities(rootNode)

            Dim priority As Integer
            Dim newList As New ArrayList(returnList.Count)
            Dim previousPriority As Integer
            Dim occurrence As Integer = 0

            ' Priorities 2, 1 and 2 sort to 1, 2, 2 and give occurrences 0, 0 and 1, so the two
            ' children with priority 2 come out in document order. The Count check stops a first
            ' priority of 0 from matching the initial previousPriority of 0.
            For Each priority In returnList
                ' When two children share a priority, each repeat of that priority takes the next
                ' child carrying it, in document order.
                If newList.Count > 0 AndAlso priority = previousPriority Then
                    occurrence += 1
                Else
                    occurrence = 0
                End If
                previousPriority = priority
                ' number() compares numerically, so an attribute written as "02" still matches
                ' priority 2.
                dataElement = rootNode.SelectNodes("./*[number(@" & _DATA_PRIORITY & ")=" & CStr(priority) & "]").Item(occurrence)
                newList.Add(dataElement.GetAttribute(_DATA_INTERNAL_NAME))
            Next
            Return newList
        End Function

    End Class
End Namespace
