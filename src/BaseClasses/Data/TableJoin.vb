Namespace BaseClasses.Data

    Public Class TableJoin
        Private _LeftColumn As BaseColumn
        Private _LeftTableInstance As BaseTable
        Private _LeftAlias As IdentifierAliasInfo
        Private _RightAlias As IdentifierAliasInfo
        Private _RightColumn As BaseColumn
        Private _RightTableInstance As BaseTable
        Private _JoinType As BaseFilter.JoinType
        Private _JoinOperation As BaseFilter.ComparisonOperator

        ''' <summary>
        ''' Gets or Sets the flag to indicate hether or not to use case sensitive value comparison
        ''' while applying the filter.
        ''' </summary>
        ''' <value>A boolean value.</value>
        Public Property bIsCaseSensitive As Boolean = False

        ''' <summary>
        ''' Gets or Sets the left column of the join  for the table instance.
        ''' </summary>
        ''' <value>A <see cref="BaseColumn"/> value.</value>
        Public Property LeftColumn() As BaseColumn
            Get
                Return Me._LeftColumn
            End Get
            Set(ByVal Value As BaseColumn)
                Me._LeftColumn = value
            End Set
        End Property

        ''' <summary>
        ''' The table instance corresponding to the LeftColumn of the join.
        ''' </summary>
        Public Property LeftTableInstance() As BaseTable
            Get
                Return Me._LeftTableInstance
            End Get
            Set(ByVal Value As BaseTable)
                Me._LeftTableInstance = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or Sets the left alias in the join for the table instance.
        ''' </summary>
        ''' <value>A <see cref="IdentifierAliasInfo"/> value.</value>
        Public Property LeftAlias() As IdentifierAliasInfo
            Get
                Return Me._LeftAlias
            End Get
            Set(ByVal Value As IdentifierAliasInfo)
                Me._LeftAlias = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or Sets the right alias in the join for the table instance.
        ''' </summary>
        ''' <value>A <see cref="IdentifierAliasInfo"/> value.</value>
        Public Property RightAlias() As IdentifierAliasInfo
            Get
                Return Me._RightAlias
            End Get
            Set(ByVal Value As IdentifierAliasInfo)
                Me._RightAlias = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or Sets the right column of the join for the table instance.
        ''' </summary>
        ''' <value>A <see cref="BaseColumn"/> value.</value>
        Public Property RightColumn() As BaseColumn
            Get
                Return Me._RightColumn
            End Get
            Set(ByVal Value As BaseColumn)
                Me._RightColumn = value
            End Set
        End Property

        ''' <summary>
        ''' The table instance corresponding to the RightColumn of the join.
        ''' </summary>
        Public Property RightTableInstance() As BaseTable
            Get
                Return Me._RightTableInstance
            End Get
            Set(ByVal Value As BaseTable)
                Me._RightTableInstance = value
            End Set
        End Property

        ''' <summary> 
        ''' Gets or Sets the join type for the Table instance.
        ''' </summary>
        ''' <value>A <see cref="BaseFilter.JoinType"/> value.</value>
        Public Property JoinType() As BaseFilter.JoinType
            Get
                Return Me._JoinType
            End Get
            Set(ByVal Value As BaseFilter.JoinType)
                Me._JoinType = value
            End Set
        End Property

        ''' <summary> 
        ''' Gets or Sets the join operator for the Table instance.
        ''' </summary>
        ''' <value>A <see cref="BaseFilter.ComparisonOperator"/> value.</value>
        Public Property JoinOperation() As BaseFilter.ComparisonOperator
            Get
                Return Me._JoinOperation
            End Get
            Set(ByVal Value As BaseFilter.ComparisonOperator)
                Me._JoinOperation = value
            End Set
        End Property

        ''' <summary>
        ''' Two joins are equal when type, operator, both columns and both aliases match, either in
        ''' the same order or mirrored (left against right). Aliases match only when both are
        ''' Nothing or both are set and Equals agrees. bIsCaseSensitive is not consulted here. A
        ''' Nothing column on either join throws NullReferenceException.
        ''' </summary>
        Public Function Equal(ByVal j As TableJoin, Optional ByVal ignoreCase As Boolean = True) As Boolean
            If (Me.JoinType = j.JoinType _
               AndAlso String.Compare(Me.LeftColumn.TableDefinition.TableCodeName, j.LeftColumn.TableDefinition.TableCodeName, ignoreCase) = 0 _
                AndAlso String.Compare(Me.LeftColumn.CodeName, j.LeftColumn.CodeName, ignoreCase) = 0 _
                AndAlso String.Compare(Me.RightColumn.TableDefinition.TableCodeName, j.RightColumn.TableDefinition.TableCodeName, ignoreCase) = 0 _
                AndAlso String.Compare(Me.RightColumn.CodeName, j.RightColumn.CodeName, ignoreCase) = 0 _
                AndAlso Me.JoinOperation = j.JoinOperation) Then

                ' If the aliases differ in direct order, the mirrored check below still runs.
                If (Me.LeftAlias Is Nothing AndAlso j.LeftAlias Is Nothing OrElse (Me.LeftAlias IsNot Nothing _
                    AndAlso j.LeftAlias IsNot Nothing _
                AndAlso Me.LeftAlias.Equals(j.LeftAlias))) _
                AndAlso (Me.RightAlias Is Nothing AndAlso j.RightAlias Is Nothing OrElse (Me._RightAlias IsNot Nothing _
                    AndAlso j.RightAlias IsNot Nothing _
                AndAlso Me.RightAlias.Equals(j.RightAlias))) Then
                    'true if the two joins are exact equal 
                    Return True
                End If
            End If

            If (Me.JoinType = j.JoinType _
                AndAlso String.Compare(Me.LeftColumn.TableDefinition.TableCodeName, j.RightColumn.TableDefinition.TableCodeName, ignoreCase) = 0 _
                AndAlso String.Compare(Me.LeftColumn.CodeName, j.RightColumn.CodeName, ignoreCase) = 0 _
                AndAlso String.Compare(Me.RightColumn.TableDefinition.TableCodeName, j.LeftColumn.TableDefinition.TableCodeName, ignoreCase) = 0 _
                AndAlso String.Compare(Me.RightColumn.CodeName, j.LeftColumn.CodeName, ignoreCase) = 0 _
                AndAlso Me.JoinOperation = j.JoinOperation) Then

                If (Me.LeftAlias Is Nothing AndAlso j.RightAlias Is Nothing OrElse (Me.LeftAlias IsNot Nothing _
                    AndAlso j.RightAlias IsNot Nothing _
                AndAlso Me.LeftAlias.Equals(j.RightAlias))) _
                 AndAlso (Me.RightAlias Is Nothing AndAlso j.LeftAlias Is Nothing OrElse (Me._RightAlias IsNot Nothing _
                     AndAlso j.LeftAlias IsNot Nothing _
                AndAlso Me.RightAlias.Equals(j.LeftAlias))) Then
                    'true if the two joins are exact mirror
                    Return True
                End If

            End If

            Return False

        End Function


        ''' <summary>
        ''' Shallow copy: the clone shares the same column, alias and table instance objects, so
        ''' renaming a column through the clone also renames it in the original.
        ''' </summary>
        Public Function Clone() As TableJoin
            Dim clonedJoin As New TableJoin()
            clonedJoin.bIsCaseSensitive = Me.bIsCaseSensitive
            clonedJoin.JoinOperation = Me.JoinOperation
            clonedJoin.JoinType = Me.JoinType

            clonedJoin.LeftAlias = Me.LeftAlias
            clonedJoin.LeftColumn = Me.LeftColumn
            clonedJoin.RightAlias = Me.RightAlias
            clonedJoin.RightColumn = Me.RightColumn
            clonedJoin.LeftTableInstance = Me.LeftTableInstance
            clonedJoin.RightTableInstance = Me.RightTableInstance
            Return clonedJoin
        End Function

        ''' <summary>
        ''' Only the right table and its alias are compared. Columns, join type and operator are
        ''' ignored. A Nothing alias and an empty CurrentTableAlias count as the same.
        ''' </summary>
        Public Function EqualJoinTables(ByVal j As TableJoin, Optional ByVal ignoreCase As Boolean = True) As Boolean
            If String.Compare(Me.RightColumn.TableDefinition.TableCodeName, j.RightColumn.TableDefinition.TableCodeName, ignoreCase) = 0 _
             AndAlso ((Me._RightAlias Is Nothing OrElse String.IsNullOrEmpty(Me.RightAlias.CurrentTableAlias)) AndAlso (j.RightAlias Is Nothing OrElse String.IsNullOrEmpty(j.RightAlias.CurrentTableAlias)) _
                OrElse (Me._RightAlias IsNot Nothing _
             AndAlso j.RightAlias IsNot Nothing _
             AndAlso String.Compare(Me.RightAlias.CurrentTableAlias, j.RightAlias.CurrentTableAlias, ignoreCase) = 0)) Then

                Return True
            End If

            Return False

        End Function

        ''' <summary>
        ''' Returns 1 when this join's left table (with alias) is j's right table, meaning this join
        ''' needs j placed before it. Returns -1 when this join's right table is j's left table.
        ''' Returns 0 for equal or unrelated joins, so this is not a total order. Example: this =
        ''' A.x=B.y, j = B.y=C.z gives -1.
        ''' </summary>
        Public Function Compare(ByVal j As TableJoin, Optional ByVal ignoreCase As Boolean = True) As Integer
            If Me.Equal(j) Then
                Return 0
            End If

            If String.Compare(Me.LeftColumn.TableDefinition.TableCodeName, j.RightColumn.TableDefinition.TableCodeName, ignoreCase) = 0 _
                   AndAlso ((Me.LeftAlias Is Nothing OrElse String.IsNullOrEmpty(Me.LeftAlias.CurrentTableAlias)) AndAlso (j.RightAlias Is Nothing OrElse String.IsNullOrEmpty(j.RightAlias.CurrentTableAlias)) _
                      OrElse (Me.LeftAlias IsNot Nothing _
                  AndAlso j.RightAlias IsNot Nothing _
                  AndAlso String.Compare(Me.LeftAlias.CurrentTableAlias, j.RightAlias.CurrentTableAlias, ignoreCase) = 0)) Then
                Return 1
            End If

            If String.Compare(Me.RightColumn.TableDefinition.TableCodeName, j.LeftColumn.TableDefinition.TableCodeName, ignoreCase) = 0 _
                   AndAlso ((Me.RightAlias Is Nothing OrElse String.IsNullOrEmpty(Me.RightAlias.CurrentTableAlias)) AndAlso (j.LeftAlias Is Nothing OrElse String.IsNullOrEmpty(j.LeftAlias.CurrentTableAlias)) _
                  OrElse (Me.RightAlias IsNot Nothing _
                      AndAlso j.LeftAlias IsNot Nothing _
              AndAlso String.Compare(Me.RightAlias.CurrentTableAlias, j.LeftAlias.CurrentTableAlias, ignoreCase) = 0)) Then
                Return -1
            End If

            Return 0

        End Function

        ''' <summary>
        ''' Sorts a list of joins based on ascending order of left/right table definitions
        ''' </summary>
        ''' <param name="jList">The list of TableJoin objects to be sorted</param>
        ''' <remarks>This function uses a simple bubblesort algorithm to sort the joins because the number of joins per query are usually small.
        ''' If the no of joins per query is anticipated to be large, please use a faster sorting algorithm implementation.</remarks>
        Public Shared Sub Sort(ByRef jList As List(Of TableJoin))
            ' A Nothing or empty list is left as it is.
            If jList Is Nothing OrElse jList.Count = 0 Then
                Return
            End If
            Dim i As Integer = 0, j As Integer = 0
            Dim swaped As Boolean
            Dim t As TableJoin
            While i < jList.Count - 1
                swaped = False
                j = i + 1
                While j < jList.Count
                    ' The second test stops two joins that each depend on the other from being
                    ' swapped back and forth forever.
                    If jList(i).Compare(jList(j)) > 0 AndAlso jList(j).Compare(jList(i)) <= 0 Then
                        'swap the join so that if this join is a result of a previous 'ProcessCustomQueries' call we can maintain the same order in the join list
                        t = jList(i).Clone()
                        ' Rotates rather than swaps. Example: [B=C, X, A=B] with i=0, j=2 becomes
                        ' [X, A=B, B=C]. Joins between the two keep their relative order. i is not
                        ' advanced after a move, so the new join at i is checked again.
                        For k As Integer = i To j - 1
                            jList(k) = jList(k + 1)
                        Next
                        jList(j) = t
                        swaped = True
                        Exit While
                    End If
                    j = j + 1
                End While
                If swaped = False Then
                    i = i + 1
                End If
            End While
        End Sub

        ''' <summary>
        ''' Processes the join conditions for a list of joins with custom queries and generates the PrimaryTable's PrimaryKey columns.
        ''' </summary>
        ''' <param name="jList">The list of TableJoin objects which contains the ondition to be processed</param>
        ''' <param name="fromDataSource">Indicates whether the function is being called from a DataSource or a TableDataProvider</param>
        Public Shared Sub ProcessCustomQueriesInJoins(ByRef jList As List(Of TableJoin), Optional ByVal fromDataSource As Boolean = True)
            If jList Is Nothing OrElse jList.Count = 0 Then
                Return
            End If
            Dim toBeRemoved As List(Of Integer) = New List(Of Integer)()
            Dim changeOccured As Boolean = False
            ' The flag is inverted. It is set True at the start of each pass and set False only
            ' when dependent joins were inserted, which forces a full rescan from index 0.
            While (changeOccured = False)
                changeOccured = True
                toBeRemoved.Clear()
                ' Rebuilt on every pass. Aliases created during the pass are appended so later
                ' GetUniqueName calls number repeated tables instead of reusing a name.
                Dim joinedTables As List(Of String) = DataSource.GetAllJoinedTables(jList, False, fromDataSource)
                For j As Integer = 0 To jList.Count - 1
                    If jList(j).LeftColumn.TableDefinition.TableType = TableDefinition.TableTypes.Virtual Then
                        'Note: this should not occur -- the left table of the join should always be mapped to a real table of the primary table
                        'however we still support this condition for the sake of completeness, the code below will swap the join
                        'Decription: left is custom query => inner column is for the base table, set left = inner column, but retain the left column name of the outer query.
                        Dim outerLeftColumn As String = jList(j).LeftColumn.CodeName
                        Dim virtualLeftAlias As String = jList(j).LeftColumn.TableDefinition.VirtualFromClauseTableAlias
                        ' CodeName is overwritten on the next line, so the inner column is cloned
                        ' before being renamed to the outer name.
                        jList(j).LeftColumn = CType(jList(j).LeftColumn.InnerColumn.Clone(), BaseColumn) 'se the left column to the inner column
                        jList(j).LeftColumn.CodeName = outerLeftColumn 'set the codeName of the left column to the virtual codeName
                        If fromDataSource = False Then
                            'set the left alias as the virtualAlias
                            jList(j).LeftAlias = New IdentifierAliasInfo(virtualLeftAlias, "")
                            ' Recorded so a later aliasing of the same table does not pick this
                            ' alias again.
                            joinedTables.Add(virtualLeftAlias)
                        End If
                    End If
                    If jList(j).RightColumn.TableDefinition.TableType = TableDefinition.TableTypes.Virtual Then
                        Dim outerRightColumn As String = jList(j).RightColumn.CodeName
                        Dim virtualRightAlias As String = jList(j).RightColumn.TableDefinition.VirtualFromClauseTableAlias
                        jList(j).RightColumn = CType(jList(j).RightColumn.InnerColumn.Clone(), BaseColumn) 'se the right column to the inner column
                        ' From a DataSource, the alias comes from the real table name and is
                        ' numbered if that table is already joined. Otherwise the custom query's
                        ' own from-clause alias is kept.
                        If fromDataSource Then
                            virtualRightAlias = GetUniqueName(jList(j).RightColumn.TableDefinition.TableCodeName, joinedTables)
                        End If

                        ' With a DataSource, the first use of a table keeps its plain name and
                        ' gets no alias. Without one, an alias is always set.
                        If (Not String.Equals(virtualRightAlias, jList(j).RightColumn.TableDefinition.TableCodeName, StringComparison.InvariantCultureIgnoreCase)) OrElse (fromDataSource <> True) Then
                            jList(j).RightAlias = New IdentifierAliasInfo(virtualRightAlias, "")
                        End If
                        joinedTables.Add(virtualRightAlias)

                        jList(j).RightColumn.CodeName = outerRightColumn 'set the codeName of the right column to the outer name
                        'check if this join has a custom query as its right column it can be resolved by joining it to its left table
                        If j < jList.Count - 1 Then
                            ' A chain of joins from inside the custom query is needed only when
                            ' the next join starts from a custom query whose underlying table is
                            ' not the table just reached.
                            If (jList(j + 1).LeftColumn.TableDefinition.TableType = TableDefinition.TableTypes.Virtual _
                            AndAlso jList(j + 1).LeftColumn.InnerColumn.TableDefinition.TableCodeName <> jList(j).RightColumn.TableDefinition.TableCodeName) Then
                                ' The next join's LeftTableInstance supplies the inner filter. The
                                ' result leads from this join's right table towards that inner
                                ' table, or is Nothing when the query cannot reach it.
                                Dim dependentJoins As List(Of TableJoin) = GetJoinsListForCustomQuery(jList(j).RightColumn.TableDefinition.TableCodeName, jList(j + 1).LeftColumn.InnerColumn.TableDefinition.TableCodeName, jList(j + 1).LeftTableInstance, joinedTables)
                                If dependentJoins IsNot Nothing AndAlso dependentJoins.Count > 0 Then
                                    Dim leftColumnName As String = jList(j + 1).LeftColumn.CodeName
                                    jList(j + 1).LeftColumn = CType(jList(j + 1).LeftColumn.InnerColumn.Clone(), BaseColumn)
                                    jList(j + 1).LeftColumn.CodeName = leftColumnName
                                    For Each dj As TableJoin In dependentJoins
                                        ' The search stops at the first dependent join leaving
                                        ' from the target table. The left alias is taken only from
                                        ' a dependent join arriving at it with a non-empty alias.
                                        If String.Equals(dj.LeftColumn.TableDefinition.TableCodeName, jList(j + 1).LeftColumn.TableDefinition.TableCodeName, StringComparison.InvariantCultureIgnoreCase) Then
                                            Exit For
                                        End If
                                        If String.Equals(dj.RightColumn.TableDefinition.TableCodeName, jList(j + 1).LeftColumn.TableDefinition.TableCodeName, StringComparison.InvariantCultureIgnoreCase) Then
                                            If dj.RightAlias IsNot Nothing AndAlso Not String.IsNullOrEmpty(dj.RightAlias.CurrentTableAlias) Then
                                                jList(j + 1).LeftAlias = dj.RightAlias
                                            End If
                                            Exit For
                                        End If
                                    Next
                                    ' Inserting shifts every later index, so the For loop is left
                                    ' right after the sort and the outer While rescans with fresh
                                    ' indexes.
                                    jList.InsertRange(j + 1, dependentJoins)
                                    'run the sort algorithm although the joins may already be sorted because the previous modifications to the join may have disrupted the order
                                    Sort(jList)
                                    changeOccured = False
                                    Exit For
                                End If
                            End If
                        Else
                            'get joins for the last occuring custom query and append them to the end of this table join
                            Dim dependentJoins As List(Of TableJoin) = GetJoinsListForCustomQuery(jList(j).RightColumn.TableDefinition.TableCodeName, "", jList(j).RightTableInstance, joinedTables)
                            If dependentJoins IsNot Nothing AndAlso dependentJoins.Count > 0 Then
                                For Each dj As TableJoin In dependentJoins
                                    If String.Equals(dj.LeftColumn.TableDefinition.TableCodeName, jList(j).RightColumn.TableDefinition.TableCodeName, StringComparison.InvariantCultureIgnoreCase) Then
                                        If jList(j).RightAlias IsNot Nothing AndAlso Not String.IsNullOrEmpty(jList(j).RightAlias.CurrentTableAlias) Then
                                            ' The first dependent join leaving this table
                                            ' continues from the aliased copy instead of the plain
                                            ' table.
                                            dj.LeftAlias = jList(j).RightAlias
                                        End If
                                        Exit For
                                    End If
                                Next
                                jList.InsertRange(j + 1, dependentJoins)
                                'run the sort algorithm although the joins may already be sorted because the previous modifications to the join may have disrupted the order
                                Sort(jList)
                                changeOccured = False
                                Exit For
                            End If
                        End If
                    End If
                    'if the columns and aliases are equal -- there is a possiblity that resolving the custom queries creates a join criteria which is identical to the original join this join will be discarded
                    If jList(j).LeftColumn.TableDefinition.TableCodeName = jList(j).RightColumn.TableDefinition.TableCodeName AndAlso ((jList(j).LeftAlias Is Nothing AndAlso jList(j).RightAlias Is Nothing) OrElse (jList(j).LeftAlias IsNot Nothing AndAlso jList(j).RightAlias IsNot Nothing AndAlso String.Equals(jList(j).LeftAlias.CurrentTableAlias, jList(j).RightAlias.CurrentTableAlias, StringComparison.InvariantCultureIgnoreCase))) Then
                        toBeRemoved.Add(j)
                    End If
                Next
            End While
            'remove the redundant joins after the processing because this can have unexpected results in the enumeration of the joins and hence they are simply scheduled for removal 
            'Note: scheduled joins to remove are maintained as a sorted list by default so we are removing them in a descending order
            'aim: removing the last element first and so on so as to not cause any unwanted shifting of joins to different indexes
            'Note: the joins which have ended up in the same join equivalency are removed from the "bottom" join
            For j As Integer = toBeRemoved.Count - 1 To 0 Step -1
                jList.RemoveAt(toBeRemoved(j))
            Next
        End Sub

        ''' <summary>
        ''' Removes joins whose right table matches tableName, ignoring case. Joins that have that
        ''' table only on the left are kept.
        ''' </summary>
        Public Shared Sub RemoveJoinsToTable(ByRef jList As List(Of TableJoin), tableName As String)
            If jList Is Nothing OrElse jList.Count = 0 Then
                Return
            End If
            Dim tobeRemoved As New List(Of TableJoin)()
            ' Matches are collected first because removing from a List while enumerating it with
            ' For Each throws InvalidOperationException.
            For Each j As TableJoin In jList
                If String.Equals(j.RightColumn.TableDefinition.TableCodeName, tableName, StringComparison.InvariantCultureIgnoreCase) Then
                    tobeRemoved.Add(j)
                End If
            Next
            If tobeRemoved.Count > 0 Then
                For Each j As TableJoin In tobeRemoved
                    ' TableJoin does not override Equals, so Remove matches by reference, which is
                    ' the instance collected above.
                    jList.Remove(j)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Returns name if it is not in jTables (ignoring case), otherwise the first free name1,
        ''' name2, and so on. Example: "Orders" with {"Orders", "Orders1"} gives "Orders2". The
        ''' result is not added to jTables; callers add it themselves. Count entries can block at
        ''' most Count of the Count+1 names tried, so the loop bound always reaches a free one.
        ''' </summary>
        Private Shared Function GetUniqueName(name As String, jTables As List(Of String)) As String
            If jTables Is Nothing OrElse jTables.Count = 0 Then
                Return name
            End If
            Dim isUnique As Boolean = True
            Dim nameIndex As Integer = 0, retval As String = name
            While nameIndex <= jTables.Count AndAlso isUnique = True
                isUnique = False
                nameIndex = nameIndex + 1
                For Each jt As String In jTables
                    If String.Equals(jt, retval, StringComparison.InvariantCultureIgnoreCase) Then
                        retval = name & nameIndex
                        isUnique = True
                        Exit For
                    End If
                Next
            End While
            Return retval
        End Function

        ''' <summary>
        ''' Builds Inner/EqualsTo joins from the ColumnJoinFilters of query.InnerFilter, ordered as
        ''' a chain that starts at leftTable. Returns Nothing when there is no query or inner
        ''' filter, or when a given rightTable cannot be reached.
        ''' </summary>
        Private Shared Function GetJoinsListForCustomQuery(leftTable As String, rightTable As String, query As BaseTable, jTables As List(Of String)) As List(Of TableJoin)
            Dim joinList As List(Of TableJoin) = New List(Of TableJoin)()
            If query IsNot Nothing AndAlso query.InnerFilter IsNot Nothing Then
                ' Throws InvalidCastException if the inner filter is not a CompoundFilter.
                Dim fList As BaseFilter() = CType(query.InnerFilter, CompoundFilter).GetFilters()
                ' No filters gives an empty list, not Nothing. Callers treat both as "nothing to
                ' insert".
                If fList IsNot Nothing AndAlso fList.Length > 0 Then
                    Dim jList As List(Of TableJoin) = New List(Of TableJoin)()
                    For Each f As BaseFilter In fList
                        If TypeOf (f) Is ColumnJoinFilter Then
                            'we are processing only column join filters 
                            'get the left and right column-join from the filter
                            Dim leftColumn As BaseColumn = (CType(f, ColumnJoinFilter)).Column.InnerColumn
                            Dim rightColumn As BaseColumn = (CType(f, ColumnJoinFilter)).Column2.InnerColumn
                            'to prevent the joins from being duplicated across a query with multiple level of custom queries
                            'create a table join for this column join
                            Dim j As New TableJoin()
                            j.JoinType = BaseFilter.JoinType.Inner
                            j.JoinOperation = BaseFilter.ComparisonOperator.EqualsTo
                            j.LeftColumn = leftColumn
                            j.RightColumn = rightColumn
                            ' An alias is set and recorded only when the table name is already
                            ' taken, so the first use keeps its plain name.
                            Dim uniqueAlias As String = GetUniqueName(rightColumn.TableDefinition.TableCodeName, jTables)
                            If Not String.Equals(uniqueAlias, rightColumn.TableDefinition.TableCodeName, StringComparison.InvariantCultureIgnoreCase) Then
                                j.RightAlias = New IdentifierAliasInfo(uniqueAlias, "")
                                jTables.Add(uniqueAlias)
                            End If
                            jList.Add(j)
                        End If
                    Next
                    If jList.Count > 0 Then
                        'attempt to create a list of dependent joins
                        Dim jIndex As Integer = 0
                        Dim jTablesForJoin As List(Of String) = New List(Of String)()
                        jTablesForJoin.Add(leftTable)
                        ' Each round appends the first remaining join that touches a table already
                        ' reached. If no join connects, the rest are dropped from the result.
                        While jList.Count > 0
                            Dim joined As Boolean = False
                            For i As Integer = 0 To jList.Count - 1 'last element
                                ' List.Contains compares ordinally, so table code names must match
                                ' exactly in case here, unlike the other comparisons in this
                                ' class.
                                If jTablesForJoin.Contains(jList(i).LeftColumn.TableDefinition.TableCodeName) Then
                                    ' jIndex always equals joinList.Count here, so Insert appends.
                                    joinList.Insert(jIndex, jList(i))
                                    jTablesForJoin.Add(jList(i).RightColumn.TableDefinition.TableCodeName)
                                    jIndex = jIndex + 1
                                    jList.RemoveAt(i)
                                    joined = True
                                    Exit For
                                ElseIf jTablesForJoin.Contains(jList(i).RightColumn.TableDefinition.TableCodeName) Then
                                    'switch left and right condition
                                    Dim j As TableJoin = New TableJoin()
                                    j.RightColumn = jList(i).LeftColumn
                                    j.LeftColumn = jList(i).RightColumn
                                    Dim swappedAlias As String = GetUniqueName(j.RightColumn.TableDefinition.TableCodeName, jTables)
                                    If Not String.Equals(swappedAlias, j.RightColumn.TableDefinition.TableCodeName, StringComparison.InvariantCultureIgnoreCase) Then
                                        j.RightAlias = New IdentifierAliasInfo(swappedAlias, "")
                                        jTables.Add(swappedAlias)
                                    End If
                                    j.JoinType = BaseFilter.JoinType.Inner
                                    j.JoinOperation = BaseFilter.ComparisonOperator.EqualsTo
                                    joinList.Insert(jIndex, j)
                                    jTablesForJoin.Add(j.RightColumn.TableDefinition.TableCodeName)
                                    jIndex = jIndex + 1
                                    jList.RemoveAt(i)
                                    joined = True
                                    Exit For
                                End If

                            Next
                            If Not joined Then
                                Exit While
                            End If
                        End While
                        'if the right table could not be found in the list of dependent tables it is a sign that the custom query is disjoint
                        If Not String.IsNullOrEmpty(rightTable) AndAlso Not jTablesForJoin.Contains(rightTable) Then
                            Return Nothing
                        End If
                    End If
                End If
            Else
                Return Nothing
            End If
            Return joinList
        End Function


    End Class

End Namespace
