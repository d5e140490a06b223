' Sends mail over SMTP using a mailbox's outgoing settings. The message comes either from a
' cl_SYRINEXMail_Inhalt converted by clMailsConverter or from a file read by clMailFromFile. Both
' paths go through SendMail, which returns "Gesendet" or the error message.
Imports TelviMex.Core
Imports Limilabs.Mail

Public Class cl_MailSMTP

	''' <summary>
	''' mail is ByRef because the conversion writes absender and GesamteEmail back into it.
	''' </summary>
	Public Function EmailSenden(Anmeldung As cl_Mail_Postfach, ByRef mail As cl_SYRINEXMail_Inhalt) As String
		Dim mlc As New clMailsConverter
		Dim email As Limilabs.Mail.IMail = mlc.SYRINEXMailToiMail(mail, Anmeldung.Bezeichnung, Anmeldung.Emailadresse)
		Dim Status As String = SendMail(Anmeldung, email)
		Return Status
	End Function

	Public Function SendMailFormFile(Anmeldung As cl_Mail_Postfach, ByRef Mailpfad As String) As String
		Dim clmff As New clMailFromFile

		Dim mail As Limilabs.Mail.IMail = clmff.GetMailByFile(Mailpfad)
		Dim Status As String = SendMail(Anmeldung, mail)
		Return Status
	End Function

	Private Function SendMail(Anmeldung As cl_Mail_Postfach, ByRef email As Limilabs.Mail.IMail) As String

		Try
			Using smtp As New Limilabs.Client.SMTP.Smtp
				AddHandler smtp.ServerCertificateValidate, AddressOf Validate

				Dim status As Limilabs.Client.SMTP.ISendMessageResult


				' Servers whose name contains "office365" use OAuth: the settings returned by
				' Login supply Passwort as the OAuth2 token, connected with STARTTLS and no
				' explicit port. Other servers use SSL or a plain connection on the configured
				' port, with optional STARTTLS and a login only when a user name is set.
				If Anmeldung.Postausgang.Server.ToLower.Contains("office365") Then
					Dim oas As New clOAUTH_Microsoft
					Anmeldung = oas.Login(Anmeldung, True)
					smtp.Connect(Anmeldung.Postausgang.Server)
					smtp.StartTLS()
					smtp.LoginOAUTH2(Anmeldung.Postausgang.Benutzer, Anmeldung.Postausgang.Passwort)

				Else
					If Anmeldung.Postausgang.SSL Then
						smtp.ConnectSSL(Anmeldung.Postausgang.Server, Anmeldung.Postausgang.Port)
					Else
						SYRINEXLog.Write(String.Format("smtp Login ohne SSL {0}:{1}", Anmeldung.Postausgang.Server, Anmeldung.Postausgang.Port), Me)
						smtp.Connect(Anmeldung.Postausgang.Server, Anmeldung.Postausgang.Port)
					End If

					If Anmeldung.Postausgang.STARTTLS Then
						smtp.StartTLS()
					End If
					If Anmeldung.Postausgang.Benutzer <> "" Then
						smtp.UseBestLogin(Anmeldung.Postausgang.Benutzer, Anmeldung.Postausgang.Passwort)
					End If
				End If

				' An exception from connecting, logging in or sending goes to the Catch, which
				' logs it and returns ex.Message instead of throwing.
				status = smtp.SendMessage(email)
				smtp.Close()
			End Using

			Return "Gesendet"
		Catch ex As Exception
			SYRINEXLog.Write(String.Format("smtp Fehler: {0}", ex.Message), Me, True)
			Return ex.Message
		End Try


	End Function

	''' <summary>
	''' The server certificate is accepted only when .NET reports no SSL policy errors.
	''' </summary>
	Private Sub Validate(sender As Object, e As Limilabs.Client.ServerCertificateValidateEventArgs)

		If e.SslPolicyErrors = System.Net.Security.SslPolicyErrors.None Then
			e.IsValid = True
		Else
			e.IsValid = False
		End If
	End Sub
End Class
