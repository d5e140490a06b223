' Saves one ticket text to the TicketTexteHTML table: an ID of 0 inserts a new row, any other ID
' updates that row. EintragSpeichern builds the SQL and a matching parameter list, mapping zero
' IDs to database NULL. It runs the statement on the given datenbank, or on db.Ticket when none is
' passed. It returns the new or existing ID, or 0 when an insert yields no row or an exception
' occurs; exceptions are logged and not rethrown.
Imports System.Data
Imports System.Data.SqlClient

Public Class cl_TicketTexteDatenbank
    Public Function EintragSpeichern(tt As stru_TicketText, Optional db2 As datenbank = Nothing) As Integer
        Try

            Dim strSQL As String

            ' Only the insert sets TicketID, TicketsID, Uebernommen and Taetigkeit, so an update
            ' leaves them unchanged; the update's WHERE clause has the ID written into the SQL
            ' text.
            If tt.ID = 0 Then
                strSQL = "Insert Into TicketTexteHTML (TicketID, TicketsID, Mitarbeiter,Datum,PlainText,HTMLText,Uebernommen,VonAdresse,Von,Anhang,Mail,Art,Taetigkeit,MailID) VALUES (@TicketID, @TicketsID, @Mitarbeiter,@Datum,@PlainText,@HTMLText,@Uebernommen,@VonAdresse,@Von,@Anhang,@Mail,@Art,@Taetigkeit,@MailID)"
            Else
                strSQL = "Update TicketTexteHTML Set Datum=@Datum,PlainText=@PlainText,HTMLText=@HTMLText,Mitarbeiter=@Mitarbeiter,VonAdresse=@VonAdresse,Von=@Von,Anhang=@Anhang,Mail=@Mail,Art=@Art,MailID=@MailID where ID=" & tt.ID
            End If

            Dim Para As New List(Of SqlParameter)

            Para.Add(New SqlParameter With {.ParameterName = "@Mitarbeiter", .Value = tt.Mitarbeiter})
            Para.Add(New SqlParameter With {.ParameterName = "@Datum", .Value = tt.Datum})
            Para.Add(New SqlParameter With {.ParameterName = "@PlainText", .Value = tt.PlainText})
            Para.Add(New SqlParameter With {.ParameterName = "@HTMLText", .Value = tt.HTMLText})
            Para.Add(New SqlParameter With {.ParameterName = "@VonAdresse", .Value = tt.VonAdresse})
            Para.Add(New SqlParameter With {.ParameterName = "@Von", .Value = tt.Von_Header})
            ' A Taetigkeit of 0 means none and is stored as NULL.
            If tt.Taetigkeit = 0 Then
                Para.Add(New SqlParameter With {.ParameterName = "@Taetigkeit", .Value = DBNull.Value})
            Else
                Para.Add(New SqlParameter With {.ParameterName = "@Taetigkeit", .Value = tt.Taetigkeit})
            End If
            ' An Art at its default value is stored as TicketTextArt.Normal, and the value is sent
            ' as an integer.
            If tt.Art = Nothing Then tt.Art = TicketTextArt.Normal
            Para.Add(New SqlParameter With {.ParameterName = "@Art", .Value = CInt(tt.Art)})


            ' Only the insert uses these parameters, so they are added for new entries only; a
            ' TicketID of 0 stores both ticket columns as NULL, even when TicketsID is set.
            If tt.ID = 0 Then
                If tt.TicketID = 0 Then
                    Para.Add(New SqlParameter With {.ParameterName = "@TicketID", .Value = DBNull.Value})
                    Para.Add(New SqlParameter With {.ParameterName = "@TicketsID", .Value = DBNull.Value})
                Else
                    Para.Add(New SqlParameter With {.ParameterName = "@TicketID", .Value = tt.TicketID})
                    Para.Add(New SqlParameter With {.ParameterName = "@TicketsID", .Value = tt.TicketsID})
                End If

                Para.Add(New SqlParameter With {.ParameterName = "@Uebernommen", .Value = tt.Uebernommen})
            End If


            ' Without an attachment, an insert stores Anhang as NULL along with the Mail flag. An
            ' update instead removes both assignments from its SQL, so the row keeps its current
            ' Anhang and Mail; this relies on the exact text "Anhang=@Anhang,Mail=@Mail," in the
            ' update string.
            If tt.AnhangID = 0 Then
                If tt.ID = 0 Then
                    Para.Add(New SqlParameter With {.ParameterName = "@Anhang", .Value = DBNull.Value})
                    Para.Add(New SqlParameter With {.ParameterName = "@Mail", .Value = tt.Mail})
                Else
                    strSQL = strSQL.Replace("Anhang=@Anhang,Mail=@Mail,", "")
                End If


            Else
                Para.Add(New SqlParameter With {.ParameterName = "@Anhang", .Value = tt.AnhangID})
                Para.Add(New SqlParameter With {.ParameterName = "@Mail", .Value = tt.Mail})

            End If

            ' A MailID of 0 is stored as NULL in both statements.
            If tt.MailID = 0 Then
                Para.Add(New SqlParameter With {.ParameterName = "@MailID", .Value = DBNull.Value})
            Else
                Para.Add(New SqlParameter With {.ParameterName = "@MailID", .Value = tt.MailID})
            End If

            Dim dt As DataTable
            If db2 IsNot Nothing Then
                dt = db2.SQLausführen(strSQL, Para.ToArray)
            Else
                dt = db.Ticket.SQLausführen(strSQL, Para.ToArray)
            End If

            ' For an insert, the ID is read from the first cell of the first returned row, and no
            ' returned rows gives 0; an update returns the ID it was given.
            If tt.ID = 0 Then
                If dt.Rows.Count > 0 Then
                    Return CInt(dt.Rows(0)(0))
                Else
                    Return 0
                End If
            Else
                Return tt.ID
            End If
        Catch ex As Exception
            ' The error is logged with this instance as context and the method falls through to
            ' return 0, so a caller cannot tell a failure from an insert that returned no row.
            SYRINEXLog.Write(ex, Me)
        End Try

        Return 0
    End Function

End Class
