' Sends a mailbox's outgoing mail and records the result in the ticket database, optionally also
' in the Fremd database. SendMail sends over SMTP at once, unless the mailbox rule
' EmailsNurVonServerSenden is set and the mail is not the fixed test mail. In that case it hands
' the mail to clMailsConverter and queues an .eml file in Postausgang\Offen. SendMailFromServer
' later sends each queued file and moves it up into Postausgang on success. On a first failure it
' renames the file with "Versuch1"; on a second failure it deletes the file and writes the error
' onto the linked ticket. The Emails.ArchivPfad column ties each row to its file, so both methods
' must write and match that path the same way.
Imports System.IO
Imports TelviMex.Core.Models
Imports TelviMex.Core

Public Class clMailsSenden
    Public Function SendMail(ByVal Anmeldung As cl_Mail_Postfach, ByVal Mail As cl_SYRINEXMail_Inhalt) As String
        Dim smtp As New cl_MailSMTP
        Dim res As String
        Dim EigenesMailformat As Boolean

        ' The content is exported through clRTFMail2HTML. The result replaces HTMLInhalt, and the
        ' list filled during export becomes Mail.Visuals; empty content skips this.
        If Mail.HTMLInhalt <> "" Then
            Dim vis As New List(Of String)
            Dim rtf As New clRTFMail2HTML(Mail.HTMLInhalt, vis)
            rtf.Export()
            Mail.HTMLInhalt = rtf.html
            Mail.Visuals = vis.ToArray
        End If
        EigenesMailformat = False

        ' The queued path sets res to "Gesendet" without any network send, so the archive and
        ' database steps below run at once. A mail whose Bezeichnung equals the test text always
        ' takes the real-time branch.
        If Anmeldung.Regel(cl_Mail_Postfach.RegelNamen.EmailsNurVonServerSenden) And Mail.Bezeichnung <> "Test E-Mail aus dem SYRINEX-Ticketsystem" Then
            res = "Gesendet"

            Dim mc As New clMailsConverter
            mc.SYRINEXMailToiMail(Mail, Anmeldung.Bezeichnung, Anmeldung.Emailadresse)

            EigenesMailformat = True

        Else
            'nomale in echtzeit senden
            res = smtp.EmailSenden(Anmeldung, Mail)

        End If


        ' Any other result string from EmailSenden is returned unchanged, and nothing is archived
        ' or recorded.
        If res = "Gesendet" Then


            Dim ordner As String = IO.Path.Combine(Anmeldung.MailArchiv, "Postausgang")
            ' Only queued mails land in Offen, the folder SendMailFromServer scans.
            If EigenesMailformat Then
                ordner = IO.Path.Combine(ordner, "Offen")
            End If
            If Not IO.Directory.Exists(ordner) Then IO.Directory.CreateDirectory(ordner)
            ' The file name is the current time down to fractions of a second, with dots, colons
            ' and spaces removed, so mails sent within one second keep their own files.
            ordner = IO.Path.Combine(ordner, Now.ToString("dd.MM.yyyy HH:mm:ss.fffffff").Replace(".", "").Replace(":", "").Replace(" ", "_") & ".eml")

            ' From here on, ordner holds the full path of the saved .eml file, not the folder.
            Mail.GesamteEmail.Save(ordner)

            ' For the "my" database kind, backslashes are doubled before the path is stored.
            ' SendMailFromServer doubles them the same way when matching ArchivPfad, so the two
            ' must stay in step.
            If db.Ticket.art = "my" Then
                ordner = ordner.Replace("\", "\\")
            End If

            Dim ordnerid As Integer = Anmeldung.GetSpecialFolderID(cl_Mail_Postfach.SpecialFolders.Postausgang)

            Dim prms As New List(Of SqlClient.SqlParameter)
            prms.Add(New SqlClient.SqlParameter() With {.ParameterName = "@Empfangen", .Value = Now})
            prms.Add(New SqlClient.SqlParameter() With {.ParameterName = "@ArchivPfad", .Value = ordner})
            prms.Add(New SqlClient.SqlParameter() With {.ParameterName = "@Gesendet", .Value = 1})
            prms.Add(New SqlClient.SqlParameter() With {.ParameterName = "@Ordner", .Value = ordnerid})

            ' This only updates; the Emails row with Mail.DBID must already exist.
            db.Ticket.SQLausführen("Update Emails set Empfangen=@Empfangen,ArchivPfad=@ArchivPfad,Gesendet=@Gesendet,Ordner=@Ordner where ID=" & Mail.DBID.ToString, prms.ToArray)

            If Anmeldung.Regel(cl_Mail_Postfach.RegelNamen.BeimSendenInManagerKontakt) Then
                ' The Dokument insert is skipped entirely when no Fremd connection string is set.
                If db.Fremd.connstr <> "" Then
                    Dim d As DataTable = db.Ticket.SQLausführen("Select ad.Fremd_ID as AdresseFremd, mb.Fremd_ID as MitarbeiterFremd, " & _
                                                                "em.Betreff,em.ArchivPfad,em.Empfangen,em.Inhalt from Emails em " & _
                                                            "Left Outer Join mitarbeiter mb on em.MitarbeiterID = mb.ID " & _
                                                            "Left Outer Join adressen ad on em.AdresseID = ad.ID " & _
                                                            "where em.ID=" & Mail.DBID.ToString, False)

                    If d.Rows.Count > 0 Then
                        Dim dr As DataRow = d.Rows(0)
                        ' Only a positive address id from the Fremd side leads to an insert;
                        ' otherwise the mail is recorded in the ticket database alone.
                        Dim addre As Integer = GetSafe.ToInt(dr("AdresseFremd"))
                        If addre > 0 Then

                            ' Art is fixed at 4. Erfasst and Uhrzeit both receive the same
                            ' Empfangen value, and Dateiname receives the path as stored above,
                            ' with doubled backslashes under "my".
                            Dim txt As String = "Insert Into Dokument" & _
                                            " (Adresse, Mitarbeiter, Titel,Dateiname,Erfasst,Uhrzeit,Bemerkung,Art) " & _
                                             " VALUES " & _
                                             " (@Adresse, @Mitarbeiter, @Titel, @Dateiname, @Erfasst,@Uhrzeit,@Bemerkung,4)"


                            Dim prm As New List(Of SqlClient.SqlParameter)

                            prm.Add(New SqlClient.SqlParameter() With {.ParameterName = "@Adresse", .Value = addre})
                            prm.Add(New SqlClient.SqlParameter() With {.ParameterName = "@Mitarbeiter", .Value = dr("MitarbeiterFremd")})
                            prm.Add(New SqlClient.SqlParameter() With {.ParameterName = "@Titel", .Value = dr("Betreff")})
                            prm.Add(New SqlClient.SqlParameter() With {.ParameterName = "@Dateiname", .Value = ordner})
                            prm.Add(New SqlClient.SqlParameter() With {.ParameterName = "@Erfasst", .Value = dr("Empfangen")})
                            prm.Add(New SqlClient.SqlParameter() With {.ParameterName = "@Uhrzeit", .Value = dr("Empfangen")})
                            prm.Add(New SqlClient.SqlParameter() With {.ParameterName = "@Bemerkung", .Value = dr("Inhalt")})

                            db.Fremd.SQLausführen(txt, prm.ToArray)
                        End If
                    End If
                End If
            End If
        End If

        Return res
    End Function

    Public Sub SendMailFromServer(ByVal Anmeldung As cl_Mail_Postfach)
        ' Without the rule, no queue is processed.
        If Anmeldung.Regel(cl_Mail_Postfach.RegelNamen.EmailsNurVonServerSenden) Then
            Dim m As New cl_MailSMTP
            Dim ordner As String = IO.Path.Combine(Anmeldung.MailArchiv, "Postausgang")
            Dim ordnerOffen As String

            ordnerOffen = IO.Path.Combine(ordner, "Offen")
            If IO.Directory.Exists(ordnerOffen) Then

                For Each f As String In IO.Directory.GetFiles(ordnerOffen)
                    ' Only .eml files are sent; anything else in Offen is left alone.
                    If f.EndsWith(".eml") Then


                        ' As in SendMail, only the exact string "Gesendet" counts as success; any
                        ' other text is treated as an error message.
                        Dim s As String = m.SendMailFormFile(Anmeldung, f)

                        If s = "Gesendet" Then

                            Dim neudf As String = IO.Path.GetFileName(f)
                            Dim neupfad As String = IO.Path.Combine(ordner, neudf)

                            ' Moving the file out of Offen keeps it from being sent again. The
                            ' row's ArchivPfad is then pointed at the new location; it still
                            ' holds the name from before a "Versuch1" rename.
                            File.Copy(f, neupfad)
                            ' File.Copy throws if Postausgang already has a file of that name, and
                            ' the original then stays in Offen.
                            File.Delete(f)
                            If db.Ticket.art = "my" Then
                                f = f.Replace("\", "\\")
                                neupfad = neupfad.Replace("\", "\\")
                            End If
                            ' The old path is matched with "Versuch1" removed, so a retried file
                            ' still finds its row. For example, Offen\123Versuch1.eml is looked up
                            ' as Offen\123.eml. Single quotes are doubled for the SQL literals.
                            db.Ticket.SQLausführen(String.Format("Update Emails set ArchivPfad ='{0}' where ArchivPfad='{1}'", neupfad.Replace("'", "''"), f.Replace("Versuch1", "").Replace("'", "''")), False)

                        Else
                            ' This is the failure branch; the file's folder and base name are kept
                            ' so it can be renamed in place.
                            Dim pf As String = Path.GetDirectoryName(f)
                            Dim fn As String = Path.GetFileNameWithoutExtension(f)
                            ' A name already carrying "Versuch1" means this is the second failed
                            ' attempt.
                            If fn.Contains("Versuch1") Then

                                Dim sqlp As String = f
                                If db.Ticket.art = "my" Then
                                    sqlp = sqlp.Replace("\", "\\")
                                End If
                                ' The stored path never contains "Versuch1", so the marker is
                                ' stripped before matching.
                                sqlp = sqlp.Replace("Versuch1", "")

                                Dim ttd As DataTable = db.Ticket.SQLausführen("Select tt.TicketID, tt.TicketsID  from TicketTexte tt " & _
                                                                              "INNER JOIN Emails e on tt.MailID = e.ID " & _
                                                                              String.Format("Where e.ArchivPfad = '{0}'", sqlp.Replace("'", "''")), False)

                                If ttd.Rows.Count > 0 Then


                                    ' A NULL TicketID means the mail is not tied to a ticket, so
                                    ' no error note is written.
                                    If Not ttd.Rows(0).Item(0) Is DBNull.Value Then

                                        Dim Ticket As Integer = GetSafe.ToInt(ttd.Rows(0).Item("TicketID"))
                                        Dim Unterticket As Integer = GetSafe.ToInt(ttd.Rows(0).Item("TicketsID"))


                                        Dim tsp As New TelviMex.Core.clTicketSpeichern
                                        Dim tt As New clTemplateTicket With {.ID = Ticket}

                                        Dim tu As New clTemplateUnterticket With {.ID = Unterticket}
                                        ' The templates carry only the IDs and a single text
                                        ' holding the send error s; what TicketSpeichern does with
                                        ' them is decided in that class.
                                        Dim tte As New clTemplateTicketText With {.Datum = Now, .VonHeader = "SYRINEX-Mailserver fehler beim senden", .PlainText = "Der Mailserver konnte die E-Mail nicht versenden!" & Environment.NewLine & s}
                                        tu.Texte = {tte}

                                        tt.Unterticket = {tu}

                                        tsp.TicketSpeichern(tt)

                                    End If
                                End If


                                ' The file is deleted whether or not a ticket was found, so this
                                ' mail is never sent again.
                                File.Delete(f)


                            Else
                                ' On the first failure, "123.eml" becomes "123Versuch1.eml" in
                                ' Offen. GetFiles returned its list before the loop, so the
                                ' renamed file is retried on the next call, not in this pass.
                                Dim newfn As String = Path.Combine(pf, fn & "Versuch1.eml")

                                File.Move(f, newfn)

                            End If


                        End If
                    End If
                Next

            End If


        End If

    End Sub

End Class
