Imports System.Data

Namespace GalvaVik.Base.Data.SqlProvider

''' <summary>
''' Holds which database kind an adapter targets and how it generates SQL. Each adapter sets both
''' values in its constructor.
''' </summary>
Public Class AdapterMetaData

	Public Enum SQLAdapterType
		Other = 0
		SQLServer = 1
		Access = 2
		Oracle = 3
		MySQL = 4
	End Enum

	Public Enum SQLGenerationType
		Inline = 0
		StoredProcedure = 1
	End Enum

	#Region " Public Properties "

	Public Property AdapterType As AdapterMetaData.SQLAdapterType

	Public Property SQLGeneration As AdapterMetaData.SQLGenerationType

	#End Region

	Public Shared Function ToAdapterType(ByVal connObject As IDbConnection) As SQLAdapterType
		' Gets the server type of the connection and maps it through the overload below.
		Return ToAdapterType(SqlProvider.GetDbType(connObject))
	End Function

	Public Shared Function ToAdapterType(ByVal servType As Configuration.DatabaseConnection.ServerType) As SQLAdapterType
		Select	servType
			Case Configuration.DatabaseConnection.ServerType.MS_SQL_SERVER
				Return SQLAdapterType.SQLServer
			Case Configuration.DatabaseConnection.ServerType.MS_ACCESS
				Return SQLAdapterType.Access
			Case Configuration.DatabaseConnection.ServerType.ORACLE
				Return SQLAdapterType.Oracle
			Case Configuration.DatabaseConnection.ServerType.OLEDB
				Return SQLAdapterType.Other
		End Select
	End Function


End Class

End Namespace
