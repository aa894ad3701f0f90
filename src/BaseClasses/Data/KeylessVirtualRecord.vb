' Holds one row of a keyless virtual table and compares rows by content, because there is no key.
' Equals matches the table definitions and then all column values, and GetHashCode uses only the
' first column. BaseTable returns the inherited TableAccess cast to KeylessVirtualTable.
Imports System
Imports System.Data

Namespace BaseClasses.Data

    Public Class KeylessVirtualRecord
		Inherits BaseRecord


#Region "Constructors"

		Protected Friend Sub New(ByVal ta As KeylessVirtualTable)
			MyBase.New(CType(ta, BaseTable))
		End Sub

		''' <summary>
		''' Used to create a working copy of a record
		''' </summary>
		''' <param name="rec">Record to be copied</param>
		''' <remarks>A new unmodified record is created and associated
		''' with the same Page object.</remarks>
		Protected Friend Sub New(ByVal rec As KeylessVirtualRecord, ByVal ta As KeylessVirtualTable)
			MyBase.New(CType(ta, BaseTable), CType(rec, BaseRecord))
		End Sub

#End Region

		Public Overrides Function Equals(ByVal obj As Object) As Boolean

			Try

				If IsNothing(obj) Then
					Return False
				End If

				If (Not GetType(KeylessVirtualRecord).IsInstanceOfType(obj)) Then
					Return False
				End If

				Dim rec As KeylessVirtualRecord = DirectCast(obj, KeylessVirtualRecord)

				If (Me.BaseTable.TableDefinition.Equals(rec.BaseTable.TableDefinition) = False) Then
					Return False
				End If

				' Both definitions are equal by this point, so iterating the other record's
				' columns covers this one too. A column where both values are Nothing is skipped
				' as matching. Nothing on this side only is a mismatch, and thisVal.Equals decides
				' the remaining cases.
				For Each col As BaseColumn In rec.BaseTable.TableDefinition.Columns
					Dim thisVal As Object = Me.GetValue(col).Value
					Dim otherVal As Object = rec.GetValue(col).Value

					If (Not IsNothing(thisVal) OrElse Not IsNothing(otherVal)) Then
						If (IsNothing(thisVal) OrElse thisVal.Equals(otherVal) = False) Then
							Return False
						End If
					End If
				Next

				Return True
			Catch
				' if anything goes wrong, the records are not equal
				Return False
			End Try

		End Function

		Public Overrides Function GetHashCode() As Integer

			Try
				' The hash rests on the string form of the first column's GetValue result. If the
				' column list is empty, Columns(0) throws and the method yields -1.
				Dim idField As Object = Me.GetValue(Me.BaseTable.TableDefinition.Columns(0))

				If IsNothing(idField) Then
					Return -1
				End If

				Return idField.ToString().GetHashCode()

			Catch

				Return -1
			End Try

		End Function

        Public Shadows Property BaseTable() As KeylessVirtualTable
            Get
                Return CType(Me.TableAccess, KeylessVirtualTable)
            End Get
            Set(ByVal value As KeylessVirtualTable)
                Me.TableAccess = value
            End Set
        End Property


    End Class

End Namespace
