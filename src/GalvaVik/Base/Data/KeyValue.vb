Option Explicit On
Option Strict On

Imports System.Text
Imports System.Xml
Imports System.Collections.Generic
Imports System.IO
Imports GalvaVik.Base.Resources

Namespace GalvaVik.Base.Data

    ''' <summary>
    ''' Identifies one record by column names and formatted string values, kept as two parallel
    ''' lists. Its compact XML form is cached and also drives ToString, Equals and GetHashCode.
    ''' </summary>
    <Serializable()> _
    Public Class KeyValue

#Region " KeyString Data Format "
        '<key>
        '<cv>
        '<c>et_key</c>
        '<v>4</v>
        '</cv>
        '</key>
#End Region

        ''' <summary>
        ''' XmlToKey looks up the literal names "c" and "v", so a change to these names has to be
        ''' made there as well.
        ''' </summary>
        Const ColumnValueElementName As String = "cv"
        Const ColumnElementName As String = "c"
        Const ValueElementName As String = "v"

#Region " Member Variables "
        ''' <summary>
        ''' Index i of _columnNames belongs to index i of _columnValues. Only AddElement(String,
        ''' String) appends, and it always appends to both together.
        ''' </summary>
        Private _columnNames As New ArrayList
        Private _columnValues As New ArrayList
        ''' <summary>
        ''' Nothing means the XML string has not been built yet. Every successful AddElement resets
        ''' it.
        ''' </summary>
        Private _xmlStringCache As String = Nothing
#End Region

#Region " Constructors "
        Public Sub New()
            ' empty constructor
        End Sub
#End Region

#Region " Overloaded Constructors "

        <Obsolete("This member will be removed from future versions. Use the default constructor and the AddElements methods instead.")> _
        Public Sub New(ByVal pk As PrimaryKey, ByVal r As IRecord)
            Me.New()
            Me.AddElements(pk, r)
            ' A key with no columns, or with only Nothing values, counts as null, so this throws
            ' in both cases.
            If Me.IsNull Then
                Throw New ArgumentException("The values from the specified Primary Key of the specified Record were all 'Nothing' (null)", "r")
            End If
        End Sub

        <Obsolete("This member will be removed from future versions. Use the default constructor and the AddElements methods instead.")> _
                Public Sub New(ByVal fk As ForeignKey, ByVal r As IRecord)
            Me.New()
            Me.AddElements(fk, r)
            If Me.IsNull Then
                Throw New ArgumentException("The values from the specified Foreign Key of the specified Record were all 'Nothing' (null)", "r")
            End If
        End Sub
#End Region

#Region " CreateParentKeyValueFromChildKey Method "

        ''' <summary>
        ''' Creates a KeyValue based on the Primary Key of the specified Record
        ''' using the column adapter values in the specified Foreign Key.
        ''' </summary>
        ''' ---------------------------------------------------------------------
        ''' <param name="childKey">The ForeignKey that will provide the Column 
        ''' adapters for the Primary Key of the specified Record which is the 
        ''' opposite side of the relationship represented by the specified 
        ''' Foreign Key.</param>
        ''' <param name="parentRecord">The target Record on which the Primary Key
        ''' will be the constructed KeyValue which is the opposite side of the
        ''' relationship represntedby the specified Foreign Key.</param>
        ''' ---------------------------------------------------------------------
        ''' <returns>Returns a KeyValue object using the values from the Primary
        ''' Key of the specified Record.  If the specified Record is Nothing or
        ''' has not been created, or all of the Column values in the constructed
        ''' KeyValue object are Nothing, then Nothing is returned instead of a 
        ''' KeyValue object.</returns>
        ''' ---------------------------------------------------------------------
        Public Shared Function CreateParentKeyValueFromChildKey( _
                    ByVal childKey As ForeignKey, ByVal parentRecord As IRecord) _
                    As KeyValue

            ' A missing or not yet created parent record gives Nothing instead of a key, the same
            ' result as a key whose values are all Nothing.
            If IsNothing(parentRecord) OrElse Not parentRecord.IsCreated Then
                Return Nothing
            End If

            Dim kv As New KeyValue
            ' Values come from the parent record but are stored under the child key's column
            ' names.
            kv.AddElementsFromChildKey(childKey, parentRecord)
            If kv.IsNull Then
                Return Nothing
            Else
                Return kv
            End If

        End Function

#End Region

#Region " AddElement Methods "

        ''' <summary>
        ''' A name that is already present is ignored, so the first value added for a column wins. A
        ''' Nothing value is stored and counted by Count, but it does not make IsNull False.
        ''' </summary>
        Public Sub AddElement(ByVal columnName As String, ByVal columnValue As String)

            If Not _columnNames.Contains(columnName) Then
                _columnNames.Add(columnName)
                _columnValues.Add(columnValue)
                ' set _xmlStringCache to nothing since it cannot be trusted now
                _xmlStringCache = Nothing
            End If

        End Sub

        Public Sub AddElement(ByVal c As BaseColumn, ByVal cv As ColumnValue)
            If IsNothing(c) Then
                Throw New ArgumentNullException("c")
            End If
            If IsNothing(cv) Then
                Throw New ArgumentNullException(ColumnValueElementName)
            End If
            If Not c.IsValidValue(cv) Then
                Throw New ArgumentOutOfRangeException(ColumnValueElementName, cv, RU.GetErrMsg_InvalidColumnValue(c))
            End If
            Dim columnName As String
            ' Virtual table columns are keyed by UniqueName, all others by InternalName.
            ' GetColumnValue uses the same rule, so a value stored here is found again there.
            If c.TableDefinition.TableType = TableDefinition.TableTypes.Virtual Then
                columnName = c.UniqueName
            Else
                columnName = c.InternalName
            End If
            ' The value is stored in the column's text format. GetColumnValue turns it back with
            ' ParseValue.
            Dim columnValue As String = c.FormatValue(cv)
            Me.AddElement(columnName, columnValue)
            
        End Sub
#End Region

#Region " AddElements Method "

        ''' <summary>
        ''' Populates this object with the values from the specified Primary Key
        ''' using CURRENT values from the specified Record.
        ''' If the values read from the Record are Nothing then they will not be
        ''' recorded in the key.
        ''' </summary>
        Public Sub AddElements(ByVal k As PrimaryKey, ByVal r As IRecord, ByVal bIsUseInternalValues As Boolean)
            If IsNothing(k) Then
                Throw New ArgumentNullException("k")
            End If
            If IsNothing(r) Then
                Throw New ArgumentNullException("r")
            End If
            ' Key columns are read from the record, so both must share one table definition.
            If Not TableDefinition.Equals(k.TableDefinition, r.TableAccess.TableDefinition) Then
                Throw New InvalidOperationException("The specified Record and Key do not belong to the same table.")
            End If
            Dim c As BaseColumn
            For Each c In k.Columns
                ' With internal values, the record must also implement ICacheableRecord, or the
                ' cast throws InvalidCastException.
                If bIsUseInternalValues Then
                    ' HACK :-( casting to ICacheableRecord is appropriate when
                    ' calling the GetInternalValue() since that method is 
                    ' strictly for the engine but I don't like exposing a public 
                    ' method that would only be confusing on the IRecord 
                    ' interface
                    Me.AddElement(c, CType(r, ICacheableRecord).GetInternalValue(c))
                Else
                    Me.AddElement(c, r.GetValue(c))
                End If
            Next
        End Sub

        Public Sub AddElements(ByVal k As PrimaryKey, ByVal r As IRecord)
            Me.AddElements(k, r, False)
        End Sub

        ''' <summary>
        ''' Populates this object with the values from the specified Foreign Key
        ''' using CURRENT values from the specified Record.
        ''' If the values read from the Record are Nothing then they will not be
        ''' recorded in the key.
        ''' </summary>
        Public Sub AddElements(ByVal k As ForeignKey, ByVal r As IRecord, ByVal bIsUseInternalValues As Boolean)
            If IsNothing(k) Then
                Throw New ArgumentNullException("k")
            End If
            If IsNothing(r) Then
                Throw New ArgumentNullException("r")
            End If
            If Not TableDefinition.Equals(k.TableDefinition, r.TableAccess.TableDefinition) Then
                Throw New InvalidOperationException("The specified Record and Key do not belong to the same table.")
            End If
            Dim c, pc As BaseColumn
            For Each c In k.Columns
                ' Each value is read from this record's child column, but it is validated,
                ' formatted and named by the mapped parent column. Entry order follows this key's
                ' Columns.
                pc = k.GetParentColumn(c)
                If bIsUseInternalValues Then
                    ' HACK :-( casting to ICacheableRecord is appropriate when
                    ' calling the GetInternalValue() since that method is 
                    ' strictly for the engine but I don't like exposing a public 
                    ' method that would only be confusing on the IRecord 
                    ' interface
                    Me.AddElement(pc, CType(r, ICacheableRecord).GetInternalValue(c))
                Else
                    Me.AddElement(pc, r.GetValue(c))
                End If
            Next
        End Sub

        Public Sub AddElements(ByVal k As ForeignKey, ByVal r As IRecord)
            Me.AddElements(k, r, False)
        End Sub

#End Region

#Region " AddElementsFromChildKey Method "

        ''' <summary>
        ''' Adds elements to the KeyValue object using the Column mapping
        ''' of the childKey specified.  The mapping in the childKey is of
        ''' child Column => parent Column.  For the specified parentRecord
        ''' each parent column in the childKey will be obtained, and the 
        ''' corresponding value added to this KeyValue object as the child
        ''' Column.
        ''' </summary>
        ''' ---------------------------------------------------------------------
        ''' <param name="childKey">The child ForeignKey that has the Column
        ''' mappings for child Column => parent Column.
        ''' </param>
        ''' <param name="parentRecord">The Parent Record to obtain the parent
        ''' Column values from.</param>
        ''' ---------------------------------------------------------------------
        Public Sub AddElementsFromChildKey(ByVal childKey As ForeignKey, ByVal parentRecord As IRecord)
            If IsNothing(childKey) Then
                Throw New ArgumentNullException("k")
            End If
            If IsNothing(parentRecord) Then
                Throw New ArgumentNullException("r")
            End If

            ' The Record must be that of the parent table, not child table
            If Not TableDefinition.Equals(childKey.PrimaryKeyTableDefinition, parentRecord.TableAccess.TableDefinition) Then
                Throw New InvalidOperationException("The specified Record does not belong to the Key's Parent table.")
            End If

            ' loop through the child columns and find the parent column, then add
            ' the Record value to this KeyValue object indexed by the child column
            Dim childColumn, parentColumn As BaseColumn
            For Each childColumn In childKey.Columns
                parentColumn = childKey.GetParentColumn(childColumn)
                ' Here the reverse applies: the value is read from the parent column, and it is
                ' validated, formatted and named by the child column.
                Me.AddElement(childColumn, parentRecord.GetValue(parentColumn))
            Next
        End Sub

#End Region

#Region " GetColumnValue "
        ''' <summary>
        ''' The column must have been added under the naming rule used in AddElement, or
        ''' ColumnValueByName throws.
        ''' </summary>
        Public Function GetColumnValue(ByVal column As BaseColumn) As ColumnValue

            Dim columnName As String
            If column.TableDefinition.TableType = TableDefinition.TableTypes.Virtual Then
                columnName = column.UniqueName
            Else
                columnName = column.InternalName
            End If

            Dim formatedValue As String = Me.ColumnValueByName(columnName)
            Dim result As ColumnValue = column.ParseValue(formatedValue)
            Return result
        End Function
#End Region

#Region " ColumnValueByName Method "

        ''' <summary>
        ''' Returns the string value for the specified column Internal Name.
        ''' If the specified column Internal Name does not represent a column
        ''' in this object, then an Exception is thrown.
        ''' </summary>
        ''' ---------------------------------------------------------------------
        Public Function ColumnValueByName(ByVal columnName As String) As String
            ' Names are unique because AddElement skips duplicates, so IndexOf finds the only
            ' match. The returned string is Nothing if Nothing was stored.
            If Me._columnNames.Contains(columnName) Then
                Return CStr(Me._columnValues.Item(Me._columnNames.IndexOf(columnName)))
            End If
            Throw New Exception("Invalid parameter in KeyValue.ColumnValueByName()")
        End Function
#End Region

#Region " ColumnValue Method "

        ''' <summary>
        ''' Returns the value in the column at the specified index physical
        ''' position in the column list.
        ''' If the specified index does not exist then an Exception is thrown.
        ''' </summary>
        ''' ---------------------------------------------------------------------
        Public Function ColumnValue(ByVal columnIndex As Integer) As String
            ' Only the upper bound is checked. For a negative index, ArrayList.Item throws
            ' ArgumentOutOfRangeException instead.
            If columnIndex <= _
                    Me.Count - 1 Then
                Return CStr(Me._columnValues.Item(columnIndex))
            End If
            Throw New Exception("Invalid parameter in KeyValue.ColumnValueByIndex()")
        End Function
#End Region

#Region " ColumnName Method "

        ''' <summary>
        ''' Returns the Column Internal Name for the specified physical index
        ''' position in the column list.  This is so the columns and values 
        ''' can be accessed by index if needed.
        ''' If the specified index does not exist then an Exception is thrown.
        ''' </summary>
        ''' ---------------------------------------------------------------------
        Public Function ColumnName(ByVal columnIndex As Integer) As String
            ' Only the upper bound is checked. For a negative index, ArrayList.Item throws
            ' ArgumentOutOfRangeException instead.
            If columnIndex <= _
                    Me.Count - 1 Then
                Return CStr(Me._columnNames.Item(columnIndex))
            End If
            Throw New Exception("Invalid parameter in KeyValue.ColumnValueByIndex()")
        End Function
#End Region

#Region " Count Property "

        ''' <summary>
        ''' Returns the number of Columns in this KeyValue
        ''' </summary>
        ''' ---------------------------------------------------------------------
        Public ReadOnly Property Count() As Integer
            Get
                Return _columnValues.Count
            End Get
        End Property
#End Region

#Region " IsNull Property "

        ''' <summary>
        ''' Returns True if all values stored in this Key are Nothing, False 
        ''' otherwise.
        ''' </summary>
        ''' ---------------------------------------------------------------------
        Public ReadOnly Property IsNull() As Boolean
            Get
                Dim colValue As String
                For Each colValue In Me._columnValues
                    ' An empty string is not Nothing, so a single "" value makes the key non-null.
                    If Not IsNothing(colValue) Then
                        Return (False)
                    End If
                Next
                ' default to true if the key has no values at all
                Return True
            End Get
        End Property
#End Region

#Region " ToXmlString Methods "
        Public Function ToXmlString() As String
            ' VB string comparison treats Nothing and "" alike here. A built string is never
            ' empty, so it is reused until the next AddElement.
            If Me._xmlStringCache = Nothing Then
                Dim outputString As New StringWriter
                ' No declaration and no indentation are written. For example, one column et_key
                ' with value 4 gives "<key><cv><c>et_key</c><v>4</v></cv></key>", and an empty key
                ' gives "<key />".
                Dim output As New XmlTextWriter(outputString)
                output.WriteStartElement("key")
                Dim i As Integer
                For i = 0 To Me.Count - 1
                    output.WriteStartElement(ColumnValueElementName)
                    output.WriteElementString(ColumnElementName, Me._columnNames.Item(i).ToString())
                    ' A Nothing value is written as an empty element and reads back as "". In this
                    ' string form, and therefore for Equals, Nothing and "" are indistinguishable.
                    output.WriteElementString(ValueElementName, CStr(Me._columnValues.Item(i)))
                    output.WriteEndElement()
                Next
                output.WriteEndElement()
                Me._xmlStringCache = outputString.ToString()
                Return (outputString.ToString())
            Else
                Return (Me._xmlStringCache)
            End If
        End Function

        ''' <summary>
        ''' Shared Method that reads an XML String and converts it to a KeyValue
        ''' Object.
        ''' - returns Nothing if the Key isNull
        ''' <param name="key">The XML String to convert to a KeyValue Object.</param>
        ''' <exception cref="ArgumentOutOfRangeException">Thrown if the key String
        ''' parameter is not an XML String representing a KeyValue Object.
        ''' </exception>
        ''' </summary>
        Public Shared Function XmlToKey(ByVal key As String) As KeyValue
            ' This is the exact text that SerializeValues writes for a Nothing entry and that
            ' ToXmlString writes for an empty key. Other spellings of an empty key reach the
            ' IsNull check below.
            If "<key />" = key Then
                Return Nothing
            End If
            If key.StartsWith("<key") Then
                Dim xml As New XmlDocument
                ' With no resolver, nothing referenced from the string is fetched while loading.
                xml.XmlResolver = Nothing
                ' Input is expected in the compact form ToXmlString writes. FirstChild has to be
                ' the key element, and whitespace between elements would show up as extra child
                ' nodes. Values made only of spaces are kept.
                xml.PreserveWhitespace = True
                xml.LoadXml(key)
                Dim n As XmlNode = xml.FirstChild
                Dim res As New KeyValue()

                For Each n In xml.FirstChild.ChildNodes
                    Dim c As XmlElement = n.Item("c")
                    Dim v As XmlElement = n.Item("v")
                    Dim columnName As String = c.InnerText
                    Dim columnValue As String = v.InnerText
                    ' Duplicate names in the string collapse to the first one, because AddElement
                    ' ignores repeats.
                    res.AddElement(columnName, columnValue)
                Next
                ' InnerText is never Nothing, so this is True only when the string holds no cv
                ' elements.
                If res.IsNull Then
                    Return Nothing
                End If
                Return res
            End If
            ' Strings that do not start with "<key" end here. Malformed XML that does start with
            ' it throws from LoadXml instead.
            Throw New ArgumentOutOfRangeException("key", key, Nothing)
        End Function

        Public Overrides Function ToString() As String
            Return Me.ToXmlString()
        End Function

#End Region

#Region " ToDisplayString Method "

        ''' <summary>
        ''' Only values are shown, separated by ", ". For example, values 4 and "A" give "4, A". A
        ''' Nothing value adds nothing.
        ''' </summary>
        Public Function ToDisplayString() As String
            Dim str As String = ""
            Dim i As Integer
            For i = 0 To Me._columnValues.Count - 1
                If i > 0 Then
                    str &= ", "
                End If
                str &= CStr(Me._columnValues.Item(i))
            Next
            Return (str)
        End Function
#End Region


#Region " Equals Method "
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Try
                If IsNothing(obj) Then
                    Return (False)
                End If
                If Not (TypeOf obj Is KeyValue) Then
                    Return (False)
                End If
                ' Keys are equal only with the same names, values and order. The same columns
                ' added in a different order compare unequal.
                If Me.ToString() <> obj.ToString() Then
                    Return (False)
                End If
                Return (True)
            Catch
                Return (False)
            End Try
        End Function
#End Region

#Region " GetHashCode Method "
        Public Overrides Function GetHashCode() As Integer
            Try
                ' The hash uses the same string as Equals, so equal keys always hash alike.
                Return (Me.ToString().GetHashCode())
            Catch
                Return (-1)
            End Try
        End Function
#End Region

#Region " Shared XML Serialization Methods "
        ''' <summary>
        ''' Shared Method that take an array of KeyValues and Serializes them 
        ''' into a String.  This String should be used for displaying the the
        ''' KeyValues to the End User/Developer.  Null value in KeyValues array
        ''' parameter are represented exactly as they are supposed to be.
        ''' <param name="values">The array of KeyValues to serialize.</param>
        ''' </summary>
        Friend Shared Function SerializeValues(ByVal values As KeyValue()) As String
            ' A Nothing array gives "<keys></keys>". Nothing entries are written as "<key />" and
            ' come back as Nothing from DeserializeValues, so positions are preserved.
            Dim b As New StringBuilder
            Dim kv As KeyValue

            b.Append("<keys>")

            If Not IsNothing(values) Then
                For Each kv In values
                    If IsNothing(kv) Then
                        b.Append("<key />")
                    Else
                        b.Append(kv.ToXmlString())
                    End If
                Next kv
            End If

            b.Append("</keys>")

            Return b.ToString()
        End Function

        Friend Shared Function DeserializeValues(ByVal keyValues As String) As KeyValue()
            If IsNothing(keyValues) Then
                Throw New ArgumentNullException("keyValues")
            End If
            If keyValues.StartsWith("<keys>") AndAlso keyValues.EndsWith("</keys>") Then
                Try
                    Dim xml As New XmlDocument
                    xml.XmlResolver = Nothing
                    xml.PreserveWhitespace = True
                    xml.LoadXml(keyValues)
                    Dim root As XmlNode = xml.FirstChild
                    ' There is one slot per child node of the root, in document order.
                    ' "<keys></keys>" gives an empty array.
                    Dim res() As KeyValue = _
                            CType(Array.CreateInstance(GetType(KeyValue), root.ChildNodes.Count), KeyValue())
                    Dim i As Integer
                    For i = 0 To res.Length - 1
                        Dim n As XmlNode = root.ChildNodes.Item(i)
                        Dim ch As String = n.OuterXml()
                        res(i) = KeyValue.XmlToKey(ch)
                    Next
                    Return res
                Catch ex As Exception
                End Try
            End If
            Throw New ArgumentOutOfRangeException("keyValues", keyValues, Nothing)
        End Function
#End Region

    End Class

End Namespace
