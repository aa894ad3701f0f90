' Wraps a BaseTable with a filter and two sort orders so callers can page through records, count
' them, sum a column or get a DataSet without building queries themselves. Each record query
' passes the same CompoundFilter plus an order from GetSqlOrderByClause, which places SortBy ahead
' of AlwaysSortBy. Changes made through SetSortBy, SetAlwaysSortBy or the filter's FilterChanged
' event all surface as a single QueryChanged event. State is saved two ways. ISerializable stores
' the table as XML text alongside the filter and sort objects. SerializeToXml and
' DeSerializeFromXml write and read only the parts that differ from a fresh reader, and Clone
' round-trips through that XML. SqlBuilderSortDirection pairs a column with an ascending or
' descending direction and has its own XML form.
Imports BaseClasses.Client
Imports System.Data.SqlClient
Imports System.Xml

Namespace BaseClasses.Data

    <Serializable()> _
    Public Class DataReader
        Implements Runtime.Serialization.ISerializable
        Implements ICloneable
        Implements ITableSource

        ''' <summary>
        ''' Child element names used by SerializeToXml and looked up by DeSerializeFromXml. Renaming
        ''' one breaks reading of XML written earlier.
        ''' </summary>
        Public Const IML_TAG_FILTER As String = "Fil"
        Public Const IML_TAG_ALWAYS_SORT_BY As String = "AlwSrtBy"
        Public Const IML_TAG_SORT_BY As String = "SrtBy"


        ''' <summary>
        ''' Raised after SetSortBy, after SetAlwaysSortBy, and whenever the filter raises
        ''' FilterChanged. Changing a returned sort order in place does not raise it.
        ''' </summary>
        Public Event QueryChanged(ByVal source As Object, ByVal args As System.EventArgs)

        Private Overloads Sub RaiseQueryChanged()
            Me.RaiseQueryChanged(EventArgs.Empty)
        End Sub

        Private Overloads Sub RaiseQueryChanged(ByVal args As System.EventArgs)
            RaiseEvent QueryChanged(Me, args)
        End Sub

        ''' <summary>
        ''' Excluded from the default serializer. GetObjectData stores the table as an XML string
        ''' under "_table" instead.
        ''' </summary>
        <NonSerialized()> _
        Private BaseTable As BaseTable

        ''' <summary>
        ''' Because the field is WithEvents, assigning a new CompoundFilter moves the FilterChanged
        ''' handler to the new object. This is why DeSerializeFromXml can swap the filter and still
        ''' get change notifications.
        ''' </summary>
        Private WithEvents Filter As CompoundFilter
        Private SortBy As SqlBuilderSortOrder
        Private AlwaysSortBy As SqlBuilderSortOrder

        ''' <summary>
        ''' The filter starts empty with And compounding, and both sort orders start empty.
        ''' SerializeToXml compares against exactly these defaults.
        ''' </summary>
        Sub New(ByVal BaseTable As BaseTable)
            Me.BaseTable = BaseTable

            Me.Filter = New CompoundFilter()
            Me.Filter.CompoundingOperator = CompoundFilter.CompoundingOperators.And_Operator


            Me.SortBy = New SqlBuilderSortOrder(True, False)
            Me.AlwaysSortBy = New SqlBuilderSortOrder(True, False)
        End Sub

        ' Serialization Constructor
        Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            ' The keys read here must match those written in GetObjectData. The table is rebuilt
            ' from its XML string rather than read as an object.
            Me.BaseTable = BaseTable.DeserializeFromXml(info.GetString("_table"))
            Me.Filter = CType(info.GetValue("_filter", GetType(CompoundFilter)), CompoundFilter)
            Me.SortBy = CType(info.GetValue("_sortBy", GetType(SqlBuilderSortOrder)), SqlBuilderSortOrder)
            Me.AlwaysSortBy = CType(info.GetValue("_alwaysSortBy", GetType(SqlBuilderSortOrder)), SqlBuilderSortOrder)

        End Sub

        ' Serialize object
        Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
            ' Subclasses overriding this should call the base so that the four keys the
            ' serialization constructor expects are present.
            info.AddValue("_table", BaseTable.SerializeToXml(Me.BaseTable))
            info.AddValue("_filter", Me.Filter)
            info.AddValue("_sortBy", Me.SortBy)
            info.AddValue("_alwaysSortBy", Me.AlwaysSortBy)
        End Sub

        Public Function GetRecordList(ByVal pageNumber As Integer, ByVal batchSize As Integer, ByRef totalRows As Integer) As System.Collections.ArrayList
            ' The page size, page number and totalRows are passed straight to the table along with
            ' the merged sort order.
            Return Me.BaseTable.GetRecordList(Me.Filter, GetSqlOrderByClause(), pageNumber, batchSize, totalRows)
        End Function

        Public Function GetRecordList(ByVal pageNumber As Integer, ByVal batchSize As Integer) As System.Collections.ArrayList
            ' A literal 0 is passed to the ByRef parameter, so any total the table reports is
            ' discarded.
            Return Me.GetRecordList(pageNumber, batchSize, 0)
        End Function

        Public Function GetCount(ByVal pageNumber As Integer, ByVal batchSize As Integer, ByRef totalRecords As Integer) As Integer
            Dim total As Integer = -1
            ' Only the total is used. The list is fetched with no order, page 0 and batch size 0,
            ' and then ignored.
            Dim list As System.Collections.ArrayList = Me.BaseTable.GetRecordList(Me.Filter, Nothing, 0, 0, total)

            ' Counts the rows on a zero-based page, clamped to the range 0..batchSize. For
            ' example, with total 25 and batchSize 10: page 2 gives min(10, 25-20) = 5, and page 3
            ' gives 25-30 = -5, which max clamps to 0.
            Dim rowCount As Integer = Math.Max(0, Math.Min(batchSize, total - (pageNumber * batchSize)))
            totalRecords = total

            Return rowCount
        End Function

        Public Function GetCount(ByVal pageNumber As Integer, ByVal batchSize As Integer) As Integer
            Return Me.GetCount(pageNumber, batchSize, 0)
        End Function

        ''' <summary>
        ''' totalRecords stays -1 and the result stays 0 unless the statistics query returns
        ''' non-blank numeric text. Only then is the record count fetched.
        ''' </summary>
        Public Function GetSum(ByVal col As BaseColumn, ByVal pageNumber As Integer, ByVal batchSize As Integer, ByRef totalRecords As Integer) As Decimal

            Dim r As Decimal = CType(0, Decimal)
            totalRecords = -1

            Dim s As New SqlBuilderColumnSelection(False, False)
            ' The selection holds just the one column with a Sum operation, so the statistics
            ' string is expected to be that single sum.
            s.AddColumn(col, SqlBuilderColumnOperation.OperationType.Sum)

            Dim result As String = Me.BaseTable.GetColumnStatistics(s, Me.Filter, GetSqlOrderByClause(), pageNumber, batchSize)
            ' IsNumeric and Decimal.Parse both follow the current culture. A blank or non-numeric
            ' result, for example from a sum over no rows, leaves r at 0.
            If Len(Trim(result)) > 0 AndAlso IsNumeric(result) Then
                r = Decimal.Parse(result)
                totalRecords = CInt(Me.BaseTable.GetRecordListCount(Me.Filter, GetSqlOrderByClause()))
            End If

            Return r
        End Function

        Public Function GetSum(ByVal col As BaseColumn, ByVal pageNumber As Integer, ByVal batchSize As Integer) As Decimal
            Return Me.GetSum(col, pageNumber, batchSize, 0)
        End Function

        Public Function GetData(ByVal pageNumber As Integer, ByVal batchSize As Integer, ByRef totalRows As Integer) As System.Data.DataSet

            Dim r As New System.Data.DataSet
            ' totalRows is passed on ByRef, so the caller receives whatever total GetRecordList
            ' sets.
            Dim list As System.Collections.ArrayList = GetRecordList(pageNumber, batchSize, totalRows)
            ' ArrayList.ToArray with a type throws InvalidCastException if any element is not a
            ' BaseRecord. The resulting table is named "PrimaryTable", and that is the name
            ' callers must use to find it in the DataSet.
            Dim dt As System.Data.DataTable = Me.BaseTable.CreateDataTable(list.ToArray(GetType(BaseRecord)), "PrimaryTable")
            r.Tables.Add(dt)
            Return r

        End Function

        Public Function GetData(ByVal pageNumber As Integer, ByVal batchSize As Integer) As System.Data.DataSet
            Return Me.GetData(pageNumber, batchSize, 0)
        End Function

        ''' <summary>
        ''' Returns the reader's own filter instance, so changes made to it apply to every later
        ''' query from this reader.
        ''' </summary>
        Public Function GetFilter() As CompoundFilter
            Return Me.Filter
        End Function

        Public Function GetTable() As BaseTable Implements ITableSource.GetTable
            Return Me.BaseTable
        End Function

        ''' <summary>
        ''' Returns the live order object. Changing it in place alters later queries but raises no
        ''' QueryChanged, unlike SetSortBy.
        ''' </summary>
        Public Function GetSortBy() As Data.SqlBuilderSortOrder
            Return Me.SortBy
        End Function

        Public Sub SetSortBy(ByVal value As Data.SqlBuilderSortOrder)
            Me.SortBy = value
            RaiseQueryChanged()
        End Sub

        Public Function GetAlwaysSortBy() As Data.SqlBuilderSortOrder
            Return Me.AlwaysSortBy
        End Function

        Public Sub SetAlwaysSortBy(ByVal value As Data.SqlBuilderSortOrder)
            Me.AlwaysSortBy = value
            RaiseQueryChanged()
        End Sub

        ''' <summary>
        ''' Builds a new order on each call rather than adding to SortBy. It takes its two
        ''' constructor arguments from SortBy's ExpandForeignKeyColums and IsCaseInSensitive. SortBy
        ''' columns come first, so AlwaysSortBy only breaks ties: SortBy Name Asc plus AlwaysSortBy
        ''' Id Asc orders by Name, then Id.
        ''' </summary>
        Private Function GetSqlOrderByClause() As SqlBuilderSortOrder
            Dim s As New SqlBuilderSortOrder(Me.SortBy.ExpandForeignKeyColums, Me.SortBy.IsCaseInSensitive)
            s.AddColumns(Me.SortBy)
            s.AddColumns(Me.AlwaysSortBy)

            Return s
        End Function

        ''' <summary>
        ''' Connected through the WithEvents Filter field. It forwards the filter change as a
        ''' QueryChanged with empty args.
        ''' </summary>
        Public Sub Filter_FilterChanged(ByVal source As Object, ByVal args As System.EventArgs) Handles Filter.FilterChanged
            RaiseQueryChanged()
        End Sub


        ''' <summary>
        ''' Each child element is optional. A missing one leaves the default that the DataReader
        ''' constructor set. The element name of the root itself is not checked.
        ''' </summary>
        Public Shared Shadows Function DeSerializeFromXml(ByVal myElementStr As String) As DataReader
            Dim myElement As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
            Dim alwaysSortByElement As System.Xml.XmlElement = myElement(IML_TAG_ALWAYS_SORT_BY)
            Dim sortByElement As System.Xml.XmlElement = myElement(IML_TAG_SORT_BY)
            Dim filterElement As System.Xml.XmlElement = myElement(IML_TAG_FILTER)

            Dim newAlwaysSortBy As BaseClasses.Data.SqlBuilderSortOrder
            If Not IsNothing(alwaysSortByElement) Then
                newAlwaysSortBy = SqlBuilderSortOrder.DeSerializeFromXml(alwaysSortByElement.OuterXml)
            End If
            Dim newSortBy As BaseClasses.Data.SqlBuilderSortOrder
            If Not IsNothing(sortByElement) Then
                newSortBy = SqlBuilderSortOrder.DeSerializeFromXml(sortByElement.OuterXml)
            End If
            Dim newFilter As BaseClasses.Data.CompoundFilter
            If Not IsNothing(filterElement) Then
                newFilter = CompoundFilter.DeSerializeFromXml(filterElement.OuterXml)
            End If
            ' The table is read from the "tUt" child that SerializeToXml always writes.
            Dim table As BaseClasses.Data.BaseTable = XmlDataObjectDefinition.DeserializeBaseTableFromXmlElement(myElement, "tUt")
            Dim r As New DataReader(table)

            If Not IsNothing(newAlwaysSortBy) Then
                r.AlwaysSortBy = newAlwaysSortBy
            End If
            If Not IsNothing(newSortBy) Then
                r.SortBy = newSortBy
            End If
            If Not IsNothing(newFilter) Then
                r.Filter = newFilter
            End If
            Return r
        End Function

        ''' <summary>
        ''' Compares each part against a fresh DataReader on the same table and writes only parts
        ''' that differ. This depends on Equals of the sort and filter types recognising an
        ''' unchanged default. Child order is AlwaysSrtBy, SrtBy, tUt, Fil. Reading looks children
        ''' up by name, so the order does not matter.
        ''' </summary>
        Public Overloads Function SerializeToXml(ByVal name As String) As System.Xml.XmlElement
            Dim tableElement As System.Xml.XmlElement
            Dim myElement As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
            Dim defaultReader As New DataReader(BaseTable)
            If Not Me.AlwaysSortBy.Equals(defaultReader.AlwaysSortBy) Then
                Dim alwaysSortByElement As System.Xml.XmlElement = Me.AlwaysSortBy.SerializeToXml(IML_TAG_ALWAYS_SORT_BY)
                myElement.AppendChild(alwaysSortByElement)
            End If
            If Not Me.SortBy.Equals(defaultReader.SortBy) Then
                Dim sortByElement As System.Xml.XmlElement = Me.SortBy.SerializeToXml(IML_TAG_SORT_BY)
                myElement.AppendChild(sortByElement)
            End If
            tableElement = XmlDataObjectDefinition.SerializeBaseTableToXmlElement(Me.BaseTable, "tUt")
            myElement.AppendChild(tableElement)

            If Not Me.Filter.Equals(defaultReader.Filter) Then
                Dim filterElement As System.Xml.XmlElement = Me.Filter.SerializeToXml(IML_TAG_FILTER)
                myElement.AppendChild(filterElement)
            End If
            Return myElement
        End Function

        Public Function Clone() As Object Implements System.ICloneable.Clone
            ' Round-trips through XML under the root name "IS", which DeSerializeFromXml ignores.
            ' The clone is a new object, so handlers attached to QueryChanged on this reader are
            ' not carried over.
            Return DeSerializeFromXml(Me.SerializeToXml("IS").OuterXml)
        End Function
    End Class

    <Serializable()> _
    Public Class SqlBuilderSortDirection

        Public Const IML_TAG_ORDER_DIR As String = "OrderDir"

        ''' <summary>
        ''' Desc is 0, so an unassigned OrderDir is Desc. Both constructors set the direction
        ''' explicitly.
        ''' </summary>
        Public Enum OrderDir
            Desc
            Asc
        End Enum

        ' Gets the enum type from a string
        Public Shared Function ToOrderDir(ByVal s As String) As OrderDir
            Dim r As OrderDir
            Try
                r = [Enum].Parse(GetType(OrderDir), s, True)
            Catch ex As Exception
                Throw New ArgumentException(Global.BaseClasses.Resources.RU.GetErrMsg_InvalidEnumValueString(GetType(OrderDir)), "s", ex)
            End Try

            Return r
        End Function

        ' Translates the order by direction to sql order by direction
        Public Shared Function ToSqlOrderDir(ByVal d As OrderDir) As String
            Dim r As String
            Select Case d
                Case OrderDir.Asc
                    r = "Asc"

                Case OrderDir.Desc
                    r = "Desc"

                Case Else
                    Throw New ArgumentOutOfRangeException("d")

            End Select

            Return r

        End Function
        ''' <summary>
        ''' Swaps Asc and Desc. A value outside the enum is left unchanged.
        ''' </summary>
        Public Sub Reverse()
            If Me.OrderDirection = OrderDir.Asc Then
                Me.OrderDirection = OrderDir.Desc
            ElseIf Me.OrderDirection = OrderDir.Desc Then
                Me.OrderDirection = OrderDir.Asc
            End If
        End Sub

        Public Sub New(ByVal col As BaseColumn, ByVal orderDirection As OrderDir)
            ' Builds the direction with no alias information.
            Me.New(col, Nothing, orderDirection)
        End Sub

        Public Sub New(ByVal col As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo, ByVal orderDirection As OrderDir)
            Me.Column = col
            Me.AliasInfo = aliasInfo
            Me.OrderDirection = orderDirection
        End Sub

        Private _col As BaseColumn
        Public Property Column() As BaseColumn
            Get
                Return _col
            End Get

            Set(ByVal Value As BaseColumn)
                _col = Value
            End Set
        End Property

        Private _AliasInfo As IdentifierAliasInfo
        Public Property AliasInfo() As IdentifierAliasInfo
            Get
                Return _AliasInfo
            End Get

            Set(ByVal Value As IdentifierAliasInfo)
                _AliasInfo = Value
            End Set
        End Property

        Private _orderDir As OrderDir
        Public Property OrderDirection() As SqlBuilderSortDirection.OrderDir
            Get
                Return _orderDir
            End Get
            Set(ByVal Value As SqlBuilderSortDirection.OrderDir)
                _orderDir = Value
            End Set
        End Property
        ''' <summary>
        ''' Reads the OrderDir text and the "Col" child. AliasInfo is not part of the XML, so a
        ''' deserialized instance always has AliasInfo Nothing.
        ''' </summary>
        Public Shared Shadows Function DeSerializeFromXml(ByVal myElementStr As String) As SqlBuilderSortDirection
            Dim myElement As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
            Dim orderDir As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_ORDER_DIR)
            Dim col As BaseClasses.Data.BaseColumn = XmlDataObjectDefinition.DeserializeColumnFromXmlElement(myElement("Col"))
            Return New SqlBuilderSortDirection(col, ToOrderDir(orderDir))
        End Function

        Public Function SerializeToXml(ByVal name As String) As System.Xml.XmlElement
            Dim colElement As System.Xml.XmlElement
            Dim myElement As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
            ' The direction is written with Enum.ToString as "Asc" or "Desc", which ToOrderDir
            ' parses back.
            Dim odElement As System.Xml.XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_ORDER_DIR, _orderDir.ToString())
            colElement = XmlDataObjectDefinition.SerializeColumnToXmlElement(Me._col)
            myElement.AppendChild(odElement)
            myElement.AppendChild(colElement)
            Return myElement
        End Function

    End Class
End Namespace
