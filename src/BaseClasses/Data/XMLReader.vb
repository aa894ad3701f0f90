' Loads an XML definition string into a document and keeps its root element and that root's
' ColumnDefinition child for later reads. The getters read doc type, version and table type from
' root attributes. The lookup helpers build XPath expressions that match only the direct children
' of an element passed in. The priority helpers collect and sort the integer Priority attributes
' of children, then use that order to list their InternalName values. Every accessor depends on
' the fields the constructor fills.
Option Explicit On 

Imports System.Xml

Namespace BaseClasses.Data


<CLSCompliant(false)> _
Public Class XmlReader
    Public Enum DOCTYPES
        UI
        TABLE
        DASHBOARD
        APPLICATION
        MENU
    End Enum
    Public Const _DEFAULT_ROOT_NAME As String = "XMLDefinition"
    Public Const _DEFAULT_COLUMN_DEFINTION_NAME As String = "ColumnDefinition"
    Public Const _DEFAULT_DATA_DEFINTION_NAME As String = "DataDefinition"
    Public Const _FORM_COLUMN_PREFIX As String = "COLUMNXML"
	Public Const _FORM_MISC_PREFIX As String = "MISCXML"

    Public Const _DATA As String = "Data"
    Public Const _DATA_INTERNAL_NAME As String = "InternalName"
    Public Const _DATA_PRIORITY As String = "Priority"
    Public Const _DATA_ATTRIBUTE_UPDATE_RECORDS As String = "Update"
    Public Const _DATA_ATTRIBUTE_UPDATE_RECORDS_KEY_COLUMN As String = "UpdateKeyColumn"

    Public Const _GENERATOR As String = "Generator"
    Public Const _COMPANY As String = "Base Classes"

    Public Const _XMLVersion As String = "Version"
    Public Const _DOCTYPE As String = "DocType"

    Public Const _TABLETYPE As String = "Type"

    Protected adjustment As Integer = 999

    Protected doc As XmlDocument = Nothing
    Protected root As XmlElement = Nothing
    Protected columnDefinition As XmlElement = Nothing

    Sub New(ByVal definitionString As String)
        Dim definition As String = definitionString


        doc = New XmlDocument()

        ' An empty or Nothing definition leaves root and columnDefinition as Nothing, so the
        ' getters return "" or Nothing. Malformed XML makes LoadXml throw from the constructor.
        If Not IsNothing(definition) AndAlso definition <> "" Then
            doc.LoadXml(definition)
            root = doc.DocumentElement
        End If
        If Not IsNothing(root) Then
            ' The element indexer returns the first child element with this name, or Nothing if
            ' there is none.
            columnDefinition = root(_DEFAULT_COLUMN_DEFINTION_NAME)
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
        ' The doc type is compared with the enum member's name, "TABLE". A non-empty doc type
        ' means root was loaded, so reading GetXMLRoot here cannot hit Nothing.
        If GetDocType() = DOCTYPES.TABLE.ToString Then
            tableType = GetXMLRoot.GetAttribute(_TABLETYPE)
        End If
        Return tableType
    End Function

    Public Function GetXMLVersion() As String
        Dim version As String = ""
        If Not IsNothing(root) Then
            version = root.GetAttribute(_XMLVersion)
        End If
        Return version
    End Function

    Public Function GetXml() As String
        If IsNothing(doc) Then
            Return ""
        Else
            ' The constructor always assigns doc, so when no definition was loaded this returns
            ' the empty InnerXml of an empty document.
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
        Dim value As String = ""
        ' Only the first direct child named tag is read. A missing child yields "".
        Dim el As XmlElement = rootNode(tag)
        If Not IsNothing(el) Then
            value = el.InnerText
        End If
        Return value
    End Function

    Public Function GetDataValue(ByVal rootNode As XmlElement, ByVal tag As String, _
                                  ByVal internalName As String) As String
        ' The entry is the first direct child whose InternalName attribute equals internalName.
        ' Priority is read as an attribute of that entry, and any other tag is read as a child
        ' element's text. For example, tag "Priority" on <Data InternalName="x" Priority="3"/>
        ' gives "3".
        Dim data As XmlElement = rootNode.SelectSingleNode("./*[@" + _DATA_INTERNAL_NAME + "='" + internalName + "']")
        Dim value As String = ""
        If Not IsNothing(data) Then
            If tag = _DATA_PRIORITY Then
                    value = data.GetAttribute(tag)
            ElseIf Not IsNothing(data(tag)) Then
                value = data(tag).InnerText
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

    '/Column.attribute="value"
    Public Function FindColumnsByAttribute(ByVal rootNode As XmlElement, ByVal attribute As String, ByVal value As String) As XmlNodeList
        If Not IsNothing(rootNode) Then
            Return rootNode.SelectNodes("./*[@" & attribute & "='" & value & "']")
        End If
        Return Nothing
    End Function

    '/Column[Tag]='value'
    Public Function FindColumnByValue(ByVal rootNode As XmlElement, ByVal tag As String, ByVal value As String) As XmlElement
        If Not IsNothing(rootNode) Then
            Return rootNode.SelectSingleNode("./*[" & tag & "='" & value & "']")
        End If
        Return Nothing
    End Function
        '/Column[Tag]='value'
    Public Function FindColumnsByValue(ByVal rootNode As XmlElement, ByVal tag As String, ByVal value As String) As XmlNodeList
        If Not IsNothing(rootNode) Then
            Return rootNode.SelectNodes("./*[" & tag & "='" & value & "']")
        End If
        Return Nothing
    End Function

    Protected Function GetAllPriorities(ByVal rootNode As XmlElement) As ArrayList
        ' Only children that carry a Priority attribute are collected. CInt throws if a value is
        ' not numeric. Sorting is ascending and keeps duplicates, so 3,1,3 becomes [1,3,3].
        Dim elemList As XmlNodeList = rootNode.SelectNodes("./*[@" & _DATA_PRIORITY & "]")
        Dim element As XMLElement
        Dim prioritiesList As ArrayList = New ArrayList(elemList.Count)

        For Each element In elemList
            prioritiesList.Add(CInt(element.GetAttribute(_DATA_PRIORITY)))
        Next
        prioritiesList.Sort()
        Return prioritiesList
    End Function

    'get all InternalNames sorted by Priority
    Public Function GetInternalNameByPriority(ByVal rootNode As XmlElement) As ArrayList
        Dim prioritiesList As ArrayList = GetAllPriorities(rootNode)
        Dim internalNamesList As ArrayList = New ArrayList(prioritiesList.Count)
        Dim element As XMLElement
        Dim priority As Integer
        Dim elemList As XmlNodeList = rootNode.SelectNodes("./*[@" & _DATA_PRIORITY & "]")
        Dim previous As Integer
        Dim first As Boolean = True
        ' With children A(3), B(1) and C(3), the sorted list is [1,3,3]. Priority 1 adds B, and
        ' the first 3 adds A then C. The second 3 equals previous and is skipped, so names are not
        ' added twice, giving [B,A,C].
        For Each priority In prioritiesList
            ' Entries that share a priority are listed in document order.
            If first OrElse priority <> previous Then
                For Each element In elemList
                    If CInt(element.GetAttribute(_DATA_PRIORITY)) = priority Then
                        internalNamesList.Add(element.GetAttribute(_DATA_INTERNAL_NAME))
                    End If
                Next
            End If
            previous = priority
            first = False
        Next

        Return internalNamesList
    End Function
End Class
End Namespace
