#Region "Imports statements"

Imports System.Collections
Imports System.ComponentModel
Imports BaseClasses.Data.SqlProvider
#End Region

Namespace BaseClasses.Data

	'
	' Provides the base class for all VirtualTable classes.
	'
	''' <summary>
	''' A table with no actual database table (e.g. a query compound table that performs inner joins to multiple physical 
	''' tables or a table that represents a database view). 
	''' </summary>
	''' <remarks>The user should not directly use or instantiate
	''' this class. The user can control the behavior of this class by modifying the business object
	''' class that derives from this class (e.g. Table1).
	''' </remarks>
	<Serializable()> _
	Public Class VirtualTable
		Inherits BaseClasses.Data.PrimaryKeyTable

#Region "Foreign key access routines"

		''' <summary>
		''' This class returns the foreign key to the inner table for the passed-in inner table column. 
		''' Will return null if the column passed in is not a mapping for one of the FK to inner table mappings. 
		''' </summary>
		''' <param name="col">The column from the inner table. Must be set.</param>
		''' <returns>The ForeignKey object used to populate the inner table column.</returns>
		''' <remarks>This class is intended for use by the framework.</remarks>
		<EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)> _
		Public Overridable Function GetKeyToInnerTable(ByVal col As BaseColumn) As ForeignKey

			' A missing column is an error, while a column with no matching key returns Nothing.
			If (col Is Nothing) Then
				Throw New ArgumentNullException("col")
			End If

			Dim parentKeys() As ForeignKey = Me.GetKeysToInnerTables()
			Dim key As ForeignKey
			Dim def As TableDefinition = col.InnerTableDefinition
			Dim pk As PrimaryKey = def.PrimaryKey
			Dim parentColumn As BaseColumn

			' The first key wins only if its first column shares the column's physical table alias
			' and it references the inner table's primary key. The alias tells apart several keys
			' to the same inner table.
			For Each key In parentKeys
				' Only the first column's alias is compared, even for composite keys.
				parentColumn = key.Columns(0)
				If (col.PhysicalTableAlias <> parentColumn.PhysicalTableAlias) Then
					Continue For
				End If
				If key.IsParentKey(pk) = False Then
					Continue For
				End If
				Return key
			Next

			' Nothing here makes VirtualRecord.GetInnerRecord return Nothing as well.
			Return Nothing

		End Function

		''' <summary>
		''' This class returns the foreign keys to the inner tables (and the base table) of the Subtype/Inheritance. 
		''' </summary>
		''' <returns>The ForeignKey objects used to populate the inner table columns.</returns>
		''' <remarks>This class is intended for use by the framework.</remarks>
		<EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)> _
		Public Overridable Function GetKeysToInnerTables() As ForeignKey()

			Dim key As ForeignKey
			' The key count is an upper bound, so the list never grows.
			Dim keys As New ArrayList(Me.TableDefinition.ForeignKeys.Count)

			For Each key In Me.TableDefinition.ForeignKeys
				If key.IsReferenceToInnerTablePrimaryKey = True Then
					'
					' This is an FK to the primary key of an inner table
					'
					keys.Add(key)
				End If
			Next

			' Returns an empty array, never Nothing, when no key qualifies.
			Return CType(keys.ToArray(GetType(ForeignKey)), ForeignKey())

		End Function

#End Region

#Region "DeleteRecordHelper"

		''' <summary>
		''' Delete the inner record in each inner table that this VirtualTable points to.
		''' </summary>
		Protected Friend Overrides Sub DeleteRecordHelper(ByVal id As KeyValue)

			' The record is loaded first so its inner records and their keys are known before
			' deletion.
			Dim virtualRec As VirtualRecord = CType(Me.GetRecordData(id, True), VirtualRecord)

			virtualRec.DeleteInnerRecords()

		End Sub

#End Region

	End Class

End Namespace
