' SqlProvider is a stateless factory that builds the matching ADO.NET object for whichever
' provider a connection belongs to: SqlClient, MySQL, OleDb, OracleClient or SQL Server CE.
' GetConnectionType inspects the runtime class of a connection, and almost every other method
' switches on its result, so one IDbConnection decides the kind of command, parameter type,
' parameter, value conversion and data adapter. The usual order of calls is GetConnection or
' GetConnectionByName, then GetCommand, GetParameterType, GetParameter, SetParameterValue,
' GetDataAdapter and FillDataAdapter, each handed the same connection. Each step's output must
' come from the same provider as the next step's input. SQL Server CE objects are always created
' and recognised through SqlCEProvider helpers, never by direct type checks here. An unrecognised
' connection gives Nothing, or 0 from FillDataAdapter.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports MySql.Data.MySqlClient
Imports BaseClasses.Configuration
Imports BaseClasses.Data

Namespace BaseClasses.Data.SqlProvider

  ''' <summary>
  ''' Every member is Shared and the class keeps no fields, so calls share no state and need no
  ''' instance.
  ''' </summary>
  Public Class SqlProvider

    Public Shared Function GetConnectionType(ByVal dbConnection As IDbConnection) As DatabaseConnection.ConnectionType
      ' Only the concrete connection classes below are recognised. Nothing, or any other
      ' IDbConnection, gives UNKNOWN, and the factory methods below then return Nothing.
      If TypeOf dbConnection Is SqlConnection Then
        Return DatabaseConnection.ConnectionType.SQLCLIENT
      ElseIf TypeOf dbConnection Is MySqlConnection Then
        Return DatabaseConnection.ConnectionType.MYSQLCLIENT
      ElseIf TypeOf dbConnection Is OleDbConnection Then
        Return DatabaseConnection.ConnectionType.OLEDB
      ElseIf TypeOf dbConnection Is OracleConnection Then
        Return DatabaseConnection.ConnectionType.ORACLECLIENT
      ElseIf SqlCEProvider.IsSqlCEConnection(dbConnection) Then
        Return DatabaseConnection.ConnectionType.SQLCECLIENT
      End If

      Return DatabaseConnection.ConnectionType.UNKNOWN
    End Function

    ''' <summary>
    ''' The connection named in the connectionStrings section of Web.config, parsed with its
    ''' providerName; Nothing when the name is not there.
    ''' </summary>
    Private Shared Function GetDatabaseConnection(ByVal connectionName As String) As DatabaseConnection
      ' A Nothing or empty name returns before ApplicationSettings is consulted at all.
      If String.IsNullOrEmpty(connectionName) Then Return Nothing
      Return ApplicationSettings.Current.GetConnection(connectionName)
    End Function

    ''' <summary>
    ''' An empty string means the name is not in Web.config; SqlTransaction then looks in its
    ''' NameStringTable.
    ''' </summary>
    Public Shared Function GetConnectionString(ByVal connectionName As String) As String
      Dim dbConn As DatabaseConnection = GetDatabaseConnection(connectionName)
      If dbConn Is Nothing Then Return ""
      Return dbConn.ConnectionString
    End Function


    ''' <summary>
    ''' Both strings are parsed under the same connection name, "none". The result is True only when
    ''' DatabaseConnection.CompareTo returns 0, whatever it returns otherwise.
    ''' </summary>
    Public Shared Function CompareConnectionStrings(ByVal strA As String _
                                    , ByVal strB As String) As Boolean

      Dim objDbA As DatabaseConnection
      Dim objDbB As DatabaseConnection
      objDbA = DatabaseConnection.Parse("none", strA)
      objDbB = DatabaseConnection.Parse("none", strB)

      Dim nResult As Integer
      nResult = objDbA.CompareTo(objDbB)

      If nResult = 0 Then Return True Else Return False

    End Function

    ''' <summary>
    ''' The provider is chosen by the caller's enum, not detected, so the connection string must
    ''' suit that provider. The provider connections built with New are only constructed here, not
    ''' opened. UNKNOWN or any value not listed leaves the result Nothing.
    ''' </summary>
    Public Shared Function GetConnection(ByVal typeOfConnection As DatabaseConnection.ConnectionType _
                                       , ByVal connectionString As String) As IDbConnection

      Dim dbConnection As IDbConnection = Nothing
      Select Case typeOfConnection
        Case DatabaseConnection.ConnectionType.OLEDB
          dbConnection = New OleDb.OleDbConnection(connectionString)
        Case DatabaseConnection.ConnectionType.SQLCLIENT
          dbConnection = New SqlClient.SqlConnection(connectionString)
        Case DatabaseConnection.ConnectionType.ORACLECLIENT
          dbConnection = New OracleClient.OracleConnection(connectionString)
        Case DatabaseConnection.ConnectionType.MYSQLCLIENT
          dbConnection = New MySqlConnection(connectionString)
        Case DatabaseConnection.ConnectionType.SQLCECLIENT
          dbConnection = SqlCEProvider.GetSqlCEConnection(connectionString)
      End Select

      Return dbConnection
    End Function

    Public Shared Function GetConnectionByName(ByVal connectionName As String) As IDbConnection
      ' A name that is not in Web.config creates no connection and returns Nothing.
      Dim dbConn As DatabaseConnection = GetDatabaseConnection(connectionName)
      If dbConn Is Nothing Then Return Nothing
      ' The provider type and connection string both come from the same parsed DatabaseConnection
      ' entry, so a name's providerName alone picks the client class.
      Return GetConnection(dbConn.TypeOfConnection, dbConn.ConnectionString)
    End Function

    ''' <summary>
    ''' The command text is passed through unchanged, so its parameter placeholders must already use
    ''' the syntax of the connection's provider.
    ''' </summary>
    Public Shared Function GetCommand(ByVal dbCommandString As String _
                              , ByVal dbConnection As IDbConnection) As IDbCommand

      Dim dbCommand As IDbCommand = Nothing

      ' Each DirectCast matches the type that GetConnectionType just detected, so these casts succeed. An
      ' unknown connection returns Nothing.
      Select Case GetConnectionType(dbConnection)
        Case DatabaseConnection.ConnectionType.SQLCLIENT
          dbCommand = New SqlClient.SqlCommand(dbCommandString _
                        , DirectCast(dbConnection, SqlConnection))
        Case DatabaseConnection.ConnectionType.OLEDB
          dbCommand = New OleDb.OleDbCommand(dbCommandString _
                        , DirectCast(dbConnection, OleDbConnection))
        Case DatabaseConnection.ConnectionType.ORACLECLIENT
          dbCommand = New OracleClient.OracleCommand(dbCommandString _
                        , DirectCast(dbConnection, OracleConnection))
        Case DatabaseConnection.ConnectionType.MYSQLCLIENT
          dbCommand = New MySqlCommand(dbCommandString _
                        , DirectCast(dbConnection, MySqlConnection))
        Case DatabaseConnection.ConnectionType.SQLCECLIENT
          dbCommand = SqlCEProvider.GetSqlCECommand(dbConnection, dbCommandString)
      End Select

      Return dbCommand
    End Function

    ''' <summary>
    ''' The result is a boxed provider enum (SqlDbType, OleDbType, OracleType or MySqlDbType), meant
    ''' to be passed as paramType to GetParameter and SetParameterValue with the same connection.
    ''' OleDb always maps as if the server were MS_ACCESS, and SQL Server CE reuses the SqlDbType
    ''' mapping.
    ''' </summary>
    Public Shared Function GetParameterType(ByVal dbType As String _
                                          , ByVal dbConnection As IDbConnection) As Object

      Select Case GetConnectionType(dbConnection)
        Case DatabaseConnection.ConnectionType.SQLCLIENT
          Return DataTypes.DbTypeToSqlDbType(dbType)
        Case DatabaseConnection.ConnectionType.OLEDB
          Return DataTypes.DbTypeToOleDbType(dbType, DatabaseConnection.ServerType.MS_ACCESS)
        Case DatabaseConnection.ConnectionType.ORACLECLIENT
          Return DataTypes.DbTypeToOracleType(dbType)
        Case DatabaseConnection.ConnectionType.MYSQLCLIENT
          Return DbTypeToMySqlDbType(dbType)
        Case DatabaseConnection.ConnectionType.SQLCECLIENT
          Return DataTypes.DbTypeToSqlDbType(dbType)
        Case Else
          Return Nothing
      End Select
    End Function

    ''' <summary>
    ''' paramType is unboxed with CType to the enum of the detected provider, so it should come from
    ''' GetParameterType for this same connection. SQL Server CE leaves the conversion to
    ''' SqlCEProvider.
    ''' </summary>
    Public Shared Function GetParameter(ByVal dbParamString As String _
                          , ByVal paramType As Object _
                          , ByVal dbConnection As IDbConnection) As IDataParameter

      Dim dbParameter As IDataParameter

      Select Case GetConnectionType(dbConnection)
        Case DatabaseConnection.ConnectionType.SQLCLIENT
          dbParameter = New SqlClient.SqlParameter(dbParamString, CType(paramType, SqlDbType))
        Case DatabaseConnection.ConnectionType.OLEDB
          dbParameter = New OleDb.OleDbParameter(dbParamString, CType(paramType, OleDb.OleDbType))
        Case DatabaseConnection.ConnectionType.ORACLECLIENT
          dbParameter = New OracleClient.OracleParameter(dbParamString, CType(paramType, OracleClient.OracleType))
        Case DatabaseConnection.ConnectionType.MYSQLCLIENT
          dbParameter = New MySqlParameter(dbParamString, CType(paramType, MySqlDbType))
        Case DatabaseConnection.ConnectionType.SQLCECLIENT
          dbParameter = SqlCEProvider.GetSqlCEParameter(dbParamString, paramType)
        Case Else
          dbParameter = Nothing
      End Select

      Return dbParameter
    End Function

    ''' <summary>
    ''' Converts only string values, and only for date and GUID parameter types, into the CLR value
    ''' that provider expects. Any non-string value is returned before the connection is even
    ''' examined, so it comes back unchanged even for an unknown connection. A string with an
    ''' unknown connection gives Nothing.
    ''' </summary>
    Public Shared Function GetParameterValue(ByVal paramType As Object _
                                           , ByVal value As Object _
                                           , ByVal dbConnection As IDbConnection) As Object

      ' This is a reminder of valid formats for date values:
      ' Any value in an string is assumed to of the current regional settings.
      ' Properties -> datevalue in lower case.
      ' No milliseconds
      ' TimeSpan.ToString
      '
      ' Only cast the parameters that are of a string type
      If Not GetType(System.String).IsInstanceOfType(value) Then
        Return value
      End If

      Dim paramValue As Object
      If GetConnectionType(dbConnection) = DatabaseConnection.ConnectionType.SQLCLIENT Then
        Dim SqlDataType As SqlDbType
        SqlDataType = CType(paramType, SqlDbType)
        Select Case SqlDataType
          Case SqlDbType.DateTime ' DateTime
            ' DateTime.Parse throws FormatException on text it cannot read; that exception
            ' propagates to the caller.
            paramValue = DateTime.Parse(value.ToString)
          Case SqlDbType.UniqueIdentifier ' UniqueIdentifier 
            ' This should only be assigned a GUID string.
            Dim UID As System.Data.SqlTypes.SqlGuid
            ' SqlGuid.Parse throws on text that is not a GUID. For valid text, .Value yields a
            ' System.Guid, so the parameter receives a Guid rather than the string.
            UID = System.Data.SqlTypes.SqlGuid.Parse(value.ToString)
            If Not IsNothing(UID) Then
              paramValue = UID.Value
            End If
          Case Else
            paramValue = value
        End Select

      ElseIf GetConnectionType(dbConnection) = DatabaseConnection.ConnectionType.OLEDB Then
        Dim oleDbDataType As OleDb.OleDbType
        oleDbDataType = CType(paramType, OleDb.OleDbType)
        Select Case oleDbDataType
          Case OleDbType.Date  ' DateTime
            paramValue = DateTime.Parse(value.ToString)
          Case OleDbType.Guid ' UniqueIdentifier 
            ' This should only be assigned a GUID string.
            Dim UID As System.Data.SqlTypes.SqlGuid
            ' OleDb Guid parameters reuse the SqlTypes parser, so they too get a System.Guid built
            ' from the text.
            UID = System.Data.SqlTypes.SqlGuid.Parse(value.ToString)
            If Not IsNothing(UID) Then
              paramValue = UID.Value
            End If
          Case Else
            paramValue = value
        End Select

      ElseIf GetConnectionType(dbConnection) = DatabaseConnection.ConnectionType.ORACLECLIENT Then
        Dim oracleDataType As OracleClient.OracleType
        oracleDataType = CType(paramType, OracleClient.OracleType)
        Select Case oracleDataType
          ' Only OracleType.DateTime text is parsed. Text for every other Oracle type, including
          ' GUID-like text, is passed on as the string.
          Case OracleType.DateTime  ' DateTime
            paramValue = DateTime.Parse(value.ToString)
          Case Else
            paramValue = value
        End Select

      ElseIf GetConnectionType(dbConnection) = DatabaseConnection.ConnectionType.MYSQLCLIENT Then
        ' MySQL, like Oracle, converts only date and time text.
        Select Case CType(paramType, MySqlDbType)
          ' Only these three MySQL types are parsed. Text for MySqlDbType.Time or Year stays a
          ' string.
          Case MySqlDbType.DateTime, MySqlDbType.Date, MySqlDbType.Timestamp
            paramValue = DateTime.Parse(value.ToString)
          Case Else
            paramValue = value
        End Select

      ElseIf GetConnectionType(dbConnection) = DatabaseConnection.ConnectionType.SQLCECLIENT Then
        ' SQL Server CE strings are never converted here, whatever the parameter type.
        paramValue = value

      Else

        Return Nothing
      End If

      Return paramValue

    End Function

    ''' <summary>
    ''' Sets param.Value from value, turning missing or blank input into DBNull and string input
    ''' into typed values through GetParameterValue. For example, "" and Nothing both become
    ''' DBNull.Value; DBNull itself also does, since its ToString is empty. The number 0 has
    ''' ToString "0", so it is kept. An empty string can therefore never be stored as an empty
    ''' string.
    ''' </summary>
    Public Shared Sub SetParameterValue( _
                               ByVal param As IDataParameter _
                             , ByVal paramType As Object _
                             , ByVal value As Object _
                             , ByVal dbConnection As IDbConnection)

      Dim paramValue As Object
      If IsNothing(value) OrElse value.ToString() = "" Then
        paramValue = DBNull.Value
      Else
        paramValue = GetParameterValue(paramType, value, dbConnection)
      End If

      ' These branches assign the same value. A parameter of any other provider type is left
      ' unchanged.
      If TypeOf param Is OleDb.OleDbParameter Then
        param.Value = paramValue
      ElseIf TypeOf param Is MySqlParameter OrElse SqlCEProvider.IsSqlCEParameter(param) Then
        param.Value = paramValue
      ElseIf TypeOf param Is SqlClient.SqlParameter Then
        param.Value = paramValue
      ElseIf TypeOf param Is OracleClient.OracleParameter Then
        param.Value = paramValue

        ' Following fields must have the declared size.
        If CType(paramType, OracleClient.OracleType) = OracleType.LongRaw Then
          If paramValue Is DBNull.Value Then
            CType(param, OracleClient.OracleParameter).Size = 1
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' The MySqlDbType for a column's database type name, such as "int", "varchar(50)" or
    ''' "datetime". A name the provider does not know is sent as VarChar.
    ''' </summary>
    Private Shared Function DbTypeToMySqlDbType(ByVal dbType As String) As MySqlDbType
      ' Nothing becomes an empty name, which reaches Case Else and maps to VarChar. Matching is
      ' case-insensitive because the name is lower-cased with the invariant culture before any
      ' comparison.
      Dim name As String = If(dbType, "").Trim().ToLowerInvariant()
      ' A length or precision is dropped. For example, " VARCHAR(50) " becomes "varchar(50)" after
      ' trimming and lower-casing, then "varchar" here. No case lists "varchar", so Case Else
      ' returns VarChar.
      If name.IndexOf("("c) >= 0 Then name = name.Substring(0, name.IndexOf("("c)).Trim()
      Dim unsigned As Boolean = name.EndsWith(" unsigned", StringComparison.Ordinal)
      ' 9 is the length of " unsigned" with its leading space. For example, "bigint unsigned"
      ' leaves "bigint" with unsigned True, giving UInt64.
      If unsigned Then name = name.Substring(0, name.Length - 9).Trim()
      Select Case name
        Case "int", "integer", "mediumint"
          Return If(unsigned, MySqlDbType.UInt32, MySqlDbType.Int32)
        Case "bigint"
          Return If(unsigned, MySqlDbType.UInt64, MySqlDbType.Int64)
        Case "smallint"
          Return If(unsigned, MySqlDbType.UInt16, MySqlDbType.Int16)
        ' bool and boolean share tinyint's mapping, so with no suffix they map to the signed Byte
        ' type.
        Case "tinyint", "bool", "boolean"
          Return If(unsigned, MySqlDbType.UByte, MySqlDbType.Byte)
        Case "bit"
          Return MySqlDbType.Bit
        Case "decimal", "numeric", "dec", "fixed"
          Return MySqlDbType.Decimal
        Case "float"
          Return MySqlDbType.Float
        Case "double", "real"
          Return MySqlDbType.Double
        Case "date"
          Return MySqlDbType.Date
        Case "datetime"
          Return MySqlDbType.DateTime
        Case "timestamp"
          Return MySqlDbType.Timestamp
        Case "time"
          Return MySqlDbType.Time
        Case "year"
          Return MySqlDbType.Year
        ' Only fixed "char" maps to MySqlDbType.String; "varchar" has no case of its own and
        ' reaches Case Else.
        Case "char"
          Return MySqlDbType.String
        Case "text", "tinytext", "mediumtext", "longtext"
          Return MySqlDbType.Text
        Case "blob", "tinyblob", "mediumblob", "longblob"
          Return MySqlDbType.Blob
        Case "binary"
          Return MySqlDbType.Binary
        Case "varbinary"
          Return MySqlDbType.VarBinary
        Case "enum"
          Return MySqlDbType.Enum
        Case "set"
          Return MySqlDbType.Set
        Case Else
          Return MySqlDbType.VarChar
      End Select
    End Function

    ''' <summary>
    ''' The body is empty, so the command's text and parameters are left exactly as passed for every
    ''' provider.
    ''' </summary>
    Public Shared Sub SubstituteParameterNames(ByVal command As IDbCommand)
      ' This method is only needed for OleDb since it uses naked question mark
      ' characters as parameters, whereas Sql includes named parameters in
      ' its SQL strings.
      '
      ' Should not expect to come here.
    End Sub

    ''' <summary>
    ''' The command is unboxed with DirectCast to the class matching the connection, so it must come
    ''' from GetCommand with the same connection. A command of another provider throws
    ''' InvalidCastException.
    ''' </summary>
    Public Shared Function GetDataAdapter(ByVal command As IDbCommand _
                                    , ByVal dbConnection As IDbConnection) As IDataAdapter

      Dim dataAdapter As IDataAdapter = Nothing
      Select Case GetConnectionType(dbConnection)
        Case DatabaseConnection.ConnectionType.SQLCLIENT
          dataAdapter = New SqlClient.SqlDataAdapter(DirectCast(command, SqlClient.SqlCommand))
        Case DatabaseConnection.ConnectionType.OLEDB
          dataAdapter = New OleDb.OleDbDataAdapter(DirectCast(command, OleDb.OleDbCommand))
        Case DatabaseConnection.ConnectionType.ORACLECLIENT
          dataAdapter = New OracleClient.OracleDataAdapter(DirectCast(command, OracleClient.OracleCommand))
        Case DatabaseConnection.ConnectionType.MYSQLCLIENT
          dataAdapter = New MySqlDataAdapter(DirectCast(command, MySqlCommand))
        Case DatabaseConnection.ConnectionType.SQLCECLIENT
          dataAdapter = SqlCEProvider.GetSqlCEDataAdapter(command)
        Case Else
          dataAdapter = Nothing
      End Select

      Return dataAdapter
    End Function

    ' Calls the concrete method of the data adapter type.
    Public Shared Function FillDataAdapter(ByVal da As IDataAdapter _
                         , ByVal ds As DataSet _
                         , ByVal startRecord As Integer _
                         , ByVal batchSize As Integer _
                         , ByVal tableName As String) As Integer

      ' IDataAdapter has no paging Fill, so the concrete adapter is found first. startRecord is
      ' the zero-based first row and batchSize the most rows to add into tableName. The return is
      ' the number of rows added. IsInstanceOfType also accepts subclasses of these adapters.
      If GetType(SqlClient.SqlDataAdapter).IsInstanceOfType(da) Then
        Return DirectCast(da, SqlClient.SqlDataAdapter).Fill(ds, startRecord, batchSize, tableName)
      ElseIf GetType(OleDb.OleDbDataAdapter).IsInstanceOfType(da) Then
        Return DirectCast(da, OleDb.OleDbDataAdapter).Fill(ds, startRecord, batchSize, tableName)
      ElseIf GetType(OracleClient.OracleDataAdapter).IsInstanceOfType(da) Then
        Return DirectCast(da, OracleClient.OracleDataAdapter).Fill(ds, startRecord, batchSize, tableName)
      ElseIf GetType(MySqlDataAdapter).IsInstanceOfType(da) Then
        Return DirectCast(da, MySqlDataAdapter).Fill(ds, startRecord, batchSize, tableName)
      ElseIf SqlCEProvider.IsInstanceOfType(da) Then
        ' SQL Server CE paging is delegated to SqlCEProvider.GetRows with the same arguments.
        Return SqlCEProvider.GetRows(da, ds, startRecord, batchSize, tableName)
      Else
        ' An adapter of any other type fills nothing and reports 0 rows.
        Return 0
      End If
    End Function

    ''' <summary>
    ''' Reads one column of the current row using a typed getter chosen from the column's type name,
    ''' for SqlClient and OleDb readers only. The reader must be the class matching the connection;
    ''' a mismatch fails the CType and surfaces as the wrapped exception below. A DBNull column, an
    ''' Oracle connection or any other connection leaves colValue unassigned, so Nothing is
    ''' returned.
    ''' </summary>
    <Obsolete("This function will be removed from future versions.")> _
        Public Shared Function GetColumnValueFromReader(ByVal reader As IDataReader _
                                         , ByVal col As Integer _
                                         , ByVal dbConnection As IDbConnection) As Object

      Dim colValue As Object

      Try
        Dim sqlDataReader As SqlDataReader
        Dim oledbDataReader As OleDbDataReader
        Dim typename As String
        If GetConnectionType(dbConnection) = DatabaseConnection.ConnectionType.SQLCLIENT Then
          ' Reads SQL Server data types into CLR data types.
          ' GetDateTime(), GetBoolean(), GetInt32(), etc...
          sqlDataReader = CType(reader, SqlDataReader)

          ' The type name is read before the null check, so even a DBNull column must have a type
          ' name the reader can report.
          typename = sqlDataReader.GetDataTypeName(col)

          If Not sqlDataReader.IsDBNull(col) Then
            ' The server's type name is upper-cased and compared with upper-cased SqlDbType member
            ' names. For example, SQL Server reports "int", which becomes "INT" and equals
            ' SqlDbType.Int.ToString upper-cased, so GetInt32 is used. "NUMERIC" and "SQL_VARIANT"
            ' are listed literally because no SqlDbType member is spelled that way.
            Select Case typename.ToUpper(Globalization.CultureInfo.InvariantCulture)
              Case SqlDbType.Binary.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture)
                ' Binary, Image, Timestamp and VarBinary all come back as byte arrays through
                ' GetSqlBinary().Value.
                colValue = sqlDataReader.GetSqlBinary(col).Value
                Exit Select
              Case SqlDbType.BigInt.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture)
                colValue = sqlDataReader.GetInt64(col)
                Exit Select
              Case SqlDbType.Bit.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture)
                colValue = sqlDataReader.GetBoolean(col)
                Exit Select
              Case SqlDbType.DateTime.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture)
                colValue = sqlDataReader.GetDateTime(col)
                Exit Select
              Case SqlDbType.Decimal.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "NUMERIC"
                colValue = sqlDataReader.GetDecimal(col)
                Exit Select
              Case SqlDbType.Float.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture)
                colValue = sqlDataReader.GetDouble(col)
                Exit Select
              Case SqlDbType.Image.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture)
                colValue = sqlDataReader.GetSqlBinary(col).Value
                Exit Select
              Case SqlDbType.Int.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture)
                colValue = sqlDataReader.GetInt32(col)
                Exit Select
              Case SqlDbType.Money.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture)
                colValue = sqlDataReader.GetDecimal(col)
                Exit Select
              Case SqlDbType.Real.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture)
                colValue = sqlDataReader.GetFloat(col)
                Exit Select
              Case SqlDbType.SmallDateTime.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture)
                colValue = sqlDataReader.GetDateTime(col)
                Exit Select
              Case SqlDbType.SmallInt.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture)
                colValue = sqlDataReader.GetInt16(col)
                Exit Select
              Case SqlDbType.SmallMoney.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture)
                colValue = sqlDataReader.GetDecimal(col)
                Exit Select
              Case SqlDbType.Timestamp.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture)
                colValue = sqlDataReader.GetSqlBinary(col).Value
                Exit Select
              Case SqlDbType.TinyInt.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture)
                colValue = sqlDataReader.GetByte(col)
                Exit Select
              Case SqlDbType.UniqueIdentifier.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture)
                Dim guidValue As Guid
                guidValue = sqlDataReader.GetGuid(col)
                ' Unlike GetParameterValue, which produces Guid values, a uniqueidentifier column
                ' is returned as its string form.
                colValue = guidValue.ToString()
                Exit Select
              Case SqlDbType.VarBinary.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture)
                colValue = sqlDataReader.GetSqlBinary(col).Value
                Exit Select
              Case SqlDbType.Variant.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "SQL_VARIANT"
                colValue = sqlDataReader.GetValue(col)
                Exit Select
              Case SqlDbType.Char.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , SqlDbType.VarChar.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , SqlDbType.Text.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , SqlDbType.NChar.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , SqlDbType.NVarChar.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , SqlDbType.NText.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture)
                colValue = sqlDataReader.GetString(col)
                Exit Select
              ' Any type name not listed, such as "xml", throws. The outer Catch then wraps that
              ' exception.
              Case Else
                ' Pop error message since I'd like to see what other types we have to support
                ' in this method.
                Dim msg As String
                msg = "SqlProvider.GetColumnValueFromReader().  Unsupported SQL Server column type: {0}."
                msg = String.Format(msg, typename)
                Throw New Exception(msg)
            End Select
          End If

        ElseIf GetConnectionType(dbConnection) = DatabaseConnection.ConnectionType.OLEDB Then
          ' Reads OleDb data types into CLR data types.
          ' GetDateTime(), GetBoolean(), GetInt32(), etc...
          oledbDataReader = CType(reader, OleDbDataReader)

          ' OleDbDataReader reports OLE DB names such as "DBTYPE_I4". Each case therefore lists
          ' both the upper-cased OleDbType member name and the DBTYPE_ spelling.
          typename = oledbDataReader.GetDataTypeName(col)

          If Not oledbDataReader.IsDBNull(col) Then
            Select Case typename.ToUpper(Globalization.CultureInfo.InvariantCulture)
              Case OleDbType.BigInt.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_I8"
                colValue = oledbDataReader.GetInt64(col)
                Exit Select
              Case OleDbType.Binary.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_BYTES"
                colValue = oledbDataReader.GetValue(col)
                Exit Select
              Case OleDbType.Boolean.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_BOOL"
                colValue = oledbDataReader.GetBoolean(col)
                Exit Select
              Case OleDbType.Currency.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_CY"
                colValue = oledbDataReader.GetDecimal(col)
                Exit Select
              Case OleDbType.Date.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_DATE" _
                  , "DBTYPE_DBTIMESTAMP"
                colValue = oledbDataReader.GetDateTime(col)
                Exit Select
              Case OleDbType.Decimal.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_DECIMAL"
                colValue = oledbDataReader.GetDecimal(col)
                Exit Select
              Case OleDbType.Double.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_R8"
                colValue = oledbDataReader.GetDouble(col)
                Exit Select
              Case OleDbType.Guid.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_GUID"
                Dim guidValue As Guid
                guidValue = oledbDataReader.GetGuid(col)
                colValue = guidValue.ToString()
                Exit Select
              Case OleDbType.Integer.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_I4"
                colValue = oledbDataReader.GetInt32(col)
                Exit Select
              Case OleDbType.LongVarBinary.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture)
                colValue = oledbDataReader.GetValue(col)
                Exit Select
              Case OleDbType.Numeric.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_NUMERIC"
                colValue = oledbDataReader.GetDecimal(col)
                Exit Select
              Case OleDbType.Single.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_R4"
                colValue = oledbDataReader.GetFloat(col)
                Exit Select
              Case OleDbType.SmallInt.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_I2"
                colValue = oledbDataReader.GetInt16(col)
                Exit Select
              Case OleDbType.TinyInt.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_I1"
                colValue = oledbDataReader.GetByte(col)
                Exit Select
              Case OleDbType.UnsignedBigInt.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_UI8"
                ' The unsigned types other than UnsignedTinyInt use GetValue, so the result is
                ' whatever object the provider boxes for them.
                colValue = oledbDataReader.GetValue(col)
                Exit Select
              Case OleDbType.UnsignedInt.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_UI4"
                colValue = oledbDataReader.GetValue(col)
                Exit Select
              Case OleDbType.UnsignedSmallInt.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_UI2"
                colValue = oledbDataReader.GetValue(col)
                Exit Select
              Case OleDbType.UnsignedTinyInt.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_UI1"
                colValue = oledbDataReader.GetByte(col)
                Exit Select
              Case OleDbType.VarBinary.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture)
                colValue = oledbDataReader.GetValue(col)
                Exit Select
              Case OleDbType.Variant.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_VARIANT"
                colValue = oledbDataReader.GetValue(col)
                Exit Select
              Case OleDbType.VarNumeric.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture)
                colValue = oledbDataReader.GetDecimal(col)
                Exit Select
              Case OleDbType.Char.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_CHAR" _
                  , "DBTYPE_STR" _
                  , OleDbType.VarChar.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_VARCHAR" _
                  , OleDbType.LongVarChar.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_LONGVARCHAR" _
                  , OleDbType.WChar.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_WCHAR" _
                  , "DBTYPE_WSTR" _
                  , OleDbType.VarWChar.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_WVARCHAR" _
                  , OleDbType.LongVarWChar.ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) _
                  , "DBTYPE_WLONGVARCHAR"

                Try
                  colValue = oledbDataReader.GetString(col)
                Catch
                  ' When the size of a long text field is larger than the user-defined
                  ' column width, GetString returns an error, "Either the format 
                  ' of the column is incorrect, or the column contains more than 255 characters."
                  '
                  ' This catch gets rid of the error, but makes the value for the
                  ' column NULL.
                  colValue = Nothing
                End Try
                Exit Select
              Case Else
                ' Pop error message since I'd like to see what other types we have to support
                ' in this method.
                Dim msg As String
                msg = "SqlProvider.GetColumnValueFromReader().  Unsupported OleDB column type: {0}."
                msg = String.Format(msg, typename)
                Throw New Exception(msg)
            End Select
          End If

        ElseIf GetConnectionType(dbConnection) = DatabaseConnection.ConnectionType.ORACLECLIENT Then

        End If

      Catch ex As Exception
        ' Every failure in either branch, including the unsupported-type exceptions thrown above
        ' and failed reader casts, is re-thrown as a plain Exception with a fixed message and the
        ' original as InnerException.
        Dim msg As String
        msg = "Error in SqlProvider.GetColumnValueFromReader()"
        Throw New Exception(msg, ex)
      End Try

      ' This is Nothing for DBNull columns, Oracle and unrecognised connections, and for long
      ' OleDb text whose GetString failed.
      Return colValue

    End Function

  End Class

End Namespace
