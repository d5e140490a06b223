' Loads, saves and soft-deletes ticket statuses, and lists status definitions, all through
' db.Ticket.SQLausführen. Load and Save use the same columns, with both time limits kept in the
' database as minutes. Delete only sets a flag, and Load then skips flagged rows.
Imports TelviMex.Core.Models
Imports TelviMex.Basic
Imports System.Data.SqlClient
Public Class clTicketStatus


    ''' <summary>
    ''' Returns only statuses whose Geloescht flag is not 1, ordered by Sort, with each column
    ''' converted through GetSafe.
    ''' </summary>
    Public Function Load() As List(Of clTemplateTicketStatus)
        Dim dt As DataTable = db.Ticket.SQLausführen("Select * from Ticket_Status where Geloescht <> 1 or Geloescht is null order by Sort", False)
        Dim lst As New List(Of clTemplateTicketStatus)
        For Each row As DataRow In dt.Rows
            Dim t As New clTemplateTicketStatus
            t.ID = GetSafe.ToInt(row.Item("ID"))
            t.Bezeichnung = GetSafe.ToStr(row.Item("Bezeichnung"))
            t.Status = CType(GetSafe.ToInt(row.Item("Status")), clTemplateTicketStatus.StatusText)
            t.Sort = GetSafe.ToInt(row.Item("Sort"))
            ' A NULL leaves the limit unset. Otherwise the stored minutes become a TimeSpan, for
            ' example 90 gives 1:30.
            If row.Item("AutomatischAbschliessen") IsNot DBNull.Value Then t.AutomatischAbschliessen = TimeSpan.FromMinutes(GetSafe.ToInt(row.Item("AutomatischAbschliessen")))
            If row.Item("Reaktionszeit") IsNot DBNull.Value Then t.Reaktionszeit = TimeSpan.FromMinutes(GetSafe.ToInt(row.Item("Reaktionszeit")))
            lst.Add(t)
        Next

        Return lst
    End Function

    ''' <summary>
    ''' Returns False only for a null or empty list. Entries with ID 0 are inserted and all others
    ''' are updated by ID. New IDs are not read back onto the entries.
    ''' </summary>
    Public Function Save(ByVal statusList As List(Of clTemplateTicketStatus)) As Boolean
        If statusList Is Nothing OrElse statusList.Count = 0 Then Return False
        For Each Status In statusList
            Dim sql As String = ""
            If Status.ID = 0 Then
                sql = "INSERT INTO Ticket_Status (Bezeichnung, Status, Sort, AutomatischAbschliessen, Reaktionszeit) VALUES (@Bezeichnung, @Status, @Sort, @AutomatischAbschliessen, @Reaktionszeit)"
            Else
                sql = "UPDATE Ticket_Status SET Bezeichnung=@Bezeichnung, Status=@Status, Sort=@Sort, " &
                      String.Format("AutomatischAbschliessen=@AutomatischAbschliessen, Reaktionszeit=@Reaktionszeit WHERE ID={0}", Status.ID)
            End If
            Dim para As New List(Of SqlParameter)
            para.Add(New SqlParameter("@Bezeichnung", CObj(Status.Bezeichnung)))
            para.Add(New SqlParameter("@Status", CObj(Status.Status)))
            para.Add(New SqlParameter("@Sort", CObj(Status.Sort)))
            ' The TimeSpan is written as total minutes, for example 1.5 hours becomes 90. An unset
            ' value is written as NULL.
            If Status.AutomatischAbschliessen.HasValue Then
                para.Add(New SqlParameter("@AutomatischAbschliessen", CObj(Status.AutomatischAbschliessen.Value.TotalMinutes)))
            Else
                para.Add(New SqlParameter("@AutomatischAbschliessen", CObj(DBNull.Value)))
            End If
            If Status.Reaktionszeit.HasValue Then
                para.Add(New SqlParameter("@Reaktionszeit", CObj(Status.Reaktionszeit.Value.TotalMinutes)))
            Else
                para.Add(New SqlParameter("@Reaktionszeit", CObj(DBNull.Value)))
            End If
            db.Ticket.SQLausführen(sql, para.ToArray)
        Next
        Return True
    End Function
    ''' <summary>
    ''' Sets the Geloescht flag rather than removing the row, so Load and the ticket default-status
    ''' query no longer pick it up.
    ''' </summary>
    Public Sub Delete(ByVal ts As clTemplateTicketStatus)
        db.Ticket.SQLausführen(String.Format("Update Ticket_Status set Geloescht=1 where ID={0}", ts.ID), False)
    End Sub

    ''' <summary>
    ''' Reads every status definition without a filter and returns only ID and Bezeichnung.
    ''' </summary>
    Public Function GetTicketStatusDefinitonen() As clTemplateTicketStatusDefinition()
        Dim dt As DataTable = db.Ticket.SQLausführen("Select * from Ticket_StatusDefinition", False)
        Dim ds As New List(Of clTemplateTicketStatusDefinition)
        For Each r As DataRow In dt.Rows
            Dim sd As New clTemplateTicketStatusDefinition With {.ID = GetSafe.ToInt(r.Item("ID")), .Bezeichnung = GetSafe.ToStr(r.Item("Bezeichnung"))}
            ds.Add(sd)
        Next

        Return ds.ToArray
    End Function

End Class
