Imports System.Diagnostics
Imports BaseClasses.Utils

''' <summary>
''' Mail through MailSender to a local SMTP catcher (Debian python3-aiosmtpd) on the host and
''' port the mail settings name (tests/App.config).
''' </summary>
Public Class MailTests

    Private Shared Function StartCatcher(host As String, port As Integer) As Process
        Dim info As New ProcessStartInfo("/usr/bin/python3", "-u -m aiosmtpd -n -l " & host & ":" & port.ToString())
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Dim p As Process = Process.Start(info)
        For i As Integer = 1 To 50
            Try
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
        Assert.DoesNotContain("Subject: Nobody", catcher.StandardOutput.ReadToEnd())
    End Sub

End Class
