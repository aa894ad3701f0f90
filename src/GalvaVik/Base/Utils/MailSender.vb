' Builds and sends one email through System.Web.Mail. Callers store senders, recipients,
' attachment paths, subject and body with the Add and Set methods, then call SendMessage. The
' shared constructor reads the SMTP server from application settings once and writes it to the
' process-wide SmtpMail.SmtpServer. SendMessage checks the stored state, joins each address list
' into the message and passes it to SmtpMail.Send. The lists stay filled after sending, so the
' Clean methods are needed before reusing an instance for a different message.
Imports System
Imports System.Web
Imports System.Web.Mail
Imports GalvaVik.Base.Configuration
Imports GalvaVik.Base.IO
Imports System.Collections

Namespace GalvaVik.Base.Utils

Public Class MailSender
	Private Shared mailServerName As String = Nothing
	Private Shared emailErrorSupport As String = Nothing
	Private Const EMAIL_SEPARATOR As String = ";"

	Private fromList As ArrayList
	Private toList As ArrayList
	Private ccList As ArrayList
	Private bccList As ArrayList
	Private attachmentList As ArrayList
	Private subject As String
	Private content As String
	Private isHtmlContent As Boolean

	''' <summary>
	''' Runs once before the type is first used. A trimmed server name of one character or fewer
	''' throws here, which makes every later use of MailSender fail.
	''' </summary>
	Shared Sub New()
		mailServerName = ApplicationSettings.Current.GetAppSetting(ApplicationSettings.ConfigurationKey.EmailServer)
		If (mailServerName.Trim().Length > 1) Then
			SmtpMail.SmtpServer = mailServerName
		Else
			Throw New Exception("Must provide an SMTP server name")
		End If
	End Sub

	Public Sub New()
		fromList = New ArrayList(1)
		toList = New ArrayList(5)
		ccList = New ArrayList(5)
		bccList = New ArrayList(5)
		attachmentList = New ArrayList(1)
		subject = ""
		content = ""
		isHtmlContent = False
		' When emailErrorSupport holds an address, each new instance starts with it in Bcc.
		' CleanBCC also removes it, and it counts toward the recipient check in SendMessage.
		If IsNothing(emailErrorSupport) = False Then
			bccList.Add(emailErrorSupport)
		End If

	End Sub

	Public Sub AddFrom(ByVal fromAddress As String)
		fromList.Add(fromAddress)
	End Sub

	Public Sub AddTo(ByVal toAddress As String)
		toList.Add(toAddress)
	End Sub

	Public Sub AddCC(ByVal ccAddress As String)
		ccList.Add(ccAddress)
	End Sub


	Public Sub AddBCC(ByVal bccAddress As String)
		bccList.Add(bccAddress)
	End Sub

	Public Sub AddAttachment(ByVal attachmentFileName As String)
		attachmentList.Add(attachmentFileName)
	End Sub

	Public Sub SetSubject(ByVal subject As String)
		Me.subject = subject
	End Sub

	Public Sub SetContent(ByVal content As String)
		Me.content = content
	End Sub

	Public Sub SetIsHtmlContent(ByVal isHtmlContent As Boolean)
		Me.isHtmlContent = isHtmlContent
	End Sub

	Public Sub CleanFrom()
		fromList.Clear()
	End Sub

	Public Sub CleanTo()
		toList.Clear()
	End Sub

	Public Sub CleanCC()
		ccList.Clear()
	End Sub

	Public Sub CleanBCC()
		bccList.Clear()
	End Sub

	Public Sub CleanAttachments()
		attachmentList.Clear()
	End Sub

	Public Sub SendMessage()
		If fromList.Count < 1 Then
			Throw New InvalidOperationException("You need to set up (from).")
		End If
		' A single address in any of the three lists is enough. For example, with no To, no Cc and
		' one Bcc, 0+0+1 = 1 and the check passes.
		If toList.Count + ccList.Count + bccList.Count < 1 Then
			Throw New InvalidOperationException("You need to set up (to) and/or (cc) and/or (bcc).")
		End If
		If subject.Length < 1 Then
			Throw New InvalidOperationException("You need to set up (subject).")
		End If
		If content.Length < 1 Then
			Throw New InvalidOperationException("You need to set up (content).")
		End If

		' Validation failures above escape unchanged. Anything that fails while building or
		' sending the message surfaces as a generic Exception, with the cause as its
		' InnerException.
		Try
			Dim message As MailMessage = New MailMessage()
			If fromList.Count > 0 Then
				Dim fromAddresses() As String = CType(fromList.ToArray(GetType(String)), String())
				' Several senders become one string, such as "a@x;b@y". The same separator joins
				' each recipient list below.
				message.From = String.Join(EMAIL_SEPARATOR, fromAddresses)
			End If

			If toList.Count > 0 Then
				Dim toAddresses() As String = CType(toList.ToArray(GetType(String)), String())
				message.To = String.Join(EMAIL_SEPARATOR, toAddresses)
			End If
			If ccList.Count > 0 Then
				Dim ccAddresses() As String = CType(ccList.ToArray(GetType(String)), String())
				message.Cc = String.Join(EMAIL_SEPARATOR, ccAddresses)
			End If
			If bccList.Count > 0 Then
				Dim bccAddresses() As String = CType(bccList.ToArray(GetType(String)), String())
				message.Bcc = String.Join(EMAIL_SEPARATOR, bccAddresses)
			End If

			Dim attachment As String
			If attachmentList.Count > 0 Then
				For Each attachment In attachmentList
					' Each stored entry is used as a file path for MailAttachment.
					message.Attachments.Add(New MailAttachment(attachment))
				Next

			End If

			If isHtmlContent Then
				message.BodyFormat = MailFormat.Html
			Else
				message.BodyFormat = MailFormat.Text
			End If
			message.Subject = subject
			message.Body = content
			SmtpMail.Send(message)

		Catch ex As Exception
			Throw New Exception("Unable to send email message.", ex)
		End Try
	End Sub


End Class
End Namespace 'GalvaVik.Base.Utils
