Option Strict On
Imports System
Imports Microsoft.VisualBasic
Imports System.Collections
Imports System.Collections.Generic
Imports System.Xml
Imports System.Text

Namespace BaseClasses.Data
    ''' <summary>
    ''' Combines sub-filters under one AND or OR operator. Sub-filters are stored by id in _Filters,
    ''' and _FilterOrder keeps their ids in the order they were added, which is the order used for
    ''' SQL generation and XML.
    ''' </summary>
    <System.SerializableAttribute()> _
    Public Class CompoundFilter
        Inherits BaseFilter

#Region "Public Serializable Constants"
        Public Const IML_TAG_COMPOUNDING_OPERATOR As String = "CompOp"
        Public Const IML_TAG_FILTERS As String = "Fils"
        Public Const IML_TAG_FILTER As String = "Fil"
        Public Const IML_ATTRIBUTE_FILTER_ID As String = "FilId"
#End Region
        <System.SerializableAttribute()> _
        Public Enum CompoundingOperators
            And_Operator
            Or_Operator
        End Enum
        Private _CompoundingOperator As CompoundingOperators = CompoundingOperators.And_Operator

#Region "Property CompoundingOperator"
        Public Property CompoundingOperator() As CompoundingOperators
            Get
                Return _CompoundingOperator
            End Get
            Set(ByVal value As CompoundingOperators)
                ' Setting the current value again returns early, so listeners get no FilterChanged
                ' event for a no-op.
                If _CompoundingOperator = value Then Return
                _CompoundingOperator = value
                RaiseFilterChanged()
            End Set
        End Property
#End Region

#Region "Constructors"
        Sub New(ByVal op As CompoundingOperators)
            CompoundingOperator = op
        End Sub

        Sub New()
            Me.New(CompoundingOperators.And_Operator)
        End Sub

        Sub New(ByVal op As CompoundingOperators, ByVal subfilter1 As BaseFilter, ByVal subfilter2 As BaseFilter)
            Me.New(op)

            ' Nothing arguments are skipped, so either sub-filter may be omitted.
            If Not IsNothing(subfilter1) Then AddFilter(subfilter1)
            If Not IsNothing(subfilter2) Then AddFilter(subfilter2)
        End Sub

        Sub New(ByVal op As CompoundingOperators, ByVal subfilters() As BaseFilter)
            Me.New(op)

            If Not IsNothing(subfilters) Then
                For Each f As BaseFilter In subfilters
                    AddFilter(f)
                Next
            End If
        End Sub
#End Region

        ''' <summary>
        ''' _Filters and _FilterOrder must always be changed together. _ColumnJoinFiltersNames holds
        ''' the ids of filters generated from _Joins, so they can be removed and rebuilt.
        ''' </summary>
        Private _Filters As Hashtable = New Hashtable
        Private _FilterOrder As ArrayList = New ArrayList
        Private _Joins As List(Of TableJoin) = New List(Of TableJoin)
        Private _ColumnJoinFiltersNames As List(Of String) = New List(Of String)

#Region "Filter collection maintenance"

        ''' <summary>
        ''' Picks the first unused id "FilterN", counting from 0. With Filter0 and Filter2 present,
        ''' the new filter gets Filter1.
        ''' </summary>
        Public Function AddFilter(ByVal filter As BaseFilter) As String
            Dim filterId As String = Nothing
            Dim filterCount As Long = 0
            While IsNothing(filterId)
                Dim newId As String = "Filter" & CStr(filterCount)
                If Not _FilterOrder.Contains(newId) Then filterId = newId
                filterCount += 1
            End While
            AddFilter(filterId, filter)
            Return filterId
        End Function

        Public Sub AddFilter(ByVal filterId As String, ByVal filter As BaseFilter)
            ' A duplicate id throws, and nothing is added. Subscribing below forwards inner
            ' changes as this filter's FilterChanged, and RemoveFilter unsubscribes.
            If _FilterOrder.IndexOf(filterId) >= 0 Then
                Throw New InvalidOperationException("This compound filter already contains a filter with the id '" & filterId & "'.")
            End If
            _FilterOrder.Add(filterId)
            _Filters.Add(filterId, filter)
            AddHandler filter.FilterChanged, AddressOf OnInnerFilterChanged
            RaiseFilterChanged()
        End Sub

        Public Sub AddJoin(ByVal column1 As BaseColumn, ByVal aliasInfo1 As IdentifierAliasInfo, ByVal column2 As BaseColumn, ByVal aliasInfo2 As IdentifierAliasInfo)
            ' The default is a case-insensitive equality join.
            AddJoin(column1, aliasInfo1, column2, aliasInfo2, False, ComparisonOperator.EqualsTo, JoinType.Inner)
        End Sub

        Public Sub AddJoin(ByVal column1 As BaseColumn, ByVal aliasInfo1 As IdentifierAliasInfo, ByVal column2 As BaseColumn, ByVal aliasInfo2 As IdentifierAliasInfo, ByVal bIsCaseSensitive As Boolean, ByVal op As ComparisonOperator, ByVal joinType As BaseFilter.JoinType)
            '*************************************************************************************************************************
            '  Type: SUB
            ' Name: AddJoin
            ' Role: Adds a new join to the list of Joins for the filter
            ' Parameters:
            '   column1, column2, the columns to be joined
            '   aliasInfo1, aliasInfo2, the desired table aliases to replace the code names
            '   op, the condition of the join such as equal to or greater than
            '   bIsCaseSensitive, identifies whether a case sensitive join is needed
            ' Returns:
            '   n/a
            '*************************************************************************************************************************

            Dim f As New TableJoin() With {.JoinType = joinType, .LeftColumn = column1}
            If Not (aliasInfo1 Is Nothing) Then f.LeftAlias = aliasInfo1
            f.RightColumn = column2
            If Not (aliasInfo2 Is Nothing) Then f.RightAlias = aliasInfo2
            f.JoinOperation = op
            f.bIsCaseSensitive = bIsCaseSensitive

            '*** Step II: Check for Same Join***
            If _Joins.Count > 0 Then
                ' Change the code as to look at all of the elements in the joins list
                'before you create the new join add it to the list
                For Each t As TableJoin In _Joins
                    ' An equal join already in the list ends the call here, so a repeated AddJoin
                    ' leaves the generated join filters untouched. Comparison ignores case unless
                    ' a case-sensitive join was requested.
                    If (t.Equal(f, (Not bIsCaseSensitive))) Then
                        Return
                    End If
                Next
            End If
            _Joins.Add(f)

            ' now for really logical empty the column filters collection
            'because the loop that adds the names for the join filters into the collection
            'adds all of the join filters with the newly entered joins
            For Each filterName As String In _ColumnJoinFiltersNames
                ' Every join filter generated earlier is removed and rebuilt below from the whole
                ' _Joins list. This keeps one generated filter per current join. Each removal
                ' raises FilterChanged.
                RemoveFilter(filterName)
            Next
            _ColumnJoinFiltersNames.Clear()


            Dim sortedTableJoins As New List(Of TableJoin)
            ' Step 2: Check for related join which is the same associated with the same table
            ' (RelatedJoin1). If so only one join is needed and the other join is eliminated.
            ' Imagine the case where you have a 3 table join in a query
            ' you will have 3 pairs of joins involved 1-2, 2-3, 3-1 then you would have
            ' two seperate table join statements for 3-1 and you dont want that
            ' for any number of tables > 2 this scenario is applicable
            ' Tables with a join path (or self-joins) 
            ' should include a join for each column that is part of a primary
            ' key. Therefore, if there are a set of joins comprising the unique
            ' key between two tables you will just have one join statement for all of those joins. 
            If _Joins.Count > 1 Then
                ' Only neighbouring entries are compared, so finding related joins depends on the
                ' order TableJoin.Sort leaves. For each related pair, the earlier join is dropped
                ' from _Joins for good.
                TableJoin.Sort(_Joins)
                Dim RelatedJoins As List(Of Integer) = New List(Of Integer)
                For i As Integer = 0 To _Joins.Count - 2
                    If _Joins(i).EqualJoinTables(_Joins(i + 1), True) Then
                        RelatedJoins.Add(i)
                    End If
                Next
                If RelatedJoins.Count > 0 Then
                    Dim size As Integer = RelatedJoins.Count - 1
                    For i As Integer = 0 To RelatedJoins.Count - 1
                        ' Indexes are removed from highest to lowest so the remaining recorded
                        ' indexes stay valid. RelatedJoins {1, 3} removes index 3, then 1.
                        _Joins.RemoveAt(RelatedJoins(size - i))
                    Next
                End If
            End If

            ' Step 3. Process Custom Query Joins
            If _Joins.Count > 0 Then
                If _Joins.Count > 1 Then
                    TableJoin.Sort(_Joins)
                End If
                ' now we have to call ProcessCustomQueries and make a second pass
                TableJoin.ProcessCustomQueriesInJoins(_Joins, False)
                ' the (join) order can change so sort again
                If _Joins.Count > 1 Then
                    TableJoin.Sort(_Joins)
                End If
            End If

            ' Gather the filters that will serve as conjuncts to the filter
            For Each TB As TableJoin In _Joins
                'finally I have the needed join element I can put it into the filter
                Dim tableAliasL As String = TB.LeftColumn.TableDefinition.TableCodeName
                If (Not TB.LeftAlias Is Nothing) AndAlso (Not String.IsNullOrEmpty(TB.LeftAlias.CurrentTableAlias)) Then tableAliasL = TB.LeftAlias.CurrentTableAlias

                Dim tableAliasR As String = TB.RightColumn.TableDefinition.TableCodeName
                If (Not TB.RightAlias Is Nothing) AndAlso (Not String.IsNullOrEmpty(TB.RightAlias.CurrentTableAlias)) Then tableAliasR = TB.RightAlias.CurrentTableAlias

                ' The id joins both sides' table code name, alias and column name, plus "_Join_".
                ' On a clash, a counter is appended, so X_Join_ becomes X_Join_1, then X_Join_2.
                Dim filterId As String = TB.LeftColumn.TableDefinition.TableCodeName & tableAliasL & TB.LeftColumn.Name & TB.RightColumn.TableDefinition.TableCodeName & tableAliasR & TB.RightColumn.Name & "_Join_"
                Dim fid As String = filterId
                Dim i As Integer = 1
                While GetFilter(fid) IsNot Nothing AndAlso i < Integer.MaxValue
                    fid = filterId & i.ToString
                    i = i + 1
                End While
                If i = Integer.MaxValue - 1 Then
                    Throw New InvalidOperationException("This compound filter already contains a filter with the id '" & fid & "'.")
                End If

                Dim jf As ColumnJoinFilter = New ColumnJoinFilter(TB.LeftColumn, TB.RightColumn, TB.JoinOperation, TB.bIsCaseSensitive, TB.JoinType)
                ' An alias is attached only when it has a non-empty current alias, which matches
                ' the names chosen for the id above.
                If Not TB.LeftAlias Is Nothing AndAlso Not String.IsNullOrEmpty(TB.LeftAlias.CurrentTableAlias) Then
                    jf.AliasInfo = TB.LeftAlias
                End If
                If Not TB.RightAlias Is Nothing AndAlso Not String.IsNullOrEmpty(TB.RightAlias.CurrentTableAlias) Then
                    jf.AliasInfo2 = TB.RightAlias
                End If
                AddFilter(fid, jf)
                ' Recorded so the next AddJoin can remove this generated filter before rebuilding.
                _ColumnJoinFiltersNames.Add(fid)
            Next
        End Sub

        Public Sub RemoveFilter(ByVal filterId As String)
            Dim f As BaseFilter = GetFilter(filterId)
            ' An unknown id is ignored without raising FilterChanged.
            If IsNothing(f) Then Return
            RemoveHandler f.FilterChanged, AddressOf OnInnerFilterChanged
            _FilterOrder.Remove(filterId)
            _Filters.Remove(filterId)
            RaiseFilterChanged()
        End Sub

        Public Function GetFilter(ByVal filterId As String) As BaseFilter
            ' Hashtable returns Nothing for an id that is not present.
            Return CType(_Filters(filterId), BaseFilter)
        End Function

        Public Function GetFilterIDs() As String()
            Return CType(_FilterOrder.ToArray(GetType(String)), String())
        End Function

        Public Function GetFilters() As BaseFilter()
            ' Filters are returned in insertion order, taken from _FilterOrder.
            Dim filterIDs() As String = CType(_FilterOrder.ToArray(GetType(String)), String())
            Dim filters As ArrayList = New ArrayList(filterIDs.Length)
            For Each id As String In filterIDs
                filters.Add(GetFilter(id))
            Next
            Return CType(filters.ToArray(GetType(BaseFilter)), BaseFilter())
        End Function

#End Region

        Protected Friend Shared Function ConstructExpression(ByVal filters() As BaseFilter, ByVal compoundingOperator As CompoundFilter.CompoundingOperators, ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
            Dim subexpressions As ArrayList = New ArrayList(filters.Length)
            For Each filter As BaseFilter In filters
                Dim e As FilterExpression = filter.ToSql(generationArgs, joinList)
                ' Sub-filters returning Nothing contribute nothing.
                If Not e Is Nothing Then subexpressions.Add(e)
            Next
            Return CompoundFilter.CreateCompoundFilterExpression(subexpressions, compoundingOperator)
        End Function

        Protected Friend Shared Function CreateCompoundFilterExpression(ByVal subexpressions As IList, ByVal compoundingOperator As CompoundFilter.CompoundingOperators) As FilterExpression
            ' Next, if we have any filter operators between any filter expressions that are the
            ' same operators are this current combiner, then collapse their subexpressions into this expression.
            ' This collapses stuff like a AND (b AND c) into a AND b AND c.
            If IsNothing(subexpressions) Then Throw New ArgumentNullException("subexpressions")
            ' The loop repeats until no part is itself a compound with this operator. So a AND (b
            ' AND (c AND d)) becomes a AND b AND c AND d, while a nested OR inside an AND stays
            ' one part.
            If subexpressions.Count > 0 Then
                Dim done As Boolean = False
                While Not done
                    done = True
                    Dim l2 As ArrayList = New ArrayList(subexpressions.Count)
                    For Each x As FilterExpression In subexpressions
                        If (x.Subexpressions.Count > 0) AndAlso (x.SubexpressionCompoundingOperator = compoundingOperator) Then
                            l2.AddRange(x.Subexpressions)
                            done = False
                        Else
                            l2.Add(x)
                        End If
                    Next
                    subexpressions = l2
                End While

                ' Get the filters that have empty filters expressions (are meaningless)
                ' and remove them from the collection so they dont affect the statement
                'get uniques
                Dim l As ArrayList = New ArrayList(subexpressions.Count)
                For Each e As FilterExpression In subexpressions
                    ' Blank expressions, such as those from disabled filters, are dropped.
                    ' Contains uses FilterExpression equality to drop duplicates.
                    If (Len(Trim(e.Expression)) > 0) Then
                        If Not l.Contains(e) Then l.Add(e)
                    End If
                Next

                'Now update the filterexp list to the filters with unique non-empty filterexpressions
                If l.Count = 1 Then
                    ' A single remaining part is returned unchanged, without extra parentheses.
                    Return CType(l(0), FilterExpression)
                ElseIf l.Count > 1 Then
                    ' Parts are reordered by the execution speed comparer, so the SQL order can
                    ' differ from the filter order.
                    l.Sort(New FilterExpression.FilterExpressionExecutionSpeedComparer)
                    'and rebuild the filterexp

                    Dim sCompOp As String = ""
                    Select Case compoundingOperator
                        Case CompoundFilter.CompoundingOperators.And_Operator : sCompOp = " AND "
                        Case CompoundFilter.CompoundingOperators.Or_Operator : sCompOp = " OR "
                    End Select

                    ' 256 characters per part is only an initial capacity, not a limit.
                    Dim sb As StringBuilder = New StringBuilder(256 * l.Count)
                    Dim props As FilterExpression.ExpressionProperties = CType(l(0), FilterExpression).Properties
                    Dim i As Integer = 0
                    sb.Append("(")
                    For Each fe As FilterExpression In l
                        i = i + 1
                        If i > 1 Then
                            sb.Append(sCompOp)
                            ' Properties are folded pairwise from left to right over the sorted
                            ' parts.
                            props = FilterExpression.CreateCompoundExpressionProperties(props, fe.Properties)
                        End If
                        sb.Append(fe.Expression)
                    Next
                    sb.Append(")")
                    ' The parts and operator are kept, so an enclosing compound with the same
                    ' operator can flatten this one.
                    Return New FilterExpression(sb.ToString(), props, CType(l.ToArray(GetType(FilterExpression)), FilterExpression()), compoundingOperator)
                End If
            End If
            ' else no sub-expressions, all the filters have been disabled or are empty
            Return New FilterExpression()
        End Function

        Protected Friend Overrides Function ToSql(ByVal generationArgs As SqlProvider.SqlGenerationArgs, ByRef joinList As TableJoinList) As FilterExpression
            ' A disabled compound yields an empty expression, which an enclosing compound then
            ' drops.
            If Not Enabled Then Return New FilterExpression()
            Return ConstructExpression(GetFilters(), CompoundingOperator, generationArgs, joinList)
        End Function

        Protected Friend Overrides Function Resolve() As BaseFilter
            ' Builds a new compound from resolved children and leaves this one unchanged. The copy
            ' gets generated ids "Filter0", "Filter1", and so on, not the original ids.
            If Not IsResolved() AndAlso Enabled Then
                Dim result As CompoundFilter = New CompoundFilter(CompoundingOperator)
                Dim filters As BaseFilter() = GetFilters()
                For Each filter As BaseFilter In filters
                    result.AddFilter(filter.Resolve())
                Next
                Return result
            Else
                ' this filter is already resolved, dont wrap it
                Return Me
            End If
        End Function

        Protected Friend Overrides Function IsResolved() As Boolean
            ' A compound with no sub-filters counts as resolved.
            For Each filter As BaseFilter In GetFilters()
                If Not filter.IsResolved() Then Return False
            Next
            Return True
        End Function

        Protected Friend Overrides Function IsFilterForTable(ByVal table As TableDefinition) As Boolean
            For Each filter As BaseFilter In GetFilters()
                ' Skipping itself stops a filter added to its own list from recursing forever.
                ' With no sub-filters, the result is True.
                If filter IsNot Me Then
                    If Not filter.IsFilterForTable(table) Then Return False
                End If
            Next
            Return True
        End Function

        Public Sub OnInnerFilterChanged(ByVal source As Object, ByVal args As EventArgs)
            RaiseFilterChanged()
        End Sub

#Region "XML Serialization"

        Public Shared Function DeSerializeFromXml(ByVal myElementStr As String) As CompoundFilter
            Dim myElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementFromString(myElementStr)
            ' A missing "enabled" attribute gives an empty string, which CBool cannot convert, so
            ' it throws.
            Dim bEnabled As Boolean = CBool(myElement.GetAttribute("enabled"))
            Dim f As New CompoundFilter
            f._Enabled = bEnabled
            Dim cpoOpStr As String = XmlDataObjectDefinition.DeserializeElementNode(myElement, IML_TAG_COMPOUNDING_OPERATOR)
            ' The operator is stored as the enum's integer value, 0 for And_Operator and 1 for
            ' Or_Operator. Reordering the enum members would change the meaning of saved XML.
            Dim cpoOp As CompoundFilter.CompoundingOperators = CType(Integer.Parse(cpoOpStr), CompoundFilter.CompoundingOperators)
            f.CompoundingOperator = cpoOp
            Dim filsEl As XmlElement = CType(myElement.Item(IML_TAG_FILTERS), XmlElement)
            For Each filEl As XmlElement In filsEl.ChildNodes
                If Not IsNothing(filEl) Then
                    Dim filterId As String = filEl.GetAttribute(IML_ATTRIBUTE_FILTER_ID)
                    ' Stored ids are reused as they are, so a duplicate id in the XML throws in
                    ' AddFilter.
                    f.AddFilter(filterId, BaseFilter.DeSerializeFromXml(filEl.OuterXml))
                End If
            Next
            Return f
        End Function

        Public Overrides Function SerializeToXml(ByVal name As String) As XmlElement
            '<Fil>
            ' <CompOp>0</CompOp>
            ' <Fils>
            '  ....
            ' </Fils>
            '</Fil>

            Dim rootElement As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(name)
            rootElement.SetAttribute(IML_ATTRIBUTE_FILTER_TYPE, FILTER_TYPE_COMPOUND)
            rootElement.SetAttribute("enabled", CStr(_Enabled))

            ' The integer written here is what DeSerializeFromXml parses back.
            Dim compOpEl As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_COMPOUNDING_OPERATOR, CStr(CInt(_CompoundingOperator)))
            Dim subFilsEl As XmlElement = XmlDataObjectDefinition.MakeXmlElementNode(IML_TAG_FILTERS)
            Dim filCount As Integer = 0
            For Each filId As String In GetFilterIDs()
                Dim fil As BaseFilter = GetFilter(filId)
                If Not IsNothing(fil) Then
                    If (True OrElse fil.Enabled) Then
                        Dim filEl As XmlElement = fil.SerializeToXml(IML_TAG_FILTER)
                        filEl.SetAttribute(IML_ATTRIBUTE_FILTER_ID, filId)
                        subFilsEl.AppendChild(filEl)
                    End If
                End If
                filCount += 1
            Next
            rootElement.AppendChild(compOpEl)
            rootElement.AppendChild(subFilsEl)
            Return rootElement
        End Function

#End Region

        Protected Friend Overrides Sub SetTableAlias(ByVal tableALias As String)
            For Each filter As BaseFilter In GetFilters()
                filter.SetTableAlias(tableALias)
            Next
        End Sub

        Public Overloads Shared Function Equals(ByVal obj1 As CompoundFilter, ByVal obj2 As CompoundFilter) As Boolean
            If IsNothing(obj1) AndAlso IsNothing(obj2) Then Return True
            If IsNothing(obj1) Then Return False
            Return obj1.Equals(CObj(obj2))
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Try
                If IsNothing(obj) Then
                    Return False
                ElseIf Me Is obj Then
                    Return True
                End If

                If Not Me.GetType.IsInstanceOfType(obj) Then Return False
                Dim x As CompoundFilter = CType(obj, CompoundFilter)

                If CompoundingOperator <> x.CompoundingOperator Then Return False
                If Enabled <> x.Enabled Then Return False
                ' The hash only rules out quick mismatches. Full equality compares both serialized
                ' forms, and using the same root name keeps that name from causing a difference.
                If Me.GetHashCode <> x.GetHashCode Then Return False

                Dim t1 As XmlElement = Me.SerializeToXml("abc")
                Dim t2 As XmlElement = x.SerializeToXml("abc")
                If t1.OuterXml <> t2.OuterXml Then Return False

                Return True
            Catch
                ' Any exception during comparison is reported as not equal.
                Return False
            End Try
        End Function

        Public Overrides Function GetHashCode() As Integer
            Try
                ' Only operator, enabled flag and filter count feed the hash, so it stays
                ' consistent with Equals. And, enabled, 2 filters gives "0True2".
                Dim temp As String = "" & CStr(CInt(Me.CompoundingOperator)) & CStr(Me.Enabled) & CStr(Me._Filters.Count)
                Return temp.GetHashCode()
            Catch
                Return -1
            End Try
        End Function
    End Class
End Namespace
