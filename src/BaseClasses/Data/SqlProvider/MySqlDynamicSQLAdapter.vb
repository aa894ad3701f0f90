Imports System.Text
Imports BaseClasses.Data

Namespace BaseClasses.Data.SqlProvider
    ''' <summary>
    ''' The dynamic SQL adapter for MySQL (and MariaDB): the same path as the SQL Server adapter,
    ''' with MySQL's paging (LIMIT ... OFFSET) and export expressions.
    ''' </summary>
    Public Class MySqlDynamicSQLAdapter
        Inherits MicrosoftDynamicSQLAdapter

        Public Sub New()
            MyBase.New()
            Me.AdapterMetaData.AdapterType = AdapterMetaData.SQLAdapterType.MySQL
            Me.AdapterMetaData.SQLGeneration = AdapterMetaData.SQLGenerationType.Inline
        End Sub

        ''' <summary>
        ''' MySQL pages with LIMIT and OFFSET on the sorted subquery; no row-number column is added.
        ''' </summary>
        Protected Overrides Function GeneratePagingQuery(ByVal outerColumns As String, ByVal innerSql As String, ByVal subQueryAlias As String, ByVal orderByClause As String, ByVal startIndex As Integer, ByVal pageSize As Integer) As String
            Dim order As String = ""
            If Not orderByClause Is Nothing AndAlso orderByClause.Trim() <> "" Then
                order = "ORDER BY " & orderByClause
            End If
            Return String.Format("SELECT {0} FROM ( {1} ) {2} {3} LIMIT {4} OFFSET {5}", outerColumns, innerSql, subQueryAlias, order, pageSize, startIndex)
        End Function

        ''' <summary>
        ''' MySQL has no infix concatenation operator, so the exportable columns are joined with
        ''' CONCAT: text is double-quoted with inner quotes doubled, dates are written as
        ''' yyyy-mm-dd hh:mi:ss, and NULL becomes an empty field.
        ''' </summary>
        Protected Overrides Function GetExportSelect(ByVal selection As SqlBuilderColumnSelection, ByVal tableJoins As TableJoinList) As String
            Dim adapterType As AdapterMetaData.SQLAdapterType = Me.AdapterMetaData.AdapterType
            Dim workingSelection As SqlBuilderColumnSelection = CType(selection.Resolve(GenArgs, tableJoins), SqlBuilderColumnSelection)
            Dim separator As String = Threading.Thread.CurrentThread.CurrentCulture.TextInfo.ListSeparator.Replace("'", "''")
            Dim parts As New List(Of String)
            For Each colOp As SqlBuilderColumnOperation In workingSelection.Items
                If colOp.Column.IsValuesExportable(Me.AdapterMetaData) Then
                    Dim identifier As String = RDbAdapterUtils.Encode(colOp.Column, colOp.AliasInfo, colOp.Operation, adapterType)
                    Dim typeCode As TypeCode = DataTypes.DbTypeToSystemTypeCode(colOp.Column.DbDataType, adapterType)
                    If DataTypes.IsTypeCodeDateTime(typeCode) Then
                        parts.Add(String.Format("IFNULL(DATE_FORMAT({0}, '%Y-%m-%d %H:%i:%s'), '')", identifier))
                    ElseIf DataTypes.IsTypeCodeString(typeCode) Then
                        parts.Add(String.Format("CONCAT('""', REPLACE(IFNULL({0}, ''), '""', '""""'), '""')", identifier))
                    Else
                        parts.Add(String.Format("IFNULL({0}, '')", identifier))
                    End If
                End If
            Next
            If parts.Count = 0 Then Return "''"
            Return "CONCAT(" & String.Join(", '" & separator & "', ", parts) & ")"
        End Function

    End Class
End Namespace
