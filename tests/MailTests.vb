Imports System.Diagnostics
Imports BaseClasses.Utils

''' <summary>
''' Mail through MailSender and MailSenderInThread to a local SMTP catcher (Debian python3-aiosmtpd)
''' on the host and port the mail settings name (tests/App.config).
''' </summary>
Public Class MailTests

    ''' <summary>
    ''' Starts aiosmtpd listening on host:port. -u keeps its output unbuffered, so printed messages
    ''' reach the redirected stream as they arrive.
    ''' </summary>
    Private Shared Function StartCatcher(host As String, port As Integer) As Process
        Dim info As New ProcessStartInfo("/usr/bin/python3", "-u -m aiosmtpd -n -l " & host & ":" & port.ToString())
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Dim p As Process = Process.Start(info)
        ' Tries to connect up to 50 times, 100 ms apart, about five seconds. The process is
        ' returned even if it never answers.
        For i As Integer = 1 To 50
            Try
                ' A connection that succeeds shows the catcher is listening. It is closed at once.
                Using c As New System.Net.Sockets.TcpClient(host, port)
                    Return p
                End Using
            Catch ex As System.Net.Sockets.SocketException
                System.Threading.Thread.Sleep(100)
            End Try
        Next
        Return p
    End Function

    <Fact>
    Public Sub AMessageReachesTheConfiguredSmtpServer()
        ' Outside the host this runs the same method inside the hosted application and returns.
        ' Inside it returns False, and the test goes on.
        If RunHosted(Me, NameOf(AMessageReachesTheConfiguredSmtpServer)) Then Return
        Dim mail As New MailSender()
        Dim catcher As Process = StartCatcher(mail.EmailServer.Host, mail.EmailServer.Port)
        Try
            mail.AddFrom("shop@example.com")
            mail.AddTo("buyer@example.com")
            mail.SetSubject("Order 17 shipped")
            mail.SetContent("Your order is on its way.")
            mail.SendMessage()
        Finally
            ' The catcher is killed even when sending throws. Its output is read only afterwards,
            ' to the end.
            catcher.Kill()
        End Try
        Dim received As String = catcher.StandardOutput.ReadToEnd()
        Assert.Contains("Subject: Order 17 shipped", received)
        Assert.Contains("buyer@example.com", received)
    End Sub

    <Fact>
    Public Sub AMessageWithoutRecipientsIsNotSent()
        If RunHosted(Me, NameOf(AMessageWithoutRecipientsIsNotSent)) Then Return
        Dim mail As New MailSender()
        ' This catcher gets a port of its own, one above the configured port.
        mail.EmailServer.Port = mail.EmailServer.Port + 1
        Dim catcher As Process = StartCatcher(mail.EmailServer.Host, mail.EmailServer.Port)
        Try
            mail.AddFrom("shop@example.com")
            mail.SetSubject("Nobody")
            mail.SetContent("Nobody reads this.")
            mail.SendMessage()
        Finally
            catcher.Kill()
        End Try
        ' No subject in the catcher's output means no message was sent.
        Assert.DoesNotContain("Subject: Nobody", catcher.StandardOutput.ReadToEnd())
    End Sub

    ''' <summary>A page of the hosted test application that mails the site's first page, as an application page would.</summary>
    Public Class MailingPage
        Inherits BaseClasses.Web.UI.BasePage
        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            Dim mail As New MailSenderInThread()
            mail.AddFrom("shop@example.com")
            mail.AddTo("buyer@example.com")
            mail.SetSubject("Our shop")
            ' The message body is taken from Default.aspx, given relative to this page.
            mail.SetContentURL("Default.aspx", Me)
            mail.SendMessage()
        End Sub
    End Class

    ' A request of the hosted test application at the running site's address (SITE_URL).
    Private Class SiteAddressRequest
        Inherits System.Web.Hosting.SimpleWorkerRequest
        ''' <summary>
        ''' A request whose server name and port come from SITE_URL, so addresses built from the
        ''' request point at the running site.
        ''' </summary>
        Public Sub New(page As String)
            MyBase.New(page, "", New IO.StringWriter())
        End Sub
        Public Overrides Function GetServerName() As String
            Return New Uri(SiteClient.BaseUrl).Host
        End Function
        Public Overrides Function GetLocalPort() As Integer
            Return New Uri(SiteClient.BaseUrl).Port
        End Function
    End Class

    <Fact>
    Public Sub APageOfTheSiteIsMailedFromAWorkerThread()
        If RunHosted(Me, NameOf(APageOfTheSiteIsMailedFromAWorkerThread)) Then Return
        ' Writes a page into the hosted application's folder that inherits the nested MailingPage
        ' class. The "+" is how a nested type is named.
        IO.File.WriteAllText(IO.Path.Combine(System.Web.HttpRuntime.AppDomainAppPath, "Mailing.aspx"),
            "<%@ Page Language=""C#"" Inherits=""MailTests+MailingPage"" %><%@ Assembly Name=""App.Tests"" %>")
        Dim server As System.Net.Mail.SmtpClient = New MailSender().EmailServer
        Dim catcher As Process = StartCatcher(server.Host, server.Port)
        Dim received As String = ""
        Try
            System.Web.HttpRuntime.ProcessRequest(New SiteAddressRequest("Mailing.aspx"))
            ' The message leaves on a worker thread: wait for the catcher to print it.
            Task.Run(Sub()
                         Dim line As String = ""
                         ' Reads the catcher's lines until the end marker or end of stream, and
                         ' waits up to 40 seconds for that.
                         While line IsNot Nothing AndAlso Not line.StartsWith("------------ END MESSAGE")
                             line = catcher.StandardOutput.ReadLine()
                             received &= line & vbLf
                         End While
                     End Sub).Wait(40000)
        Finally
            catcher.Kill()
        End Try
        ' Appends whatever the killed catcher printed after the loop stopped.
        received &= catcher.StandardOutput.ReadToEnd()
        ' Exactly one message must arrive.
        Assert.Single(Text.RegularExpressions.Regex.Matches(received, "MESSAGE FOLLOWS"))
        Assert.Contains("Subject: Our shop", received)
        ' The heading of Default.aspx in the body shows the page was fetched and mailed.
        Assert.Contains("<h1>Back end example</h1>", received)
    End Sub

End Class
