Imports BaseClasses
Imports BaseClasses.Data
Imports BaseClasses.Data.SqlProvider
Imports BaseClasses.Utils

' Part 1: the data core. The Products table of site/db.sql, as a generated application declares
' it: an XML table definition read by XmlTableDefinition, a PrimaryKeyTable with a
' DynamicMySqlAdapter on the connection named in App.config, and its PrimaryKeyRecord class.
Public Class DataCoreProductsTable
    Inherits PrimaryKeyTable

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

    Public Shared ReadOnly Instance As DataCoreProductsTable

    Shared Sub New()
        Instance = New DataCoreProductsTable()
    End Sub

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

    Public Function Column(ByVal name As String) As BaseColumn
        Return Me.TableDefinition.ColumnList.GetByAnyName(name)
    End Function
End Class

Public Class DataCoreProductsRecord
    Inherits PrimaryKeyRecord

    Public Sub New()
        MyBase.New(DataCoreProductsTable.Instance)
    End Sub
End Class

Public Class DataCoreTests

    Private Shared ReadOnly Connection As BaseClasses.Configuration.DatabaseConnection

    ' Under Mono, the first use of System.Web in the test run (here HtmlDecode while the table
    ' definition is read) swaps the configuration for the web one, which in the test host has none
    ' of App.config's connection strings; the connection is therefore read from the test
    ' assembly's own config file and handed to each transaction.
    Shared Sub New()
        Dim doc As New System.Xml.XmlDocument()
        doc.Load(GetType(DataCoreTests).Assembly.Location & ".config")
        Dim add As System.Xml.XmlElement = CType(doc.SelectSingleNode("/configuration/connectionStrings/add[@name='DatabaseBackEnd']"), System.Xml.XmlElement)
        Connection = BaseClasses.Configuration.DatabaseConnection.Parse(add.GetAttribute("name"), add.GetAttribute("connectionString"), add.GetAttribute("providerName"))
    End Sub

    Private Shared Function T() As DataCoreProductsTable
        Return DataCoreProductsTable.Instance
    End Function

    Private Shared Function Category(ByVal value As String) As BaseFilter
        Return New ColumnValueFilter(T.Column("Category"), value, BaseFilter.ComparisonOperator.EqualsTo, False)
    End Function

    Private Shared Function ByName(ByVal direction As SqlBuilderSortDirection.OrderDir) As SqlBuilderSortOrder
        Dim order As New SqlBuilderSortOrder(False, False)
        order.AddColumn(T.Column("ProductName"), direction)
        Return order
    End Function

    Private Shared Function Names(ByVal records As ArrayList) As String
        Dim list As New List(Of String)
        For Each r As IRecord In records
            list.Add(r.GetString(T.Column("ProductName")))
        Next
        Return String.Join(",", list)
    End Function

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

    <Fact>
    Public Sub ReadsAFilteredSortedPageWithItsTotal()
        Dim total As Integer = 0
        Dim page As String = InTransaction(Function() Names(T.GetRecordList(Category("Drinks"), ByName(SqlBuilderSortDirection.OrderDir.Desc), 0, 1, total)))
        Assert.Equal(2, total)
        Assert.Equal("Green tea", page)
    End Sub

    <Fact>
    Public Sub CountsAndSumsTheMatchingRows()
        Assert.Equal(2L, InTransaction(Function() T.GetRecordListCount(Category("Dairy"), Nothing)))
        Dim sel As New SqlBuilderColumnSelection(False, False)
        sel.AddColumn(T.Column("UnitPrice"), SqlBuilderColumnOperation.OperationType.Sum)
        Assert.Equal(10.65D, CDec(InTransaction(Function() T.GetColumnStatistics(sel, Category("Dairy"), Nothing, 0, 1))))
    End Sub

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
                          writable.SetString("4.20", T.Column("UnitPrice"))
                          writable.Save()
                          Return 0
                      End Function)
        Assert.Equal(4.2D, InTransaction(Function() CDec(T.GetRecordData(id, False).GetValue(T.Column("UnitPrice")).Value)))

        InTransaction(Function()
                          T.DeleteRecordData(id)
                          Return 0
                      End Function)
        Assert.Equal(0L, InTransaction(Function() T.GetRecordListCount(New ColumnValueFilter(T.Column("ProductName"), "Oat milk", BaseFilter.ComparisonOperator.EqualsTo, False), Nothing)))
    End Sub
End Class
