''' <summary>
''' Loads at most 100 open, visible tickets for an overview list, optionally narrowed to one
''' employee's tickets or one address and to a search term. It builds the SQL for the connected
''' database dialect and maps each row into a clTemplateTicketliste.
''' </summary>
Public Class clLoadTicketliste

    Public Function LoadUebersicht(MBID As Integer, Optional Adresse As Integer = 0, Optional suche As String = "") As clTemplateTicketliste()

        Dim Mitarbeiter = ""
        Dim clOffen = ""
        ' art "ms" uses + to concatenate the employee name, while other databases use CONCAT. Only
        ' the second assignment to clOffen in each branch takes effect, so both select
        ' t.Abgeschlossen unconverted.
        If db.Ticket.art = "ms" Then
            Mitarbeiter = "(m.Vorname + ' ' + m.Name)"
            clOffen = "cast(t.Abgeschlossen as bit)"
            clOffen = "t.Abgeschlossen "
        Else
            Mitarbeiter = "CONCAT(m.Vorname , ' ' , m.Name)"
            clOffen = "CAST(t.Abgeschlossen as INT)"
            clOffen = "t.Abgeschlossen"
        End If
        Dim Parameters As New List(Of SqlClient.SqlParameter)
        Dim Zusatz = ""
        ' MBID takes precedence over Adresse. With MBID 5 and Adresse 7, only tickets assigned to
        ' employee 5 through ticket_bearbeiter are returned; Adresse is used only when MBID is 0
        ' or less.
        If MBID > 0 Then
            Zusatz = $"and t.ID in (select ticket from ticket_bearbeiter where Mitarbeiter = {MBID} and Ticket=t.ID) "
        ElseIf Adresse > 0 Then
            Zusatz = $"and t.Adresse={Adresse} "
        End If

        ' Quotes are removed before the term is used. It then matches TicketNr exactly or appears
        ' anywhere in Bezeichnung, so "abc" becomes "%abc%" for LIKE.
        suche = suche.Replace("'", "")
        suche = suche.Replace("""", "")
        If suche <> "" Then
            Zusatz &= "and (t.TicketNr=@suche or t.Bezeichnung like @sucheLike) "
            Parameters.Add(New SqlClient.SqlParameter With {.ParameterName = "@suche", .Value = suche})
            Parameters.Add(New SqlClient.SqlParameter With {.ParameterName = "@sucheLike", .Value = "%" & suche & "%"})
        End If

        ' A ticket counts as open when neither it nor its Ticket_Status row is marked
        ' Abgeschlossen, its Status is not 100, its Prioritaet is not 'Warten auf Rückmeldung' and
        ' its status is not flagged Rueckmeldung. NULL in any of these counts as open. The newest
        ' LastUpdate comes first.
        Dim SQL As String = "select " &
                            "Top 100 t.ID as TicketID," &
                            "t.Bezeichnung," &
                            "a.Suchbegriff," &
                            "t.Prioritaet," &
                            "t.LastUpdate," &
                            "t.Datum," &
                            "ta.Bezeichnung as Art," &
                            "t.Status," &
                            "" & Mitarbeiter & " as zug_Mitarbeiter, " &
                            "" & clOffen & " as Offen," &
                            "a.Nummer " &
                            "from ticket t  left outer join Adressen a on t.Adresse = a.ID  " &
                            " left outer join Mitarbeiter m on t.Mitarbeiter = m.ID " &
                            " left outer join Ticket_Art ta on t.Art = ta.ID left outer join Ticket_Status ts on t.Status_ID = ts.ID where " &
                            "(((t.Abgeschlossen <> 1 or t.Abgeschlossen Is Null) and (t.Status <> 100 or t.Status Is Null) and (t.Prioritaet <> 'Warten auf Rückmeldung' or t.Prioritaet is null)) and ((ts.Abgeschlossen <> 1 or ts.Abgeschlossen is null) and (ts.Rueckmeldung <> 1 or ts.Rueckmeldung is null)) ) " & Zusatz &
                            "and t.Sichtbar=1 order by t.LastUpdate desc"

        Dim Tab As DataTable = db.Ticket.SQLausführen(SQL, Parameters.ToArray)

        Dim tlist As New List(Of clTemplateTicketliste)
        ' Only six of the selected columns are mapped; Prioritaet, Datum, Status, Offen and Nummer
        ' are read but not used here.
        For Each T As DataRow In Tab.Rows
            Dim Liste As New clTemplateTicketliste
            Liste.ID = GetSafe.ToInt(T.Item("TicketID"))
            Liste.Betreff = GetSafe.ToStr(T.Item("Bezeichnung"))
            Liste.Art = GetSafe.ToStr(T.Item("Art"))
            Liste.LastUpdate = GetSafe.ToDate(T.Item("LastUpdate"))
            Liste.LetzterBearbeiter = GetSafe.ToStr(T.Item("zug_Mitarbeiter"))
            Liste.AdresseSuchbegriff = GetSafe.ToStr(T.Item("Suchbegriff"))
            tlist.Add(Liste)
        Next

        Return tlist.ToArray
    End Function


End Class

Public Class clTemplateTicketliste
    Public Property ID As Integer
    Public Property Betreff As String
    Public Property AdresseSuchbegriff As String
    Public Property Art As String
    Public Property LetzterBearbeiter As String
    Public Property LastUpdate As Date
End Class
