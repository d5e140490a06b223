Imports TelviMex.Core.Models

''' <summary>
''' As in the other test class, every test instance first points everything at the test database.
''' </summary>
Public Class TicketTests
    Public Sub New()
        TestDatabase.Use()
    End Sub

    <Fact>
    Public Sub NewTicketIsSavedWithNumberAndLoadedBack()
        Dim mbID = TelviMex.Basic.Daten.db.Ticket.Insert("Insert into Mitarbeiter (Vorname, Name) VALUES ('Eva', 'Muster')")
        Dim adresse = CInt(TelviMex.Basic.Daten.db.Ticket.Insert("Insert into adressen (Firma1) values ('Kunde GmbH')"))
        Dim ap = TelviMex.Basic.Daten.db.Ticket.Insert($"Insert into ansprechpartner (Adresse, Vorname) values ({adresse}, 'Olga')")
        Dim ticket As New clTemplateTicket With {.Bezeichnung = "Drucker defekt", .AdresseID = adresse, .LetzterBearbeiter = mbID, .Datum = Now}
        ' The first sub-ticket carries an employee, a contact, one text and one attachment; the
        ' second has only a title and an empty text list, so the save is checked with both shapes.
        ticket.Unterticket = {New clTemplateUnterticket With {
            .Bezeichnung = "Erster Schritt", .Mitarbeiter = {mbID}, .Gruppen = {}, .Ansprechpartner = ap,
            .Texte = {New clTemplateTicketText With {.Datum = Now, .VonHeader = "Eva", .PlainText = "Papierstau", .HTMLText = "<p>Papierstau</p>", .Mitarbeiter = mbID}},
            .Anhaenge = {New clTemplateTicketsAnhang With {.Identifikation = "log.txt", .Data = Text.Encoding.UTF8.GetBytes("inhalt")}}},
            New clTemplateUnterticket With {.Bezeichnung = "Zweiter Schritt", .Texte = {}}}

        ' The save returns the new ticket's ID, which the reload uses.
        Dim id = New clTicketSpeichern().TicketSpeichern(ticket)

        Assert.True(id > 0)
        Dim loaded = New clTicketLaden().LoadTicket(id)
        Assert.Equal("Drucker defekt", loaded.Bezeichnung)
        ' Saving assigns a ticket number, and the two sub-tickets get the numbers 1 and 2.
        Assert.False(String.IsNullOrEmpty(loaded.TicketNR))
        Assert.Equal({1, 2}, loaded.Unterticket.Select(Function(u) u.Nummer).OrderBy(Function(n) n).ToArray())
        Dim ut = loaded.Unterticket.Single(Function(u) u.Nummer = 1)
        Assert.Equal({mbID}, ut.Mitarbeiter)
        Assert.Equal(ap, ut.AnsprechpartnerFull.ID)
        Assert.Equal("Papierstau", Assert.Single(ut.Texte).PlainText)
        ' Identifikation holds the path of the file the attachment bytes were written to, so
        ' reading that file back gives "inhalt".
        Dim pfad = CStr(db.Ticket.SQLausführen("Select Identifikation from Ticket_Anhaenge where Ticket_ID=" & id)(0)(0))
        Assert.Equal("inhalt", IO.File.ReadAllText(pfad))
    End Sub

    <Fact>
    Public Sub TemplateModelsReportTheirChanges()
        Dim ticket As New clTemplateTicket With {.Datum = New Date(2030, 1, 2), .DruckEinstellungen = New clTemplateTicketDruck}
        Dim adresse As New clTemplateAdresse With {.ID = 7}
        Dim ap As New clTemplateAnsprechpartner With {.ID = 3, .Vorname = "Olga", .Name = "Kunde"}
        Dim mb As New clTemplateMitarbeiter With {.Vorname = "Ina", .Name = "Vorlage"}
        Dim taetigkeit As New clTemplateTaetigkeiten With {.Abgeschlossen = True, .Sort = 2, .Bezeichnung = "Prüfen"}
        Assert.Contains("Datum", ticket.Changes)
        Assert.Contains("ID", adresse.Changes)
        Assert.Equal({"ID", "Vorname", "Name"}, ap.Changes)
        Assert.Equal({"Vorname", "FullName", "Name"}, mb.Changes)
        Assert.Equal({"Abgeschlossen", "Sort", "Bezeichnung"}, taetigkeit.Changes)
        ticket.Changes.Clear()
        ticket.Datum = New Date(2030, 1, 2)
        Assert.Empty(ticket.Changes)
    End Sub

    <Fact>
    Public Sub StatesAreSavedLoadedAndDeleted()
        Dim status As New clTicketStatus()
        Dim name = "Warten-" & Guid.NewGuid().ToString("N")
        ' Save takes a list and reports success with True; the random name keeps the check apart
        ' from other states.
        Assert.True(status.Save(New List(Of clTemplateTicketStatus) From {New clTemplateTicketStatus With {.Bezeichnung = name, .Sort = 3, .Reaktionszeit = TimeSpan.FromHours(2)}}))

        Dim saved = status.Load().Single(Function(s) s.Bezeichnung = name)
        Assert.Equal(TimeSpan.FromHours(2), saved.Reaktionszeit)
        ' A state saved without AutomatischAbschliessen loads back with Nothing.
        Assert.Null(saved.AutomatischAbschliessen)

        status.Delete(saved)
        ' After Delete, a fresh Load no longer contains the state.
        Assert.DoesNotContain(status.Load(), Function(s) s.Bezeichnung = name)
    End Sub
End Class
