Imports BaseClasses.Data
Imports BaseClasses.Data.SqlProvider

Namespace BackEndExample.Business

    ''' <summary>
    ''' What the example application's tables share: the connection string of site/Web.config
    ''' they use, and the building of their table definitions and columns.
    ''' </summary>
    Public Module Schema
        ''' <summary>
        ''' The connection name is used in three places: the adapter, each table definition and each
        ''' table's ConnectionName. All of them must name the same connection.
        ''' </summary>
        Public Const ConnectionName As String = "DatabaseBackEnd"

        ''' <summary>
        ''' Fills only the settings every table shares. The caller still sets Columns, PrimaryKey
        ''' and DefaultKey, and the adapter must already exist because its metadata is read here.
        ''' </summary>
        Friend Function NewTableDefinition(ByVal name As String, ByVal typeName As String, ByVal adapter As IRelationalDataAdapter) As TableDefinition
            Dim def As New TableDefinition()
            def.AdapterMetaData = adapter.AdapterMetaData
            def.TableType = TableDefinition.TableTypes.Generic
            def.Name = name
            def.TableCodeName = name
            ' The alias is the table name plus an underscore, so "Users" becomes "Users_".
            def.TableAliasName = name & "_"
            def.TableClassName = typeName
            def.ConnectionName = Schema.ConnectionName
            ' Creation, deletion, modification and viewing are all allowed.
            ' BaseTable.DeleteRecords therefore gets past its permission check on these tables.
            def.IsAllowsRecordCreation = True
            def.IsAllowsRecordDeletion = True
            def.IsAllowsRecordModification = True
            def.IsAllowsRecordViewing = True
            Return def
        End Function

        Friend Function Column(ByVal type As BaseColumn.ColumnTypes, ByVal number As Short, ByVal dbType As String,
                               ByVal name As String, ByVal def As TableDefinition, ByVal isRequired As Boolean,
                               ByVal isIdentity As Boolean, ByVal maxLength As String, ByVal label As String) As BaseColumn
            ' The name is passed twice, once for each name argument. The isIdentity flag fills
            ' four consecutive arguments, and the remaining options are fixed False or Nothing.
            ' maxLength is a string such as "10.2", or "" for the date column.
            Return BaseColumn.CreateInstance(type, number, dbType, name, name, def,
                isRequired, isIdentity, isIdentity, isIdentity, isIdentity, False, False, Nothing, False,
                maxLength, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                False, False, False, False, False, False, False, False, False,
                Nothing, Nothing, Nothing, Nothing, Nothing, label)
        End Function
    End Module

End Namespace
