Namespace BaseClasses.Data

    ''' <summary>
    ''' The rules BaseTableNamingManager delegates to: how table unique names, code names, file
    ''' names, connection names and display texts are built from and split into their parts.
    ''' </summary>
    Public Interface ITableNamingPolicy
        ''' <summary>
        ''' Takes no arguments and returns nothing, so any effect it has is on the implementing
        ''' policy's own state.
        ''' </summary>
        Sub Restart()
        Function GetTableCodeNameFromTableUniqueName(ByVal tableUniqueName As String) As String
        Function GetTbfFileNameFromTableUniqueName(ByVal tableUniqueName As String) As String
        ''' <summary>
        ''' There are two overloads. One reads the parts out of an existing unique name. The other
        ''' takes server, database, schema and table separately, the same four parts that
        ''' GetTbfFilePath and the first GetTableUniqueName take.
        ''' </summary>
        Function GetTbfFileName(ByVal tableUniqueName As String) As String
        Function GetTbfFileName(ByVal server As String, ByVal database As String, ByVal schema As String, ByVal table As String) As String
        Function GetTbfFilePath(ByVal server As String, ByVal database As String, ByVal schema As String, ByVal table As String) As String
        Function GetTableUniqueName(ByVal server As String, ByVal database As String, ByVal schema As String, ByVal table As String) As String
        ''' <summary>
        ''' Gives the same kind of result as the overload above, but server and database arrive
        ''' folded into one connection name: the form GetConnectionName produces and the
        ''' FromConnectionName members take apart.
        ''' </summary>
        Function GetTableUniqueName(ByVal connectionName As String, ByVal schema As String, ByVal table As String) As String
        Function GetFolderNameFromTableUniqueName(ByVal tableUniqueName As String) As String
        Function GetMenuNameFromTableUniqueName(ByVal tableUniqueName As String) As String
        ''' <summary>
        ''' The server type goes into the connection name along with the server and database names,
        ''' and GetServerTypeFromConnectionName reads it back as the same ServerType enumeration.
        ''' </summary>
        Function GetConnectionName(ByVal serverName As String, ByVal databaseName As String, ByVal type As Configuration.DatabaseConnection.ServerType) As String
        Function GetConnectionNameFromTableUniqueName(ByVal tableUniqueName As String) As String
        Function GetServerNameFromTableUniqueName(ByVal tableUniqueName As String) As String
        Function GetServerNameFromConnectionName(ByVal connectionName As String) As String
        Function GetServerTypeFromTableUniqueName(ByVal tableUniqueName As String) As Configuration.DatabaseConnection.ServerType
        Function GetServerTypeFromConnectionName(ByVal connectionName As String) As Configuration.DatabaseConnection.ServerType
        Function GetDatabaseNameFromTableUniqueName(ByVal tableUniqueName As String) As String
        Function GetDatabaseNameFromConnectionName(ByVal connectionName As String) As String
        Function GetSchemaNameFromTableUniqueName(ByVal tableUniqueName As String) As String
        ''' <summary>
        ''' Tests the form of the text, so a caller can check a name before handing it to the
        ''' FromTableUniqueName members.
        ''' </summary>
        Function IsTableUniqueName(ByVal name As String) As Boolean
        Function GetTableNameFromTableUniqueName(ByVal tableUniqueName As String) As String
        Function GetTableAndFieldNameFromTableUniqueName(ByVal name As String) As String
        Function GetFROMTableForProforma(ByVal tableUniqueName As String) As String
        Function GetDatabaseAndTableDisplayText(ByVal tableUniqueName As String) As String
        Function GetDatabaseAndServerDisplayText(ByVal server As String, ByVal database As String) As String
        ''' <summary>
        ''' omitSchemaNameIfPossible is a request: the implementation decides when the schema can be
        ''' left out.
        ''' </summary>
        Function GetSchemaAndTableDisplayText(ByVal tableUniqueName As String, ByVal omitSchemaNameIfPossible As Boolean) As String
        Function GetFieldDisplayText(ByVal tableUniqueName As String, ByVal field As String) As String
        ''' <summary>
        ''' This member and the next go the other way, from a code name or a file name back to the
        ''' unique name the other members take.
        ''' </summary>
        Function GetTableUniqueNameFromTableCodeName(ByVal tableCodeName As String) As String
        Function GetTableUniqueNameFromFileName(ByVal fileName As String) As String
    End Interface

    ''' <summary>
    ''' Marks a table class that is used through its one shared instance.
    ''' </summary>
    Public Interface ISingleton
    End Interface

End Namespace
