' Holds one row's column values together with an optional checksum. It can be built empty at a
' given size or from existing values. Equality and hashing both use the object's ToString text.
Imports System

Namespace BaseClasses.Data

	<Serializable()> _
	Public Class RecordValue

#Region "Properties"
		Private _ColumnValues As ColumnValue()
		Public Property ColumnValues() As ColumnValue()
			Get
				Return Me._ColumnValues
			End Get
			Set(ByVal value As ColumnValue())
				Me._ColumnValues = value
			End Set
		End Property

		Private _CheckSumValue As CheckSumValue
		Public Property CheckSumValue() As CheckSumValue
			Get
				Return Me._CheckSumValue
			End Get
			Set(ByVal value As CheckSumValue)
				Me._CheckSumValue = value
			End Set
		End Property
#End Region

		Public Sub New(ByVal size As Integer)
			MyBase.New()
			' Creates an array of the given length with every element Nothing and no checksum. A
			' size of 0 gives an empty array.
			Me.Initialize(CType(Array.CreateInstance(GetType(ColumnValue), size), ColumnValue()), Nothing)
			Return
		End Sub

		Public Sub New(ByVal columnValues As ColumnValue(), ByVal checkSumValue As CheckSumValue)
			MyBase.New()
			Me.Initialize(columnValues, checkSumValue)
			Return
		End Sub

		Private Sub Initialize(ByVal columnValues As ColumnValue(), ByVal checkSumValue As CheckSumValue)
			Me.ColumnValues = columnValues
			Me.CheckSumValue = checkSumValue
			Return
		End Sub

		''' <summary>
		''' Two values are equal when their ToString text matches. Any exception raised during the
		''' comparison yields False.
		''' </summary>
		Public Overrides Function Equals(ByVal obj As Object) As Boolean
			Try
				If IsNothing(obj) Then Return False
				If Not TypeOf (obj) Is RecordValue Then Return False

				If Me.ToString <> obj.ToString() Then Return False

				Return True
			Catch
				Return False
			End Try
		End Function
		''' <summary>
		''' Uses the same ToString text as Equals so that equal values share a hash. It returns -1
		''' if building that text throws.
		''' </summary>
		Public Overrides Function GetHashCode() As Integer
			Try
				Return Me.ToString.GetHashCode
			Catch
				Return -1
			End Try
		End Function
	End Class

End Namespace
