Imports TelviMex.Core.Models

''' <summary>
''' xUnit creates a new instance for each test, so the settings and db.Ticket point at the test
''' database before every test; each test then inserts its own rows.
''' </summary>
Public Class LibraryJobTests
    Public Sub New()
        TestDatabase.Use()
    End Sub

    ''' <summary>
    ''' The returned value is taken as the new row's ID and used as the key in the following
    ''' inserts.
    ''' </summary>
    Private Shared Function Insert(sql As String) As Integer
        Return TelviMex.Basic.Daten.db.Ticket.Insert(sql)
    End Function

    <Fact>
    Public Sub BillableTimesAreRoundedToTheTypesInterval()
        ' The interval of 15 minutes drives the expected values: the open 20-minute entry rounds
        ' up to 2 units, i.e. 30 minutes, and the billed 10-minute entry (Berechnet 1) rounds up
        ' to 1 unit, i.e. 15 minutes.
        Dim art = Insert("Insert into Ticket_Art (Bezeichnung, Intervall) values ('Support', 15)")
        Dim mb = Insert("Insert into Mitarbeiter (Vorname, Name) values ('Tom', 'Zeit')")
        Dim adresse = Insert("Insert into adressen (Firma1) values ('Zeit AG')")
        Dim ticket = Insert($"Insert into ticket (Bezeichnung, Adresse) values ('Zeiten', {adresse})")
        Dim tickets = Insert($"Insert into tickets (TICKETID, Typ) values ({ticket}, {art})")
        Insert($"Insert into ticket_zeiten (Ticket_ID, Tickets_ID, Mitarbeiter, Datum_von, Datum_bis, Berechnet) values ({ticket}, {tickets}, {mb}, '2030-01-01 10:00', '2030-01-01 10:20', 0)")
        Insert($"Insert into ticket_zeiten (Ticket_ID, Tickets_ID, Mitarbeiter, Datum_von, Datum_bis, Berechnet) values ({ticket}, {tickets}, {mb}, '2030-01-01 11:00', '2030-01-01 11:10', 1)")

        ' Both entries come back, billed and open, each with the ticket's address.
        Dim zeiten = New clZeitenLaden().LoadTimesTicket(ticket, True)

        Assert.Equal(2, zeiten.Length)
        Assert.All(zeiten, Sub(z) Assert.Equal(adresse, z.Adresse))
        Dim position As New TicketsBrechnen.clTemplatePosition()
        For Each z In zeiten
            position.AddZeit(z)
        Next
        ' Only the open entry counts here, which is 30 minutes after rounding.
        Assert.Equal(TimeSpan.FromMinutes(30), position.MinutenOffen)
        ' The first loaded entry is expected to be the 20-minute one, which is 2 units.
        Assert.Equal(2.0, zeiten(0).Einheiten)

        ' The ticket yields one work item. Offen counts open units (2), ZeitenOffen counts open
        ' minutes (30) and ZeitGesamt counts open plus billed minutes (30 + 15 = 45).
        Dim vorgang = New TicketsBrechnen.clTicketBerechnen().FromTicket(ticket).Single()
        Assert.Equal((adresse, 2.0, 30.0, 45.0), (vorgang.Adresse, vorgang.Offen, vorgang.ZeitenOffen, vorgang.ZeitGesamt))
        Assert.Equal(45.0, New TicketsBrechnen.clTicketBerechnen().FromAdresse(adresse).Single().ZeitGesamt)
    End Sub

    <Fact>
    Public Async Function ReportOfAnAddressListsItsRoundedTimes() As Task
        ' Four entries cover the cases: 20 minutes with interval 15 become 30, 12 minutes with
        ' interval 0 stay 12, 25 minutes on a sub-ticket without type stay 25, and a 10-minute
        ' call with interval 15 becomes 15.
        Dim art = Insert("Insert into Ticket_Art (Bezeichnung, Intervall) values ('Vor Ort', 15)")
        Dim mb = Insert("Insert into Mitarbeiter (Vorname, Name) values ('Ida', 'Bericht')")
        Dim adresse = Insert("Insert into adressen (Firma1) values ('Bericht KG')")
        Dim ticket = Insert($"Insert into ticket (Bezeichnung, Adresse, TicketNR) values ('Server', {adresse}, 'T-9')")
        Dim tickets = Insert($"Insert into tickets (TICKETID, Typ, Bezeichnung) values ({ticket}, {art}, 'Update')")
        Insert($"Insert into ticket_zeiten (Ticket_ID, Tickets_ID, Mitarbeiter, Datum_von, Datum_bis) values ({ticket}, {tickets}, {mb}, '2030-02-03 10:00', '2030-02-03 10:20')")
        ' A type with interval 0 and a sub-ticket without type keep the minutes as they are.
        Dim ohneIntervall = Insert($"Insert into tickets (TICKETID, Typ, Bezeichnung) values ({ticket}, {Insert("Insert into Ticket_Art (Bezeichnung, Intervall) values ('Telefon', 0)")}, 'Anruf')")
        Dim ohneArt = Insert($"Insert into tickets (TICKETID, Bezeichnung) values ({ticket}, 'Notiz')")
        Insert($"Insert into ticket_zeiten (Ticket_ID, Tickets_ID, Mitarbeiter, Datum_von, Datum_bis) values ({ticket}, {ohneIntervall}, {mb}, '2030-02-04 10:00', '2030-02-04 10:12')")
        Insert($"Insert into ticket_zeiten (Ticket_ID, Tickets_ID, Mitarbeiter, Datum_von, Datum_bis) values ({ticket}, {ohneArt}, {mb}, '2030-02-05 10:00', '2030-02-05 10:25')")
        ' A call is rounded up to its type's interval too.
        Insert($"Insert into Telefon_log (Adresse, Mitarbeiter, TicketArt, Datum_von, Datum_bis, Bemerkung) values ({adresse}, {mb}, {art}, '2030-02-06 10:00', '2030-02-06 10:10', 'Rückruf')")

        ' The range 1 to 28 February includes all four entries, dated 3 to 6 February.
        Dim bericht = Await New TicketberichtManager().GetBericht(adresse, New Date(2030, 2, 1), New Date(2030, 2, 28))

        Assert.Equal({12.0, 15.0, 25.0, 30.0}, bericht.Zeiten.Select(Function(z) z.Dauer.TotalMinutes).OrderBy(Function(m) m).ToArray())
        Dim zeit = bericht.Zeiten.Single(Function(z) z.Dauer.TotalMinutes = 30)
        ' The label joins ticket number, ticket title and sub-ticket title, and the employee's
        ' name is first name plus surname.
        Assert.Equal("T-9: Server Update", zeit.Bezeichnung)
        Assert.Equal(TimeSpan.FromMinutes(30), zeit.Dauer)
        Assert.Equal("Ida Bericht", zeit.MitarbeiterName)
    End Function

    <Fact>
    Public Sub OnlineAccountLogsInWithItsNewPassword()
        Dim manager As New clOnlineAccountManager()
        Dim name = "kunde-" & Guid.NewGuid().ToString("N")
        ' A new unique name gets an ID above 0; saving the same name again returns 0 instead.
        Dim id = manager.UserSpeichern(0, 0, 0, True, name, True)
        Assert.True(id > 0)
        ' The same name can't be taken twice.
        Assert.Equal(0, manager.UserSpeichern(0, 0, 0, True, name, True))

        manager.ChangePasswort(id, "geheim", False)
        Assert.True(manager.LoginAdresse(name, "geheim").Erfolgreich)
        Assert.False(manager.LoginAdresse(name, "falsch").Erfolgreich)
    End Sub

    <Fact>
    Public Sub TicketTextsAreBuiltIntoOneHtmlDocument()
        Dim tickets = Insert("Insert into tickets (Bezeichnung) values ('Texte')")
        Insert($"Insert into TicketTexteHTML (TicketsID, Datum, Von, HTMLText, PlainText, Art) values ({tickets}, '2030-01-01 09:00', 'Eva', '<p>Erster &amp; Text</p>', 'Erster & Text', 0)")
        Insert($"Insert into TicketTexteHTML (TicketsID, Datum, Von, HTMLText, PlainText, Art) values ({tickets}, '2030-01-02 09:00', 'Tom', '<p>Zweiter Text</p>', 'Zweiter Text', 0)")

        ' The newer text (2 January) must come first, and the entity stays encoded in the HTML;
        ' the rich-edit server decodes it to "&" when loading the HTML.
        Dim html = New cl_TicketTexteFunktionen().AllesNeuAufBauen(tickets, True)

        Assert.StartsWith("<html>", html)
        Assert.Contains("Erster &amp; Text", html)
        Assert.True(html.IndexOf("Zweiter Text") < html.IndexOf("Erster &amp; Text"))
        Dim doc As New DevExpress.XtraRichEdit.RichEditDocumentServer With {.HtmlText = html}
        Assert.Contains("Erster & Text", doc.Text)

        Insert($"Insert into TicketTexte (TicketsID, Datum, Von, PlainText, Art) values ({tickets}, '2030-01-03 09:00', 'Eva', 'Alter Text', 0)")
        ' Read by work item, only the TicketTexte row comes back, with its PlainText in the column
        ' rtfText and none of the HTML texts.
        Dim texte = New cl_TicketTexteLaden().GetTicketTexte(0, tickets, "my", "")
        Assert.Equal("Alter Text", CStr(Assert.Single(texte.Rows.Cast(Of DataRow)())("rtfText")))
        ' Without a work item the ticket's own texts are read, not those of every ticket.
        Dim ticket = Insert("Insert into ticket (Bezeichnung) values ('Ohne Vorgang')")
        Insert($"Insert into TicketTexte (TicketID, TicketsID, Datum, Von, PlainText, Art) values ({ticket}, 0, '2030-01-04 09:00', 'Eva', 'Zum Ticket', 0)")
        ' This text belongs to another ticket ID and must not be read for this ticket.
        Insert($"Insert into TicketTexte (TicketID, TicketsID, Datum, Von, PlainText, Art) values ({ticket + 1000}, 0, '2030-01-04 09:00', 'Eva', 'Fremdes Ticket', 0)")
        texte = New cl_TicketTexteLaden().GetTicketTexte(ticket, 0, "my", "")
        Assert.Equal("Zum Ticket", CStr(Assert.Single(texte.Rows.Cast(Of DataRow)())("rtfText")))

        ' An old chat message with RTF only is taken over with its text.
        Dim chat = Insert($"Insert into tickets (TICKETID, Bezeichnung) values ({ticket}, 'Chat')")
        ' In the interpolated string {{ and }} give single braces, and MySQL reads \\ in a literal
        ' as one backslash, so the stored value is plain RTF.
        Insert($"Insert into Chat (TicketsID, Datum, nachricht_rtf) values ({chat}, '2030-01-05 09:00', '{{\\rtf1\\ansi Bitte zurückrufen}}')")
        ' The result is not needed; the call itself is expected to write the message into
        ' TicketTexteHTML, with its text taken from the RTF.
        Call New cl_TicketTexteLaden().GetTicketTexte(ticket, chat, "my", "")
        ' Trim allows for whitespace around the extracted text.
        Assert.Equal("Bitte zurückrufen", CStr(db.Ticket.SQLausführen("Select PlainText from TicketTexteHTML where TicketsID=" & chat, False).Rows(0)(0)).Trim())
    End Sub
End Class
