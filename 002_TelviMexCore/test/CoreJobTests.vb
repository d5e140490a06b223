Imports TelviMex.Basic
Imports TelviMex.Core.Models
Imports TelviMex.Core.Verbindungen

''' <summary>Tenant, ticket overview, open-ticket markers, address sync, connections, report settings, default font and log.</summary>
Public Class CoreJobTests
    ''' <summary>
    ''' xUnit creates a new instance for each test method, so this initializer calls
    ''' TestDatabase.Use() before every test body.
    ''' </summary>
    Private ReadOnly folder As String = TestDatabase.Use()

    ''' <summary>
    ''' Returns the value db.Ticket.Insert reports for the new row. The tests use it as that row's
    ''' ID in later statements and assertions.
    ''' </summary>
    Private Shared Function Insert(sql As String) As Integer
        Return TelviMex.Basic.Daten.db.Ticket.Insert(sql)
    End Function

    <Fact>
    Public Sub MandantOverviewAndOpenMarkers()
        Dim mandant As New clMandant
        mandant.SaveMandant(New clTemplateMandant With {.Firma = "Service GmbH", .Ort = "Köln"})
        mandant.SaveMandant(New clTemplateMandant With {.Firma = "Service GmbH", .Ort = "Bonn"})
        ' Two saves leave a single Mandant row holding the second save's values, which the count
        ' check below confirms.
        Assert.Equal(("Service GmbH", "Bonn"), (mandant.LoadMandant().Firma, mandant.LoadMandant().Ort))
        Assert.Equal(1, CInt(db.Ticket.SQLausführen("Select count(*) from Mandant", False).Rows(0)(0)))

        Dim mb = Insert("Insert into Mitarbeiter (Vorname, Name) values ('Uwe', 'Offen')")
        Dim adresse = Insert("Insert into adressen (Suchbegriff) values ('Liste KG')")
        Dim ticket = Insert($"Insert into ticket (Bezeichnung, Adresse, Sichtbar, Abgeschlossen, LastUpdate) values ('Übersicht Drucker', {adresse}, 1, 0, NOW())")
        Dim fremd = Insert($"Insert into ticket (Bezeichnung, Adresse, Sichtbar, Abgeschlossen, LastUpdate) values ('Übersicht Fremd', {adresse}, 1, 0, NOW())")
        Insert($"Insert into ticket_bearbeiter (Ticket, Mitarbeiter) values ({ticket}, {mb})")
        ' Only the ticket that has mb as an assignee is listed, even though fremd belongs to the
        ' same address.
        Dim liste = New clLoadTicketliste().LoadUebersicht(mb)
        Assert.Equal({ticket}, liste.Select(Function(t) t.ID).ToArray())
        Assert.Equal("Liste KG", liste(0).AdresseSuchbegriff)
        ' With employee 0, filtering by address and the search text "Fremd" returns only the
        ' ticket that is not assigned.
        Assert.Equal({fremd}, New clLoadTicketliste().LoadUebersicht(0, adresse, "Fremd").Select(Function(t) t.ID).ToArray())

        clTicketGeoeffnet.SetTicketGeoeffnet(mb, ticket, True)
        ' Other users, here employee 0, see the employee who has the ticket open. For that same
        ' employee the result is "".
        Assert.Contains("Uwe", clTicketGeoeffnet.GetCurrentMitarbeiterForTicket(0, ticket))
        Assert.Equal("", clTicketGeoeffnet.GetCurrentMitarbeiterForTicket(mb, ticket))
        ' UeberallAbmelden removes every open marker of mb, so afterwards nobody is reported for
        ' the ticket.
        clTicketGeoeffnet.UeberallAbmelden(mb)
        Assert.Equal("", clTicketGeoeffnet.GetCurrentMitarbeiterForTicket(0, ticket))
    End Sub

    <Fact>
    Public Sub AddressSyncCopiesAddressAndContactsFromTheExternalDatabase()
        ' The external database is the test database under another name. The settings must be
        ' changed before db.Reset, so that db.Fremd uses the new connection.
        Dim manager = TestDatabase.ConnectionString.Replace("ticketsystem_test", "manager_test")
        PublicSettings.Instance.SQLAnbindung.db_art = "my"
        PublicSettings.Instance.SQLAnbindung.db_connstr = manager
        db.Reset()
        ' Sends the insert and LAST_INSERT_ID() as one call, so the new external ID comes back in
        ' the first cell.
        Dim extern = db.Fremd.SQLausführen("Insert into Adressen (Firma1, Ort, `E-Mail`) values ('Extern AG', 'Ulm', 'info@extern.localhost'); Select LAST_INSERT_ID()", False).Rows(0)(0).ToString()
        db.Fremd.SQLausführen($"Insert into Ansprechpartner (Adresse, Vorname, Name, EMail) values ({extern}, 'Eva', 'Extern', 'eva@extern.localhost')", False)

        Dim sync As New cl_AdressenSync
        Dim intern = sync.adresse_uebernehmen(extern)
        Dim row = db.Ticket.SQLausführen("Select Firma1, Ort, EMail, Fremd_ID from adressen where ID=" & intern, False).Rows(0)
        Assert.Equal(("Extern AG", "Ulm", "info@extern.localhost", CInt(extern)), (row("Firma1").ToString(), row("Ort").ToString(), row("EMail").ToString(), CInt(row("Fremd_ID"))))
        Assert.Equal("Eva", db.Ticket.SQLausführen("Select Vorname from ansprechpartner where Adresse=" & intern, False).Rows(0)(0).ToString())

        db.Fremd.SQLausführen($"Update Adressen set Ort='Augsburg' where Adresse={extern}", False)
        db.Fremd.SQLausführen($"Delete from Ansprechpartner where Adresse={extern}", False)
        ' Calling with an empty external ID and the internal ID refreshes the existing address.
        ' The changed city is copied, and contacts deleted on the external side are also removed
        ' internally.
        Assert.Equal(intern, sync.adresse_uebernehmen("", intern))
        Assert.Equal("Augsburg", db.Ticket.SQLausführen("Select Ort from adressen where ID=" & intern, False).Rows(0)(0).ToString())
        Assert.Equal(0, db.Ticket.SQLausführen("Select ID from ansprechpartner where Adresse=" & intern, False).Rows.Count)
    End Sub

    <Fact>
    Public Sub ConnectionsAreATreePerAddress()
        Dim adresse = Insert("Insert into adressen (Suchbegriff) values ('Fernwartung')")
        Dim manager As New clVerbindungManager
        ' A new address starts with exactly one root node, named after the address's Suchbegriff.
        Dim root = manager.GetList(adresse).Single()
        Assert.Equal("Fernwartung", root.Bezeichnung)
        Dim ordner = manager.CreateFolder(adresse, root.ID, "Server")
        Dim verbindung = manager.CreateConnection(adresse, ordner)
        ' The count is 1 after adding a folder and a connection, so folders are not counted.
        Assert.Equal(1, manager.GetCountVerbindungen(adresse))
        Dim item = manager.GetList(adresse).Single(Function(v) v.ID = verbindung)
        item.Bezeichnung = "Fileserver"
        manager.SaveChanges({item})
        Assert.Equal("Fileserver", manager.GetList(adresse).Single(Function(v) v.ID = verbindung).Bezeichnung)
        manager.Loeschen(verbindung)
        Assert.Equal(0, manager.GetCountVerbindungen(adresse))
    End Sub

    <Fact>
    Public Sub QueriesWithLeadingSpaceOrTopReadRows()
        Dim adresse = Insert("Insert into adressen (Suchbegriff) values ('Abfrage')")
        ' A query is still treated as a row-returning query when it starts with spaces and a line
        ' break.
        Assert.Equal("Abfrage", db.Ticket.SQLausführen(" " & vbCrLf & "Select Suchbegriff from adressen where ID=" & adresse, False).Rows(0)(0).ToString())
        Assert.Equal(1, db.Ticket.SQLausführen("SELECT TOP 1 ID FROM adressen", False).Rows.Count)
        ' A column name that starts with "top" must not be mistaken for a TOP clause.
        Assert.Equal("ohne", db.Ticket.SQLausführen("select topnr from (select 'ohne' as topnr) t", False).Rows(0)(0).ToString())
    End Sub

    <Fact>
    Public Sub ReportSettingsFontAndLog()
        ' The Einstellungen folder is created before Save so that the settings file can be
        ' written.
        IO.Directory.CreateDirectory(IO.Path.Combine(AppContext.BaseDirectory, "Einstellungen"))
        Dim einstellungen As New clEinstellungenTicketbericht With {.PostfachID = 7, .EinstellbarProArt = True}
        einstellungen.Save()
        Dim geladen = clEinstellungenTicketbericht.Load()
        Assert.Equal((7, True), (geladen.PostfachID, geladen.EinstellbarProArt))

        PublicSettings.Instance.DefaultFont.FamilyName = "Arial"
        PublicSettings.Instance.DefaultFont.Size = 11
        Dim doc As New DevExpress.XtraRichEdit.RichEditDocumentServer With {.HtmlText = "<p>Text</p>"}
        clFont.SetFontToRichEdit(doc)
        ' SetFontToRichEdit writes the default family and size into the document's HTML as inline
        ' CSS.
        Assert.Contains("font-family:'Arial';font-size:11pt", doc.HtmlText)
        Dim farbe = Drawing.Color.Black
        PublicSettings.Instance.DefaultFont.ColorName = Drawing.Color.FromArgb(255, 0, 128, 192).Name
        clFont.Load(farbe)
        ' The assertion requires Load to write the configured color back into farbe, replacing the
        ' initial Black.
        Assert.Equal(Drawing.Color.FromArgb(255, 0, 128, 192).ToArgb(), farbe.ToArgb())

        ' The GUID makes the line unique, so Contains cannot match a line left by an earlier run.
        Dim meldung = "Logzeile " & Guid.NewGuid().ToString()
        SYRINEXLog.Write(meldung, Me, False)
        ' Single() requires exactly one log file for today's date that matches the *_Ticket.log
        ' pattern.
        Dim logs = IO.Directory.GetFiles(IO.Path.Combine(AppContext.BaseDirectory, "Log"), $"*_{Date.Now:dd_MM_yyyy}_Ticket.log")
        Assert.Contains(meldung, IO.File.ReadAllText(logs.Single()))
    End Sub
End Class
