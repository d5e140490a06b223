''' <summary>
''' Klasse zum Laden der Tickets mit allen Unterklassen
''' </summary>
Public Class clTicketLaden

    ''' <summary>
    ''' Funktion zum Laden des Tickets
    ''' </summary>
    ''' <param name="TicketID">TicketID des Tickets</param>
    ''' <param name="TicketsID"></param>
    ''' <param name="Ticket"></param>
    ''' <param name="UnterticketsOhneDetails"></param>
    ''' <returns></returns>
    Public Function LoadTicket(TicketID As Integer, Optional TicketsID As Integer = 0, Optional ByRef Ticket As Models.clTemplateTicket = Nothing, Optional UnterticketsOhneDetails As Boolean = False) As Models.clTemplateTicket

        ' Because Ticket is ByRef, a caller can pass an existing object to be filled; when Nothing
        ' is passed, the new instance created here is also written back to the caller's variable.
        If Ticket Is Nothing Then Ticket = New Models.clTemplateTicket

        ' Only the header columns are read here; if no row matches, the ticket is returned
        ' unchanged, either empty or as passed in, and no sub-tickets are loaded.
        Dim dt = db.Ticket.SQLausführen("Select ID,Status,Adresse,TicketNR,Bezeichnung,Abgeschlossen,Prioritaet from ticket where ID=" & TicketID)
        If dt.Rows.Count > 0 Then
            Dim row = dt.Rows(0)
            Ticket.ID = CInt(row.Item("ID"))
            Ticket.Status = GetSafe.ToInt(row("Status"))
            Ticket.AdresseID = GetSafe.ToInt(row("Adresse"))
            Ticket.TicketNr = GetSafe.ToStr(row("TicketNR"))
            Ticket.Prioritaet = GetSafe.ToStr(row("Prioritaet"))
            ' The address is looked up only for a positive AdresseID; with 0 or a missing address
            ' row, Adresse keeps whatever value it had before.
            If Ticket.AdresseID > 0 Then
                Dim drAdr = db.Ticket.SQLausführen("Select * from adressen where ID=" & Ticket.AdresseID.ToString)
                If drAdr.Rows.Count > 0 Then
                    Ticket.Adresse = New Models.clTemplateAdresse
                    Ticket.Adresse = SYRINEXHelper.FillClass(Ticket.Adresse, drAdr, 0)
                End If
            End If

            Ticket.Bezeichnung = GetSafe.ToStr(row("Bezeichnung"))
            Ticket.Abgeschlossen = GetSafe.ToBool(row("Abgeschlossen"))

            ' TicketsID and the detail flag are passed straight through: 0 loads every sub-ticket
            ' of this ticket, and any other value loads only that one sub-ticket.
            Ticket.Unterticket = LoadTickets(TicketID, TicketsID, UnterticketsOhneDetails)
        End If
        Return Ticket
    End Function

    ''' <summary>
    ''' Funktion zum Laden aller Unterklassen
    ''' </summary>
    ''' <param name="TicketID">TicketID vom Ticket zu dem diese Unterklasse gehört</param>
    ''' <param name="TicketsID"></param>
    ''' <param name="OhneDetails"></param>
    Public Function LoadTickets(TicketID As Integer, Optional TicketsID As Integer = 0, Optional OhneDetails As Boolean = False) As Models.clTemplateUnterticket()
        Dim tickets As New List(Of Models.clTemplateUnterticket)

        ' Outer joins keep sub-tickets that have no contact person, type or contact type;
        ' Ticket_Art is joined twice under two aliases, once for Typ and once for Kontaktart, to
        ' supply both descriptions.
        Dim sql = "Select ts.*,ap.Vorname as ApVorname, ap.[Name] as ApName,ta.Bezeichnung as ArtBezeichnung,KonArt.Bezeichnung as KontaktartBezeichnung from tickets ts left outer Join ansprechpartner ap on ts.Ansprechpartner = ap.ID left outer Join Ticket_Art ta on ts.Typ = ta.ID left outer Join Ticket_Art KonArt on KonArt.ID = ts.Kontaktart "
        ' A nonzero TicketsID filters on the sub-ticket ID alone and ignores TicketID; for
        ' example, LoadTickets(5, 12) returns at most sub-ticket 12, even if it belongs to another
        ' ticket.
        If TicketsID = 0 Then
            sql &= $"where ts.TICKETID={TicketID}"
        Else
            sql &= $"where ts.ID={TicketsID}"

        End If

        Dim dt = db.Ticket.SQLausführen(sql)

        For Each r As DataRow In dt.Rows

            Dim unterticket As New Models.clTemplateUnterticket
            unterticket.ID = GetSafe.ToInt(r("ID"))
            unterticket.Bezeichnung = GetSafe.ToStr(r("Bezeichnung"))
            unterticket.Kontaktart = GetSafe.ToInt(r("Kontaktart"))
            unterticket.KontaktartBezeichnung = GetSafe.ToStr(r("KontaktartBezeichnung"))
            unterticket.Art = GetSafe.ToInt(r("Typ"))
            unterticket.ArtBezeichnung = GetSafe.ToStr(r("ArtBezeichnung"))
            unterticket.Status = GetSafe.ToInt(r("Status"))
            unterticket.Berechnen = GetSafe.ToInt(r("Berechnen"))
            unterticket.BerechnenProzent = GetSafe.ToInt(r("Berechnen_prozent"))
            unterticket.Nummer = GetSafe.ToInt(r("Nr"))
            ' Two extra queries per sub-ticket split ticket_bearbeiter into assigned employees
            ' (rows with Mitarbeiter set) and assigned groups (rows with Gruppe set).
            unterticket.Mitarbeiter = GetSafe.ToIntArray(db.Ticket.SQLausführen($"Select Mitarbeiter from ticket_bearbeiter where Tickets = {unterticket.ID} And Mitarbeiter Is Not null"))
            unterticket.Gruppen = GetSafe.ToIntArray(db.Ticket.SQLausführen($"Select Gruppe from ticket_bearbeiter where Tickets = {unterticket.ID} And Gruppe Is Not null"))
            unterticket.LastUpdate = GetSafe.ToDate(r("LastUpdate"))
            unterticket.Termin = GetSafe.ToDate(r("Erinnerung"))

            ' The details need further queries for each sub-ticket; with OhneDetails, Zeiten,
            ' Texte and Taetigkeiten are not loaded.
            If OhneDetails = False Then
                Dim tickzeiten As New clZeitenLaden
                unterticket.Zeiten = tickzeiten.LoadTimesTickets(unterticket.ID, False)
                unterticket.Texte = LoadTexts(unterticket.ID)
                unterticket.Taetigkeiten = LoadTaetigkeiten(unterticket.ID)
            End If
            ' The contact person is built from the joined columns, so no extra query is needed;
            ' the ID comes from the sub-ticket row even when the join found no person.
            unterticket.AnsprechpartnerFull = New Models.clTemplateAnsprechpartner(GetSafe.ToInt(r("Ansprechpartner")), GetSafe.ToStr(r("ApVorname")), GetSafe.ToStr(r("ApName")))

            tickets.Add(unterticket)
        Next

        Return tickets.ToArray
    End Function

    ''' <summary>
    ''' Funktion zum Laden der Texte
    ''' </summary>
    ''' <param name="Tickets">TicketsID vom Unterticket</param>
    Public Function LoadTexts(Tickets As Integer) As Models.clTemplateTicketText()
        ' Texts marked deleted are excluded, with a NULL Geloescht counting as not deleted; only
        ' Art values below 4 are returned, newest first.
        Dim sqlText = "Select tt.*,m.ID as MitarbeiterID, m.Vorname, m.Name " &
            "from TicketTexteHTML tt left outer Join mitarbeiter m on tt.Mitarbeiter = m.ID " &
            "where (tt.Geloescht is null or tt.Geloescht = 0) " &
            $"and tt.TicketsID={Tickets} and tt.Art < 4 " &
            "order by tt.Datum DESC"
        Dim texts As New List(Of Models.clTemplateTicketText)
        Dim dt = db.Ticket.SQLausführen(sqlText)
        For Each r As DataRow In dt.Rows
            Dim text As New Models.clTemplateTicketText
            text.VonHeader = GetSafe.ToStr(r("Von"))
            text.HTMLText = GetSafe.ToStr(r("HTMLText"))
            text.PlainText = GetSafe.ToStr(r("PlainText"))
            ' When only HTML is stored, the plain text is produced by loading the HTML into a
            ' DevExpress RichEditDocumentServer and reading its Text; the result is not saved, so
            ' the conversion runs again on every load.
            If text.HTMLText <> "" And text.PlainText = "" Then
                Dim docSrv As New DevExpress.XtraRichEdit.RichEditDocumentServer
                docSrv.HtmlText = text.HTMLText
                text.PlainText = docSrv.Text
                docSrv.Dispose()
            End If
            text.Datum = GetSafe.ToDate(r("Datum"))
            ' The whole row is handed over; the join supplies MitarbeiterID, Vorname and Name for
            ' building the employee.
            text.MitarbeiterOb = New Models.clTemplateMitarbeiter(r)
            texts.Add(text)
        Next
        Return texts.ToArray

    End Function

    ''' <summary>
    ''' Funktion zum Laden der Tätigkeiten
    ''' </summary>
    ''' <param name="Tickets">TicketsID vom Unterticket</param>
    Public Function LoadTaetigkeiten(Tickets As Integer) As Models.clTemplateTaetigkeiten()
        ' There is no ORDER BY, so activities come back in database order; Sort is read into each
        ' item but is not used for ordering here.
        Dim dt = db.Ticket.SQLausführen("Select * from Taetigkeiten where TicketsID = " & Tickets.ToString)
        Dim tae As New List(Of Models.clTemplateTaetigkeiten)
        For Each r As DataRow In dt.Rows
            Dim taet As New Models.clTemplateTaetigkeiten
            taet.Bezeichnung = GetSafe.ToStr(r("Bezeichnung"))
            taet.Abgeschlossen = GetSafe.ToBool(r("Abgeschlossen"))
            taet.Sort = GetSafe.ToInt(r("Sort"))
            ' The recorded times are loaded separately for each activity, using that activity's
            ' own ID rather than the sub-ticket ID.
            taet.Zeiten = (New clZeitenLaden).LoadTimesTaetigkeiten(CInt(r("ID")), False)
            tae.Add(taet)
        Next
        Return tae.ToArray

    End Function
End Class
