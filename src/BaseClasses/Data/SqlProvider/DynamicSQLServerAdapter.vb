' Sets up a SQL Server adapter that generates inline SQL, optionally with a named connection.
Namespace BaseClasses.Data.SqlProvider

Public Class DynamicSQLServerAdapter
	Inherits MicrosoftDynamicSQLAdapter
	
	Public Sub New()
		MyBase.New()
		Me.AdapterMetaData.AdapterType = AdapterMetaData.SQLAdapterType.SQLServer
		Me.AdapterMetaData.SQLGeneration = AdapterMetaData.SQLGenerationType.Inline
	End Sub
	
	Public Sub New(ByVal connectionName As String)
		' Runs this class's parameterless constructor first, so the metadata is already SQLServer
		' and Inline when the connection name is stored.
		MyClass.New()
		Me.ConnectionName = connectionName
		Return
	End Sub
End Class

End Namespace
