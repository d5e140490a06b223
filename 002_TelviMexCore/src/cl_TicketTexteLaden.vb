' Loads the text entries of a ticket or work item into a display table and, on the first
' unfiltered load that finds none, carries older data over into TicketTexte. GetTicketTexte builds
' a filtered query, runs it, and maps each row into the fixed column layout from GetDt. If nothing
' is found, the two private helpers copy the old problem and remark fields of the tickets row and
' the chat messages not yet taken over, each saved through cl_ttDB.EintragSpeichern with
' Uebernommen = 1, after which the query runs once more. All three methods work through the same
' connection object.
Imports TelviMex.Basic.TicketTexte
Imports DevExpress.XtraRichEdit

Public Class cl_TicketTexteLaden

    ''' <summary>
    ''' Shared by both migration helpers to save each carried-over entry.
    ''' </summary>
    Dim cl_ttDB As New cl_TicketTexteDatenbank

    ''' <summary>
    ''' Builds the empty result layout. Rows are added by position in GetTicketTexte, so the column
    ''' order here must match the order of values passed to Rows.Add there; only Von and Datum are
    ''' typed, the others are string columns.
    ''' </summary>
    Private Shared Function GetDt() As DataTable
        Dim tmpDt As New DataTable
        tmpDt.Columns.Add("rtfText")
        tmpDt.Columns.Add("Bearbeiter")
        tmpDt.Columns.Add("ID")
        tmpDt.Columns.Add("VonWem")
        tmpDt.Columns.Add("Von", GetType(Integer))
        tmpDt.Columns.Add("Mail")
        tmpDt.Columns.Add("Anhang")
        tmpDt.Columns.Add("Datum", GetType(Date))


        Return tmpDt
    End Function

    ''' <summary>Gibt alle zum Ticket oder Vorgang vorhandenen relevanten (bei Vorgänge alle) Ticket_Texte wieder </summary>
    ''' <param name="TicketID"> ID des Tickets</param>
    ''' <param name="TicketsID">ID des Vorgang/Aufgabe so vorhanden sonst 0 </param>
    ''' <returns>Datatable</returns>
    Public Function GetTicketTexte(TicketID As Integer, TicketsID As Integer, dbArt As String, dbConnstr As String, Optional Taetigkeit As Integer = 0, Optional Filter As TextFilter = TextFilter.Keiner) As DataTable

        ' Any exception is logged and the method then returns Nothing, so callers must expect
        ' Nothing as well as an empty table.
        Try

            Dim tID As Integer = TicketID
            Dim tsID As Integer = TicketsID
            Dim tmpDtAll As DataTable = GetDt()

            Dim addSQLvgTa As String = ""

            ' Taetigkeit 0 means no work package filter; this clause is joined with the text
            ' filter condition below.
            If Taetigkeit > 0 Then  ''Filterung auf Arbeitspaket
                addSQLvgTa = " and Taetigkeit=" & Taetigkeit.ToString
            End If

            ' Each filter adds one more condition to the same string; Keiner adds none.
            Select Case Filter
                Case TextFilter.EigeneEinträge
                    addSQLvgTa = addSQLvgTa & " and tt.VonAdresse = 0"
                Case TextFilter.Emails
                    addSQLvgTa = addSQLvgTa & " and tt.Mail = 1"
                Case TextFilter.Notizen
                    addSQLvgTa = addSQLvgTa & " and tt.Art = 4"
                Case TextFilter.VonAdresse
                    addSQLvgTa = addSQLvgTa & " and tt.VonAdresse > 0"
            End Select

            ' A work item's texts are filtered by TicketsID; without a work item (0) the ticket's
            ' texts are filtered by TicketID.
            Dim sqlFilter As String = If(tsID = 0, "and tt.TicketID = " & tID, "and tt.TicketsID = " & tsID) & addSQLvgTa

            ' Only entries with Geloescht null or 0 are kept. The employee join is outer, so texts
            ' without a Mitarbeiter still appear, and the newest come first.
            Dim sq As String = "Select tt.*, m.Vorname, m.Name " &
                               "from TicketTexte tt left outer Join mitarbeiter m on tt.Mitarbeiter = m.ID " &
                                "where (tt.Geloescht is null or tt.Geloescht = 0) " & sqlFilter & " order by tt.Datum DESC"

            Dim dt As DataTable = db.Ticket.SQLausführen(sq, False)

            ''Überleitung Alt Ticket Texte auf neu
            If Taetigkeit = 0 And Filter = TextFilter.Keiner Then
                ' Migration runs only on an unfiltered load that found nothing, since an empty
                ' filtered result does not mean the ticket has no texts. The query is repeated so
                ' the newly copied entries are returned at once.
                If dt.Rows.Count = 0 Then
                    AlteTicketTexteUebernehmen(db.Ticket, tID, tsID)
                    AlteChatNachrichtenUebernehmen(db.Ticket, tID, tsID) ''Alte Chatnachrichten von Lösungsdokumentation/Chat auf Info (Intern) übernehmen
                    dt = db.Ticket.SQLausführen(sq, False)
                End If
            End If


            For i = 0 To dt.Rows.Count - 1
                Dim rtfText As String = ""
                Dim plText As String = ""
                Dim datum As Date = Nothing
                Dim vonWem As String = ""
                Dim von As Integer = 0

                Dim art As Integer = 0

                If dt.Rows(i).Item("VonAdresse") IsNot DBNull.Value Then von = CInt(dt.Rows(i)("VonAdresse"))

                If dt.Rows(i).Item("RtfText") IsNot DBNull.Value Then rtfText = dt.Rows(i)("RtfText").ToString

                If dt.Rows(i).Item("PlainText") IsNot DBNull.Value Then plText = dt.Rows(i)("PlainText").ToString

                If dt.Rows(i).Item("Datum") IsNot DBNull.Value Then datum = CDate(dt.Rows(i)("Datum").ToString)

                If dt.Rows(i).Item("Vorname") IsNot DBNull.Value Then vonWem = dt.Rows(i)("Vorname").ToString
                If dt.Rows(i).Item("Name") IsNot DBNull.Value Then vonWem &= " " & dt.Rows(i)("Name").ToString

                If dt.Rows(i).Item("Art") IsNot DBNull.Value Then art = CInt(dt.Rows(i)("Art"))

                Dim VonHead As String = ""
                If dt.Rows(i).Item("Von") IsNot DBNull.Value Then VonHead = dt.Rows(i)("Von").ToString


                ' Without a stored header, one is built from the employee's first and last name, "
                ' - " and the date; a null date shows as the default Date value.
                If VonHead = "" Then VonHead = $"{vonWem} - {datum}"



                ' When no RTF is stored, the plain text takes its place so the first column still
                ' carries the text.
                If rtfText = "" And plText IsNot "" Then rtfText = plText

                Dim typ As Integer
                ' Type code: 0 for an own entry and 1 for one from an address, replaced by 3 for
                ' Art 4 and then by 2 for mail. For example, VonAdresse 5, Art 4 and Mail 1 go 1,
                ' 3, 2 and end as 2.
                If von = 0 Then typ = 0 Else typ = 1

                Select Case art
                    Case 1, 2, 3
                    Case 4
                        typ = 3
                End Select

                Dim Mail As Boolean = False
                If dt.Rows(i).Item("Mail") IsNot DBNull.Value Then
                    Mail = CBool(dt.Rows(i)("Mail"))
                    If Mail = True Then typ = 2
                End If

                Dim hatAnhang As Integer = 0
                If dt.Rows(i).Item("Anhang") IsNot DBNull.Value Then hatAnhang = CInt(dt.Rows(i)("Anhang"))


                ' Values are added by position: the header goes into the second column, the ID
                ' into the third, the address value into the fourth and the type code into the Von
                ' column, following GetDt's order.
                tmpDtAll.Rows.Add(rtfText, VonHead, CInt(dt.Rows(i)("ID")), von, typ, Mail, hatAnhang, datum)

            Next

            Return tmpDtAll
        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Text aus Feldern Bemerkung und Bemerkung_Text von Altdaten (Tickets) in Ticket_Text übernehmen
    ''' </summary>
    ''' <param name="db_bgw">Datenbankverbindung zur aktuellen Datenbank</param>
    ''' <param name="tID">ID des Tickets</param>
    ''' <param name="tsID">ID des Vorgange/Aufgabe wenn vorhanden sonst 0</param>
    Private Sub AlteTicketTexteUebernehmen(db_bgw As datenbank, tID As Integer, tsID As Integer)

        ' Reads the tickets row whose ID is the work item ID. The company comes from the row's own
        ' Adresse, or from the parent ticket's address when that is null, and the Kontaktart
        ' designation is read by subquery.
        Dim sqlGETrtfText As String = "Select ts.Bemerkung,ts.Bemerkung_Text,ts.Ticket,ts.Ticket_Text," &
                                           "ts.LastUpdate,ad.Firma1,mb.Vorname, mb.Name,ts.Bearbeiter,(Select Bezeichnung from Ticket_Art where ID=ts.Kontaktart) as Bez_Kontaktart  " &
                                           "from tickets ts left outer join adressen ad ON ad.ID = CASE WHEN ts.Adresse is null Then (Select Adresse from ticket where ID = ts.TICKETID) ELSE ts.Adresse end " &
                                           "left outer join mitarbeiter mb on ts.Bearbeiter = mb.ID " &
                                           " where ts.ID = " & tsID

        Dim daTI As DataTable = db_bgw.SQLausführen(sqlGETrtfText, False)

        ' Without a matching tickets row nothing is migrated.
        If daTI.Rows.Count > 0 Then

            Dim Art As String = ""

            If daTI.Rows(0).Item("Bez_Kontaktart") IsNot DBNull.Value Then Art = daTI.Rows(0)("Bez_Kontaktart").ToString

            If daTI.Rows(0).Item("Ticket") IsNot DBNull.Value Then
                Dim rtfText As String = daTI.Rows(0)("Ticket").ToString
                Dim plText As String = ""

                If daTI.Rows(0).Item("Ticket_Text") IsNot DBNull.Value Then plText = daTI.Rows(0)("Ticket_Text").ToString

                ' Without a stored plain text, the RTF is loaded into a RichEditDocumentServer and
                ' its text is taken, so the entry is saved only when the RTF yields some text.
                If plText = "" Then
                    Dim RTD As New DevExpress.XtraRichEdit.RichEditDocumentServer
                    RTD.RtfText = rtfText
                    plText = RTD.Text
                End If

                If plText <> "" Then

                    Dim TicText As New stru_TicketText

                    ' A missing LastUpdate is filled with the current time in the in-memory row
                    ' only, so both entries below use the same time.
                    If daTI.Rows(0).Item("LastUpdate") Is DBNull.Value Then
                        daTI.Rows(0).Item("LastUpdate") = Date.Now
                    End If

                    TicText.Mitarbeiter = CInt(daTI.Rows(0)("Bearbeiter"))

                    ' Shifting back 10 seconds makes the problem text sort after the remark in the
                    ' descending list; for example, LastUpdate 12:00:10 gives 12:00:00 here while
                    ' the remark keeps 12:00:10.
                    TicText.Datum = CDate(daTI.Rows(0)("LastUpdate")).AddSeconds(-10)       '' ändert sich das Datum geringfügig beim Onlinestellen !?!?

                    TicText.PlainText = plText

                    ' VonAdresse 1 makes GetTicketTexte show this entry as coming from an address
                    ' (type 1).
                    TicText.VonAdresse = 1
                    If daTI.Rows(0).Item("Firma1") Is DBNull.Value Then
                        TicText.Von_Header = daTI.Rows(0).Item("LastUpdate").ToString
                    Else
                        TicText.Von_Header = $"{daTI.Rows(0).Item("Firma1")} / {CDate(daTI.Rows(0).Item("LastUpdate"))}"
                    End If

                    TicText.TicketID = tID
                    TicText.TicketsID = tsID
                    TicText.Uebernommen = 1

                    ' Only the first attachment named Problem is linked; finding one also sets
                    ' Mail, which makes the entry show as type 2.
                    Dim sqlGETanhang As String = "Select ID from Ticket_Anhaenge where Bezeichnung='Problem' and Tickets_ID=" & tsID.ToString

                    Dim daAATI As DataTable = db_bgw.SQLausführen(sqlGETanhang, False)

                    If daAATI.Rows.Count > 0 Then
                        If daAATI.Rows(0).Item("ID") IsNot DBNull.Value Then
                            TicText.AnhangID = DirectCast(daAATI.Rows(0)("ID"), Integer)
                            TicText.Mail = True
                        End If
                    End If
                    cl_ttDB.EintragSpeichern(TicText, db_bgw)
                End If
            End If

            ' The remark is taken only when both remark columns are non-null, though only
            ' Bemerkung_Text is stored, as an own entry (VonAdresse 0) at the unshifted
            ' LastUpdate.
            If daTI.Rows(0).Item("Bemerkung") IsNot DBNull.Value And daTI.Rows(0).Item("Bemerkung_Text") IsNot DBNull.Value Then
                Dim bmrk As String = daTI.Rows(0)("Bemerkung").ToString
                Dim bmrkTXT As String = daTI.Rows(0)("Bemerkung_Text").ToString

                If bmrkTXT <> "" Then
                    Dim VonWem As String = ""

                    If daTI.Rows(0).Item("Vorname") IsNot DBNull.Value Then VonWem = daTI.Rows(0)("Vorname").ToString
                    If daTI.Rows(0).Item("Firma1") IsNot DBNull.Value Then
                        If VonWem <> "" Then VonWem &= " "
                        VonWem &= daTI.Rows(0)("Name").ToString

                    End If


                    Dim TicText As New stru_TicketText

                    TicText.Mitarbeiter = CInt(daTI.Rows(0)("Bearbeiter"))

                    TicText.Datum = CDate(daTI.Rows(0)("LastUpdate"))

                    TicText.PlainText = bmrkTXT
                    TicText.VonAdresse = 0
                    TicText.Von_Header = $"{VonWem} / {CDate(daTI.Rows(0).Item("LastUpdate"))}"
                    TicText.TicketID = tID
                    TicText.TicketsID = tsID
                    TicText.Uebernommen = 1


                    cl_ttDB.EintragSpeichern(TicText, db_bgw)
                End If
            End If
        End If

    End Sub


    Private Sub AlteChatNachrichtenUebernehmen(db_bgw As datenbank, tID As Integer, tsID As Integer)

        ' Employee name expression: the + operator by default, CONCAT for the "my" database kind.
        Dim MitReferenz As String = "mb.Vorname + ' ' + mb.Name"

        If db_bgw.art = "my" Then MitReferenz = "Concat(mb.Vorname, ' ', mb.Name)"

        ' Only chat rows of the work item not yet marked Uebernommen are read, so repeated runs do
        ' not copy a message twice.
        Dim ChatSQL As String = $"Select c.*,(Select {MitReferenz} from mitarbeiter mb where mb.ID = c.von_Mitarbeiter) as MitarbeiterName from Chat c where c.TicketsID = {tsID} and c.Uebernommen is Null"

        Dim daCHAT As DataTable = db_bgw.SQLausführen(ChatSQL, False)
        If daCHAT.Rows.Count > 0 Then
            For Each dr As DataRow In daCHAT.Rows
                ' Defaults: the current time when Datum is null, Unbekannt when no employee name
                ' resolves, and employee 0 when von_Mitarbeiter is null.
                Dim Datum As Date = Date.Now
                Dim nachricht_rtf As String = ""
                Dim nachricht_txt As String = ""
                Dim MitarbeiterName As String = "Unbekannt"
                Dim von_Mitarbeiter As Integer

                If dr("von_Mitarbeiter") IsNot DBNull.Value Then von_Mitarbeiter = CInt(dr("von_Mitarbeiter"))
                If dr("Datum") IsNot DBNull.Value Then Datum = CDate(dr("Datum"))

                If dr("nachricht_rtf") IsNot DBNull.Value Then nachricht_rtf = dr("nachricht_rtf").ToString
                If dr("nachricht_txt") IsNot DBNull.Value Then nachricht_txt = dr("nachricht_txt").ToString
                If dr("MitarbeiterName") IsNot DBNull.Value Then MitarbeiterName = dr("MitarbeiterName").ToString


                ' The RTF falls back to the plain text; only the plain text is stored in the entry
                ' below.
                If nachricht_rtf = "" Then nachricht_rtf = nachricht_txt
                ' Without a plain text it is taken from the RTF, so the message is not lost.
                If nachricht_txt = "" And nachricht_rtf <> "" Then
                    Dim RTD As New DevExpress.XtraRichEdit.RichEditDocumentServer
                    RTD.RtfText = nachricht_rtf
                    nachricht_txt = RTD.Text
                End If
                ' Messages with neither RTF nor text are skipped.
                If nachricht_rtf = "" And nachricht_txt = "" Then
                Else
                    Dim TicText As New stru_TicketText

                    TicText.Mitarbeiter = von_Mitarbeiter
                    TicText.Datum = Datum

                    TicText.PlainText = nachricht_txt
                    TicText.VonAdresse = 0
                    TicText.Von_Header = $"{MitarbeiterName} / {Datum}"
                    TicText.TicketID = tID
                    TicText.TicketsID = tsID
                    TicText.Uebernommen = 1
                    ' Stored as internal entries with VonAdresse 0, so they show as own entries.
                    TicText.Art = TicketTextArt.Intern

                    cl_ttDB.EintragSpeichern(TicText, db_bgw)

                    ' After a save, all still unmarked chat rows of this work item are set to
                    ' Uebernommen = 1, which keeps them out of the query above on later loads.
                    db_bgw.SQLausführen($"Update Chat set Uebernommen=1 where TicketsID = {tsID} and Uebernommen is Null", False)
                End If
            Next
        End If


    End Sub


End Class
