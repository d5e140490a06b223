Imports MimeKit
Imports TelviMex.Core.Models

''' <summary>
''' Each test makes its own mailbox row and unique subjects, so tests can share the one local inbox
''' without counting each other's mails.
''' </summary>
Public Class MailJobTests
    ''' <summary>
    ''' Field initialisers run for each test instance, so every test gets a new temp folder and
    ''' freshly pointed settings and database.
    ''' </summary>
    Private ReadOnly folder As String = TestMailbox.Use()
    Private ReadOnly mail As New clSYRINEXMail

    ''' <summary>
    ''' The "N" format gives 32 hex digits without hyphens, and the first eight are appended, as in
    ''' "Senden" plus a space and eight hex digits. TestMailbox.Count matches by substring, so this
    ''' keeps counts from picking up earlier runs.
    ''' </summary>
    Private Shared Function Betreff(text As String) As String
        Return text & " " & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' Polls the IMAP inbox up to 20 times with 500 ms pauses, about ten seconds in all, and
    ''' returns once anzahl mails are there. On timeout it returns silently and the following Assert
    ''' reports the failure.
    ''' </summary>
    Private Shared Sub Warten(subject As String, anzahl As Integer)
        For i = 1 To 20
            If TestMailbox.Count(subject) >= anzahl Then Return
            Threading.Thread.Sleep(500)
        Next
    End Sub

    <Fact>
    Public Sub SendMail_WithCcBccAndAttachment_ArchivesAndRecordsIt()
        Dim postfach = mail.GetPostfach(TestMailbox.NewPostfach())
        Dim anhang = System.IO.Path.Combine(folder, "liste.txt")
        System.IO.File.WriteAllText(anhang, "Position 1")
        ' The Emails row exists before sending so SendMail has a DBID whose ArchivPfad and
        ' Gesendet it can fill in.
        Dim dbid = TestMailbox.Insert("Insert into Emails (Betreff) values ('ausgehend')")
        Dim subject = Betreff("Senden")
        ' The HTML holds an inline data: image; the archived copy is later expected to refer to it
        ' by "cid:" and not to list it as an attachment.
        Dim inhalt As New cl_SYRINEXMail_Inhalt With {.Empfaenger = "ticket@localhost", .CC = "ticket@localhost", .BCC = "ticket@localhost", .Bezeichnung = subject,
            .HTMLInhalt = "<p>Hallo</p><img src=""data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP8z8DwHwAFBQIAX8jx0gAAAABJRU5ErkJggg=="">",
            .Anhaenge = {anhang}, .DBID = dbid}

        ' SendMail reports success with the text "Gesendet".
        Assert.Equal("Gesendet", mail.SendMail(postfach, inhalt))

        Dim row = TelviMex.Core.db.Ticket.SQLausführen("Select ArchivPfad, Gesendet from Emails where ID=" & dbid, False).Rows(0)
        Dim archiv = MimeMessage.Load(row("ArchivPfad").ToString())
        Assert.Equal(subject, archiv.Subject)
        ' Single() also proves the inline image did not end up among the attachments; only
        ' liste.txt counts.
        Assert.Equal("liste.txt", archiv.Attachments.Single().ContentDisposition.FileName)
        Assert.Contains("cid:", archiv.HtmlBody)
        Assert.Equal(1, CInt(row("Gesendet")))
        ' The archived copy keeps the Bcc header, so it can be checked here beside Cc.
        Assert.Equal(("ticket@localhost", "ticket@localhost"), (archiv.Cc.Mailboxes.Single().Address, archiv.Bcc.Mailboxes.Single().Address))
        ' To, CC and BCC all name the same address, yet exactly one delivered copy is expected.
        Warten(subject, 1)
        Assert.Equal(1, TestMailbox.Count(subject))
        ' Any result other than "Gesendet" passes for an unknown recipient; the exact failure text
        ' is not fixed.
        Assert.NotEqual("Gesendet", mail.SendMail(mail.GetPostfach(TestMailbox.NewPostfach()), New cl_SYRINEXMail_Inhalt With {.Empfaenger = "niemand@localhost", .Bezeichnung = subject}))
    End Sub

    <Fact>
    Public Sub SendMailFromServer_SendsQueuedMails()
        ' A rule list with only the rule named 5 checked; the next assert relies on that rule
        ' being EmailsNurVonServerSenden.
        Dim regeln = "<?xml version=""1.0""?><ArrayOfClRegel><clRegel><Name>5</Name><Checked>true</Checked></clRegel></ArrayOfClRegel>"
        Dim postfach = mail.GetPostfach(TestMailbox.NewPostfach(regeln))
        Assert.True(postfach.Regel(cl_Mail_Postfach.RegelNamen.EmailsNurVonServerSenden))
        Dim subject = Betreff("Warteschlange")
        Dim dbid = TestMailbox.Insert("Insert into Emails (Betreff) values ('warteschlange')")

        ' With that rule on, SendMail still answers "Gesendet" but only queues the mail; the next
        ' checks show a file in Postausgang/Offen and nothing in the inbox.
        Assert.Equal("Gesendet", mail.SendMail(postfach, New cl_SYRINEXMail_Inhalt With {.Empfaenger = "ticket@localhost", .Bezeichnung = subject, .HTMLInhalt = "<p>später</p>", .DBID = dbid}))
        ' Sent right after the first and without a DBID, so the queue must hold a second file and
        ' not overwrite the first.
        Assert.Equal("Gesendet", mail.SendMail(postfach, New cl_SYRINEXMail_Inhalt With {.Empfaenger = "ticket@localhost", .Bezeichnung = subject, .HTMLInhalt = "<p>gleich danach</p>"}))
        Dim offen = System.IO.Path.Combine(postfach.MailArchiv, "Postausgang", "Offen")
        ' Two mails queued within one second keep two files.
        Assert.Equal(2, System.IO.Directory.GetFiles(offen).Length)
        ' Nothing has reached the inbox yet, because queued mails wait for SendMailFromServer.
        Assert.Equal(0, TestMailbox.Count(subject))

        ' A first attempt that fails renames the files; the second one sends them and points the row at the sent file.
        postfach.Postausgang.Port = 1
        mail.SendMailFromServer(postfach)
        ' After the failed run every queued file name carries "Versuch1".
        Assert.All(System.IO.Directory.GetFiles(offen), Sub(f) Assert.Contains("Versuch1", f))
        ' Port 25 is the local SMTP server again, so this run delivers both mails.
        postfach.Postausgang.Port = 25
        mail.SendMailFromServer(postfach)
        Assert.Empty(System.IO.Directory.GetFiles(offen))
        Warten(subject, 2)
        Assert.Equal(2, TestMailbox.Count(subject))
        Dim archiv = TelviMex.Core.db.Ticket.SQLausführen("Select ArchivPfad from Emails where ID=" & dbid, False).Rows(0)(0).ToString()
        ' The path is passed as the message so a failure shows which file was missing.
        Assert.True(System.IO.File.Exists(archiv), archiv)
    End Sub

    <Fact>
    Public Sub LoadNewMails_FiltersSpamAndFoldersAndMakesTickets()
        Dim postfach = mail.GetPostfach(TestMailbox.NewPostfach())
        mail.TestPostfaecher(postfach)
        ' Reloaded after TestPostfaecher so the special-folder lookups below read the stored row,
        ' not the object loaded before.
        postfach = mail.GetPostfach(postfach.ID)
        Dim spam = postfach.GetSpecialFolderID(cl_Mail_Postfach.SpecialFolders.Spam)
        Dim gelöscht = postfach.GetSpecialFolderID(cl_Mail_Postfach.SpecialFolders.Gelöscht)
        TestMailbox.Insert("Insert into Blacklist (Absender) values ('spam.localhost')")
        ' A subject filter that moves "Newsletter" mails into the Gelöscht folder.
        TestMailbox.Insert("Insert into Emailordner_Filter (EmailordnerID, Betreff) values (@ordner, @betreff)", ("@ordner", gelöscht), ("@betreff", "Newsletter"))
        Dim kunde = Betreff("Kundenanfrage")
        Dim gewinn = Betreff("Gewinn")
        ' The three mails go straight to the local SMTP server, without TLS, so LoadNewMailsV2 has
        ' customer, spam and newsletter input.
        Using smtp As New MailKit.Net.Smtp.SmtpClient()
            smtp.Connect("localhost", 25, MailKit.Security.SecureSocketOptions.None)
            For Each m In {("kunde@acme.localhost", kunde), ("werbung@spam.localhost", gewinn), ("info@news.localhost", "Newsletter")}
                Dim msg As New MimeMessage()
                msg.From.Add(MailboxAddress.Parse(m.Item1))
                msg.To.Add(MailboxAddress.Parse("ticket@localhost"))
                msg.Subject = m.Item2
                msg.Body = New TextPart("plain") With {.Text = "Bitte um Rückruf"}
                smtp.Send(msg)
            Next
            smtp.Disconnect(True)
        End Using
        ' A fixed pause for delivery instead of Warten, since three different subjects are sent.
        Threading.Thread.Sleep(1500)

        mail.LoadNewMailsV2(postfach)
        ' After a known id only the later mails are listed.
        Dim empfaenger As New cl_MailIMAPV2
        ' "0" lists every uid in the inbox; at least three exist, because three mails were just
        ' sent.
        Dim alle = empfaenger.GetUIDS(postfach, "0")
        ' Asking after the second-to-last uid must give only the last one; with uids ending 41, 42
        ' that is {42}.
        Assert.Equal({alle.Last()}, empfaenger.GetUIDS(postfach, alle(alle.Length - 2)))

        Dim rows = TelviMex.Core.db.Ticket.SQLausführen("Select Betreff, Ordner, ArchivPfad, Von, Inhalt from Emails where Postfach=" & postfach.ID, False).Rows.Cast(Of DataRow).ToList()
        Dim anfrage = rows.Single(Function(r) r("Betreff").ToString() = kunde)
        ' The ordinary customer mail lands in the Posteingang folder.
        Assert.Equal(postfach.GetSpecialFolderID(cl_Mail_Postfach.SpecialFolders.Posteingang), CInt(anfrage("Ordner")))
        ' Trim drops line ends the stored body may carry around the text.
        Assert.Equal("Bitte um Rückruf", anfrage("Inhalt").ToString().Trim())
        Assert.True(System.IO.File.Exists(anfrage("ArchivPfad").ToString()))
        Assert.Equal(spam, CInt(rows.Single(Function(r) r("Betreff").ToString() = gewinn)("Ordner")))
        ' "Newsletter" is not made unique, so more than one row may match, and Last is used where
        ' Single would throw.
        Assert.Equal(gelöscht, CInt(rows.Last(Function(r) r("Betreff").ToString() = "Newsletter")("Ordner")))
        Dim ticket = TelviMex.Core.db.Ticket.SQLausführen("Select t.ID from ticket t where t.Bezeichnung=@b", New SqlClient.SqlParameter("@b", kunde))
        ' Exactly one ticket is made for the customer mail, and none for the blacklisted one.
        Assert.Equal(1, ticket.Rows.Count)
        Assert.Equal(0, TelviMex.Core.db.Ticket.SQLausführen("Select ID from ticket where Bezeichnung=@b", New SqlClient.SqlParameter("@b", gewinn)).Rows.Count)
    End Sub

    <Fact>
    Public Sub MailZuTicket_AnswerGoesToTheTicketInItsSubject()
        Dim postfach = mail.GetPostfach(TestMailbox.NewPostfach())
        Dim neu As New cl_SYRINEXMail_Inhalt With {.Bezeichnung = "Drucker defekt", .absender = "kunde@acme.localhost", .PlainText = "geht nicht", .HTMLInhalt = "<p>geht nicht</p>"}
        ' The first call builds a ticket from the template and mail; the second stores it and
        ' returns its database id.
        Dim ticket = mail.MailZuTicket(New clTemplateTicket, neu, postfach)
        Dim id = mail.MailZuTicket(ticket)
        Assert.True(id > 0)
        ' TicketNR comes from the ticket row and Nr from its first tickets row; both make up the
        ' number quoted in a reply subject.
        Dim nummer = TelviMex.Core.db.Ticket.SQLausführen("Select t.TicketNR, ts.Nr from ticket t join tickets ts on ts.TICKETID = t.ID where t.ID=" & id, False).Rows(0)

        ' With TicketNR "V-1" and Nr 1 the subject reads "AW: [TicketNr.V-1-1] Drucker defekt".
        Dim antwort As New cl_SYRINEXMail_Inhalt With {.Bezeichnung = $"AW: [TicketNr.{nummer("TicketNR")}-{nummer("Nr")}] Drucker defekt", .absender = "kunde@acme.localhost", .PlainText = "jetzt geht er"}
        ' PrüfeMail must find the ticket by the number in the subject and return its id.
        Assert.Equal(id, New clMailzuTicket().PrüfeMail(postfach, antwort))
        Dim texte = TelviMex.Core.db.Ticket.SQLausführen("Select PlainText from TicketTexteHTML where TicketID=" & id & " order by ID", False)
        ' Both texts belong to the same ticket, first the original and then the answer, in
        ' insertion order.
        Assert.Equal({"geht nicht", "jetzt geht er"}, texte.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()).ToArray())
        ' The first tickets row still has Nr 1 after the answer was added.
        Assert.Equal(1, CInt(TelviMex.Core.db.Ticket.SQLausführen("Select Nr from tickets where TICKETID=" & id, False).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Postfaecher_ListGetTestAndRules()
        Dim id = TestMailbox.NewPostfach()
        ' Employee 77's own mailbox, with a wrong IMAP password, so its connection test and folder
        ' list fail.
        Dim eigenes = TestMailbox.Insert("Insert into Postfaecher (Mitarbeiter, Bezeichnung, Posteingang_Server, Posteingang_Port, Posteingang_Benutzer, Posteingang_Passwort) values (77, 'Eigenes', 'localhost', 143, 'ticket', 'falsch')")
        ' Without the second argument only employee 77's own mailbox is listed.
        Assert.Equal({eigenes}, mail.GetAllAccounts(77).Select(Function(p) p.ID).ToArray())
        ' With True the global mailboxes of employee 0 are listed as well.
        Assert.Contains(id, mail.GetAllAccounts(77, True).Select(Function(p) p.ID))
        ' The third argument narrows the list to the one mailbox id.
        Assert.Equal({id}, mail.GetAllAccounts(77, True, id).Select(Function(p) p.ID).ToArray())
        ' An unknown id gives Nothing rather than an error.
        Assert.Null(mail.GetPostfach(999999))

        Assert.True(mail.VerbindungTesten(mail.GetPostfach(id)))
        Assert.False(mail.VerbindungTesten(mail.GetPostfach(eigenes)))
        Assert.Contains("INBOX", New cl_MailIMAP().GetFolders(mail.GetPostfach(id)).Split(";"c))
        ' A failed login gives an empty folder list rather than an exception.
        Assert.Equal("", New cl_MailIMAP().GetFolders(mail.GetPostfach(eigenes)))
        ' STARTTLS without SSL connects once, as the real login does.
        TestMailbox.Insert("Update Postfaecher set Posteingang_STARTTLS=1 where ID=@id", ("@id", id))
        Assert.True(mail.VerbindungTesten(mail.GetPostfach(id)))

        Dim postfach = mail.GetPostfach(id)
        ' Index 1 of the rule list is checked; the asserts below rely on it being
        ' JedeEmailAlsNeuesTicket.
        postfach.Regeln(1).Checked = True
        ' GetRegelXML writes the list back in the XML form that GetPostfach reads.
        TestMailbox.Insert("Update Postfaecher set Regeln=@r where ID=@id", ("@r", mail.GetRegelXML(postfach.Regeln)), ("@id", id))
        Assert.True(mail.GetPostfach(id).Regel(cl_Mail_Postfach.RegelNamen.JedeEmailAlsNeuesTicket))
        ' Another rule is checked too, to prove only the changed one was turned on.
        Assert.False(mail.GetPostfach(id).Regel(cl_Mail_Postfach.RegelNamen.EmailsLöschen))
    End Sub

    <Fact>
    Public Sub MailFromFile_ReadsEmlAndAttachments()
        Dim pfad = System.IO.Path.Combine(folder, "anfrage.eml")
        Dim body As New BodyBuilder With {.HtmlBody = "<p>Siehe Anhang</p>"}
        body.Attachments.Add("daten.csv", System.Text.Encoding.UTF8.GetBytes("a;b"))
        Dim inner As New MimeMessage With {.Subject = "Weitergeleitet", .Body = New TextPart("plain") With {.Text = "innen"}}
        ' The forwarded mail is attached as a message part, which GetAnhangFromMail finds under
        ' its subject plus ".eml".
        body.Attachments.Add(New MessagePart With {.Message = inner, .ContentDisposition = New ContentDisposition(ContentDisposition.Attachment)})
        Dim msg As New MimeMessage With {.Subject = "Anfrage", .Body = body.ToMessageBody()}
        msg.From.Add(MailboxAddress.Parse("kunde@acme.localhost"))
        msg.WriteTo(pfad)

        Assert.Equal("Anfrage", mail.GetMailByFile(pfad).Subject)
        Assert.Contains("Siehe Anhang", New clMailFromFile().OpenMailFile(pfad))
        Dim converter As New clMailsConverter
        Assert.Equal("a;b", System.Text.Encoding.UTF8.GetString(converter.GetAnhangFromMail(pfad, "daten.csv")))
        Assert.Contains("innen", System.Text.Encoding.UTF8.GetString(converter.GetAnhangFromMail(pfad, "Weitergeleitet.eml")))
        ' A name that matches no attachment gives Nothing.
        Assert.Null(converter.GetAnhangFromMail(pfad, "fehlt.txt"))
        Dim inhalt = converter.MailtoSYRINEXMail(mail.GetMailByFile(pfad), "7")
        ' HatAnhaenge is True because the file carries two attachments.
        Assert.Equal(("kunde@acme.localhost", True), (inhalt.absender, inhalt.HatAnhaenge))
    End Sub

    <Fact>
    Public Sub TicketzuMail_FillsTemplatePlaceholders()
        Dim adresse = TestMailbox.Insert("Insert into adressen (Firma1) values ('Vorlage AG')")
        Dim mb = TestMailbox.Insert("Insert into mitarbeiter (Vorname, Name) values ('Ina', 'Vorlage')")
        Dim ticket = TestMailbox.Insert("Insert into ticket (Bezeichnung, TicketNR, Adresse) values ('Monitor flackert', 'V-1', @a)", ("@a", adresse))
        Dim ap = TestMailbox.Insert("Insert into ansprechpartner (Adresse, Vorname, Name, Anrede) values (@a, 'Olga', 'Kunde', 'Frau')", ("@a", adresse))
        ' Bearbeiter, Ansprechpartner and Email_empfaenger of this tickets row feed the
        ' placeholders and the recipient.
        Dim tickets = TestMailbox.Insert("Insert into tickets (TICKETID, Nr, Bezeichnung, Bearbeiter, Ansprechpartner, Email_empfaenger) values (@t, 1, 'Prüfen', @m, @ap, 'olga@acme.localhost')", ("@t", ticket), ("@m", mb), ("@ap", ap))
        ' The placeholder [AP_<b>Vorname</b>] is split by a tag, so replacing it has to match
        ' across markup.
        Dim vorlage = TestMailbox.Insert("Insert into Mail_Vorlagen (Bezeichnung, InhaltHTML) values ('Antwort', '<p>Hallo [AP_<b>Vorname</b>],</p><p>zu [Ticketnummer]: [TICKETBETREFF]</p><p>[Mitarbeiter_Name]</p>')")

        Dim erstellt = New clTicketzuMail().MailErstellen(tickets, vorlage)
        ' The subject is built as "[TicketNr.<TicketNR>-<Nr>] <ticket title>": "V-1" and Nr 1 give
        ' "[TicketNr.V-1-1] Monitor flackert".
        Assert.Equal("[TicketNr.V-1-1] Monitor flackert", erstellt.Bezeichnung)
        Assert.Equal("olga@acme.localhost", erstellt.Empfaenger)
        Dim html = New clTicketzuMail().buildMailBody(tickets, "<p>Hallo [AP_<b>Vorname</b>],</p><p>zu [Ticketnummer]: [TICKETBETREFF]</p><p>[Mitarbeiter_Name]</p>")
        ' The split placeholder is replaced, but its tags stay behind as an empty "<b></b>".
        Assert.Contains("Hallo Olga<b></b>,", html)
        Assert.Contains("zu V-1: Monitor flackert", html)
        Assert.Contains("Ina Vorlage", html)

        ' A reply replaces its placeholder; the history without own mails has no header.
        Dim eintrag = TestMailbox.Insert("Insert into TicketTexteHTML (TicketID, TicketsID, Datum, Von, HTMLText, VonAdresse) values (@t, @ts, NOW(), 'Ina', '<p>Ist erledigt</p>', 0)", ("@t", ticket), ("@ts", tickets))
        Dim mitAntwort = TestMailbox.Insert("Insert into Mail_Vorlagen (Bezeichnung, InhaltHTML) values ('Mit Antwort', '<p>[Mitarbeiter_Antwort]</p><p>[KompletterVerlauf_OhneEigeneEmails]</p>')")
        Dim beantwortet = New clTicketzuMail().MailErstellenFürMail(tickets, mitAntwort, eintrag, False).HTMLInhalt
        Assert.Contains("Ist erledigt", beantwortet)
        Assert.DoesNotContain("[Mitarbeiter_Antwort]", beantwortet)
        Assert.DoesNotContain("Ina:", beantwortet)

        Dim antwort = New clTicketzuMail().GetNewMail(vorlage, "Ina Vorlage")
        Assert.Contains("Ina Vorlage", antwort)
        Assert.Contains("Eingefügt", New clTicketzuMail().GetEMailAnswere("", "<p>Eingefügt</p>", "Ina"))
    End Sub
End Class
