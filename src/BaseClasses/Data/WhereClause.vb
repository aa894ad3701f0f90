Namespace BaseClasses.Data

    ''' <summary>
    ''' The WHERE part of a data source query: the filters added to it, joined by their compounding
    ''' operators in the order they were added.
    ''' </summary>
    <Serializable()> _
    Public Class WhereClause

        Private _Filter As BaseFilter

        Public Sub New()
        End Sub

        Public Function GetFilter() As BaseFilter
            Return _Filter
        End Function

        Public Sub AddFilter(ByVal filter As BaseFilter, ByVal op As CompoundFilter.CompoundingOperators)
            If filter Is Nothing Then Return
            If _Filter Is Nothing Then
                _Filter = filter
            Else
                Dim cf As New CompoundFilter(op)
                cf.AddFilter(_Filter)
                cf.AddFilter(filter)
                _Filter = cf
            End If
        End Sub

        Public Sub iAND(ByVal col As BaseColumn, ByVal op As BaseFilter.ComparisonOperator, ByVal value As String)
            AddFilter(New ColumnValueFilter(col, value, op, False), CompoundFilter.CompoundingOperators.And_Operator)
        End Sub

    End Class

End Namespace
