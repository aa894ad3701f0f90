Namespace GalvaVik.Base.Data

''' <summary>
''' Collects join statements grouped by a table alias key. Keys keep their first-insertion order,
''' and duplicate statements under one key are dropped.
''' </summary>
Public Class TableJoinList

	Private Property TableJoinMap As Hashtable

	''' <summary>
	''' TableJoinKeysList and TableJoinsList share indexes: position i holds a key and the same
	''' ArrayList object that TableJoinMap stores for that key.
	''' </summary>
	Private Property TableJoinKeysList As ArrayList

	Private Property TableJoinsList As ArrayList

    Public Sub New()
        Me.TableJoinMap = New Hashtable(50, 0.75F)
		Me.TableJoinKeysList = New ArrayList(25)
		Me.TableJoinsList = New ArrayList(25)
    End Sub

	Public Sub AddJoinStatment(ByVal tableAliasStatmentKey As String, ByVal joinStatment As String)

		Dim tableAliasStatmentCopy As String = tableAliasStatmentKey
		Dim joinStatmentCopy As String = joinStatment

		' Duplicates are found by exact string equality. Adding ("o", "JOIN X") twice leaves one
		' entry under "o".
		If Me.TableJoinMap.ContainsKey(tableAliasStatmentCopy) Then

			Dim mapJoinsList As ArrayList
			Dim currentJoinStatmentString As String
			Dim itemAlreadyInList As Boolean = False

			mapJoinsList = DirectCast(Me.TableJoinMap(tableAliasStatmentCopy), ArrayList)

			For Each currentJoinStatmentString In mapJoinsList
				If currentJoinStatmentString.Equals(joinStatmentCopy) Then
					itemAlreadyInList = True
					Exit For
				End If
			Next

			' This check is to prevent adding duplicate joins in the sql string
			If itemAlreadyInList = False Then mapJoinsList.Add(joinStatmentCopy)
		Else
			' Adding a new join statment
			Dim newMapJoinsList As New ArrayList(10)

			newMapJoinsList.Add(joinStatmentCopy)

			' Add to the map
			Me.TableJoinMap.Add(tableAliasStatmentCopy, newMapJoinsList)

			' Keep track of the keys in order
			Me.TableJoinKeysList.Add(tableAliasStatmentCopy)

			' Keep track of the array list also
			Me.TableJoinsList.Add(newMapJoinsList)
		End If

	End Sub


	''' <summary>
	''' Counts distinct keys, not join statements.
	''' </summary>
	Public Function Count() As Integer
		Return Me.TableJoinsList.Count
	End Function


	Public Function GetTableAliasStatmentKeys() As ArrayList
		' Returns the internal list itself, so the caller sees keys added later.
		Return Me.TableJoinKeysList
	End Function


	Public Function GetJoinStatmentsList(ByVal tableAliasStatmentKey As String) As ArrayList
		Dim i As Integer = 0
		Dim currentKey As String

		Dim joinStatmensList As ArrayList = Nothing

		' Linear scan that relies on the shared indexes. An unknown key returns Nothing.
		For Each currentKey In Me.TableJoinKeysList
			If tableAliasStatmentKey.Equals(currentKey) Then
				joinStatmensList = DirectCast(Me.TableJoinsList.Item(i), ArrayList)
				Exit For
			End If
			i = i + 1
		Next

		Return joinStatmensList
	End Function


	''' <summary>
	''' Merges through AddJoinStatment, so duplicates are skipped and keys new to this list are
	''' appended after the existing ones.
	''' </summary>
	Public Sub Append(ByVal joinList As TableJoinList)
		If joinList Is Nothing Then
			Exit Sub
		End If

		Dim currentAliasTableStatmentKey, currentJoinStatment As String
		Dim currentJoinStatmentList As ArrayList

		For Each currentAliasTableStatmentKey In joinList.GetTableAliasStatmentKeys()
			currentJoinStatmentList = joinList.GetJoinStatmentsList(currentAliasTableStatmentKey)

			If Not joinList Is Nothing Then
				For Each currentJoinStatment In currentJoinStatmentList
					' add a join statment from the passed list
					Me.AddJoinStatment(currentAliasTableStatmentKey, currentJoinStatment)
				Next
			End If
		Next
	End Sub

End Class

End Namespace
