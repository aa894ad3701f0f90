' Puts SQL Server Compact support behind the application's UseSQLCE setting: each function reads
' the setting on every call, then hands its arguments unchanged to the same-named member of
' BaseSqlCEProvider. A caller typically goes from GetSqlCEConnection to GetSqlCECommand on that
' connection, then GetSqlCEDataAdapter on the command, then GetRows to fill a DataSet. Since each
' step can return Nothing when the setting is off or the call fails, the caller must test each
' result before the next step. The Is... functions let shared code ask whether a connection,
' parameter or adapter belongs to this provider before choosing a path.
#Region "Imports Statements"

Imports System.Configuration
Imports System.Data.SqlServerCe
Imports System.Data
#End Region

Namespace BaseClasses.Data.SqlProvider

    ''' <summary>
    ''' Every member first checks the UseSQLCE setting and, except GetRows, swallows all exceptions.
    ''' When the setting is off or a call throws, the member returns False, Nothing or 0, so callers
    ''' must check the result.
    ''' </summary>
    Public Module SqlCEProvider

#Region "IsSqlCEConnection"

        Public Function IsSqlCEConnection(ByVal connection As System.Data.IDbConnection) As Boolean
            Try
                ' ApplicationSettings.Current is read on each call, so a change to the setting
                ' applies from the next call on.
                If Not BaseClasses.Configuration.ApplicationSettings.Current.UseSQLCE Then Return False
                ' False here covers three cases that callers cannot tell apart: setting off, not a
                ' Compact connection, or an exception during the check.
                Return BaseSqlCEProvider.IsSqlCEConnection(connection)
            Catch ex As Exception
                Return False
            End Try
        End Function

#End Region

#Region "IsSqlCEParameter"

        Public Function IsSqlCEParameter(ByVal param As System.Data.IDataParameter) As Boolean
            Try
                If Not BaseClasses.Configuration.ApplicationSettings.Current.UseSQLCE Then Return False
                Return BaseSqlCEProvider.IsSqlCEParameter(param)
            Catch ex As Exception
                Return False
            End Try
        End Function

#End Region     ' isSqlCEParameter

#Region "GetSqlCEConnection"
        Public Function GetSqlCEConnection(ByVal connectionString As String) _
            As System.Data.IDbConnection

            Try
                If Not BaseClasses.Configuration.ApplicationSettings.Current.UseSQLCE Then Return Nothing
                ' A Nothing result is the same whether the setting is off or connection creation
                ' threw, so the reason is lost.
                Return BaseSqlCEProvider.GetSqlCEConnection(connectionString)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

#End Region

#Region "GetSqlCECommand"
        Public Function GetSqlCECommand(ByVal dbconnection As System.Data.IDbConnection, _
                                       ByVal dbCommandString As String) _
                    As System.Data.IDbCommand

            Try
                If Not BaseClasses.Configuration.ApplicationSettings.Current.UseSQLCE Then Return Nothing

                ' dbconnection is passed on without checks here; whether it must be a Compact
                ' connection is left to BaseSqlCEProvider.
                Return BaseSqlCEProvider.GetSqlCECommand(dbconnection, dbCommandString)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

#End Region

#Region "GetSqlCEParameter"
        Public Function GetSqlCEParameter(ByVal dbParamString As String, ByVal paramType As Object) _
            As IDataParameter

            Try
                If Not BaseClasses.Configuration.ApplicationSettings.Current.UseSQLCE Then Return Nothing

                ' paramType is an Object passed through as-is; its meaning is left to
                ' BaseSqlCEProvider.
                Return BaseSqlCEProvider.GetSqlCEParameter(dbParamString, paramType)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
#End Region     ' GetSqlCEParameter

#Region "GetSqlCEDataAdapter"
        Public Function GetSqlCEDataAdapter(ByVal command As IDbCommand) _
            As IDataAdapter

            Try
                If Not BaseClasses.Configuration.ApplicationSettings.Current.UseSQLCE Then Return Nothing

                ' command would normally come from GetSqlCECommand; a failure here gives Nothing,
                ' which GetRows would then receive.
                Return BaseSqlCEProvider.GetSqlCEDataAdapter(command)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
#End Region     ' GetSqlCEDataAdapter

#Region "GetRows"

        ''' <summary>
        ''' A result of 0 covers two cases: no rows or the setting is off. Failures propagate. ds is left
        ''' to BaseSqlCEProvider and is not reset here.
        ''' </summary>
        Public Function GetRows(ByVal da As IDataAdapter, _
                                    ByRef ds As DataSet, _
                                    ByVal startRecord As Integer, _
                                    ByVal batchSize As Integer, _
                                    ByVal tableName As String _
                                    ) As Integer

            Try
                If Not BaseClasses.Configuration.ApplicationSettings.Current.UseSQLCE Then Return 0

                Return BaseSqlCEProvider.GetRows(da, ds, startRecord, batchSize, tableName)
            Catch ex As Exception
                ' Throw without an argument rethrows and keeps the original stack trace, unlike
                ' the other members, which swallow errors.
                Throw
            End Try
        End Function     ' GetRows

#End Region     ' GetRows

#Region "IsInstanceOfType"
        ''' <summary>
        ''' Returns False whenever the setting is off, whatever the actual type of da.
        ''' </summary>
        Public Function IsInstanceOfType(ByVal da As IDataAdapter) As Boolean
            Try
                If Not BaseClasses.Configuration.ApplicationSettings.Current.UseSQLCE Then Return False

                Return BaseSqlCEProvider.IsInstanceOfType(da)
            Catch ex As Exception
                Return False
            End Try
        End Function
#End Region

    End Module

End Namespace
