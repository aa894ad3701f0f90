' Wraps SQL Server Compact types behind the generic ADO.NET interfaces. Callers can test for,
' create and use Compact connections, commands, parameters and data adapters without referencing
' the SqlServerCe types themselves. Methods that take an interface cast it to the concrete Compact
' type, so the objects passed in must come from this provider.
Imports System.Data
Imports System.Data.SqlDbType
Imports System.Data.SqlTypes
Imports System.Data.SqlServerCe

Public Class BaseSqlCEProvider

	Public Shared Function IsSqlCEConnection(ByVal connection As IDbConnection) As Boolean
		If TypeOf connection Is SqlCeConnection Then
			Return True
		End If
		Return False
	End Function

	Public Shared Function IsSqlCEParameter(ByVal param As IDataParameter) As Boolean
		If TypeOf param Is SqlCeParameter Then
			Return True
		End If
		Return False
	End Function

	Public Shared Function GetSqlCEConnection(ByVal connectionString As String) As IDbConnection
		Return New SqlCeConnection(connectionString)
	End Function

	''' <summary>
	''' Passing Nothing or an empty string creates a command with no text and only the connection
	''' attached. The cast throws InvalidCastException for a non-Compact connection.
	''' </summary>
	Public Shared Function GetSqlCECommand(ByVal dbconnection As System.Data.IDbConnection, ByVal dbCommandString As String) As System.Data.IDbCommand
		Dim dbCommand As SqlCeCommand
		If String.IsNullOrEmpty(dbCommandString) Then
			dbCommand = New SqlCeCommand()
			dbCommand.Connection = CType(dbconnection, SqlCeConnection)
		Else
			dbCommand = New SqlCeCommand(dbCommandString, CType(dbconnection, SqlCeConnection))
		End If

		Return dbCommand
	End Function

	''' <summary>
	''' paramType must convert to an Integer that is a SqlDbType value. A boxed SqlDbType member
	''' works, since it converts to its underlying integer and then back to the enum.
	''' </summary>
	Public Shared Function GetSqlCEParameter(ByVal dbParamString As String, ByVal paramType As Object) As IDataParameter
		Dim oType As Integer = CType(paramType, Integer)
		Dim dbparam As IDataParameter = New SqlCeParameter(dbParamString, CType(oType, SqlDbType))
		Return dbparam
	End Function

	Public Shared Function GetSqlCEDataAdapter(ByVal command As IDbCommand) As IDataAdapter
		Return New SqlCeDataAdapter(CType(command, SqlCeCommand))
	End Function

	''' <summary>
	''' Fill adds at most batchSize rows, starting at the zero-based startRecord, into the named
	''' table. It returns the number of rows added.
	''' </summary>
	Public Shared Function GetRows(ByVal da As IDataAdapter, ByRef ds As DataSet, ByVal startRecord As Integer, ByVal batchSize As Integer, ByVal tableName As String) As Integer
		Return CType(da, SqlCeDataAdapter).Fill(ds, startRecord, batchSize, tableName)
	End Function

	Public Shared Function IsInstanceOfType(ByVal da As IDataAdapter) As Boolean
		Return TypeOf da Is SqlCeDataAdapter
	End Function

End Class
