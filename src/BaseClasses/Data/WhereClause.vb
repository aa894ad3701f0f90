Namespace BaseClasses.Data

    ''' <summary>
    ''' The WHERE part of a data source query: the filters added to it, joined by their compounding
    ''' operators in the order they were added. Its filter is always a compound filter (empty at
    ''' first): DataSource clones it and casts the clone to CompoundFilter.
    ''' </summary>
    <Serializable()> _
    Public Class WhereClause

        Private _Filter As CompoundFilter = New CompoundFilter()

        Public Sub New()
        End Sub

        Public Function GetFilter() As BaseFilter
            Return _Filter
        End Function

        Public Sub AddFilter(ByVal filter As BaseFilter, ByVal op As CompoundFilter.CompoundingOperators)
            If filter Is Nothing Then Return
            If _Filter.GetFilters().Length > 1 AndAlso _Filter.CompoundingOperator <> op Then
                _Filter = New CompoundFilter(op, _Filter, filter)
            Else
                _Filter.CompoundingOperator = op
                _Filter.AddFilter(filter)
            End If
        End Sub

        Public Sub iAND(ByVal col As BaseColumn, ByVal op As BaseFilter.ComparisonOperator, ByVal value As String)
            AddFilter(New ColumnValueFilter(col, value, op, False), CompoundFilter.CompoundingOperators.And_Operator)
        End Sub

    End Class

End Namespace
