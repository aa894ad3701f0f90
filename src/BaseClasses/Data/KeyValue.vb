' Holds a record key as an ordered list of column-name and value strings, and converts it to and
' from a small XML form. The AddElements overloads read key columns from a record, and every
' insertion goes through AddElement(String, String). ToXmlString builds the XML and caches it
' until the next insertion. Equals and GetHashCode compare that XML text, so two keys match only
' when names, values and order all match. XmlToKey and DeserializeValues rebuild keys from XML.
' PrimaryKey turns key strings into KeyValue objects and back, using a plain value for some
' single-column keys and the XML form otherwise.
Imports System.Collections
Imports System.IO
Imports System.Xml

Namespace BaseClasses.Data

    ''' <summary>
    ''' This class contains a key name/ key value pair. 
    ''' </summary>
    <Serializable()> _
    Public Class KeyValue

        ''' <summary>
        ''' Element names written by ToXmlString and read back by XmlToKey, so changing them stops
        ''' previously written key strings from parsing.
        ''' </summary>
        Private Const ColumnValueElementName As String = "cv", ColumnElementName As String = "c", ValueElementName As String = "v"

        Public Const COLUMN_ID_NAME As String = "id"

        ''' <summary>
        ''' Parallel lists: the name at index i belongs to the value at index i. Names are unique
        ''' because AddElement skips repeats, and values may be Nothing.
        ''' </summary>
        Private _columnNames As ArrayList = New ArrayList()
        Private _columnValues As ArrayList = New ArrayList()
        ''' <summary>
        ''' XML built by ToXmlString; Nothing means it must be rebuilt, and AddElement clears it
        ''' whenever a pair is added.
        ''' </summary>
        Private _xmlStringCache As String = Nothing

        Public Sub New()
            'create new instance
        End Sub

        <Obsolete("This member will be removed from future versions. Use the default constructor and the AddElements methods instead.")> _
        Public Sub New(ByVal pk As PrimaryKey, ByVal r As IRecord)
            Me.New()
            Me.AddElements(pk, r)
            ' IsNull is also True when no elements were added, so a key with no columns is
            ' rejected here as well as one whose values are all Nothing.
            If Me.IsNull Then
                Throw New ArgumentException(Nothing, "r")
            End If
        End Sub

        <Obsolete("This member will be removed from future versions. Use the default constructor and the AddElements methods instead.")> _
        Public Sub New(ByVal fk As ForeignKey, ByVal r As IRecord)
            Me.New()
            Me.AddElements(fk, r)
            If Me.IsNull Then
                Throw New ArgumentException(Nothing, "r")
            End If
        End Sub

        ''' <summary>
        ''' This helper method returns a KeyValue for the corresponding parent record from the given ForeignKey 
        ''' that links the child and parent tables.  If the parent record has not yet been created, this method
        ''' returns Nothing.
        ''' </summary>
        Public Shared Function CreateParentKeyValueFromChildKey(ByVal childKey As ForeignKey, ByVal parentRecord As IRecord) As KeyValue

            ' A missing or not-yet-created parent yields Nothing before any argument checks run.
            If IsNothing(parentRecord) OrElse Not parentRecord.IsCreated Then
                Return Nothing
            End If

            Dim kv As KeyValue = New KeyValue()

            kv.AddElementsFromChildKey(childKey, parentRecord)

            ' A parent whose key values are all Nothing gives Nothing rather than an empty-looking
            ' key.
            If kv.IsNull Then
                Return Nothing
            End If

            Return kv
        End Function


        Public Sub AddElement(ByVal columnName As String, ByVal columnValue As String)
            ' The first value stored for a name wins; a later call with the same name changes
            ' nothing and leaves the XML cache valid.
            If Me._columnNames.Contains(columnName) Then
                Return
            End If
            Me._columnNames.Add(columnName)
            Me._columnValues.Add(columnValue)
            Me._xmlStringCache = Nothing
        End Sub

        Public Sub AddElement(ByVal c As BaseColumn, ByVal cv As ColumnValue)

            If IsNothing(c) Then
                Throw New ArgumentNullException(NameOf(c))
            End If

            If IsNothing(cv) Then
                Throw New ArgumentNullException(ColumnValueElementName)
            End If

            Dim columnName As String = Nothing
            ' Virtual tables are keyed by UniqueName and others by InternalName. GetColumnValue,
            ' GetColumnValueString, ContainsColumn and PrimaryKey.ParseValue_Helper use the same
            ' rule, so lookups find what was stored here.
            If c.TableDefinition.TableType = TableDefinition.TableTypes.Virtual Then
                columnName = c.UniqueName
            Else
                columnName = c.InternalName
            End If

            ' The column's formatted string is what gets stored; GetColumnValue reverses it with
            ' ParseValue.
            Dim formattedValue As String = c.FormatValue(cv)

            AddElement(columnName, formattedValue)
        End Sub

        Public Sub AddElements(ByVal k As PrimaryKey, ByVal r As IRecord, ByVal bIsUseInternalValues As Boolean)

            If IsNothing(k) Then
                Throw New ArgumentNullException(NameOf(k))
            End If

            If IsNothing(r) Then
                Throw New ArgumentNullException(NameOf(r))
            End If

            ' The key and the record must describe the same table, or the key columns would be
            ' read from the wrong record.
            If Not (TableDefinition.Equals(k.TableDefinition, r.TableAccess.TableDefinition)) Then
                Throw New InvalidOperationException("The specified Record and Key do not belong to the same table.")
            End If

            Dim kc As BaseColumn

            For Each kc In k.Columns

                If bIsUseInternalValues Then
                    ' Internal values need the record to implement ICacheableRecord; otherwise the
                    ' cast throws InvalidCastException.
                    Me.AddElement(kc, CType(r, ICacheableRecord).GetInternalValue(kc))
                Else
                    Me.AddElement(kc, r.GetValue(kc))
                End If

            Next
        End Sub

        Public Sub AddElements(ByVal k As PrimaryKey, ByVal r As IRecord)
            AddElements(k, r, False)
        End Sub

        Public Sub AddElements(ByVal k As ForeignKey, ByVal r As IRecord, ByVal bIsUseInternalValues As Boolean)
            If IsNothing(k) Then
                Throw New ArgumentNullException(NameOf(k))
            End If

            If IsNothing(r) Then
                Throw New ArgumentNullException(NameOf(r))
            End If

            If Not (TableDefinition.Equals(k.TableDefinition, r.TableAccess.TableDefinition)) Then
                Throw New InvalidOperationException("The specified Record and Key do not belong to the same table.")
            End If
            Dim kc As BaseColumn
            Dim pkc As BaseColumn
            ' Values are read from the child record's foreign-key columns but stored under the
            ' matching parent column names. For example, a child column pointing at a parent ID
            ' column produces an element named after the parent ID, holding the child's value,
            ' which can then be compared with the parent's primary key value.
            For Each kc In k.Columns
                pkc = k.GetParentColumn(kc)
                If bIsUseInternalValues Then
                    Me.AddElement(pkc, CType(r, ICacheableRecord).GetInternalValue(kc))
                Else
                    Me.AddElement(pkc, r.GetValue(kc))
                End If
            Next
        End Sub

        Public Sub AddElements(ByVal k As ForeignKey, ByVal r As IRecord)
            AddElements(k, r, False)
        End Sub

        Public Sub AddElementsFromChildKey(ByVal childKey As ForeignKey, ByVal parentRecord As IRecord)

            If IsNothing(childKey) Then
                Throw New ArgumentNullException(NameOf(childKey))
            End If

            If IsNothing(parentRecord) Then
                Throw New ArgumentNullException(NameOf(parentRecord))
            End If

            ' The record must belong to the parent (primary-key) table of the foreign key, not to
            ' the child table.
            If Not (TableDefinition.Equals(childKey.PrimaryKeyTableDefinition, parentRecord.TableAccess.TableDefinition)) Then
                Throw New InvalidOperationException("The specified Record does not belong to the Key's Parent table.")
            End If

            Dim kc As BaseColumn
            Dim pkc As BaseColumn
            For Each kc In childKey.Columns
                pkc = childKey.GetParentColumn(kc)
                ' Reads the parent's own column and names it after that column, so the result has
                ' the same names as AddElements(ForeignKey, child) gives for a matching child.
                Me.AddElement(pkc, parentRecord.GetValue(pkc))
            Next
        End Sub

        Public Function GetColumnValue(ByVal column As BaseColumn) As ColumnValue
            Dim columnName As String = Nothing
            If column.TableDefinition.TableType = TableDefinition.TableTypes.Virtual Then
                columnName = column.UniqueName
            Else
                columnName = column.InternalName
            End If

            ' Throws if the column is not in the key, then parses the stored string back into a
            ' typed ColumnValue.
            Dim value As String = Me.ColumnValueByName(columnName)
            Return column.ParseValue(value)
        End Function

        Public Function GetColumnValueString(ByVal column As BaseColumn) As String
            Dim columnName As String = Nothing
            If column.TableDefinition.TableType = TableDefinition.TableTypes.Virtual Then
                columnName = column.UniqueName
            Else
                columnName = column.InternalName
            End If

            Dim value As String = Me.ColumnValueByName(columnName)
            Return value
        End Function

        Public Function ColumnValueByName(ByVal columnName As String) As String
            If Me._columnNames.Contains(columnName) Then
                ' IndexOf finds the name's position, and the value sits at the same position in
                ' the parallel list.
                Return CType(Me._columnValues(Me._columnNames.IndexOf(columnName)), String)
            End If

            ' A missing name raises an exception rather than returning Nothing, so callers test
            ' ContainsColumn first.
            Throw New Exception("Invalid parameter in KeyValue.ColumnValueByName()")
        End Function

        Public Function ContainsColumn(ByVal column As BaseColumn) As Boolean
            Dim columnName As String = Nothing
            If column.TableDefinition.TableType = TableDefinition.TableTypes.Virtual Then
                columnName = column.UniqueName
            Else
                columnName = column.InternalName
            End If

            Return _columnNames.Contains(columnName)
        End Function

        Public Function ContainsColumn(ByVal columnName As String) As Boolean
            Return _columnNames.Contains(columnName)
        End Function

        Public Function ColumnValue(ByVal columnIndex As Integer) As String
            ' Only the upper bound is checked here; a negative index reaches the ArrayList, which
            ' throws ArgumentOutOfRangeException.
            If columnIndex <= (Me.Count - 1) Then
                Return CType(Me._columnValues(columnIndex), String)
            End If

            Throw New Exception("Invalid parameter in KeyValue.ColumnValueByIndex()")
        End Function

        Public Function ColumnName(ByVal columnIndex As Integer) As String
            If columnIndex <= (Me.Count - 1) Then
                Return CType(Me._columnNames(columnIndex), String)
            End If

            Throw New Exception("Invalid parameter in KeyValue.ColumnValueByIndex()")
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return Me._columnValues.Count
            End Get
        End Property

        Public ReadOnly Property IsNull() As Boolean
            Get
                ' True when every value is Nothing, and also when there are no elements at all,
                ' because the loop then never runs.
                For Each value As String In Me._columnValues
                    If Not IsNothing(value) Then
                        Return False
                    End If
                Next value

                Return True
            End Get
        End Property

        Public Function ToXmlString() As String
            ' The XML is built at most once between insertions; later calls return the cached
            ' text.
            If Me._xmlStringCache = Nothing Then

                Dim sw As StringWriter = New StringWriter()
                Dim xw As XmlTextWriter = New XmlTextWriter(sw)
                ' One column named id with value 5 gives <key><cv><c>id</c><v>5</v></cv></key>; a
                ' key with no elements gives <key />, which XmlToKey maps back to Nothing.
                xw.WriteStartElement("key")
                Dim i As Integer
                For i = 0 To (Me.Count - 1)
                    xw.WriteStartElement(ColumnValueElementName)
                    xw.WriteElementString(ColumnElementName, Me._columnNames(i).ToString())
                    xw.WriteElementString(ValueElementName, CType(Me._columnValues(i), String))
                    xw.WriteEndElement()
                Next i
                xw.WriteEndElement()
                ' The stored string is the text that ToString, Equals and GetHashCode use.
                Me._xmlStringCache = sw.ToString()
                Return sw.ToString()
            Else
                Return Me._xmlStringCache
            End If
        End Function

        ''' <summary>
        ''' converts the xml representation of a key to a KeyValue
        ''' </summary>
        ''' <param name="key">xml representing the key</param>
        ''' <returns>returns the key equivalent of the xml or null if the key is empty or the parameter is "&lt;key /&gt;". Otherwise, an exception will be thrown</returns>
        Public Shared Function XmlToKey(ByVal key As String) As KeyValue

            ' Exact match for the empty form, the one ToXmlString writes for zero elements and
            ' SerializeValues writes for Nothing entries.
            If "<key />" = key Then 'Empty key signature
                Return Nothing
            End If

            If Not key.StartsWith("<key", StringComparison.InvariantCulture) Then
                Throw New ArgumentOutOfRangeException(NameOf(key), key, Nothing)
            Else
                Dim d As XmlDocument = New XmlDocument()
                ' No external resources are resolved while the string is loaded.
                d.XmlResolver = Nothing
                ' Whitespace is kept so that value text is read back exactly as written.
                d.PreserveWhitespace = True
                d.LoadXml(key)
                Dim xmlNode As XmlNode = d.FirstChild
                Dim kv As KeyValue = New KeyValue()
                ' Each child of the root is expected to be a cv element with c and v children; if
                ' either is missing, the InnerText access throws.
                For Each n As XmlNode In d.FirstChild.ChildNodes
                    Dim c As XmlElement = n(KeyValue.ColumnElementName)
                    Dim v As XmlElement = n(KeyValue.ValueElementName)
                    Dim cName As String = c.InnerText
                    Dim cValue As String = v.InnerText
                    ' Repeated column names in the XML keep only their first value, as AddElement
                    ' skips duplicates.
                    kv.AddElement(cName, cValue)
                Next n
                ' A parsed key whose values are all Nothing is reported as empty, the same way
                ' ToPrimaryKey and CreateParentKeyValueFromChildKey treat such keys.
                If kv.IsNull Then
                    Return Nothing
                End If
                Return kv
            End If
        End Function

        ''' <summary>
        ''' A prefix test only; the XML is not parsed, so a True result does not guarantee that
        ''' XmlToKey will succeed.
        ''' </summary>
        Public Shared Function IsXmlKey(ByVal key As String) As Boolean
            If "<key />" = key Then 'Empty key signature
                Return True
            End If
            If key.StartsWith("<key", StringComparison.InvariantCulture) Then
                Return True
            End If
            Return False
        End Function

        Public Overrides Function ToString() As String
            ' Returning the XML means Equals and GetHashCode compare full key content, names
            ' included.
            Return Me.ToXmlString
        End Function

        Public Function ToDisplayString() As String
            ' Values only, without names, joined by a comma and space; values 3 and A give "3, A".
            Dim ret As String = ""
            Dim i As Integer
            For i = 0 To (Me._columnValues.Count - 1)
                If i > 0 Then
                    ret += ", "
                End If
                ret += CStr(Me._columnValues(i))
            Next i
            Return ret
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Try
                If IsNothing(obj) Then
                    Return False
                End If
                If Not (TypeOf (obj) Is KeyValue) Then
                    Return False
                End If
                ' Keys with the same pairs added in a different order produce different XML and so
                ' are not equal.
                If Not (Me.ToString() = obj.ToString()) Then
                    Return False
                End If
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Overrides Function GetHashCode() As Integer
            Try
                ' The hash comes from the same XML text as Equals, so equal keys get equal hashes.
                Return ToString().GetHashCode()
            Catch
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Serializes the values
        ''' </summary>
        Friend Shared Function SerializeValues(ByVal values As KeyValue()) As String
            ' Each entry keeps its position in the wrapped list, with Nothing entries written as
            ' <key />. A Nothing array gives just <keys></keys>; two keys where the second is
            ' Nothing give <keys><key>…</key><key /></keys>.
            Dim writer As New System.Text.StringBuilder
            writer.Append("<keys>")
            If Not IsNothing(values) Then
                For Each k As KeyValue In values
                    If IsNothing(k) Then
                        writer.Append("<key />")
                    Else
                        writer.Append(k.ToXmlString)
                    End If
                Next
            End If
            writer.Append("</keys>")
            Return writer.ToString
        End Function

        ''' <summary>
        ''' Deserializes the values xml
        ''' </summary>
        Friend Shared Function DeserializeValues(ByVal keyValues As String) As KeyValue()
            If IsNothing(keyValues) Then
                Throw New ArgumentNullException(NameOf(keyValues))
            End If
            ' The text must start with <keys> and end with </keys>; anything else goes straight to
            ' the exception at the end.
            If keyValues.StartsWith("<keys>", StringComparison.InvariantCulture) _
                    AndAlso keyValues.EndsWith("</keys>", StringComparison.InvariantCulture) Then
                Try
                    Dim d As XmlDocument = New XmlDocument()
                    d.XmlResolver = Nothing
                    d.PreserveWhitespace = True
                    d.LoadXml(keyValues)
                    Dim mainNode As XmlNode = d.FirstChild
                    ' One slot per child node of the list element. Each slot is filled by
                    ' XmlToKey, so <key /> or all-null keys come back as Nothing, matching
                    ' SerializeValues.
                    Dim kvs As KeyValue() = Array.CreateInstance(GetType(KeyValue), mainNode.ChildNodes.Count)
                    For i As Integer = 0 To kvs.Length - 1
                        Dim k As XmlNode = mainNode.ChildNodes(i)
                        Dim key As String = k.OuterXml
                        kvs(i) = KeyValue.XmlToKey(key)
                    Next i
                    Return kvs
                Catch ex As Exception
                    'drop through to throw
                End Try
            End If
            ' Any parse failure inside the Try also ends here, reported with the offending text as
            ' the actual value.
            Throw New ArgumentOutOfRangeException(NameOf(keyValues), keyValues, Nothing)
        End Function

    End Class

    ''' <summary>
    ''' Key definition that checks KeyValue objects against its columns and converts them to and
    ''' from strings.
    ''' </summary>
    <Serializable()> _
    Public Class PrimaryKey
        Inherits BaseKey

        Public Sub New(ByVal name As String, ByVal tableDef As TableDefinition)
            MyBase.New(name, tableDef)
        End Sub

        Public Overloads Sub AddColumn(ByVal column As BaseColumn)
            MyBase.AddColumn(column)
        End Sub

        ' This function determines the column that the user is passing in and calls the
        ' respective IsValidValue function for that BaseColumn type.
        Public Overrides Function IsValidValue(ByVal kv As KeyValue) As Boolean
            ' The key must have exactly as many elements as the definition has columns; an extra
            ' or missing element makes it invalid.
            If IsNothing(kv) OrElse kv.Count <> Columns.Count Then
                Return False
            End If
            For i As Integer = 0 To kv.Count - 1
                Dim x As String = kv.ColumnName(i)
                ' Looks up the internal name first, then any name, which covers the UniqueName
                ' used for virtual tables.
                Dim c As BaseColumn = CType(Columns.GetByInternalName(x), BaseColumn)
                If IsNothing(c) Then
                    c = CType(Columns.GetByAnyName(x), BaseColumn)
                End If
                If IsNothing(c) Then
                    Return False
                End If

                ' A value that fails to parse makes the key invalid instead of letting the
                ' exception escape.
                Try
                    Dim s As String = kv.ColumnValue(i)
                    Dim v As ColumnValue = c.ParseValue(s)
                    If Not c.IsValidValue(v) Then
                        Return False
                    End If
                Catch ex As Exception
                    Return False
                End Try
            Next i
            Return True
        End Function

        ''' <summary>
        ''' converts a string to a KeyValue
        ''' </summary>
        ''' <param name="keyString">if the key is composed of one column, keyString = value. Otherwise, keyString is Xml representing the key</param>
        ''' <param name="table">used to parse string and create a key. must not be null</param>
        ''' <returns>returns null for empty key, throws exception if string is invalid, returns key equivalent of the string otherwise</returns>
        Public Shared Function ToPrimaryKey(ByVal keyString As String, ByVal table As TableDefinition) As KeyValue
            ' Without a table or default key, only the XML form can be parsed, and no validation
            ' is done; a plain value throws because there is no key definition to name its single
            ' column.
            If IsNothing(table) OrElse IsNothing(table.DefaultKey) Then
                Return ParseValue_Helper(keyString, Nothing)
            Else
                ' With a default key, the string is parsed and then checked by that key's
                ' IsValidValue.
                Return table.DefaultKey.ParseValue(keyString)
            End If
        End Function

        ''' <summary>
        ''' converts a string to a KeyValue
        ''' </summary>
        ''' <param name="keyString">if the key is composed of one column, keyString = value. Otherwise, keyString is Xml representing the key</param>
        ''' <returns>returns null for empty key, throws exception if string is invalid, returns key equivalent of the string otherwise</returns>
        Public Overridable Function ParseValue(ByVal keyString As String) As KeyValue
            Dim kv As KeyValue = ParseValue_Helper(keyString, Me)
            ' An empty key (Nothing) is returned without validation.
            If (Not IsNothing(kv)) AndAlso Not IsValidValue(kv) Then
                Throw New Exception("Invalid key value.")
            End If
            Return kv
        End Function

        Public Overridable Function FormatValue(ByVal kv As KeyValue) As String
            Return FormatValue_Helper(kv, Me)
        End Function

        Private Shared Function ParseValue_Helper(ByVal keyString As String, ByVal pk As PrimaryKey) As KeyValue
            ' Strings starting with "<key" are read as XML; any other string is taken as the raw
            ' value of a single-column key, so "42" becomes one element named after that column
            ' with value 42.
            If keyString.StartsWith("<key", StringComparison.InvariantCulture) Then
                Return KeyValue.XmlToKey(keyString)
            Else
                ' A plain value cannot fill a composite key, and without a key definition there is
                ' no column name to store it under.
                If IsNothing(pk) OrElse pk.Columns.Count <> 1 Then
                    Throw New Exception("Invalid key value.")
                End If
                Dim bc As BaseColumn = CType(pk.Columns(0), BaseColumn)
                Dim cName As String = Nothing
                If bc.TableDefinition.TableType = TableDefinition.TableTypes.Virtual Then
                    cName = bc.UniqueName
                Else
                    cName = bc.InternalName
                End If

                Dim kv As KeyValue = New KeyValue()
                kv.AddElement(cName, keyString)
                If kv.IsNull Then
                    Return Nothing
                End If
                Return kv
            End If
        End Function

        ''' <summary>
        ''' converts a KeyValue to a string
        ''' </summary>
        ''' <returns>if the key is composed of one column, output = value. Otherwise, output is Xml representing the key</returns>
        Private Shared Function FormatValue_Helper(ByVal kv As KeyValue, ByVal pk As PrimaryKey) As String
            ' The bare value is returned only for a valid single-column key whose column is
            ' numeric or binary, for example 42 for a numeric ID. Every other case returns the XML
            ' form, including single-column keys of other types, and ParseValue accepts both
            ' forms.
            If Not pk.IsCompositeKey AndAlso pk.IsValidValue(kv) Then
                Dim bc As BaseColumn = CType(pk.Columns(0), BaseColumn)
                If bc.IsColumnValueTypeNumeric() OrElse bc.IsColumnValueTypeBinary() Then 'return a non-formatted string version for column types that should not be formatted
                    Return kv.ColumnValue(0)
                End If
            End If
            Return kv.ToString()
        End Function

    End Class

End Namespace
