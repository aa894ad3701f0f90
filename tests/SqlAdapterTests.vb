Imports BaseClasses.Configuration
Imports BaseClasses.Data
Imports BaseClasses.Data.SqlProvider

' The SQL adapters, the connections and stored procedures. The MySQL tests run on the
' MariaDB of site/db.sql through the connection named in App.config (as in site/Web.config); they
' run in the hosted test application (HostedTestApplication), since under Mono the connection strings of
' App.config are out of sight once System.Web has been used in this domain.
Public Class SqlAdapterTests

    ''' <summary>
    ''' Names the App.config connection used by the adapters, stored procedures and connection
    ''' lookups below.
    ''' </summary>
    Private Const ConnectionName As String = "DatabaseBackEnd"

    ' The Products table of site/db.sql: on MariaDB the example application's table class (a
    ' filter that clones itself finds the table again through that class); elsewhere the same
    ' columns declared the way a generated table class declares them.
    Private Shared Function MySqlProducts() As TableDefinition
        ' The application's own table class, so filters that clone themselves can find the table
        ' again through it.
        Return BackEndExample.Business.ProductsTable.Instance.TableDefinition
    End Function

    ''' <summary>
    ''' Builds the Products definition by hand, with no database, for the SQL-text tests and the
    ''' argument checks.
    ''' </summary>
    Private Shared Function Products(ByVal adapterType As AdapterMetaData.SQLAdapterType) As TableDefinition
        Dim t As New TableDefinition()
        t.TableType = TableDefinition.TableTypes.Generic
        t.Name = "Products"
        t.TableCodeName = "Products"
        t.TableAliasName = "Products_"
        t.ConnectionName = ConnectionName
        ' Column indexes 0 to 3 must follow the order of Columns, since AllColumns and Drinks pick
        ' columns by position.
        Dim id As New NumberColumn(0, "ProductID", "ProductID", t, "10.0", "", "ProductID")
        id.DbDataType = "int"
        ' An identity, read-only key is left out of the INSERT column list, as the SQL Server
        ' insert test shows.
        id.IsIdentity = True
        id.IsValuesReadOnly = True
        Dim name As New StringColumn(1, "ProductName", "ProductName", t, 80, "", Nothing, "ProductName")
        name.DbDataType = "varchar"
        Dim category As New StringColumn(2, "Category", "Category", t, 40, "", Nothing, "Category")
        category.DbDataType = "varchar"
        Dim price As New NumberColumn(3, "UnitPrice", "UnitPrice", t, "10.2", "", "UnitPrice")
        price.DbDataType = "decimal"
        t.Columns = New BaseColumn() {id, name, category, price}
        Dim pk As New PrimaryKey("PK_Products", t)
        pk.AddColumn(id)
        t.PrimaryKey = pk
        ' The default sort on ProductID gives paging its ORDER BY; the unsorted test clears both
        ' it and the primary key.
        Dim sort As New OrderBy(False, False)
        sort.AddColumn(id, OrderByItem.OrderDir.Asc)
        t.DefaultSort = sort
        ' The adapter type chooses which SQL dialect the definition is written for.
        t.AdapterMetaData = New AdapterMetaData() With {.AdapterType = adapterType}
        Return t
    End Function

    ' ProductID, ProductName, Category and UnitPrice.
    Private Shared Function AllColumns(ByVal t As TableDefinition) As SqlBuilderColumnSelection
        ' Takes the first four columns by position, so it relies on the column order above.
        Dim s As New SqlBuilderColumnSelection(False, False)
        For i As Integer = 0 To 3
            s.AddColumn(t.ColumnList(i))
        Next
        Return s
    End Function

    ' No test adds rows in Drinks.
    Private Shared Function Drinks(ByVal t As TableDefinition) As BaseFilter
        ' Category = 'Drinks'; the CSV and stored-procedure tests both expect two rows there.
        Return New ColumnValueFilter(t.ColumnList(2), "Drinks", BaseFilter.ComparisonOperator.EqualsTo, False)
    End Function

    Private Shared Function InTransaction(Of T)(ByVal work As Func(Of T)) As T
        ' Work runs in a transaction that is always rolled back and returned in Finally, so tests
        ' leave the shared database as they found it even when the work throws.
        Dim tran As SqlTransaction = SqlTransaction.GetOrCreateTransaction()
        Try
            Return work()
        Finally
            tran.RollBack()
            SqlTransaction.ReturnTransaction(tran, True)
        End Try
    End Function

    <Fact>
    Public Sub MySqlAdapterReportsARefusedInsertWithTheServerMessage()
        If RunHosted(Me, NameOf(MySqlAdapterReportsARefusedInsertWithTheServerMessage)) Then Return
        Dim t As TableDefinition = MySqlProducts
        Dim adapter As New DynamicMySqlAdapter(ConnectionName)
        ' Only slot 4 is given a value; the server refuses the null ProductName, and the adapter's
        ' exception keeps the server message after its own prefix.
        Dim values As New RecordValue(7)
        values.ColumnValues(4) = New ColumnValue(True)
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() InTransaction(Function() adapter.InsertRecord(t, values, New Boolean() {False, True, False, False, True, False, False})))
        Assert.StartsWith("Unable to create record. ", ex.Message)
        Assert.Contains("'ProductName' cannot be null", ex.Message)
    End Sub

    <Fact>
    Public Sub MySqlAdapterExportsTheFilteredRowsAsCsv()
        If RunHosted(Me, NameOf(MySqlAdapterExportsTheFilteredRowsAsCsv)) Then Return
        Dim t As TableDefinition = MySqlProducts
        Dim adapter As New DynamicMySqlAdapter(ConnectionName)
        Dim total As Integer = 0
        Dim csv As String = InTransaction(Function() adapter.ExportRecordData(t, AllColumns(t), AllColumns(t), Nothing, Nothing, Drinks(t), Nothing, Nothing, 0, BaseTable.MAX_BATCH_SIZE, total, "CSV"))
        ' The separator comes from the culture's list separator, so the expected line is built the
        ' same way instead of assuming a comma.
        Dim sep As String = Threading.Thread.CurrentThread.CurrentCulture.TextInfo.ListSeparator
        ' Two lines for the two Drinks rows and no header line; text values are quoted and numbers
        ' are not.
        Dim lines As String() = csv.Split(New String() {ControlChars.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, lines.Length)
        Assert.Equal("1" & sep & """Green tea""" & sep & """Drinks""" & sep & "4.50", lines(0))
    End Sub

    <Fact>
    Public Sub ExportAndDeleteRefuseSortingAndPaging()
        ' No RunHosted here: both calls must throw before any connection is used.
        Dim t As TableDefinition = Products(AdapterMetaData.SQLAdapterType.MySQL)
        Dim adapter As New DynamicMySqlAdapter(ConnectionName)
        Dim sort As New OrderBy(False, False)
        sort.AddColumn(t.ColumnList(0), OrderByItem.OrderDir.Asc)
        Dim total As Integer = 0
        ' Export refuses a sort with ArgumentException; delete refuses paging arguments with
        ' InvalidOperationException.
        Assert.Throws(Of ArgumentException)(Sub() adapter.ExportRecordData(t, AllColumns(t), AllColumns(t), Nothing, Nothing, Nothing, Nothing, sort, 0, BaseTable.MAX_BATCH_SIZE, total, "CSV"))
        Assert.Throws(Of InvalidOperationException)(Sub() adapter.DeleteRecords(t, Nothing, Nothing, 10, 5, total))
    End Sub

    <Fact>
    Public Sub StoredProcedureReturnsRowsAndOutputParameterOnMariaDb()
        If RunHosted(Me, NameOf(StoredProcedureReturnsRowsAndOutputParameterOnMariaDb)) Then Return
        Dim sp As New StoredProcedure(ConnectionName, "pProductsByCategory", New StoredProcedureParameter() {
            New StoredProcedureParameter("p_category", "Drinks", MySql.Data.MySqlClient.MySqlDbType.VarChar, ParameterDirection.Input, True),
            New StoredProcedureParameter("p_count", Nothing, MySql.Data.MySqlClient.MySqlDbType.Int32, ParameterDirection.Output, True)})
        ' ErrorMessage becomes the assertion message, so a failure shows the server's reason.
        Assert.True(sp.RunQuery(), sp.ErrorMessage)
        Assert.Equal(2, sp.DataSet.Tables(0).Rows.Count)
        ' The output parameter holds the same count as the rows returned for Drinks.
        Assert.Equal(2, CInt(CType(sp.OutputParameters(0), IDataParameter).Value))
    End Sub

    <Fact>
    Public Sub StoredProcedureReportsAnUnknownProcedureAsAnError()
        If RunHosted(Me, NameOf(StoredProcedureReportsAnUnknownProcedureAsAnError)) Then Return
        Dim sp As New StoredProcedure(ConnectionName, "pNoSuchProcedure")
        ' An unknown procedure is reported through a False result and ErrorMessage rather than by
        ' throwing.
        Assert.False(sp.RunNonQuery())
        Assert.False(String.IsNullOrEmpty(sp.ErrorMessage))
    End Sub

    ' Exposes the SQL the SQL Server adapter builds, without a server.
    Private Class SqlServerText
        Inherits DynamicSQLServerAdapter
        ''' <summary>
        ''' Opens up the adapter's query builder to the tests; startIndex is the number of rows to
        ''' skip and pageSize the rows to return.
        ''' </summary>
        Public Function PageQuery(ByVal t As TableDefinition, ByVal filter As BaseFilter, ByVal startIndex As Integer, ByVal pageSize As Integer) As String
            Return GetRecordValuesQuery(t, AllColumns(t), AllColumns(t), New SqlBuilderColumnSelection(False, False), Nothing, filter, Nothing, Nothing, startIndex, pageSize)
        End Function
        Public Function InsertCommand(ByVal t As TableDefinition) As String
            ' The connection is only handed to the builder, which fills the command text without a
            ' server.
            Dim connection As New System.Data.SqlClient.SqlConnection("Server=x")
            Dim command As IDbCommand = SqlProvider.GetCommand(Nothing, connection)
            EncodeInsert(command, connection, t, New RecordValue(4), New Boolean() {False, True, False, False})
            Return command.CommandText
        End Function
    End Class

    Private Class AccessText
        Inherits DynamicAccessAdapter
        Public Function PageQuery(ByVal t As TableDefinition, ByVal startIndex As Integer, ByVal pageSize As Integer) As String
            Return GetRecordValuesQuery(t, AllColumns(t), AllColumns(t), New SqlBuilderColumnSelection(False, False), Nothing, Nothing, Nothing, Nothing, startIndex, pageSize)
        End Function
    End Class

    Private Class OracleText
        Inherits Oracle9DynamicSQLAdapter
        Public Function PageQuery(ByVal startIndex As Integer, ByVal count As Integer) As String
            ' The pieces are passed already quoted and aliased, as the Oracle builder joins them
            ' without quoting them again.
            Return GeneratePagingQuery("""P"".""COL_1""", """P"".""ProductID"" ""COL_1""", False, """Products"" ""P""", """P"".""Category"" = 'Dairy'", """P"".""COL_1"" ASC", """P""", startIndex, count)
        End Function
    End Class

    <Fact>
    Public Sub SqlServerPagesAFilteredSelectWithRowNumber()
        Dim t As TableDefinition = Products(AdapterMetaData.SQLAdapterType.SQLServer)
        ' Start 20 and page size 10 select rows 21 to 30, hence "> 20 AND <= 30"; the outer ORDER
        ' BY keeps that order, and the sort uses the alias COL_1 that the select gives ProductID.
        Dim sql As String = New SqlServerText().PageQuery(t, Drinks(t), 20, 10)
        Assert.Contains("ROW_NUMBER() OVER (ORDER BY [Products_].[COL_1] Asc) AS [IS_ROWNUM_COL]", sql)
        Assert.Contains("WHERE [IS_ROWNUM_COL] > 20 AND [IS_ROWNUM_COL] <= 30 ORDER BY [IS_ROWNUM_COL]", sql)
        Assert.Contains("[Products_].[Category] = 'Drinks'", sql)
    End Sub

    <Fact>
    Public Sub SqlServerPagesAnUnsortedSelectWithAWellFormedRowNumber()
        Dim t As TableDefinition = Products(AdapterMetaData.SQLAdapterType.SQLServer)
        t.PrimaryKey = Nothing
        t.DefaultSort = Nothing
        ' With no key and no sort there is nothing to order by, so ORDER BY (SELECT NULL) keeps
        ' the ROW_NUMBER clause valid.
        Assert.Contains("ROW_NUMBER() OVER (ORDER BY (SELECT NULL)) AS [IS_ROWNUM_COL]", New SqlServerText().PageQuery(t, Nothing, 0, 10))
    End Sub

    <Fact>
    Public Sub SqlServerInsertSelectsTheNewIdentityInTheSameBatch()
        Dim sql As String = New SqlServerText().InsertCommand(Products(AdapterMetaData.SQLAdapterType.SQLServer))
        Assert.StartsWith("INSERT INTO [Products] ([ProductName],[Category],[UnitPrice])", sql)
        ' SCOPE_IDENTITY in the same batch returns the identity of this insert.
        Assert.EndsWith("; SELECT SCOPE_IDENTITY()", sql)
    End Sub

    <Fact>
    Public Sub AccessPagesWithTopFromTheFirstRow()
        ' Access has neither ROW_NUMBER nor OFFSET, so the query takes TOP 20 + 10 = 30 rows from
        ' the first row.
        Dim sql As String = New AccessText().PageQuery(Products(AdapterMetaData.SQLAdapterType.Access), 20, 10)
        Assert.StartsWith("SELECT TOP 30 [Products_].[COL_1], [Products_].[COL_2]", sql)
        Assert.EndsWith("ORDER BY [Products_].[COL_1] Asc", sql)
        Assert.DoesNotContain("ROW_NUMBER", sql)
        Assert.DoesNotContain("OFFSET", sql)
    End Sub

    <Fact>
    Public Sub OraclePagesWithRownumOverTheSortedSelect()
        ' Start 21 and count 10 give ">= 21 AND < 31", a 1-based start; the filter and sort stay
        ' in the inner select so ROWNUM numbers the sorted rows.
        Dim sql As String = New OracleText().PageQuery(21, 10)
        Assert.Contains("ROWNUM ""ISD_UK_ROW_NUMBER""", sql)
        Assert.Contains("WHERE ""ISD_UK_ROW_NUMBER"" >= 21 AND ""ISD_UK_ROW_NUMBER"" < 31 ORDER BY ""ISD_UK_ROW_NUMBER""", sql)
        Assert.Contains("WHERE ""P"".""Category"" = 'Dairy' ORDER BY ""P"".""COL_1"" ASC", sql)
    End Sub

    <Fact>
    Public Sub ParseReadsTheSiteConnectionStringAsMySql()
        Dim c As DatabaseConnection = DatabaseConnection.Parse(ConnectionName, "Server=127.0.0.1;Port=3306;Database=backend;Uid=backend;Pwd=backend", "MySql.Data.MySqlClient")
        Assert.Equal(DatabaseConnection.ServerType.MYSQL, c.TypeOfServer)
        Assert.Equal(DatabaseConnection.ConnectionType.MYSQLCLIENT, c.TypeOfConnection)
        Assert.Equal("backend", c.DatabaseName)
        Assert.Equal("backend", c.UserName)
        ' ToConnectionString writes Uid back as User Id and keeps the other elements.
        Assert.Equal("Server=127.0.0.1;Port=3306;Database=backend;User Id=backend;Pwd=backend", c.ToConnectionString())
        ' Only the first '=' splits key from value, so the password "a=b" survives.
        Assert.Equal("a=b", DatabaseConnection.Parse(ConnectionName, "Server=127.0.0.1;Uid=backend;Pwd=a=b", "MySql.Data.MySqlClient").Password)
        Assert.Equal(AdapterMetaData.SQLAdapterType.MySQL, AdapterMetaData.ToAdapterType(c.TypeOfServer))
    End Sub

    <Fact>
    Public Sub ParseGuessesTheServerFromTheElementsWithoutAProvider()
        ' Without a provider name the server type is guessed from the elements: Trusted_Connection
        ' means SQL Server, User Id with Data Source Oracle, and an .sdf file SQL Server CE.
        Assert.Equal(DatabaseConnection.ServerType.MS_SQL_SERVER, DatabaseConnection.Parse("a", "Server=x;Database=d;Trusted_Connection=yes").TypeOfServer)
        Assert.Equal(DatabaseConnection.ServerType.ORACLE, DatabaseConnection.Parse("b", "Data Source=orcl;User Id=u").TypeOfServer)
        Assert.Equal(DatabaseConnection.ServerType.MS_SQL_SERVER_CE, DatabaseConnection.Parse("c", "Data Source=app.sdf").TypeOfServer)
        Assert.Equal(AdapterMetaData.SQLAdapterType.SQLServer, AdapterMetaData.ToAdapterType(DatabaseConnection.ServerType.MICROSOFTSQLSERVER2008))
        ' A Nothing connection string gives Nothing rather than throwing.
        Assert.Null(DatabaseConnection.Parse("d", Nothing))
    End Sub

    <Fact>
    Public Sub SqlProviderMakesTheConnectionOfEachClient()
        If RunHosted(Me, NameOf(SqlProviderMakesTheConnectionOfEachClient)) Then Return
        Assert.IsType(Of MySql.Data.MySqlClient.MySqlConnection)(SqlProvider.GetConnection(DatabaseConnection.ConnectionType.MYSQLCLIENT, "Server=127.0.0.1"))
        Assert.IsType(Of System.Data.SqlClient.SqlConnection)(SqlProvider.GetConnection(DatabaseConnection.ConnectionType.SQLCLIENT, "Server=x"))
        Dim cn As IDbConnection = SqlProvider.GetConnectionByName(ConnectionName)
        Assert.Equal(DatabaseConnection.ConnectionType.MYSQLCLIENT, SqlProvider.GetConnectionType(cn))
        ' An unknown connection name gives an empty string, not Nothing or an exception.
        Assert.Equal("", SqlProvider.GetConnectionString("NoSuchConnection"))
    End Sub
End Class
