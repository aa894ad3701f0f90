Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Data
Imports System.Xml
Imports System.Runtime.Serialization
Imports System.Text

Namespace GalvaVik.Base.Data
	''' <summary>
	''' <p>
	''' A DataReader object is used to retrieve data from a database. It provides the ability
	''' via the use of filters, sorts, field selection, and the ability to select across joins of tables.
	''' </p>
	''' <p>
	''' DataReaders can be created by code, but the Designer default screen types contain code
	''' that builds DataReader objects for you. It is recommended that DataReader objects should be used instead of
	''' the SqlBuilder classes for your database queries.
	''' </p>
	''' <p>
	''' In code gen, you set the filter on the DataReader object, then simply grab the rows:
	''' <code lang="C#">
	''' MyBasePage.DataReader.Filter.AddFilter("1", new TrueFilter());
	''' BaseClasses.Data.BaseTable[] list = MyBasePage.DataReader.GetList();
	''' </code>
	''' </p>
	''' </summary>
	''' <seealso cref="TableAccess.GetRecordList(BaseFilter, SqlBuilderSortOrder, System.Int32, System.Int32)">TableAccess.GetRecordList</seealso>
	<Serializable()> _
	Public Class DataReader
		Implements ISerializable
		Implements ICloneable
		Implements ITableSource

		''' <summary>
		''' Declared WithEvents so that Filter_FilterChanged follows whatever CompoundFilter this
		''' field holds, including one assigned later in DeSerializeFromXml.
		''' </summary>
		Private WithEvents Filter As CompoundFilter

		Public Event QueryChanged As QueryChangedEventHandler

		Private Sub RaiseQueryChanged()
			RaiseQueryChanged(EventArgs.Empty)
		End Sub

		Private Sub RaiseQueryChanged(ByVal args As EventArgs)
			RaiseEvent QueryChanged(Me, args)
		End Sub

		Public Const IML_TAG_FILTER As String = "Fil"
		Public Const IML_TAG_ALWAYS_SORT_BY As String = "AlwSrtBy"
		Public Const IML_TAG_SORT_BY As String = "SrtBy"

		'Data Members
		<NonSerialized()> _
		Private TableAccess As TableAccess
		Private SortBy As SqlBuilderSortOrder
		Private AlwaysSortBy As SqlBuilderSortOrder

		'Constructors
		''' <exclude/>
		Public Sub New(ByVal tableAccess As TableAccess)
			Me.TableAccess = tableAccess
			Filter = New CompoundFilter
			Filter.CompoundingOperator = CompoundFilter.CompoundingOperators.And_Operator
			SortBy = New SqlBuilderSortOrder(True, False)
			AlwaysSortBy = New SqlBuilderSortOrder(True, False)
		End Sub

		'Serialization methods
		''' <summary>Initializes a new instance of the DataReader class that is serializable.</summary>
		''' <param name="info">The SerializationInfo to fill with data.</param>
		''' <param name="context">The destination for this serialization.</param>
		''' <exclude/>
		Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
			' TableAccess is NonSerialized, so it travels as an XML string under "_table". These
			' key names must match the ones written in GetObjectData.
			Me.TableAccess = TableAccess.DeserializeFromXml(info.GetString("_table"))
			Me.Filter = CType(info.GetValue("_filter", GetType(CompoundFilter)), CompoundFilter)
			Me.SortBy = CType(info.GetValue("_sortBy", GetType(SqlBuilderSortOrder)), SqlBuilderSortOrder)
			Me.AlwaysSortBy = CType(info.GetValue("_alwaysSortBy", GetType(SqlBuilderSortOrder)), SqlBuilderSortOrder)
		End Sub 'New

		''' <summary>Gets a collection of data targeted for a serialization <c>info</c> object.</summary>
		''' <param name="info">The SerializationInfo object to fill with data.</param>
		''' <param name="context">The destination (usually <c>Remoting.Message</c>) for this serialization.</param>
		''' <exclude/>
		Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
			' The key names here must match the ones read by the deserialization constructor.
			info.AddValue("_table", TableAccess.SerializeToXml(Me.TableAccess))
			info.AddValue("_filter", Filter)
			info.AddValue("_sortBy", Me.SortBy)
			info.AddValue("_alwaysSortBy", Me.AlwaysSortBy)
		End Sub 'GetObjectData

		'Methods
		''' <seealso cref="TableAccess.GetRecordList(BaseFilter, SqlBuilderSortOrder, int, int)">getRecordList</seealso>
		Public Function GetList(ByVal pageNumber As Integer, ByVal batchSize As Integer, ByRef totalRows As Integer) As ArrayList
			' totalRows is passed by reference straight through to GetRecordList.
			Dim results As ArrayList = Me.TableAccess.GetRecordList(Filter, GetSqlOrderByClause(), pageNumber, batchSize, totalRows)
			Return results
		End Function 'GetList

		''' <seealso cref="TableAccess.GetRecordList(BaseFilter, SqlBuilderSortOrder, int, int)">getRecordList</seealso>
		Public Function GetList(ByVal pageNumber As Integer, ByVal batchSize As Integer) As ArrayList
			' A literal passed to a ByRef parameter is copied to a temporary, so the total row
			' count is discarded.
			Return GetList(pageNumber, batchSize, 0)
		End Function 'GetList

		''' <seealso cref="TableAccess.GetRecordCount(BaseFilter, SqlBuilderSortOrder)">getRecordCount</seealso>
		Public Function GetCount(ByVal pageNumber As Integer, ByVal batchSize As Integer, ByRef totalRecords As Integer) As Integer
			' Stays -1 if GetRecordList does not set it. In that case the result is 0 for any
			' non-negative page.
			Dim totalRecs As Integer = -1
			Dim array As ArrayList = Me.TableAccess.GetRecordList(Filter, Nothing, 0, 0, totalRecs)
			' Rows on a zero-based page. With totalRecs = 45 and batchSize = 20, page 2 gives
			' Min(20, 45 - 40) = 5 and page 3 gives Max(0, -15) = 0.
			Dim numRecs As Integer = Math.Max(0, Math.Min(batchSize, totalRecs - pageNumber * batchSize))
			totalRecords = totalRecs
			Return numRecs
		End Function 'GetCount

		''' <seealso cref="TableAccess.GetRecordCount(BaseFilter, SqlBuilderSortOrder)">getRecordCount</seealso>
		Public Function GetCount(ByVal pageNumber As Integer, ByVal batchSize As Integer) As Integer
			Return GetCount(pageNumber, batchSize, 0)
		End Function 'GetCount

		Public Function GetSum(ByVal col As BaseColumn, ByVal pageNumber As Integer, ByVal batchSize As Integer, ByRef totalRecords As Integer) As Decimal
			Dim sumResult As Decimal = 0
			' Left at -1, with a sum of 0, when the statistics text is empty or not numeric.
			totalRecords = -1
			Dim statsColumnSelection As New SqlBuilderColumnSelection(False, False)
			statsColumnSelection.AddColumn(col, SqlBuilderColumnOperation.OperationType.Sum)
			Dim Statistics As String = Me.TableAccess.GetStatistics( _
				statsColumnSelection, _
				Filter, _
				GetSqlOrderByClause(), _
				pageNumber, _
				batchSize)
			' Checked before Decimal.Parse, which would throw on empty or non-numeric text.
			If Len(Trim(Statistics)) > 0 AndAlso IsNumeric(Statistics) Then
				sumResult = Decimal.Parse(Statistics)
				' Counts every record matching the filter, not just those on the requested page.
				totalRecords = CInt(Me.TableAccess.GetRecordCount(Filter, GetSqlOrderByClause()))
			End If
			Return sumResult
		End Function 'GetSum

		Public Function GetSum(ByVal col As BaseColumn, ByVal pageNumber As Integer, ByVal batchSize As Integer) As Decimal
			Return GetSum(col, pageNumber, batchSize, 0)
		End Function 'GetSum


		Public Function GetData(ByVal pageNumber As Integer, ByVal batchSize As Integer, ByRef totalRows As Integer) As DataSet
			Dim data As New DataSet
			Dim bt As ArrayList = GetList(pageNumber, batchSize, totalRows)
			' ArrayList.ToArray(Type) throws InvalidCastException if any element is not a
			' BaseRecord.
			Dim tbl As DataTable = Me.TableAccess.CreateDataTable(CType(bt.ToArray(GetType(BaseRecord)), BaseRecord()), "PrimaryTable")
			data.Tables.Add(tbl)
			Return data
		End Function 'GetData

		Public Function GetData(ByVal pageNumber As Integer, ByVal batchSize As Integer) As DataSet
			Return GetData(pageNumber, batchSize, 0)
		End Function 'GetData

		''' <summary>
		''' Returns the live filter. Edits made through it raise QueryChanged by way of
		''' FilterChanged.
		''' </summary>
		Public Function GetFilter() As CompoundFilter
			Return Me.Filter
		End Function 'GetFilter

		Public Function GetTable() As TableAccess Implements ITableSource.GetTable
			Return Me.TableAccess
		End Function 'GetTable

		''' <summary>
		''' Returns the live sort order. DataReader does not listen to it, so edits made through it
		''' raise no QueryChanged. Use SetSortBy for that.
		''' </summary>
		Public Function GetSortBy() As SqlBuilderSortOrder
			Return Me.SortBy
		End Function 'GetSortBy

		''' <seealso cref="TableAccess.GetRecordList(BaseFilter,SqlBuilderSortOrder,int,int)">getRecordList</seealso>
		Public Sub SetSortBy(ByVal value As SqlBuilderSortOrder)
			' Must not be Nothing, because GetSqlOrderByClause reads its properties.
			Me.SortBy = value
			RaiseQueryChanged()
		End Sub 'SetSortBy

		Public Function GetAlwaysSortBy() As SqlBuilderSortOrder
			Return Me.AlwaysSortBy
		End Function 'GetAlwaysSortBy

		''' <seealso cref="TableAccess.GetRecordList(BaseFilter, SqlBuilderSortOrder, System.Int32, System.Int32)">TableAccess.getRecordList</seealso>
		Public Sub SetAlwaysSortBy(ByVal value As SqlBuilderSortOrder)
			Me.AlwaysSortBy = value
			RaiseQueryChanged()
		End Sub 'SetAlwaysSortBy

		Private Function GetSqlOrderByClause() As SqlBuilderSortOrder
			' Builds a new order on every call so neither stored order is modified. The expand and
			' case flags come from SortBy alone. SortBy columns are added before AlwaysSortBy
			' columns.
			Dim sort As New SqlBuilderSortOrder(SortBy.ExpandForeignKeyColums, SortBy.IsCaseInSensitive)
			sort.AddColumns(SortBy)
			sort.AddColumns(AlwaysSortBy)
			Return sort
		End Function

		Public Sub Filter_FilterChanged(ByVal source As Object, ByVal args As EventArgs) Handles Filter.FilterChanged
			RaiseQueryChanged()
		End Sub

		'Serialization methods

#Region "DataReader XML serialization"

		Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As DataReader
			Dim elem As XmlElement
			elem = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
			' All three child elements must be present. elem.Item returns Nothing for a missing
			' tag, and reading OuterXml on it then fails.
			Dim alwaysSortBy As SqlBuilderSortOrder = SqlBuilderSortOrder.DeSerializeFromXml(CType(elem.Item(IML_TAG_ALWAYS_SORT_BY), XmlElement).OuterXml)
			Dim sortBy As SqlBuilderSortOrder = SqlBuilderSortOrder.DeSerializeFromXml(CType(elem.Item(IML_TAG_SORT_BY), XmlElement).OuterXml)
			Dim filter As CompoundFilter = CompoundFilter.DeSerializeFromXml(CType(elem.Item(IML_TAG_FILTER), XmlElement).OuterXml)
			' The tag "tUt" must match the one used in SerializeToXml.
			Dim tables As TableAccess = XmlDataObjectDefinition.DeserializeTableAccessFromXmlElement(elem, "tUt")
			Dim rdr As New DataReader(tables)
			' Fields are set directly, bypassing the setters, so no QueryChanged is raised while
			' building. Assigning the WithEvents Filter field hooks Filter_FilterChanged to the
			' new filter.
			rdr.AlwaysSortBy = alwaysSortBy
			rdr.SortBy = sortBy
			rdr.Filter = filter
			Return rdr
		End Function

		Public Function SerializeToXml(ByVal name As String) As XmlElement
			Dim elem As XmlElement
			elem = XmlDataObjectDefinition.MakeXmlElementNode(name)

			Dim alwaysSortByElem As XmlElement = Me.AlwaysSortBy.SerializeToXml(IML_TAG_ALWAYS_SORT_BY)
			Dim sortByElem As XmlElement = Me.SortBy.SerializeToXml(IML_TAG_SORT_BY)

			Dim tablesElem As XmlElement = XmlDataObjectDefinition.SerializeTableAccessToXmlElement(Me.TableAccess, "tUt")
			Dim filterElem As XmlElement = Me.Filter.SerializeToXml(IML_TAG_FILTER)

			elem.AppendChild(alwaysSortByElem)
			elem.AppendChild(sortByElem)
			elem.AppendChild(tablesElem)
			elem.AppendChild(filterElem)
			Return elem
		End Function

		Public Function Clone() As Object Implements ICloneable.Clone
			' A deep copy made by an XML round trip. The element name is only used transiently.
			' QueryChanged subscribers are not carried over to the copy.
			Return DeSerializeFromXml(SerializeToXml("IS").OuterXml)
		End Function

#End Region

		Public Delegate Sub QueryChangedEventHandler(ByVal source As Object, ByVal args As EventArgs)

	End Class 'DataReader

End Namespace
