Imports System.IO
Imports System.Web
Imports System.Web.SessionState

''' <summary>
''' Test helpers. Under Mono, System.Web reads its settings from a hosted application's
''' Web.config as soon as a request is current, so the tests that need a request run inside an
''' ASP.NET application domain of their own (ApplicationHost), whose Web.config is tests/App.config
''' with the given settings changed.
''' </summary>
Public Module HostedTestApplication

    Private ReadOnly _hosts As New Dictionary(Of String, HostedTestApplicationRunner)
    Private _factory As HostedTestApplicationFactory

    ''' <summary>
    ''' Outside the host: runs the named test method of the instance's class in the host with these
    ''' settings and returns True (the caller returns). Inside the host: returns False, and the
    ''' caller goes on with the test.
    ''' </summary>
    Public Function RunHosted(test As Object, method As String, ParamArray settings As String()) As Boolean
        If HostedTestApplicationRunner.InHost Then Return False
        Dim failure As String = GetHost(settings).Invoke(test.GetType().AssemblyQualifiedName, method)
        If failure IsNot Nothing Then Throw New Xunit.Sdk.XunitException(failure)
        Return True
    End Function

    ''' <summary>
    ''' The hosts are made from an application domain of their own: making one switches the
    ''' configuration of the domain that makes it to the hosted kind, which the other tests of
    ''' this domain must not see.
    ''' </summary>
    Private Function HostFactory() As HostedTestApplicationFactory
        If _factory Is Nothing Then
            Dim domain As AppDomain = AppDomain.CreateDomain("Hosted test applications", Nothing, AppDomain.CurrentDomain.SetupInformation)
            _factory = CType(domain.CreateInstanceAndUnwrap(GetType(HostedTestApplicationFactory).Assembly.FullName, GetType(HostedTestApplicationFactory).FullName), HostedTestApplicationFactory)
        End If
        Return _factory
    End Function

    Private _hostsFolder As String

    ''' <summary>A folder of this test run's own (removed when it ends) for the hosted applications.</summary>
    Private Function HostsFolder() As String
        If _hostsFolder Is Nothing Then
            _hostsFolder = Path.Combine(Path.GetTempPath(), "backend-hosted-tests-" & Guid.NewGuid().ToString("N"))
            AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() Directory.Delete(_hostsFolder, True)
        End If
        Return _hostsFolder
    End Function

    Private Function GetHost(settings As String()) As HostedTestApplicationRunner
        Dim key As String = String.Join("|", settings)
        SyncLock _hosts
            If Not _hosts.ContainsKey(key) Then
                Dim dir As String = Path.Combine(HostsFolder(), _hosts.Count.ToString())
                Directory.CreateDirectory(Path.Combine(dir, "bin"))
                For Each f As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
                    File.Copy(f, Path.Combine(dir, "bin", Path.GetFileName(f)), True)
                Next
                Dim config As New System.Xml.XmlDocument()
                config.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
                For i As Integer = 0 To settings.Length - 1 Step 2
                    Dim item As System.Xml.XmlElement = CType(config.SelectSingleNode("/configuration/appSettings/add[@key='" & settings(i) & "']"), System.Xml.XmlElement)
                    If item Is Nothing Then
                        item = config.CreateElement("add")
                        item.SetAttribute("key", settings(i))
                        config.SelectSingleNode("/configuration/appSettings").AppendChild(item)
                    End If
                    item.SetAttribute("value", settings(i + 1))
                Next
                config.Save(Path.Combine(dir, "Web.config"))
                ' The site's message resources, which ASP.NET compiles when the application starts.
                Dim resources As String = Path.Combine(dir, "App_GlobalResources")
                Directory.CreateDirectory(resources)
                For Each f As String In Directory.GetFiles(SiteResources(), "*.resx")
                    File.Copy(f, Path.Combine(resources, Path.GetFileName(f)), True)
                Next
                _hosts(key) = HostFactory().Create(dir)
            End If
            Return _hosts(key)
        End SyncLock
    End Function

    ''' <summary>site/App_GlobalResources of this checkout, found upwards from the test output.</summary>
    Private Function SiteResources() As String
        Dim d As DirectoryInfo = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not Directory.Exists(Path.Combine(d.FullName, "site", "App_GlobalResources"))
            d = d.Parent
        End While
        Return Path.Combine(d.FullName, "site", "App_GlobalResources")
    End Function

    ''' <summary>A request with a session of its own as HttpContext.Current.</summary>
    Public Function NewRequestWithSession(Optional user As System.Security.Principal.IPrincipal = Nothing) As HttpContext
        Dim ctx As New HttpContext(New HttpRequest("", "http://localhost/Shop/Products.aspx", ""), New HttpResponse(New StringWriter()))
        Dim session As New HttpSessionStateContainer(Guid.NewGuid().ToString("N"), New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False)
        SessionStateUtility.AddHttpSessionStateToContext(ctx, session)
        If user IsNot Nothing Then ctx.User = user
        HttpContext.Current = ctx
        Return ctx
    End Function

End Module

''' <summary>Makes the hosted application domains (see HostedTestApplication).</summary>
Public Class HostedTestApplicationFactory
    Inherits MarshalByRefObject

    Public Function Create(dir As String) As HostedTestApplicationRunner
        Return CType(System.Web.Hosting.ApplicationHost.CreateApplicationHost(GetType(HostedTestApplicationRunner), "/", dir), HostedTestApplicationRunner)
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class

''' <summary>Runs a test method inside the hosted application domain; gives back the failure text.</summary>
Public Class HostedTestApplicationRunner
    Inherits MarshalByRefObject

    ''' <summary>True in a hosted application domain once it runs a test.</summary>
    Public Shared InHost As Boolean

    Public Function Invoke(typeName As String, method As String) As String
        If Not InHost Then
            ' One request through the pipeline starts the application (and builds its resources).
            System.Web.HttpRuntime.ProcessRequest(New System.Web.Hosting.SimpleWorkerRequest("NoSuchPage.aspx", "", New StringWriter()))
        End If
        InHost = True
        Try
            Dim t As Type = Type.GetType(typeName, True)
            t.GetMethod(method).Invoke(Activator.CreateInstance(t), Nothing)
            Return Nothing
        Catch ex As System.Reflection.TargetInvocationException
            Return ex.InnerException.ToString()
        Catch ex As Exception
            Return ex.ToString()
        End Try
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class

''' <summary>The role provider of the hosted test applications: CORP\jdoe is in Buyers.</summary>
Public Class TestRoleProvider
    Inherits System.Web.Security.RoleProvider

    Public Overrides Function GetRolesForUser(username As String) As String()
        If username.ToLowerInvariant() = "corp\jdoe" Then Return {"Buyers"}
        Return New String() {}
    End Function

    Public Overrides Function IsUserInRole(username As String, roleName As String) As Boolean
        Return Array.IndexOf(GetRolesForUser(username), roleName) >= 0
    End Function

    Public Overrides Property ApplicationName As String

    Public Overrides Sub AddUsersToRoles(usernames() As String, roleNames() As String)
        Throw New NotSupportedException()
    End Sub
    Public Overrides Sub CreateRole(roleName As String)
        Throw New NotSupportedException()
    End Sub
    Public Overrides Function DeleteRole(roleName As String, throwOnPopulatedRole As Boolean) As Boolean
        Throw New NotSupportedException()
    End Function
    Public Overrides Function FindUsersInRole(roleName As String, usernameToMatch As String) As String()
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetAllRoles() As String()
        Return {"Buyers"}
    End Function
    Public Overrides Function GetUsersInRole(roleName As String) As String()
        Throw New NotSupportedException()
    End Function
    Public Overrides Sub RemoveUsersFromRoles(usernames() As String, roleNames() As String)
        Throw New NotSupportedException()
    End Sub
    Public Overrides Function RoleExists(roleName As String) As Boolean
        Return roleName = "Buyers"
    End Function
End Class
