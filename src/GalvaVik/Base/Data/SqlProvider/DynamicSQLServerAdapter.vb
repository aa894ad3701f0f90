Namespace GalvaVik.Base.Data.SqlProvider

	''' <summary>
	''' Differs from the Access adapter only in setting AdapterType to SQLServer. SQL is likewise
	''' generated inline.
	''' </summary>
	Public Class DynamicSQLServerAdapter
		Inherits MicrosoftDynamicSQLAdapter


		Sub New()
			MyBase.New()

			Me.AdapterMetaData.AdapterType = AdapterMetaData.SQLAdapterType.SQLServer
			Me.AdapterMetaData.SQLGeneration = AdapterMetaData.SQLGenerationType.Inline
		End Sub

		Sub New(ByVal connectionName As String)
			Me.New()
			Me.ConnectionName = connectionName
		End Sub

    End Class

End Namespace
