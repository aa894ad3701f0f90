' Models a database connection as a case-insensitive table of connection-string elements and
' derives typed settings from it. Parse splits a raw string into the Elements table. The
' properties then read and write single keys, infer the server type and the client type, and
' resolve relative file paths for file-based databases. ToConnectionString rebuilds a string in a
' fixed element order for a chosen client type, and ToConfigurationString does the same while
' keeping the path as first written. The server type and the resolved server path are cached, and
' several setters write only when the server type already matches, so settle the server type
' before using those setters.
Imports System.Data.OleDb
Imports System.Globalization
Imports System.IO

Namespace BaseClasses.Configuration
''' <summary>
''' Instances order by name, database, server, security mode and user through CompareTo, so a list
''' of connections can be sorted with the standard sort routines.
''' </summary>
Public Class DatabaseConnection
    Implements IComparable

#Region "Constants and Settings"

    '
    ' Connection types
    '
    Public Enum ConnectionType
        ''' <summary>
        ''' UNKNOWN is also what the parameterless ToConnectionString passes, which selects the
        ''' generic branch that keeps Provider and Driver elements largely as found.
        ''' </summary>
        UNKNOWN = -1
        SQLCLIENT = 1
        ORACLECLIENT = 2
        OLEDB = 3
        ODBC = 4
        MYSQLCLIENT = 5
        SQLCECLIENT = 6
    End Enum

    '
    ' Server types
    '
    Public Enum ServerType
        ''' <summary>
        ''' TypeOfServer treats zero or below as not yet determined. That includes UNKNOWN and the 0
        ''' that TypeStringToServerType returns for text it does not recognise.
        ''' </summary>
        UNKNOWN = -1
        MS_SQL_SERVER = 1
        ORACLE = 2
        MS_ACCESS = 3
        MYSQL = 4
        ANSI_STD = 5
        MS_SQL_AZURE = 6
        MS_SQL_SERVER_CE = 7
        Firebird = 8
        ''' <summary>
        ''' Other names for the types above, as the adapter and table-definition code spells them.
        ''' </summary>
        MICROSOFTSQLSERVER2003 = MS_SQL_SERVER
        ''' <summary>
        ''' These aliases share the numeric value of their base member, so comparisons and Select
        ''' Case branches treat them as identical; ServerTypeToString(ServerType.SqlServer), for
        ''' example, returns the SQL Server text.
        ''' </summary>
        MICROSOFTSQLSERVER2005 = MS_SQL_SERVER
        MICROSOFTSQLSERVER2008 = MS_SQL_SERVER
        SqlServer = MS_SQL_SERVER
        MICROSOFTACCESS2003 = MS_ACCESS
        Access = MS_ACCESS
        SQLCE = MS_SQL_SERVER_CE
    End Enum

    Public Delegate Function ShouldGenerateStoreProceduresDelegate(ByVal dbconn As DatabaseConnection) As Boolean

    '
    ' Modes for accessing Microsoft Access databases
    '
    Public Const MODE_UNKNOWN As String = "0"
    ''' <summary>
    ''' The values are strings because they go straight into the Mode and Jet OLEDB:Database Locking
    ''' Mode elements; the TypeOfServer setter uses MODE_READ_ONLY and MODE_SHARE_DENY_NONE as the
    ''' Access defaults.
    ''' </summary>
    Public Const MODE_READ_ONLY As String = "1"
    Public Const MODE_WRITE_ONLY As String = "2"
    Public Const MODE_READ_WRITE As String = "3"
    Public Const MODE_SHARE_DENY_READ As String = "4"
    Public Const MODE_SHARE_DENY_WRITE As String = "8"
    Public Const MODE_SHARE_EXCLUSIVE As String = "12"
    Public Const MODE_SHARE_DENY_NONE As String = "16"

    '
    ' Constants for given OLE DB provider strings
    '
    Public Const MS_ACCESS_PROVIDER_OLEDB_4_0 As String = "Microsoft.Jet.OLEDB.4.0"
    ''' <summary>
    ''' DatabaseServer's setter chooses between these by file extension, and ServerTypeToProvider
    ''' picks Jet 4.0 only for a path ending in .mdb.
    ''' </summary>
    Public Const MS_ACCESS_PROVIDER_OLEDB_12_0 As String = "Microsoft.ACE.OLEDB.12.0"
    Public Const MS_SQL_SERVER_CE_OLEDB_3_5 As String = "Microsoft.SQLSERVER.CE.OLEDB.3.5"

    '
    ' Elements in a connection string
    '
    Private Const _elementProvider As String = "Provider"
    Private Const _elementDriver As String = "Driver"
    Private Const _elementDataSource As String = "Data Source"
    Private Const _elementServer As String = "Server"
    Private Const _elementDbq As String = "Dbq"
    Private Const _elementDatabase As String = "Database"
    Private Const _elementInitialCatalog As String = "Initial Catalog"
    Private Const _elementTrustedConnection As String = "Trusted_Connection"
    Private Const _elementIntegratedSecurity As String = "Integrated Security"
    Private Const _elementUserId As String = "User Id"
    Private Const _elementUid As String = "Uid"
    Private Const _elementPassword As String = "Password"
    Private Const _elementPwd As String = "Pwd"
    Private Const _elementJetDatabasePassword As String = "Jet OLEDB:Database Password"
    Private Const _elementJetSystemDatabase As String = "Jet OLEDB:System Database"
    Private Const _elementJetDatabaseLockingMode As String = "Jet OLEDB:Database Locking Mode"
    Private Const _elementJetMode As String = "Mode"
    Private Const _elementPort As String = "Port"
    Private Const _elementMetadata As String = "metadata"
    ''' <summary>
    ''' Parse tests for this name with a case-sensitive Contains, so the quoted inner string is
    ''' split specially only when the name is written in lowercase, as here.
    ''' </summary>
    Private Const _elementProviderConnectionString As String = "provider connection string"
    Private Const _elementMultipleActiveResultSets As String = "MultipleActiveResultSets"
    Private Const _elementSSCEDatabasePassword As String = "SSCE:Database Password"

#End Region

#Region "Member Variables"
    ''' <summary>
    ''' Maps lowercased element names to raw string values. ToConnectionString looks up metadata and
    ''' provider connection string without lowercasing, which works only because those constants are
    ''' already lowercase.
    ''' </summary>
    Private _Elements As Hashtable
    Private _ShouldGenerateStoredProceduresMethod As ShouldGenerateStoreProceduresDelegate
    Private _ShouldGenerateStoredProcedures As Boolean
#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Returns the live table, so callers that add keys directly must lowercase them to stay
    ''' visible to GetProperty.
    ''' </summary>
    Public ReadOnly Property Elements() As Hashtable
        Get
            Return _Elements
        End Get
    End Property

    Public Property ConnectionName As String
    Public Property ConnectionString As String
    ''' <summary>
    ''' Holds the ADO.NET provider name supplied alongside the string, separate from the Provider
    ''' element inside it; TypeOfConnection and TypeOfServer consult it before the elements.
    ''' </summary>
    Public Property ConnectionProvider As String
    ''' <summary>
    ''' Resolves in layers. A recognised ConnectionProvider wins, and for System.Data.EntityClient
    ''' the inner Provider element decides. Otherwise any Provider element means OLEDB unless it
    ''' names a managed client, a Driver element means ODBC, and finally the server type picks the
    ''' client, defaulting to ODBC. Example: no ConnectionProvider, Provider or Driver, with
    ''' TypeOfServer MS_SQL_AZURE, gives SQLCLIENT.
    ''' </summary>
    Public ReadOnly Property TypeOfConnection As ConnectionType
        Get
            If Not Me.ConnectionProvider Is Nothing Then
                Select Case Me.ConnectionProvider
                    Case "System.Data.OleDb"
                        Return ConnectionType.OLEDB
                    Case "System.Data.SqlClient"
                        Return ConnectionType.SQLCLIENT
                    Case "System.Data.SqlServerCe"
                        Return ConnectionType.SQLCECLIENT
                    Case "MySql.Data.MySqlClient"
                        Return ConnectionType.MYSQLCLIENT
                    Case "System.Data.OracleClient"
                        Return ConnectionType.ORACLECLIENT
                    Case "System.Data.EntityClient"
                        ' An EntityClient connection whose Provider element is missing or
                        ' unrecognised leaves this Select and falls through to the checks below.
                        Select Case Me.Provider
                            Case "System.Data.SqlClient"
                                Return ConnectionType.SQLCLIENT
                            Case "System.Data.SqlServerCe"
                                Return ConnectionType.SQLCECLIENT
                            Case "System.Data.MySqlClient", "MySql.Data.MySqlClient"
                                Return ConnectionType.MYSQLCLIENT
                            Case "System.Data.OracleClient"
                                Return ConnectionType.ORACLECLIENT
                        End Select
                End Select
            End If
            'handle EF provider values
            If Not IsNothing(Provider) Then
                Select Case Provider
                    Case "System.Data.SqlClient"
                        Return ConnectionType.SQLCLIENT
                    Case "System.Data.SqlServerCe"
                        Return ConnectionType.SQLCECLIENT
                    Case "System.Data.MySqlClient", "MySql.Data.MySqlClient"
                        Return ConnectionType.MYSQLCLIENT
                    Case "System.Data.OracleClient"
                        Return ConnectionType.ORACLECLIENT
                    Case Else
                        ' Any other provider text, such as a Jet or ACE name, is taken as an OLE
                        ' DB provider.
                        Return ConnectionType.OLEDB
                End Select
            ElseIf Not IsNothing(Driver) Then
                Return ConnectionType.ODBC
            ElseIf Me.TypeOfServer = Configuration.DatabaseConnection.ServerType.MS_SQL_SERVER _
                Or TypeOfServer = Configuration.DatabaseConnection.ServerType.MS_SQL_AZURE Then
                Return ConnectionType.SQLCLIENT
            ElseIf TypeOfServer = Configuration.DatabaseConnection.ServerType.MS_SQL_SERVER_CE Then
                Return ConnectionType.SQLCECLIENT
            ElseIf TypeOfServer = Configuration.DatabaseConnection.ServerType.ORACLE Then
                Return ConnectionType.ORACLECLIENT
            ElseIf TypeOfServer = Configuration.DatabaseConnection.ServerType.MYSQL Then
                Return ConnectionType.MYSQLCLIENT
            Else
                Return ConnectionType.ODBC
            End If
        End Get
    End Property

    ''' <summary>
    ''' Caches the inferred type; zero or below means not yet determined, which is also what the
    ''' constructors start from.
    ''' </summary>
    Private _TypeOfServer As ServerType
    Public Property TypeOfServer As ServerType
        Get
            ' Only a positive cached value short-circuits, so a 0 stored after an unrecognised
            ' provider text is recomputed on every read.
            If Not IsNothing(_TypeOfServer) AndAlso _TypeOfServer > 0 Then
                Return _TypeOfServer
            End If

            ' The Data Source checks run before the provider checks, so Data
            ' Source=x.database.windows.net yields MS_SQL_AZURE even when a System.Data.SqlClient
            ' provider alone would give MS_SQL_SERVER.
            If Me.Elements.ContainsKey(_elementDataSource.ToLower(CultureInfo.InvariantCulture)) AndAlso Me.GetProperty(_elementDataSource).ToLower(CultureInfo.InvariantCulture).Contains("database.windows.net") Then
                _TypeOfServer = ServerType.MS_SQL_AZURE
                Return _TypeOfServer
            End If
            ' This is a case-insensitive substring test, so a Data Source containing .sdf anywhere
            ' counts as a Compact database.
            If Me.Elements.ContainsKey(_elementDataSource.ToLower(CultureInfo.InvariantCulture)) AndAlso Me.GetProperty(_elementDataSource).ToLower(CultureInfo.InvariantCulture).Contains(".sdf") Then
                _TypeOfServer = ServerType.MS_SQL_SERVER_CE
                Return _TypeOfServer
            End If

            '
            ' For SQL connections, the TypeOfServer is based on the Provider
            '
            If Not Me.ConnectionProvider = "" Then
                ' The mapped value is returned even when it is 0, so a non-empty but unrecognised
                ' ConnectionProvider stops the Provider and Driver checks below from running.
                _TypeOfServer = TypeStringToServerType(Me.ConnectionProvider)
                Return _TypeOfServer
            End If

            If Not Me.Provider = "" Then
                _TypeOfServer = TypeStringToServerType(Me.Provider)
                Return _TypeOfServer
            End If

            '
            ' For ODBC connections, the TypeOfServer is based on the Driver
            '
            If Not Me.Driver = "" Then
                _TypeOfServer = TypeStringToServerType(Me.Driver)
                Return _TypeOfServer
            End If

            '
            ' Guess the server type based on the components in the connection string
            '
            If Me.Elements.ContainsKey(_elementTrustedConnection.ToLower(CultureInfo.InvariantCulture)) Then
                _TypeOfServer = ServerType.MS_SQL_SERVER
            ElseIf Me.Elements.ContainsKey(_elementPort.ToLower(CultureInfo.InvariantCulture)) Then
                _TypeOfServer = ServerType.MYSQL
            ElseIf Me.Elements.ContainsKey(_elementDataSource.ToLower(CultureInfo.InvariantCulture)) Then
                _TypeOfServer = ServerType.ORACLE
            Else
                _TypeOfServer = ServerType.ANSI_STD
            End If
            Return _TypeOfServer
        End Get
        Set(value As ServerType)
            ' The field is assigned before the defaults because the LockingMode, Mode and Port
            ' setters ignore values unless TypeOfServer already matches.
            _TypeOfServer = value
            If value = ServerType.MS_ACCESS Then
                ' Defaults are added only when the element is absent, so values parsed from an
                ' existing string survive.
                If IsNothing(LockingMode) Then
                    LockingMode = MODE_READ_ONLY
                End If
                If IsNothing(Mode) Then
                    Mode = MODE_SHARE_DENY_NONE
                End If
            ElseIf value = ServerType.MYSQL Then
                If IsNothing(Port) Then
                    ' 3306 is the standard MySQL port.
                    Port = "3306"
                End If
            End If
        End Set
    End Property

    Public Property Provider As String
        Get
            Return Me.GetProperty(_elementProvider)
        End Get
        Set(value As String)
            ' Storing Nothing removes the element. A non-null value re-derives the cached server
            ' type directly, bypassing the TypeOfServer setter and its Access and MySQL defaults.
            Me.SetProperty(_elementProvider, value)
            If Not IsNothing(value) Then
                Me._TypeOfServer = TypeStringToServerType(value)
            End If
        End Set
    End Property

    Public Property Driver As String
        Get
            Return Me.GetProperty(_elementDriver)
        End Get
        Set(value As String)
            ' Works like Provider: the driver name re-derives the cached server type, for example
            ' MySQL ODBC 3.51 Driver gives MYSQL.
            Me.SetProperty(_elementDriver, value)
            If Not IsNothing(value) Then
                Me._TypeOfServer = TypeStringToServerType(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Caches the resolved path or server name; the next field keeps the Data Source text as
    ''' written whenever that text had to be resolved, for ToConnectionString with useOriginalPath.
    ''' </summary>
    Private _DatabaseServer As String
    Private _OriginalDatabaseServer As String
    Public Property DatabaseServer As String
        Get
            If Not IsNothing(_DatabaseServer) Then
                Return _DatabaseServer
            End If

            If Me.Elements.ContainsKey(_elementDataSource.ToLower(CultureInfo.InvariantCulture)) Then
                Dim server As String = Me.GetProperty(_elementDataSource)
                ' Access and Compact paths are resolved only when ApplicationDirectory is not
                ' Nothing and the text either starts with a dot or has no colon and does not start
                ' with '<'. So App_Data\db.mdb and .\db.mdb are resolved, while C:\db.mdb and
                ' <name> stay as written. ApplicationDirectory must be set even inside a web
                ' request, where the mapped web root then serves as the base.
                If (TypeOfServer = ServerType.MS_ACCESS Or TypeOfServer = ServerType.MS_SQL_SERVER_CE) _
                        AndAlso Not (Not server.StartsWith(".", StringComparison.InvariantCulture) _
                        AndAlso (server.Contains(":") OrElse server.StartsWith("<", StringComparison.InvariantCulture)) _
                        OrElse IsNothing(Me.ApplicationDirectory)) Then
                    _OriginalDatabaseServer = server
                    Dim appDir As String = Nothing
                    ' Inside a web request the base is the mapped application root with one
                    ' trailing backslash removed; outside one it is ApplicationDirectory.
                    If Not IsNothing(System.Web.HttpContext.Current) Then
                        appDir = System.Web.HttpContext.Current.Server.MapPath(ApplicationSettings.Current.AppRootPath)
                        If appDir.EndsWith("\", StringComparison.InvariantCulture) Then
                            appDir = appDir.Substring(0, appDir.Length - 1)
                        End If
                    Else
                        appDir = ApplicationDirectory
                    End If
                    If IsNothing(appDir) Then
                        appDir = ""
                    End If
                    server = Utils.FileUtils.GetFullPathFromRelativePath(appDir, server)
                End If
                ' Capitalisation is corrected only for paths containing ':\'; any exception is
                ' ignored and the uncorrected path is kept.
                Try
                    If server.Contains(":\") Then
                        server = Utils.FileUtils.GetProperFilePathCapitalization(server)
                    End If
                Catch ex As Exception
                End Try
                ' Only the Data Source branch is cached; a Server element is read fresh on every
                ' call.
                _DatabaseServer = server
                Return _DatabaseServer
            ElseIf Me.Elements.ContainsKey(_elementServer.ToLower(CultureInfo.InvariantCulture)) Then
                Return Me.GetProperty(_elementServer)
            End If

            Return Nothing
        End Get
        Set(value As String)
            ' The value goes under whichever key the string already uses. Clearing both caches
            ' makes the getter resolve the new path again.
            If Me.Elements.ContainsKey(_elementServer.ToLower(CultureInfo.InvariantCulture)) Then
                Me.SetProperty(_elementServer, value)
            Else
                Me.SetProperty(_elementDataSource, value)
            End If

            _DatabaseServer = Nothing
            _OriginalDatabaseServer = Nothing

            ' The extension tests are case-sensitive, so DB.MDB sets no provider. A match sets
            ' Provider, which also re-derives the server type; for example, a .accdb path gives
            ' the ACE 12.0 provider and MS_ACCESS.
            If value.EndsWith(".mdb", StringComparison.InvariantCulture) Then
                Provider = MS_ACCESS_PROVIDER_OLEDB_4_0
            ElseIf value.EndsWith(".accdb", StringComparison.InvariantCulture) Then
                Provider = MS_ACCESS_PROVIDER_OLEDB_12_0
            ElseIf value.EndsWith(".sdf", StringComparison.InvariantCulture) Then
                Provider = MS_SQL_SERVER_CE_OLEDB_3_5
            End If

        End Set
    End Property

    ''' <summary>
    ''' Every type returns DatabaseServer except MySQL, which appends the port: db1 with 3306 gives
    ''' db1:3306, and a missing port leaves a trailing colon.
    ''' </summary>
    Public ReadOnly Property DatabaseServerDisplayName() As String
        Get
            If Me.TypeOfServer = ServerType.MS_ACCESS Or Me.TypeOfServer = ServerType.MS_SQL_SERVER_CE Then
                Return Me.DatabaseServer
            ElseIf Me.TypeOfServer = ServerType.MS_SQL_SERVER Then
                Return Me.DatabaseServer
            ElseIf Me.TypeOfServer = ServerType.MS_SQL_AZURE Then
                Return Me.DatabaseServer
            ElseIf Me.TypeOfServer = ServerType.ORACLE Then
                Return Me.DatabaseServer
            ElseIf Me.TypeOfServer = ServerType.MYSQL Then
                Return Me.DatabaseServer & ":" & Me.Port
            End If

            Return Me.DatabaseServer
        End Get
    End Property

    ''' <summary>
    ''' Initial Catalog is preferred over Database. Without either, Access and Compact use the file
    ''' name of the resolved path (C:\Data\Sales.mdb gives Sales.mdb), and Oracle uses the server
    ''' name itself.
    ''' </summary>
    Public Property DatabaseName As String
        Get
            If Me.Elements.ContainsKey(_elementInitialCatalog.ToLower(CultureInfo.InvariantCulture)) Then
                Return Me.GetProperty(_elementInitialCatalog)
            ElseIf Me.Elements.ContainsKey(_elementDatabase.ToLower(CultureInfo.InvariantCulture)) Then
                Return Me.GetProperty(_elementDatabase)
            ElseIf (TypeOfServer = ServerType.MS_ACCESS) Or (TypeOfServer = ServerType.MS_SQL_SERVER_CE) Then
                Return System.IO.Path.GetFileName(Me.DatabaseServerDisplayName)
            ElseIf TypeOfServer = ServerType.ORACLE Then
                Return Me.DatabaseServerDisplayName
            End If

            Return Nothing
        End Get
        Set(value As String)
            ' Writes under Initial Catalog only when the string already used that spelling.
            If Me.Elements.ContainsKey(_elementInitialCatalog.ToLower(CultureInfo.InvariantCulture)) Then
                Me.SetProperty(_elementInitialCatalog, value)
            Else
                Me.SetProperty(_elementDatabase, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Integrated Security is checked before Trusted_Connection. The values yes, true and sspi in
    ''' any case count as true; any other value, or no key at all, counts as false.
    ''' </summary>
    Public Property IntegratedSecurity As Boolean
        Get
            If Me.Elements.ContainsKey(_elementIntegratedSecurity.ToLower(CultureInfo.InvariantCulture)) Then
                If Me.GetProperty(_elementIntegratedSecurity).ToLower(CultureInfo.InvariantCulture) = "yes" _
                  Or Me.GetProperty(_elementIntegratedSecurity).ToLower(CultureInfo.InvariantCulture) = "true" _
                  Or Me.GetProperty(_elementIntegratedSecurity).ToLower(CultureInfo.InvariantCulture) = "sspi" Then
                    Return True
                Else
                    Return False
                End If
            ElseIf Me.Elements.ContainsKey(_elementTrustedConnection.ToLower(CultureInfo.InvariantCulture)) Then
                If Me.GetProperty(_elementTrustedConnection).ToLower(CultureInfo.InvariantCulture) = "yes" _
                  Or Me.GetProperty(_elementTrustedConnection).ToLower(CultureInfo.InvariantCulture) = "true" _
                  Or Me.GetProperty(_elementTrustedConnection).ToLower(CultureInfo.InvariantCulture) = "sspi" Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            ' SQL Server and Azure get Trusted_Connection even when no security key exists yet,
            ' which matches what ToConnectionString emits for them; other types get Integrated
            ' Security unless a Trusted_Connection key is already present.
            If Me.Elements.ContainsKey(_elementTrustedConnection.ToLower(CultureInfo.InvariantCulture)) Then
                Me.SetProperty(_elementTrustedConnection, IIf(value, "yes", "no"))
            ElseIf TypeOfServer = ServerType.MS_SQL_SERVER _
            Or TypeOfServer = ServerType.MS_SQL_AZURE Then
                Me.SetProperty(_elementTrustedConnection, IIf(value, "yes", "no"))
            Else
                Me.SetProperty(_elementIntegratedSecurity, IIf(value, "yes", "no"))
            End If
        End Set
    End Property

    Public Property UserName As String
        Get
            ' Uid is read only when User Id is absent, but the setter always writes User Id. After
            ' a set on a Uid-style string the new value wins on read, and ToConnectionString emits
            ' only User Id.
            If Not Me.Elements.ContainsKey(_elementUserId.ToLower(CultureInfo.InvariantCulture)) Then Return Me.GetProperty(_elementUid)
            Return Me.GetProperty(_elementUserId)
        End Get
        Set(value As String)
            Me.SetProperty(_elementUserId, value)
        End Set
    End Property

    ''' <summary>
    ''' Password is preferred on read; writes keep the Pwd spelling when that key exists, so the
    ''' label ToConnectionString writes stays the same.
    ''' </summary>
    Public Property Password As String
        Get
            If Me.Elements.ContainsKey(_elementPassword.ToLower(CultureInfo.InvariantCulture)) Then
                Return Me.GetProperty(_elementPassword)
            ElseIf Me.Elements.ContainsKey(_elementPwd.ToLower(CultureInfo.InvariantCulture)) Then
                Return Me.GetProperty(_elementPwd)
            End If
            Return Nothing
        End Get
        Set(value As String)
            If Me.Elements.ContainsKey(_elementPwd.ToLower(CultureInfo.InvariantCulture)) Then
                Me.SetProperty(_elementPwd, value)
            Else
                Me.SetProperty(_elementPassword, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The key depends on the server type at the moment of the call, so changing the type between a
    ''' set and a get can hide the stored value.
    ''' </summary>
    Public Property DatabasePassword As String
        Get
            If Me.TypeOfServer = ServerType.MS_SQL_SERVER_CE Then
                Return Me.GetProperty(_elementSSCEDatabasePassword)
            End If
            Return Me.GetProperty(_elementJetDatabasePassword)
        End Get
        Set(value As String)
            If Me.TypeOfServer = ServerType.MS_SQL_SERVER_CE Then
                Me.SetProperty(_elementSSCEDatabasePassword, value)
            Else
                Me.SetProperty(_elementJetDatabasePassword, value)
            End If
        End Set
    End Property

    Public Property SystemDatabase As String
        Get
            Return Me.GetProperty(_elementJetSystemDatabase)
        End Get
        Set(value As String)
            ' This setter and the LockingMode and Mode setters ignore the value unless
            ' TypeOfServer is already MS_ACCESS; the Port setter does the same for MYSQL.
            If Me.TypeOfServer = ServerType.MS_ACCESS Then _
                Me.SetProperty(_elementJetSystemDatabase, value)
        End Set
    End Property

    Public Property LockingMode As String
        Get
            Return Me.GetProperty(_elementJetDatabaseLockingMode)
        End Get
        Set(value As String)
            If Me.TypeOfServer = ServerType.MS_ACCESS Then _
                Me.SetProperty(_elementJetDatabaseLockingMode, value)
        End Set
    End Property

    Public Property Mode As String
        Get
            Return Me.GetProperty(_elementJetMode)
        End Get
        Set(value As String)
            If Me.TypeOfServer = ServerType.MS_ACCESS Then _
                Me.SetProperty(_elementJetMode, value)
        End Set
    End Property

    Public Property Port As String
        Get
            Return Me.GetProperty(_elementPort)
        End Get
        Set(value As String)
            If Me.TypeOfServer = ServerType.MYSQL Then _
                Me.SetProperty(_elementPort, value)
        End Set
    End Property

    Private _AppType As String = ""
    Public Property AppType As String
        Get
            If _AppType.Length > 0 Then
                Return _AppType
            End If
            Return "Web Site"
        End Get
        Set(value As String)
            _AppType = value
        End Set
    End Property

    ''' <summary>
    ''' Reading only reports whether a metadata element exists; setting False changes nothing.
    ''' </summary>
    Public Property UsesEntityFramework As Boolean
        Get
            Return Me.Elements.ContainsKey(_elementMetadata.ToLower(CultureInfo.InvariantCulture))
        End Get
        Set(value As Boolean)
            If value Then
                If AppType.Contains("Web Application") Then
                    Me.SetProperty(_elementMetadata, "~\Data Access Layer\bin\<DB>Model.ssdl|~\Data Access Layer\bin\<DB>Model.csdl|~\Data Access Layer\bin\<DB>Model.msl")
                Else
                    Me.SetProperty(_elementMetadata, "res://*")
                End If
                ' A provider is filled in only when none exists; Access and other unlisted types
                ' leave it absent.
                If Not Elements.ContainsKey(_elementProvider.ToLower(CultureInfo.InvariantCulture)) Then
                    Select Case TypeOfServer
                        Case ServerType.MS_SQL_SERVER, ServerType.MS_SQL_AZURE
                            Provider = "System.Data.SqlClient"
                        Case ServerType.MS_SQL_SERVER_CE
                            Provider = "System.Data.SqlServerCe"
                        Case ServerType.MYSQL
                            Provider = "MySql.Data.MySqlClient"
                        Case ServerType.ORACLE
                            Provider = "System.Data.OracleClient"
                    End Select
                End If
                ' The lone quote and the True-plus-quote defaults match how Parse splits a quoted
                ' inner string. ToConnectionString writes this quote with no separator after it
                ' and appends MultipleActiveResultSets last, so its trailing quote closes the
                ' inner string, as in provider connection string="Data
                ' Source=db1;MultipleActiveResultSets=True".
                If Not Elements.ContainsKey(_elementProviderConnectionString.ToLower(CultureInfo.InvariantCulture)) Then
                    SetProperty(_elementProviderConnectionString, """")
                End If
                If Not Elements.ContainsKey(_elementMultipleActiveResultSets.ToLower(CultureInfo.InvariantCulture)) Then
                    SetProperty(_elementMultipleActiveResultSets, "True""")
                End If
            End If
        End Set
    End Property

    Private _ApplicationDirectory As String
    Public Property ApplicationDirectory() As String
        Get
            Return _ApplicationDirectory
        End Get
        Set(ByVal value As String)
            _ApplicationDirectory = value
        End Set
    End Property

#End Region

#Region "Public Constructors"

    Public Sub New()
        Me.New(CType(Nothing, String))
    End Sub
    Public Sub New(ByVal appDir As String)
        Me.ConnectionName = ""
        Me.ConnectionString = ""
        ' This runs before the table exists and is safe only because setting 0 triggers none of
        ' the setter's element writes.
        Me.TypeOfServer = Nothing
        Me.ApplicationDirectory = appDir
        Me._Elements = New Hashtable()
    End Sub

    ''' <summary>
    ''' Elements are copied first so the TypeOfServer setter can add its defaults to the new table.
    ''' Reading source.TypeOfServer may infer and cache the type on the source. The resolved path is
    ''' not copied and is recomputed on demand, while the original path is carried over.
    ''' </summary>
    Public Sub New(ByVal source As DatabaseConnection)
        Me._Elements = New Hashtable(source.Elements)
        Me.ConnectionName = source.ConnectionName
        Me.ConnectionString = source.ConnectionString
        Me.ConnectionProvider = source.ConnectionProvider
        Me.TypeOfServer = source.TypeOfServer
        Me.ApplicationDirectory = source.ApplicationDirectory
        Me._OriginalDatabaseServer = source._OriginalDatabaseServer
    End Sub


#End Region

#Region "Public Methods"

    ''' <summary>
    ''' The lookup ignores case because stored keys and the query are both lowercased with the
    ''' invariant culture; a missing key gives Nothing.
    ''' </summary>
    Public Function GetProperty(ByVal propName As String) As String

        If Me.Elements.ContainsKey(propName.ToLower(CultureInfo.InvariantCulture)) Then
            Return CType(Me.Elements.Item(propName.ToLower(CultureInfo.InvariantCulture)), String)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Removing first avoids the exception Hashtable.Add raises on a duplicate key, and a Nothing
    ''' value leaves the key removed, which is how callers delete an element.
    ''' </summary>
    Public Sub SetProperty(ByVal propName As String, ByVal value As String)
        If Me.Elements.ContainsKey(propName.ToLower(CultureInfo.InvariantCulture)) Then
            Me.Elements.Remove(propName.ToLower(CultureInfo.InvariantCulture))
        End If
        If Not IsNothing(value) Then
            Me.Elements.Add(propName.ToLower(CultureInfo.InvariantCulture), value)
        End If
    End Sub

    ''' <summary>
    ''' Nothing, or an object of another type, compares as 1, which places this instance after it.
    ''' </summary>
    Public Overloads Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        If (IsNothing(obj) OrElse Not TypeOf obj Is DatabaseConnection) Then
            Return 1
        End If
        Return CompareTo(CType(obj, DatabaseConnection))
    End Function

    ''' <summary>
    ''' Compares ConnectionName, DatabaseName, DatabaseServer, IntegratedSecurity (False before
    ''' True) and UserName in that order, stopping at the first difference. VB's &lt;&gt; treats
    ''' Nothing and an empty string as equal, so such a pair never decides the order. Reading
    ''' DatabaseServer here can trigger and cache path resolution.
    ''' </summary>
    Public Overloads Function CompareTo(obj As DatabaseConnection) As Integer
        If Me.ConnectionName <> obj.ConnectionName Then
            Return Me.ConnectionName.CompareTo(obj.ConnectionName)
        End If
        If Me.DatabaseName <> obj.DatabaseName Then
            Return String.Compare(Me.DatabaseName, obj.DatabaseName)
        End If
        If Me.DatabaseServer <> obj.DatabaseServer Then
            Return String.Compare(Me.DatabaseServer, obj.DatabaseServer)
        End If
        If Me.IntegratedSecurity <> obj.IntegratedSecurity Then
            Return Me.IntegratedSecurity.CompareTo(obj.IntegratedSecurity)
        End If
        If Me.UserName <> obj.UserName Then
            Return String.Compare(Me.UserName, obj.UserName)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Throws ArgumentOutOfRangeException for ANSI_STD, Firebird, UNKNOWN or any other value
    ''' without a display name.
    ''' </summary>
    Public Shared Function ServerTypeToString(ByVal t As ServerType) As String
        Select Case t
            Case ServerType.MS_SQL_SERVER
                Return "Microsoft SQL Server"
            Case ServerType.MS_SQL_SERVER_CE
                Return "Microsoft SQL Server Compact Edition"
            Case ServerType.MS_SQL_AZURE
                Return "Microsoft SQL Azure"
            Case ServerType.MS_ACCESS
                Return "Microsoft Access"
            Case ServerType.ORACLE
                Return "Oracle"
            Case ServerType.MYSQL
                Return "MySQL"
        End Select
        Throw New ArgumentOutOfRangeException("t", t, Nothing)
    End Function

    ''' <summary>
    ''' Matches upper-cased substrings in priority order. MYSQL is tested first because
    ''' MySql.Data.MySqlClient also contains SQLCLIENT. SQL SERVER is tested before the Compact
    ''' check, so a driver named SQL Server CE maps to MS_SQL_SERVER. Text matching nothing returns
    ''' 0, which callers treat as undetermined.
    ''' </summary>
    Public Shared Function TypeStringToServerType(typeString As String) As ServerType
        If (typeString.ToUpper(CultureInfo.InvariantCulture).IndexOf("MYSQL", StringComparison.InvariantCulture) >= 0) Then
            Return ServerType.MYSQL
        ElseIf (typeString.ToUpper(CultureInfo.InvariantCulture).IndexOf("SQL SERVER", StringComparison.InvariantCulture) >= 0) _
            Or (typeString.ToUpper(CultureInfo.InvariantCulture).IndexOf("SQLOLEDB", StringComparison.InvariantCulture) >= 0) _
            Or (typeString.ToUpper(CultureInfo.InvariantCulture).IndexOf("SQLCLIENT", StringComparison.InvariantCulture) >= 0) Then
            Return ServerType.MS_SQL_SERVER
        ElseIf (typeString.ToUpper(CultureInfo.InvariantCulture).IndexOf("SQLSERVER.CE", StringComparison.InvariantCulture) >= 0) Then
            Return ServerType.MS_SQL_SERVER_CE
        ElseIf (typeString.ToUpper(CultureInfo.InvariantCulture).IndexOf("MICROSOFT ACCESS", StringComparison.InvariantCulture) >= 0) _
            Or (typeString.ToUpper(CultureInfo.InvariantCulture).IndexOf("JET", StringComparison.InvariantCulture) >= 0) _
            Or (typeString.ToUpper(CultureInfo.InvariantCulture).IndexOf("ACE.OLEDB", StringComparison.InvariantCulture) >= 0) _
            Or (typeString.ToUpper(CultureInfo.InvariantCulture).IndexOf("SYSTEM.DATA.OLEDB", StringComparison.InvariantCulture) >= 0) Then
            Return ServerType.MS_ACCESS
        ElseIf (typeString.ToUpper(CultureInfo.InvariantCulture).IndexOf("ORACLE", StringComparison.InvariantCulture) >= 0) _
            Or (typeString.ToUpper(CultureInfo.InvariantCulture).IndexOf("MSDAORA", StringComparison.InvariantCulture) >= 0) Then
            Return ServerType.ORACLE
        ElseIf (typeString.ToUpper(CultureInfo.InvariantCulture).IndexOf("OLEDB", StringComparison.InvariantCulture) >= 0) _
            Or (typeString.ToUpper(CultureInfo.InvariantCulture).IndexOf("OLE DB", StringComparison.InvariantCulture) >= 0) _
            Or (typeString.ToUpper(CultureInfo.InvariantCulture).IndexOf("ODBC", StringComparison.InvariantCulture) >= 0) Then
            ' Generic OLE DB or ODBC text that names no specific engine falls back to ANSI_STD;
            ' Jet, ACE and System.Data.OleDb were already taken as Access above.
            Return ServerType.ANSI_STD
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Only the Access case uses databaseServer, taking Jet 4.0 for a path ending in .mdb
    ''' (case-sensitive) and ACE 12.0 otherwise; MySQL, ANSI_STD and any other unlisted type throw.
    ''' </summary>
    Public Shared Function ServerTypeToProvider(ByVal t As ServerType, ByVal databaseServer As String) As String
        Select Case t
            Case ServerType.MS_SQL_SERVER, ServerType.MS_SQL_AZURE
                Return "SQLOLEDB"
            Case ServerType.MS_SQL_SERVER_CE
                Return MS_SQL_SERVER_CE_OLEDB_3_5
            Case ServerType.MS_ACCESS
                If databaseServer.EndsWith(".mdb", StringComparison.InvariantCulture) Then
                    Return MS_ACCESS_PROVIDER_OLEDB_4_0
                Else
                    Return MS_ACCESS_PROVIDER_OLEDB_12_0
                End If
            Case ServerType.ORACLE
                Return "OraOLEDB.Oracle"
            Case Else
                Throw New Exception("Invalid server type")
        End Select
    End Function

    ''' <summary>
    ''' Oracle, ANSI_STD and any other unlisted type throw here.
    ''' </summary>
    Public Shared Function ServerTypeToDriver(ByVal t As ServerType) As String
        Select Case t
            Case ServerType.MS_SQL_SERVER
                Return "SQL Server"
            Case ServerType.MS_SQL_SERVER_CE
                Return "SQL Server CE"
            Case ServerType.MS_SQL_AZURE
                Return "SQL Azure"
            Case ServerType.MS_ACCESS
                Return "Microsoft Access Driver (*.mdb)"
            Case ServerType.MYSQL
                Return "MySQL ODBC 3.51 Driver"
        End Select
        Throw New ArgumentOutOfRangeException("t", t, Nothing)
    End Function

    ''' <summary>
    ''' Writes any Driver as found, keeps a Provider only if its text contains OLEDB, and resolves
    ''' relative file paths.
    ''' </summary>
    Public Function ToConnectionString() As String
        Return ToConnectionString(ConnectionType.UNKNOWN, False, False)
    End Function

    ''' <summary>
    ''' The provider is derived from the server type, so this throws for the types
    ''' ServerTypeToProvider does not cover.
    ''' </summary>
    Public Function ToOleDBConnectionString() As String
        Return ToConnectionString(ConnectionType.OLEDB, False, False)
    End Function

    ''' <summary>
    ''' A driver is derived from the server type only when none is stored, and ServerTypeToDriver
    ''' throws for types it does not cover.
    ''' </summary>
    Public Function ToODBCConnectionString() As String
        Return ToConnectionString(ConnectionType.ODBC, False, False)
    End Function

    ''' <summary>
    ''' Builds the result from a copy of Elements. Each known element is written in a fixed order
    ''' and removed from the copy, then whatever remains is appended, and the final semicolon is
    ''' trimmed. Example: Server=db1;Database=Sales;Trusted_Connection=yes;Timeout=30, parsed and
    ''' rebuilt with UNKNOWN, gives Server=db1;Database=Sales;Trusted_Connection=yes;timeout=30.
    ''' </summary>
    Public Function ToConnectionString(ByVal conType As ConnectionType, ByVal useOriginalPath As Boolean, ByVal useEntityFramework As Boolean) As String
        Dim result As String = ""
        Dim multipleActiveResultSetsValue As String = Nothing
        Dim remaining As New Hashtable(Me.Elements)

        '
        ' Provider and MultipleActiveResultSets elements must come before Datasource
        '
        If useEntityFramework Then
            If Not CType(remaining(_elementMetadata), String) Is Nothing Then
                ' The <DB> placeholder becomes the database name, so <DB>Model.csdl with
                ' DatabaseName Sales gives SalesModel.csdl.
                result &= "metadata=" & CType(remaining(_elementMetadata), String).Replace("<DB>", DatabaseName) & ";"
                remaining.Remove(_elementMetadata.ToLower(CultureInfo.InvariantCulture))
            End If
            If Not IsNothing(Provider) Then
                result &= "Provider=" & Provider & ";"
                remaining.Remove(_elementProvider.ToLower(CultureInfo.InvariantCulture))
            End If
            If Not CType(remaining(_elementProviderConnectionString), String) Is Nothing Then
                result &= "provider connection string=" & CType(remaining(_elementProviderConnectionString), String)
                remaining.Remove(_elementProviderConnectionString.ToLower(CultureInfo.InvariantCulture))
            End If
            If Not CType(remaining(_elementMultipleActiveResultSets.ToLower(CultureInfo.InvariantCulture)), String) Is Nothing Then
                multipleActiveResultSetsValue = CType(remaining(_elementMultipleActiveResultSets.ToLower(CultureInfo.InvariantCulture)), String)
                remaining.Remove(_elementMultipleActiveResultSets.ToLower(CultureInfo.InvariantCulture))
            End If
        Else
            remaining.Remove(_elementMetadata.ToLower(CultureInfo.InvariantCulture))
            remaining.Remove(_elementProviderConnectionString.ToLower(CultureInfo.InvariantCulture))
            remaining.Remove(_elementMultipleActiveResultSets.ToLower(CultureInfo.InvariantCulture))
        End If

        Select Case conType
            Case ConnectionType.OLEDB
                ' The derived provider is written only when it differs from the stored one. When
                ' they match, the stored Provider stays in the copy and comes out later among the
                ' leftover keys as provider=.
                If IsNothing(Provider) OrElse Provider <> ServerTypeToProvider(TypeOfServer, DatabaseServer) Then
                    result &= "Provider=" & ServerTypeToProvider(TypeOfServer, DatabaseServer) & ";"
                    remaining.Remove(_elementProvider.ToLower(CultureInfo.InvariantCulture))
                    remaining.Remove(_elementDriver.ToLower(CultureInfo.InvariantCulture))
                End If
            Case ConnectionType.ODBC
                ' With no Driver stored, a derived one is written and Provider is dropped; with a
                ' Driver stored, Driver and any Provider pass through unchanged with the leftover
                ' keys.
                If IsNothing(Driver) Then
                    result &= "Driver=" & ServerTypeToDriver(TypeOfServer) & ";"
                    remaining.Remove(_elementProvider.ToLower(CultureInfo.InvariantCulture))
                End If
            Case ConnectionType.SQLCLIENT, ConnectionType.ORACLECLIENT, ConnectionType.MYSQLCLIENT, ConnectionType.SQLCECLIENT
                If useEntityFramework Then
                    If Not IsNothing(Provider) Then
                        result &= "Provider=" & Provider & ";"
                    End If
                End If
                ' Managed clients take no Provider or Driver element in the plain string, so both
                ' are removed from the copy.
                remaining.Remove(_elementProvider.ToLower(CultureInfo.InvariantCulture))
                remaining.Remove(_elementDriver.ToLower(CultureInfo.InvariantCulture))
            Case Else
                If Not IsNothing(Provider) Then
                    ' A Provider is kept only if it names an OLE DB provider and none was written
                    ' yet, so Microsoft.Jet.OLEDB.4.0 is kept while System.Data.SqlClient is
                    ' dropped.
                    If Not result.Contains("Provider=") AndAlso Provider.ToUpper(CultureInfo.InvariantCulture).Contains("OLEDB") Then
                        result &= "Provider=" & Provider & ";"
                    End If
                    remaining.Remove(_elementProvider.ToLower(CultureInfo.InvariantCulture))
                End If
                If Not IsNothing(Driver) Then
                    result &= "Driver=" & Driver & ";"
                    remaining.Remove(_elementDriver.ToLower(CultureInfo.InvariantCulture))
                End If
        End Select

        If Not IsNothing(DatabaseServer) Then
            'handle local paths (including network paths)
            Dim ds As String = DatabaseServer
            ' useOriginalPath restores the Data Source as written, which keeps relative file paths
            ' relative. Otherwise Access and Compact paths still lacking a colon, such as those
            ' the getter skipped because ApplicationDirectory was Nothing, are resolved here
            ' against the web root, ApplicationDirectory, or an empty base.
            If useOriginalPath AndAlso Not IsNothing(_OriginalDatabaseServer) Then
                ds = _OriginalDatabaseServer
            ElseIf TypeOfServer = ServerType.MS_ACCESS Or TypeOfServer = ServerType.MS_SQL_SERVER_CE Then
                If Not ds.Contains(":") Then
                    ' We have a relative path
                    Dim appDir As String = Nothing
                    If Not IsNothing(System.Web.HttpContext.Current) Then
                        appDir = System.Web.HttpContext.Current.Server.MapPath(ApplicationSettings.Current.AppRootPath)
                        If appDir.EndsWith("\", StringComparison.InvariantCulture) Then
                            appDir = appDir.Substring(0, appDir.Length - 1)
                        End If
                    Else
                        appDir = ApplicationDirectory
                    End If
                    If IsNothing(appDir) Then
                        appDir = ""
                    End If
                    ds = Utils.FileUtils.GetFullPathFromRelativePath(appDir, ds)
                End If
            End If
            ' The Server or Data Source label follows whichever key the parsed string used.
            If Me.Elements.ContainsKey(_elementServer.ToLower(CultureInfo.InvariantCulture)) Then
                result &= "Server=" & ds & ";"
            Else
                result &= "Data Source=" & ds & ";"
            End If
        End If
        remaining.Remove(_elementDataSource.ToLower(CultureInfo.InvariantCulture))
        remaining.Remove(_elementServer.ToLower(CultureInfo.InvariantCulture))

        ' Port is written only for MySQL and is dropped for every other type.
        If TypeOfServer = ServerType.MYSQL Then
            If Not IsNothing(Port) Then
                result &= "Port=" & Port & ";"
            End If
        End If
        remaining.Remove(_elementPort.ToLower(CultureInfo.InvariantCulture))

        If Not IsNothing(DatabaseName) Then
            ' Access, Compact and Oracle get no database element because DatabaseName is derived
            ' from their server path or name; Initial Catalog is used only when the source string
            ' had it.
            If TypeOfServer <> ServerType.MS_ACCESS _
            And TypeOfServer <> ServerType.MS_SQL_SERVER_CE _
            And TypeOfServer <> ServerType.ORACLE Then

                If Me.Elements.ContainsKey(_elementInitialCatalog.ToLower(CultureInfo.InvariantCulture)) Then
                    result &= "Initial Catalog=" & DatabaseName & ";"
                Else
                    result &= "Database=" & DatabaseName & ";"
                End If
            End If
        End If
        remaining.Remove(_elementDatabase.ToLower(CultureInfo.InvariantCulture))
        remaining.Remove(_elementInitialCatalog.ToLower(CultureInfo.InvariantCulture))

        ' SQL Server and Azure always get an explicit Trusted_Connection, which is no by default;
        ' for every other type both security keys are dropped.
        If TypeOfServer = ServerType.MS_SQL_SERVER _
        Or TypeOfServer = ServerType.MS_SQL_AZURE Then
            If IntegratedSecurity Then
                result &= "Trusted_Connection=yes;"
            Else
                result &= "Trusted_Connection=no;"
            End If
        End If
        remaining.Remove(_elementTrustedConnection.ToLower(CultureInfo.InvariantCulture))
        remaining.Remove(_elementIntegratedSecurity.ToLower(CultureInfo.InvariantCulture))

        If Not IsNothing(UserName) Then
            result &= "User Id=" & UserName & ";"
        End If
        remaining.Remove(_elementUserId.ToLower(CultureInfo.InvariantCulture))
        remaining.Remove(_elementUid.ToLower(CultureInfo.InvariantCulture))

        ' Pwd is used as the label only when the source string used it.
        If Not IsNothing(Password) Then
            If Me.Elements.ContainsKey(_elementPwd.ToLower(CultureInfo.InvariantCulture)) Then
                result &= "Pwd=" & Password & ";"
            Else
                result &= "Password=" & Password & ";"
            End If
        End If
        remaining.Remove(_elementPassword.ToLower(CultureInfo.InvariantCulture))
        remaining.Remove(_elementPwd.ToLower(CultureInfo.InvariantCulture))

        ' The database password goes out only for Access and Compact, under each engine's own key,
        ' and is dropped for other types; the system database, locking mode and mode below are
        ' likewise Access-only.
        If Not IsNothing(DatabasePassword) Then
            If TypeOfServer = ServerType.MS_ACCESS Then
                result &= "Jet OLEDB:Database Password=" & DatabasePassword & ";"
            ElseIf TypeOfServer = ServerType.MS_SQL_SERVER_CE Then
                result &= "SSCE:Database Password=" & DatabasePassword & ";"
            End If
        End If
        remaining.Remove(_elementJetDatabasePassword.ToLower(CultureInfo.InvariantCulture))
        remaining.Remove(_elementSSCEDatabasePassword.ToLower(CultureInfo.InvariantCulture))

        If Not IsNothing(SystemDatabase) Then
            If TypeOfServer = ServerType.MS_ACCESS Then _
                result &= "Jet OLEDB:System Database=" & SystemDatabase & ";"
        End If
        remaining.Remove(_elementJetSystemDatabase.ToLower(CultureInfo.InvariantCulture))

        If Not IsNothing(LockingMode) Then
            If TypeOfServer = ServerType.MS_ACCESS Then _
                result &= "Jet OLEDB:Database Locking Mode=" & LockingMode & ";"
        End If
        remaining.Remove(_elementJetDatabaseLockingMode.ToLower(CultureInfo.InvariantCulture))

        If Not IsNothing(Mode) Then
            If TypeOfServer = ServerType.MS_ACCESS Then _
                result &= "Mode=" & Mode & ";"
        End If
        remaining.Remove(_elementJetMode.ToLower(CultureInfo.InvariantCulture))

        '
        ' Copy the remaining values to the output connection string
        '
        Dim keys As Collections.ICollection = remaining.Keys
        Dim attrName As String
        Dim attrValue As String
        ' Leftover keys keep the lowercased names they were stored under, and their order follows
        ' the hashtable, not the original string.
        For Each attrName In keys
            attrValue = CType(remaining.Item(attrName), String)
            result &= attrName & "=" & attrValue & ";"
        Next

        ' Written last, with no semicolon after it, so the value's trailing quote closes the
        ' provider connection string.
        If useEntityFramework Then
            If Not multipleActiveResultSetsValue Is Nothing Then
                result &= "MultipleActiveResultSets=" & multipleActiveResultSetsValue
            End If
        End If
        ' Every element is written with a trailing semicolon, so only the last one needs trimming.
        If result.EndsWith(";", StringComparison.InvariantCulture) Then
            result = result.Substring(0, result.Length - 1)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Keeps the path as first written and, for Oracle, adds back the Database element that
    ''' ToConnectionString omits, so a later Parse can read DatabaseName from it.
    ''' </summary>
    Public Function ToConfigurationString() As String
        Dim result As String = Me.ToConnectionString(ConnectionType.UNKNOWN, True, False)
        If TypeOfServer = ServerType.ORACLE AndAlso Not IsNothing(DatabaseName) Then
            result &= ";Database=" & DatabaseName
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing for a Nothing string. Each segment between semicolons is split at its first
    ''' '=', so a value may itself contain '='. A segment without '=' is stored with an empty value,
    ''' and a later duplicate key replaces an earlier one.
    ''' </summary>
    Public Shared Function Parse(connectionName As String, connectionString As String, connectionProvider As String, Optional appDir As String = "") As DatabaseConnection
        If Not IsNothing(connectionString) Then
            '
            ' Construct a new DatabaseConnection
            '
            Dim returnValue As New DatabaseConnection(appDir)
            returnValue.ConnectionName = connectionName
            returnValue.ConnectionString = connectionString
            returnValue.ConnectionProvider = connectionProvider

            '
            '  Parse the connection string
            '
            Dim cString As String = connectionString
            If cString.EndsWith(";", StringComparison.InvariantCulture) Then
                cString = cString.Substring(0, cString.Length - 1)
            End If
            If cString.Contains(_elementProviderConnectionString) Then
                ' Putting a semicolon after the opening quote makes the quote a value of its own,
                ' so the inner settings become ordinary elements and the last one keeps the
                ' closing quote. provider connection string="Data
                ' Source=db1;MultipleActiveResultSets=True" yields a quote, then db1, then True
                ' followed by a quote.
                cString = cString.Replace("provider connection string=""", "provider connection string="";")
            End If
            Dim pairs As String() = cString.Split(";"c)
            Dim pair As String
            For Each pair In pairs
                pair = pair.Trim()
                Dim propName As String = Nothing
                Dim propValue As String = ""

                Dim parts As String() = pair.Split(New Char() {"="c}, 2)
                If parts.Length > 0 Then propName = parts(0)
                If parts.Length > 1 Then propValue = parts(1)

                ' Only the name is trimmed; the value is not, so Server = db1 stores a value with
                ' a leading space.
                propName = propName.Trim()

                If Not IsNothing(propName) Then
                    returnValue.SetProperty(propName.ToLower(CultureInfo.InvariantCulture), propValue)
                End If
            Next

            ' Reading DatabaseServer resolves and caches the file path and records the Data Source
            ' as written, which ToConfigurationString later returns.
            Dim server As String = returnValue.DatabaseServer
            Return returnValue
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Passes an empty provider and an empty application directory. An empty directory is not
    ''' Nothing, so relative Access and Compact paths are still resolved, with an empty base outside
    ''' a web request.
    ''' </summary>
    Public Shared Function Parse(connectionName As String, connectionString As String) As DatabaseConnection
        Return Parse(connectionName, connectionString, "", "")
    End Function

#End Region

End Class
End Namespace
