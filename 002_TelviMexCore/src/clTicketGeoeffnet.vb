''' <summary>
''' Klasse um zu Protokollieren, welcher Mitarbeiter aktuell ein Ticket geöffnet hat
''' </summary>
Public Class clTicketGeoeffnet
    ''' <summary>
    ''' wird aufgerufen, wenn man das Ticket aufmacht
    ''' </summary>
    ''' <param name="MbID">ID vom jetzigem Bearbeiter</param>
    ''' <param name="TicketID">ID vom geöffneten Ticket</param>
    ''' <param name="Geoeffnet">true, wenn geöffnet, false wenn geschlossen</param>
    Public Shared Sub SetTicketGeoeffnet(MbID As Integer, TicketID As Integer, Geoeffnet As Boolean)
        ' Removes this staff member's own entry for the ticket, plus every entry older than 24
        ' hours from anyone, before inserting. Reopening therefore leaves one entry, and stale
        ' entries expire. With Geoeffnet false only the delete runs.
        db.Ticket.SQLausführen(String.Format("Delete from GeoeffneteTickets where (MitarbeiterID={0} and TicketID={1}) or Datum < @Letzte24Stunden", MbID, TicketID), {New SqlClient.SqlParameter With {.ParameterName = "@Letzte24Stunden", .Value = DateTime.Now.AddHours(-24)}})
        If Geoeffnet Then
            db.Ticket.SQLausführen(String.Format("Insert Into GeoeffneteTickets (MitarbeiterID,TicketID,Datum) VALUES ({0},{1},@Datum)", MbID, TicketID), {New SqlClient.SqlParameter With {.ParameterName = "@Datum", .Value = DateTime.Now}})
        End If

    End Sub

    ''' <summary>
    ''' Gibt zurück, ob ein anderer Mitarbeiter das Ticket geoeffnet hat
    ''' </summary>
    ''' <param name="MbID">ID von dem jetztigem Bearbeiter</param>
    ''' <param name="TicketID">ID von dem Ticket</param>
    Public Shared Function GetCurrentMitarbeiterForTicket(MbID As Integer, TicketID As Integer) As String
        ' Lists the other staff members with the ticket open. The caller is excluded, and the
        ' 24-hour cutoff matches the cleanup above.
        Dim dt = db.Ticket.SQLausführen("Select * from GeoeffneteTickets gt Inner Join Mitarbeiter mb on gt.MitarbeiterID = mb.ID " &
                                        $"where gt.TicketID={TicketID} and gt.MitarbeiterID<>{MbID} and gt.Datum > @Letzte24Stunden",
                                        {New SqlClient.SqlParameter With {.ParameterName = "@Letzte24Stunden", .Value = DateTime.Now.AddHours(-24)}})
        ' An empty string means nobody else currently has the ticket open.
        If dt.Rows.Count = 0 Then Return ""
        Dim sbstr As New System.Text.StringBuilder
        For Each r As DataRow In dt.Rows
            ' One line per entry: first name, name, and the time it was opened.
            sbstr.AppendLine($"{GetSafe.ToStr(r("Vorname"))} {GetSafe.ToStr(r("Name"))} - {GetSafe.ToDate(r("Datum")).ToString}")
        Next

        Return sbstr.ToString
    End Function
    ''' <summary>
    ''' Für alle Mitarbeiter werden die Eintraege gelöscht
    ''' </summary>
    ''' <param name="MbID"></param>
    Public Shared Sub UeberallAbmelden(MbID As Integer)
        ' Removes this staff member's entries for all tickets at once.
        db.Ticket.SQLausführen(String.Format("Delete from GeoeffneteTickets where MitarbeiterID={0}", MbID), False)
    End Sub

End Class
