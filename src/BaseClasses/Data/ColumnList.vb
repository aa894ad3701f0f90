Namespace BaseClasses.Data

    ''' <summary>
    ''' ColumnList object represents a collection of BaseColumn objects.
    ''' </summary>

    <Serializable()> _
    Public Class ColumnList
        Inherits ArrayList

        ''' <summary>
        ''' Creates a new instance of the collection.
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Creates a new instance of the collection.
        ''' </summary>
        ''' <param name="capacity">Initial size of the list.</param>
        Public Sub New(ByVal capacity As Integer)
            MyBase.New(capacity)
        End Sub

        ''' <summary>
        ''' Creates a new instance of the collection from the items in an existing collection.
        ''' </summary>
        ''' <param name="c">Collection to make items from.</param>
        Public Sub New(ByVal c As ICollection)
            MyBase.New(c)
        End Sub

        ''' <summary>
        ''' Add a new BaseColumn object to the end of the collection.
        ''' </summary>
        ''' <param name="value">The BaseColumn to be added as the last item in the ArrayList.</param>
        ''' <param name="ignoreException">if True, the Add is ignored if the item already exists.</param>
        ''' <returns>Returns the index into the ArrayList of the newly added item.</returns>
        Public Overloads Function Add(ByVal value As Object, ByVal ignoreException As Boolean) As Integer
            ' When ignoreException is True, a rejected value gives -1 instead of an index, so
            ' callers must test for -1 before using the result.
            If (Not TypeOf value Is BaseColumn) Then
                If (ignoreException) Then
                    Return -1
                Else
                    Throw New ArgumentOutOfRangeException("value", value, "Object is not a BaseColumn")
                End If
            End If

            ' Duplicates are found with ArrayList.Contains, which compares items by Equals and
            ' scans the whole list, so each Add takes time in proportion to the list length.
            If (MyBase.Contains(value)) Then
                If (ignoreException) Then
                    Return -1
                Else
                    Throw New InvalidOperationException("The list already contains the specified object")
                End If
            End If
            Return MyBase.Add(value)
        End Function

        ''' <summary>
        ''' Add a BaseColumn object to the end of the collection.
        ''' </summary>
        ''' <param name="value">The BaseColumn to be added as the last item in the ArrayList.</param>
        ''' <returns>Returns the index into the ArrayList of the newly added item.</returns>
        Public Overrides Function Add(ByVal value As Object) As Integer
            ' Only BaseColumn instances are let in. The For Each loops over BaseColumn in this
            ' class and ToColumnArray depend on that.
            If (Not TypeOf value Is BaseColumn) Then
                Throw New ArgumentOutOfRangeException("value", value, "Object is not a BaseColumn")
            End If

            If (MyBase.Contains(value)) Then
                Throw New InvalidOperationException("The list already contains the specified object")
            End If
            Return MyBase.Add(value)
        End Function

        ''' <summary>
        ''' Insert a BaseColumn object at a given index in the collection.
        ''' </summary>
        ''' <param name="index">The 0-based index where the object should be inserted.  Subsequent items are shuffled down by 1.</param>
        ''' <param name="value">The object to be inserted.</param>
        Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)
            If (Not TypeOf value Is BaseColumn) Then
                Throw New ArgumentOutOfRangeException("value", value, "Object is not a BaseColumn")
            End If

            If (MyBase.Contains(value)) Then
                Throw New InvalidOperationException("The list already contains the specified object")
            End If

            ' The base class checks the index, so an index below zero or above Count throws
            ' ArgumentOutOfRangeException, but only after the type and duplicate checks pass.
            MyBase.Insert(index, value)
        End Sub

        ''' <summary>
        ''' Insert a BaseColumn object at a given index in the collection.
        ''' </summary>
        ''' <param name="index">The 0-based index where the object should be inserted.  Subsequent items are shuffled down by 1.</param>
        ''' <param name="value">The object to be inserted.</param>
        ''' <param name="ignoreException">if True, the Add is ignored if the item already exists.</param>
        Public Overloads Sub Insert(ByVal index As Integer, ByVal value As Object, ByVal ignoreException As Boolean)
            ' When ignoreException is True, a rejected value is dropped without any signal to the
            ' caller, and the list is left unchanged.
            If (Not TypeOf value Is BaseColumn) Then
                If (ignoreException) Then
                    Return
                Else
                    Throw New ArgumentOutOfRangeException("value", value, "Object is not a BaseColumn")
                End If
            End If

            If (MyBase.Contains(value)) Then
                If (ignoreException) Then
                    Return
                Else
                    Throw New InvalidOperationException("The list already contains the specified object")
                End If
            End If

            MyBase.Insert(index, value)
        End Sub

        Public Shared Shadows Function FixedSize(ByVal al As ColumnList) As ColumnList
            If al.IsFixedSize Then
                Return al
            End If
            Return al
        End Function

        Public Shared Shadows Function [ReadOnly](ByVal al As ColumnList) As ColumnList
            If al.IsReadOnly Then
                Return al
            End If
            Return al
        End Function

        Public Shared Shadows Function Synchronized(ByVal al As ColumnList) As ColumnList
            If al.IsSynchronized Then
                Return al
            End If

            Return al
        End Function

        '''<summary>
        ''' Returns a BaseColumn in the collection that has the specified CodeName.
        ''' </summary>
        ''' <param name="name">The CodeName to search for.</param>
        ''' <returns>The matching BaseColumn or Nothing.</returns>
        Public Function GetByCodeName(ByVal name As String) As BaseColumn

            ' Len returns 0 for Nothing, so a Nothing or empty name returns Nothing without
            ' scanning the list.
            If (Len(name) < 1) Then
                Return Nothing
            End If

            Dim col As BaseColumn

            ' Matching ignores case. If two columns share a CodeName, the first one in list order
            ' is returned.
            For Each col In Me
                If Utils.StringUtils.InvariantLCase(col.CodeName) = Utils.StringUtils.InvariantLCase(name) Then
                    Return col
                End If
            Next

            Return Nothing
        End Function

        '''<summary>
        ''' Returns a BaseColumn in the collection that matches a string value.  The four approaches used are:
        ''' GetByName, GetByUniqueName, GetByInternalName and GetByNumber.  Better programming style may be
        ''' to use the more type-safe functions directly.
        ''' </summary>
        ''' <param name="name">The value to search for.</param>
        ''' <returns>The matching BaseColumn, if found; otherwise Nothing.</returns>
        Public Function GetByAnyName(ByVal name As String) As BaseColumn
            ' A Nothing or empty name returns Nothing before any of the searches below run.
            If (Len(name) < 1) Then
                Return Nothing
            End If

            Dim col As BaseColumn = Nothing

            ' A name wrapped in matching single or double quotes, e.g. 'Order Id', is first looked
            ' up by display name without its quotes. Strings of two characters or fewer are never
            ' unwrapped, so '' is not taken as an empty quoted name.
            If IsNothing(col) AndAlso name.Length > 2 Then
                If name.StartsWith("'", StringComparison.InvariantCulture) AndAlso name.EndsWith("'", StringComparison.InvariantCulture) Then
                    'ok
                ElseIf name.StartsWith("""", StringComparison.InvariantCulture) AndAlso name.EndsWith("""", StringComparison.InvariantCulture) Then
                    'ok
                Else
                    ' Mixed or missing quotes skip the unwrapped lookup, but the whole string
                    ' still goes through the searches below.
                    GoTo SkipAttempt
                End If

                Dim lookupName As String = name.Substring(1, name.Length - 2)
                col = GetByName(lookupName)
SkipAttempt:

            End If

            ' The order of the searches decides which column wins when one string matches several
            ' kinds of name: unique name, then internal name, then display name, then number. A
            ' column named "3" is returned before the column numbered 3.
            If (IsNothing(col)) Then
                col = GetByUniqueName(name)
            End If

            If (IsNothing(col)) Then
                col = GetByInternalName(name)
            End If

            If (IsNothing(col)) Then
                col = GetByName(name)
            End If

            ' Only non-negative numbers are tried as a column number.
            Dim number As Int16
            If (IsNothing(col) AndAlso IsNumeric(name) AndAlso Int16.TryParse(name, number) AndAlso number >= 0) Then
                col = GetByNumber(number)
            End If

            Return col
        End Function
        '''<summary>
        ''' Returns a BaseColumn in the collection that has the specified (Display) Name.  If none 
        ''' is found, Nothing is returned.
        ''' </summary>
        ''' <param name="name">The (Display) Name to search for.</param>
        ''' <returns>The BaseColumn with the specified name, or Nothing.</returns>
        Public Function GetByName(ByVal name As String) As BaseColumn
            ' The search name is lowered once, outside the loop. Each column name is lowered per
            ' comparison.
            name = Utils.StringUtils.InvariantLCase(name)
            Dim col As BaseColumn
            For Each col In Me
                If Utils.StringUtils.InvariantLCase(col.Name) = name Then
                    Return col
                End If
            Next
            Return Nothing
        End Function

        '''<summary>
        ''' Returns a BaseColumn in the collection that has the specified InternalName.  If none 
        ''' is found, Nothing is returned.
        ''' </summary>
        ''' <param name="internalName">The InternalName to search for.</param>
        ''' <returns>The BaseColumn with the specified InternalName, or Nothing.</returns>
        Public Function GetByInternalName(ByVal internalName As String) As BaseColumn
            Dim col As BaseColumn
            For Each col In Me
                ' String.Compare treats two Nothing values as equal, so a Nothing argument matches
                ' the first column whose InternalName is Nothing.
                If (String.Compare(col.InternalName, internalName, StringComparison.InvariantCultureIgnoreCase) = 0) Then
                    Return col
                End If
            Next
            Return Nothing
        End Function

        '''<summary>
        ''' Returns a BaseColumn in the collection that has the specified UniqueName.  If none 
        ''' is found, Nothing is returned.
        ''' </summary>
        ''' <param name="uniqueName">The Unique to search for.</param>
        ''' <returns>The BaseColumn with the specified UniqueName, or Nothing.</returns>
        Public Function GetByUniqueName(ByVal uniqueName As String) As BaseColumn
            Dim col As BaseColumn
            For Each col In Me
                ' This follows the same case-insensitive rule as GetByInternalName, including
                ' Nothing matching Nothing.
                If (String.Compare(col.UniqueName, uniqueName, StringComparison.InvariantCultureIgnoreCase) = 0) Then
                    Return col
                End If
            Next
            Return Nothing
        End Function

        '''<summary>
        ''' Returns a BaseColumn in the collection that has the specified Number.  If none 
        ''' is found, Nothing is returned.
        ''' </summary>
        ''' <param name="number">The Number to search for.</param>
        ''' <returns>The BaseColumn with the specified Number, or Nothing.</returns>
        Public Function GetByNumber(ByVal number As Int16) As BaseColumn
            Dim col As BaseColumn
            For Each col In Me
                ' The first column in list order with this Number is returned.
                If (col.Number = number) Then
                    Return col
                End If
            Next
            Return Nothing
        End Function

        '''<summary>
        ''' Returns a subcollection containing only those BaseColumns of the specified type.
        ''' </summary>
        ''' <param name="columnType">The type of column to return.</param>
        ''' <returns>List of BaseColumns.</returns>
        Public Function GetByColumnType(ByVal columnType As BaseColumn.ColumnTypes) As ColumnList
            Dim result As New ColumnList()
            Dim col As BaseColumn

            For Each col In Me
                ' The result keeps the order of this list.
                If col.ColumnType = columnType Then
                    result.Add(col)
                End If
            Next
            Return result
        End Function

        '''<summary>
        ''' Returns a subcollection containing only those BaseColumns of the specified .NET type.
        ''' </summary>
        ''' <param name="theType">The .NET type of column to return.</param>
        ''' <returns>List of BaseColumns.</returns>
        Public Function GetByType(ByVal theType As Type) As ColumnList
            Dim result As New ColumnList()
            Dim col As BaseColumn

            For Each col In Me
                ' The runtime type must match exactly, so a column whose type is a subclass of
                ' theType is left out.
                If col.GetType().Equals(theType) Then
                    result.Add(col)
                End If
            Next
            Return result
        End Function

        '''<summary>
        ''' <code>SplitByColumnType</code> splits this list into sublists based on the BaseColumnType property.
        ''' </summary>
        ''' <returns>Array of ColumnList, one for each ColumnType value 
        ''' found in the initial list.</returns>
        Public Function SplitByColumnType() As ColumnList()
            ' The Hashtable is keyed on the boxed ColumnType value. Each sublist keeps the order
            ' of this list, but the order of the sublists in the returned array follows Hashtable
            ' enumeration and is not fixed.
            Dim temp As New Hashtable

            Dim col As BaseColumn
            For Each col In Me
                '   Look for column type
                Dim colType As Object = col.ColumnType
                Dim subgroup As ColumnList = CType(temp(colType), ColumnList)
                '   If it is unknown then create the subgroup and add to hashtable
                If (IsNothing(subgroup)) Then
                    subgroup = New ColumnList()
                    temp(colType) = subgroup
                End If

                '   Add column to subgroup
                subgroup.Add(col)
            Next

            Dim result() As ColumnList = CType(Array.CreateInstance(GetType(ColumnList), temp.Count), ColumnList())
            ' An empty list gives an empty array, not Nothing.
            temp.Values.CopyTo(result, 0)
            Return result
        End Function

        '''<summary>
        ''' <code>SplitByColumnValueType</code> splits this list into sublists based on ColumnValueType.
        ''' </summary>
        ''' <returns>Array of ColumnList, one for each ColumnValueType value 
        ''' found in the initial list.</returns>
        Public Function SplitByColumnValueType() As ColumnList()
            ' This groups the same way as SplitByColumnType, keyed on ColumnValueType. The order
            ' of the sublists is not fixed.
            Dim temp As New Hashtable

            Dim col As BaseColumn
            For Each col In Me
                '   Look for column value type
                Dim colValueType As Object = col.ColumnValueType
                Dim subgroup As ColumnList = CType(temp(colValueType), ColumnList)
                '   If it is unknown then create the subgroup and add to hashtable
                If (IsNothing(subgroup)) Then
                    subgroup = New ColumnList()
                    temp(colValueType) = subgroup
                End If

                '   Add column to subgroup
                subgroup.Add(col)
            Next

            Dim result() As ColumnList = CType(Array.CreateInstance(GetType(ColumnList), temp.Count), ColumnList())
            temp.Values.CopyTo(result, 0)
            Return result
        End Function

        '''<summary>
        ''' <code>SplitByDbDataType</code> splits this list into sublists based on DbDataType.
        ''' </summary>
        ''' <returns>Array of ColumnList, one for each DbDataType value 
        ''' found in the initial list.</returns>
        Public Function SplitByDbDataType() As ColumnList()
            ' This groups the same way as SplitByColumnType, keyed on DbDataType. The order of the
            ' sublists is not fixed.
            Dim temp As New Hashtable

            Dim col As BaseColumn
            For Each col In Me
                '   Look for db data type 
                Dim colDbDataType As Object = col.DbDataType
                Dim subgroup As ColumnList = CType(temp(colDbDataType), ColumnList)
                '   If it is unknown then create the subgroup and add to hashtable
                If (IsNothing(subgroup)) Then
                    subgroup = New ColumnList()
                    temp(colDbDataType) = subgroup
                End If

                '   Add column to subgroup
                subgroup.Add(col)
            Next

            Dim result() As ColumnList = CType(Array.CreateInstance(GetType(ColumnList), temp.Count), ColumnList())
            temp.Values.CopyTo(result, 0)
            Return result
        End Function

        ''' <summary>
        ''' <code>SplitByPhysicalTableAlias</code> splits this list into sublists based on PhysicalTableAlias.
        ''' </summary>
        ''' <returns>Array of ColumnList, one for each PhysicalTableAlias value 
        ''' found in the initial list.</returns>
        Public Function SplitByPhysicalTableAlias() As ColumnList()
            ' This groups the same way as SplitByColumnType, keyed on PhysicalTableAlias. The
            ' order of the sublists is not fixed.
            Dim temp As New Hashtable

            Dim col As BaseColumn
            For Each col In Me
                '   Look for physical table alias
                Dim colPhysicalTableAlias As Object = col.PhysicalTableAlias
                Dim subgroup As ColumnList = CType(temp(colPhysicalTableAlias), ColumnList)
                '   If it is unknown then create the subgroup and add to hashtable
                If (IsNothing(subgroup)) Then
                    subgroup = New ColumnList()
                    temp(colPhysicalTableAlias) = subgroup
                End If

                '   Add column to subgroup
                subgroup.Add(col)
            Next

            Dim result() As ColumnList = CType(Array.CreateInstance(GetType(ColumnList), temp.Count), ColumnList())
            temp.Values.CopyTo(result, 0)
            Return result
        End Function

        Public Function ToColumnArray() As BaseColumn()
            ' This throws InvalidCastException if any element is not a BaseColumn. Add and Insert
            ' keep such elements out.
            Return CType(MyBase.ToArray(GetType(BaseColumn)), BaseColumn())
        End Function

        Public Function HasPrimaryKey() As Boolean
            Dim col As BaseColumn

            ' An empty list returns False.
            For Each col In Me
                If (col.IsPrimaryKeyElement) Then
                    Return True
                End If
            Next

            Return False
        End Function
    End Class

End Namespace
