' Subclass of OracleDynamicSQLAdapter that adds only two constructors, one of which also assigns
' the connection name.
Imports System
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient

Imports BaseClasses.Data.SqlProvider
Imports BaseClasses.Data

Namespace BaseClasses.Data.SqlProvider
	
''' <summary>
''' This class extends the OracleDynamicSQLAdapter.
''' 
''' </summary>		
Public Class Oracle9DynamicSQLAdapter 
	Inherits OracleDynamicSQLAdapter 
	
	
	Public Sub New()
		MyBase.New()
	End Sub
	
	Public Sub New(connectionName As String)
		' Runs the parameterless constructor first, so base setup completes before ConnectionName
		' is assigned.
		Me.New
		Me.ConnectionName = connectionName
	End Sub
	

	
	
End Class
End Namespace
