' Builds per-address time reports for ticket work and phone calls in a date range. LoadBerichte
' turns the stored period setting into a start and end date and passes them to LoadAll. LoadAll
' finds each address with ticket times or ticket-less phone entries in that range and calls
' GetBericht once per distinct address. GetBericht loads the address and its individual entries
' with billable durations, sorted by date. Every query treats the end date as inclusive by
' comparing against the following midnight.
Imports TelviMex.Basic

Public Class TicketberichtManager

#Region "Laden"
    Public Async Function LoadBerichte() As Task(Of Models.Ticketberichte.clTemplateTicketbericht())
        Dim Einstellungen = clEinstellungenTicketbericht.Load()


        Dim Zeitraum = Einstellungen.Zeitraum
        Dim Start As DateTime
        Dim Ende As DateTime

        ' Every branch sets Start and Ende to dates without a time of day; Ende counts as
        ' inclusive because the queries add one day to it.
        Select Case Zeitraum

            Case clEinstellungenTicketbericht.Zeitraeume.Heute
                Start = DateTime.Now.Date
                Ende = DateTime.Now.Date

            Case clEinstellungenTicketbericht.Zeitraeume.Woche
                ' On a Wednesday, Start moves back two days and Ende forward four, giving Monday
                ' to Sunday. A Monday or Sunday needs no steps on that side.
                Start = DateTime.Now.Date
                'Letzten Montag finden bei Heute:
                Do Until Start.DayOfWeek = DayOfWeek.Monday
                    Start = Start.AddDays(-1).Date
                Loop
                Ende = DateTime.Now.Date
                'Enddatum zum Sonntag
                Do Until Ende.DayOfWeek = DayOfWeek.Sunday
                    Ende = Ende.AddDays(1).Date
                Loop

            Case clEinstellungenTicketbericht.Zeitraeume.Monat
                ' From 1 February, AddMonths(1) gives 1 March and AddDays(-1) gives the last day
                ' of February, 28 or 29.
                Start = New Date(DateTime.Now.Year, DateTime.Now.Month, 1).Date
                Ende = Start.AddMonths(1).AddDays(-1).Date

            Case clEinstellungenTicketbericht.Zeitraeume.frei
                Start = Einstellungen.FreiStart.Date
                Ende = Einstellungen.FreiEnde.Date

            ' Unknown period values fall back to today only.
            Case Else
                Start = DateTime.Now.Date
                Ende = DateTime.Now.Date

        End Select
        Return Await LoadAll(Start, Ende)
    End Function
    Public Async Function LoadAll(Start As Date, ende As Date) As Task(Of Models.Ticketberichte.clTemplateTicketbericht())
        ' The UNION collects addresses from ticket times and from phone entries not linked to a
        ' ticket. Ende is sent as the next day, so entries anywhere on the end day count.
        Dim DT = Await Daten.db.Ticket.SelectAsync("Select
            t.Adresse
            from ticket_zeiten tz
            Left Outer Join Tickets ts on tz.Tickets_ID = ts.ID
            left outer Join Ticket t on tz.Ticket_ID = t.ID
            where tz.Datum_von > @Start and tz.Datum_von < @Ende
            UNION
            Select tl.Adresse
            from Telefon_log tl 
            where COALESCE(tl.Ticket_ID,0) < 1 and tl.Datum_von > @Start and tl.Datum_von < @Ende",
         {New SqlClient.SqlParameter With {
         .ParameterName = "@Start",
         .Value = Start},
         New SqlClient.SqlParameter With {
         .ParameterName = "@Ende",
         .Value = ende.AddDays(1)}})

        Dim Ret As New List(Of Models.Ticketberichte.clTemplateTicketbericht)
        For Each r As DataRow In DT.Rows
            Dim AdrID = GetSafe.ToInt(r("Adresse"))
            ' Skips missing or non-positive address IDs and addresses already reported, so each
            ' address gets one report, built by sequential awaited calls.
            If AdrID > 0 AndAlso Ret.Any(Function(x) x.Adresse.ID = AdrID) = False Then
                Ret.Add(Await GetBericht(AdrID, Start, ende))
            End If
        Next
        Return Ret.ToArray
    End Function
    Public Async Function GetBericht(AdresseID As Integer, Start As Date, ende As Date) As Task(Of Models.Ticketberichte.clTemplateTicketbericht)
        Dim Ret As New Models.Ticketberichte.clTemplateTicketbericht
        ' Datum holds the creation date as text in the current culture's short date format.
        Ret.Datum = DateTime.Now.ToShortDateString
        Ret.DatumVon = Start
        Ret.DatumBis = ende
        Dim dt = Await Daten.db.Ticket.SelectAsync("Select * from adressen where ID=" & AdresseID.ToString)
        ' Without a matching address row, Adresse stays unset while the time entries are still
        ' loaded.
        If dt.Rows.Count > 0 Then
            Ret.Adresse = New Models.clTemplateAdresse
            Ret.Adresse = SYRINEXHelper.FillClass(Ret.Adresse, dt, 0)
        End If
        ' DauerMinuten rounds seconds up to whole minutes, then up to a multiple of the interval.
        ' Ticket times use CustomInterval before the type's Intervall; phone calls use only
        ' Intervall. A missing or below-1 interval counts as 1. Example: 61 seconds becomes 2
        ' minutes, and with interval 15, CEILING(2/15)*15 gives 15. Phone entries rounding below 1
        ' minute are dropped.
        Dim Sql = "Select
t.TicketNr as TicketNr,
t.ID as TicketID,
ta.Bezeichnung as Art,
ts.Berechnen,
CONCAT(mb.Vorname,' ', mb.Name) as MitarbeiterName,
t.id as ID,
CONCAT(t.Bezeichnung,' ', ts.Bezeichnung) as Bezeichnung, tz.Datum_von,  tz.Datum_bis, 
CEILING(
CEILING (DATEDIFF (SECOND ,tz.Datum_von,tz.Datum_bis) / 60.0) / 
Case when COALESCE(tz.CustomInterval,ta.Intervall,0) < 1 then 1 else COALESCE(tz.CustomInterval,ta.Intervall) end) * Case when COALESCE(tz.CustomInterval,ta.Intervall,0) < 1 then 1 else COALESCE(tz.CustomInterval,ta.Intervall) end
as DauerMinuten
from ticket_zeiten tz
Left Outer Join Tickets ts on tz.Tickets_ID = ts.ID
left outer Join Ticket t on tz.Ticket_ID = t.ID
left Outer Join Ticket_Art ta on ta.ID = ts.Typ
left outer join mitarbeiter mb on tz.Mitarbeiter = mb.ID
where tz.Datum_von > @Start and tz.Datum_von < @Ende and t.Adresse = @Adresse
UNION
Select 'Telefonat' as TicketNr, 
0 as TicketID,
ta.Bezeichnung as Art, ta.Berechnen,
CONCAT(mb.Vorname,' ', mb.Name) as MitarbeiterName,
tl.ID, 
COALESCE(tl.Bemerkung_Ueberschrift,tl.Bemerkung) as Bezeichnung,
tl.Datum_von, tl.Datum_bis,
CEILING(
CEILING(DATEDIFF (SECOND ,tl.Datum_von,tl.Datum_bis) / 60.0) / 
Case when COALESCE(ta.Intervall,0) < 1 then 1 else ta.Intervall end) * Case when COALESCE(ta.Intervall,0) < 1 then 1 else ta.Intervall end
as DauerMinuten
from Telefon_log tl 
Left Outer join tickets ts on tl.Tickets_ID = ts.ID 
left Outer Join Ticket_Art ta on ta.ID = tl.TicketArt
Left Outer Join mitarbeiter mb on mb.ID = tl.Mitarbeiter
where COALESCE(tl.Ticket_ID,0) < 1 and tl.Datum_von > @Start and tl.Datum_von < @Ende and tl.Adresse = @Adresse
and CEILING(
CEILING (DATEDIFF (SECOND ,tl.Datum_von,tl.Datum_bis) / 60.0) / 
Case when COALESCE(ta.Intervall,0) < 1 then 1 else ta.Intervall end) * Case when COALESCE(ta.Intervall,0) < 1 then 1 else ta.Intervall end >= 1"
        'MySQL special Select:"
        If DB.Ticket.art = "my" Then Sql = Sql.Replace("DATEDIFF", "timestampdiff")
        Dim DTTickets = Await Daten.db.Ticket.SelectAsync(Sql,
            {New SqlClient.SqlParameter With {
            .ParameterName = "@Start",
            .Value = Start},
            New SqlClient.SqlParameter With {
            .ParameterName = "@Ende",
            .Value = ende.AddDays(1)},
            New SqlClient.SqlParameter With {
            .ParameterName = "@Adresse",
            .Value = AdresseID
            }
            })
        Dim Zeiten As New List(Of Models.Ticketberichte.clTemplateTicketberichtZeiten)
        For Each r As DataRow In DTTickets.Rows
            Dim x As New Models.Ticketberichte.clTemplateTicketberichtZeiten
            x.TicketsID = GetSafe.ToInt(r("TicketID"))
            ' Phone rows carry 'Telefonat' and ticket ID 0, so they read as "Telefonat: " followed
            ' by the heading or remark.
            x.Bezeichnung = GetSafe.ToStr(r("TicketNr")) & ": " & GetSafe.ToStr(r("Bezeichnung"))
            x.Datum = GetSafe.ToDate(r("Datum_von"))
            x.Dauer = TimeSpan.FromMinutes(GetSafe.ToInt(r("DauerMinuten")))
            x.Art = GetSafe.ToStr(r("Art"))
            x.MitarbeiterName = GetSafe.ToStr(r("MitarbeiterName"))
            Zeiten.Add(x)
        Next
        ' Rows arrive in UNION order, so this sort interleaves ticket times and phone calls
        ' chronologically.
        Ret.Zeiten = Zeiten.OrderBy(Function(x) x.Datum).ToArray
        Return Ret
    End Function

#End Region

End Class
