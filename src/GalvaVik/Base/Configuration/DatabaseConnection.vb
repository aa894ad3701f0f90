Imports System.Globalization
Imports System.Web
Imports System.IO

#If Not BASECLASSES_NO_SYSTEM_CONFIGURATION Then
Namespace GalvaVik.Base.Configuration
#End If


    ''' <summary>
    ''' This class represents a database connection resource.
    ''' This class is highly oriented to MS SQL connection (which uses
    ''' Trusted_Connection=yes). We don't implement setting of integrated security for
    ''' other databases because integrated security cannot be set as an option
    ''' for other databases that we support. User and Password are regular options.
    ''' We also check Data Source or Server option in connection string for database
    ''' server name. Similarly we check Database or Initial Catalog for database name.
    ''' </summary>
    ''' <remarks>One problem in this class is this: database user name can be normalized
    ''' (forced to use lower or upper case letter) as required by specific application.
    ''' However, configuration connection string cannot be normalized because it is shared
    ''' by web and executable application. Therefore this class is used with configuration
    ''' connection string for initialization and it relied on simple Hashtable searching,
    ''' which makes user name check case-sensitive. To avoid this problems we lowercase
    ''' all option names.
    ''' </remarks>
    Public Class DatabaseConnection
        Implements IComparable

        ''' <summary>
        ''' These are values for the Jet "Mode" and locking mode options. They are strings because
        ''' every option is stored and emitted as text.
        ''' </summary>
        Public Const MODE_UNKNOWN As String = "0"
        Public Const MODE_READ_ONLY As String = "1"
        Public Const MODE_WRITE_ONLY As String = "2"
        Public Const MODE_READ_WRITE As String = "3"
        Public Const MODE_SHARE_DENY_READ = "4"
        Public Const MODE_SHARE_DENY_WRITE = "8"
        Public Const MODE_SHARE_EXCLUSIVE = "12"
        Public Const MODE_SHARE_DENY_NONE = "16"

        ' These elements make database connection for SQL.
        Private Const _elementProvider As String = "Provider"
        Private Const _elementDataSource As String = "Data Source" '<server name>
        Private Const _elementServer As String = "Server" '<server name>
        Private Const _elementInitialCatalog As String = "Initial Catalog" '<db name>
        Private Const _elementDatabase As String = "Database" '<db name>

        Private Const _elementIntegratedSecurity As String = "Integrated Security" '<yes|no>
        Private Const _elementTrustedConnection As String = "Trusted_Connection" '<yes|no>

        Private Const _elementUserId As String = "User Id" '<user name>

        Private Const _elementPassword As String = "Password" '<user password>
        Private Const _elementPwd As String = "Pwd" '<user password>

        ' These elements are for JET OLEDB provider (for Access).
        Private Const _elementJetDatabasePassword As String = "Jet OLEDB:Database Password"
        Private Const _elementJetSystemDatabase As String = "Jet OLEDB:System Database"
        Private Const _elementJetDatabaseLockingMode As String = "Jet OLEDB:Database Locking Mode"
        Private Const _elementJetMode As String = "Mode" ' default is share deny none

        ''' <summary>
        ''' Type 0 means unresolved. The setter skips the provider default for it, and the getter
        ''' derives the type from the Provider element.
        ''' </summary>
        Public Sub New()
            _Elements = New Hashtable()
            Me.ConnectionName = ""
            Me.TypeOfServer = CType(0, ServerType)
        End Sub

        Public Sub New(ByVal source As DatabaseConnection)
            ' Copies the table, so later edits to either connection don't change the other's
            ' options.
            _Elements = New Hashtable(source.Elements)
            Me.ConnectionName = source.ConnectionName
            Me.TypeOfServer = source.TypeOfServer
        End Sub

        ''' <summary>
        ''' Keys written through SetProperty are lowercased with the invariant culture. Callers
        ''' adding to this table directly must lowercase their keys too, or the property getters
        ''' won't find them.
        ''' </summary>
        Public ReadOnly Property Elements() As Hashtable
            Get
                Return _Elements
            End Get
        End Property

        Public Property ConnectionName() As String
            Get
                Return _ConnectionName
            End Get
            Set(ByVal Value As String)
                _ConnectionName = Value
            End Set
        End Property

        ''' <summary>
        ''' Any stored value of 0 or less, including UNKNOWN, counts as unset and is derived again
        ''' on each read. With no Provider element the type resolves to MS_SQL_SERVER and is cached.
        ''' Reading the type never adds a Provider element.
        ''' </summary>
        Public Property TypeOfServer() As ServerType
            Get
                ' If server type is set explicitly it is returned.
                If (Not IsNothing(_TypeOfServer) AndAlso _TypeOfServer > 0) Then Return _TypeOfServer
                ' Specific server type cannot be determine from the connection
                ' string because different servers (like MS SQL) are using OLE DB
                ' providers. If connection string contains "provider" option the server
                ' type is derived from the provider name. By defaults, the server type is
                ' MS SQL if provider is not set.
                If (Not IsNothing(Me.Provider)) Then
                    ' An unrecognized provider gives 0, so the next read derives the type again.
                    _TypeOfServer = ProviderToServerType(Me.Provider)
                Else
                    _TypeOfServer = ServerType.MS_SQL_SERVER
                End If
                Return _TypeOfServer
            End Get
            Set(ByVal Value As ServerType)
                _TypeOfServer = Value
                ' Set default provider if provider is not set. Don't change default
                ' provider if provider is already set because several servers (SQL, Oracle)
                ' use SQLOLEDB provider.
                If (Not IsNothing(Value) And Value <> CType(0, ServerType) AndAlso IsNothing(Me.Provider)) Then
                    ' A nonzero type sets the Provider element to that type's default name only
                    ' when none is set. The Provider setter then derives
                    ' _TypeOfServer from that name, which maps back to the same type for all four
                    ' members. With no provider set, UNKNOWN throws ArgumentOutOfRangeException
                    ' here, after _TypeOfServer has already been stored.
                    Me.Provider = ServerTypeToProvider(Value)
                End If
                If (Value = ServerType.MS_ACCESS) Then
                    ' Access defaults are filled in only when absent: locking mode MODE_READ_ONLY
                    ' and Mode MODE_SHARE_DENY_NONE.
                    If IsNothing(Me.LockingMode) Then Me.LockingMode = MODE_READ_ONLY
                    If IsNothing(Me.Mode) Then Me.Mode = MODE_SHARE_DENY_NONE
                End If
            End Set
        End Property

        Public Property Provider() As String
            Get
                Return Me.GetProperty(_elementProvider)
            End Get
            Set(ByVal Value As String)
                ' Setting Nothing removes the element and keeps the cached type. Any other value
                ' derives the type again, giving 0 when the name is unrecognized.
                Me.SetProperty(_elementProvider, Value)
                ' Set specific server type if it is possible. Don't change server
                ' type if it is not possible because several server use SQLOLEDB
                ' provider.
                If (Not IsNothing(Value)) Then
                    _TypeOfServer = ProviderToServerType(Value)
                End If
            End Set
        End Property

        Public Property DatabaseServer() As String
            Get
                ' When both aliases are present, "Data Source" wins.
                If (Elements.ContainsKey(_elementDataSource.ToLower(CultureInfo.InvariantCulture))) Then
                    Return Me.GetProperty(_elementDataSource)
                ElseIf (Elements.ContainsKey(_elementServer.ToLower(CultureInfo.InvariantCulture))) Then
                    Return Me.GetProperty(_elementServer)
                Else
                    Return Nothing
                End If
            End Get
            Set(ByVal Value As String)
                ' "Server" is reused only when that key exists, so a parsed string keeps its own
                ' alias. Nothing removes the key.
                If (Elements.ContainsKey(_elementServer.ToLower(CultureInfo.InvariantCulture))) Then
                    ' If "Server" is used use it back.
                    Me.SetProperty(_elementServer, Value)
                Else
                    ' In every other situation use "Data Source".
                    Me.SetProperty(_elementDataSource, Value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' For OLEDB or an unresolved type no branch returns a value, so the result is Nothing.
        ''' </summary>
        Public ReadOnly Property DatabaseServerDisplayName() As String
            Get
                ' This property masks complete path to databases (usually MS Access databases)
                ' with file name.
                If (Me.TypeOfServer = ServerType.MS_SQL_SERVER Or Me.TypeOfServer = ServerType.ORACLE) Then
                    Return Me.DatabaseServer
                ElseIf (Me.TypeOfServer = ServerType.MS_ACCESS) Then
                    ' For an existing file "C:\Data\Shop.mdb" this shows "Shop.mdb". A file that
                    ' isn't found is shown exactly as stored.
                    Dim dbValue As String = Me.DatabaseServer
                    If (Not IsNothing(dbValue)) Then
#If Not BASECLASSES_NO_CODEACCESSSECURITYPERMISSION Then
                        Try
#End If
                            ' Display file name or given name if file d.n.e.
                            If File.Exists(dbValue) Then
                                Dim fi As FileInfo = New FileInfo(dbValue)
                                Return fi.Name
                            Else
                                Return Me.DatabaseServer
                            End If
#If Not BASECLASSES_NO_CODEACCESSSECURITYPERMISSION Then
                        Catch ex As System.Exception
                            ' If permissions do not exist file.Exists and FileInfo can cause
                            ' an error so it is safe to assume that if a DatabaseServer value is
                            ' present it is a file.  Display the full patha as is.  See bug 774
                            Return Me.DatabaseServer
                        End Try
#End If
                    Else
                        Return Me.DatabaseServer
                    End If
                End If
            End Get
        End Property

        Public Property DatabaseName() As String
            Get
                If (Elements.ContainsKey(_elementInitialCatalog.ToLower(CultureInfo.InvariantCulture))) Then
                    Return Me.GetProperty(_elementInitialCatalog)
                ElseIf (Elements.ContainsKey(_elementDatabase.ToLower(CultureInfo.InvariantCulture))) Then
                    Return Me.GetProperty(_elementDatabase)
                Else
                    ' With no database option, Access takes the file name of the display name, so
                    ' "C:\Data\Shop.mdb" gives "Shop.mdb". Oracle falls back to the server value.
                    If (Me.TypeOfServer = ServerType.MS_ACCESS) Then
                        ' Use of path.getfilename instead of fileinfo gets around security
                        ' and like DatabaseServerDisplayName property getter runs faster.
                        Return Path.GetFileName(DatabaseServerDisplayName)
                    ElseIf (Me.TypeOfServer = ServerType.ORACLE) Then
                        Return Me.DatabaseServerDisplayName
                    Else
                        Return Nothing
                    End If
                End If
            End Get
            Set(ByVal Value As String)
                If (Elements.ContainsKey(_elementInitialCatalog.ToLower(CultureInfo.InvariantCulture))) Then
                    ' If "Initial Catalog" is used set its value.
                    Me.SetProperty(_elementInitialCatalog, Value)
                Else
                    ' Set "Database" in every other case. "Database" works better
                    ' with web DB grid.
                    Me.SetProperty(_elementDatabase, Value)
                End If
            End Set
        End Property

        Public Property IntegratedSecurity() As Boolean
            Get
                ' Only "yes" or "sspi", in any case, count as true; "true" or any other value
                ' reads as False. "Integrated Security" is checked before "Trusted_Connection".
                If (Elements.ContainsKey(_elementIntegratedSecurity.ToLower(CultureInfo.InvariantCulture))) Then
                    If (Me.GetProperty(_elementIntegratedSecurity).ToLower(CultureInfo.InvariantCulture) = "yes" _
                     Or Me.GetProperty(_elementIntegratedSecurity).ToLower(CultureInfo.InvariantCulture) = "sspi") Then
                        Return True
                    Else
                        Return False
                    End If
                ElseIf (Elements.ContainsKey(_elementTrustedConnection.ToLower(CultureInfo.InvariantCulture))) Then
                    If (Me.GetProperty(_elementTrustedConnection).ToLower(CultureInfo.InvariantCulture) = "yes" _
                     Or Me.GetProperty(_elementTrustedConnection).ToLower(CultureInfo.InvariantCulture) = "sspi") Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            End Get
            Set(ByVal Value As Boolean)
                ' Writes "yes" or "no" to "Trusted_Connection" when that key exists, and to
                ' "Integrated Security" otherwise.
                If (Elements.ContainsKey(_elementTrustedConnection.ToLower(CultureInfo.InvariantCulture))) Then
                    ' If "Trusted_Connection" is used set its value.
                    Me.SetProperty(_elementTrustedConnection, CType(IIf(Value, "yes", "no"), String))
                Else
                    ' Set "Integrated Security" in every other case.
                    Me.SetProperty(_elementIntegratedSecurity, CType(IIf(Value, "yes", "no"), String))
                End If
            End Set
        End Property

        Public Property UserName() As String
            Get
                ' Only "User Id", in any case, is read. Other user aliases stay in Elements as
                ' unrecognized options and are emitted unchanged.
                Return Me.GetProperty(_elementUserId)
            End Get
            Set(ByVal Value As String)
                Me.SetProperty(_elementUserId, Value)
            End Set
        End Property

        Public Property Password() As String
            Get
                ' "Password" is read before "Pwd". The setter reuses "Pwd" only when that key
                ' exists.
                If (Elements.ContainsKey(_elementPassword.ToLower(CultureInfo.InvariantCulture))) Then
                    Return Me.GetProperty(_elementPassword)
                ElseIf (Elements.ContainsKey(_elementPwd.ToLower(CultureInfo.InvariantCulture))) Then
                    Return Me.GetProperty(_elementPwd)
                Else
                    Return Nothing
                End If
            End Get
            Set(ByVal Value As String)
                If (Elements.ContainsKey(_elementPwd.ToLower(CultureInfo.InvariantCulture))) Then
                    ' If "Pwd" is used set its value.
                    Me.SetProperty(_elementPwd, Value)
                Else
                    ' Set "Password" in every other case.
                    Me.SetProperty(_elementPassword, Value)
                End If
            End Set
        End Property

        Public Property DatabasePassword() As String
            Get
                Return Me.GetProperty(_elementJetDatabasePassword)
            End Get
            Set(ByVal Value As String)
                Me.SetProperty(_elementJetDatabasePassword, Value)
            End Set
        End Property

        Public Property SystemDatabase() As String
            Get
                Return Me.GetProperty(_elementJetSystemDatabase)
            End Get
            Set(ByVal Value As String)
                Me.SetProperty(_elementJetSystemDatabase, Value)
            End Set
        End Property

        Public Property LockingMode() As String
            Get
                Return Me.GetProperty(_elementJetDatabaseLockingMode)
            End Get
            Set(ByVal Value As String)
                Me.SetProperty(_elementJetDatabaseLockingMode, Value)
            End Set
        End Property

        Public Property Mode() As String
            Get
                Return Me.GetProperty(_elementJetMode)
            End Get
            Set(ByVal Value As String)
                Me.SetProperty(_elementJetMode, Value)
            End Set
        End Property

        ''' <summary>
        ''' Lowercasing the name the same way keys are stored makes the lookup case-insensitive. A
        ''' missing name returns Nothing.
        ''' </summary>
        Public Function GetProperty(ByVal propName As String) As String
            If (Elements.ContainsKey(propName.ToLower(CultureInfo.InvariantCulture))) Then
                Return CType(Elements.Item(propName.ToLower(CultureInfo.InvariantCulture)), String)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Removing first lets this replace an existing value, because Hashtable.Add throws on a
        ''' duplicate key. Passing Nothing leaves the option removed, which is how every property
        ''' setter clears an option.
        ''' </summary>
        Public Sub SetProperty(ByVal propName As String, ByVal value As String)
            If (Elements.ContainsKey(propName.ToLower(CultureInfo.InvariantCulture))) Then
                Elements.Remove(propName.ToLower(CultureInfo.InvariantCulture))
            End If
            If (Not IsNothing(value)) Then Elements.Add(propName.ToLower(CultureInfo.InvariantCulture), value)
        End Sub

        ''' <summary>
        ''' This method implements IComparable interface. It is needed to allow connections display
        ''' sorted by connection name.
        ''' </summary>
        ''' <param name="obj">DatabaseConnection to be compared.</param>
        ''' <returns>-1 when less, 1 when larger and 0 when even.</returns>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            ' Nothing or a value of another type returns 1, so this instance sorts after it.
            If Not IsNothing(obj) AndAlso TypeOf obj Is DatabaseConnection Then
                Dim other As DatabaseConnection = CType(obj, DatabaseConnection)
                Return Me.CompareTo(other)
            Else
                Return 1
            End If
        End Function

        ''' <summary>
        ''' Compares connection name, database name, server, integrated security (False before
        ''' True), then user name. Password and the Jet options are not compared. Strings compare
        ''' using the current culture. obj must not be Nothing.
        ''' </summary>
        Public Function CompareTo(ByVal obj As DatabaseConnection) As Integer
            If Me.ConnectionName <> obj.ConnectionName Then
                Return String.Compare(Me.ConnectionName, obj.ConnectionName)
            ElseIf Me.DatabaseName <> obj.DatabaseName Then
                Return String.Compare(Me.DatabaseName, obj.DatabaseName)
            ElseIf Me.DatabaseServer <> obj.DatabaseServer Then
                Return String.Compare(Me.DatabaseServer, obj.DatabaseServer)
            ElseIf Me.IntegratedSecurity <> obj.IntegratedSecurity Then
                Return Me.IntegratedSecurity.CompareTo(obj.IntegratedSecurity)
            ElseIf Me.UserName <> obj.UserName Then
                Return String.Compare(Me.UserName, obj.UserName)
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' UNKNOWN and 0 throw ArgumentOutOfRangeException.
        ''' </summary>
        Public Shared Function ServerTypeToString(ByVal t As ServerType) As String
            Select Case t
                Case ServerType.MS_SQL_SERVER
                    Return "Microsoft SQL Server"
                Case ServerType.MS_ACCESS
                    Return "Microsoft Access"
                Case ServerType.ORACLE
                    Return "Oracle"
                Case ServerType.OLEDB
                    Return "OLEDB"
                Case Else
                    Throw New ArgumentOutOfRangeException("t", t, Nothing)
            End Select
        End Function

        Public Shared Function ProviderToServerType(ByVal typeString As String) As ServerType
            ' Order matters here. SQLOLEDB, Microsoft.Jet.OLEDB.4.0 and OraOLEDB.Oracle all
            ' contain "OLEDB", so the generic OLE DB test must stay last. Matching is a
            ' case-insensitive substring test, and a Nothing argument throws, so callers check for
            ' Nothing first.
            If typeString.ToUpper(CultureInfo.InvariantCulture).IndexOf("SQL SERVER") >= 0 _
             Or typeString.ToUpper(CultureInfo.InvariantCulture).IndexOf("SQLOLEDB") >= 0 Then
                Return ServerType.MS_SQL_SERVER
            ElseIf typeString.ToUpper(CultureInfo.InvariantCulture).IndexOf("JET") >= 0 Then
                Return ServerType.MS_ACCESS
            ElseIf typeString.ToUpper(CultureInfo.InvariantCulture).IndexOf("ORACLE") >= 0 _
             Or typeString.ToUpper(CultureInfo.InvariantCulture).IndexOf("MSDAORA") >= 0 Then
                Return ServerType.ORACLE
            ElseIf typeString.ToUpper(CultureInfo.InvariantCulture).IndexOf("OLEDB") >= 0 _
             Or typeString.ToUpper(CultureInfo.InvariantCulture).IndexOf("OLE DB") >= 0 Then
                Return ServerType.OLEDB
            Else
                Return CType(0, ServerType)
            End If
        End Function

        ''' <summary>
        ''' Each provider name maps back to the same type through ProviderToServerType. UNKNOWN and
        ''' 0 throw.
        ''' </summary>
        Public Shared Function ServerTypeToProvider(ByVal t As ServerType) As String
            Select Case t
                Case ServerType.MS_SQL_SERVER
                    Return "SQLOLEDB"
                Case ServerType.MS_ACCESS
                    Return "Microsoft.Jet.OLEDB.4.0"
                Case ServerType.ORACLE
                    Return "OraOLEDB.Oracle"
                Case ServerType.OLEDB
                    Return "OLE DB"
                Case Else
                    Throw New ArgumentOutOfRangeException("t", t, Nothing)
            End Select
        End Function

        ''' <summary>
        ''' No member has the value 0, yet 0 is used throughout as unresolved. The TypeOfServer
        ''' getter treats both 0 and UNKNOWN as unset.
        ''' </summary>
        Public Enum ServerType
            UNKNOWN = -1
            MS_SQL_SERVER = 1
            ORACLE = 2
            OLEDB = 3
            MS_ACCESS = 4
        End Enum

        ''' <summary>
        ''' Builds the string in a fixed order: Provider, Data Source, Database, Trusted_Connection,
        ''' User Id, Password, the Jet options, then every other option. Aliases are rewritten:
        ''' Server becomes Data Source, Initial Catalog becomes Database, Integrated Security
        ''' becomes Trusted_Connection, and Pwd becomes Password. Each alias key is removed from the
        ''' copy, so no option is emitted twice. Values are not quoted, so a value containing ';' or
        ''' '=' won't parse back the same.
        ''' </summary>
        Public Function ToConnectionString(ByVal includeProvider As Boolean) As String
            Dim connStr As String = ""
            ' This works on a copy so the removals below leave Elements intact.
            Dim tmpElements As Hashtable = New Hashtable(Elements)

            If includeProvider Then
                If Not IsNothing(Me.Provider) Then
                    connStr = connStr + Me._elementProvider + "=" + Me.Provider + ";"
                Else
                    connStr = connStr + Me._elementProvider + "=SQLOLEDB;"
                End If
            End If
            ' The provider is removed whether or not it was emitted, so includeProvider=False
            ' drops it entirely.
            tmpElements.Remove(Me._elementProvider.ToLower(CultureInfo.InvariantCulture))

            If Not IsNothing(Me.DatabaseServer) Then
                Dim databaseServerValue As String = Me.DatabaseServer
                If (Me.TypeOfServer = ServerType.MS_ACCESS) Then
                    ' A value counts as absolute only when its second and third characters are
                    ' ":\", as in "C:\Data\Shop.mdb". Anything else is joined to a base path.
                    ' Path.Combine returns a rooted second argument unchanged, so
                    ' "\\server\share\x.mdb" passes through.
                    If (Not databaseServerValue.Substring(1).StartsWith(":\")) Then   ' db not valid absolute path
                        Dim basePath As String
                        ' Check if we are running in an HTTP context before trying to map for aps.
                        If Not IsNothing(HttpContext.Current) Then
                            ' With AppRootPath "/Shop/", "App_Data\shop.mdb" becomes
                            ' App_Data\shop.mdb under the physical folder that "/Shop/" maps to.
                            basePath = HttpContext.Current.Server.MapPath(ApplicationSettings.Current.AppRootPath)
                        Else
                            ' This is a console app working on access database
                            Dim pathToExecAsm As String = System.Reflection.Assembly.GetExecutingAssembly.Location
                            ' This will get the parent of the /bin directory where the executable is
                            Dim execAsmDir As DirectoryInfo = Directory.GetParent(pathToExecAsm)
                            ' For "C:\App\bin\Tool.exe", GetParent gives "C:\App\bin" and Parent
                            ' gives "C:\App".
                            basePath = execAsmDir.Parent.FullName
                        End If
                        databaseServerValue = Path.Combine(basePath, databaseServerValue)
                    End If
                End If
                ' The server is always written as "Data Source", whichever alias was parsed.
                connStr = connStr + _elementDataSource + "=" + databaseServerValue + ";"
            End If
            tmpElements.Remove(_elementDataSource.ToLower(CultureInfo.InvariantCulture))
            tmpElements.Remove(_elementServer.ToLower(CultureInfo.InvariantCulture))

            ' Access and Oracle get no Database option here; ToConfigurationString adds it back
            ' for Oracle.
            If Not IsNothing(Me.DatabaseName) _
             AndAlso Me.TypeOfServer <> DatabaseConnection.ServerType.MS_ACCESS _
             AndAlso Me.TypeOfServer <> DatabaseConnection.ServerType.ORACLE Then
                connStr = connStr + Me._elementDatabase + "=" + Me.DatabaseName + ";"
            End If
            tmpElements.Remove(Me._elementDatabase.ToLower(CultureInfo.InvariantCulture))
            tmpElements.Remove(Me._elementInitialCatalog.ToLower(CultureInfo.InvariantCulture))

            ' Only SQL Server gets Trusted_Connection, and it is always explicit, so a missing
            ' option is written as "no". Other server types lose both security aliases.
            If TypeOfServer = ServerType.MS_SQL_SERVER Then
                If IntegratedSecurity Then
                    connStr = connStr + Me._elementTrustedConnection + "=yes;"
                Else
                    connStr = connStr + Me._elementTrustedConnection + "=no;"
                End If
            End If
            tmpElements.Remove(Me._elementTrustedConnection.ToLower(CultureInfo.InvariantCulture))
            tmpElements.Remove(Me._elementIntegratedSecurity.ToLower(CultureInfo.InvariantCulture))

            If Not IsNothing(Me.UserName) Then
                connStr = connStr + Me._elementUserId + "=" + Me.UserName + ";"
            End If
            tmpElements.Remove(Me._elementUserId.ToLower(CultureInfo.InvariantCulture))

            If Not IsNothing(Me.Password) Then
                connStr = connStr + Me._elementPassword + "=" + Me.Password + ";"
            End If
            tmpElements.Remove(Me._elementPassword.ToLower(CultureInfo.InvariantCulture))
            tmpElements.Remove(Me._elementPwd.ToLower(CultureInfo.InvariantCulture))

            If Not IsNothing(Me.DatabasePassword) Then
                connStr = connStr + Me._elementJetDatabasePassword + "=" + Me.DatabasePassword + ";"
            End If
            tmpElements.Remove(Me._elementJetDatabasePassword.ToLower(CultureInfo.InvariantCulture))

            If Not IsNothing(Me.SystemDatabase) Then
                connStr = connStr + Me._elementJetSystemDatabase + "=" + Me.SystemDatabase + ";"
            End If
            tmpElements.Remove(Me._elementJetSystemDatabase.ToLower(CultureInfo.InvariantCulture))

            If Not IsNothing(Me.LockingMode) Then
                connStr = connStr + Me._elementJetDatabaseLockingMode + "=" + Me.LockingMode + ";"
            End If
            tmpElements.Remove(Me._elementJetDatabaseLockingMode.ToLower(CultureInfo.InvariantCulture))

            If Not IsNothing(Me.Mode) Then
                connStr = connStr + Me._elementJetMode + "=" + Me.Mode + ";"
            End If
            tmpElements.Remove(Me._elementJetMode.ToLower(CultureInfo.InvariantCulture))

            Dim key As String
            Dim val As String
            Dim properties As System.Collections.ICollection = tmpElements.Keys
            ' Leftover options keep their lowercase keys and come out in Hashtable order, which is
            ' unspecified.
            For Each key In properties
                val = CType(tmpElements(key), String)
                connStr = connStr + key + "=" + val + ";"
            Next

            ' Strips the last ';'. With no options at all the result is "".
            If connStr.EndsWith(";") Then connStr = connStr.Substring(0, connStr.Length - 1)
            Return connStr
        End Function

        Public Function ToConfigurationString(ByVal includeProvider As Boolean) As String
            Dim connStr As String = ToConnectionString(includeProvider)

            ' Microsft Oracle OLEDB provider has problems processing the database name
            ' (makes it uppercase and so on). To avoid these problems for configuration
            ' string, when server type is ORACLE, we will add database name to configuration
            ' value.
            ' This is true for all those 3rd party providers. For configuration string we
            ' always add database name for ORACLE server type.
            If Me.TypeOfServer = ServerType.ORACLE AndAlso Not IsNothing(Me.DatabaseName) Then
                ' ToConnectionString already stripped the trailing ';', so the separator is added
                ' here. For "Data Source=orcl" with no database option this appends
                ' "Database=orcl", since the Oracle database name falls back to the server value.
                connStr = connStr & ";" & Me._elementDatabase & "=" & Me.DatabaseName
            End If
            Return connStr
        End Function

        ''' <summary>
        ''' Parse splits on ';' and then on the first '=', with no quoting or trimming. " Server=x"
        ''' stores the key " server", which no property recognizes. A name without '=' gets "". A later duplicate
        ''' name replaces an earlier one. A Nothing string returns Nothing.
        ''' </summary>
        Public Shared Function Parse(ByVal connectionName As String, ByVal connectionString As String) As DatabaseConnection
            If Not IsNothing(connectionString) Then
                Dim newConnection As DatabaseConnection = New DatabaseConnection()
                newConnection.ConnectionName = connectionName

                ' One trailing ';' is dropped so it doesn't produce an empty last segment. Empty
                ' segments elsewhere, as in "a=1;;b=2", store an empty key with an empty value.
                If (connectionString.EndsWith(";")) Then connectionString = connectionString.Substring(0, connectionString.Length - 1)
                Dim parts As String() = connectionString.Split(";"c)
                Dim element As String
                Dim item As String()
                Dim name As String
                Dim value As String
                ' Add options to list of the options.
                For Each element In parts
                    name = Nothing
                    value = ""
                    item = element.Split(New Char() {"="c}, 2)
                    If (item.Length > 0) Then
                        name = item(0)
                        If (item.Length > 1) Then
                            value = item(1)
                        End If
                    End If
                    ' This goes through SetProperty rather than the typed properties. A parsed
                    ' provider therefore does not set the type, and the Access defaults are not
                    ' added. TypeOfServer derives the type from the provider on its first read.
                    If Not IsNothing(name) Then newConnection.SetProperty(name.ToLower(CultureInfo.InvariantCulture), value)
                Next

                Return newConnection
            Else
                Return Nothing
            End If
        End Function

        Private _Elements As Hashtable
        Private _ConnectionName As String
        Private _TypeOfServer As ServerType
    End Class

#If Not BASECLASSES_NO_SYSTEM_CONFIGURATION Then
End Namespace
#End If
