' Runs a named stored procedure on a connection looked up by name and exposes what it returns.
' RunQuery and RunNonQuery both go through RunStoredProcedure, which clears earlier results,
' builds the command through SqlProvider inside a transaction, binds each
' StoredProcedureParameter, executes, then closes the reader and connection in its Finally block.
' Query output is copied into a one-table DataSet by MakeDataSet, and Records turns that table
' into RecordValue rows on first access. Output-direction provider parameters are kept so their
' values can be read after the run. TableAlias is a separate holder for alias, table and class
' names.
Imports System.Data.SqlClient
Imports System.Data.OracleClient
Imports MySql.Data.MySqlClient

Namespace BaseClasses.Data



Public Class StoredProcedure

	Private _Name As String = ""
	Private _ConnectionName As String = ""
	''' <summary>
	''' May stay Nothing, in which case the command is run with no parameters.
	''' </summary>
	Private _ParameterList As StoredProcedureParameter() = Nothing
	''' <summary>
	''' Held only while a query run is reading; the Finally block of RunStoredProcedure closes it
	''' and sets it back to Nothing.
	''' </summary>
	Private _Reader As IDataReader = Nothing
	''' <summary>
	''' Cache for Records; cleared at the start of every run and filled on the first read of Records
	''' afterwards.
	''' </summary>
	Private _RecordResultSet As ArrayList = Nothing
	Private _DataSet As DataSet = Nothing
	''' <summary>
	''' Stays Nothing unless some parameter has Output, InputOutput or ReturnValue direction; holds
	''' the provider parameter objects themselves, whose Value the provider fills after execution.
	''' </summary>
	Private _OutputParameters As ArrayList = Nothing
	''' <summary>
	''' Cleared at the start of each run and set to the exception message when a run fails.
	''' </summary>
	Private _ErrorMessage As String

	Private Enum RunType
		Query = 1
		NonQuery = 2
	End Enum

	Public Sub New()

	End Sub

	Public Sub New(ByVal connectionName As String, ByVal storedProcedureName As String, Optional ByVal parameterList As StoredProcedureParameter() = Nothing)
		_Name = storedProcedureName
		_ConnectionName = connectionName
		_ParameterList = parameterList
	End Sub

	Public Property Name As String
		Get
			Return _Name
		End Get
		Set(ByVal value As String)
			_Name = value
		End Set
	End Property

	Public Property ConnectionName As String
		Get
			Return _ConnectionName
		End Get
		Set(ByVal value As String)
			_ConnectionName = value
		End Set
	End Property

	Public Property ParameterList As StoredProcedureParameter()
		Get
			Return _ParameterList
		End Get
		Set
			_ParameterList = Value
		End Set
	End Property

    ''' <summary>
    ''' Builds the record list lazily from _DataSet. If there is no DataSet or conversion throws,
    ''' Nothing is returned and nothing is cached, so the next read tries again.
    ''' </summary>
    Public ReadOnly Property Records() As Collections.ArrayList
        Get
            Try
                If IsNothing(_RecordResultSet) Then _RecordResultSet = MakeRecords(_DataSet)
            Catch ex As Exception
                _RecordResultSet = Nothing
            End Try
            Return _RecordResultSet
        End Get
    End Property

    Public ReadOnly Property DataSet() As DataSet
        Get
            Return _DataSet
        End Get
    End Property

	Public ReadOnly Property OutputParameters() As Collections.ArrayList
		Get
			Return _OutputParameters
		End Get
	End Property

	Public Property ErrorMessage() As String
		Get
			Return _ErrorMessage
		End Get
		Set(ByVal Value As String)
			_ErrorMessage = Value
		End Set
	End Property

    ''' <summary>
    ''' Copies the reader's current result set into a new DataSet with one table, taking column
    ''' names from the first schema column and types from the DataType schema column. Returns
    ''' Nothing when the reader or its schema table is Nothing.
    ''' </summary>
    Private Function MakeDataSet(ByVal reader As IDataReader) As DataSet
        If IsNothing(reader) Then
            Return Nothing
        End If

        Dim schemtable As DataTable = reader.GetSchemaTable()
        Dim rowSchema As DataRow
        Dim dca As DataColumn
        Dim result As DataSet = Nothing
        Dim table As DataTable = Nothing

        If IsNothing(schemtable) Then
            Return Nothing
        End If

        result = New DataSet()
        table = New DataTable()

        ' Construct the column schema of the table
        For Each rowSchema In schemtable.Rows
            Dim colName As String = rowSchema.Item(0).ToString()
            dca = New DataColumn(colName, CType(rowSchema("DataType"), Type))
            ' Suffix counter for repeated names. For three columns named Id, the second becomes
            ' Id1, and the third is tried as Id, then Id1, then Id12, which is free.
            Dim insuranceidx As Integer = 1

            ' Duplicate column names will cause a problem
            While table.Columns.Contains(dca.ColumnName)
                dca.ColumnName = dca.ColumnName & insuranceidx.ToString()
                insuranceidx = insuranceidx + 1
            End While

            table.Columns.Add(dca)
        Next

        result.Tables.Add(table)

        ' Read in the data and create the rows
        Dim row As DataRow

        While reader.Read()
            row = table.NewRow()

            ' Values are copied by ordinal in ascending order, which matches the column order
            ' built from the schema and the sequential access the reader is opened with.
            For i As Integer = 0 To reader.FieldCount - 1
                row(i) = reader.GetValue(i)
            Next

            table.Rows.Add(row)
        End While

        Return result
    End Function




    'Build the array list by running through all the DataRows constructing a RecordValue for each one
    Private Function MakeRecords(ByVal ds As DataSet) As Collections.ArrayList

        If IsNothing(ds) OrElse IsNothing(ds.Tables) OrElse IsNothing(ds.Tables.Count <= 0) Then Return Nothing

        Dim result As Collections.ArrayList = New Collections.ArrayList
        Dim table As DataTable = ds.Tables(0)
        Dim row As DataRow
        Dim record As RecordValue
        Dim columnValue As ColumnValue
        ' Sized to the column count and used only for its Length, so each RecordValue gets one
        ' slot per column.
        Dim rowValues(CStr(table.Columns.Count - 1)) As Object
        Dim nextColumn As Integer

        For Each row In table.Rows
            record = New RecordValue(rowValues.Length)
            Dim objView As Object() = row.ItemArray
            nextColumn = 0

            For Each itemView As Object In objView
                columnValue = Nothing
                Dim objItemStr As Object = Nothing
                ' Database nulls become Nothing, so a ColumnValue never holds DBNull.
                If IsDBNull(itemView) Then
                    objItemStr = Nothing
                Else
                    objItemStr = itemView
                End If
                columnValue = New ColumnValue(objItemStr)
                record.ColumnValues(nextColumn) = columnValue
                nextColumn = nextColumn + 1
            Next
            result.Add(record)
        Next

        Return result

    End Function

	''' <summary>
	''' Marked obsolete with the error flag, so any call to it fails to compile; it would behave
	''' exactly like RunQuery.
	''' </summary>
	<Obsolete("The Run method is obsolete.  Use RunQuery or RunNonQuery instead.  Use RunQuery when a set of records is being returned.  Use RunNonQuery when a one or more values are returned through output parameters.", True)>
	Public Function Run() As Boolean
		Return RunStoredProcedure(RunType.Query)
	End Function

	Public Function RunQuery() As Boolean
		Return RunStoredProcedure(RunType.Query)
	End Function

	Public Function RunNonQuery() As Boolean
		Return RunStoredProcedure(RunType.NonQuery)
	End Function

	''' <summary>
	''' Returns True only if the whole build and execute sequence completes. Any exception is
	''' caught, its message is stored in ErrorMessage, and False is returned.
	''' </summary>
	Private Function RunStoredProcedure(ByVal rt As RunType) As Boolean
		Dim ret As Boolean = False
		' Results from a previous run are discarded first, so a failed run never leaves stale data
		' visible.
		_OutputParameters = Nothing
		_DataSet = Nothing
		_RecordResultSet = Nothing
		ErrorMessage = Nothing
		Dim connection As IDbConnection = Nothing
		Dim transaction As SqlProvider.SqlTransaction = Nothing

		Try
			transaction = New SqlProvider.SqlTransaction()
            connection = transaction.GetADOConnectionByName(ConnectionName)
            Dim trans As IDbTransaction = transaction.GetADOTransaction(connection, False)
            Dim command As IDbCommand = SqlProvider.SqlProvider.GetCommand(Name, connection)
            ' The command is enlisted in the transaction obtained for this connection.
            command.Transaction = trans
            command.CommandType = CommandType.StoredProcedure

            'create a parameter and add it to the Parameters collection.
            If Not IsNothing(ParameterList) Then

				For Each param As StoredProcedureParameter In ParameterList

					Dim parameter As IDataParameter = SqlProvider.SqlProvider.GetParameter(param.Name, param.Type, connection)
					parameter.Value = param.Value
					parameter.Direction = param.Direction
					' A size is applied only when it is positive and only to SQL Server or Oracle
					' parameters; other providers keep their default size.
					If param.Size > 0 Then
						If TypeOf parameter Is SqlParameter Then
							CType(parameter, SqlParameter).Size = param.Size
						ElseIf TypeOf parameter Is OracleParameter Then
							CType(parameter, OracleParameter).Size = param.Size
						End If
					End If
					command.Parameters.Add(parameter)

					' Output-direction parameters are collected as they are added, so their values
					' can be read through OutputParameters once execution finishes.
					If param.Direction = ParameterDirection.Output OrElse param.Direction = ParameterDirection.ReturnValue OrElse param.Direction = ParameterDirection.InputOutput Then
						If IsNothing(OutputParameters) Then _OutputParameters = New ArrayList()
						_OutputParameters.Add(parameter)
					End If
				Next
			End If

			' A negative configured timeout leaves the command's own default in place; zero or
			' more is passed through as is.
			If Configuration.ApplicationSettings.Current.DbCommandTimeout >= 0 Then
				command.CommandTimeout = Configuration.ApplicationSettings.Current.DbCommandTimeout
			End If

			If rt = RunType.NonQuery Then
				command.ExecuteNonQuery()
			Else
				' Sequential access requires columns to be read in order, which the loop in
				' MakeDataSet does.
				_Reader = command.ExecuteReader(CommandBehavior.SequentialAccess)
				_DataSet = MakeDataSet(_Reader)
			End If
			ret = True

		Catch ex As Exception
			ErrorMessage = ex.Message
			ret = False
		Finally
			' The reader is closed before the connection, since a reader that is still open ties
			' up its connection.
			If rt = RunType.Query AndAlso Not IsNothing(_Reader) Then
				_Reader.Close()
				_Reader = Nothing
			End If

			' Closes the connection whether the run succeeded or threw, but only if it was opened.
			If Not IsNothing(connection) AndAlso connection.State <> ConnectionState.Closed Then
				connection.Close()
			End If

		End Try

		Return ret

	End Function


End Class

''' <summary>
''' Describes one stored procedure parameter. Type holds a provider-specific enum boxed as Object
''' and is handed to SqlProvider.GetParameter to build the matching provider parameter.
''' </summary>
Public Class StoredProcedureParameter
	Private _Name As String
	Private _Value As Object
	Private _Type As Object
	Private _Direction As ParameterDirection
    Private _Size As Integer

	Public Sub New(ByVal parameterName As String, ByVal parameterValue As Object, ByVal parameterType As SqlDbType, ByVal parameterDirection As ParameterDirection)
		_Name = parameterName
		_Value = parameterValue
		_Type = parameterType
        _Size = 0
		_Direction = parameterDirection
	End Sub

	''' <summary>
	''' This overload does not set _Size, so it keeps its default of 0 and no size is applied when
	''' the parameter is bound.
	''' </summary>
	Public Sub New(ByVal parameterName As String, ByVal parameterValue As Object, ByVal parameterType As OracleType, ByVal parameterDirection As ParameterDirection)
		_Name = parameterName
		_Value = parameterValue
		_Type = parameterType
		_Direction = parameterDirection
	End Sub

	''' <summary>
	''' isMySQL is never read; it only gives this overload its own signature.
	''' </summary>
	Public Sub New(ByVal parameterName As String, ByVal parameterValue As Object, ByVal parameterType As MySqlDbType, ByVal parameterDirection As ParameterDirection, ByVal isMySQL As Boolean)
		_Name = parameterName
		_Value = parameterValue
		_Type = parameterType
		_Direction = parameterDirection
	End Sub

	Public Property Name As String
		Get
			Return _Name
		End Get
		Set(ByVal value As String)
			_Name = value
		End Set
	End Property

	Public Property Value As Object
		Get
			Return _Value
		End Get
		Set(ByVal value As Object)
			_Value = value
		End Set
	End Property

	Public Property Type As Object
		Get
			Return _Type
		End Get
		Set(ByVal value As Object)
			_Type = value
		End Set
    End Property

    ''' <summary>
    ''' A value of 0 or less means no size is set on the provider parameter.
    ''' </summary>
    Public Property Size As Integer
        Get
            Return _Size
        End Get
        Set(ByVal value As Integer)
            _Size = value
        End Set
    End Property

	Public Property Direction As ParameterDirection
		Get
			Return _Direction
		End Get
		Set(ByVal value As ParameterDirection)
			_Direction = value
		End Set
	End Property
End Class

''' <summary>
''' Holds an alias, the table name it stands for and a class name, all set by the constructor and
''' open to change afterwards.
''' </summary>
Public Class TableAlias
	Public Property TableAliasName() As String
		Get
			Return _TableAliasName
		End Get
		Set(ByVal Value As String)
			_TableAliasName = Value
		End Set
	End Property
	Private _TableAliasName As String
	Public Property TableName() As String
		Get
			Return _TableName
		End Get
		Set(ByVal Value As String)
			_TableName = Value
		End Set
	End Property
	Private _TableName As String
	Public Property ClassName() As String
		Get
			Return _ClassName
		End Get
		Set(ByVal Value As String)
			_ClassName = Value
		End Set
	End Property
	Private _ClassName As String

	Public Sub New(ByVal tableAliasNameValue As String, ByVal tableNameValue As String, ByVal classNameValue As String)
		TableAliasName = tableAliasNameValue
		TableName = tableNameValue
		ClassName = classNameValue
	End Sub
End Class


End Namespace
