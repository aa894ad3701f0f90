Imports BaseClasses.Data
Imports BaseClasses.Data.SqlProvider

Namespace BackEndExample.Business

    ''' <summary>
    ''' The Products table of the example schema (site/db.sql): its columns, key and adapter.
    ''' The pages name it by its assembly-qualified type name; BaseTable.CreateInstance finds
    ''' Instance.
    ''' </summary>
    <Serializable()>
    Public Class ProductsTable
        Inherits PrimaryKeyTable

        ''' <summary>
        ''' TypeName is an assembly-qualified name of namespace, class and assembly.
        ''' NewTableDefinition stores it as the TableClassName, and Type.GetType can resolve it. A
        ''' renamed class or assembly must be changed here too.
        ''' </summary>
        Public Const TypeName As String = "BackEndExample.Business.ProductsTable, App.Site"

        ''' <summary>
        ''' The one shared table object. ProductsRecord's constructor passes it to its base.
        ''' BaseTable.CreateInstance looks for Instance with DeclaredOnly, so it must stay declared
        ''' on this class and not on a base.
        ''' </summary>
        Public Shared ReadOnly Instance As New ProductsTable()

        Public Sub New()
            MyBase.New()
            ' The adapter is set first because NewTableDefinition copies its AdapterMetaData into
            ' the definition.
            Me.DataAdapter = New DynamicMySqlAdapter(Schema.ConnectionName)
            ' The columns read the database types through the adapter's metadata.
            Dim def As TableDefinition = Schema.NewTableDefinition("Products", TypeName, Me.DataAdapter)

            ' ProductID is kept in a variable because the same column object must be both in the
            ' column array and in the primary key. It is marked identity and not required.
            Dim id As BaseColumn = Schema.Column(BaseColumn.ColumnTypes.Number, 0, "int", "ProductID", def, False, True, "10.0", "Product")
            def.Columns = New BaseColumn() {
                id,
                Schema.Column(BaseColumn.ColumnTypes.String, 1, "varchar", "ProductName", def, True, False, "80", "Product name"),
                Schema.Column(BaseColumn.ColumnTypes.String, 2, "varchar", "Category", def, False, False, "40", "Category"),
                Schema.Column(BaseColumn.ColumnTypes.Currency, 3, "decimal", "UnitPrice", def, False, False, "10.2", "Unit price"),
                Schema.Column(BaseColumn.ColumnTypes.Boolean, 4, "tinyint", "InStock", def, True, False, "10", "In stock"),
                Schema.Column(BaseColumn.ColumnTypes.Email, 5, "varchar", "ContactEmail", def, False, False, "120", "Contact email"),
                Schema.Column(BaseColumn.ColumnTypes.Date, 6, "datetime", "AddedOn", def, False, False, "", "Added on")}
            ' The key holds ProductID alone, so a KeyValue for this table names one column.
            ' BaseTable then turns it into a single equality filter.
            Dim pk As New PrimaryKey("PK_Products", def)
            pk.AddColumn(id)
            def.PrimaryKey = pk
            def.DefaultKey = pk

            ' RecordClassName is set last. Its setter drops any cached record type, and
            ' BaseTable.CreateRecord builds each fetched row as a ProductsRecord through its
            ' parameterless constructor.
            Me.TableDefinition = def
            Me.ConnectionName = Schema.ConnectionName
            Me.RecordClassName = ProductsRecord.TypeName
        End Sub

        Public Shared ReadOnly Property ProductNameColumn As BaseColumn
            Get
                ' The property is Shared, so it reads through Instance. GetByAnyName finds the
                ' column by its name.
                Return Instance.TableDefinition.ColumnList.GetByAnyName("ProductName")
            End Get
        End Property

    End Class

End Namespace
