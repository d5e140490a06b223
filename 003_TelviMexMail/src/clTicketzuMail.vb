' Builds outgoing mail content for a sub-ticket (a row of "tickets") from a template in
' Mail_Vorlagen. It fills bracketed placeholders with ticket, time, status and contact data, using
' DevExpress RichEditDocumentServer documents. MailErstellen loads the sub-ticket and its parent
' "ticket" row, then sets recipients, sender and attachments. It runs buildMailBody for the HTML
' body and, when the template has its own subject, once more for the plain-text subject. Three
' fields carry state between the methods. dt_ticket is cached by MailErstellen and reused by
' buildMailBody. NeueEmail and TicketTextID, set by MailErstellenFürMail, steer how buildMailBody
' fills the reply and description placeholders. GetNewMail and both GetEMailAnswere overloads
' build a simpler reply text from a template without any ticket lookup.
Imports DevExpress.Office.Utils
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports System.Data.SqlClient
Imports System.IO
Imports TelviMex.Core

Public Class clTicketzuMail

    Dim Betreff As String = ""
    Dim dt_tickets As DataTable
    ''' <summary>
    ''' Parent ticket row of the current sub-ticket. buildMailBody loads it only while it is still
    ''' Nothing, so on a reused instance it keeps the row from the first call.
    ''' </summary>
    Dim dt_ticket As DataTable
    ''' <summary>
    ''' When True, buildMailBody leaves [Mitarbeiter_Antwort] untouched in the output. Only
    ''' MailErstellenFürMail sets it; otherwise it stays False.
    ''' </summary>
    Dim NeueEmail As Boolean = False
    ''' <summary>
    ''' ID of a TicketTexteHTML row. When above zero, that text is loaded as the reply for
    ''' [Mitarbeiter_Antwort], and it is also passed to AllesNeuAufBauen for [Problem_Beschreibung].
    ''' </summary>
    Dim TicketTextID As Integer = 0

    ''' <summary>
    ''' Stores the reply flags in the fields first, because buildMailBody reads them. It then builds
    ''' the mail with the recipients and CC stored on the sub-ticket, and with its attachments. The
    ''' fields keep these values for later calls on the same instance.
    ''' </summary>
    Public Function MailErstellenFürMail(unterticket As Integer, MailVorlageID As Integer, TicketText As Integer, _NeueMail As Boolean) As cl_SYRINEXMail_Inhalt
        NeueEmail = _NeueMail
        TicketTextID = TicketText
        Return MailErstellen(unterticket, MailVorlageID, False, True, False)
    End Function

    ''' <summary>
    ''' Needs an existing sub-ticket, its parent ticket and the template row, because each is read
    ''' through Rows(0) without a count check. Subject and body both come from buildMailBody.
    ''' </summary>
    Public Function MailErstellen(unterticket As Integer, MailVorlageID As Integer, Optional AnBearbeiter As Boolean = False, Optional AnhängeImmer As Boolean = False, Optional AnhängeNie As Boolean = False) As cl_SYRINEXMail_Inhalt
        Dim tickets As DataTable = db.Ticket.SQLausführen("Select * from tickets where ID=" & unterticket, False)
        dt_tickets = tickets
        ' The parent is found through the sub-ticket's TICKETID column and cached in the field for
        ' buildMailBody.
        dt_ticket = db.Ticket.SQLausführen(String.Format("Select * from ticket where ID={0}", tickets.Rows(0).Item("TICKETID")), False)


        Dim tmail As New cl_SYRINEXMail_Inhalt()


        If AnBearbeiter = True Then
            Dim dt_Bearbeiter As DataTable = db.Ticket.SQLausführen("select mb.E_Mail from ticket_bearbeiter tb inner join mitarbeiter mb on tb.Mitarbeiter = mb.ID where Tickets = " & unterticket, False)
            For i = 0 To dt_Bearbeiter.Rows.Count - 1
                If IsDBNull(dt_Bearbeiter.Rows(i).Item(0)) = False Then
                    Dim E_Mail = dt_Bearbeiter.Rows(i).Item(0).ToString
                    If E_Mail.Contains("@") And E_Mail.Contains(".") Then
                        tmail.Empfaenger &= E_Mail & ";"
                    End If
                End If
            Next
        Else
            ' Otherwise the stored recipient and CC fields of the sub-ticket are copied as they
            ' are; a null column leaves the property at its default.
            If IsDBNull(tickets.Rows(0).Item("Email_empfaenger")) = False Then
                tmail.Empfaenger = tickets.Rows(0).Item("Email_empfaenger")
            End If
            If IsDBNull(tickets.Rows(0).Item("Email_CC")) = False Then
                tmail.CC = tickets.Rows(0).Item("Email_CC")
            End If
        End If


        'Vorlage Ermitteln
        Dim dt_vorlagen As DataTable = db.Ticket.SQLausführen("Select * from Mail_Vorlagen where ID=" & MailVorlageID.ToString, False)
        Dim inhalt As String = ""
        ' A template with null InhaltHTML yields an empty body template.
        If IsDBNull(dt_vorlagen.Rows(0).Item("InhaltHTML")) = False Then
            inhalt = dt_vorlagen.Rows(0).Item("InhaltHTML").ToString
        End If


        ' Default subject. With TicketNr 1234, sub-ticket Nr 2 and Bezeichnung "Drucker" it reads
        ' "[TicketNr.1234-2] Drucker".
        Dim newBetreff As String = String.Format("[TicketNr.{0}-{1}] {2}", dt_ticket.Rows(0).Item("TicketNr"), tickets.Rows(0).Item("Nr"), dt_ticket.Rows(0).Item("Bezeichnung"))
        Dim tBetreff As String = GetSafe.ToStr(dt_vorlagen.Rows(0).Item("Betreff"))
        ' A non-empty template subject replaces the default. It is run through buildMailBody with
        ' as_txt True, so its placeholders are filled and plain text, not HTML, comes back.
        If tBetreff <> "" Then
            newBetreff = dt_vorlagen.Rows(0).Item("Betreff").ToString
            newBetreff = buildMailBody(unterticket, newBetreff, True)

        End If

        tmail.Bezeichnung = newBetreff


        ' The sender stays empty unless the template gives a non-empty Absender.
        Dim absender_drucken As String = ""
        If IsDBNull(dt_vorlagen.Rows(0).Item("Absender")) = False Then
            If dt_vorlagen.Rows(0).Item("Absender").ToString <> "" Then
                absender_drucken = dt_vorlagen.Rows(0).Item("Absender").ToString
            End If
        End If


        ' The body uses the same template row. Its placeholders are filled with the field state
        ' set before this call.
        tmail.HTMLInhalt = buildMailBody(unterticket, inhalt)

        'Anhänge hinzufügen
        Dim dt_Anhänge = db.Ticket.SQLausführen("Select * from Ticket_Anhaenge where Tickets_ID=" & unterticket & " and Mail_EntryID is null and Bezeichnung ='Datei'", False)
        ' Attachments come from Ticket_Anhaenge rows of this sub-ticket that have no Mail_EntryID
        ' and Bezeichnung 'Datei'. Identifikation holds the file path.
        Dim anhänge As New List(Of String)
        Dim BadPaths As New List(Of String)
        ' Unless AnhängeNie is set, each path that exists on disk becomes an attachment and each
        ' missing one goes to BadPaths. The caller can then report files that are no longer
        ' available.
        If dt_Anhänge.Rows.Count > 0 And AnhängeNie = False Then
            If AnhängeImmer = True Then
                For j = 0 To dt_Anhänge.Rows.Count - 1
                    Dim fPath As String = dt_Anhänge.Rows(j).Item("Identifikation")
                    If File.Exists(fPath) = True Then
                        anhänge.Add(dt_Anhänge.Rows(j).Item("Identifikation"))
                    Else
                        BadPaths.Add(fPath)
                    End If
                Next
            Else
                For j = 0 To dt_Anhänge.Rows.Count - 1
                    Dim fPath As String = dt_Anhänge.Rows(j).Item("Identifikation")
                    If File.Exists(fPath) = True Then
                        anhänge.Add(dt_Anhänge.Rows(j).Item("Identifikation"))
                    Else
                        BadPaths.Add(fPath)
                    End If
                Next
            End If
        End If
        ' Both arrays are always assigned; they are empty when nothing was found or AnhängeNie was
        ' set.
        tmail.Anhaenge = anhänge.ToArray()
        tmail.AnhaengeNichtVerfuegbar = BadPaths.ToArray()

        tmail.absender = absender_drucken

        Return tmail

    End Function


    ''' <summary>
    ''' Fills the placeholders of vorlage_HTML for one sub-ticket and returns cleaned HTML, or plain
    ''' text when as_txt is set. It returns "" when the sub-ticket does not exist. Block
    ''' placeholders (description, reply, histories) are inserted first and the simple ReplaceAll
    ''' calls run afterwards. Placeholder text inside inserted texts is therefore replaced as well.
    ''' </summary>
    Public Function buildMailBody(unterticket As Integer, vorlage_HTML As String, Optional as_txt As Boolean = False, Optional InlineCss As Boolean = False) As String
        Dim Conv As New RTF2HTML()
        ' The converter's server supplies the HTML export options (InlineCss decides their style).
        ' They are copied into both working documents so all exported HTML matches.
        Dim richEdit As DevExpress.XtraRichEdit.RichEditDocumentServer = Conv.GetRichEditDocumentServer(InlineCss)
        ' Holds only the reply text loaded from TicketTexteHTML, which is later converted and
        ' inserted at [Mitarbeiter_Antwort].
        Dim RichEdit_MailErstellung As New RichEditDocumentServer
        RichEdit_MailErstellung.Options.Export.Html.CopyFrom(richEdit.Options.Export.Html)

        Dim tickets As DataTable = db.Ticket.SQLausführen("Select * from tickets where ID=" & unterticket, False)


        If tickets.Rows.Count = 0 Then
            Return ""
        End If

        ' Reuses the parent ticket cached by MailErstellen; it is queried here only when
        ' buildMailBody is called on a fresh instance.
        If dt_ticket Is Nothing Then
            dt_ticket = db.Ticket.SQLausführen(String.Format("Select * from ticket where ID={0}", tickets.Rows(0).Item("TICKETID")), False)
        End If
        Dim Hintergrund_RichEditor As New RichEditDocumentServer()
        Hintergrund_RichEditor.Options.Export.Html.CopyFrom(richEdit.Options.Export.Html)
        ' The template is parsed as HTML even for the subject path, and clFont then applies its
        ' font settings to the whole document.
        Hintergrund_RichEditor.HtmlText = vorlage_HTML
        clFont.SetFontToRichEdit(Hintergrund_RichEditor)

        Dim Document As Document = Hintergrund_RichEditor.Document
        ' Only the first [Problem_Beschreibung] is replaced; further copies stay as literal text.
        ' The range start remains valid after the delete, so the text goes exactly where the
        ' placeholder was.
        Dim docFirstRange() As DocumentRange = Document.FindAll("[Problem_Beschreibung]", SearchOptions.None)
        If docFirstRange.Length > 0 Then
            Document.Delete(docFirstRange(0))
            Dim tc_text As New cl_TicketTexteFunktionen

            Dim ticket_text As String = tc_text.AllesNeuAufBauen(unterticket, False, True, False, "", True, TicketTextID)
            Document.InsertHtmlText(docFirstRange(0).Start, ticket_text)
        End If

        ' HTMLText is preferred and PlainText is the fallback. Either is loaded as HTML into the
        ' reply document. A row with both columns null leaves that document empty.
        If TicketTextID > 0 Then
            Dim html_text As DataTable = db.Ticket.SQLausführen(String.Format("Select * from TicketTexteHTML where ID={0}", TicketTextID), False)
            If html_text.Rows.Count > 0 Then
                Dim json_text As String = ""

                If html_text.Rows(0).Item("HTMLText") IsNot System.DBNull.Value Then
                    json_text = html_text.Rows(0).Item("HTMLText").ToString()
                Else
                    If html_text.Rows(0).Item("PlainText") IsNot System.DBNull.Value Then
                        json_text = html_text.Rows(0).Item("PlainText").ToString()
                    End If
                End If
                RichEdit_MailErstellung.HtmlText = json_text
            End If
        End If


        ' Only the first [Mitarbeiter_Antwort] is handled. If the reply text is empty, the
        ' placeholder is simply removed. With NeueEmail True it stays in the output unchanged.
        If NeueEmail = False Then
            docFirstRange = Document.FindAll("[Mitarbeiter_Antwort]", SearchOptions.None)
            If docFirstRange.Length > 0 Then 'Füllen der Antwort
                Document.Delete(docFirstRange(0))
                If RichEdit_MailErstellung.Text <> "" Then
                    Dim antwort As String = (New RTF2HTML).GetCleanHTML(RichEdit_MailErstellung)
                    Document.InsertHtmlText(docFirstRange(0).Start, antwort)
                End If
            End If
        End If

        ' Only one history variant is filled per call: the first one found in the order checked
        ' below. Further history placeholders stay literal.
        If Document.FindAll("[KompletterVerlauf]", SearchOptions.None).Length > 0 _
            Or Document.FindAll("[KompletterVerlaufMitHeader]", SearchOptions.None).Length > 0 _
            Or Document.FindAll("[KompletterVerlauf_OhneEigeneEmails]", SearchOptions.None).Length > 0 _
            Or Document.FindAll("[KompletterVerlaufMitHeader_OhneEigeneEmails]", SearchOptions.None).Length > 0 _
            Or Document.FindAll("[KVMGruppenHeader_OhneEigeneEmails]", SearchOptions.None).Length > 0 Then


            Dim ticketHeader As Boolean = False
            Dim onlyExtern As Boolean = False
            Dim headerGruppe As String = ""

            ' The variant found sets the flags passed to AllesNeuAufBauen. KompletterVerlauf uses
            ' neither flag, ...MitHeader sets ticketHeader, and ..._OhneEigeneEmails sets
            ' onlyExtern. ...MitHeader_OhneEigeneEmails sets both, and KVMGruppenHeader also adds
            ' a group name.
            docFirstRange = Document.FindAll("[KompletterVerlauf]", SearchOptions.None)

            If docFirstRange.Length = 0 Then
                docFirstRange = Document.FindAll("[KompletterVerlaufMitHeader]", SearchOptions.None)
                ticketHeader = docFirstRange.Length > 0
            End If
            If docFirstRange.Length = 0 Then
                docFirstRange = Document.FindAll("[KompletterVerlauf_OhneEigeneEmails]", SearchOptions.None)
                If docFirstRange.Length > 0 Then
                    onlyExtern = True
                Else
                    docFirstRange = Document.FindAll("[KompletterVerlaufMitHeader_OhneEigeneEmails]", SearchOptions.None)
                    If docFirstRange.Length > 0 Then
                        ticketHeader = True
                        onlyExtern = True
                    Else
                        docFirstRange = Document.FindAll("[KVMGruppenHeader_OhneEigeneEmails]", SearchOptions.None)
                        If docFirstRange.Length > 0 Then
                            ticketHeader = True
                            onlyExtern = True

                            ' The header group is the Bezeichnung of the first group assigned to
                            ' the sub-ticket; it stays empty when no group is assigned.
                            Dim dt_gruppe As DataTable = db.Ticket.SQLausführen("select g.Bezeichnung from ticket_bearbeiter tb Inner join gruppen g on tb.Gruppe = g.ID where tb.Gruppe is not null and tb.Tickets=" & unterticket.ToString, False)
                            If dt_gruppe.Rows.Count > 0 Then
                                headerGruppe = GetSafe.ToStr(dt_gruppe.Rows(0).Item("Bezeichnung"))
                            End If

                        End If
                    End If

                End If
            End If


            If docFirstRange.Length > 0 Then
                Document.Delete(docFirstRange(0))


                ' For a non-positive sub-ticket ID the placeholder is removed and nothing is
                ' inserted.
                If unterticket > 0 Then
                    Dim tc_text As New cl_TicketTexteFunktionen
                    Dim ticket_text As String = tc_text.AllesNeuAufBauen(unterticket, True, ticketHeader, onlyExtern, headerGruppe, False, 0)
                    Document.InsertHtmlText(docFirstRange(0).Start, ticket_text)
                End If

            End If
        End If


        ' Whole-ticket history covers every sub-ticket of the same parent ticket, not only the
        ' current one.
        If Document.FindAll("[KompletterTicketVerlauf]", SearchOptions.None).Length > 0 _
            Or Document.FindAll("[KompletterTicketVerlaufMitHeader]", SearchOptions.None).Length > 0 Then

            Dim ticketHeader As Boolean = False

            docFirstRange = Document.FindAll("[KompletterTicketVerlauf]", SearchOptions.None)


            ' The outer condition guarantees that the header variant exists when the plain one is
            ' missing, so ticketHeader is True only for that variant.
            If docFirstRange.Length = 0 Then
                docFirstRange = Document.FindAll("[KompletterTicketVerlaufMitHeader]", SearchOptions.None)
                ticketHeader = True
            End If


            If docFirstRange.Length > 0 Then


                ' Newest sub-ticket first, since IDs are sorted in descending order.
                Dim allTickets = db.Ticket.SQLausführen("Select ID from Tickets " &
                                                            String.Format("where TicketID= {0} Order By ID Desc", tickets.Rows(0).Item("TicketID")), False)


                Dim AllTicketsHtml As New RichEditDocumentServer


                ' Each sub-ticket's text is appended to a separate document with a line break
                ' after it. The combined HTML is then inserted once in place of the placeholder.
                For Each ticket_row As DataRow In allTickets.Rows
                    Dim tc_text2 As New cl_TicketTexteFunktionen
                    Dim ticket_text2 As String = tc_text2.AllesNeuAufBauen(CInt(ticket_row.Item("ID")), True, ticketHeader, False, "", False, 0)
                    AllTicketsHtml.Document.AppendHtmlText(ticket_text2)
                    AllTicketsHtml.Document.AppendText(Environment.NewLine)

                Next

                Document.Delete(docFirstRange(0))
                Document.InsertHtmlText(docFirstRange(0).Start, AllTicketsHtml.HtmlText)
            End If
        End If


        'Platzhalter Übersetzen
        Dim newMail As String = ""

        ' Builds "Vorname Name" of the sub-ticket's assigned employee. A null first name gives "
        ' Name" with a leading space. A Bearbeiter ID needs a matching mitarbeiter row, since
        ' Rows(0) is read without a count check.
        Dim Mitarbeiter_Name As String = ""
        If tickets.Rows(0).Item("Bearbeiter") IsNot System.DBNull.Value Then
            If tickets.Rows(0).Item("Bearbeiter").ToString <> "" Then
                Dim dt_Bearbeiter As DataTable = db.Ticket.SQLausführen("Select Vorname,Name from mitarbeiter where ID=" & tickets.Rows(0).Item("Bearbeiter").ToString, False)
                If dt_Bearbeiter.Rows(0).Item(0) Is System.DBNull.Value = False Then
                    Mitarbeiter_Name = dt_Bearbeiter.Rows(0).Item(0).ToString
                End If
                If dt_Bearbeiter.Rows(0).Item(1) Is System.DBNull.Value = False Then
                    Mitarbeiter_Name &= " " & dt_Bearbeiter.Rows(0).Item(1).ToString
                End If
            End If
        End If
        ' Every occurrence is replaced, with an empty string when no employee is assigned.
        Document.ReplaceAll("[Mitarbeiter_Name]", Mitarbeiter_Name, SearchOptions.None)


        ' Each simple placeholder has its own Try, so a failure skips only that replacement.
        ' [TICKETID], [Ticketnummer] and [TICKETBETREFF] come from the parent ticket, while
        ' [SUBTICKETNR] and [Arbeitsschritt_Nr] both take the sub-ticket's Nr.
        Try
            Document.ReplaceAll("[TICKETID]", dt_ticket.Rows(0).Item("ID").ToString, SearchOptions.None)
        Catch ex As Exception
        End Try

        Try
            Document.ReplaceAll("[Ticketnummer]", dt_ticket.Rows(0).Item("TicketNr").ToString, SearchOptions.None)
        Catch ex As Exception

        End Try


        Try
            Document.ReplaceAll("[TICKETBETREFF]", dt_ticket.Rows(0).Item("Bezeichnung").ToString, SearchOptions.None)
        Catch ex As Exception

        End Try

        Try
            Document.ReplaceAll("[SUBTICKETNR]", tickets.Rows(0).Item("Nr").ToString, SearchOptions.None)
        Catch ex As Exception

        End Try

        Try
            Document.ReplaceAll("[Arbeitsschritt_Nr]", tickets.Rows(0).Item("Nr").ToString, SearchOptions.None)
        Catch ex As Exception

        End Try
        Try
            If tickets.Rows(0).Item("Bezeichnung") Is System.DBNull.Value Then
                tickets.Rows(0).Item("Bezeichnung") = ""
            End If
            Document.ReplaceAll("[Arbeitsschritt_Bezeichnung]", tickets.Rows(0).Item("Bezeichnung").ToString, SearchOptions.None)
        Catch ex As Exception

        End Try


        docFirstRange = Document.FindAll("[ZEITSUBTICKET]", SearchOptions.None)
        If docFirstRange.Length > 0 Then

            ' Rounded sub-ticket time is cut after the last colon to drop the seconds, e.g.
            ' 02:35:00 becomes "02:35" and 1.02:35:00 becomes "1.02:35".
            Dim Zeit As TimeSpan = get_gesamtzeit(tickets.Rows(0).Item("ID").ToString, "tickets")
            Dim tString As String = Zeit.ToString
            If tString.LastIndexOf(":") > 0 Then tString = tString.Remove(tString.LastIndexOf(":"))
            Try
                Document.ReplaceAll("[ZEITSUBTICKET]", tString, SearchOptions.None)
            Catch ex As Exception
            End Try

        End If
        docFirstRange = Document.FindAll("[ZEITGESAMT]", SearchOptions.None)
        If docFirstRange.Length > 0 Then
            ' Parent-ticket total is inserted with seconds, e.g. "05:15:00"; a failed sum yields
            ' "00:00:00".
            Dim Zeit As TimeSpan = get_gesamtzeit(dt_ticket.Rows(0).Item("ID").ToString, "ticket")
            Try
                Document.ReplaceAll("[ZEITGESAMT]", Zeit.ToString, SearchOptions.None)
            Catch ex As Exception
            End Try

        End If


        ' One line per finished time entry of the parent ticket (Datum_bis set), in start order,
        ' as "start date start time - end time Dauer". Dauer is shown unrounded and open entries
        ' are skipped.
        docFirstRange = Document.FindAll("[ZEITLISTE_ALT]", SearchOptions.None)
        If docFirstRange.Length > 0 Then
            Dim ZeitDB As DataTable = db.Ticket.SQLausführen("select * from ticket_zeiten where Ticket_ID = " & dt_ticket.Rows(0).Item("ID").ToString & " order by Datum_von", False)
            Dim ZeitTextList As String = ""
            For i = 0 To ZeitDB.Rows.Count - 1
                If ZeitDB.Rows(i).Item("Datum_bis") Is System.DBNull.Value = False Then
                    Dim von As Date = ZeitDB.Rows(i).Item("Datum_von")
                    Dim bis As Date = ZeitDB.Rows(i).Item("Datum_bis")
                    ZeitTextList &= von.ToShortDateString & " " & von.ToShortTimeString & " - " & bis.ToShortTimeString & " " & ZeitDB.Rows(i).Item("Dauer").ToString & vbNewLine
                End If
            Next
            Try
                Document.ReplaceAll("[ZEITLISTE_ALT]", ZeitTextList, SearchOptions.None)
            Catch ex As Exception

            End Try
        End If

        docFirstRange = Document.FindAll("[ZEITLISTE]", SearchOptions.None)
        If docFirstRange.Length > 0 Then
            ' The rounding interval is the entry's CustomInterval, else the Intervall of the
            ' sub-ticket's type, else 1 minute.
            Dim ZeitDB As DataTable = db.Ticket.SQLausführen("select tz.*,COALESCE(tz.CustomInterval,ta.Intervall,1) as Intervall from ticket_zeiten tz Left Outer Join Tickets ts on tz.Tickets_ID = ts.ID left Outer Join Ticket_Art ta on ta.ID = ts.Typ where tz.Ticket_ID = " & dt_ticket.Rows(0).Item("ID").ToString & " order by Datum_von", False)
            Dim ZeitTextList As String = ""

            Dim datumGruppen As New Dictionary(Of Date, TimeSpan)

            For i = 0 To ZeitDB.Rows.Count - 1
                If ZeitDB.Rows(i).Item("Datum_bis") Is System.DBNull.Value = False Then
                    Dim von As Date = ZeitDB.Rows(i).Item("Datum_von")
                    Dim dauer As String = ZeitDB.Rows(i).Item("Dauer").ToString
                    ' Dauer text is read as hours:minutes:seconds; any part after a dot is
                    ' dropped, e.g. "01:07:30.0000000" becomes "01:07:30".
                    If dauer.Contains(".") Then
                        dauer = dauer.Split(".")(0)
                    End If

                    Dim zeitparts() As String = dauer.Split(":")
                    Dim zspanned As New TimeSpan(zeitparts(0), zeitparts(1), zeitparts(2))

                    Dim intvervall As Double = GetSafe.ToDbl(ZeitDB.Rows(i).Item("Intervall"))

                    ' Rounds up to whole minutes, then up to a multiple of the interval. For
                    ' 01:07:30 with interval 15: 67.5 becomes 68, Ceiling(68/15) is 5, and 5 × 15
                    ' gives 75 minutes, 01:15:00. get_gesamtzeit uses the same calculation.
                    Dim zmin As Double = Math.Ceiling(zspanned.TotalMinutes)

                    Dim häufunkeit_zmin As Double = Math.Ceiling(zmin / intvervall)

                    Dim faktor_zeit As Double = häufunkeit_zmin * intvervall
                    zspanned = TimeSpan.FromMinutes(faktor_zeit)

                    ' Rounded durations are summed per calendar day of the start time, giving one
                    ' line per date such as "date - 01:15:00".
                    If datumGruppen.ContainsKey(von.Date) Then
                        datumGruppen.Item(von.Date) = datumGruppen.Item(von.Date).Add(zspanned)
                    Else
                        datumGruppen.Add(von.Date, zspanned)
                    End If

                    Dim zstring As String = zspanned.ToString

                End If

            Next
            For Each datumGruppe As KeyValuePair(Of Date, TimeSpan) In datumGruppen
                ZeitTextList &= $"{datumGruppe.Key.ToShortDateString} - {datumGruppe.Value}" & Environment.NewLine
            Next

            Try
                Document.ReplaceAll("[ZEITLISTE]", ZeitTextList, SearchOptions.None)
            Catch ex As Exception

            End Try
        End If


        ' Start date is the earliest Datum_von among the parent ticket's time entries, or empty
        ' when it has none.
        docFirstRange = Document.FindAll("[TicketStartDatum]", SearchOptions.None)
        If docFirstRange.Length > 0 Then

            Dim ZeitDB As DataTable = db.Ticket.SQLausführen("select * from ticket_zeiten where Ticket_ID = " & dt_ticket.Rows(0).Item("ID").ToString & " order by Datum_von", False)
            Dim ZeitTextString As String = ""

            If ZeitDB.Rows.Count > 0 Then
                Dim d As Date = ZeitDB.Rows(0).Item("Datum_von")
                ZeitTextString = d.ToShortDateString
            End If
            Try
                Document.ReplaceAll("[TicketStartDatum]", ZeitTextString, SearchOptions.None)
            Catch ex As Exception

            End Try

        End If


        docFirstRange = Document.FindAll("[FORTSCHRITT]", SearchOptions.None)
        If docFirstRange.Length > 0 Then
            Try
                ' Inserts the raw Status column of the sub-ticket.
                Document.ReplaceAll("[FORTSCHRITT]", tickets.Rows(0).Item("Status").ToString, SearchOptions.None)
            Catch ex As Exception

            End Try

        End If


        docFirstRange = Document.FindAll("[STATUS]", SearchOptions.None)
        If docFirstRange.Length > 0 Then
            Try
                ' Looks up the status name through the parent's Status_ID. With a null ID or no
                ' matching Ticket_Status row, the placeholder stays in the text.
                If IsDBNull(dt_ticket.Rows(0).Item("Status_ID")) = False Then
                    Dim status_id As Integer = dt_ticket.Rows(0).Item("Status_ID")

                    Dim dt_status As DataTable = db.Ticket.SQLausführen("Select Bezeichnung from Ticket_Status where ID =" & status_id, False)
                    If dt_status.Rows.Count > 0 Then
                        Document.ReplaceAll("[STATUS]", dt_status.Rows(0).Item(0).ToString, SearchOptions.None)
                    End If
                End If

            Catch ex As Exception

            End Try

        End If


        docFirstRange = Document.FindAll("[TERMIN]", SearchOptions.None)
        If docFirstRange.Length > 0 Then
            Try
                ' Inserts the sub-ticket's Erinnerung value as converted by ToString.
                Document.ReplaceAll("[TERMIN]", tickets.Rows(0).Item("Erinnerung").ToString, SearchOptions.None)
            Catch ex As Exception

            End Try

        End If


        docFirstRange = Document.FindAll("[TicketGUID]", SearchOptions.None)
        If docFirstRange.Length > 0 Then
            ' The GUID is written with the prefix "TicketGUID:" so it appears as a labelled marker
            ' in the mail.
            Dim GUID = GetSafe.ToStr(dt_ticket.Rows(0).Item("GUID"))
            GUID = "TicketGUID:" & GUID
            Document.ReplaceAll("[TicketGUID]", GUID, SearchOptions.None)
        End If

        'Ansprechpartner-Daten als Platzhalter hinzufügen.
        docFirstRange = Document.FindAll("[AP_", SearchOptions.None)
        ' Checking for the "[AP_" prefix first avoids the contact query when the template has no
        ' contact placeholders. The left outer join still returns the sub-ticket row when no
        ' contact person is assigned.
        If docFirstRange.Length > 0 Then
            Dim dt_ansprechpartner As DataTable = db.Ticket.SQLausführen("Select ap.* from tickets ts left outer Join Ansprechpartner ap on ts.ansprechpartner = ap.ID Where ts.ID=" & unterticket.ToString, False)
            docFirstRange = Document.FindAll("[AP_Anrede]", SearchOptions.None)
            If docFirstRange.Length > 0 Then
                Dim newStr As String = GetSafe.ToStr(dt_ansprechpartner.Rows(0).Item("Anrede"))
                Document.ReplaceAll("[AP_Anrede]", newStr, SearchOptions.None)
            End If

            docFirstRange = Document.FindAll("[AP_Vorname]", SearchOptions.None)
            If docFirstRange.Length > 0 Then
                Dim newStr As String = GetSafe.ToStr(dt_ansprechpartner.Rows(0).Item("Vorname"))
                Document.ReplaceAll("[AP_Vorname]", newStr, SearchOptions.None)
            End If

            docFirstRange = Document.FindAll("[AP_Name]", SearchOptions.None)
            If docFirstRange.Length > 0 Then
                Dim newStr As String = GetSafe.ToStr(dt_ansprechpartner.Rows(0).Item("Name"))
                Document.ReplaceAll("[AP_Name]", newStr, SearchOptions.None)
            End If

            docFirstRange = Document.FindAll("[AP_Abteilung]", SearchOptions.None)
            If docFirstRange.Length > 0 Then
                Dim newStr As String = GetSafe.ToStr(dt_ansprechpartner.Rows(0).Item("Abteilung"))
                Document.ReplaceAll("[AP_Abteilung]", newStr, SearchOptions.None)
            End If

        End If


        ' Plain text is used for the subject path; otherwise RTF2HTML produces the cleaned HTML
        ' body.
        If as_txt = False Then
            Dim r2h As New RTF2HTML
            newMail = r2h.GetCleanHTML(Hintergrund_RichEditor)
        Else
            newMail = Hintergrund_RichEditor.Text
        End If

        Return newMail

    End Function


    ''' <summary>
    ''' Sums rounded durations. Any art "ticket" sums all entries of a parent ticket by Ticket_ID,
    ''' any other value those of one sub-ticket by Tickets_ID. Each row with a Dauer counts, whether
    ''' finished or not. Example with interval 15: 00:07:10 becomes 8 min and then 15, 00:20:00
    ''' becomes 30, total 00:45:00. Any exception returns a zero TimeSpan.
    ''' </summary>
    Private Function get_gesamtzeit(id As String, art As String) As TimeSpan
        Try
            Dim zeiten As DataTable
            If art = "ticket" Then
                zeiten = db.Ticket.SQLausführen("select tz.Dauer,COALESCE(tz.CustomInterval,ta.Intervall,1) as Intervall from ticket_zeiten tz Left Outer Join Tickets ts on tz.Tickets_ID = ts.ID left Outer Join Ticket_Art ta on ta.ID = ts.Typ where tz.Ticket_ID = " & id, False)
            Else
                zeiten = db.Ticket.SQLausführen("select tz.Dauer,COALESCE(tz.CustomInterval,ta.Intervall,1) as Intervall from ticket_zeiten tz Left Outer Join Tickets ts on tz.Tickets_ID = ts.ID left Outer Join Ticket_Art ta on ta.ID = ts.Typ where tz.Tickets_ID = " & id, False)
            End If

            Dim gesamt As TimeSpan
            gesamt = New TimeSpan()
            For j = 0 To zeiten.Rows.Count - 1
                If IsDBNull(zeiten.Rows(j).Item(0)) = False Then
                    Dim sdauer As String = zeiten.Rows(j).Item(0).ToString
                    If sdauer.Contains(".") Then
                        sdauer = sdauer.Split(".")(0)
                    End If
                    Dim zeitparts() As String = sdauer.Split(":")
                    Dim zspanned As New TimeSpan(zeitparts(0), zeitparts(1), zeitparts(2))

                    Dim intvervall As Double = GetSafe.ToDbl(zeiten.Rows(j).Item("Intervall"))

                    Dim zmin As Double = Math.Ceiling(zspanned.TotalMinutes)

                    Dim häufunkeit_zmin As Double = Math.Ceiling(zmin / intvervall)

                    Dim faktor_zeit As Double = häufunkeit_zmin * intvervall
                    zspanned = TimeSpan.FromMinutes(faktor_zeit)


                    gesamt = gesamt.Add(zspanned)
                End If
            Next
            Return gesamt
        Catch ex As Exception
            Return New TimeSpan()
        End Try

    End Function


    ''' <summary>
    ''' The template row must exist. An empty message removes [Problem_Beschreibung], and a null
    ''' InhaltHTML makes GetEMailAnswere use its built-in default text.
    ''' </summary>
    Public Function GetNewMail(TemplateID As Integer, MitarbeiterName As String) As String
        Dim dt_vorlagen As DataTable = db.Ticket.SQLausführen("Select * from Mail_Vorlagen where ID=" & TemplateID.ToString, False)
        Dim KorrekturMail As String = ""
        If IsDBNull(dt_vorlagen.Rows(0).Item("InhaltHTML")) = False Then
            KorrekturMail = dt_vorlagen.Rows(0).Item("InhaltHTML").ToString
        End If
        Return GetEMailAnswere(KorrekturMail, "", MitarbeiterName)

    End Function


    ''' <summary>
    ''' Loads the template HTML by ID and hands it to the string overload together with the message.
    ''' </summary>
    Public Function GetEMailAnswere(TemplateID As Integer, rtfNachricht As String, MitarbeiterName As String) As String
        Dim dt_vorlagen As DataTable = db.Ticket.SQLausführen("Select * from Mail_Vorlagen where ID=" & TemplateID.ToString, False)
        Dim KorrekturMail As String = ""
        If IsDBNull(dt_vorlagen.Rows(0).Item("InhaltHTML")) = False Then
            KorrekturMail = dt_vorlagen.Rows(0).Item("InhaltHTML").ToString
        End If
        Return GetEMailAnswere(KorrekturMail, rtfNachricht, MitarbeiterName)
    End Function

    ''' <summary>
    ''' An empty template is replaced by a plain-text default: the reply placeholder, "Ursprüngliche
    ''' Nachricht:" and the description placeholder on separate lines. The first
    ''' [Problem_Beschreibung] receives HTMLNachricht as HTML, [Mitarbeiter_Name] is replaced
    ''' everywhere, and the first [Mitarbeiter_Antwort] is removed. On any exception the exception
    ''' message itself is returned as the text.
    ''' </summary>
    Public Function GetEMailAnswere(Template As String, HTMLNachricht As String, MitarbeiterName As String) As String

        Try
            Dim richEdit As New RichEditDocumentServer()
            If Template = "" Then
                Template = "[Mitarbeiter_Antwort]" & vbLf & vbLf & "Ursprüngliche Nachricht:" & vbLf & "[Problem_Beschreibung]"
                richEdit.Text = Template
            Else
                richEdit.HtmlText = Template
            End If
            Dim Document As DevExpress.XtraRichEdit.API.Native.Document = richEdit.Document
            Dim docFirstRange() As DevExpress.XtraRichEdit.API.Native.DocumentRange = Document.FindAll("[Problem_Beschreibung]", DevExpress.XtraRichEdit.API.Native.SearchOptions.None)
            If docFirstRange.Length > 0 Then
                Document.Delete(docFirstRange(0))
                Document.InsertHtmlText(docFirstRange(0).Start, HTMLNachricht)
            End If
            richEdit.Document.ReplaceAll("[Mitarbeiter_Name]", MitarbeiterName, DevExpress.XtraRichEdit.API.Native.SearchOptions.None)
            docFirstRange = Document.FindAll("[Mitarbeiter_Antwort]", DevExpress.XtraRichEdit.API.Native.SearchOptions.None)
            If docFirstRange.Length > 0 Then
                Document.Delete(docFirstRange(0))

                Document.CaretPosition = docFirstRange(0).Start

            End If
            Return Document.HtmlText
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

End Class
