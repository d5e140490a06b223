' Saves a ticket together with its sub-tickets, their assigned employees and groups, a log entry
' with per-employee read flags, mail texts and attachments. TicketSpeichern writes these rows in a
' fixed order. It saves the ticket row first, then works through each sub-ticket, and ends with
' SaveAttachments. After each insert it reads back the new ID and writes it onto the passed
' objects, so that the later rows can refer to it. SaveAttachments stores file content in a folder
' named after the ticket ID, and IstImOrdner keeps each written file inside that folder.
Imports TelviMex.Core.Models
Imports TelviMex.Basic
Imports System.Data.SqlClient
Public Class clTicketSpeichern
    ''' <summary>
    ''' Returns the ticket ID on success. It returns 0 when Ticket is Nothing, when an existing ID
    ''' has no row, when a save reports failure, or when an exception is thrown (that exception is
    ''' logged). Rows written before such a failure stay in the database.
    ''' </summary>
    Public Function TicketSpeichern(ByRef Ticket As clTemplateTicket) As Integer
        Try
            If Ticket Is Nothing = False Then
                Dim ds As New DataSet
                Dim sql As String = ""
                ' The same column list serves as the select for loading and as the source of the
                ' row that save_Dataset writes back.
                Dim felderT As String = "ID,Datum,LDatum,LastUpdate,Adresse,Mitarbeiter,Ersteller,Bezeichnung,Art,Sichtbar,Abgeschlossen,Status_ID"
                If Ticket.ID = 0 Then

                    ' ID=0 matches no row, so the result holds only the table's shape, and a blank
                    ' row is added to be inserted.
                    sql = "Select {0} from ticket where ID=0"
                    sql = String.Format(sql, felderT)
                    ds = db.Ticket.get_Dataset(sql, ds, "Ticket")
                    ds.Tables(0).Rows.Add()
                Else
                    ' If no row has this ID, Rows.Count is 0, the block below is skipped and the
                    ' method returns 0.
                    sql = "Select {0} from ticket where ID=" & Ticket.ID.ToString
                    sql = String.Format(sql, felderT)
                    ds = db.Ticket.get_Dataset(sql, ds, "Ticket")

                End If
                If ds.Tables(0).Rows.Count > 0 Then
                    ' Only values the template supplies are written, so an update keeps stored
                    ' values for anything left empty. Ticks > 0 means a date was given, and that
                    ' one date fills all three date columns.
                    If Ticket.Datum.Ticks > 0 Then
                        ds.Tables(0).Rows(0).Item("Datum") = Ticket.Datum
                        ds.Tables(0).Rows(0).Item("LDatum") = Ticket.Datum
                        ds.Tables(0).Rows(0).Item("LastUpdate") = Ticket.Datum
                    End If
                    If Ticket.AdresseID > 0 Then
                        ds.Tables(0).Rows(0).Item("Adresse") = Ticket.AdresseID
                    End If
                    ' One employee is written as both the current editor and the creator.
                    If Ticket.LetzterBearbeiter > 0 Then
                        ds.Tables(0).Rows(0).Item("Mitarbeiter") = Ticket.LetzterBearbeiter
                        ds.Tables(0).Rows(0).Item("Ersteller") = Ticket.LetzterBearbeiter
                    End If
                    If Ticket.Bezeichnung Is Nothing = False Then
                        If Ticket.Bezeichnung <> "" Then
                            ds.Tables(0).Rows(0).Item("Bezeichnung") = db.Ticket.ClearText(Ticket.Bezeichnung)
                        End If
                    End If
                    ' These three columns are written on every call, also on update, so an
                    ' existing ticket is set visible and not closed again.
                    ds.Tables(0).Rows(0).Item("Art") = 7
                    ds.Tables(0).Rows(0).Item("Sichtbar") = 1
                    ds.Tables(0).Rows(0).Item("Abgeschlossen") = 0
                    Try
                        ' The default status is the non-deleted status with the lowest Sort. If
                        ' this query throws or returns no row, the empty Catch leaves Status_ID as
                        ' it was.
                        Dim dtt As DataTable = db.Ticket.SQLausführen("Select Top 1 ID from Ticket_Status where Geloescht <> 1 or Geloescht is null order by Sort", False)

                        ds.Tables(0).Rows(0).Item("Status_ID") = CInt(dtt.Rows(0).Item(0))
                    Catch ex As Exception

                    End Try
                    ' The select text is handed over together with the dataset for saving. If the
                    ' save reports failure, 0 is returned and no sub-ticket is touched.
                    If db.Ticket.save_Dataset(New String() {sql}, ds) = False Then Return 0
                    If Ticket.ID = 0 Then
                        Dim dt As DataTable
                        ' For a new ticket, the ID is taken as the highest ID in the ticket table
                        ' after the save, and it is then passed to SetNextTicketNummer.
                        dt = db.Ticket.SQLausführen("Select top 1 ID from ticket order by id desc", False)
                        If dt.Rows.Count > 0 Then
                            Ticket.ID = CInt(dt.Rows(0)(0))
                            clTicketNummer.SetNextTicketNummer(Ticket.ID)
                        End If
                    End If
                    If Ticket.ID > 0 = True Then
                        If Ticket.Unterticket Is Nothing = False Then
                            ' Each sub-ticket follows the same pattern as the ticket: load its
                            ' row, or start from a blank row when ID is 0.
                            For Each ut As clTemplateUnterticket In Ticket.Unterticket
                                Dim dsT As New DataSet
                                Dim sqlT As String = ""
                                Dim felderTT As String = "ID,TICKETID,Nr,Typ,Adresse,Ansprechpartner,Email_empfaenger,Email_CC,Kontaktart,Berechnen"
                                If ut.ID = 0 Then
                                    sqlT = String.Format("Select {0} from tickets where ID=0", felderTT)
                                    dsT = db.Ticket.get_Dataset(sqlT, dsT, "Tickets")
                                    dsT.Tables(0).Rows.Add()
                                    ' A new sub-ticket gets the next number of its ticket, which the mail subject carries.
                                    ut.Nummer = CInt(db.Ticket.SQLausführen("Select COALESCE(MAX(Nr), 0) + 1 from tickets where TICKETID = @TicketID", New SqlParameter() {New SqlParameter With {.ParameterName = "@TicketID", .Value = Ticket.ID}}).Rows(0)(0))
                                    ' Worked example: existing Nr values 1 and 2 give 3. A ticket
                                    ' without sub-tickets gets 1 through COALESCE.
                                    dsT.Tables(0).Rows(0)("Nr") = ut.Nummer
                                Else
                                    sqlT = String.Format("Select {0} from tickets where ID={1}", felderTT, ut.ID)
                                    dsT = db.Ticket.get_Dataset(sqlT, dsT, "Tickets")
                                End If
                                If dsT.Tables(0).Rows.Count > 0 Then
                                    dsT.Tables(0).Rows(0)("TICKETID") = Ticket.ID
                                    If ut.Art > 0 Then
                                        dsT.Tables(0).Rows(0)("Typ") = ut.Art
                                    End If
                                    dsT.Tables(0).Rows(0)("Berechnen") = ut.Berechnen
                                    ' A sub-ticket without an address takes the ticket's address,
                                    ' and this is also stored back on ut.
                                    If ut.Adresse = 0 Then
                                        ut.Adresse = Ticket.AdresseID
                                    End If
                                    If ut.Adresse > 0 Then
                                        dsT.Tables(0).Rows(0)("Adresse") = ut.Adresse
                                    End If
                                    If ut.Ansprechpartner > 0 Then
                                        dsT.Tables(0).Rows(0)("Ansprechpartner") = ut.Ansprechpartner
                                    End If

                                    If ut.Kontaktart > 0 Then
                                        dsT.Tables(0).Rows(0)("Kontaktart") = ut.Kontaktart
                                    End If
                                    ' In Visual Basic a Nothing string compares equal to "", so
                                    ' both null and empty addresses leave the column unchanged.
                                    If ut.EmailEmpfaenger <> "" Then
                                        dsT.Tables(0).Rows(0)("Email_empfaenger") = ut.EmailEmpfaenger
                                    End If
                                    If ut.EmailCC <> "" Then
                                        dsT.Tables(0).Rows(0)("Email_CC") = ut.EmailCC
                                    End If
                                    If db.Ticket.save_Dataset(New String() {sqlT}, dsT) = False Then Return 0
                                    If ut.ID = 0 Then
                                        Dim dt As DataTable
                                        ' The new sub-ticket's ID is the highest sub-ticket ID
                                        ' belonging to this ticket.
                                        dt = db.Ticket.SQLausführen("Select top 1 ID from tickets where TICKETID=" & Ticket.ID.ToString & " order by ID desc", False)
                                        If dt.Rows.Count > 0 Then
                                            ut.ID = CInt(dt.Rows(0).Item("ID"))
                                        End If
                                    End If
                                    If ut.ID > 0 Then
                                        ' Mitarbeiter defaults to an empty array so that the loop
                                        ' and the Length check below can run.
                                        If ut.Mitarbeiter Is Nothing Then
                                            ut.Mitarbeiter = New Integer() {}
                                        End If
                                        For Each Mit In ut.Mitarbeiter
                                            db.Ticket.SQLausführen(String.Format("Insert Into ticket_bearbeiter (Ticket,Tickets,Mitarbeiter) VALUES ({0},{1},{2})", Ticket.ID, ut.ID, Mit), False)
                                        Next
                                        If ut.Gruppen IsNot Nothing Then
                                            For Each Mit In ut.Gruppen
                                                db.Ticket.SQLausführen(String.Format("Insert Into ticket_bearbeiter (Ticket,Tickets,Gruppe) VALUES ({0},{1},{2})", Ticket.ID, ut.ID, Mit), False)
                                            Next
                                        End If

                                        ' Slot {2} does not appear in the text, so Angemeldet
                                        ' reaches the row only through the @Angemeldet parameter.
                                        Dim sqlLog As String = "Insert Into [log] (Art,Beschreibung,Datum,Angemeldet,Mitarbeiter,TicketID,TicketsID) VALUES ({0},'{1}',@Datum,@Angemeldet,{3},{4},{5})"
                                        Dim Angemeldet As String = "E-Mail"
                                        ' With exactly one assigned employee whose ID is above 0,
                                        ' that employee's first and last name are logged as
                                        ' Angemeldet; otherwise the value stays "E-Mail".
                                        If ut.Mitarbeiter.Length = 1 Then
                                            If ut.Mitarbeiter(0) > 0 Then
                                                Dim dtMitarbeiter As DataTable = db.Ticket.SQLausführen("Select Vorname, Name from mitarbeiter where ID=" & ut.Mitarbeiter(0).ToString, False)
                                                Angemeldet = String.Format("{0} {1}", dtMitarbeiter.Rows(0)("Vorname"), dtMitarbeiter.Rows(0)("Name"))
                                            End If
                                        End If
                                        ' A missing date is replaced by the current time for the
                                        ' log and the texts, and the new value stays on the ticket
                                        ' object.
                                        If Ticket.Datum.Ticks = 0 Then Ticket.Datum = DateTime.Now
                                        sqlLog = String.Format(sqlLog, 0, "E-Mail zu Ticket", Angemeldet, 0, Ticket.ID, ut.ID)
                                        Dim dtLog As DataTable = db.Ticket.SQLausführen(sqlLog, New SqlParameter() {New SqlParameter With {.ParameterName = "@Datum", .Value = Ticket.Datum}, New SqlParameter With {.ParameterName = "@Angemeldet", .Value = Angemeldet}})
                                        ' When the call returns a row, its first cell is used as
                                        ' the log ID for the read-state rows below.
                                        If dtLog.Rows.Count > 0 Then
                                            Dim LogID As Integer = CInt(dtLog.Rows(0)(0))
                                            ' Adds one unread row for each directly assigned
                                            ' employee of this sub-ticket.
                                            Dim sqlLogMitarbeiter As String = String.Format("INSERT INTO Log_Mitarbeiter (Log_ID, Mitarbeiter,Gesehen,Geoeffnet) Select {0},Mitarbeiter,0,0 from ticket_bearbeiter where Tickets = {1} and Mitarbeiter is not null", LogID, ut.ID)
                                            db.Ticket.SQLausführen(sqlLogMitarbeiter, False)
                                            ' Adds one unread row for each member of each assigned
                                            ' group, marked with Gruppe=1.
                                            sqlLogMitarbeiter = String.Format("INSERT INTO Log_Mitarbeiter (Log_ID,Mitarbeiter,Gesehen,Gruppe,Geoeffnet) Select {0},gm.Mitarbeiter,0,1,0 from gruppen_mitarbeiter gm Inner join ticket_bearbeiter tb on gm.Gruppe = tb.Gruppe where tb.Tickets = {1} ", LogID, ut.ID)
                                            db.Ticket.SQLausführen(sqlLogMitarbeiter, False)
                                        End If
                                        ' ut.Texte must be set here. Nothing throws into the outer
                                        ' Catch, which returns 0 after the sub-ticket rows are
                                        ' already written.
                                        For Each Text As clTemplateTicketText In ut.Texte
                                            Dim sqlT2 As String = "Insert Into TicketTexteHTML ([TicketID],[TicketsID],[Mitarbeiter],[Datum],[PlainText],[HTMLText],[Uebernommen],[Art],[VonAdresse],[Von],[Mail],[MailID]) VALUES (@TicketID,@TicketsID,@Mitarbeiter,@Datum,@PlainText,@HTMLText,@Uebernommen,@Art,@VonAdresse,@Von,@Mail,@MailID)"
                                            Dim sqlPara As New List(Of SqlParameter)
                                            sqlPara.Add(New SqlParameter With {.ParameterName = "@TicketID", .Value = Ticket.ID})
                                            sqlPara.Add(New SqlParameter With {.ParameterName = "@TicketsID", .Value = ut.ID})
                                            ' A value of 0 or below is stored as NULL. PlainText
                                            ' and HTMLText below likewise map Nothing to NULL.
                                            If Text.Mitarbeiter > 0 Then
                                                sqlPara.Add(New SqlParameter With {.ParameterName = "@Mitarbeiter", .Value = Text.Mitarbeiter})
                                            Else
                                                sqlPara.Add(New SqlParameter With {.ParameterName = "@Mitarbeiter", .Value = DBNull.Value})
                                            End If
                                            sqlPara.Add(New SqlParameter With {.ParameterName = "@Datum", .Value = Text.Datum})
                                            If Text.PlainText Is Nothing Then
                                                sqlPara.Add(New SqlParameter With {.ParameterName = "@PlainText", .Value = DBNull.Value})
                                            Else
                                                sqlPara.Add(New SqlParameter With {.ParameterName = "@PlainText", .Value = Text.PlainText})
                                            End If
                                            If Text.HTMLText Is Nothing Then
                                                sqlPara.Add(New SqlParameter With {.ParameterName = "@HTMLText", .Value = DBNull.Value})
                                            Else
                                                sqlPara.Add(New SqlParameter With {.ParameterName = "@HTMLText", .Value = Text.HTMLText})
                                            End If
                                            sqlPara.Add(New SqlParameter With {.ParameterName = "@Uebernommen", .Value = 1})
                                            sqlPara.Add(New SqlParameter With {.ParameterName = "@Art", .Value = 3}) '3 = an alle Bearbeiter und Ersteller
                                            sqlPara.Add(New SqlParameter With {.ParameterName = "@VonAdresse", .Value = 1})
                                            sqlPara.Add(New SqlParameter With {.ParameterName = "@Von", .Value = Text.VonHeader})
                                            sqlPara.Add(New SqlParameter With {.ParameterName = "@Mail", .Value = 1})
                                            sqlPara.Add(New SqlParameter With {.ParameterName = "@MailID", .Value = Text.MailID})

                                            db.Ticket.SQLausführen(sqlT2, sqlPara.ToArray)
                                        Next
                                        ' Attachments are stored last, because their rows need
                                        ' both the ticket ID and the sub-ticket ID.
                                        If ut.Anhaenge IsNot Nothing Then SaveAttachments(Ticket.ID, ut.ID, ut.Anhaenge)
                                    End If
                                End If
                            Next
                            Return Ticket.ID
                        End If
                    End If
                End If
            End If
            Return 0
        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Each attachment runs in its own Try. A failure is logged and the loop moves on to the next
    ''' attachment, so the function returns True in every case.
    ''' </summary>
    Public Function SaveAttachments(ByVal TicketID As Integer, ByVal TicketsID As Integer, ByVal Anhaenge() As clTemplateTicketsAnhang) As Boolean

        For Each Anh In Anhaenge
            Try
                Dim Dateipfad As String = ""
                If Anh.Data Is Nothing = False Then
                    ' Attachments are stored in a subfolder named after the ticket ID under the
                    ' configured attachment path, and the folder is created when missing.
                    Dim AnhaengPfad As String = PublicSettings.Instance.AnhaengePfad.Pfad
                    AnhaengPfad = IO.Path.Combine(AnhaengPfad, TicketID.ToString)
                    If IO.Directory.Exists(AnhaengPfad) = False Then
                        IO.Directory.CreateDirectory(AnhaengPfad)
                    End If
                    Dateipfad = IO.Path.Combine(AnhaengPfad, Anh.Identifikation)
                    ' Names that resolve outside the folder, such as "..\x.pdf", raise an
                    ' IOException. The Catch below logs it, so neither a file nor a row is
                    ' written.
                    If IstImOrdner(AnhaengPfad, Dateipfad) = False Then
                        Throw New IO.IOException("Ungültiger Dateiname für Anhang: " & Anh.Identifikation)
                    End If
                    ' An existing file with the same name is overwritten.
                    IO.File.WriteAllBytes(Dateipfad, Anh.Data)
                Else
                    ' Without content, Identifikation is stored as given, and no file is written.
                    Dateipfad = Anh.Identifikation
                End If
                Dim sqlMailfeld As New SqlParameter With {.ParameterName = "@Mail"}
                If Anh.Mail > 0 Then
                    sqlMailfeld.Value = Anh.Mail
                Else
                    sqlMailfeld.Value = DBNull.Value
                End If
                Dim AnhangArt As String = "Datei"
                ' The kind (Datei or Mailanhang) goes into the Bezeichnung column. The
                ' attachment's own Bezeichnung goes into Beschreibung, or "" when it is Nothing.
                If Anh.AnhangInMail = True Then AnhangArt = "Mailanhang"
                ' Dateipfad is Nothing only when Identifikation was Nothing, and it is then stored
                ' as NULL.
                Dim sqlIdentifikation As New SqlParameter With {.ParameterName = "@Identifikation", .Value = If(Dateipfad, CObj(DBNull.Value))}
                Dim sqlBeschreibung As New SqlParameter With {.ParameterName = "@Beschreibung", .Value = If(Anh.Bezeichnung, "")}
                db.Ticket.SQLausführen("Insert into Ticket_Anhaenge (Ticket_ID,Tickets_ID,Bezeichnung,Identifikation,Beschreibung,Mail) VALUES (" & TicketID & "," & TicketsID & ",'" & AnhangArt & "',@Identifikation,@Beschreibung,@Mail)", New SqlParameter() {sqlMailfeld, sqlIdentifikation, sqlBeschreibung})
            Catch ex As Exception
                SYRINEXLog.Write(ex, Me)
            End Try
        Next

        Return True

    End Function

    ''' <summary>
    ''' Both paths go through GetFullPath, so ".." segments are resolved before the comparison. The
    ''' trailing separator stops a sibling from matching. Example: base "D:\A\12\" rejects
    ''' "D:\A\123\f.pdf", while a bare "D:\A\12" prefix would accept it. The comparison ignores
    ''' case.
    ''' </summary>
    Private Shared Function IstImOrdner(ByVal Ordner As String, ByVal Pfad As String) As Boolean
        Dim basis As String = IO.Path.GetFullPath(Ordner)
        If basis.EndsWith(IO.Path.DirectorySeparatorChar.ToString) = False Then
            basis &= IO.Path.DirectorySeparatorChar.ToString
        End If
        Return IO.Path.GetFullPath(Pfad).StartsWith(basis, StringComparison.OrdinalIgnoreCase)
    End Function
End Class
