' Subclasses the Oracle adapter without adding behavior, supplying only two constructors, one of
' which also sets the connection name.
Namespace GalvaVik.Base.Data.SqlProvider
	Public Class Oracle9DynamicSQLAdapter
		Inherits GalvaVik.Base.Data.SqlProvider.OracleDynamicSQLAdapter

#Region " Class Constructors "

		Public Sub New()
			MyBase.New()
		End Sub

		Public Sub New (ByVal connectionName As String)
			' Chaining to the parameterless constructor runs base initialization before the
			' connection name is assigned.
			Me.New()
			Me.ConnectionName = connectionName
		End Sub

#End Region

	End Class 'Oracle9DynamicSQLAdapter

End Namespace
