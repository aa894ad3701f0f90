Option Strict Off

Imports System.Collections
Imports GalvaVik.Base.Metadata

Namespace GalvaVik.Base.Data
    ''' <summary>
    ''' Simply an ArrayList implementation of BaseColumn objects with some 
    ''' helper functions.
    ''' </summary>
    <Serializable()> _
    Public Class ColumnList
        Inherits ArrayList

        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal capacity As Integer)
            MyBase.New(capacity)
        End Sub
        Public Sub New(ByVal c As ICollection)
            MyBase.New(c)
        End Sub

        ''' <summary>
        ''' Nothing fails the TypeOf test and is rejected. Duplicates are found with Contains, which
        ''' uses Equals, so two distinct instances that compare equal are also rejected.
        ''' </summary>
        Public Overrides Function Add(ByVal value As Object) As Integer
            If (Not TypeOf (value) Is BaseColumn) Then
                Throw New ArgumentOutOfRangeException("value", value, _
                                                      "Object is not a BaseColumn")
            End If
            If (Contains(value)) Then
                Throw New InvalidOperationException( _
                                "The list already contains the specified object")
            End If
            Return MyBase.Add(value)
        End Function

        ''' <summary>
        ''' The same type and duplicate rules as Add apply to inserts.
        ''' </summary>
        Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)
            If (Not TypeOf (value) Is BaseColumn) Then
                Throw New ArgumentOutOfRangeException("value", value, _
                                                      "Object is not a BaseColumn")
            End If
            If (Contains(value)) Then
                Throw New InvalidOperationException( _
                                "The list already contains the specified object")
            End If
            MyBase.Insert(index, value)
        End Sub


        ''' <summary>
        ''' Both branches return the argument itself; no fixed-size wrapper is created. Nothing as
        ''' the argument throws NullReferenceException.
        ''' </summary>
        Public Shared Shadows Function FixedSize(ByVal al As ColumnList) As ColumnList
            If (al.IsFixedSize) Then
                Return al
            End If
            ' NOTE: This is different than ArrayList.
            Return al
        End Function

        ''' <summary>
        ''' Returns the same list, not a read-only wrapper, so the result can still be modified
        ''' through either reference.
        ''' </summary>
        Public Shared Shadows Function [ReadOnly](ByVal al As ColumnList) As ColumnList
            If (al.IsReadOnly) Then
                Return al
            End If
            Return al
        End Function

        ''' <summary>
        ''' Returns the same list, not a synchronized wrapper.
        ''' </summary>
        Public Shared Shadows Function Synchronized(ByVal al As ColumnList) As ColumnList
            If (al.IsSynchronized) Then
                Return al
            End If
            Return al
        End Function

        ''' <summary>
        ''' Retrieves a column from ColumnList instance whose UniqueName, InternalName, 
        ''' Name or Number is equal to the value of the argument being passed.
        ''' </summary>
        ''' <param name="name">
        ''' The key to look up. If the key is enclosed in quotes, the text between the
        ''' quotes is first matched against the Name property. Then the list is searched
        ''' by UniqueName, InternalName and Name. If the key is a non-negative number,
        ''' the list is finally searched by Number. If more than one element matches,
        ''' the first one encountered is returned.
        ''' </param>
        ''' <returns>
        ''' BaseColumn instance that matches the argument (i.e. key). Nothing if key
        ''' was not found in the list for each lookup.
        ''' </returns>
        Public Function GetByAnyName(ByVal name As String) As BaseColumn
            ' Len of Nothing is 0, so both Nothing and "" return Nothing without searching.
            If (Len(name) < 1) Then
                Return Nothing
            End If

            Dim col As BaseColumn = CType(Nothing, BaseColumn)

            ' attempts to find a column if text is enclosed by quotes.
            If (IsNothing(col)) Then
                ' The length must exceed 2, so "''" is not unwrapped. Both ends must use the same
                ' quote character; 'a" is not unwrapped.
                If (name.Length > 2) Then
                    If ((name.StartsWith("'") AndAlso name.EndsWith("'")) _
                         OrElse (name.StartsWith(ControlChars.Quote) AndAlso name.EndsWith(ControlChars.Quote))) Then
                        ' For example, "'Order Id'" looks up the Name "Order Id". If nothing
                        ' matches, the full quoted text still goes through the remaining lookups.
                        Dim key As String = name.Substring(1, name.Length - 2)
                        col = GetByName(key)
                    End If
                End If
            End If

            ' The lookup order sets precedence: UniqueName, then InternalName, then Name.
            If (IsNothing(col)) Then
                col = GetByUniqueName(name)
            End If

            If (IsNothing(col)) Then
                col = GetByInternalName(name)
            End If

            If (IsNothing(col)) Then
                col = GetByName(name)
            End If

            ' NOTE: Column names that are integers could conflict with column numbers,
            ' so the lookup by name takes priority over the lookup by number.
            Dim number As Int16
            If (IsNothing(col) AndAlso _
                 IsNumeric(name) AndAlso _
                 Int16.TryParse(name, number) AndAlso _
                 number >= 0) Then
                col = GetByNumber(number)
            End If

            Return col
        End Function

        ''' <summary>
        ''' Linear scan; the first column in list order wins.
        ''' </summary>
        Public Function GetByName(ByVal name As String) As BaseColumn
            Dim column As BaseColumn = CType(Nothing, BaseColumn)
            For Each bc As BaseColumn In Me
                If (bc.Name = name) Then
                    Return bc
                End If
            Next
            Return column
        End Function

        Public Function GetByInternalName(ByVal internalName As String) As BaseColumn
            For Each bc As BaseColumn In Me
                If (bc.InternalName = internalName) Then
                    Return bc
                End If
            Next
            Return Nothing
        End Function

        Public Function GetByUniqueName(ByVal uniqueName As String) As BaseColumn
            For Each bc As BaseColumn In Me
                If (bc.UniqueName = uniqueName) Then
                    Return bc
                End If
            Next
            Return Nothing
        End Function

        Public Function GetByNumber(ByVal number As Int16) As BaseColumn
            For Each bc As BaseColumn In Me
                If (bc.Number = number) Then
                    Return bc
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The result is a new list holding the same column instances, in their original order.
        ''' </summary>
        Public Function GetByColumnType(ByVal columnType As BaseColumn.ColumnTypes) _
                                                                       As ColumnList
            Dim list As ColumnList = New ColumnList()
            For Each bc As BaseColumn In Me
                If (bc.ColumnType = columnType) Then
                    list.Add(bc)
                End If
            Next
            Return list
        End Function


        ''' <summary>
        ''' Exact type match only; columns of subclasses of theType are not included.
        ''' </summary>
        Public Function GetByType(ByVal theType As Type) As ColumnList
            Dim list As ColumnList = New ColumnList()
            For Each bc As BaseColumn In Me
                If (bc.GetType().Equals(theType)) Then
                    list.Add(bc)
                End If
            Next
            Return list
        End Function


        Public Function SplitByColumnType() As ColumnList()
            ' Hashtable order is unspecified, so the order of the returned lists varies. Within
            ' each list the original column order is kept.
            Dim map As Hashtable = New Hashtable()
            For Each bc As BaseColumn In Me
                ' uses columnType as map's key
                Dim key As Object = bc.ColumnType
                Dim cl As ColumnList = CType(map(key), ColumnList)
                If (IsNothing(cl)) Then
                    cl = New ColumnList()
                    map(key) = cl
                End If
                cl.Add(bc)
            Next
            ' An empty ColumnList yields a zero-length array.
            Dim lists As ColumnList() = CType(Array.CreateInstance _
                                            (GetType(ColumnList), map.Count), ColumnList())
            map.Values.CopyTo(lists, 0)
            Return lists
        End Function

        Public Function SplitByColumnValueType() As ColumnList()
            Dim map As Hashtable = New Hashtable()
            For Each bc As BaseColumn In Me
                ' uses valueType as map's key
                Dim key As Object = bc.ColumnValueType
                Dim cl As ColumnList = CType(map(key), ColumnList)
                If (IsNothing(cl)) Then
                    cl = New ColumnList()
                    map(key) = cl
                End If
                cl.Add(bc)
            Next
            Dim lists As ColumnList() = CType(Array.CreateInstance( _
                                            GetType(ColumnList), map.Count), ColumnList())
            map.Values.CopyTo(lists, 0)
            Return lists
        End Function

        Public Function SplitByDbDataType() As ColumnList()
            Dim map As Hashtable = New Hashtable()
            For Each bc As BaseColumn In Me
                ' uses DbDataType as map's key
                Dim key As Object = bc.DbDataType
                Dim cl As ColumnList = CType(map(key), ColumnList)
                If (IsNothing(cl)) Then
                    cl = New ColumnList()
                    map(key) = cl
                End If
                cl.Add(bc)
            Next
            Dim lists As ColumnList() = CType(Array.CreateInstance(GetType(ColumnList), _
                                            map.Count), ColumnList())
            map.Values.CopyTo(lists, 0)
            Return lists
        End Function

        Public Function SplitByPhysicalTableAlias() As ColumnList()
            ' A column whose PhysicalTableAlias is Nothing makes the Hashtable lookup throw
            ' ArgumentNullException.
            Dim map As Hashtable = New Hashtable()
            For Each bc As BaseColumn In Me
                ' uses PhysicalTableAlias as map's key
                Dim key As Object = bc.PhysicalTableAlias
                Dim cl As ColumnList = CType(map(key), ColumnList)
                If (IsNothing(cl)) Then
                    cl = New ColumnList()
                    map(key) = cl
                End If
                cl.Add(bc)
            Next
            Dim lists As ColumnList() = CType(Array.CreateInstance(GetType(ColumnList), _
                                            map.Count), ColumnList())
            map.Values.CopyTo(lists, 0)
            Return lists
        End Function

        Public Function ToColumnArray() As BaseColumn()
            ' Passing the element type produces a BaseColumn() rather than an Object() array, so
            ' the cast succeeds.
            Return CType(MyBase.ToArray(GetType(BaseColumn)), BaseColumn())
        End Function

    End Class              'ColumnList
End Namespace
