' Collects join statements grouped by table alias key, keeping keys in first-added order and
' dropping exact duplicate statements. A Hashtable maps each key to its statement list, while two
' parallel ArrayLists hold the keys and the same list objects in the order they were added. Append
' merges another join list by replaying its statements through AddJoinStatment.
Namespace BaseClasses.Data
Public Class TableJoinList
	Private Property TableJoinMap As New Hashtable(50, 0.75F)
    Private Property TableJoinKeysList As New ArrayList(25)
    Private Property TableJoinsList As New ArrayList(25)

    Public Sub New()
    End Sub

	''' <summary>
	''' An existing key gets the statement only if it is not already in its list; a new key creates
	''' a list and adds it to the map and to both ordered lists at once, which keeps them parallel.
	''' </summary>
	Public Sub AddJoinStatment(ByVal tableAliasStatmentKey As String, ByVal joinStatment As String)
		Dim statKey As String = tableAliasStatmentKey
		Dim joinStat As String = joinStatment
		Dim joinStatmentsList As ArrayList
		If (TableJoinMap.ContainsKey(statKey)) Then
            Dim bContainsStatmentAlready As Boolean = False
            joinStatmentsList = DirectCast(TableJoinMap(statKey), ArrayList)

			Dim currStat As String
			For Each currStat In joinStatmentsList
				' String.Equals compares exactly and case-sensitively, so statements that differ
				' only in spacing or case are both kept.
				If (currStat.Equals(joinStat)) Then
					bContainsStatmentAlready = True
					Exit For
				End If
			Next
			If (bContainsStatmentAlready = False) Then
				joinStatmentsList.Add(joinStat)
			End If
		Else
            joinStatmentsList = New ArrayList(10)
			joinStatmentsList.Add(joinStat)

			TableJoinMap.Add(statKey, joinStatmentsList)
			TableJoinKeysList.Add(statKey)
			TableJoinsList.Add(joinStatmentsList)

		End If
	End Sub


	' Returns the number of tables in the join list
	Public Function Count() As Integer
		' Counts distinct alias keys, not statements.
		Return TableJoinsList.Count
	End Function

	Public Function GetTableAliasStatmentKeys() As ArrayList
		' Returns the internal key list itself, not a copy.
		Return TableJoinKeysList
	End Function

    ' Retrieves the list of join statements for the given table alias key.
	Public Function GetJoinStatmentsList(ByVal tableAliasStatmentKey As String) As ArrayList
		' Walks the ordered keys to find the index and returns the parallel list at that index, or
		' Nothing for an unknown key.
		Dim i As Integer = 0
		Dim counter As String
		For Each counter In TableJoinKeysList
			If (tableAliasStatmentKey.Equals(counter) = True) Then
				Return DirectCast(TableJoinsList(i), ArrayList)
			End If
			i += 1
		Next
        Return Nothing
    End Function

	' Appends the given list of joins to this list.
	Public Sub Append(ByVal joinList As TableJoinList)
		If (joinList Is Nothing) Then
			Return
		End If

		Dim tableAliasStatmentKey As String
		' Going through AddJoinStatment keeps the other list's key order and skips statements
		' already present here.
		For Each tableAliasStatmentKey In joinList.GetTableAliasStatmentKeys()
			Dim currJoinMap As ArrayList = joinList.GetJoinStatmentsList(tableAliasStatmentKey)
            If (Not joinList Is Nothing) Then
                Dim currStat As String
                For Each currStat In currJoinMap
                    AddJoinStatment(tableAliasStatmentKey, currStat)
                Next
            End If
        Next
	End Sub

End Class
End Namespace
