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

        Public Const TypeName As String = "BackEndExample.Business.ProductsTable, App.Site"

        Public Shared ReadOnly Instance As New ProductsTable()

        Public Sub New()
            MyBase.New()
            Me.DataAdapter = New DynamicMySqlAdapter(Schema.ConnectionName)
            ' The columns read the database types through the adapter's metadata.
            Dim def As New TableDefinition()
            def.AdapterMetaData = Me.DataAdapter.AdapterMetaData
            def.TableType = TableDefinition.TableTypes.Generic
            def.Name = "Products"
            def.TableCodeName = "Products"
            def.TableAliasName = "Products_"
            def.TableClassName = TypeName
            def.ConnectionName = Schema.ConnectionName
            def.IsAllowsRecordCreation = True
            def.IsAllowsRecordDeletion = True
            def.IsAllowsRecordModification = True
            def.IsAllowsRecordViewing = True

            Dim id As BaseColumn = Column(BaseColumn.ColumnTypes.Number, 0, "int", "ProductID", def, False, True, "10.0", "Product")
            def.Columns = New BaseColumn() {
                id,
                Column(BaseColumn.ColumnTypes.String, 1, "varchar", "ProductName", def, True, False, "80", "Product name"),
                Column(BaseColumn.ColumnTypes.String, 2, "varchar", "Category", def, False, False, "40", "Category"),
                Column(BaseColumn.ColumnTypes.Currency, 3, "decimal", "UnitPrice", def, False, False, "10.2", "Unit price"),
                Column(BaseColumn.ColumnTypes.Boolean, 4, "tinyint", "InStock", def, True, False, "10", "In stock"),
                Column(BaseColumn.ColumnTypes.Email, 5, "varchar", "ContactEmail", def, False, False, "120", "Contact email"),
                Column(BaseColumn.ColumnTypes.Date, 6, "datetime", "AddedOn", def, False, False, "", "Added on")}
            Dim pk As New PrimaryKey("PK_Products", def)
            pk.AddColumn(id)
            def.PrimaryKey = pk
            def.DefaultKey = pk

            Me.TableDefinition = def
            Me.ConnectionName = Schema.ConnectionName
            Me.RecordClassName = ProductsRecord.TypeName
        End Sub

        Private Shared Function Column(ByVal type As BaseColumn.ColumnTypes, ByVal number As Short, ByVal dbType As String,
                                       ByVal name As String, ByVal def As TableDefinition, ByVal isRequired As Boolean,
                                       ByVal isIdentity As Boolean, ByVal maxLength As String, ByVal label As String) As BaseColumn
            Return BaseColumn.CreateInstance(type, number, dbType, name, name, def,
                isRequired, isIdentity, isIdentity, isIdentity, isIdentity, False, False, Nothing, False,
                maxLength, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                False, False, False, False, False, False, False, False, False,
                Nothing, Nothing, Nothing, Nothing, Nothing, label)
        End Function

        Public Shared ReadOnly Property ProductIDColumn As BaseColumn
            Get
                Return Instance.TableDefinition.ColumnList.GetByAnyName("ProductID")
            End Get
        End Property

        Public Shared ReadOnly Property ProductNameColumn As BaseColumn
            Get
                Return Instance.TableDefinition.ColumnList.GetByAnyName("ProductName")
            End Get
        End Property

    End Class

End Namespace
