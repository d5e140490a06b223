' Loads time entries for tickets from the database into clTemplateTicketsZeiten arrays. Each
' public loader only builds a WHERE condition, with SqlParameters where needed, and passes it to
' the private LoadTimes. LoadTimes builds one SELECT over ticket_zeiten joined to the employee,
' the ticket group and its type. It runs the query through db.Ticket.SQLausführen and maps each
' row to a result. The ZeitBerechnen flag widens the query: the interval also falls back to the
' entry's own TicketArt, and extra joins to the phone log and ticket add address and type columns,
' which are then filled on the results.
Imports System.Data
Imports System.Data.SQLClient
Imports TelviMex.Core.Models

Public Class clZeitenLaden


    Public Function LoadTimesTicket(TicketID As Integer, Optional ZeitBerechnen As Boolean = False) As clTemplateTicketsZeiten()

        ' The condition uses the alias tz that LoadTimes gives ticket_zeiten; the integer is
        ' written into the SQL text rather than passed as a parameter.
        Return LoadTimes($"tz.Ticket_ID={TicketID}", ZeitBerechnen:=ZeitBerechnen)

    End Function
    Public Function LoadTimesTickets(TicketsID As Integer, Optional ZeitBerechnen As Boolean = False) As clTemplateTicketsZeiten()

        Return LoadTimes($"tz.Tickets_ID={TicketsID}", ZeitBerechnen:=ZeitBerechnen)

    End Function
    Public Function LoadTimesZeitraum(Von As Date, bis As Date, Optional ZeitBerechnen As Boolean = False) As clTemplateTicketsZeiten()

        Dim Para(1) As SqlParameter
        ' Both bounds are inclusive and only Datum_von is compared, so an entry that starts inside
        ' the range is returned even if it ends after bis.
        Para(0) = New SqlParameter With {.ParameterName = "DatumVon", .Value = Von}
        Para(1) = New SqlParameter With {.ParameterName = "DatumBis", .Value = bis}

        Return LoadTimes("tz.Datum_von >= @DatumVon and tz.Datum_von <= @DatumBis", Para, ZeitBerechnen)

    End Function
    Public Function LoadTimesAdresse(AdressID As Integer, Optional ZeitBerechnen As Boolean = False) As clTemplateTicketsZeiten()

        ' The address of a time is the phone log's, else the ticket's, as ZeitBerechnen computes it.
        Dim Para() As SqlParameter = {New SqlParameter With {.ParameterName = "AdressID", .Value = AdressID}}
        ' The subqueries are correlated on tz, so this works whether or not ZeitBerechnen adds the
        ' tl and t joins; an entry with neither a phone-log address nor a ticket address compares
        ' NULL and never matches.
        Return LoadTimes("COALESCE((Select tl2.Adresse from Telefon_log tl2 where tl2.ID = tz.Telefon_log), (Select t2.Adresse from Ticket t2 where t2.ID = tz.Ticket_ID)) = @AdressID", Para, ZeitBerechnen)

    End Function
    Public Function LoadTimesTaetigkeiten(TaetigkeitID As Integer, Optional ZeitBerechnen As Boolean = False) As clTemplateTicketsZeiten()

        Return LoadTimes("tz.Taetigkeit_ID=" & TaetigkeitID, Nothing, ZeitBerechnen)

    End Function

    Private Function LoadTimes(where As String, Optional Para() As SqlParameter = Nothing, Optional ZeitBerechnen As Boolean = False) As clTemplateTicketsZeiten()

        ' An entry's own CustomInterval overrides the interval of its ticket group's type.
        Dim strIntervall As String = "Case when tz.CustomInterval is null then ta.Intervall else tz.CustomInterval end "
        Dim strIntervall_Art As String = "ta.Intervall as IntervallArt "

        Dim strAdresse As String = ""

        Dim strJoin As String = ""

        If ZeitBerechnen Then
            ' The previous expression is wrapped here, so the order is CustomInterval, then the
            ' group type's Intervall, then the Intervall of the entry's own TicketArt; for
            ' example, a null CustomInterval, no group and TicketArt 5 give the Intervall of
            ' Ticket_Art row 5.
            strIntervall = $"Case When {strIntervall} is Null then " &
                "(Select Intervall from Ticket_Art ta2 where ta2.ID=tz.TicketArt) " &
                $"Else {strIntervall} end "

            strIntervall_Art = "Case when ta.Intervall is Null then (Select Intervall from Ticket_Art ta2 where ta2.ID=tz.TicketArt) else ta.Intervall end as IntervallArt "

            ' Adresse prefers the phone log's address over the ticket's, and Art prefers the group
            ' type's ID over tz.TicketArt.
            strAdresse = ",Case when tl.Adresse is Null then t.Adresse else tl.Adresse end as Adresse " &
                ",Case when ta.ID Is Null then tz.TicketArt else ta.ID end as Art "

            ' These joins supply the aliases tl and t that strAdresse refers to, so the two
            ' strings are only valid together.
            strJoin = "Left Outer Join Telefon_log tl on tz.Telefon_log = tl.ID Left Outer Join Ticket t on tz.Ticket_ID = t.ID "
        End If

        ' Each fragment ends with a space or comma, which keeps the joined SQL valid; the inner
        ' join drops any time entry whose Mitarbeiter has no matching row.
        Dim dt = db.Ticket.SQLausführen("Select tz.*,mb.ID as MitarbeiterID, mb.Vorname, mb.Name, " &
                                        strIntervall & "as Intervall ," &
                                        strIntervall_Art &
                                        strAdresse &
                                        "from ticket_zeiten tz Inner join Mitarbeiter mb on tz.Mitarbeiter = mb.ID Left Outer join tickets ts on ts.ID=tz.Tickets_ID Left Outer Join Ticket_Art ta on ts.Typ = ta.ID " &
                                        strJoin &
                                        "where " & where, Para)
        Dim lres As New List(Of clTemplateTicketsZeiten)
        For Each dr As DataRow In dt.Rows
            Dim res As New clTemplateTicketsZeiten
            res.Start = GetSafe.ToDate(dr("Datum_von"))
            res.Ende = GetSafe.ToDate(dr("Datum_bis"))
            res.Intervall = GetSafe.ToInt(dr("Intervall"))
            res.Berechnen = GetSafe.ToInt(dr("Berechnet"))
            res.IntervallArt = GetSafe.ToDbl(dr("IntervallArt"))
            ' The employee object is built from the whole row, which carries the MitarbeiterID,
            ' Vorname and Name columns selected above.
            res.Mitarbeiter = New clTemplateMitarbeiter(dr)
            res.ID = GetSafe.ToInt(dr("ID"))
            res.TelLogID = GetSafe.ToInt(dr("Telefon_Log"))
            res.TicketID = GetSafe.ToInt(dr("Ticket_ID"))
            res.TicketsID = GetSafe.ToInt(dr("Tickets_ID"))

            If ZeitBerechnen Then
                ' These columns exist only when ZeitBerechnen added them, and reading a missing
                ' column from a DataRow throws; without the flag, Adresse and Art keep their
                ' defaults.
                res.Adresse = GetSafe.ToInt(dr("Adresse"))
                res.Art = GetSafe.ToInt(dr("Art"))
            End If
            res.Notiz = GetSafe.ToStr(dr("Notiz"))
            lres.Add(res)
        Next
        Return lres.ToArray
    End Function

End Class
