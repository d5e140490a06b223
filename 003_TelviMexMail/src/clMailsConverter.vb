' Converts mail both ways between the Limilabs IMail model and cl_SYRINEXMail_Inhalt, and reads
' single attachments out of stored .eml or .msg files. MailtoSYRINEXMail flattens a received IMail
' into semicolon-joined address strings, subject, date and an attachment flag, and keeps the full
' IMail in GesamteEmail. SYRINEXMailToiMail splits those strings back into mailboxes, builds the
' message and writes it back into the object it was passed. GetAnhangFromMail finds an attachment
' by file name, and ConvertToEML turns an Outlook note .msg into an .eml file.
Imports System.Collections.ObjectModel
Imports TelviMex.Core
Imports Limilabs.Mail
Imports Limilabs.Mail.Headers
Imports Limilabs.Mail.MIME
Imports Limilabs.Mail.MSG

Public Class clMailsConverter

 ''' <summary>
 ''' Builds the flat record from a received IMail; UID is stored as given and is not checked against
 ''' the message. Fields whose headers are missing keep their defaults, except the subject, which
 ''' becomes "leer".
 ''' </summary>
 Public Function MailtoSYRINEXMail(email As Limilabs.Mail.IMail, UID As String) As cl_SYRINEXMail_Inhalt
        Dim SYRINEXMail As New cl_SYRINEXMail_Inhalt
        SYRINEXMail.UID = UID
        If Not email.Subject Is Nothing Then
            SYRINEXMail.Bezeichnung = email.Subject
        Else
            SYRINEXMail.Bezeichnung = "leer"
        End If

		If Not email.From Is Nothing Then
			For Each mailb As MailBox In email.From
				SYRINEXMail.absender &= mailb.Address & ";"
			Next
		Else
			SYRINEXMail.absender = ""
		End If

		If SYRINEXMail.absender.Length > 3 Then
			If SYRINEXMail.absender.Substring(SYRINEXMail.absender.Length - 1) = ";"c Then
				SYRINEXMail.absender = SYRINEXMail.absender.Remove(SYRINEXMail.absender.Length - 1)
			End If
		End If
		' When no From address was collected, the rendered Sender header is used instead.
		If SYRINEXMail.absender = "" Then
			SYRINEXMail.absender = email.Sender.Render
		End If

            ' To entries use Render output rather than the bare Address used for the sender. The
            ' count check means the string always ends in ";" here, so the Substring call stays in
            ' range.
            If email.To IsNot Nothing AndAlso email.To.Count > 0 Then
                For i = 0 To email.To.Count - 1
                    SYRINEXMail.Empfaenger &= email.To(i).Render & ";"
                Next
                If SYRINEXMail.Empfaenger.Substring(SYRINEXMail.Empfaenger.Length - 1) = ";"c Then
                    SYRINEXMail.Empfaenger = SYRINEXMail.Empfaenger.Remove(SYRINEXMail.Empfaenger.Length - 1)
                End If
            End If

        If Not email.MessageID Is Nothing Then
            SYRINEXMail.MessageID = email.MessageID
        End If

        ' NonVisuals are the non-inline parts, so inline images alone do not set HatAnhaenge.
        If email.NonVisuals.Count > 0 Then
            SYRINEXMail.HatAnhaenge = True
        End If

        If email.Date IsNot Nothing Then
            SYRINEXMail.EmpfangenAm = email.Date.Value
        End If

        ' The whole message is kept so callers can later read its body or save it, as ImportMails
        ' does.
        SYRINEXMail.GesamteEmail = email

        Return SYRINEXMail
    End Function

    ''' <summary>
    ''' Mail is ByRef and is changed in place: absender is overwritten with VonEmail, and
    ''' GesamteEmail receives the built message. When BeantworteteEmail is set, the builder comes
    ''' from the Limilabs reply support, so the new message carries the reply context of the
    ''' original; otherwise a fresh From mailbox is added.
    ''' </summary>
    Public Function SYRINEXMailToiMail(ByRef Mail As cl_SYRINEXMail_Inhalt, Von As String, VonEmail As String) As Limilabs.Mail.IMail
        Dim builder As New Limilabs.Mail.MailBuilder()


        Mail.absender = VonEmail
		If Not Mail.BeantworteteEmail Is Nothing Then

			Dim reply As Limilabs.Mail.ReplyBuilder = Mail.BeantworteteEmail.Reply
			builder = reply.Reply(VonEmail)
		Else
				builder.From.Add(New Limilabs.Mail.Headers.MailBox(VonEmail, Von))
		End If


		Dim Empfaenger() As String = Mail.Empfaenger.Split(";", StringSplitOptions.RemoveEmptyEntries)
        ' To, Cc and Bcc are cleared first because a reply builder can already hold recipients;
        ' the semicolon lists alone then decide them.
        builder.To.Clear()
        For Each Adresse In Empfaenger
            If Adresse <> "" Then
                builder.To.Add(New MailBox(Adresse.Trim))
            End If
        Next
        builder.Cc.Clear()
        If Mail.CC IsNot Nothing Then
            Dim CC() As String = Mail.CC.Split(";", StringSplitOptions.RemoveEmptyEntries)
            For Each Adresse In CC
                If Adresse <> "" Then
                    builder.Cc.Add(New MailBox(Adresse.Trim))
                End If
            Next
        End If
        builder.Bcc.Clear()
        If Mail.BCC IsNot Nothing Then
            Dim BCC() As String = Mail.BCC.Split(";", StringSplitOptions.RemoveEmptyEntries)
            For Each Adresse In BCC
                If Adresse <> "" Then
                    builder.Bcc.Add(New MailBox(Adresse.Trim))
                End If
            Next
        End If
        builder.Subject = Mail.Bezeichnung
        builder.Html = Mail.HTMLInhalt
        If Not Mail.Visuals Is Nothing Then
            For Each visual In Mail.Visuals
                Dim vv = builder.AddVisual(visual)
                ' Visuals holds file paths. Each one is embedded inline with its file name as
                ' Content-ID so the HTML can reference it, e.g. "C:\img\logo.png" has its last "\"
                ' at 6, Remove(0, 7) leaves "logo.png".
                Dim fn As String = visual.Remove(0, visual.LastIndexOf("\") + 1)
                vv.ContentId = fn
            Next
        End If
        If Not Mail.Anhaenge Is Nothing Then
            For Each Anhang In Mail.Anhaenge
                builder.AddAttachment(Anhang)
            Next
        End If
        Dim m As Limilabs.Mail.IMail = builder.Create()
        Mail.GesamteEmail = m
        Return m
    End Function

    ''' <summary>
    ''' Returns the bytes of the attachment named Dateiname from a stored .eml or .msg file. It
    ''' returns Nothing when the path is empty or missing, has another extension, or has no match.
    ''' The extension test ignores case.
    ''' </summary>
    Public Function GetAnhangFromMail(Pfad As String, Dateiname As String) As Byte()
        If Pfad <> "" AndAlso IO.File.Exists(Pfad) Then
            If Pfad.ToLower.EndsWith(".eml") Then
                Dim builder As New Limilabs.Mail.MailBuilder()
                Dim mail As Limilabs.Mail.IMail = builder.CreateFromEmlFile(Pfad)

                ' This list also includes attachments of inner, attached messages. An attached
                ' message matches when its subject equals Dateiname without its last extension,
                ' e.g. "Angebot 12.eml" matches subject "Angebot 12". Any other part matches on
                ' its exact file name.
                Dim Anhänge As ReadOnlyCollection(Of MimeData) = mail.ExtractAttachmentsFromInnerMessages
                For Each mime As MimeData In Anhänge
                    If TypeOf mime Is IMailContainer Then
                        Dim MailContainer As IMailContainer = mime
                        Dim ContainerMail As Limilabs.Mail.IMail = MailContainer.Message
                        Dim strComp As String = Dateiname.Remove(Dateiname.LastIndexOf("."))
                        If ContainerMail.Subject = strComp Then
                            Dim OutputPath As String = IO.Path.Combine(IO.Path.GetTempPath, "TelviMex")
                            If Not IO.Directory.Exists(OutputPath) Then
                                IO.Directory.CreateDirectory(OutputPath)
                            End If
                            OutputPath = IO.Path.Combine(OutputPath, Dateiname)
                            Dim stream As New IO.MemoryStream()
                            mime.Save(stream)

                            Return mime.Data
                        End If
                    Else
                        If mime.FileName = Dateiname Then
                            Return mime.Data
                        End If
                    End If
                Next
            ElseIf Pfad.ToLower.EndsWith(".msg") Then

                ' Only Note-type .msg files are read. An attachment matches on its exact name or,
                ' for an .eml target, after underscores and spaces are removed from both names:
                ' "Re_ Angebot.eml" and "Re Angebot.eml" both become "ReAngebot.eml".
                Using converter = New Limilabs.Mail.MSG.MsgConverter(Pfad)
                    If converter.Type = Limilabs.Mail.MSG.MsgType.Note Then
                        Dim email = converter.CreateMessage
                        Console.WriteLine("Subject: {0}", email.Subject)
                        Console.WriteLine("Sender name: {0}", email.Sender?.Name)
                        Console.WriteLine("Sender address: {0}", email.Sender?.Address)
                        Console.WriteLine("Attachments: {0}", email.Attachments.Count)

                        For Each Anhang In email.Attachments
                            If Anhang.FileName = Dateiname Then
                                Return Anhang.Data
                            ElseIf Dateiname.EndsWith(".eml") Then
                                If Anhang.FileName.Replace("_", "").Replace(" ", "") = Dateiname.Replace("_", "").Replace(" ", "") Then
                                    Return Anhang.Data
                                End If
                            End If
                        Next
                    End If
                End Using
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes the .eml next to the .msg, whatever the extension's casing, and always returns "".
    ''' Non-note files produce no output.
    ''' </summary>
    Public Function ConvertToEML(pfad As String) As String
        Using converter = New Limilabs.Mail.MSG.MsgConverter(pfad)
            If converter.Type = Limilabs.Mail.MSG.MsgType.Note Then

                Dim email = converter.CreateMessage
                Dim file = email.Render
                ' ChangeExtension replaces only the last extension, so "a.b.msg" becomes
                ' "a.b.eml".
                Dim emlPfad As String = IO.Path.ChangeExtension(pfad, ".eml")


                email.Save(emlPfad)

            End If
        End Using
        Return ""
    End Function
End Class
