' Holds an ordered list of columns and a parallel list of chosen values, where value i belongs to
' column i; the number of values is the current drill depth and the first column without a value
' is the next level to drill into. When the filter is enabled, Resolve turns each column/value
' pair into a ColumnValueFilter joined by AND inside a fresh CompoundFilter, and ToSql emits SQL
' from that resolved form. Every call that changes columns, values or depth raises FilterChanged.
' Columns must be present before their values, because AddColumnValue refuses a value once every
' column already has one; XML round-trips follow the same order.
Option Strict On
Imports System
Imports System.Collections
Imports System.Xml
Imports BaseClasses.Utils


Namespace BaseClasses.Data

    <System.SerializableAttribute()> _
    Public Class DrillDownFilter
        Inherits BaseFilter

#Region "Public Serializable Constants"
        Public Const IML_TAG_COLUMN_VALUES As String = "ColVals"
        Public Const IML_TAG_COLUMN_VALUE As String = "ColVal"
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Columns are added before values on purpose; passing values with no columns makes the
        ''' first AddColumnValue throw.
        ''' </summary>
        Public Sub New(ByVal columns As BaseColumn(), ByVal values As String())
            Me.New()
            If Not IsNothing(columns) Then
                AddColumns(columns)
            End If
            If Not IsNothing(values) Then
                For Each value As String In values
                    AddColumnValue(value)
                Next
            End If
        End Sub
        Public Sub New()
        End Sub
#End Region

#Region "Members"
        Private ColumnValueFilters As ArrayList = New ArrayList
        ''' <summary>
        ''' Columns and ColumnValues are parallel: ColumnValues(i) is the value for Columns(i), and
        ''' ColumnValues never holds more entries than Columns.
        ''' </summary>
        Private Columns As ArrayList = New ArrayList
        Private ColumnValues As ArrayList = New ArrayList

#End Region

#Region "Add and Get Columns"
        Public Sub AddColumn(ByVal col As BaseColumn)
            Columns.Add(col)
            RaiseFilterChanged()
        End Sub

        Public Sub AddColumns(ByVal cols As BaseColumn())
            Columns.AddRange(cols)
            RaiseFilterChanged()
        End Sub

        Public Function GetColumns() As BaseColumn()
            Return CType(Columns.ToArray(GetType(BaseColumn)), BaseColumn())
        End Function

        Public Sub AddColumnValue(ByVal val As String)
            ' Keeps the value count at or below the column count; with 2 columns and 2 values, a
            ' third value throws.
            If ColumnValues.Count >= Columns.Count Then
                Throw New InvalidOperationException("All columns already have values.")
            End If
            ColumnValues.Add(val)
            RaiseFilterChanged()
        End Sub
#End Region

#Region "Get Column Values - Display"

        Public Function GetColumnValues() As String()
            Return CType(ColumnValues.ToArray(GetType(String)), String())
        End Function
        Public Function GetColumnDisplayValues() As String()
            If ColumnValues.Count > 0 Then
                ' Each value is parsed and formatted by its own column; the loop covers only
                ' columns that already have values.
                Dim ColValDisp(ColumnValues.Count - 1) As String
                For i As Integer = 0 To ColValDisp.Length - 1
                    Dim col As BaseColumn = CType(Columns(i), BaseColumn)
                    Dim val As String = CType(ColumnValues(i), String)
                    ColValDisp(i) = col.ToDisplayString(col.ParseValue(val))
                Next
                Return ColValDisp
            End If
            Return New String() {}

        End Function

        Public Function GetLastColumnValue() As String
            ' Nothing means no level has been chosen yet (depth zero).
            If ColumnValues.Count > 0 Then
                Return CType(ColumnValues(ColumnValues.Count - 1), String)
            End If
            Return Nothing
        End Function
#End Region

#Region "Get Next Column"
        Public Function GetNextColumn() As BaseColumn
            ' A depth equal to the column count means fully drilled, so there is no next column;
            ' otherwise index depth is the first column without a value, e.g. 3 columns and 1
            ' value gives Columns(1).
            If ColumnValues.Count >= Columns.Count Then
                Return Nothing
            End If
            Return CType(Columns(ColumnValues.Count), BaseColumn)
        End Function
#End Region

#Region "Get Drilldown Max Depth - the count of the columns"
        Public Function GetDrilldownMaxDepth() As Integer
            Return Columns.Count
        End Function
#End Region

#Region "Get Drilldown Depth - the count of the ColumnValues"
        Public Function GetDrilldownDepth() As Integer
            Return ColumnValues.Count
        End Function
#End Region

#Region "Set Drilldown Depth - RemoveRange takes index as start index, and count of ColumnValues"
        Public Sub SetDrilldownDepth(ByVal depth As Short)
            ' Depth can only shrink or stay put: a depth above the current count throws, and
            ' RemoveRange keeps the first depth values, e.g. 3 values with depth 1 removes 2; a
            ' negative depth makes RemoveRange throw.
            If ColumnValues.Count < depth Then
                Throw New ArgumentOutOfRangeException
            End If
            ColumnValues.RemoveRange(depth, ColumnValues.Count - depth)
            RaiseFilterChanged()
        End Sub
#End Region

#Region "ToSql Method"
        Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
            If Not Me.Enabled Then Return New FilterExpression()
            ' Resolve builds a new compound on every call, so the SQL always reflects the current
            ' values.
            Dim filter As BaseFilter = Resolve()
            Return filter.ToSql(generationArgs, joinList)
        End Function
#End Region

#Region "Resolve Method"
        Protected Friend Overrides Function Resolve() As BaseFilter
            ' Disabled filters are returned unchanged; ToSql has already returned an empty
            ' expression for that case.
            If Not Enabled Then Return Me
            Dim compound As CompoundFilter = New CompoundFilter
            compound.CompoundingOperator = CompoundFilter.CompoundingOperators.And_Operator
            Dim valueFilter As ColumnValueFilter
            For i As Integer = 0 To ColumnValues.Count - 1
                ' Ids are the indexes "0", "1", ..., so they never collide in AddFilter; with zero
                ' values the compound is empty and its SQL is an empty FilterExpression.
                valueFilter = New ColumnValueFilter(CType(Columns(i), BaseColumn), CStr(ColumnValues(i)), False)
                compound.AddFilter(CStr(i), valueFilter)
            Next
            Return compound.Resolve()
        End Function


#End Region

#Region "IsResolved Method"
        Protected Friend Overrides Function IsResolved() As Boolean
            ' Always false, so a CompoundFilter containing this one reports itself unresolved and
            ' its Resolve replaces this filter with its resolved AND compound.
            Return False
        End Function
#End Region

#Region "IsFilterForTable Method"
        Protected Friend Overrides Function IsFilterForTable(ByVal table As TableDefinition) As Boolean
            If table Is Nothing Then Throw New ArgumentNullException("table")

            ' Table names are compared case-insensitively via invariant uppercase; with no columns
            ' the filter counts as matching any table.
            For Each col As BaseColumn In Columns
                If Not (StringUtils.InvariantUCase(col.TableDefinition.Name).Equals(StringUtils.InvariantUCase(table.Name))) Then Return False
            Next
            Return True
        End Function
#End Region

#Region "XML Serialization"

        Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As DrillDownFilter
            Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
            Dim bEnabled As Boolean = CBool(myElement.GetAttribute("enabled"))
            Dim f As DrillDownFilter = New DrillDownFilter()
            f._Enabled = bEnabled

            ' Columns are read from the "Cols" child before the values, since AddColumnValue needs
            ' them present; XML with more values than columns throws.
            Dim cols As BaseColumn() = XmlDataObjectDefinition.DeserializeColumnsFromXmlElement(CType(myElement("Cols"), XmlElement))
            f.AddColumns(cols)
            Dim CVs As String() = XmlDataObjectDefinition.DeserializeStringsFromXmlElement(myElement, IML_TAG_COLUMN_VALUES, IML_TAG_COLUMN_VALUE)
            For Each cv As String In CVs
                f.AddColumnValue(cv)
            Next
            Return f
        End Function

        Public Overrides Function SerializeToXml(ByVal name As String) As XmlElement
            '        <Fil FilTyp="0" enabled="True">
            '  <Cols>
            '    <Col ColNam="Customers.CustomerID" />
            '    <Col ColNam="OrderDate" />
            '  </Cols>
            '  <ColVals>
            '    <ColVal>ALFKI</ColVal>
            '    <ColVal>8/25/1997</ColVal>
            '  </ColVals>
            '</Fil>

            Dim rootElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
            rootElement.SetAttribute(IML_ATTRIBUTE_FILTER_TYPE, FILTER_TYPE_DRILL_DOWN)
            rootElement.SetAttribute("enabled", CStr(_Enabled))

            Dim columnsElement As XmlElement = XmlDataObjectDefinition.SerializeColumnsToXmlElement(GetColumns())
            Dim columnValuesElement As XmlElement = XmlDataObjectDefinition.SerializeStringsToXmlElement(GetColumnValues(), IML_TAG_COLUMN_VALUES, IML_TAG_COLUMN_VALUE)

            rootElement.AppendChild(columnsElement)
            rootElement.AppendChild(columnValuesElement)
            Return rootElement
        End Function

#End Region

        Protected Friend Overrides Sub SetTableAlias(ByVal tableALias As String)
        End Sub
    End Class
End Namespace
