Imports BaseClasses
Imports BaseClasses.Data
Imports BaseClasses.Data.SqlProvider

Namespace BackEndExample.Business

    ''' <summary>The UserRoles table of the example schema: one row per role of a user.</summary>
    <Serializable()>
    Public Class UserRolesTable
        Inherits PrimaryKeyTable
        Implements IUserRoleTable

        ''' <summary>
        ''' Assembly-qualified name; it must match this class and assembly.
        ''' </summary>
        Public Const TypeName As String = "BackEndExample.Business.UserRolesTable, App.Site"

        ''' <summary>
        ''' Shared table object that UsersTable.UserRoleTable and UsersRecord.GetUserRoles both use.
        ''' </summary>
        Public Shared ReadOnly Instance As New UserRolesTable()

        Public Sub New()
            MyBase.New()
            Me.DataAdapter = New DynamicMySqlAdapter(Schema.ConnectionName)
            Dim def As TableDefinition = Schema.NewTableDefinition("UserRoles", TypeName, Me.DataAdapter)
            ' UserID here is required and not an identity, unlike in Users. Its value must be
            ' supplied from a Users row.
            Dim userId As BaseColumn = Schema.Column(BaseColumn.ColumnTypes.Number, 0, "int", "UserID", def, True, False, "10.0", "User")
            Dim roleName As BaseColumn = Schema.Column(BaseColumn.ColumnTypes.String, 1, "varchar", "RoleName", def, True, False, "40", "Role")
            def.Columns = New BaseColumn() {userId, roleName}
            ' The key has two columns, UserID and RoleName. A KeyValue for this table must carry
            ' both, and BaseTable ANDs the two equality filters. One user can therefore hold
            ' several rows, each with a different role.
            Dim pk As New PrimaryKey("PK_UserRoles", def)
            pk.AddColumn(userId)
            pk.AddColumn(roleName)
            def.PrimaryKey = pk
            def.DefaultKey = pk
            Me.TableDefinition = def
            Me.ConnectionName = Schema.ConnectionName
            Me.RecordClassName = UserRolesRecord.TypeName
        End Sub

        ''' <summary>
        ''' The Implements clause names IUserTable, which this class reaches through IUserRoleTable.
        ''' </summary>
        Public ReadOnly Property UserIdColumn As BaseColumn Implements IUserTable.UserIdColumn
            Get
                Return Me.TableDefinition.ColumnList.GetByAnyName("UserID")
            End Get
        End Property

        ''' <summary>
        ''' Role names come from the RoleName column.
        ''' </summary>
        Public ReadOnly Property UserRoleColumn As BaseColumn Implements IUserRoleTable.UserRoleColumn
            Get
                Return Me.TableDefinition.ColumnList.GetByAnyName("RoleName")
            End Get
        End Property

    End Class

    ''' <summary>A row of the UserRoles table.</summary>
    <Serializable()>
    Public Class UserRolesRecord
        Inherits PrimaryKeyRecord
        Implements IUserRoleRecord

        Public Const TypeName As String = "BackEndExample.Business.UserRolesRecord, App.Site"

        Public Sub New()
            ' Passes the shared table, so every record uses its definition.
            MyBase.New(UserRolesTable.Instance)
        End Sub

        Public Function GetUserId() As String Implements IUserRecord.GetUserId
            ' GetString gives the UserID value as a string.
            Return Me.GetString(UserRolesTable.Instance.UserIdColumn)
        End Function

        Public Function GetUserRole() As String Implements IUserRoleRecord.GetUserRole
            ' UsersRecord.GetUserRoles reads each role through this method.
            Return Me.GetString(UserRolesTable.Instance.UserRoleColumn)
        End Function

    End Class

End Namespace
