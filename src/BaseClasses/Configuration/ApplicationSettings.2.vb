Namespace BaseClasses.Configuration

    ''' <summary>
    ''' The members of ApplicationSettings that reach the data and security classes: the user
    ''' table, the connections of the connectionStrings section and the role management.
    ''' </summary>
    Partial Public Class ApplicationSettings

        Public Function GetUserIdentityTable() As IUserTable
            If Not IsNothing(_UserIdentityTable) Then
                Try
                    ' Any failure to create the table or cast it to IUserTable returns Nothing,
                    ' just as an unset key does.
                    Dim ut As IUserTable = CType(BaseClasses.Data.BaseTable.CreateInstance(_UserIdentityTable), IUserTable)
                    Return ut
                Catch
                    Return Nothing
                End Try
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' The connections of the connectionStrings section, one DatabaseConnection each.
        ''' </summary>
        Public Function GetConnections() As ArrayList
            Dim result As New ArrayList()
            For Each settings As System.Configuration.ConnectionStringSettings In System.Configuration.ConfigurationManager.ConnectionStrings
                result.Add(DatabaseConnection.Parse(settings.Name, settings.ConnectionString, settings.ProviderName))
            Next
            Return result
        End Function

        Private Function GetConnection(ByVal connectionName As String) As DatabaseConnection
            Dim settings As System.Configuration.ConnectionStringSettings = System.Configuration.ConfigurationManager.ConnectionStrings(connectionName)
            If IsNothing(settings) Then Return Nothing
            Return DatabaseConnection.Parse(settings.Name, settings.ConnectionString, settings.ProviderName)
        End Function

        ''' <summary>
        ''' Returns a connection string given a connection name specified in the web.config file.
        ''' </summary>
        ''' <param name="connectionName">The connection name of the connection string.</param>
        ''' <param name="includeProvider">True if provider name should be included in the connection string.</param>
        ''' <returns>String</returns>
        Public Function GetConnectionString(ByVal connectionName As String, _
        ByVal includeProvider As Boolean) As String

            Dim connection As DatabaseConnection = GetConnection(connectionName)
            If Not IsNothing(connection) Then
                'return a connection string
                If includeProvider Then Return connection.ToConnectionString()
                Return connection.ToConnectionString(connection.TypeOfConnection, False, False)
            Else
                ' A missing connection returns GetErrMsg_MissingConnectionString's result rather
                ' than throwing.
                Return BaseClasses.Resources.RU.GetErrMsg_MissingConnectionString(connectionName)
            End If
        End Function

        ''' <summary>
        ''' Returns the type of server for specific connection name specified in the web.config file.
        ''' </summary>
        ''' <param name="connectionName">The connection name of the connection string.</param>
        Public Function GetServerType(ByVal connectionName As String) As DatabaseConnection.ServerType

            Dim connection As DatabaseConnection = GetConnection(connectionName)
            If Not IsNothing(connection) Then
                ' UNKNOWN comes back only when the connection is missing.
                Return connection.TypeOfServer
            End If

            Return DatabaseConnection.ServerType.UNKNOWN
        End Function

        Private _CurrentRoleManagement As BaseClasses.Utils.IRolesManagement
        Private _CurrentRoleManagementName As String

        ''' <summary>
        ''' The role management named by the RoleManagement setting: ProprietoryRoles,
        ''' ActiveDirectory (ActiveDirectoryGroups), SharePoint (SharePointGroups), AzMan
        ''' (AzManRoles); NoneRoles for None or any other value.
        ''' </summary>
        Public ReadOnly Property CurrentRoleManagement() As BaseClasses.Utils.IRolesManagement
            Get
                Dim name As String = Me.RoleManagement
                If IsNothing(_CurrentRoleManagement) OrElse name <> _CurrentRoleManagementName Then
                    Select Case name
                        Case "ProprietoryRoles"
                            _CurrentRoleManagement = New BaseClasses.Utils.ProprietoryRoles()
                        Case "ActiveDirectory"
                            _CurrentRoleManagement = New BaseClasses.Utils.ActiveDirectoryGroups()
                        Case "SharePoint"
                            _CurrentRoleManagement = New BaseClasses.Utils.SharePointGroups()
                        Case "AzMan"
                            _CurrentRoleManagement = New BaseClasses.Utils.AzManRoles()
                        Case Else
                            _CurrentRoleManagement = New BaseClasses.Utils.NoneRoles()
                    End Select
                    _CurrentRoleManagementName = name
                End If
                Return _CurrentRoleManagement
            End Get
        End Property

    End Class

End Namespace
