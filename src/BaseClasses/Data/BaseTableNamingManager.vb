Option Strict On
Option Explicit On


Imports BaseClasses.Data
Imports BaseClasses.Resources
Imports System.Web


Namespace BaseClasses.Data

	''' <summary>
	''' Converts a table unique name to a format suitable for
	''' use as a tbf file name, file path, and so on.
	''' </summary>
	''' <remarks></remarks>

    Public Class BaseTableNamingManager

        '''<summary>
        '''This can be used to generate short names for connections, tables, folders, menus, 
        '''etc. that are easier for the user to eyeball, read, and type.
        '''It must be initialized in the Start() method in this class.
        '''This is used in these cases:
        '''1) If the user did not specified a short name for a connection in the project file.
        '''2) If the user did not specify a table file name in the project file (using the "name" attribute.)
        '''3) If the user did not specify a short name for a Folder on the tree of the QBE (left hand control). The person might not have specified this for a folder.
        '''   This is not done if they do not group tables in folders.
        '''4) Currently we do not have the concept of a short-name of a Folder or Menu in the project file. We will continue to generate the short-name
        '''   from the connection and table name. Later, if the BaseClasses.Configuration classes had folders and menus in them, then we would then have to pass something
        ''' in that contained info for these new characteristics.
        '''</summary>
        Protected Shared myTableNamingPolicy As ITableNamingPolicy

		''' <summary>
		''' Must be called soon after app startup. 
		''' </summary>
		''' <remarks>NOTE: This must be called after the DatabaseAccess namespace as been initialized.</remarks>
        Public Shared Sub Start()

			' Every member of this class delegates to this shared policy, so one policy serves the
			' whole AppDomain. It must be assigned before Start or any lookup runs, or the call
			' throws NullReferenceException.
			myTableNamingPolicy.Restart()

		End Sub

        ''' <summary>
        ''' Returns the code name to be used for a given table unique name.
        ''' </summary>
        ''' <param name="tableUniqueName"></param>
        ''' <returns></returns>
        Public Shared Function GetTableCodeNameFromTableUniqueName(ByVal tableUniqueName As String) As String
            ' Maps one way; GetTableUniqueNameFromTableCodeName maps back.
            Return myTableNamingPolicy.GetTableCodeNameFromTableUniqueName(tableUniqueName)
        End Function

        ''' <summary>
		''' Returns the file name of the tbf file name for a given table.
		''' </summary>
		''' <param name="tableName"></param>
		''' <returns></returns>
        Private Shared Function GetTbfFileNameByNamingPolicy(ByVal tableName As String) As String

            ' Calls the same policy method as the public GetTbfFileNameFromTableUniqueName, so
            ' both return the same result.
            Return myTableNamingPolicy.GetTbfFileNameFromTableUniqueName(tableName)

		End Function

		''' <summary>
		''' Returns the file name of the tbf file name for a given table.
		''' </summary>
		''' <param name="tableUniqueName"></param>
		''' <returns></returns>
		''' <remarks>This value is calculated using the config file's generic characteristic. 
		''' That is, if the tbf file name is overridden at the table level then this value is not used as the tbf file name.
		''' The value returned here should however be saved in the newly generated table level config file. Then, if a user
		''' should choose to override this at the config file table level, then the value here defaulted by the config table will be 
		''' obsolete. 
		''' That is, developers should should ignore the value stored in the tbf file, if the tbf is overridden at hte config file level.
		''' The value in the tbf file should only be used when its in the default generic level (hopefully this will be an invariant.</remarks>
		Public Shared Function GetTbfFileName(ByVal tableUniqueName As String) As String
			' Keyed by the table unique name; the four-part overload below builds the name from
			' its parts.
			Return myTableNamingPolicy.GetTbfFileName(tableUniqueName)
		End Function

		''' <summary>
		''' Returns the file name of the tbf file name for a given table.
		''' </summary>
		''' <param name="server"></param>
		''' <param name="database"></param>
		''' <param name="schema"></param>
		''' <param name="table"></param>
		''' <returns></returns>
		''' <remarks>This value is calculated using the config file's generic characteristic. 
		''' That is, if the tbf file name is overridden at the table level then this value is not used as the tbf file name.
		''' The value returned here should however be saved in the newly generated table level config file. Then, if a user
		''' should choose to override this at the config file table level, then the value here defaulted by the config table will be 
		''' obsolete. 
		''' That is, developers should should ignore the value stored in the tbf file, if the tbf is overridden at hte config file level.
		''' The value in the tbf file should only be used when its in the default generic level (hopefully this will be an invariant.</remarks>
		Public Shared Function GetTbfFileName(ByVal server As String, ByVal database As String, ByVal schema As String, ByVal table As String) As String
			' Same result as the one-argument overload when the four parts make up the unique name
			' passed there, as long as the policy keeps the two consistent.
			Return myTableNamingPolicy.GetTbfFileName(server, database, schema, table)
		End Function

        ''' <summary>
        ''' Returns the file path relative to the base project folder to the tbf file for a given table.
        ''' </summary>
        ''' <param name="server"></param>
        ''' <param name="database"></param>
        ''' <param name="schema"></param>
        ''' <param name="table"></param>
        ''' <returns></returns>
        Public Shared Function GetTbfFilePath(ByVal server As String, _
       ByVal database As String, _
       ByVal schema As String, _
       ByVal table As String) As String
            ' Gives the path relative to the base project folder, not just the file name.
            Return myTableNamingPolicy.GetTbfFilePath(server, database, schema, table)
        End Function

        ''' <summary>
        ''' Builds the unique name from server and database parts.
        ''' </summary>
        Public Shared Function GetTableUniqueName(ByVal server As String, ByVal database As String, ByVal schema As String, ByVal table As String) As String
            Return myTableNamingPolicy.GetTableUniqueName(server, database, schema, table)
        End Function

        ''' <summary>
        ''' Builds the unique name from a connection name, which stands for a server and database
        ''' pair.
        ''' </summary>
        Public Shared Function GetTableUniqueName(ByVal connectionName As String, ByVal schema As String, ByVal table As String) As String
            Return myTableNamingPolicy.GetTableUniqueName(connectionName, schema, table)
        End Function

        ''' <summary>
        ''' Returns a table's folder name when given its table unique name.
        ''' </summary>
        ''' <param name="tableUniqueName"></param>
        ''' <returns></returns>
        Public Shared Function GetFolderNameFromTableUniqueName(ByVal tableUniqueName As String) As String
            ' Folder and menu names come from the table unique name through the policy.
            Return myTableNamingPolicy.GetFolderNameFromTableUniqueName(tableUniqueName)
        End Function

        ''' <summary>
        ''' Returns a table's menu name when given its table unique name.
        ''' </summary>
        ''' <param name="tableUniqueName"></param>
        ''' <returns></returns>
        Public Shared Function GetMenuNameFromTableUniqueName(ByVal tableUniqueName As String) As String
            Return myTableNamingPolicy.GetMenuNameFromTableUniqueName(tableUniqueName)
        End Function

        Public Shared Function GetTbfFileNameFromTableUniqueName(ByVal tableUniqueName As String) As String
            Return myTableNamingPolicy.GetTbfFileNameFromTableUniqueName(tableUniqueName)
        End Function

        ''' <summary>
        ''' The server type goes to the policy along with the names, so the same server and database
        ''' may yield different connection names for different types.
        ''' </summary>
        Public Shared Function GetConnectionName(ByVal serverName As String, ByVal databaseName As String, ByVal type As Configuration.DatabaseConnection.ServerType) As String
            Return myTableNamingPolicy.GetConnectionName(serverName, databaseName, type)
        End Function

        Public Shared Function GetConnectionNameFromTableUniqueName(ByVal tableUniqueName As String) As String
            Return myTableNamingPolicy.GetConnectionNameFromTableUniqueName(tableUniqueName)
        End Function

        Public Shared Function GetServerNameFromTableUniqueName(ByVal tableUniqueName As String) As String
            Return myTableNamingPolicy.GetServerNameFromTableUniqueName(tableUniqueName)
        End Function

        Public Shared Function GetServerNameFromConnectionName(ByVal connectionName As String) As String
            Return myTableNamingPolicy.GetServerNameFromConnectionName(connectionName)
        End Function

        Public Shared Function GetServerTypeFromTableUniqueName(ByVal tableUniqueName As String) As Configuration.DatabaseConnection.ServerType
            Return myTableNamingPolicy.GetServerTypeFromTableUniqueName(tableUniqueName)
        End Function

        Public Shared Function GetServerTypeFromConnectionName(ByVal connectionName As String) As Configuration.DatabaseConnection.ServerType
            Return myTableNamingPolicy.GetServerTypeFromConnectionName(connectionName)
        End Function

        Public Shared Function GetDatabaseNameFromTableUniqueName(ByVal tableUniqueName As String) As String
            Return myTableNamingPolicy.GetDatabaseNameFromTableUniqueName(tableUniqueName)
        End Function

        Public Shared Function GetDatabaseNameFromConnectionName(ByVal connectionName As String) As String
            Return myTableNamingPolicy.GetDatabaseNameFromConnectionName(connectionName)
        End Function

        Public Shared Function GetSchemaNameFromTableUniqueName(ByVal tableUniqueName As String) As String
            Return myTableNamingPolicy.GetSchemaNameFromTableUniqueName(tableUniqueName)
        End Function

        ''' <summary>
        ''' Lets callers check a string before passing it to the FromTableUniqueName methods.
        ''' </summary>
        Public Shared Function IsTableUniqueName(ByVal name As String) As Boolean
            Return myTableNamingPolicy.IsTableUniqueName(name)
        End Function

        Public Shared Function GetTableNameFromTableUniqueName(ByVal tableUniqueName As String) As String
            Return myTableNamingPolicy.GetTableNameFromTableUniqueName(tableUniqueName)
        End Function

        ''' <summary>
        ''' The argument is passed through as it is; what form it takes is up to the policy.
        ''' </summary>
        Public Shared Function GetTableAndFieldNameFromTableUniqueName(ByVal name As String) As String
            Return myTableNamingPolicy.GetTableAndFieldNameFromTableUniqueName(name)
        End Function

        Public Shared Function GetFROMTableForProforma(ByVal tableUniqueName As String) As String
            Return myTableNamingPolicy.GetFROMTableForProforma(tableUniqueName)
        End Function

        Public Shared Function GetDatabaseAndTableDisplayText(ByVal tableUniqueName As String) As String
            Return myTableNamingPolicy.GetDatabaseAndTableDisplayText(tableUniqueName)
        End Function

        Public Shared Function GetDatabaseAndServerDisplayText(ByVal server As String, ByVal database As String) As String
            Return myTableNamingPolicy.GetDatabaseAndServerDisplayText(server, database)
        End Function

        Public Shared Function GetSchemaAndTableDisplayText(ByVal tableUniqueName As String, _
                                                            Optional ByVal omitSchemaNameIfPossible As Boolean = False) As String
            ' omitSchemaNameIfPossible only asks; the policy decides whether the schema can be
            ' left out.
            Return myTableNamingPolicy.GetSchemaAndTableDisplayText(tableUniqueName, omitSchemaNameIfPossible)

        End Function

        Public Shared Function GetFieldDisplayText(ByVal tableUniqueName As String, ByVal field As String) As String
            Return myTableNamingPolicy.GetFieldDisplayText(tableUniqueName, field)
        End Function

        ''' <summary>
        ''' Returns the table unique name for a given table code name.
        ''' </summary>
        ''' <param name="tableCodeName"></param>
        ''' <returns></returns>
        Public Shared Function GetTableUniqueNameFromTableCodeName(ByVal tableCodeName As String) As String
            Return myTableNamingPolicy.GetTableUniqueNameFromTableCodeName(tableCodeName)
        End Function

        ''' <summary>
        ''' The argument is passed to the policy's file-name lookup.
        ''' </summary>
        Public Shared Function GetTableUniqueNameFromFileName(ByVal tableCodeName As String) As String
            Return myTableNamingPolicy.GetTableUniqueNameFromFileName(tableCodeName)
        End Function
    End Class

    ' Pair object
    ' A combination of string name and matched display string
    '
    Public Class NameAndDisplay
        ''' <summary>
        ''' Both values are stored exactly as given, Nothing included, and never change afterwards.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal displayText As String)
            _name = name
            _displayText = displayText
        End Sub

        Public ReadOnly Property [Name]() As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property [DisplayText]() As String
            Get
                Return _displayText
            End Get
        End Property

        Private _name As String
        Private _displayText As String
    End Class
End Namespace
