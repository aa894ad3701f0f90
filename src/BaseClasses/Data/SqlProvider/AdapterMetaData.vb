' Describes which kind of SQL back end an adapter targets and whether it produces inline SQL or
' calls stored procedures. The shared ToAdapterType overloads turn either a live connection or a
' configured server type into an adapter kind. The connection overload does this by parsing the
' connection string into a DatabaseConnection first. Any server type not matched falls back to
' Other.
Imports System
Imports BaseClasses.Data
Imports BaseClasses.Configuration

Namespace BaseClasses.Data.SqlProvider

	Public Class AdapterMetaData

#Region "public methods"
		''' <summary>
		''' The connection string is parsed under a placeholder name. If parsing returns Nothing,
		''' the result is UNKNOWN, which maps to Other.
		''' </summary>
		Public Shared Function ToAdapterType(ByVal connObject As System.Data.IDbConnection) As SQLAdapterType
			Dim connString As String = connObject.ConnectionString

			Dim dbConn As BaseClasses.Configuration.DatabaseConnection = BaseClasses.Configuration.DatabaseConnection.Parse("tmpConnectionName", connString)
			If Not IsNothing(dbConn) Then
				Return AdapterMetaData.ToAdapterType(dbConn.TypeOfServer)
			Else
				Return AdapterMetaData.ToAdapterType(DatabaseConnection.ServerType.UNKNOWN)
			End If
		End Function

		Public Shared Function ToAdapterType(ByVal servType As DatabaseConnection.ServerType) As SQLAdapterType
			Select Case servType
				' All three SQL Server server types map to the same adapter kind.
				Case DatabaseConnection.ServerType.MICROSOFTSQLSERVER2003, DatabaseConnection.ServerType.MICROSOFTSQLSERVER2005, BaseClasses.Configuration.DatabaseConnection.ServerType.MICROSOFTSQLSERVER2008
					Return SQLAdapterType.SQLServer

				Case DatabaseConnection.ServerType.MICROSOFTACCESS2003
					Return SQLAdapterType.Access

				Case DatabaseConnection.ServerType.ORACLE
					Return SQLAdapterType.Oracle

				Case DatabaseConnection.ServerType.MYSQL
					Return SQLAdapterType.MySQL

				' SQLCE is never produced by this mapping, so it can only be assigned directly.
				Case Else
					Return SQLAdapterType.Other
			End Select
		End Function
#End Region

#Region "Class sub-types"
		Public Enum SQLAdapterType
			Other
			SQLServer
			Access
			Oracle
			MySQL
			SQLCE
		End Enum

		Public Enum SQLGenerationType
			Inline '--> dynamic SQL
			StoredProcedure
		End Enum
#End Region

#Region "Properties"
		''' <summary>
		''' Until set, this holds the enum's first member, Other, just as SQLGeneration defaults to
		''' Inline.
		''' </summary>
		Private _AdapterType As SQLAdapterType
		Public Property AdapterType() As SQLAdapterType
			Get
				Return Me._AdapterType
			End Get
			Set(ByVal value As SQLAdapterType)
				Me._AdapterType = value
			End Set
		End Property

		Private _SQLGeneration As SQLGenerationType
		Public Property SQLGeneration() As SQLGenerationType
			Get
				Return Me._SQLGeneration
			End Get
			Set(ByVal value As SQLGenerationType)
				Me._SQLGeneration = value
			End Set
		End Property
#End Region

	End Class


End Namespace
