Imports BaseClasses
Imports BaseClasses.Data
Imports BaseClasses.Data.SqlProvider

Namespace BackEndExample.Business

    ''' <summary>
    ''' The Users table of the example schema (site/db.sql): the user table of the database sign-in
    ''' (the UserIdentityTable setting names it); the roles are in UserRolesTable.
    ''' </summary>
    <Serializable()>
    Public Class UsersTable
        Inherits PrimaryKeyTable
        Implements IUserIdentityTable

        ''' <summary>
        ''' Assembly-qualified name; it must match this class and assembly.
        ''' </summary>
        Public Const TypeName As String = "BackEndExample.Business.UsersTable, App.Site"

        ''' <summary>
        ''' The single shared table. UsersRecord reads its columns through it, and it is declared
        ''' here so CreateInstance finds it with DeclaredOnly.
        ''' </summary>
        Public Shared ReadOnly Instance As New UsersTable()

        Public Sub New()
            MyBase.New()
            ' The adapter must exist before NewTableDefinition reads its metadata.
            Me.DataAdapter = New DynamicMySqlAdapter(Schema.ConnectionName)
            Dim def As TableDefinition = Schema.NewTableDefinition("Users", TypeName, Me.DataAdapter)
            ' UserID is an identity and not required. UserRoles holds the same column name as a
            ' required plain number.
            Dim id As BaseColumn = Schema.Column(BaseColumn.ColumnTypes.Number, 0, "int", "UserID", def, False, True, "10.0", "User")
            ' Columns are numbered 0 to 3 in array order. The password column has type Password,
            ' which differs from UserName's String.
            def.Columns = New BaseColumn() {
                id,
                Schema.Column(BaseColumn.ColumnTypes.String, 1, "varchar", "UserName", def, True, False, "40", "User name"),
                Schema.Column(BaseColumn.ColumnTypes.Password, 2, "varchar", "UserPassword", def, True, False, "40", "Password"),
                Schema.Column(BaseColumn.ColumnTypes.Email, 3, "varchar", "Email", def, False, False, "120", "Email")}
            ' The key holds UserID alone, so one id finds at most one user.
            Dim pk As New PrimaryKey("PK_Users", def)
            pk.AddColumn(id)
            def.PrimaryKey = pk
            def.DefaultKey = pk
            Me.TableDefinition = def
            Me.ConnectionName = Schema.ConnectionName
            ' Records fetched from this table are built as UsersRecord through its parameterless
            ' constructor.
            Me.RecordClassName = UsersRecord.TypeName
        End Sub

        Public ReadOnly Property UserIdColumn As BaseColumn Implements IUserTable.UserIdColumn
            Get
                Return Me.TableDefinition.ColumnList.GetByAnyName("UserID")
            End Get
        End Property

        ''' <summary>
        ''' UserName is the column the sign-in matches against.
        ''' </summary>
        Public ReadOnly Property UserNameColumn As BaseColumn Implements IUserIdentityTable.UserNameColumn
            Get
                Return Me.TableDefinition.ColumnList.GetByAnyName("UserName")
            End Get
        End Property

        ''' <summary>
        ''' The password column is looked up by name like the others.
        ''' </summary>
        Public ReadOnly Property UserPasswordColumn As BaseColumn Implements IUserIdentityTable.UserPasswordColumn
            Get
                Return Me.TableDefinition.ColumnList.GetByAnyName("UserPassword")
            End Get
        End Property

        Public ReadOnly Property UserEmailColumn As BaseColumn Implements IUserIdentityTable.UserEmailColumn
            Get
                Return Me.TableDefinition.ColumnList.GetByAnyName("Email")
            End Get
        End Property

        ''' <summary>
        ''' Links the users to their roles by returning the shared UserRolesTable.
        ''' </summary>
        Public ReadOnly Property UserRoleTable As IUserRoleTable Implements IUserIdentityTable.UserRoleTable
            Get
                Return UserRolesTable.Instance
            End Get
        End Property

    End Class

    ''' <summary>A row of the Users table: a user who signs in, with the roles of UserRoles.</summary>
    <Serializable()>
    Public Class UsersRecord
        Inherits PrimaryKeyRecord
        Implements IUserIdentityRecord

        Public Const TypeName As String = "BackEndExample.Business.UsersRecord, App.Site"

        Public Sub New()
            ' Each record is tied to the shared UsersTable.
            MyBase.New(UsersTable.Instance)
        End Sub

        Public Function GetUserId() As String Implements IUserRecord.GetUserId
            Return Me.GetString(UsersTable.Instance.UserIdColumn)
        End Function

        Public Function GetUserName() As String Implements IUserIdentityRecord.GetUserName
            Return Me.GetString(UsersTable.Instance.UserNameColumn)
        End Function

        Public Function GetUserPassword() As String Implements IUserIdentityRecord.GetUserPassword
            ' Returns the stored column value through GetString, without any change here.
            Return Me.GetString(UsersTable.Instance.UserPasswordColumn)
        End Function

        Public Function GetUserEmail() As String Implements IUserIdentityRecord.GetUserEmail
            Return Me.GetString(UsersTable.Instance.UserEmailColumn)
        End Function

        ''' <summary>The RoleName of each UserRoles row of this user.</summary>
        Public Function GetUserRoles() As String() Implements IUserIdentityRecord.GetUserRoles
            ' An empty list is returned as an empty array, not Nothing, when the user has no
            ' roles.
            Dim roles As New List(Of String)
            ' The filter matches UserRoles rows with this user's id, as the string GetUserId
            ' gives. BaseTable.PrepareFinalFilter then ANDs in that table's InnerFilter.
            Dim filter As BaseFilter = BaseFilter.CreateUserIdFilter(UserRolesTable.Instance, Me.GetUserId())
            ' Asks for page 0 with page size 100 and no sort order. A user with 3 role rows gets 3
            ' names, and at most 100 are returned. Each item is a UserRolesRecord because
            ' UserRolesTable's RecordClassName names that class.
            For Each role As UserRolesRecord In UserRolesTable.Instance.GetRecordList(filter, Nothing, 0, 100)
                roles.Add(role.GetUserRole())
            Next
            ' ToArray copies the names into a new array in the order the rows came back.
            Return roles.ToArray()
        End Function

    End Class

End Namespace
