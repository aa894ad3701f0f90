Imports BaseClasses
Imports BaseClasses.Data
Imports BaseClasses.Data.SqlProvider
Imports BaseClasses.Utils
Imports System.Linq

' The data core. The Products table of site/db.sql, as a generated application declares
' it: an XML table definition read by XmlTableDefinition, a PrimaryKeyTable with a
' DynamicMySqlAdapter on the connection named in App.config, and its PrimaryKeyRecord class.
Public Class DataCoreProductsTable
    Inherits PrimaryKeyTable

    ''' <summary>
    ''' Five columns numbered 0 to 4, with ProductID as the identity primary key and Checksum as the
    ''' concurrency method; XmlDefinitionsGiveKeysAndConcurrency expects that method to give this
    ''' table a CheckSum, while the reviews table, whose ConcurrencyMethod is empty, gets none.
    ''' </summary>
    Private Const Definition As String =
        "<XMLDefinition Type=""Generic""><Owner/><TableName>Products</TableName><TableCodeName>Products</TableCodeName>" &
        "<TableAliasName>Products_</TableAliasName><ConnectionName>DatabaseBackEnd</ConnectionName><AppShortName>App</AppShortName>" &
        "<canCreateRecords>Y</canCreateRecords><canEditRecords>Y</canEditRecords><canDeleteRecords>Y</canDeleteRecords><canViewRecords>Y</canViewRecords>" &
        "<ConcurrencyMethod>Checksum</ConcurrencyMethod><ColumnDefinition>" &
        "<Column ColumnNum=""0""><columnName>ProductID</columnName><columnUIName>Product</columnUIName><columnType>Number</columnType><columnDBType>int</columnDBType><columnLengthSet>10.0</columnLengthSet><columnPK>Y</columnPK><columnIdentity>Y</columnIdentity><columnReadOnly>Y</columnReadOnly></Column>" &
        "<Column ColumnNum=""1""><columnName>ProductName</columnName><columnUIName>Name</columnUIName><columnType>String</columnType><columnDBType>varchar</columnDBType><columnLengthSet>80</columnLengthSet><columnRequired>Y</columnRequired></Column>" &
        "<Column ColumnNum=""2""><columnName>Category</columnName><columnUIName>Category</columnUIName><columnType>String</columnType><columnDBType>varchar</columnDBType><columnLengthSet>40</columnLengthSet></Column>" &
        "<Column ColumnNum=""3""><columnName>UnitPrice</columnName><columnUIName>Price</columnUIName><columnType>Currency</columnType><columnDBType>decimal</columnDBType><columnLengthSet>10.2</columnLengthSet></Column>" &
        "<Column ColumnNum=""4""><columnName>ContactEmail</columnName><columnUIName>Email</columnUIName><columnType>Email</columnType><columnDBType>varchar</columnDBType><columnLengthSet>120</columnLengthSet></Column>" &
        "</ColumnDefinition></XMLDefinition>"

    ''' <summary>
    ''' The one shared table object that records, filters and the reviews table's foreign key all
    ''' point at; the tests compare definitions and columns against it by reference.
    ''' </summary>
    Public Shared ReadOnly Instance As DataCoreProductsTable

    ''' <summary>
    ''' Creating Instance in a shared constructor ties it to the first use of the class; a
    ''' DataCoreProductsRecord reads Instance in its constructor, so building a record triggers it.
    ''' </summary>
    Shared Sub New()
        Instance = New DataCoreProductsTable()
    End Sub

    ''' <summary>
    ''' The order follows what each step reads: the connection name comes from the parsed XML, the
    ''' adapter is built on that name, and AdapterMetaData can only be copied from the adapter once
    ''' it exists.
    ''' </summary>
    Protected Sub New()
        MyBase.New()
        Dim def As New XmlTableDefinition(Definition)
        Me.TableDefinition = New TableDefinition()
        Me.TableDefinition.TableClassName = GetType(DataCoreProductsTable).AssemblyQualifiedName
        def.InitializeTableDefinition(Me.TableDefinition)
        Me.ConnectionName = def.GetConnectionName()
        Me.RecordClassName = GetType(DataCoreProductsRecord).AssemblyQualifiedName
        Me.DataAdapter = New DynamicMySqlAdapter(Me.ConnectionName)
        Me.TableDefinition.AdapterMetaData = Me.DataAdapter.AdapterMetaData
    End Sub

    ''' <summary>
    ''' Looks a column up with GetByAnyName, so tests can name columns as the definition does
    ''' (ProductName, Category); every filter and sort helper in DataCoreTests goes through it.
    ''' </summary>
    Public Function Column(ByVal name As String) As BaseColumn
        Return Me.TableDefinition.ColumnList.GetByAnyName(name)
    End Function
End Class

''' <summary>
''' The record type that RecordClassName names; its constructor binds each new record to the shared
''' table, so a test can insert a row with New and Save.
''' </summary>
Public Class DataCoreProductsRecord
    Inherits PrimaryKeyRecord

    Public Sub New()
        MyBase.New(DataCoreProductsTable.Instance)
    End Sub
End Class

' The ProductReviews table of site/db.sql, with a foreign key to the Products table class (named
' by its class, as a generated definition names it).
Public Class DataCoreReviewsTable
    Inherits PrimaryKeyTable

    ''' <summary>
    ''' Shared ReadOnly rather than Const because it concatenates
    ''' GetType(...).AssemblyQualifiedName, which is not a constant expression. ProductID carries
    ''' the foreign key FK_Reviews_Products to the Products table class's ProductID, with
    ''' ProductName as its display column.
    ''' </summary>
    Private Shared ReadOnly Definition As String =
        "<XMLDefinition Type=""Generic""><Owner/><TableName>ProductReviews</TableName><TableCodeName>ProductReviews</TableCodeName>" &
        "<TableAliasName>ProductReviews_</TableAliasName><ConnectionName>DatabaseBackEnd</ConnectionName><AppShortName>App</AppShortName>" &
        "<canCreateRecords>Y</canCreateRecords><canEditRecords>Y</canEditRecords><canDeleteRecords>Y</canDeleteRecords><canViewRecords>Y</canViewRecords>" &
        "<ConcurrencyMethod/><ColumnDefinition>" &
        "<Column ColumnNum=""0""><columnName>ReviewID</columnName><columnUIName>Review</columnUIName><columnType>Number</columnType><columnDBType>int</columnDBType><columnLengthSet>10.0</columnLengthSet><columnPK>Y</columnPK><columnIdentity>Y</columnIdentity><columnReadOnly>Y</columnReadOnly></Column>" &
        "<Column ColumnNum=""1""><columnName>ProductID</columnName><columnUIName>Product</columnUIName><columnType>Number</columnType><columnDBType>int</columnDBType><columnLengthSet>10.0</columnLengthSet><columnRequired>Y</columnRequired>" &
        "<columnFKName>FK_Reviews_Products</columnFKName><columnFKTable>" & GetType(DataCoreProductsTable).AssemblyQualifiedName & "</columnFKTable><columnFKColumn>ProductID</columnFKColumn><columnFKColumnDisplay>ProductName</columnFKColumnDisplay><applyDFKA>Y</applyDFKA></Column>" &
        "<Column ColumnNum=""2""><columnName>UserID</columnName><columnUIName>User</columnUIName><columnType>Number</columnType><columnDBType>int</columnDBType><columnLengthSet>10.0</columnLengthSet><columnRequired>Y</columnRequired></Column>" &
        "<Column ColumnNum=""3""><columnName>Rating</columnName><columnUIName>Rating</columnUIName><columnType>Number</columnType><columnDBType>int</columnDBType><columnLengthSet>10.0</columnLengthSet><columnRequired>Y</columnRequired></Column>" &
        "<Column ColumnNum=""4""><columnName>Comment</columnName><columnUIName>Comment</columnUIName><columnType>String</columnType><columnDBType>varchar</columnDBType><columnLengthSet>200</columnLengthSet></Column>" &
        "</ColumnDefinition></XMLDefinition>"

    Public Shared ReadOnly Instance As DataCoreReviewsTable

    ''' <summary>
    ''' Building this table parses a definition that names DataCoreProductsTable; the tests expect
    ''' the foreign key's parent definition to be that class's shared definition, not a new one.
    ''' </summary>
    Shared Sub New()
        Instance = New DataCoreReviewsTable()
    End Sub

    ''' <summary>
    ''' Same steps in the same order as the Products table constructor, on this table's definition
    ''' and record class.
    ''' </summary>
    Protected Sub New()
        MyBase.New()
        Dim def As New XmlTableDefinition(Definition)
        Me.TableDefinition = New TableDefinition()
        Me.TableDefinition.TableClassName = GetType(DataCoreReviewsTable).AssemblyQualifiedName
        def.InitializeTableDefinition(Me.TableDefinition)
        Me.ConnectionName = def.GetConnectionName()
        Me.RecordClassName = GetType(DataCoreReviewsRecord).AssemblyQualifiedName
        Me.DataAdapter = New DynamicMySqlAdapter(Me.ConnectionName)
        Me.TableDefinition.AdapterMetaData = Me.DataAdapter.AdapterMetaData
    End Sub

    Public Function Column(ByVal name As String) As BaseColumn
        Return Me.TableDefinition.ColumnList.GetByAnyName(name)
    End Function
End Class

Public Class DataCoreReviewsRecord
    Inherits PrimaryKeyRecord

    Public Sub New()
        MyBase.New(DataCoreReviewsTable.Instance)
    End Sub
End Class

' The Products table read as a table without a key (as a view is declared).
Public Class DataCoreKeylessProducts
    Inherits KeylessTable

    ''' <summary>
    ''' Declared as a View with only canViewRecords set to Y, and no column is marked as key.
    ''' InStock is stored as tinyint of length 1 but declared Boolean; ReadsAKeylessTable compares
    ''' it with "0".
    ''' </summary>
    Private Const Definition As String =
        "<XMLDefinition Type=""View""><Owner/><TableName>Products</TableName><TableCodeName>Products</TableCodeName>" &
        "<TableAliasName>Products_</TableAliasName><ConnectionName>DatabaseBackEnd</ConnectionName><AppShortName>App</AppShortName>" &
        "<canCreateRecords>N</canCreateRecords><canEditRecords>N</canEditRecords><canDeleteRecords>N</canDeleteRecords><canViewRecords>Y</canViewRecords><ColumnDefinition>" &
        "<Column ColumnNum=""0""><columnName>ProductName</columnName><columnUIName>Name</columnUIName><columnType>String</columnType><columnDBType>varchar</columnDBType><columnLengthSet>80</columnLengthSet></Column>" &
        "<Column ColumnNum=""1""><columnName>InStock</columnName><columnUIName>In stock</columnUIName><columnType>Boolean</columnType><columnDBType>tinyint</columnDBType><columnLengthSet>1</columnLengthSet></Column>" &
        "</ColumnDefinition></XMLDefinition>"

    ''' <summary>
    ''' Built by a field initializer, unlike the other tables, since its constructor reads no other
    ''' table's instance.
    ''' </summary>
    Public Shared ReadOnly Instance As New DataCoreKeylessProducts()

    Protected Sub New()
        MyBase.New()
        Dim def As New XmlTableDefinition(Definition)
        Me.TableDefinition = New TableDefinition()
        Me.TableDefinition.TableClassName = GetType(DataCoreKeylessProducts).AssemblyQualifiedName
        def.InitializeTableDefinition(Me.TableDefinition)
        Me.ConnectionName = def.GetConnectionName()
        Me.RecordClassName = GetType(DataCoreKeylessProduct).AssemblyQualifiedName
        Me.DataAdapter = New DynamicMySqlAdapter(Me.ConnectionName)
        Me.TableDefinition.AdapterMetaData = Me.DataAdapter.AdapterMetaData
    End Sub
End Class

Public Class DataCoreKeylessProduct
    Inherits KeylessRecord

    Public Sub New()
        MyBase.New(DataCoreKeylessProducts.Instance)
    End Sub
End Class

' A virtual table (as a named query is declared) over the ProductReviews table class: each
' column names its inner table class and alias, and the key column holds the key to the inner
' table's primary key.
Public Class DataCoreReviewsView
    Inherits VirtualTable

    ''' <summary>
    ''' Builds one column element of the view. The type picks the database type and length: String
    ''' gives varchar of 200, and any other type gives int of 10.0. Every column names alias
    ''' ProductReviews_ and the reviews table class, and extra is inserted as given. For example,
    ''' Column(2, "Comment", "String", "") gives ColumnNum 2, varchar, length 200.
    ''' </summary>
    Private Shared Function Column(ByVal num As Integer, ByVal name As String, ByVal type As String, ByVal extra As String) As String
        Return "<Column ColumnNum=""" & num & """><columnName>" & name & "</columnName><columnUIName>" & name & "</columnUIName><columnType>" & type & "</columnType>" &
            "<columnDBType>" & If(type = "String", "varchar", "int") & "</columnDBType><columnLengthSet>" & If(type = "String", "200", "10.0") & "</columnLengthSet>" &
            "<columnTableAliasName>ProductReviews_</columnTableAliasName><columnTableClassName>" & GetType(DataCoreReviewsTable).AssemblyQualifiedName & "</columnTableClassName>" & extra & "</Column>"
    End Function

    ''' <summary>
    ''' Only ReviewID gets extra markup: primary key, identity, read-only, and a foreign key
    ''' FK_View_Reviews to the reviews table's ReviewID, which links the view's key to the inner
    ''' row. The other four columns are plain.
    ''' </summary>
    Private Shared ReadOnly Definition As String =
        "<XMLDefinition Type=""Virtual""><Owner/><TableName>ReviewsView</TableName><TableCodeName>ReviewsView</TableCodeName>" &
        "<TableAliasName>ReviewsView_</TableAliasName><ConnectionName>DatabaseBackEnd</ConnectionName><AppShortName>App</AppShortName>" &
        "<canCreateRecords>Y</canCreateRecords><canEditRecords>Y</canEditRecords><canDeleteRecords>Y</canDeleteRecords><canViewRecords>Y</canViewRecords><ColumnDefinition>" &
        Column(0, "ReviewID", "Number", "<columnPK>Y</columnPK><columnIdentity>Y</columnIdentity><columnReadOnly>Y</columnReadOnly><foreignKey><columnFKName>FK_View_Reviews</columnFKName>" &
               "<columnFKTable>" & GetType(DataCoreReviewsTable).AssemblyQualifiedName & "</columnFKTable><columnFKColumn>ReviewID</columnFKColumn></foreignKey>") &
        Column(1, "Rating", "Number", "") &
        Column(2, "Comment", "String", "") &
        Column(3, "ProductID", "Number", "") &
        Column(4, "UserID", "Number", "") &
        "</ColumnDefinition></XMLDefinition>"

    Public Shared ReadOnly Instance As DataCoreReviewsView

    Shared Sub New()
        Instance = New DataCoreReviewsView()
    End Sub

    ''' <summary>
    ''' Beyond the steps of the stored tables, the virtual table gets its FROM clause, the reviews
    ''' table's definition under ProductReviews_, which is the alias that every column names.
    ''' Reading DataCoreReviewsTable.Instance here builds that table first if no code has used it
    ''' yet.
    ''' </summary>
    Protected Sub New()
        MyBase.New()
        Dim def As New XmlTableDefinition(Definition)
        Me.TableDefinition = New TableDefinition()
        Me.TableDefinition.TableClassName = GetType(DataCoreReviewsView).AssemblyQualifiedName
        def.InitializeTableDefinition(Me.TableDefinition)
        Me.TableDefinition.VirtualFromClauseTable = DataCoreReviewsTable.Instance.TableDefinition
        Me.TableDefinition.VirtualFromClauseTableAlias = "ProductReviews_"
        Me.ConnectionName = def.GetConnectionName()
        Me.RecordClassName = GetType(DataCoreReviewsViewRecord).AssemblyQualifiedName
        Me.DataAdapter = New DynamicMySqlAdapter(Me.ConnectionName)
        Me.TableDefinition.AdapterMetaData = Me.DataAdapter.AdapterMetaData
    End Sub

    Public Function Column(ByVal name As String) As BaseColumn
        Return Me.TableDefinition.ColumnList.GetByAnyName(name)
    End Function
End Class

Public Class DataCoreReviewsViewRecord
    Inherits VirtualRecord

    Public Sub New()
        MyBase.New(DataCoreReviewsView.Instance)
    End Sub
End Class

''' <summary>
''' Tests of reading, filtering, paging, writing and transactions against the rows that site/db.sql
''' loads, through the DatabaseBackEnd MySQL connection. Each database call runs inside
''' InTransaction or RolledBack.
''' </summary>
Public Class DataCoreTests

    ''' <summary>
    ''' Stays Nothing when the assembly's config file is absent. RolledBack checks for that;
    ''' InTransaction uses it without a check.
    ''' </summary>
    Friend Shared ReadOnly Connection As BaseClasses.Configuration.DatabaseConnection

    ' Under Mono, the first use of System.Web in the test run (here HtmlDecode while the table
    ' definition is read) swaps the configuration for the web one, which in the test host has none
    ' of App.config's connection strings; the connection is therefore read from the test
    ' assembly's own config file and handed to each transaction.
    ' A hosted application (HostedTestApplication) has no such file and reads its Web.config.
    Shared Sub New()
        ' A .NET test assembly's App.config is copied next to it as the assembly path plus
        ' ".config"; if that file is missing, Connection is left Nothing.
        Dim file As String = GetType(DataCoreTests).Assembly.Location & ".config"
        If Not System.IO.File.Exists(file) Then Return
        Dim doc As New System.Xml.XmlDocument()
        doc.Load(file)
        ' Needs an add element named DatabaseBackEnd. Without one, add is Nothing, GetAttribute
        ' throws, and the type initializer of DataCoreTests fails for every test in it.
        Dim add As System.Xml.XmlElement = CType(doc.SelectSingleNode("/configuration/connectionStrings/add[@name='DatabaseBackEnd']"), System.Xml.XmlElement)
        Connection = BaseClasses.Configuration.DatabaseConnection.Parse(add.GetAttribute("name"), add.GetAttribute("connectionString"), add.GetAttribute("providerName"))
    End Sub

    Private Shared Function T() As DataCoreProductsTable
        Return DataCoreProductsTable.Instance
    End Function

    ''' <summary>
    ''' Builds the equality filter Category = value on the Products table.
    ''' </summary>
    Private Shared Function Category(ByVal value As String) As BaseFilter
        Return New ColumnValueFilter(T.Column("Category"), value, BaseFilter.ComparisonOperator.EqualsTo, False)
    End Function

    ''' <summary>
    ''' A sort on ProductName alone, in the given direction.
    ''' </summary>
    Private Shared Function ByName(ByVal direction As SqlBuilderSortDirection.OrderDir) As SqlBuilderSortOrder
        Dim order As New SqlBuilderSortOrder(False, False)
        order.AddColumn(T.Column("ProductName"), direction)
        Return order
    End Function

    ''' <summary>
    ''' Joins the ProductName of each record with commas, so one string assertion checks both which
    ''' names a page holds and their order; an empty list gives "".
    ''' </summary>
    Private Shared Function Names(ByVal records As ArrayList) As String
        Dim list As New List(Of String)
        For Each r As IRecord In records
            list.Add(r.GetString(T.Column("ProductName")))
        Next
        Return String.Join(",", list)
    End Function

    ''' <summary>
    ''' Each call opens its own transaction and, before the work runs, puts Connection into that
    ''' transaction's NameStringTable under its name, so the work uses the test config's connection.
    ''' A successful run commits and returns the result; an exception rolls back and is rethrown.
    ''' EndTransaction runs in both cases.
    ''' </summary>
    Private Shared Function InTransaction(Of TResult)(ByVal work As Func(Of TResult)) As TResult
        DbUtils.StartTransaction()
        SqlTransaction.GetExistingTransaction().NameStringTable(Connection.ConnectionName) = Connection
        Try
            Dim result As TResult = work()
            DbUtils.CommitTransaction()
            Return result
        Catch
            DbUtils.RollBackTransaction()
            Throw
        Finally
            DbUtils.EndTransaction()
        End Try
    End Function

    ''' <summary>
    ''' Drinks has two rows, so total is 2. Sorted by name descending with page 0 of size 1, only
    ''' the first name, Green tea, is returned.
    ''' </summary>
    <Fact>
    Public Sub ReadsAFilteredSortedPageWithItsTotal()
        Dim total As Integer = 0
        Dim page As String = InTransaction(Function() Names(T.GetRecordList(Category("Drinks"), ByName(SqlBuilderSortDirection.OrderDir.Desc), 0, 1, total)))
        Assert.Equal(2, total)
        Assert.Equal("Green tea", page)
    End Sub

    ''' <summary>
    ''' Dairy has two rows. The Sum selection over UnitPrice comes back as one value, expected to be
    ''' 10.65.
    ''' </summary>
    <Fact>
    Public Sub CountsAndSumsTheMatchingRows()
        Assert.Equal(2L, InTransaction(Function() T.GetRecordListCount(Category("Dairy"), Nothing)))
        Dim sel As New SqlBuilderColumnSelection(False, False)
        sel.AddColumn(T.Column("UnitPrice"), SqlBuilderColumnOperation.OperationType.Sum)
        Assert.Equal(10.65D, CDec(InTransaction(Function() T.GetColumnStatistics(sel, Category("Dairy"), Nothing, 0, 1))))
    End Sub

    ''' <summary>
    ''' Three separate transactions. The insert commits first, so the update and the read-back see
    ''' the committed row; GetID returns the key that Save filled in for the identity column.
    ''' </summary>
    <Fact>
    Public Sub InsertsUpdatesAndDeletesARecord()
        Dim rec As New DataCoreProductsRecord()
        Dim id As KeyValue = InTransaction(Function()
                                               rec.SetString("Oat milk", T.Column("ProductName"))
                                               rec.SetString("Dairy", T.Column("Category"))
                                               rec.Save()
                                               Return rec.GetID()
                                           End Function)
        Assert.NotNull(id)

        InTransaction(Function()
                          Dim writable As IRecord = T.GetRecordData(id, True)
                          ' The price goes in as the text "4.20"; the read-back converts the
                          ' stored value with CDec and expects 4.2.
                          writable.SetString("4.20", T.Column("UnitPrice"))
                          writable.Save()
                          Return 0
                      End Function)
        Assert.Equal(4.2D, InTransaction(Function() CDec(T.GetRecordData(id, False).GetValue(T.Column("UnitPrice")).Value)))

        InTransaction(Function()
                          T.DeleteRecordData(id)
                          Return 0
                      End Function)
        ' Counting Oat milk rows in a new transaction after the delete expects 0, so the committed
        ' delete removed the row.
        Assert.Equal(0L, InTransaction(Function() T.GetRecordListCount(New ColumnValueFilter(T.Column("ProductName"), "Oat milk", BaseFilter.ComparisonOperator.EqualsTo, False), Nothing)))
    End Sub

    ''' <summary>
    ''' Returns the shared reviews table, as T returns the products table.
    ''' </summary>
    Private Shared Function R() As DataCoreReviewsTable
        Return DataCoreReviewsTable.Instance
    End Function

    ' The rows site/db.sql loads; other tests may add rows after them.
    Private Shared Function Seeded(ByVal t As BaseTable, ByVal key As String, ByVal last As Integer) As BaseFilter
        ' Compares the key column with the text of last using Less_Than_Or_Equal. For example,
        ' Seeded(T, "ProductID", 5) keeps ProductID <= 5.
        Return New ColumnValueFilter(t.TableDefinition.ColumnList.GetByAnyName(key), CStr(last), BaseFilter.ComparisonOperator.Less_Than_Or_Equal, False)
    End Function

    ''' <summary>
    ''' Builds (Dairy OR Bakery) AND NOT Butter AND UnitPrice &gt; 3 as raw SQL AND ProductID &lt;=
    ''' 5. Two rows pass, so total is 2, and page 1 of size 1 in descending name order is Cheddar.
    ''' </summary>
    <Fact>
    Public Sub ReadsThroughCompoundNotAndSqlFilters()
        Dim dairyOrBakery As New CompoundFilter(CompoundFilter.CompoundingOperators.Or_Operator)
        dairyOrBakery.AddFilter(Category("Dairy"))
        dairyOrBakery.AddFilter(Category("Bakery"))
        Dim all As New CompoundFilter(CompoundFilter.CompoundingOperators.And_Operator)
        all.AddFilter(dairyOrBakery)
        all.AddFilter(New NotFilter(New ColumnValueFilter(T.Column("ProductName"), "Butter", BaseFilter.ComparisonOperator.EqualsTo, False)))
        all.AddFilter(New SqlFilter("UnitPrice > 3"))
        all.AddFilter(Seeded(T, "ProductID", 5))
        Dim total As Integer = 0
        Assert.Equal("Cheddar", InTransaction(Function() Names(T.GetRecordList(all, ByName(SqlBuilderSortDirection.OrderDir.Desc), 1, 1, total))))
        Assert.Equal(2, total)
        ' SQL text of two groups joined by OR keeps its precedence inside an AND.
        Dim dairyAndSql As New CompoundFilter(CompoundFilter.CompoundingOperators.And_Operator)
        dairyAndSql.AddFilter(Category("Dairy"))
        ' Without its own brackets, Dairy AND (Bakery) OR (Drinks) would read as (Dairy AND
        ' Bakery) OR Drinks and match the two Drinks rows. The expected 0 needs the whole SQL text
        ' to be bracketed as one operand of the AND.
        dairyAndSql.AddFilter(New SqlFilter("(Category = 'Bakery') OR (Category = 'Drinks')"))
        Assert.Equal(0L, InTransaction(Function() T.GetRecordListCount(dairyAndSql, Nothing)))
    End Sub

    <Fact>
    Public Sub ReadsTheRowsOfAForeignKeyAndARecordByItsPrimaryKey()
        ' One KeyValue with ProductID 1 serves both filters. Through the foreign key it selects
        ' reviews whose ProductID is 1, two of them; as a primary key value on the products table
        ' it selects product 1, Green tea.
        Dim fk As ForeignKey = R.TableDefinition.GetForeignKeyByKeyName("FK_Reviews_Products")
        Dim tea As New KeyValue()
        tea.AddElement("ProductID", "1")
        Dim reviews As ArrayList = InTransaction(Function() R.GetRecordList(New ForeignKeyValueFilter(fk, tea), Nothing, 0, 10))
        Assert.Equal(2, reviews.Count)
        Assert.Equal("Green tea", InTransaction(Function() Names(T.GetRecordList(New PrimaryKeyValueFilter(T.TableDefinition.PrimaryKey, tea), Nothing, 0, 1))))
    End Sub

    <Fact>
    Public Sub ReadsTheRowsOfAJoinFilteredOnTheJoinedTable()
        ' Inner join of reviews to products on ProductID, with the Category filter applied to the
        ' joined products. Two reviews belong to Dairy products, and with Rating descending,
        ' element (0) of the page is the highest-rated one, Sharp and aged.
        Dim join As New ColumnJoinFilter(R.Column("ProductID"), T.Column("ProductID"), BaseFilter.ComparisonOperator.EqualsTo, False, BaseFilter.JoinType.Inner)
        Dim order As New OrderBy(False, False)
        order.AddColumn(R.Column("Rating"), OrderByItem.OrderDir.Desc)
        Dim total As Integer = 0
        Dim first As String = InTransaction(Function() CType(R.GetRecordList(join, Category("Dairy"), Nothing, order, 0, 10, total)(0), IRecord).GetString(R.Column("Comment")))
        Assert.Equal(2, total)
        Assert.Equal("Sharp and aged", first)
    End Sub

    <Fact>
    Public Sub DrillsDownAndSearches()
        ' DrillDownFilter pairs each column with the value at the same index, here Category with
        ' Drinks, which counts 2. The search text BREAD is upper case yet is expected to find Rye
        ' bread, so matching across case is part of the expectation.
        Dim drill As New DrillDownFilter(New BaseColumn() {T.Column("Category")}, New String() {"Drinks"})
        Assert.Equal(2L, InTransaction(Function() T.GetRecordListCount(drill, Nothing)))
        Dim search As New SearchFilter(False, False, False, New BaseColumn() {T.Column("ProductName"), T.Column("Category")}, New String() {"BREAD"})
        Assert.Equal("Rye bread", InTransaction(Function() Names(T.GetRecordList(New CompoundFilter(CompoundFilter.CompoundingOperators.And_Operator, search, Seeded(T, "ProductID", 5)), Nothing, 0, 10))))
    End Sub

    <Fact>
    Public Sub ReadsTheRowsOfTheSignedInUser()
        ' SignedInUserId is shared settings state, so Finally resets it even when the assertion
        ' fails. Casting Nothing to IdentifierAliasInfo picks the constructor overload that takes
        ' one. Of reviews 1 to 4, two belong to user 2.
        DataAccessSettings.Current.SignedInUserId = "2"
        Try
            Dim mine As New SignedInUserFilter(R.Column("UserID"), CType(Nothing, IdentifierAliasInfo), BaseFilter.ComparisonOperator.EqualsTo, False)
            Assert.Equal(2L, InTransaction(Function() R.GetRecordListCount(New CompoundFilter(CompoundFilter.CompoundingOperators.And_Operator, mine, Seeded(R, "ReviewID", 4)), Nothing)))
        Finally
            DataAccessSettings.Current.SignedInUserId = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub ReadsAKeylessTable()
        ' The names come from column 0, ProductName. Assert.Contains rather than Equal keeps the
        ' check true if other rows are also out of stock.
        Dim outOfStock As New ColumnValueFilter(DataCoreKeylessProducts.Instance.TableDefinition.ColumnList.GetByAnyName("InStock"), "0", BaseFilter.ComparisonOperator.EqualsTo, False)
        Dim names As String() = InTransaction(Function() DataCoreKeylessProducts.Instance.GetRecordList(outOfStock, Nothing, 0, 10).Cast(Of IRecord)().Select(Function(x) x.GetString(DataCoreKeylessProducts.Instance.TableDefinition.ColumnList(0))).ToArray())
        Assert.Contains("Rye bread", names)
    End Sub

    <Fact>
    Public Sub DataReaderPagesCountsAndSums()
        ' Both filters added through GetFilter apply, as the total of 2 for Dairy with ProductID
        ' <= 5 shows. Ascending by name, page 1 of size 1 is Cheddar. GetCount for that page is
        ' expected to be 1, and GetSum over page 0 of size 10 covers both rows, 10.65.
        Dim reader As New DataReader(T)
        reader.GetFilter().AddFilter(Category("Dairy"))
        reader.GetFilter().AddFilter(Seeded(T, "ProductID", 5))
        reader.SetSortBy(ByName(SqlBuilderSortDirection.OrderDir.Asc))
        Dim total As Integer = 0
        Assert.Equal("Cheddar", InTransaction(Function() Names(reader.GetRecordList(1, 1, total))))
        Assert.Equal(2, total)
        Assert.Equal(1, InTransaction(Function() reader.GetCount(1, 1)))
        Assert.Equal(10.65D, InTransaction(Function() reader.GetSum(T.Column("UnitPrice"), 0, 10)))
    End Sub

    <Fact>
    Public Sub ListsTheDistinctValuesOfAColumnOnceEach()
        ' This selection sets its second flag to True, where the count and sum selections pass
        ' False. The five seeded rows are expected to give each category once, in the order
        ' Bakery, Dairy, Drinks.
        Dim sel As New SqlBuilderColumnSelection(False, True)
        sel.AddColumn(T.Column("Category"))
        Dim values As String() = InTransaction(Function() T.GetColumnValues(sel, Seeded(T, "ProductID", 5), Nothing, 0, 10))
        Assert.Equal(New String() {"Bakery", "Dairy", "Drinks"}, values)
    End Sub

    ' Work that is rolled back, so that no row stays behind.
    Friend Shared Function RolledBack(Of TResult)(ByVal work As Func(Of TResult)) As TResult
        ' Unlike InTransaction, it skips registering the connection when Connection is Nothing,
        ' and it never commits. Finally rolls back after success as well as after failure, so only
        ' the returned value outlasts the transaction.
        DbUtils.StartTransaction()
        If Connection IsNot Nothing Then SqlTransaction.GetExistingTransaction().NameStringTable(Connection.ConnectionName) = Connection
        Try
            Return work()
        Finally
            DbUtils.RollBackTransaction()
            DbUtils.EndTransaction()
        End Try
    End Function

    ''' <summary>
    ''' Builds the equality filter ProductName = name; the write tests use it to count their own
    ''' rows.
    ''' </summary>
    Private Shared Function Named(ByVal name As String) As BaseFilter
        Return New ColumnValueFilter(T.Column("ProductName"), name, BaseFilter.ComparisonOperator.EqualsTo, False)
    End Function

    <Fact>
    Public Sub CommitWritesTheRecordsToSaveAndRollbackDropsWrites()
        ' Inside the rolled-back transaction the new row is visible, with a count of 1. A fresh
        ' transaction afterwards counts 0.
        Dim inside As Long = RolledBack(Function()
                                            Dim rec As New DataCoreProductsRecord()
                                            rec.SetString("Rolled back milk", T.Column("ProductName"))
                                            rec.Save()
                                            Return T.GetRecordListCount(Named("Rolled back milk"), Nothing)
                                        End Function)
        Assert.Equal(1L, inside)
        Assert.Equal(0L, InTransaction(Function() T.GetRecordListCount(Named("Rolled back milk"), Nothing)))

        ' A new record of the transaction marked to save itself is written by the commit.
        InTransaction(Function()
                          ' The record is created and filled but Save is never called. Setting
                          ' IsAutoSaveEnabled is what lets the commit in InTransaction write it,
                          ' as the count of 1 in the next transaction shows. CType(Nothing,
                          ' String) selects the CreateRecord overload that takes a string.
                          Dim rec As IRecord = T.CreateRecord(CType(Nothing, String))
                          rec.SetString("Committed milk", T.Column("ProductName"))
                          CType(rec, ICacheableRecord).IsAutoSaveEnabled = True
                          Return 0
                      End Function)
        Assert.Equal(1L, InTransaction(Function() T.GetRecordListCount(Named("Committed milk"), Nothing)))
        InTransaction(Function()
                          ' Removes the committed row again, since this part of the test does not
                          ' run in RolledBack.
                          T.DeleteRecords(Named("Committed milk"))
                          Return 0
                      End Function)
    End Sub

    <Fact>
    Public Sub RaisesTheTriggerEventsOfARecordAndHonoursACancel()
        Dim seen As New List(Of String)
        Dim left As Long = RolledBack(Function()
                                          Dim rec As New DataCoreProductsRecord()
                                          rec.SetString("Event milk", T.Column("ProductName"))
                                          ' The handler cancels only on its first call, when
                                          ' seen.Count is 1 after the Add. The first Save
                                          ' therefore writes nothing, which the count of 0
                                          ' confirms, and the second Save inserts. The expected
                                          ' sequence holds Inserting twice but Inserted once.
                                          AddHandler rec.InsertingRecord, Sub(sender As Object, e As System.ComponentModel.CancelEventArgs)
                                                                              seen.Add("Inserting")
                                                                              e.Cancel = (seen.Count = 1)
                                                                          End Sub
                                          AddHandler rec.InsertedRecord, Sub(sender As Object, e As EventArgs) seen.Add("Inserted")
                                          rec.Save()
                                          Assert.Equal(0L, T.GetRecordListCount(Named("Event milk"), Nothing))
                                          rec.Save()
                                          ' The inserted row is fetched again for writing, and the
                                          ' update and delete handlers go on that object, not on
                                          ' rec. The final count of 0 shows the delete ran before
                                          ' RolledBack undoes everything.
                                          Dim writable As PrimaryKeyRecord = CType(T.GetRecordData(rec.GetID(), True), PrimaryKeyRecord)
                                          AddHandler writable.UpdatingRecord, Sub(sender As Object, e As System.ComponentModel.CancelEventArgs) seen.Add("Updating")
                                          AddHandler writable.UpdatedRecord, Sub(sender As Object, e As EventArgs) seen.Add("Updated")
                                          AddHandler writable.DeletingRecord, Sub(sender As Object, e As System.ComponentModel.CancelEventArgs) seen.Add("Deleting")
                                          AddHandler writable.DeletedRecord, Sub(sender As Object, e As EventArgs) seen.Add("Deleted")
                                          writable.SetString("Dairy", T.Column("Category"))
                                          writable.Save()
                                          writable.DeleteRecord()
                                          Return T.GetRecordListCount(Named("Event milk"), Nothing)
                                      End Function)
        Assert.Equal(0L, left)
        Assert.Equal("Inserting,Inserting,Inserted,Updating,Updated,Deleting,Deleted", String.Join(",", seen))
    End Sub

    <Fact>
    Public Sub SavesTheParentFirstAndFillsTheChildKeyThroughTheDependencyManager()
        ' The review gets no ProductID of its own, and the product is never saved directly. The
        ' first dependency has the product saved before the review, and the second fills the
        ' review's foreign key from the product. Saving only the review leaves one review, rating
        ' 4, under the product's new ID.
        Dim rating As String = RolledBack(Function()
                                              Dim product As New DataCoreProductsRecord()
                                              product.SetString("Dependent tea", T.Column("ProductName"))
                                              Dim review As New DataCoreReviewsRecord()
                                              review.SetString("2", R.Column("UserID"))
                                              review.SetString("4", R.Column("Rating"))
                                              Dim manager As RecordDependencyManager = SqlTransaction.GetExistingTransaction().GetRecordDependencyManager()
                                              manager.CreateSaveOtherRecordFirstDependency(product, review, True)
                                              manager.CreateUpdateForeignKeyValueDependency(review, R.TableDefinition.GetForeignKeyByKeyName("FK_Reviews_Products"), product, False)
                                              review.Save()
                                              Dim fk As ForeignKey = R.TableDefinition.GetForeignKeyByKeyName("FK_Reviews_Products")
                                              Dim reviews As ArrayList = R.GetRecordList(New ForeignKeyValueFilter(fk, product.GetID()), Nothing, 0, 10)
                                              Return String.Join(",", reviews.Cast(Of IRecord)().Select(Function(x) x.GetString(R.Column("Rating"))))
                                          End Function)
        Assert.Equal("4", rating)
    End Sub

    <Fact>
    Public Sub FullTextSearchTextBecomesAFullTextExpression()
        ' Empty text gives an empty expression. For green -coffee "black tea", each plain word
        ' becomes FORMSOF(INFLECTIONAL, word), the leading minus becomes AND NOT, and the quoted
        ' phrase stays quoted. The terms are ANDed with nesting from the left.
        Assert.Equal("", New FullTextExpression().ToFullTextExpression(""))
        Dim expr As String = New FullTextExpression().ToFullTextExpression("green -coffee ""black tea""")
        Assert.Equal("((FORMSOF(INFLECTIONAL, green) AND NOT FORMSOF(INFLECTIONAL, coffee)) AND ""black tea"")", expr)
    End Sub

    <Fact>
    Public Sub ReadsAndUpdatesARowThroughAVirtualTable()
        ' The key "2" is given as text and reaches reviews row 2 through the view's ReviewID key.
        ' Its seeded comment is Too mild; after Save, the reviews table itself holds the new text,
        ' so the write goes through to the inner table.
        Dim v As DataCoreReviewsView = DataCoreReviewsView.Instance
        Dim comments As String = RolledBack(Function()
                                                Dim rec As IRecord = v.GetRecordData("2", True)
                                                Dim before As String = rec.GetString(v.Column("Comment"))
                                                rec.SetString("Milder than expected", v.Column("Comment"))
                                                rec.Save()
                                                Return before & "|" & R.GetRecordData("2", False).GetString(R.Column("Comment"))
                                            End Function)
        Assert.Equal("Too mild|Milder than expected", comments)
    End Sub

    <Fact>
    Public Sub DataSourceSumsTheJoinedRowsByGroupWithATotal()
        ' Selects Category from products and the SUM of reviews' Rating as Stars, joined on
        ' ProductID, for reviews 1 to 4 and ordered by Category. The expected groups are Dairy 9
        ' and Drinks 8, with the total row's first column at 17, which is 9 + 8.
        Dim ds As New DataSource("Stars", T, 0, 0, True)
        ds.AddSelectItem(New SelectItem(T.Column("Category"), T, False, "Category"))
        ds.AddSelectItem(New SelectItem(SelectItem.Operation.SUM, New SelectItem(R.Column("Rating"), R, False), "Stars"))
        ds.AddJoin(T.Column("ProductID"), T, R.Column("ProductID"), R)
        ds.WhereClause.iAND(R.Column("ReviewID"), BaseFilter.ComparisonOperator.Less_Than_Or_Equal, "4")
        ds.AddAggregateOrderBy("Category", OrderByItem.OrderDir.Asc)
        Dim result As String = InTransaction(Function()
                                                 ds.LoadData(True)
                                                 ' A non-empty ErrorMessage is returned in place of
                                                 ' the result, so the failing Equal prints it.
                                                 If ds.ErrorMessage <> "" Then Return ds.ErrorMessage
                                                 Dim categories As String() = ds.GetStringColumn("Category")
                                                 Dim stars As Decimal() = ds.GetDecimalColumn("Stars")
                                                 Dim total As BaseRecord = CType(ds.TotalRecordArray(0), BaseRecord)
                                                 Return String.Join(",", categories) & "|" & String.Join(",", stars) & "|" & total.GetString(total.TableAccess.TableDefinition.ColumnList(0))
                                             End Function)
        Assert.Equal("Dairy,Drinks|9,8|17", result)
    End Sub

    ' One column of each type as a table definition declares it (type, database type, length), a
    ' value as entered and the value formatted back.
    Private Shared ReadOnly TypedColumns As String()() = {
        New String() {"Number", "int", "10.0", "1,234", "1234"},
        New String() {"Currency", "decimal", "10.2", "$1,234.5", "1234.5"},
        New String() {"Percentage", "decimal", "5.2", "12.5%", "12.5%"},
        New String() {"Date", "datetime", "", "2026-03-20 08:15", "2026-03-20T08:15:00.0000000"},
        New String() {"Boolean", "tinyint", "1", "yes", "Yes"},
        New String() {"Email", "varchar", "120", " Tea@Example.com ", "Tea@Example.com"},
        New String() {"Web Url", "varchar", "200", "www.example.com/shop", "http://www.example.com/shop"},
        New String() {"USA Phone Number", "varchar", "20", "212.555.0199", "(212) 555-0199"},
        New String() {"USA Zip Code", "varchar", "10", "100011234", "10001-1234"},
        New String() {"USA State", "varchar", "20", "new york", "New York"},
        New String() {"Country", "varchar", "40", "france", "France"},
        New String() {"Credit Card Number", "varchar", "20", "4111 1111 1111 1111", "XXXX-XXXX-XXXX-1111"},
        New String() {"Credit Card Date", "varchar", "10", "07/2029", "7/1/2029"},
        New String() {"Password", "varchar", "40", "secret", "secret"},
        New String() {"Unique Identifier", "char", "36", "{6F9619FF-8B86-D011-B42D-00C04FC964FF}", "6f9619ff-8b86-d011-b42d-00c04fc964ff"},
        New String() {"Image", "varchar", "200", "tea.png", "0x7465612E706E67"},
        New String() {"File", "varchar", "200", "menu.pdf", "menu.pdf"}}

    ' A table definition with the columns of TypedColumns.
    Friend Shared Function TypedDefinition() As TableDefinition
        ' Row i of TypedColumns becomes column C{i} with its type, database type and length, so
        ' ColumnList(i) matches row i; for example, row 1 gives C1 as Currency, decimal, 10.2.
        ' Only the Products adapter's metadata is attached, and no table class or connection is
        ' set.
        Dim xml As New System.Text.StringBuilder("<XMLDefinition Type=""Generic""><Owner/><TableName>Typed</TableName><TableCodeName>Typed</TableCodeName><TableAliasName>Typed_</TableAliasName><ConnectionName>DatabaseBackEnd</ConnectionName><AppShortName>App</AppShortName>" &
            "<canCreateRecords>Y</canCreateRecords><canEditRecords>Y</canEditRecords><canDeleteRecords>Y</canDeleteRecords><canViewRecords>Y</canViewRecords><ColumnDefinition>")
        For i As Integer = 0 To TypedColumns.Length - 1
            xml.AppendFormat("<Column ColumnNum=""{0}""><columnName>C{0}</columnName><columnUIName>C{0}</columnUIName><columnType>{1}</columnType><columnDBType>{2}</columnDBType><columnLengthSet>{3}</columnLengthSet></Column>", i, TypedColumns(i)(0), TypedColumns(i)(1), TypedColumns(i)(2))
        Next
        xml.Append("</ColumnDefinition></XMLDefinition>")
        Dim def As New TableDefinition()
        def.AdapterMetaData = T.DataAdapter.AdapterMetaData
        Call New XmlTableDefinition(xml.ToString()).InitializeTableDefinition(def)
        Return def
    End Function

    <Fact>
    Public Sub TypedColumnsParseAndFormatTheirValues()
        Dim def As TableDefinition = TypedDefinition()
        ' Parsing and formatting follow the thread culture, so it is set to en-US for the loop
        ' (the $ and thousands comma of Currency, the date order) and restored in Finally even
        ' when an assertion fails.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Try
            For i As Integer = 0 To TypedColumns.Length - 1
                Dim col As BaseColumn = def.ColumnList(i)
                ' The expected type name is the declared one with spaces turned to underscores, so
                ' USA Phone Number becomes USA_Phone_Number. Each input is parsed, then formatted
                ' back; for example, "1,234" as Number gives "1234".
                Assert.Equal(TypedColumns(i)(0).Replace(" ", "_"), col.ColumnType.ToString())
                Assert.Equal(TypedColumns(i)(4), col.FormatValue(col.ParseValue(TypedColumns(i)(3))))
            Next
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub XmlDefinitionsGiveKeysAndConcurrencyAndAReaderSurvivesItsXmlForm()
        ' The foreign key's parent definition is the same object as the Products table's, and it
        ' maps the child ProductID to the parent's ProductID column object. Checksum concurrency
        ' gives a CheckSum, while the reviews table's empty ConcurrencyMethod gives Nothing.
        Dim fk As ForeignKey = R.TableDefinition.GetForeignKeyByKeyName("FK_Reviews_Products")
        Assert.Same(T.TableDefinition, fk.PrimaryKeyTableDefinition)
        Assert.Same(T.Column("ProductID"), fk.GetParentColumn(R.Column("ProductID")))
        Assert.Equal("ReviewID", R.TableDefinition.PrimaryKey.Columns(0).InternalName)
        Assert.Equal(CheckSum.CheckSumMethods.Checksum, T.TableDefinition.CheckSum.CheckSumMethod)
        Assert.Null(R.TableDefinition.CheckSum)

        Dim reader As New DataReader(T)
        reader.GetFilter().AddFilter(Category("Dairy"))
        reader.GetFilter().AddFilter(Seeded(T, "ProductID", 5))
        reader.SetSortBy(ByName(SqlBuilderSortDirection.OrderDir.Desc))
        ' The clone keeps the filters and the sort, reading the Dairy names descending as
        ' Cheddar,Butter.
        Dim copy As DataReader = CType(reader.Clone(), DataReader)
        Assert.Equal("Cheddar,Butter", InTransaction(Function() Names(copy.GetRecordList(0, 10))))
    End Sub

    <Fact>
    Public Sub AVirtualRecordInsertsAndDeletesItsInnerRow()
        Dim v As DataCoreReviewsView = DataCoreReviewsView.Instance
        ' A new view record is filled and Rating reads back as set before Save. After Save, the
        ' reviews table holds one row with the comment. The view key from GetID then drives
        ' DeleteRecordData, which leaves 0, so the expected result is "1,0".
        Dim counts As String = RolledBack(Function()
                                              Dim rec As IRecord = v.CreateRecord(CType(Nothing, String))
                                              rec.SetString("1", v.Column("ProductID"))
                                              rec.SetString("1", v.Column("UserID"))
                                              rec.SetString("2", v.Column("Rating"))
                                              rec.SetString("Virtual review", v.Column("Comment"))
                                              Assert.Equal("2", rec.GetString(v.Column("Rating")))
                                              rec.Save()
                                              Dim comment As New ColumnValueFilter(R.Column("Comment"), "Virtual review", BaseFilter.ComparisonOperator.EqualsTo, False)
                                              Dim added As Long = R.GetRecordListCount(comment, Nothing)
                                              Dim id As KeyValue = CType(rec, IPrimaryKeyRecord).GetID()
                                              v.DeleteRecordData(id)
                                              Return added & "," & R.GetRecordListCount(comment, Nothing)
                                          End Function)
        Assert.Equal("1,0", counts)
    End Sub
End Class
